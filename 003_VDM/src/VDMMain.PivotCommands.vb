' Ribbon command handlers for the pivot grid and the summary and detail grids of the main form.
' They reset saved grid layouts, change the summary type of the pivot data field under the last
' hit point, export the pivot through the shared save dialog, add unbound expression fields, and
' rebind pivot fields while keeping the user's layout. They also rewrite the .vdmex file of an
' expression column when its data type is changed. The refresh path runs
' RefreshPivotFieldsPreservingLayout, then RemoveMissingBoundPivotFields (which uses
' IsBoundPivotField), then ApplyPivotDateFieldFormats. Option Compare Text makes the = and <>
' string tests and Select Case matches here case-insensitive.
Option Compare Text

Imports System.IO
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraCharts
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Menu
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports System.Net.Mail
Imports DevExpress.Utils
Imports DevExpress.XtraTreeList
Imports DevExpress.Data
Imports DevExpress.RichEdit.Export
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraPrinting.Export.Pdf
Imports DevExpress.Export
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraCharts.Designer
Imports Microsoft.VisualBasic.Devices
Imports Newtonsoft.Json
Imports System.Text.Json

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Hit information read by the summary-type handlers; if it is Nothing or its cell has no data
    ''' field, the resulting exception is swallowed by their empty Catch and the click does nothing.
    ''' </summary>
    Dim PivotHitInfo As DevExpress.XtraPivotGrid.PivotGridHitInfo


    ''' <summary>
    ''' Discards the saved layout of the grid on the active page by giving it an empty stream, then
    ''' rebuilds that grid's columns from its data source and reapplies field formatting and data
    ''' type images; on any page other than Details or Summary only the summary-detail grid is
    ''' repopulated.
    ''' </summary>
    Private Sub BtnClearGridMemory_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnClearGridMemory.ItemClick

        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                Dim gv As GridView = dvgReportResults.MainView
                ' The stream is always stored on RunInfo.View, even when IsVoV selects VoV for the
                ' formatting below.
                GlobalVars.RunInfo.View.DVGDetails = New MemoryStream
                ' Clearing and then repopulating resets order, width and visibility to one default
                ' column per data column, so formatting must follow.
                gv.Columns.Clear()
                gv.PopulateColumns()
                If GlobalVars.RunInfo.IsVoV = True Then
                    Call FormatDataGridViews.FormatDVGFields(GlobalVars.RunInfo.VoV)
                Else
                    Call FormatDataGridViews.FormatDVGFields(GlobalVars.RunInfo.View)
                End If
                ' Images are chosen from the filtered detail binding table, matching the data the
                ' detail grid shows.
                ApplyDetailDataTypeImages(GlobalVars.AppConnections.BindingTableFiltered)
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                Dim gv As GridView = dvgSummary.MainView
                GlobalVars.RunInfo.View.DVGSummary = New MemoryStream
                gv.Columns.Clear()
                gv.PopulateColumns()
                If GlobalVars.RunInfo.IsVoV = True Then
                    Call FormatDataGridViews.FormatDVGFields(GlobalVars.RunInfo.VoV)
                Else
                    Call FormatDataGridViews.FormatDVGFields(GlobalVars.RunInfo.View)
                End If
                ApplySummaryDataTypeImages(GlobalVars.dtSummaryFiltered)
            End If
            ' Runs for every page, so the summary-detail grid is also reset to default columns.
            dvgSumDetail.MainView.PopulateColumns()
            GlobalVars.ChangesMade()
        Catch ex As Exception
            ' Failures are logged with code 3133 against the selected connection rather than shown
            ' to the user.
            GlobalVars.WriteLog(GlobalVars.ProcessID, (GlobalVars.RunInfo.View.ViewName), "Error clearing grid memory streams. " & ex.Message, False, "", "Error", 3133,
                    GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try

    End Sub


    ''' <summary>
    ''' Switches the navigation bar to the automation item; any exception is ignored.
    ''' </summary>
    Private Sub BtnQuickAutoScheduleSetup_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnQuickAutoScheduleSetup.ItemClick

        Try
            NavBarMain.SelectedItem = NavBarItemAutomation
        Catch ex As Exception

        End Try

    End Sub

    Private Sub IAbout_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles iAbout.ItemClick

        AboutBox1.Show()

    End Sub

    Private Sub BtnPivotAVG_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnPivotAVG.ItemClick

        Try
            PivotHitInfo.CellInfo.GetColumnFields()
            ' SummaryType belongs to the field, not the cell, so every cell of that data field
            ' switches to Average.
            PivotHitInfo.CellInfo.DataField.SummaryType = DevExpress.Data.PivotGrid.PivotSummaryType.Average
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Same pattern as the Average handler, setting Count on the hit cell's data field.
    ''' </summary>
    Private Sub BtnPivotCount_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnPivotCount.ItemClick

        Try
            PivotHitInfo.CellInfo.GetColumnFields()
            PivotHitInfo.CellInfo.DataField.SummaryType = DevExpress.Data.PivotGrid.PivotSummaryType.Count
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Same pattern, setting Sum on the hit cell's data field.
    ''' </summary>
    Private Sub BtnPivotSum_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnPivotSum.ItemClick

        Try
            PivotHitInfo.CellInfo.GetColumnFields()
            PivotHitInfo.CellInfo.DataField.SummaryType = DevExpress.Data.PivotGrid.PivotSummaryType.Sum
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Same pattern, setting Max on the hit cell's data field.
    ''' </summary>
    Private Sub BtnPivotMax_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnPivotMax.ItemClick

        Try
            PivotHitInfo.CellInfo.GetColumnFields()
            PivotHitInfo.CellInfo.DataField.SummaryType = DevExpress.Data.PivotGrid.PivotSummaryType.Max
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Same pattern, setting Min on the hit cell's data field.
    ''' </summary>
    Private Sub BtnPivotMIN_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnPivotMIN.ItemClick

        Try
            PivotHitInfo.CellInfo.GetColumnFields()
            PivotHitInfo.CellInfo.DataField.SummaryType = DevExpress.Data.PivotGrid.PivotSummaryType.Min
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The file name is blanked before the dialog opens, so a cancelled dialog leaves it empty and
    ''' the export at the If is skipped; a chosen path such as C:\out.pdf is exported directly.
    ''' </summary>
    Private Sub BtnExportPivotPDF_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportPivotPDF.ItemClick

        Try
            Dim FileName As String = ""
            SaveFileDialog1.Filter = "PDF Files (*.pdf)|*.pdf"
            SaveFileDialog1.FileName = FileName
            SaveFileDialog1.ShowDialog()
            FileName = SaveFileDialog1.FileName
            If FileName <> "" Then
                pvtDetails.ExportToPdf(FileName)
            End If
        Catch ex As Exception
            ' Logged with code 3134; the other export handlers follow the same shape with codes
            ' 3135 to 3139.
            GlobalVars.WriteLog(GlobalVars.ProcessID, (GlobalVars.RunInfo.View.ViewName), "Error exporting to PDF (quick export). " & ex.Message, False, "", "Error", 3134,
                        GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Same dialog-and-check pattern as the PDF export, writing HTML.
    ''' </summary>
    Private Sub BtnExportPivotHTML_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportPivotHTML.ItemClick

        Try
            Dim FileName As String = ""
            SaveFileDialog1.Filter = "HTML Files (*.html)|*.html"
            SaveFileDialog1.FileName = FileName
            SaveFileDialog1.ShowDialog()
            FileName = SaveFileDialog1.FileName
            If FileName <> "" Then
                pvtDetails.ExportToHtml(FileName)
            End If
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, (GlobalVars.RunInfo.View.ViewName), "Error exporting to HTML (quick export). " & ex.Message, False, "", "Error", 3135,
                        GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Same pattern, writing CSV.
    ''' </summary>
    Private Sub BtnExportPivotCSV_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportPivotCSV.ItemClick

        Try
            Dim FileName As String = ""
            SaveFileDialog1.Filter = "CSV Files (*.csv)|*.csv"
            SaveFileDialog1.FileName = FileName
            SaveFileDialog1.ShowDialog()
            FileName = SaveFileDialog1.FileName
            If FileName <> "" Then
                pvtDetails.ExportToCsv(FileName)
            End If
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, (GlobalVars.RunInfo.View.ViewName), "Error exporting to CSV (quick export). " & ex.Message, False, "", "Error", 3136,
                        GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Same pattern, writing XLSX.
    ''' </summary>
    Private Sub BtnExportPivotXLSX_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportPivotXLSX.ItemClick

        Try
            Dim FileName As String = ""
            SaveFileDialog1.Filter = "XLSX Files (*.xlsx)|*.xlsx"
            SaveFileDialog1.FileName = FileName
            SaveFileDialog1.ShowDialog()
            FileName = SaveFileDialog1.FileName
            If FileName <> "" Then
                pvtDetails.ExportToXlsx(FileName)
            End If
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, (GlobalVars.RunInfo.View.ViewName), "Error exporting to XLSX (quick export). " & ex.Message, False, "", "Error", 3137,
                        GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Same pattern, writing the older XLS format.
    ''' </summary>
    Private Sub BtnExportPivotXLS_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportPivotXLS.ItemClick

        Try
            Dim FileName As String = ""
            SaveFileDialog1.Filter = "XLS Files (*.xls)|*.xls"
            SaveFileDialog1.FileName = FileName
            SaveFileDialog1.ShowDialog()
            FileName = SaveFileDialog1.FileName
            If FileName <> "" Then
                pvtDetails.ExportToXls(FileName)
            End If
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, (GlobalVars.RunInfo.View.ViewName), "Error exporting to XLS (quick export). " & ex.Message, False, "", "Error", 3138,
                        GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Same pattern, writing RTF.
    ''' </summary>
    Private Sub BtnExportPivotRTF_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportPivotRTF.ItemClick

        Try
            Dim FileName As String = ""
            SaveFileDialog1.Filter = "RTF Files (*.rtf)|*.rtf"
            SaveFileDialog1.FileName = FileName
            SaveFileDialog1.ShowDialog()
            FileName = SaveFileDialog1.FileName
            If FileName <> "" Then
                pvtDetails.ExportToRtf(FileName)
            End If
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, (GlobalVars.RunInfo.View.ViewName), "Error exporting to RTF (quick export). " & ex.Message, False, "", "Error", 3139,
                        GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try

    End Sub

    Private Sub BtnPivotPreview_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnPivotPreview.ItemClick

        Try
            pvtDetails.ShowRibbonPrintPreview()
        Catch ex As Exception
            ' Unlike the exports, a preview failure is shown in a message box and not logged.
            XtraMessageBox.Show("Error showing pivot print preview. " & ex.Message)
        End Try

    End Sub

    Private Sub BtnHidePivotFilter_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnHidePivotFilter.ItemClick

        ' The caption doubles as the toggle state; a caption other than these two matches no case
        ' and nothing changes.
        Select Case btnHidePivotFilter.Caption
            Case "Hide Filter Bar"
                btnHidePivotFilter.Caption = "Unhide Filter Bar"
                pvtDetails.OptionsView.ShowFilterHeaders = False
            Case "Unhide Filter Bar"
                btnHidePivotFilter.Caption = "Hide Filter Bar"
                pvtDetails.OptionsView.ShowFilterHeaders = True
        End Select

    End Sub

    ''' <summary>
    ''' Builds a new unbound field whose name carries the next number after an existing Unbound
    ''' field.
    ''' </summary>
    Private Sub BtnAddUnboundField_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAddUnboundField.ItemClick

        Dim PivotField As New PivotGridField
        ' PivotFieldCount ends as the suffix of the last Unbound field in collection order: with
        ' Unbound1 then Unbound4 present it becomes 4 and the new field is Unbound5. With none
        ' present it keeps its previous value.
        For loopindex As Integer = 0 To pvtDetails.Fields.Count - 1
            If pvtDetails.Fields.Item(loopindex).FieldName.StartsWith("Unbound") = True Then
                PivotFieldCount = CInt(pvtDetails.Fields.Item(loopindex).FieldName.Replace("Unbound", ""))
            End If
        Next
        PivotFieldCount += 1
        PivotField.FieldName = "Unbound" & PivotFieldCount
        PivotField.UnboundType = DevExpress.Data.UnboundColumnType.Object
        PivotField.Visible = True
        PivotField.Caption = PivotField.FieldName.ToString
        ' A base width of 50 is multiplied by the global width scale.
        PivotField.Width = 50 * GlobalVars.widthscale
        pvtDetails.Fields.Add(PivotField)
        ' The field is added before the editor opens, so the expression is edited on a field that
        ' is already part of the pivot. An empty expression after the editor closes counts as
        ' cancel, and the field is removed again.
        pvtDetails.ShowUnboundExpressionEditor(PivotField)
        If PivotField.UnboundExpression = "" Then pvtDetails.Fields.Remove(PivotField)

    End Sub

    ''' <summary>
    ''' Opens the field editor form non-modally, so this handler returns at once.
    ''' </summary>
    Private Sub BtnEditFields_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnEditFields.ItemClick

        EditPivotFields.Show()

    End Sub

    ''' <summary>
    ''' Refresh failures are logged as a warning with code 3140.
    ''' </summary>
    Private Sub BtnReloadFields_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnReloadFields.ItemClick

        Try
            RefreshPivotFieldsPreservingLayout()
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, (GlobalVars.RunInfo.View.ViewName), "Error refreshing pivot fields while preserving layout. " & ex.Message, False, "BtnReloadFields_ItemClick", "Warning", 3140,
                    GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Rebinds the pivot to the current table and rebuilds its fields, then reapplies the saved
    ''' layout so positions and settings survive a data change. BeginUpdate and EndUpdate batch the
    ''' whole rebuild into one redraw.
    ''' </summary>
    Private Sub RefreshPivotFieldsPreservingLayout()

        ' The three-argument If picks the summary binding table when the view's SummaryPivotTable
        ' is true, otherwise the filtered detail table.
        Dim bindingTable As DataTable = If(GlobalVars.RunInfo.View.SummaryPivotTable, SummaryBindingTable, GlobalVars.AppConnections.BindingTableFiltered)
        If bindingTable Is Nothing Then Exit Sub

        ' Case-insensitive set of the new table's column names, used later to drop fields whose
        ' columns are gone.
        Dim currentColumns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each column As DataColumn In bindingTable.Columns
            currentColumns.Add(column.ColumnName)
        Next

        Using layoutStream As New MemoryStream()

            ' Only a pivot that already has fields saves a layout; an empty pivot simply takes the
            ' freshly retrieved fields.
            Dim hasFields As Boolean = pvtDetails.Fields.Count > 0
            If hasFields Then pvtDetails.SaveLayoutToStream(layoutStream, OptionsLayoutBase.FullLayout)

            pvtDetails.BeginUpdate()
            Try
                pvtDetails.DataSource = bindingTable
                ' RetrieveFields replaces the field list with one field per data column, which
                ' drops unbound fields until the layout is restored.
                pvtDetails.RetrieveFields()

                If hasFields AndAlso layoutStream.Length > 0 Then
                    layoutStream.Position = 0
                    ' Starting from the full layout, new columns are added and old fields are
                    ' kept, so unbound fields return; stale bound fields come back as well, hence
                    ' the pruning call.
                    Dim options As New PivotGridOptionsLayout()
                    options.Assign(OptionsLayoutBase.FullLayout)
                    options.Columns.AddNewColumns = True
                    options.Columns.RemoveOldColumns = False
                    options.AddNewGroups = True
                    pvtDetails.RestoreLayoutFromStream(layoutStream, options)
                    Call RemoveMissingBoundPivotFields(currentColumns)
                End If

                ' Runs after the restore so the date format overrides any format the layout
                ' brought back.
                ApplyPivotDateFieldFormats()

            Finally
                ' Placed in Finally so the pivot is never left in update mode if the restore or
                ' pruning throws.
                pvtDetails.EndUpdate()
            End Try
        End Using

    End Sub

    ''' <summary>
    ''' Removes restored bound fields whose column no longer exists in the bound table.
    ''' </summary>
    Private Sub RemoveMissingBoundPivotFields(currentColumns As HashSet(Of String))

        ' Collect fields to remove first
        Dim fieldsToRemove As New List(Of PivotGridField)
        ' Matches are collected first because removing from Fields while enumerating it would
        ' invalidate the loop.
        For Each oldField As PivotGridField In pvtDetails.Fields
            If IsBoundPivotField(oldField) AndAlso
               Not currentColumns.Contains(oldField.FieldName) Then
                fieldsToRemove.Add(oldField)
            End If
        Next

        ' Remove from pivot grid
        For Each field As PivotGridField In fieldsToRemove
            pvtDetails.Fields.Remove(field)
        Next

    End Sub

    ''' <summary>
    ''' A field counts as bound when its UnboundType is Bound and its name does not start with
    ''' Unbound (any case); Nothing returns False, so unbound and expression fields are never
    ''' pruned.
    ''' </summary>
    Private Function IsBoundPivotField(field As PivotGridField) As Boolean

        If field Is Nothing Then Return False
        Return field.UnboundType = DevExpress.Data.UnboundColumnType.Bound AndAlso
               Not field.FieldName.StartsWith("Unbound", StringComparison.OrdinalIgnoreCase)

    End Function

    ''' <summary>
    ''' Gives every DateTime field the short date pattern "d"; fields with no known DataType are
    ''' skipped.
    ''' </summary>
    Private Sub ApplyPivotDateFieldFormats()

        Try
            For Each field As PivotGridField In pvtDetails.Fields
                If field.DataType IsNot Nothing AndAlso
                   field.DataType.FullName = "System.DateTime" Then
                    field.ValueFormat.FormatType = DevExpress.Utils.FormatType.DateTime
                    field.ValueFormat.FormatString = "d"
                End If
            Next
        Catch ex As Exception
            ' Logged as a warning with code 3141; a failure part way leaves earlier fields already
            ' formatted.
            GlobalVars.WriteLog(GlobalVars.ProcessID, (GlobalVars.RunInfo.View.ViewName), "Error applying pivot date field formats. " & ex.Message, False, "ApplyPivotDateFieldFormats", "Warning", 3141,
                    GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
        End Try

    End Sub

    ''' <summary>
    ''' Uses the button's checked state: checked shows group footers always, unchecked hides them.
    ''' </summary>
    Private Sub BtnEnableGroupFooterSummary_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnEnableGroupFooterSummary.ItemClick

        If btnEnableGroupFooterSummary.Checked = True Then
            btnEnableGroupFooterSummary.Checked = True
            GridView2.OptionsView.GroupFooterShowMode = DevExpress.XtraGrid.Views.Grid.GroupFooterShowMode.VisibleAlways
        Else
            btnEnableGroupFooterSummary.Checked = False
            GridView2.OptionsView.GroupFooterShowMode = DevExpress.XtraGrid.Views.Grid.GroupFooterShowMode.Hidden
        End If

    End Sub

    ''' <summary>
    ''' When checked, unbound data-field expressions are calculated from summary values instead of
    ''' the default mode.
    ''' </summary>
    Private Sub ChkUseSummaryTotals_CheckedChanged(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles chkUseSummaryTotals.CheckedChanged

        Try
            If chkUseSummaryTotals.Checked = True Then
                pvtDetails.OptionsData.DataFieldUnboundExpressionMode = DevExpress.XtraPivotGrid.DataFieldUnboundExpressionMode.UseSummaryValues
            Else
                pvtDetails.OptionsData.DataFieldUnboundExpressionMode = DevExpress.XtraPivotGrid.DataFieldUnboundExpressionMode.Default
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnSummaryStringType_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)

        If SelectedColumnName.StartsWith("@VDMEX.") = True Then
            ' The grid shows the column with no display format, matching a string result.
            GlobalVars.DvgSummaryView.Columns.Item(SelectedColumnName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.None
            Dim ColumnName As String = SelectedColumnName.Replace("@VDMEX.", "")
            Dim strWriter As StreamWriter
            strWriter = New StreamWriter(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(GlobalVars.GetExpressionsConnection(GlobalVars.RunInfo.View, ColumnName)) & "\" & ColumnName & ".vdmex")
            ' The two leading flags are written as fixed False and True values; the type name is
            ' the last !!-delimited part.
            strWriter.Write("!!False!!" & "True!!" & GlobalVars.DvgSummaryView.Columns.Item(SelectedColumnName).UnboundExpression & "!!" & "System.String!!")
            strWriter.Close()
            ' Called only after the file is written, so the warning follows a saved change.
            ExpressionDataTypeChangedWarning()
        End If

    End Sub

    ''' <summary>
    ''' Same file rewrite as the string handler, recording System.DateTime and giving the column a
    ''' DateTime display format.
    ''' </summary>
    Private Sub BtnSummaryDateTimeType_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnSummaryDateTimeType.ItemClick

        If SelectedColumnName.StartsWith("@VDMEX.") = True Then
            GlobalVars.DvgSummaryView.Columns.Item(SelectedColumnName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime
            Dim ColumnName As String = SelectedColumnName.Replace("@VDMEX.", "")
            Dim strWriter As StreamWriter
            strWriter = New StreamWriter(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(GlobalVars.GetExpressionsConnection(GlobalVars.RunInfo.View, ColumnName)) & "\" & ColumnName & ".vdmex")
            strWriter.Write("!!False!!" & "True!!" & GlobalVars.DvgSummaryView.Columns.Item(SelectedColumnName).UnboundExpression & "!!" & "System.DateTime!!")
            strWriter.Close()
            ExpressionDataTypeChangedWarning()
        End If

    End Sub

    ''' <summary>
    ''' Same file rewrite, recording System.Boolean with no display format.
    ''' </summary>
    Private Sub BtnSummaryBooleanType_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnSummaryBooleanType.ItemClick

        If SelectedColumnName.StartsWith("@VDMEX.") = True Then
            GlobalVars.DvgSummaryView.Columns.Item(SelectedColumnName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.None
            Dim ColumnName As String = SelectedColumnName.Replace("@VDMEX.", "")
            Dim strWriter As StreamWriter
            strWriter = New StreamWriter(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(GlobalVars.GetExpressionsConnection(GlobalVars.RunInfo.View, ColumnName)) & "\" & ColumnName & ".vdmex")
            strWriter.Write("!!False!!" & "True!!" & GlobalVars.DvgSummaryView.Columns.Item(SelectedColumnName).UnboundExpression & "!!" & "System.Boolean!!")
            strWriter.Close()
            ExpressionDataTypeChangedWarning()
        End If

    End Sub

    ''' <summary>
    ''' Same file rewrite, recording System.Int32 with a Numeric display format.
    ''' </summary>
    Private Sub BtnSummaryIntegerType_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnSummaryIntegerType.ItemClick

        If SelectedColumnName.StartsWith("@VDMEX.") = True Then
            GlobalVars.DvgSummaryView.Columns.Item(SelectedColumnName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric
            Dim ColumnName As String = SelectedColumnName.Replace("@VDMEX.", "")
            Dim strWriter As StreamWriter
            strWriter = New StreamWriter(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(GlobalVars.GetExpressionsConnection(GlobalVars.RunInfo.View, ColumnName)) & "\" & ColumnName & ".vdmex")
            strWriter.Write("!!False!!" & "True!!" & GlobalVars.DvgSummaryView.Columns.Item(SelectedColumnName).UnboundExpression & "!!" & "System.Int32!!")
            strWriter.Close()
            ExpressionDataTypeChangedWarning()
        End If

    End Sub

End Class
