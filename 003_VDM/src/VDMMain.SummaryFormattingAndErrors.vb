' Restores saved grid layouts and formatting for the summary, detail and pivot grids after a
' report run, binds the summary and view-error tables, and keeps connection lists and error badges
' in step. BindSummary clears and rebinds the summary grid, then FinishFormatingSummary replays
' the saved layout through ApplySummaryMemStream unless the run is a VoV. FinishFormatingDetail
' either replays the detail layout or rebuilds GridView1 while keeping its filter and sort. State
' is shared through GlobalVars, whose grid view references must be repointed whenever a view is
' replaced. Option Compare Text makes the file's = and <> string comparisons case-insensitive.
Option Compare Text

Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost


    ''' <summary>
    ''' Does nothing when DVGSummary is Nothing. A stream with nonzero capacity is treated as a
    ''' saved layout. Without one, the summary grid is rebuilt from scratch with no filter,
    ''' grouping, sorting or group summaries.
    ''' </summary>
    Public Sub ApplySummaryMemStream(Report As ViewInfo)

        If Report.DVGSummary IsNot Nothing Then
            If Report.DVGSummary.Capacity > 0 Then
                ' The restore reads from the current position, so the stream is rewound first in
                ' case it was already written or read.
                Report.DVGSummary.Position = 0
                GridView2.RestoreLayoutFromStream(Report.DVGSummary, OptionsLayoutBase.FullLayout)
                GlobalVars.DvgSummaryView = GridView2
                ' A saved layout with no columns would leave the grid blank, so columns are
                ' generated from the data source instead.
                If GlobalVars.DvgSummaryView.Columns.Count = 0 Then
                    GridView2.PopulateColumns()
                End If
                If GridView2.OptionsView.GroupFooterShowMode = GroupFooterShowMode.VisibleAlways Then
                    btnEnableGroupFooterSummary.Checked = True
                Else
                    btnEnableGroupFooterSummary.Checked = False
                End If
                ' Alternate views are only added when the collection is empty, so a repeat call
                ' does not stack duplicates. Each alternate stream is restored into a new
                ' GridView, and the restored name is written back to the report entry. A view
                ' whose name matches one already present (case-insensitively) is skipped. For
                ' example, two streams that both restore "GridView3" add only the first.
                If dvgSummary.ViewCollection.Count = 0 Then
                    dvgSummary.ViewCollection.Add(GridView2)
                    For i As Integer = 0 To Report.AlternateSummary.Count - 1
                        Dim gView As New GridView
                        Report.AlternateSummary(i).MemStream.Position = 0
                        gView.RestoreLayoutFromStream(Report.AlternateSummary(i).MemStream, OptionsLayoutBase.FullLayout)
                        Report.AlternateSummary(i).Name = gView.Name
                        Dim foundView As Boolean = False
                        For f As Integer = 0 To dvgSummary.ViewCollection.Count - 1
                            If dvgSummary.ViewCollection.Item(f).Name = gView.Name Then
                                foundView = True
                                Exit For
                            End If
                        Next
                        If Not foundView Then dvgSummary.ViewCollection.Add(gView)
                    Next
                End If
            Else
                ' No saved layout: the old views are dropped and a fresh GridView2 becomes
                ' MainView before columns are populated.
                dvgSummary.ViewCollection.Clear()

                GridView2 = CreateGridView()
                GridView2.Name = "GridView2"
                dvgSummary.MainView = GridView2
                GridView2.ClearColumnsFilter()
                GridView2.ClearGrouping()
                GridView2.ClearSorting()
                GridView2.GroupSummary.Clear()
                dvgSummary.MainView.PopulateColumns()
            End If
        End If

    End Sub


    ''' <summary>
    ''' Exceptions while restoring are swallowed, so a bad layout leaves the grid as bound. VoV runs
    ''' skip the summary layout entirely.
    ''' </summary>
    Private Sub FinishFormatingSummary()
        If GlobalVars.RestoreSummaryGridLayout Then
            Try


                If Not GlobalVars.RunInfo.IsVoV Then ApplySummaryMemStream(GlobalVars.RunInfo.View)
                GlobalVars.DvgTotalsView = dvgSumDetail.MainView
            Catch ex As Exception

            End Try
        Else
            dvgSummary.MainView.PopulateColumns()
        End If
    End Sub
    ''' <summary>
    ''' Restores the VoV detail layout when a saved stream exists. The group-footer checkbox is only
    ''' ever set to True here, never cleared. Without a stream, each column is sized from its
    ''' caption, or its field name when the caption is empty: width = length × 6 × widthscale. For
    ''' example, "Amount" (6 characters) at widthscale 1.5 gives 54. Any exception is swallowed.
    ''' </summary>
    Private Sub ApplyVoVMemStream()

        Try
            If GlobalVars.RunInfo.VoV.DVGDetails.Capacity > 0 Then
                GlobalVars.RunInfo.VoV.DVGDetails.Position = 0
                dvgReportResults.MainView.RestoreLayoutFromStream(GlobalVars.RunInfo.VoV.DVGDetails, OptionsLayoutBase.FullLayout)
                If GridView1.OptionsView.GroupFooterShowMode = GroupFooterShowMode.VisibleAlways Then
                    chkEnableGroupFooterDetails.Checked = True
                End If
            Else
                'Check for a valid column's headers 
                If GlobalVars.DvgReportResultsColumnView IsNot Nothing Then
                    For f = 0 To GlobalVars.DvgReportResultsColumnView.Columns.Count - 1
                        If GlobalVars.DvgReportResultsColumnView.Columns.Item(f).Caption.ToString <> "" Then
                            GlobalVars.DvgReportResultsColumnView.Columns.Item(f).Width = CInt(GlobalVars.DvgReportResultsColumnView.Columns.Item(f).Caption.ToString.Length * 6 * GlobalVars.widthscale)
                        Else
                            GlobalVars.DvgReportResultsColumnView.Columns.Item(f).Width = CInt(GlobalVars.DvgReportResultsColumnView.Columns.Item(f).FieldName.ToString.Length * 6 * GlobalVars.widthscale)
                        End If
                    Next
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' With RestoreGridLayout set, the saved detail layout is replayed. Otherwise GridView1 is
    ''' replaced by a fresh view, and the current filter and sort order are carried across. The
    ''' final menu and chart steps run in both cases.
    ''' </summary>
    Private Sub FinishFormatingDetail()


        If GlobalVars.RestoreGridLayout Then
            Try
                If Not GlobalVars.RunInfo.IsVoV Then ApplyDetailMemStream(GlobalVars.RunInfo.View)
                GlobalVars.DvgTotalsView = dvgSumDetail.MainView
            Catch ex As Exception

            End Try
        Else

            If Not GlobalVars.RunInfo.IsVoV Then ApplyDetailMemStream(GlobalVars.RunInfo.View)
            ' The filter string is captured before the view is replaced, because the new view
            ' starts with no filter.
            Dim F As String = GlobalVars.DvgReportResultsColumnView.ActiveFilterString

            ' Sort entries are stored by field name rather than as column objects, since the old
            ' view's columns are discarded. A merged sort entry keeps its own column and order
            ' plus the list of merged sub-columns.
            Dim gr As New List(Of GlobalVars.VDMGridGroupCollection)
            For i As Integer = 0 To GlobalVars.DvgReportResultsColumnView.SortInfo.Count - 1
                If TypeOf GlobalVars.DvgReportResultsColumnView.SortInfo(i) Is DevExpress.XtraGrid.Columns.GridMergedColumnSortInfo Then
                    Dim merged As DevExpress.XtraGrid.Columns.GridMergedColumnSortInfo = GlobalVars.DvgReportResultsColumnView.SortInfo(i)
                    Dim g As New GlobalVars.VDMGridGroupCollection
                    g.Column = GlobalVars.DvgReportResultsColumnView.SortInfo(i).Column.FieldName
                    g.SortOrder = GlobalVars.DvgReportResultsColumnView.SortInfo(i).SortOrder
                    For r As Integer = 0 To merged.Columns.Count - 1
                        Dim subgr As New GlobalVars.VDMGridGroup
                        subgr.Column = merged.Columns(r).FieldName
                        subgr.SortOrder = merged.Columns(r).SortOrder
                        g.Columns.Add(subgr)
                    Next
                    gr.Add(g)
                Else
                    Dim g As New GlobalVars.VDMGridGroupCollection
                    g.Column = GlobalVars.DvgReportResultsColumnView.SortInfo(i).Column.FieldName
                    g.SortOrder = GlobalVars.DvgReportResultsColumnView.SortInfo(i).SortOrder
                    gr.Add(g)
                End If

            Next

            dvgReportResults.ViewCollection.Clear()

            GridView1 = CreateGridView()
            GridView1.Name = "GridView1"
            dvgReportResults.MainView = GridView1
            ' The global reference must point at the new view before the filter and sorts are
            ' reapplied, since those lines go through it.
            GlobalVars.DvgReportResultsColumnView = dvgReportResults.MainView
            GridView1.ClearColumnsFilter()
            GridView1.ClearGrouping()
            GridView1.ClearSorting()
            GridView1.GroupSummary.Clear()
            dvgReportResults.MainView.PopulateColumns()
            GlobalVars.DvgReportResultsColumnView.ActiveFilterString = F
            For i = 0 To gr.Count - 1
                If gr(i).Columns.Count > 0 Then
                    Dim tmpcol As New List(Of GridColumn)
                    Dim tmpsort As New List(Of DevExpress.Data.ColumnSortOrder)
                    For r As Integer = 0 To gr(i).Columns.Count - 1
                        ' Columns are looked up by field name in the new view, which relies on
                        ' PopulateColumns having created a column for each saved field.
                        tmpcol.Add(GlobalVars.DvgReportResultsColumnView.Columns(gr(i).Columns(r).Column))
                        tmpsort.Add(gr(i).Columns(r).SortOrder)
                    Next
                    Dim subgr As GridMergedColumnSortInfo = New GridMergedColumnSortInfo(tmpcol.ToArray, tmpsort.ToArray)
                    GlobalVars.DvgReportResultsColumnView.SortInfo.Add(subgr)
                Else
                    GlobalVars.DvgReportResultsColumnView.SortInfo.Add(GlobalVars.DvgReportResultsColumnView.Columns(gr(i).Column), gr(i).SortOrder)
                End If

            Next

            ' Field formatting is applied after sorting is restored, and the resulting layout is
            ' then saved as the new detail stream.
            FormatDataGridViews.FormatDVGFields(GlobalVars.RunInfo.View)
            SaveDetailsDvgStream()
        End If

        GridView1.OptionsMenu.ShowConditionalFormattingItem = True
        GridView2.OptionsMenu.ShowConditionalFormattingItem = True
        ChartControl1.RefreshData()
    End Sub


    Private Sub FinishFormatingPivot(View As ViewInfo)
        Try
            ' Unlike the summary and detail paths, a failure here is recorded in the view-errors
            ' table rather than swallowed.
            If Not GlobalVars.RunInfo.IsVoV Then ApplyPivotMemStream(View)
        Catch ex As Exception
            GlobalVars.AddViewError(ex.Message, "Formatting Pivot", "Error Formatting Pivot")
        End Try


    End Sub

