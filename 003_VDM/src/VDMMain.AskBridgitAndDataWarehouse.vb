' Turns log rows and selected grid cells into prompts for the Bridgit chat. It also deletes saved
' expression and DBF files, copies data-warehouse settings into the current view, and opens the
' report or visualize designer for Bridgit. Two fields carry state between handlers: the grid
' right-click handler records the clicked row and grid, and the log handlers read them back. For
' the designer, CaptureBridgitDesignerOpener builds a deferred opener whose OpenAsync runs
' OpenBridgitDesignerAsync. That call saves the view through SaveBridgitViewBeforeDesigner when
' needed, finds or opens a ready designer, and hands the assistant to it. Option Compare Text
' makes the string comparisons here, such as the grid-name checks, case-insensitive.
Option Compare Text

Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.IO
Imports System.Runtime.InteropServices
Imports VB = Microsoft.VisualBasic
Imports System.Security.AccessControl
Imports CoreWCF
Imports DevExpress.AIIntegration
Imports DevExpress.AIIntegration.Blazor.Chat
Imports DevExpress.AIIntegration.Win
Imports System.Threading
Imports DevExpress.PivotGrid.LayoutBuilder.Utils
Imports System.Text
Imports System.Threading.Tasks.TaskScheduler
Imports DevExpress.AIIntegration.Chat
Imports DevExpress.Data
Imports DevExpress.ForecastingBarControl
Imports DevExpress.Utils
Imports DevExpress.Utils.Diagnostics
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.LayoutMode
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraTreeList.Nodes
Imports BRATAREX.MessagingManager

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

