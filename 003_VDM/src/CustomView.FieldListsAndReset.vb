' Fills the main form's field pickers (report field list, filter, group, summary and sort combos)
' from a report's table definitions and its saved field list, and resets the result grids, chart,
' export and grouping controls to their defaults. PopulateTables is the only place here that
' clears cmbFilterFields and it fills each table's Fields, while PopulateFieldList only appends,
' so it should run after PopulateTables for the items to get data-type images. Option Compare Text
' makes the = and <> string tests in this file case-insensitive, but Contains, StartsWith and
' CompareTo keep their own rules.
Option Compare Text

Imports BRATAREX.VDMUtility
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraBars
Imports DevExpress.XtraCharts
Imports System.Math
Imports DevExpress.Printing.ExportHelpers
Imports System.Runtime.CompilerServices
Imports DevExpress.XtraVerticalGrid
Imports BRATAREX.VDMEncryption
Imports DevExpress.XtraGrid.Views.Card.Painters
Imports System.IO.Compression
Imports System.Drawing.Drawing2D

Partial Module CustomView
#Region "Ver 8.2 Functions"
    ''' <summary>
    ''' Only the item at DateIndex gets True as the last argument, and only when DateOption is not
    ''' empty. For example, with three items, DateIndex 1 and a non-empty DateOption, the calls pass
    ''' False, True, False. A DateIndex outside the list gives False for every item.
    ''' </summary>
    Private Sub PopulateGroups(List As List(Of String), DateOption As String, DateIndex As Integer)
        For l As Integer = 0 To List.Count - 1
            If l = DateIndex And DateOption <> "" Then
                VDMMain.ReadLegacyGroupItem(List(l), DateOption, True)
            Else
                VDMMain.ReadLegacyGroupItem(List(l), DateOption, False)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Both branches clear the filter combo; only an empty DataSet also asks VDMLinking to create
    ''' the report tables.
    ''' </summary>
    Private Sub PopulateTables(Report As ViewInfo, TableInfo As DataSet)
        If TableInfo.Tables.Count > 0 Then
            VDMMain.cmbFilterFields.Items.Clear()
        Else
            VDMMain.cmbFilterFields.Items.Clear()
            VDMLinking.CreateReportTables(Report, False, True)
        End If
        For l As Integer = 0 To TableInfo.Tables.Count - 1
            ' Each DataTable's name is treated as a table alias; the result is used without a
            ' Nothing check.
            Dim Tbl As VDMTable = ReturnVDMTableByAlias(Report, TableInfo.Tables(l).TableName)
            ' This is a case-sensitive substring test, and the flag is only ever set here, never
            ' cleared.
            If Tbl.TableName.Contains("VDMMASTERDESK") Then GlobalVars.HasMasterDeskTable = True
            ' Fields already loaded are kept; rows are read only for tables whose list is still
            ' Nothing.
            If Tbl.Fields Is Nothing Then
                Tbl.Fields = New List(Of VDMField)
                For Each Row As DataRow In TableInfo.Tables(l).Rows
                    ' Column order is fixed: name, data-type index (stored as text), index flag,
                    ' key flag.
                    Dim Fld As New VDMField With {
                            .FieldName = CStr(Row.Item(0)), .DataTypeIndex = CStr(Row.Item(1)), .IsIndex = CBool(Row.Item(2)), .IsKey = CBool(Row.Item(3))}
                    Tbl.Fields.Add(Fld)
                Next
            End If
        Next
    End Sub
    Private Sub PopulateFieldList(Report As ViewInfo, List As List(Of ReportField), VoV As Boolean)
        Dim ImageItem As ImageComboBoxItem
        For f As Integer = 0 To List.Count - 1
            Dim Tables() As String = Split(List(f).Value, ".")
            Dim TableName As String = ""
            Dim FieldName As String = ""
            ' With three or more parts the first two form the table name, so "dbo.Orders.Total"
            ' gives table "dbo.Orders" and field "Total", while "Orders.Total" gives "Orders" and
            ' "Total". Parts after the third are ignored, and a value with no dot leaves both
            ' names empty.
            If Tables.Count > 2 Then
                TableName = Tables(0) & "." & Tables(1)
                FieldName = Tables(2)
            ElseIf Tables.Count > 1 Then
                TableName = Tables(0)
                FieldName = Tables(1)
            End If
            Dim ReportFieldItem As New ImageListBoxItem With {.Value = List(f).Value, .Description = List(f).Value}
            Dim FilterFieldItem As New ImageComboBoxItem With {.Value = List(f).Value, .Description = List(f).Value}
            Dim FieldInfo As VDMField = ReturnVDMField(ReturnVDMTable(Report, TableName), FieldName)
            ' An unknown field keeps the default image index.
            If FieldInfo IsNot Nothing Then
                ReportFieldItem.ImageIndex = CInt(FieldInfo.DataTypeIndex)
                FilterFieldItem.ImageIndex = CInt(FieldInfo.DataTypeIndex)
            End If
            ' Entries starting with @VDMEX. are skipped entirely.
            If Not ReportFieldItem.Value.ToString.StartsWith("@VDMEX.") Then
                If ReportFieldItem.Value.ToString.StartsWith("@DBF") Then
                    VDMMain.AddDBFunction(CStr(ReportFieldItem.Value), VoV)
                Else
                    If Not VoV Then VDMMain.lstReportFields.Items.Add(ReportFieldItem)
                    VDMMain.cmbFilterFields.Items.Add(FilterFieldItem)
                    ' The same item object is added to all four combos.
                    VDMMain.cmbGroup.Items.Add(FilterFieldItem)
                    VDMMain.CmbSummaryField.Items.Add(FilterFieldItem)
                    VDMMain.cmbSortFields.Items.Add(FilterFieldItem)
                End If
            End If
        Next
        ' Runs after the saved fields so the master-desk entries follow them.
        If GlobalVars.HasMasterDeskTable Then GlobalVars.AddMasterDesk()
        ' A "-" entry separates the saved fields from the full table field list that follows in
        ' the filter combo.
        ImageItem = New ImageComboBoxItem With {
            .Description = "-", .Value = "-"}
        VDMMain.cmbFilterFields.Items.Add(ImageItem)
        ' Sorts Report.ReportTables in place, so the report's own table order changes; fields
        ' within a table keep their order.
        Report.ReportTables.Sort(Function(x, y) x.TableName.CompareTo(y.TableName))
        For t As Integer = 0 To Report.ReportTables.Count - 1
            If Report.ReportTables(t).Fields Is Nothing Then Continue For
            For f As Integer = 0 To Report.ReportTables(t).Fields.Count - 1
                Dim FilterFieldItem As New ImageComboBoxItem With {
                        .Value = Report.ReportTables(t).TableName & "." & Report.ReportTables(t).Fields(f).FieldName,
                        .Description = Report.ReportTables(t).TableName & "." & Report.ReportTables(t).Fields(f).FieldName,
                        .ImageIndex = CInt(Report.ReportTables(t).Fields(f).DataTypeIndex)
                    }
                VDMMain.cmbFilterFields.Items.Add(FilterFieldItem)
            Next
        Next
    End Sub
    ''' <summary>
    ''' Linear search that returns the first match; Option Compare Text makes the name match
    ''' case-insensitive.
    ''' </summary>
    Private Function ReturnVDMField(Table As VDMTable, FieldName As String) As VDMField
        If Table Is Nothing Then Return Nothing
        If Table.Fields Is Nothing Then Return Nothing
        For i As Integer = 0 To Table.Fields.Count - 1
            If Table.Fields(i).FieldName = FieldName Then Return Table.Fields(i)
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Clears both grids, then returns every chart, export and grouping control to its default.
    ''' </summary>
    Public Sub VoVResetForm()
        ' Any exception here is swallowed, so a failure partway leaves later grid steps undone,
        ' while the control resets after End Try still run.
        Try
            ' The focused view is kept in GlobalVars only long enough to clear its columns and
            ' filter, then set back to Nothing.
            GlobalVars.DvgReportResultsColumnView = VDMMain.dvgReportResults.FocusedView
            VDMMain.GridView1.ClearColumnsFilter()
            VDMMain.GridView1.ClearGrouping()
            VDMMain.GridView1.ClearSorting()
            VDMMain.GridView1.GroupSummary.Clear()
            VDMMain.GridView2.ClearColumnsFilter()
            VDMMain.GridView2.ClearGrouping()
            VDMMain.GridView2.ClearSorting()
            VDMMain.GridView2.GroupSummary.Clear()
            If GlobalVars.DvgReportResultsColumnView IsNot Nothing Then
                GlobalVars.DvgReportResultsColumnView.Columns.Clear()
                GlobalVars.DvgReportResultsColumnView.ActiveFilter.Clear()
            End If
            ' The data source is detached before the view collection is cleared.
            VDMMain.dvgReportResults.DataSource = Nothing
            VDMMain.dvgReportResults.ViewCollection.Clear()
            GlobalVars.DvgReportResultsColumnView = Nothing
            GlobalVars.DvgSummaryView = VDMMain.dvgSummary.FocusedView
            If GlobalVars.DvgSummaryView IsNot Nothing Then
                GlobalVars.DvgSummaryView.Columns.Clear()
            End If
            VDMMain.dvgSummary.DataSource = Nothing
            VDMMain.dvgSummary.ViewCollection.Clear()
            GlobalVars.DvgSummaryView = Nothing
        Catch ex As Exception

        End Try
        ' Chart 1 is reset: texts and option lists are emptied, checkboxes are unchecked and
        ' re-enabled, and the animation timer is stopped.
        VDMMain.cmbGraphValueType.Text = Nothing
        VDMMain.cmbChartType.Text = Nothing
        VDMMain.cmbChartOption1.Text = Nothing
        VDMMain.cmbChartOption2.Text = Nothing
        VDMMain.cmbChartOption1.Properties.Items.Clear()
        VDMMain.cmbChartOption2.Properties.Items.Clear()
        VDMMain.chkSortByY.Checked = False
        VDMMain.txtChartTitle.Text = ""
        VDMMain.chkShowAvg.Checked = False
        VDMMain.chkShowAvg.Enabled = True
        VDMMain.chkShowTrend.Checked = False
        VDMMain.chkShowTrend.Enabled = True
        VDMMain.chkSmartLabels.Checked = False
        VDMMain.chkSmartLabels.Enabled = True
        VDMMain.chk3D.Checked = False
        VDMMain.chk3D.Enabled = True
        VDMMain.chkChart1ShowLegend.Checked = False
        VDMMain.chkChart1ShowLegend.Enabled = True
        VDMMain.chkChart1DateTime.Checked = False
        VDMMain.chkAnimate.Enabled = True
        VDMMain.chkAnimate.Checked = False
        VDMMain.tmrAnimation.Enabled = False
        VDMMain.grpChart2Options.Enabled = True
        ' Chart 2 is reset the same way.
        VDMMain.cmbGraphValueType2.Text = Nothing
        VDMMain.cmbChartType2.Text = Nothing
        VDMMain.cmbChartOption1_2.Text = Nothing
        VDMMain.cmbChartOption2_2.Text = Nothing
        VDMMain.cmbChartOption1_2.Properties.Items.Clear()
        VDMMain.cmbChartOption2_2.Properties.Items.Clear()
        VDMMain.chkSortByY2.Checked = False
        VDMMain.txtChartTitle2.Text = ""
        VDMMain.chkShowAvg2.Checked = False
        VDMMain.chkShowAvg2.Enabled = True
        VDMMain.chkShowTrend2.Checked = False
        VDMMain.chkShowTrend2.Enabled = True
        VDMMain.chkSmartLabels2.Checked = False
        VDMMain.chkSmartLabels2.Enabled = True
        VDMMain.chk3D2.Checked = False
        VDMMain.chk3D2.Enabled = True
        VDMMain.chkChart2ShowLegend.Checked = False
        VDMMain.chkChart2ShowLegend.Enabled = True
        VDMMain.chkChart2DateTime.Checked = False
        VDMMain.chkAnimate2.Enabled = True
        VDMMain.chkAnimate2.Checked = False
        VDMMain.chkChart1BollingerBands.Checked = False
        VDMMain.chkChart1BollingerBands.Enabled = True
        VDMMain.chkChart2BollingerBands.Checked = False
        VDMMain.chkChart2BollingerBands.Enabled = True
        VDMMain.txtChart1ML1.Text = ""
        VDMMain.txtChart1ML2.Text = ""
        VDMMain.txtChart1ML3.Text = ""
        VDMMain.txtChart1ML4.Text = ""
        VDMMain.txtChart1ML5.Text = ""
        VDMMain.txtChart2ML1.Text = ""
        VDMMain.txtChart2ML2.Text = ""
        VDMMain.txtChart2ML3.Text = ""
        VDMMain.txtChart2ML4.Text = ""
        VDMMain.txtChart2ML5.Text = ""
        VDMMain.txtExportTitle.Text = ""
        VDMMain.txtExportSubTitle1.Text = ""
        VDMMain.txtExportSubTitle2.Text = ""
        VDMMain.txtExportImage.Text = ""
        VDMMain.txtExportTitleLocation.Text = ""
        VDMMain.txtExportFirstRow.Text = ""
        ' Export image defaults: position 1,1 and size 160 by 160.
        VDMMain.txtExportImageXAxis.Text = CStr(1)
        VDMMain.txtExportImageYAxis.Text = CStr(1)
        VDMMain.txtExportImageHeight.Text = CStr(160)
        VDMMain.txtExportImageWidth.Text = CStr(160)
        VDMMain.chkAlternateRowColor.Checked = False
        ' Status captions, the group statement, the having text and the group-by menu ticks are
        ' cleared so no earlier grouping carries over.
        VDMMain.tssRowCount.Caption = ""
        VDMMain.tssSummary.Caption = ""
        GlobalVars.GroupStatement = ""
        GlobalVars.SearchStringSummary = ""
        VDMMain.txtHaving.Text = ""
        VDMMain.GroupByMonthToolStripMenuItem.Checked = False
        VDMMain.GroupByQuarterToolStripMenuItem.Checked = False
        VDMMain.GroupByYearToolStripMenuItem.Checked = False
        ' Marks the parameters as not processed for the next run.
        GlobalVars.VoVParametersProcessed = False
    End Sub
#End Region
End Module