#Region "Bind Summary"

    ''' <summary>
    ''' Runs only when DataSearchedBindSummary is set. The grid is only bound when
    ''' SummaryBindingTable has columns; otherwise it stays unbound. The transposed copy is stored
    ''' on AppConnections, not bound to the grid here.
    ''' </summary>
    Public Sub BindSummary()
        If GlobalVars.DataSearchedBindSummary Then
            GlobalVars.DvgSummaryView = dvgSummary.MainView
            GlobalVars.DvgSummaryView.Columns.Clear()
            GlobalVars.DvgSummaryView = Nothing
            dvgSummary.ViewCollection.Clear()
            dvgSummary.DataSource = Nothing
            dvgSummary.DataMember = Nothing
            If SummaryBindingTable.Columns.Count > 0 Then dvgSummary.DataSource = SummaryBindingTable

            FinishFormatingSummary()
            GlobalVars.DvgSummaryView = dvgSummary.MainView
            If GlobalVars.RunInfo.View.TransposeSummary = True Then
                GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Transposing summary", False, "", "Info", 11008, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                GlobalVars.AppConnections.BindingTableSummaryTransposed = Transpose.TransposeDatatable(SummaryBindingTable, True)
            End If
        End If
    End Sub

#End Region


#Region "Bind Errors"
    ''' <summary>
    ''' When errors exist, the navigation item is shown in bold red. FontSizeDelta is zeroed before
    ''' the font is replaced, then set again from heightscale. Column widths 500/300/200 are scaled
    ''' and assume the three-column order built by PrepViewErrorsTable.
    ''' </summary>
    Public Sub BindViewErrors()
        GridViewErrors.DataSource = GlobalVars.DTViewErrors

        If GlobalVars.DTViewErrors.Rows.Count > 0 Then
            NbiViewErrors.Visible = True
            NbiViewErrors.Appearance.FontSizeDelta = 0
            NbiViewErrors.Appearance.Font = New Font(NbiViewErrors.Appearance.Font, FontStyle.Bold)
            NbiViewErrors.Appearance.FontSizeDelta = GetFontSizeDelta(GlobalVars.heightscale)
            NbiViewErrors.Appearance.ForeColor = Color.Red

            Dim ColumnView As DevExpress.XtraGrid.Views.Base.ColumnView = GridViewErrors.MainView
            ColumnView.Columns.Item(0).Width = 500 * GlobalVars.widthscale
            ColumnView.Columns.Item(1).Width = 300 * GlobalVars.widthscale
            ColumnView.Columns.Item(2).Width = 200 * GlobalVars.widthscale
        Else
            NbiViewErrors.Visible = False
            NbiViewErrors.Appearance.FontSizeDelta = 0
            NbiViewErrors.Appearance.Font = New Font(NbiViewErrors.Appearance.Font, FontStyle.Regular)
            NbiViewErrors.Appearance.FontSizeDelta = GetFontSizeDelta(GlobalVars.heightscale)
            NbiViewErrors.Appearance.ForeColor = Color.Black
        End If
    End Sub
    ''' <summary>
    ''' Replaces the shared error table with an empty one. BindViewErrors sizes columns by position,
    ''' so this column order matters.
    ''' </summary>
    Private Sub PrepViewErrorsTable()
        GlobalVars.DTViewErrors = New DataTable() With {
            .TableName = "ViewErrors"
        }
        GlobalVars.DTViewErrors.Columns.Add("Error Message")
        GlobalVars.DTViewErrors.Columns.Add("Error Location")
        GlobalVars.DTViewErrors.Columns.Add("Additional Info")
    End Sub