#Region "Declarations for VDM"
    ''' <summary>
    ''' Row handle of the log row last right-clicked in the Message column. The log handlers use it
    ''' when no data cells are selected. Until a click sets it, it holds 0, so the first data row is
    ''' the fallback.
    ''' </summary>
    Private SelectedLogRowNumber As Integer
    ''' <summary>
    ''' Name of the grid whose log context menu was last opened. Each log handler acts only when
    ''' this matches its own grid, so a click routed from the other grid's menu does nothing.
    ''' </summary>
    Private SelectedGridLogs As String

#End Region
#Region "Event Handlers for VDM"
    ''' <summary>
    ''' BridgitAI: Retrieves the selected logs and asks Bridgit about them.
    ''' </summary>
    Private Sub BtnAskBridgitAI_Logs_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAskBridgitAI_Logs.ItemClick
        ' When the check reports Bridgit as unavailable, the handler sends nothing and leaves the
        ' selection untouched.
        If IsBridgitUnavailableForSchemaRefresh() Then
            Return
        End If
        If SelectedGridLogs = "GridView7" Then
            ' GetSelectedCells yields one entry per cell, so the row handles are de-duplicated and
            ' negative (non-data) handles are dropped. For example, cells in rows 3, 3 and 5 give
            ' [3, 5], kept in selection order.
            Dim SelectedRows As List(Of Integer) = GridView7.GetSelectedCells.Select(Function(cell) cell.RowHandle).Distinct().Where(Function(rowHandle) rowHandle >= 0).ToList()
            ' With no data cells selected, the right-clicked row stands in for the selection.
            If SelectedRows.Count = 0 AndAlso SelectedLogRowNumber >= 0 Then
                SelectedRows.Add(SelectedLogRowNumber)
            End If
            Dim aMessage As String = "Could you please help me with this log? "
            Dim longMessage As Boolean
            ' One row produces the opener followed by that log's question on the same line. Two or
            ' more rows produce numbered "Log 1: ", "Log 2: " blocks separated by blank lines. If
            ' no row is found at all, the single-log opener is sent with no log text after it.
            If SelectedRows.Count > 1 Then
                aMessage = "Could you please help me with these logs?" + vbCrLf
                longMessage = True
            End If
            Dim logCounter As Integer = 1
            For Each SelectedRowNumber In SelectedRows
                ' Each field is read by column name through the typed GetGrid*Value helpers.
                ' ReturnQuestion then renders the collected values as the text placed in the
                ' prompt.
                Dim SelectedLogInfo = New Bridgit_LogInfo With {
                    .LogTime = GetGridDateValue(GridView7, SelectedRowNumber, "Log Time"),
                    .LogType = GetGridStringValue(GridView7, SelectedRowNumber, "Log Type"),
                    .Version = GetGridVersionValue(GridView7, SelectedRowNumber, "Version"),
                    .ProcessID = GetGridIntegerValue(GridView7, SelectedRowNumber, "Process"),
                    .Sessions = GetGridIntegerValue(GridView7, SelectedRowNumber, "Sessions"),
                    .MemUsage = GetGridIntegerValue(GridView7, SelectedRowNumber, "Mem Usage"),
                    .AvailableMemory = GetGridIntegerValue(GridView7, SelectedRowNumber, "Available Memory"),
                    .User = GetGridStringValue(GridView7, SelectedRowNumber, "User"),
                    .Workstation = GetGridStringValue(GridView7, SelectedRowNumber, "Workstation"),
                    .ErrorID = GetGridIntegerValue(GridView7, SelectedRowNumber, "ID"),
                    .Type = GetGridStringValue(GridView7, SelectedRowNumber, "Type"),
                    .ConnectionName = GetGridStringValue(GridView7, SelectedRowNumber, "Connection"),
                    .JobName = GetGridStringValue(GridView7, SelectedRowNumber, "Job"),
                    .Message = GetGridStringValue(GridView7, SelectedRowNumber, "Message")
                }
                If longMessage Then
                    aMessage += String.Format("Log {0}: ", logCounter) + SelectedLogInfo.ReturnQuestion() + vbCrLf + vbCrLf
                Else
                    aMessage += SelectedLogInfo.ReturnQuestion()
                End If
                logCounter += 1
            Next
            ' Each click starts a fresh chat titled "Logs" rather than adding to an existing
            ' conversation.
            BridgeIt_Form.StartNewChatWithPrompt("Logs", aMessage)
        End If
    End Sub
    ''' <summary>
    ''' Ask Bridgit to analyze details.
    ''' </summary>
    Private Sub BtnAskBridgit_Detail_Summary_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAskBridgit_Detail_Summary.ItemClick
        If IsBridgitUnavailableForSchemaRefresh() Then
            Return
        End If
        ' Any exception while building the prompt ends the handler without starting a chat or
        ' showing a message.
        Try
            Dim cellCount As Integer = GridView1.GetSelectedCells.Count
            If cellCount > 0 Then
                Dim aMessage As New System.Text.StringBuilder
                aMessage.Append("Please provide a written analytical summary of the data in this table:" + ControlChars.CrLf)
                ' The first pass writes the field names of the cells in the first selected row
                ' only. The header therefore matches the data only when every selected row has the
                ' same columns selected. Every name, including the last, is followed by a tab.
                Dim PreviousRowHandle As Integer = -1
                For Each cell As DevExpress.XtraGrid.Views.Base.GridCell In GridView1.GetSelectedCells
                    If PreviousRowHandle = -1 Then
                        PreviousRowHandle = cell.RowHandle
                    End If
                    If cell.RowHandle = PreviousRowHandle Then
                        aMessage.Append(cell.Column.FieldName + ControlChars.Tab)
                    End If
                Next
                aMessage.Append(ControlChars.CrLf)
                PreviousRowHandle = -1
                ' The second pass writes values and starts a new line whenever the row handle
                ' changes. Example: with visible columns A, B, C and cells B and C selected in
                ' rows 0 and 1, the text is "B\tC\t", a line break, "b0\tc0", a line break, then
                ' "b1\tc1".
                For Each cell As DevExpress.XtraGrid.Views.Base.GridCell In GridView1.GetSelectedCells
                    If PreviousRowHandle <> -1 AndAlso PreviousRowHandle <> cell.RowHandle Then
                        aMessage.Append(ControlChars.CrLf)
                    End If
                    PreviousRowHandle = cell.RowHandle
                    ' StringBuilder.Append(Object) appends nothing for Nothing, so an empty cell
                    ' leaves only its separator.
                    aMessage.Append(GridView1.GetRowCellValue(cell.RowHandle, cell.Column))
                    ' The tab is skipped only after a cell in the last visible column. A selection
                    ' ending in an earlier column therefore leaves a trailing tab on each line.
                    If cell.Column.VisibleIndex < (GridView1.VisibleColumns.Count - 1) Then
                        aMessage.Append(ControlChars.Tab)
                    End If
                Next
                BridgeIt_Form.StartNewChatWithPrompt("Details", aMessage.ToString)
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Ask Bridgit to analyze summary.
    ''' </summary>
    Private Sub BtnAskBridgit_Summary_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAskBridgit_Summary.ItemClick
        If IsBridgitUnavailableForSchemaRefresh() Then
            Return
        End If
        Try
            ' Same two-pass layout as the details handler, applied to GridView2, with the chat
            ' titled "Summary".
            Dim cellCount As Integer = GridView2.GetSelectedCells.Count
            If cellCount > 0 Then
                Dim aMessage As New System.Text.StringBuilder
                aMessage.Append("Please provide a written analytical summary of the data in this table:" + ControlChars.CrLf)
                Dim PreviousRowHandle As Integer = -1
                For Each cell As DevExpress.XtraGrid.Views.Base.GridCell In GridView2.GetSelectedCells
                    If PreviousRowHandle = -1 Then
                        PreviousRowHandle = cell.RowHandle
                    End If
                    If cell.RowHandle = PreviousRowHandle Then
                        aMessage.Append(cell.Column.FieldName + ControlChars.Tab)
                    End If
                Next
                aMessage.Append(ControlChars.CrLf)
                PreviousRowHandle = -1
                For Each cell As DevExpress.XtraGrid.Views.Base.GridCell In GridView2.GetSelectedCells
                    If PreviousRowHandle <> -1 AndAlso PreviousRowHandle <> cell.RowHandle Then
                        aMessage.Append(ControlChars.CrLf)
                    End If
                    PreviousRowHandle = cell.RowHandle
                    aMessage.Append(GridView2.GetRowCellValue(cell.RowHandle, cell.Column))
                    If cell.Column.VisibleIndex < (GridView2.VisibleColumns.Count - 1) Then
                        aMessage.Append(ControlChars.Tab)
                    End If
                Next
                BridgeIt_Form.StartNewChatWithPrompt("Summary", aMessage.ToString)
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' txtDataSetFilter
    ''' </summary>
    Private Sub txtDataSetFilter_TextChanged(sender As Object, e As EventArgs) Handles txtDataSetFilter.TextChanged
        ' Runs on every keystroke, so the view's post filter always matches the box text,
        ' including while it is only partly typed.
        GlobalVars.RunInfo.View.AdvancedFilteringPost = txtDataSetFilter.Text
    End Sub
    ''' <summary>
    ''' BridgitAI: Retrieves the selected logs and asks Bridgit about them.
    ''' </summary>
    Private Sub BtnAskBridgitAI_LogsService_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAskBridgitAI_LogsService.ItemClick
        If IsBridgitUnavailableForSchemaRefresh() Then
            Return
        End If
        ' Service-log counterpart of the GridView7 handler. It reads the same columns from
        ' GridView9 and builds the same prompt shape.
        If SelectedGridLogs = "GridView9" Then
            ' Distinct row handles in selection order; negative handles are dropped, as in the
            ' other log handler.
            Dim SelectedRows As List(Of Integer) = GridView9.GetSelectedCells.Select(Function(cell) cell.RowHandle).Distinct().Where(Function(rowHandle) rowHandle >= 0).ToList()
            If SelectedRows.Count = 0 AndAlso SelectedLogRowNumber >= 0 Then
                SelectedRows.Add(SelectedLogRowNumber)
            End If
            Dim aMessage As String = "Could you please help me with this log? "
            Dim longMessage As Boolean
            If SelectedRows.Count > 1 Then
                aMessage = "Could you please help me with these logs?" + vbCrLf
                longMessage = True
            End If
            Dim logCounter As Integer = 1
            For Each SelectedRowNumber In SelectedRows
                Dim SelectedLogInfo = New Bridgit_LogInfo With {
                    .LogTime = GetGridDateValue(GridView9, SelectedRowNumber, "Log Time"),
                    .LogType = GetGridStringValue(GridView9, SelectedRowNumber, "Log Type"),
                    .Version = GetGridVersionValue(GridView9, SelectedRowNumber, "Version"),
                    .ProcessID = GetGridIntegerValue(GridView9, SelectedRowNumber, "Process"),
                    .Sessions = GetGridIntegerValue(GridView9, SelectedRowNumber, "Sessions"),
                    .MemUsage = GetGridIntegerValue(GridView9, SelectedRowNumber, "Mem Usage"),
                    .AvailableMemory = GetGridIntegerValue(GridView9, SelectedRowNumber, "Available Memory"),
                    .User = GetGridStringValue(GridView9, SelectedRowNumber, "User"),
                    .Workstation = GetGridStringValue(GridView9, SelectedRowNumber, "Workstation"),
                    .ErrorID = GetGridIntegerValue(GridView9, SelectedRowNumber, "ID"),
                    .Type = GetGridStringValue(GridView9, SelectedRowNumber, "Type"),
                    .ConnectionName = GetGridStringValue(GridView9, SelectedRowNumber, "Connection"),
                    .JobName = GetGridStringValue(GridView9, SelectedRowNumber, "Job"),
                    .Message = GetGridStringValue(GridView9, SelectedRowNumber, "Message")
                }
                If longMessage Then
                    aMessage += String.Format("Log {0}: ", logCounter) + SelectedLogInfo.ReturnQuestion() + vbCrLf + vbCrLf
                Else
                    aMessage += SelectedLogInfo.ReturnQuestion()
                End If
                logCounter += 1
            Next
            BridgeIt_Form.StartNewChatWithPrompt("Logs", aMessage)
        End If
    End Sub
    ''' <summary>
    ''' Handles the GridView9 cell click event.
    ''' </summary>
    Private Sub GridView9_RowCellClick(sender As Object, e As RowCellClickEventArgs) Handles GridView9.RowCellClick
        ' Only a right-click on the Message column records the row and grid. Other clicks leave
        ' the stored row and grid unchanged. The popup opens at the cursor.
        If e.Button = MouseButtons.Right Then
            If e.Column Is GridView9.Columns("Message") Then
                SelectedLogRowNumber = e.RowHandle
                SelectedGridLogs = "GridView9"
                PMServiceLogs.ShowPopup(Control.MousePosition)
            End If
        End If
    End Sub
    ''' <summary>
    ''' ChkEmbeddedCTs
    ''' </summary>
    Private Sub ChkEmbeddedCTs_ItemClick(sender As Object, e As ItemClickEventArgs) Handles ChkEmbeddedCTs.ItemClick
        ' Both branches rebuild CommandText for every command table in ReportTables. The checked
        ' branch then also passes each entry of CommandTables to UpdateCT.
        If ChkEmbeddedCTs.Checked Then
            For Each vdmTable As VDMTable In GlobalVars.RunInfo.View.ReportTables
                If vdmTable.CommandTable Then
                    vdmTable.CommandText = ReturnCommandText(vdmTable.TableName)
                End If
            Next
            ' Indexed loop over the view's CommandTables list, in list order.
            For n As Integer = 0 To GlobalVars.RunInfo.View.CommandTables.Count - 1
                UpdateCT(GlobalVars.RunInfo.View.CommandTables(n))
            Next
        Else
            For Each vdmTable As VDMTable In GlobalVars.RunInfo.View.ReportTables
                If vdmTable.CommandTable Then
                    vdmTable.CommandText = ReturnCommandText(vdmTable.TableName)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' BtnDeleteExpression: Delete expression.
    ''' </summary>
    Private Sub BtnDeleteExpression_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnDeleteExpression.ItemClick
        Dim aReply As DialogResult
        ' The prompt names the node's first-column value. Only Yes deletes; No and Cancel both
        ' leave the file in place.
        aReply = ShowDevExpressYesNoCancelPrompt("Are you sure you'd like to delete the expression: " & NodeClicked.GetValue(0) & "?", "Delete", MessageBoxIcon.Warning)
        If aReply = DialogResult.Yes Then
            Try
                ' The path is {DefaultFormulasDirectory}\{database}\{name}.vdmex, with the
                ' connection named by the node's grandparent. For example, directory C:\F,
                ' database Sales and node Margin give C:\F\Sales\Margin.vdmex. File.Delete does
                ' not throw for a missing file, so the list is still refreshed in that case. Any
                ' other failure skips the refresh and shows the error message.
                File.Delete(String.Format("{0}\{1}\{2}.vdmex", GlobalVars.VDMSettings.DefaultFormulasDirectory, GlobalVars.AppConnections.ReturnConnection(NodeClicked.ParentNode.ParentNode.GetValue(0)).DConnection.Database, NodeClicked.GetValue(0)))
                ' Rebuilds the expression list under the clicked node's parent for the same
                ' connection, so the deleted entry disappears from the tree.
                PopulateTables.UpdateLoadExpressions(GlobalVars.AppConnections.ReturnConnection(NodeClicked.ParentNode.ParentNode.GetValue(0)), NodeClicked.ParentNode)
            Catch ex As Exception
                XtraMessageBox.Show(ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' BtnDeleteDBF: Delete DBF profile.
    ''' </summary>
    Private Sub BtnDeleteDBF_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnDeleteDBF.ItemClick
        Dim aReply As DialogResult
        aReply = ShowDevExpressYesNoCancelPrompt("Are you sure you'd like to delete the DBF: " & NodeClicked.GetValue(0) & "?", "Delete", MessageBoxIcon.Warning)
        If aReply = DialogResult.Yes Then
            Try
                ' Same per-database folder and naming as expressions, but with the .vdmdbf
                ' extension. As there, a missing file still leads to the refresh.
                File.Delete(String.Format("{0}\{1}\{2}.vdmdbf", GlobalVars.VDMSettings.DefaultFormulasDirectory, GlobalVars.AppConnections.ReturnConnection(NodeClicked.ParentNode.ParentNode.GetValue(0)).DConnection.Database, NodeClicked.GetValue(0)))
                ' The refresh runs only if the delete did not throw; any error skips it and shows
                ' the exception message.
                PopulateTables.UpdateDBFs(GlobalVars.AppConnections.ReturnConnection(NodeClicked.ParentNode.ParentNode.GetValue(0)), NodeClicked.ParentNode)
            Catch ex As Exception
                XtraMessageBox.Show(ex.Message)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Update ChkDataWarehouseDetails.
    ''' </summary>
    Private Sub ChkDataWarehouseDetails_CheckedChanged(sender As Object, e As ItemClickEventArgs) Handles ChkDataWarehouseDetails.CheckedChanged
        ' This handler only copies the checked state into the view. Marking the view as changed is
        ' left to the matching ItemClick handler further down.
        GlobalVars.RunInfo.ReturnView.DataWarehouseDetails = ChkDataWarehouseDetails.Checked
    End Sub
    ''' <summary>
    ''' Update ChkDatawarehouseSummary.
    ''' </summary>
    Private Sub ChkDatawarehouseSummary_CheckedChanged(sender As Object, e As ItemClickEventArgs) Handles ChkDatawarehouseSummary.CheckedChanged
        GlobalVars.RunInfo.ReturnView.DataWarehouseSummary = ChkDatawarehouseSummary.Checked
    End Sub
    ''' <summary>
    ''' Update ChkDataWarehouseAppendDetails.
    ''' </summary>
    Private Sub ChkDataWarehouseAppendDetails_CheckedChanged(sender As Object, e As ItemClickEventArgs) Handles ChkDataWarehouseAppendDetails.CheckedChanged
        GlobalVars.RunInfo.ReturnView.DataWarehouseDetailsAppend = ChkDataWarehouseAppendDetails.Checked
    End Sub
    ''' <summary>
    ''' Update ChkDatawarehouseAppendSummary.
    ''' </summary>
    Private Sub ChkDatawarehouseAppendSummary_CheckedChanged(sender As Object, e As ItemClickEventArgs) Handles ChkDatawarehouseAppendSummary.CheckedChanged
        GlobalVars.RunInfo.ReturnView.DataWarehouseSummaryAppend = ChkDatawarehouseAppendSummary.Checked
    End Sub
    ''' <summary>
    ''' Update CmbDatawarehouseDetailsConnection.
    ''' </summary>
    Private Sub CmbDatawarehouseDetailsConnection_EditValueChanged(sender As Object, e As DevExpress.XtraEditors.Controls.ChangingEventArgs) Handles CmbDatawarehouseDetailsConnection.EditValueChanging
        ' EditValueChanging fires before the editor commits, so the view takes the pending value
        ' from e.NewValue rather than from the editor.
        GlobalVars.RunInfo.ReturnView.DataWarehouseDetailsConnection = e.NewValue
    End Sub
    ''' <summary>
    ''' Update CmbDatawarehouseSummaryConnection.
    ''' </summary>
    Private Sub CmbDatawarehouseSummaryConnection_EditValueChanged(sender As Object, e As DevExpress.XtraEditors.Controls.ChangingEventArgs) Handles CmbDatawarehouseSummaryConnection.EditValueChanging
        GlobalVars.RunInfo.ReturnView.DataWarehouseSummaryConnection = e.NewValue
    End Sub
    ''' <summary>
    ''' Update TxtDatawarehouseDetailsTable.
    ''' </summary>
    Private Sub TxtDatawarehouseDetailsTable_EditValueChanged(sender As Object, e As DevExpress.XtraEditors.Controls.ChangingEventArgs) Handles TxtDatawarehouseDetailsTable.EditValueChanging
        ' Stores the table name as typed, taken from the pending value before the editor commits.
        GlobalVars.RunInfo.ReturnView.DataWarehouseDetailsTable = e.NewValue
    End Sub
    ''' <summary>
    ''' Update TxtDatawarehouseSummaryTable.
    ''' </summary>
    Private Sub TxtDatawarehouseSummaryTable_EditValueChanged(sender As Object, e As DevExpress.XtraEditors.Controls.ChangingEventArgs) Handles TxtDatawarehouseSummaryTable.EditValueChanging
        GlobalVars.RunInfo.ReturnView.DataWarehouseSummaryTable = e.NewValue
    End Sub
    ''' <summary>
    ''' ChkDataWarehouseDetails: Mark that changes were made.
    ''' </summary>
    Private Sub ChkDataWarehouseDetails_ItemClick(sender As Object, e As ItemClickEventArgs) Handles ChkDataWarehouseDetails.ItemClick
        ' Marks the view as changed on every click, whichever way the box is toggled.
        GlobalVars.ChangesMade()
    End Sub
    ''' <summary>
    ''' ChkDatawarehouseSummary: Mark that changes were made.
    ''' </summary>
    Private Sub ChkDatawarehouseSummary_ItemClick(sender As Object, e As ItemClickEventArgs) Handles ChkDatawarehouseSummary.ItemClick
        GlobalVars.ChangesMade()
    End Sub
    ''' <summary>
    ''' ChkDataWarehouseAppendDetails: Mark that changes were made.
    ''' </summary>
    Private Sub ChkDataWarehouseAppendDetails_ItemClick(sender As Object, e As ItemClickEventArgs) Handles ChkDataWarehouseAppendDetails.ItemClick
        GlobalVars.ChangesMade()
    End Sub
    ''' <summary>
    ''' ChkDatawarehouseAppendSummary: Mark that changes were made.
    ''' </summary>
    Private Sub ChkDatawarehouseAppendSummary_ItemClick(sender As Object, e As ItemClickEventArgs) Handles ChkDatawarehouseAppendSummary.ItemClick
        GlobalVars.ChangesMade()
    End Sub
    ''' <summary>
    ''' TxtDatawarehouseDetailsTable: On Enter, mark that changes were made.
    ''' </summary>
    Private Sub TxtDatawarehouseDetailsTable_Enter(sender As Object, e As EventArgs) Handles TxtDatawarehouseDetailsTable.Enter
        ' Entering the box marks the view as changed even if the user leaves without editing.
        GlobalVars.ChangesMade()
    End Sub
    ''' <summary>
    ''' CmbDatawarehouseDetailsConnection: On Enter, mark that changes were made.
    ''' </summary>
    Private Sub CmbDatawarehouseDetailsConnection_Enter(sender As Object, e As EventArgs) Handles CmbDatawarehouseDetailsConnection.Enter
        GlobalVars.ChangesMade()
    End Sub
    ''' <summary>
    ''' CmbDatawarehouseSummaryConnection: On Enter, mark that changes were made.
    ''' </summary>
    Private Sub CmbDatawarehouseSummaryConnection_Enter(sender As Object, e As EventArgs) Handles CmbDatawarehouseSummaryConnection.Enter
        GlobalVars.ChangesMade()
    End Sub
    ''' <summary>
    ''' TxtDatawarehouseSummaryTable: On Enter, mark that changes were made.
    ''' </summary>
    Private Sub TxtDatawarehouseSummaryTable_Enter(sender As Object, e As EventArgs) Handles TxtDatawarehouseSummaryTable.Enter
        GlobalVars.ChangesMade()
    End Sub
    ''' <summary>
    ''' BtnJobEmail: Edits the job's email notification.
    ''' </summary>
    Private Sub BtnJobEmail_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnJobEmail.ItemClick
        ' The dialog is modal; SchedulerJobChanges runs only when the dialog reports Saved.
        Dim EmailForm As New ASJobEmailForm
        EmailForm.ShowDialog()
        If EmailForm.Saved Then
            SchedulerJobChanges()
        End If
        EmailForm.Dispose()
        ' Clearing the selected object first makes the property grid rebind to ASJob and show any
        ' values the dialog changed.
        PropertyGridASJob.SelectedObject = Nothing
        PropertyGridASJob.SelectedObject = SchedulerVariables.ASJob
    End Sub
    ''' <summary>
    ''' PropertyGridBridgit: Handles changes to the property grid.
    ''' </summary>
    Private Sub PropertyGridBridgit_CellValueChanged(sender As Object, e As DevExpress.XtraVerticalGrid.Events.CellValueChangedEventArgs) Handles PropertyGridBridgit.CellValueChanged
        GlobalVars.ChangesMade()
    End Sub
    ''' <summary>
    ''' PropertyGridBridgit: Filter out unwanted properties from the property grid.
    ''' </summary>
    Private Sub PropertyGridBridgit_CustomPropertyDescriptors(sender As Object, e As DevExpress.XtraVerticalGrid.Events.CustomPropertyDescriptorsEventArgs) Handles PropertyGridBridgit.CustomPropertyDescriptors
        ' Only the root property list is replaced, marked by a missing PropertyDescriptor; nested
        ' properties keep their own descriptors. The grid then shows just these four settings in
        ' this order, skipping any the object lacks.
        If e.Context.PropertyDescriptor Is Nothing Then
            Dim newProps As New PropertyDescriptorCollection(Nothing)
            AddIfExists(e.Properties, newProps, "FRViewerBridgitSettings")
            AddIfExists(e.Properties, newProps, "FRDesignerBridgitSettings")
            AddIfExists(e.Properties, newProps, "VizDesignerBridgitSettings")
            AddIfExists(e.Properties, newProps, "VizViewerBridgitSettings")
            e.Properties = newProps
        End If
    End Sub
    Private Sub AddIfExists(source As PropertyDescriptorCollection, target As PropertyDescriptorCollection, propName As String)
        ' The collection indexer returns Nothing for an unknown name, which is how absent
        ' properties are skipped.
        Dim prop = source(propName)
        If prop IsNot Nothing Then
            target.Add(prop)
        End If
    End Sub

    ''' <summary>
    ''' True when the current view has something to query: jobs for a VoV view, non-blank editor SQL
    ''' when the advanced query is used, and otherwise at least one report field. IsVoV is tested
    ''' first, so a VoV view is judged by its jobs alone. With no current view the result is False.
    ''' </summary>
    Friend Function HasBridgitSourceQuery() As Boolean
        Dim vwInfo As ViewInfo = GlobalVars.RunInfo.ReturnView()
        If vwInfo Is Nothing Then Return False
        If vwInfo.IsVoV Then
            Return vwInfo.VoVJobs IsNot Nothing AndAlso vwInfo.VoVJobs.Count > 0
        ElseIf vwInfo.UseAdvancedQuery Then
            Return Not String.IsNullOrWhiteSpace(GetCurrentAdvancedQueryEditorSql())
        End If
        Return vwInfo.ReportFields IsNot Nothing AndAlso vwInfo.ReportFields.Count > 0
    End Function

    Friend Function CaptureBridgitFinishedReportOpener() As BridgitNativeDesignerOpener
        Return CaptureBridgitDesignerOpener(BridgitChatType.FRDesigner)
    End Function

    Friend Function CaptureBridgitVisualizeOpener() As BridgitNativeDesignerOpener
        Return CaptureBridgitDesignerOpener(BridgitChatType.VizDesigner)
    End Function

    ''' <summary>
    ''' Returns Nothing when the designer cannot be opened now. Otherwise it captures the current
    ''' view and connection for the returned opener.
    ''' </summary>
    Private Function CaptureBridgitDesignerOpener(ByVal kind As BridgitChatType) As BridgitNativeDesignerOpener
        If Not CanOpenBridgitDesigner(kind) Then Return Nothing
        Dim vwInfo = GlobalVars.RunInfo.ReturnView()
        Dim connInfo = GlobalVars.AppConnections.SelectedConnection
        Dim advancedSql As String = GetCurrentAdvancedQueryEditorSql()
        Dim viewQuery As String = VdmKnowledgeViewHelper.BuildCurrentViewQueryText(vwInfo, connInfo)
        ' The check closes over the view captured here, so it is evaluated against this view even
        ' if another view becomes current later.
        Dim currentCheck As Func(Of Boolean) = Function() IsAssignedBridgitDesigner(kind, vwInfo)
        ' RequiresSave uses the same test as OpenBridgitDesignerAsync: no view file name, or a
        ' name whose file does not exist. OpenAsync combines the caller's ownership check with
        ' currentCheck, so each ownership test also confirms the captured view is still the
        ' assigned one.
        Return New BridgitNativeDesignerOpener With {
            .RequiresSave = String.IsNullOrWhiteSpace(GlobalVars.CQVFileName) OrElse Not IO.File.Exists(GlobalVars.CQVFileName),
            .IsCurrent = currentCheck,
            .OpenAsync = Function(fileName, token, owns) OpenBridgitDesignerAsync(kind, token, Function() owns() AndAlso currentCheck(), fileName)
        }
    End Function

    Private Function CanOpenBridgitDesigner(ByVal kind As BridgitChatType) As Boolean
        ' Refuses while the form is closing, in view-only or encrypted mode, or without a current
        ' view. After that, the matching navigation item must be both enabled and visible.
        If IsDisposed OrElse Disposing OrElse GlobalVars.ViewOnly OrElse GlobalVars.EncryptedView OrElse GlobalVars.RunInfo.ReturnView() Is Nothing Then Return False
        Select Case kind
            Case BridgitChatType.FRDesigner
                Return nbiFinishedReportingDesigner.Enabled AndAlso nbiFinishedReportingDesigner.Visible
            Case BridgitChatType.VizDesigner
                Return nbiVisualizeDesigner.Enabled AndAlso nbiVisualizeDesigner.Visible
        End Select
        ' Any kind other than the two designers is refused.
        Return False
    End Function

    Private Shared Function FindReadyBridgitFinishedReportDesigner() As FinishedReporting
        ' Returns the first open FinishedReporting form that reports itself ready for the
        ' loaded-view message, or Nothing when none is.
        Return Application.OpenForms.OfType(Of FinishedReporting)().FirstOrDefault(Function(designer) designer.CanStartBridgitLoadedViewMessage())
    End Function

    Private Shared Function FindReadyBridgitDesigner(ByVal kind As BridgitChatType) As Form
        Select Case kind
            Case BridgitChatType.FRDesigner
                Return FindReadyBridgitFinishedReportDesigner()
            Case BridgitChatType.VizDesigner
                ' Same readiness test for open Visualize forms.
                Return Application.OpenForms.OfType(Of Visualize)().FirstOrDefault(Function(designer) designer.CanStartBridgitLoadedViewMessage())
            Case Else
                Return Nothing
        End Select
    End Function

    Private Function OpenBridgitFinishedReportDesignerAsync(ByVal token As CancellationToken, ByVal owns As Func(Of Boolean), Optional ByVal viewFileName As String = Nothing) As Task(Of BridgitWorkContextOpenResult)
        Return OpenBridgitDesignerAsync(BridgitChatType.FRDesigner, token, owns, viewFileName)
    End Function

    Private Function OpenBridgitVisualizeDesignerAsync(ByVal token As CancellationToken, ByVal owns As Func(Of Boolean), Optional ByVal viewFileName As String = Nothing) As Task(Of BridgitWorkContextOpenResult)
        Return OpenBridgitDesignerAsync(BridgitChatType.VizDesigner, token, owns, viewFileName)
    End Function

    ''' <summary>
    ''' Opens the designer through the same routines the form uses elsewhere.
    ''' OpenBridgitDesignerAsync calls it only for kinds that CanOpenBridgitDesigner accepted, so
    ''' the throw is not reached from there.
    ''' </summary>
    Private Sub OpenBridgitNativeDesigner(ByVal kind As BridgitChatType)
        Select Case kind
            Case BridgitChatType.FRDesigner
                OpenFinishedReport()
            Case BridgitChatType.VizDesigner
                OpenVisualizeDesigner()
            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(kind))
        End Select
    End Sub

    ''' <summary>
    ''' Opens or reuses the designer for kind and points the assistant at the loaded view. Every
    ''' refusal returns a result without an Owner instead of throwing; only cancellation throws.
    ''' </summary>
    Private Async Function OpenBridgitDesignerAsync(ByVal kind As BridgitChatType, ByVal token As CancellationToken, ByVal owns As Func(Of Boolean), Optional ByVal viewFileName As String = Nothing) As Task(Of BridgitWorkContextOpenResult)
        Dim vwInfo = GlobalVars.RunInfo.ReturnView()
        ' Cancellation is checked once before any work, and it is the only exit that throws.
        token.ThrowIfCancellationRequested()
        ' Every refusal returns a result with no Owner: no view, designer not allowed, caller no
        ' longer owns the request, or the view is not assigned to this designer.
        If vwInfo Is Nothing OrElse Not CanOpenBridgitDesigner(kind) OrElse Not owns() OrElse Not IsAssignedBridgitDesigner(kind, vwInfo) Then Return New BridgitWorkContextOpenResult()
        ' Saves only when the caller supplied a file name and the view has no existing file. An
        ' already-saved view keeps its file, and the supplied name is ignored.
        If Not String.IsNullOrWhiteSpace(viewFileName) AndAlso (String.IsNullOrWhiteSpace(GlobalVars.CQVFileName) OrElse Not IO.File.Exists(GlobalVars.CQVFileName)) Then
            Dim saveBlocker As String = SaveBridgitViewBeforeDesigner(viewFileName)
            If saveBlocker IsNot Nothing Then
                Return New BridgitWorkContextOpenResult With {.Message = saveBlocker}
            End If
        End If
        ' Reuses a ready designer when one is open. Otherwise it opens one and looks again; if
        ' still none is ready, an empty result is returned.
        Dim designer = FindReadyBridgitDesigner(kind)
        If designer Is Nothing Then
            OpenBridgitNativeDesigner(kind)
            designer = FindReadyBridgitDesigner(kind)
        End If
        If designer Is Nothing Then Return New BridgitWorkContextOpenResult()
        Select Case kind
            Case BridgitChatType.FRDesigner
                ' The token and ownership check are passed on, so the designer can itself cancel
                ' or refuse.
                Return Await CType(designer, FinishedReporting).PointBridgitAtLoadedView(token, owns)
            Case BridgitChatType.VizDesigner
                Return Await CType(designer, Visualize).PointBridgitAtLoadedView(token, owns)
            Case Else
                Return New BridgitWorkContextOpenResult()
        End Select
    End Function

    ''' <summary>
    ''' Returns Nothing on success. On failure it returns a user-facing message explaining why the
    ''' designer was not opened.
    ''' </summary>
    Private Function SaveBridgitViewBeforeDesigner(ByVal fileName As String) As String
        Const SaveSucceeded As Boolean = True
        Dim saved As Boolean
        Dim vwInfo As ViewInfo = GlobalVars.RunInfo.ReturnView()
        ' VoV views are saved with the .vdmv extension and other views with .vdm.
        Dim viewExtension As String = If(vwInfo.IsVoV, ".vdmv", ".vdm")
        Dim viewPath As String
        Try
            ' The resolver builds the path under the default Views folder. An ArgumentException
            ' from it is reported as an invalid file name.
            viewPath = ResolveBridgitViewSavePath(GlobalVars.VDMSettings.DefaultViewDirectory, fileName, viewExtension)
        Catch ex As ArgumentException
            Return "Please give me a valid view filename without a folder path. I'll save it in your regular Views folder."
        End Try
        ' An existing file or folder at that path is never overwritten; the user is asked for
        ' another name.
        If IO.File.Exists(viewPath) OrElse IO.Directory.Exists(viewPath) Then Return "That filename already exists in your Views folder. What different filename should I use?"
        ' These values are captured so the Finally block can restore them.
        Dim oldCQVFileName As String = GlobalVars.CQVFileName
        Dim oldViewName As String = vwInfo.ViewName
        Dim oldSaveViewWithData = GlobalVars.SaveViewWithData
        Try
            ' BridgitNewViewFile.WriteNew is given SaveView as its callback. The file name and
            ' view name are switched only after it returns without throwing.
            BridgitNewViewFile.WriteNew(viewPath, AddressOf SaveView)
            GlobalVars.CQVFileName = viewPath
            vwInfo.ViewName = viewPath
            saved = SaveSucceeded
        Catch ex As Exception
            ' Only the exception type is logged, tagged with the chat's Tag when it is a string.
            BridgitChatLogger.LogEvent(TryCast(AIChat?.Tag, String), "work_context.save_failed", New With {.ExceptionType = ex.GetType().Name}, "", "")
            Return "I couldn't save the view. Check the Views folder is writable or give me another filename. The Designer has not been opened."
        Finally
            GlobalVars.SaveViewWithData = oldSaveViewWithData
            If Not saved Then
                GlobalVars.CQVFileName = oldCQVFileName
                vwInfo.ViewName = oldViewName
            End If
        End Try
        ' Reached only after a successful save: it records the last file, stamps the app version,
        ' clears the unsaved flag, retitles the form and counts the save.
        GlobalVars.LastCQVFileName = viewPath
        vwInfo.Version = New Version(GlobalVars.AppVersion.ToString())
        GlobalVars.ViewChangesMade = False
        Me.Text = GetFormText(viewPath)
        GlobalVars.Usage.ViewsSaved += 1
        Return Nothing
    End Function
#End Region

End Class