#End Region
    ''' <summary>
    ''' Shows the MDS label in the ribbon when Enable is True and hides it otherwise.
    ''' </summary>
    Public Sub SetMDSLabel(Enable As Boolean)
        Select Case Enable
            Case True
                LblMDSView.Visibility = BarItemVisibility.Always
            Case False
                LblMDSView.Visibility = BarItemVisibility.Never
        End Select
    End Sub

    ''' <summary>
    ''' Returns the distinct non-empty connection names of the report fields, in first-seen order.
    ''' List.Contains compares ordinally, so names differing only in case are both kept.
    ''' </summary>
    Private Function RetrieveReportConnections() As List(Of String)
        Dim conns = New List(Of String)()
        For i = 0 To GlobalVars.RunInfo.View.ReportFields.Count - 1
            If Not conns.Contains(GlobalVars.RunInfo.View.ReportFields(i).Connection) AndAlso GlobalVars.RunInfo.View.ReportFields(i).Connection <> "" Then
                conns.Add(GlobalVars.RunInfo.View.ReportFields(i).Connection)
            End If
        Next
        Return conns
    End Function
    ''' <summary>
    ''' The Tables argument is never read; this overload only switches the source to ReportTables.
    ''' </summary>
    Private Function RetrieveReportConnections(Tables As Boolean) As List(Of String)
        Dim conns = New List(Of String)()
        For i = 0 To GlobalVars.RunInfo.View.ReportTables.Count - 1
            If Not conns.Contains(GlobalVars.RunInfo.View.ReportTables(i).Connection) AndAlso GlobalVars.RunInfo.View.ReportTables(i).Connection <> "" Then
                conns.Add(GlobalVars.RunInfo.View.ReportTables(i).Connection)
            End If
        Next
        Return conns
    End Function
    ''' <summary>
    ''' Clears both badge texts, hides the badges and zeroes the shared minor and major error
    ''' counters.
    ''' </summary>
    Private Sub ResetBadges()
        BadgeSQLError.Properties.Text = ""
        BadgeSQLError.Visible = False
        BadgeMinorErrors.Properties.Text = ""
        BadgeMinorErrors.Visible = False
        GlobalVars.AppConnections.MinorErrors = 0
        GlobalVars.AppConnections.MajorErrors = 0


    End Sub

    ''' <summary>
    ''' Points every report field, MDS-linked field and report table at one connection. Afterwards
    ''' both RetrieveReportConnections overloads return that single name, or an empty list if
    ''' Connection is empty.
    ''' </summary>
    Private Sub UpdateReportConnections(Connection As String)
        For Each field In GlobalVars.RunInfo.View.ReportFields
            field.Connection = Connection
        Next
        For Each field In GlobalVars.RunInfo.View.MDSLinkedFields
            field.Connection = Connection
        Next

        For Each field In GlobalVars.RunInfo.View.ReportTables
            field.Connection = Connection
        Next
    End Sub


End Class
