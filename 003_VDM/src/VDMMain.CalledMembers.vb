' Backs the main form with the report builder's SQL hand-off, search start-up, scheduler mail
' steps, reconnects and two service exports. Report builder SQL is written into the advanced query
' editor and read back until it matches; if the apply fails, the flag, parameters and page
' captured beforehand are put back. A bottom overlay bar offers save/reject for a query that ran,
' and the verdict is scored into the connection's knowledge. SearchVDMView either queues a VoV's
' views, starts a background search thread, or logs that there is nothing to search. Export
' Together builds one workbook, naming its sheets through a counter, and Calendar Detail flattens
' each appointment's jobs into a grid.
Option Compare Text

Imports System.IO
Imports System.Threading
Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraEditors
Imports DevExpress.AIIntegration.WinForms.Chat
Imports DevExpress.XtraTreeList.Nodes

' Members of VDMMain that its other pieces use.
Partial Public Class VDMMain

#Region "View reset state"

    ' Set when a view is reset; nothing reads them back yet.
    Private ExportPDF As Boolean
    Private ExportExcel As Boolean
    Private globaldate As Object
    Private globaltime As Object
    ' Cleared once a view exported with Uniview parameters or filters has applied them.
    Private ExportViewFiltersApply As Boolean
    ''' <summary>
    ''' Cleared at the start of every SearchVDMView run.
    ''' </summary>
    Private EditOrRemoveFilter As String = ""
    ' True while the mouse is held down on a detail grid for a column drag.
    Private DvgMouseDown As Boolean
    ' The DragOver caret of the advanced query editor is drawn on one Graphics made once.
    Private richEditGraphics As Graphics
    Private SelectedVDMView As String = ""
    ''' <summary>
    ''' ReadOnly fixes the list instance only; its items can still be added and removed.
    ''' </summary>
    Private ReadOnly SelectedVoVFormatting As New List(Of String)

    ' Navigation captions: the group names shown in the main navigation bar.
    Private Const FinishedReportsDesignerTabText As String = "Designer"
    ''' <summary>
    ''' This and VisualizeViewerTabText carry the same caption, so the text alone cannot tell the
    ''' two groups apart.
    ''' </summary>
    Private Const FinishedReportsViewerTabText As String = "Viewer"
    Private Const VisualizeGroupText As String = "Visualize"
    Private Const VisualizeViewerTabText As String = "Viewer"
    ''' <summary>
    ''' Each item's Name matches its field name; WithEvents lets Handles clauses bind to their
    ''' events.
    ''' </summary>
    Friend WithEvents NavBarItemDetails As New NavigationBarItem With {.Name = "NavBarItemDetails", .Caption = "Details"}
    Friend WithEvents NavBarItemSummary As New NavigationBarItem With {.Name = "NavBarItemSummary", .Caption = "Summary"}
    Friend WithEvents NavBarItemPivot As New NavigationBarItem With {.Name = "NavBarItemPivot", .Caption = "Pivot"}
    Friend WithEvents NavBarItemCharting As New NavigationBarItem With {.Name = "NavBarItemCharting", .Caption = "Charting"}
    Friend WithEvents NavBarItemNotes As New NavigationBarItem With {.Name = "NavBarItemNotes", .Caption = "Notes"}
    Friend WithEvents NavBarItemTotals As New NavigationBarItem With {.Name = "NavBarItemTotals", .Caption = "Totals"}
    Friend WithEvents btnAdvancedQuery As New DevExpress.XtraBars.BarButtonItem With {.Name = "btnAdvancedQuery", .Caption = "Advanced Query"}
    ' The right-click menu of the MDX cube tree.
    Friend WithEvents PMMDXCube As New DevExpress.XtraBars.PopupMenu()

#End Region

#Region "Report Builder SQL applied to Advanced Query"

    ''' <summary>
    ''' The chat id is the builder chat's Tag read as a string; with no chat, a non-string Tag or a
    ''' blank id nothing is logged. This and the two loggers below share that guard and log under
    ''' the ReportBuilder chat type with the chat's validation connection.
    ''' </summary>
    Private Sub LogAdvancedQueryEnableRequested(functionName As String)
        Dim chatId = TryCast(builderAiChat?.Tag, String)
        If String.IsNullOrWhiteSpace(chatId) Then Return
        BridgitChatLogger.LogEvent(chatId, "reportbuilder.advanced_query_enable_requested", New With {.Function = functionName}, ResolveReportBuilderValidationConnectionName(chatId), BridgitChatType.ReportBuilder.ToString())
    End Sub

    ''' <summary>
    ''' Only the SQL length is logged, not its text; a Nothing sql counts as length 0.
    ''' </summary>
    Private Sub LogReportBuilderSqlPrepared(sql As String)
        Dim chatId = TryCast(builderAiChat?.Tag, String)
        If String.IsNullOrWhiteSpace(chatId) Then Return
        BridgitChatLogger.LogEvent(chatId, "reportbuilder.sql_prepared", New With {.SqlLength = If(sql, "").Length}, ResolveReportBuilderValidationConnectionName(chatId), BridgitChatType.ReportBuilder.ToString())
    End Sub

    ''' <summary>
    ''' Same shape as the prepared event, so the two can be paired by chat id and length.
    ''' </summary>
    Private Sub LogReportBuilderSqlApplyFailed(sql As String)
        Dim chatId = TryCast(builderAiChat?.Tag, String)
        If String.IsNullOrWhiteSpace(chatId) Then Return
        BridgitChatLogger.LogEvent(chatId, "reportbuilder.sql_apply_failed", New With {.SqlLength = If(sql, "").Length}, ResolveReportBuilderValidationConnectionName(chatId), BridgitChatType.ReportBuilder.ToString())
    End Sub

    ''' <summary>
    ''' Writes the SQL into the editor and reads it back; a few tries are made because the editor
    ''' may still be switching pages. Throws when the editor never holds the SQL.
    ''' </summary>
    Private Async Function UpdateAdvancedQueryEditorWithRetryAsync(view As ViewInfo, sql As String) As Task
        ' Both sides go through the same normalizer, so only differences it keeps count as a
        ' mismatch; the compare is ordinal and ignores Option Compare Text.
        Dim expected = NormalizeAdvancedQueryEditorSqlReadback(sql)
        ' Three tries with a 100 ms wait after each failed one, so about 300 ms pass before the
        ' throw.
        For attempt = 1 To 3
            ' The SQL is written again on each try, because a write made while the editor was
            ' switching pages may not have stuck.
            ApplyBridgitSqlToAdvancedQueryEditor(sql)
            If String.Equals(NormalizeAdvancedQueryEditorSqlReadback(ResolveCurrentAdvancedQueryEditorSql()), expected, StringComparison.Ordinal) Then
                ' The view records the SQL only after the editor is confirmed to hold it, so the
                ' two never disagree on success.
                If view IsNot Nothing Then view.AdvancedDetails = sql
                Return
            End If
            Await Task.Delay(100)
        Next
        ' Callers see this after the third failed read-back; view.AdvancedDetails is then left
        ' unchanged.
        Throw New InvalidOperationException("The Advanced Query editor did not take the SQL.")
    End Function

    ''' <summary>The run button follows the view: it can run once advanced query is on with SQL in the editor.</summary>
    Private Async Function UpdateAdvancedQueryRunButtonAsync(view As ViewInfo) As Task
        ' Yields once, so work already queued on this context runs before the editor is read.
        Await Task.Yield()
        If view Is Nothing Then Return
        ' For example, UseAdvancedQuery on with only spaces in the editor leaves the button
        ' disabled.
        btnSearch.Enabled = view.UseAdvancedQuery AndAlso Not String.IsNullOrWhiteSpace(ResolveCurrentAdvancedQueryEditorSql())
    End Function

    ''' <summary>Puts back the advanced query flag, parameters, page and tab choice captured before the apply.</summary>
    Private Sub RestoreAdvancedQueryAfterReportBuilderApplyFailure(useAdvancedQuery As Boolean,
                                                                   parameterCount As Integer,
                                                                   selectedPageIndex As Integer,
                                                                   navigationBarItem As NavigationBarItem,
                                                                   setTabToDetails As Boolean)
        ' Every step sits in one Try, so a failure part-way leaves the later steps undone but
        ' still reaches Finally.
        Try
            Dim view = GlobalVars.RunInfo.ReturnView()
            If view IsNot Nothing Then
                view.UseAdvancedQuery = useAdvancedQuery
                ' Trims parameters added since the capture. A count of 2 with 5 present removes 3
                ' from index 2; a negative count removes none.
                If view.Parameters IsNot Nothing AndAlso parameterCount >= 0 AndAlso view.Parameters.Count > parameterCount Then
                    view.Parameters.RemoveRange(parameterCount, view.Parameters.Count - parameterCount)
                End If
            End If
            ' The checkbox is set after the view flag, so whatever its change handler reads
            ' already matches.
            chkUseAdvancedQuery.Checked = useAdvancedQuery
            ' A Nothing item or a negative page index leaves that part of the navigation as it is.
            If navigationBarItem IsNot Nothing Then NavBarMain.SelectedItem = navigationBarItem
            If selectedPageIndex >= 0 Then NavigationFrameMain.SelectedPageIndex = selectedPageIndex
        Catch
        Finally
            ' Restored in Finally, so the tab choice comes back even when the steps above throw.
            GlobalVars.SetTabToDetails = setTabToDetails
        End Try
    End Sub

#End Region

#Region "Report Builder successful query action bar"

    ''' <summary>
    ''' Hidden and docked to the bottom; the action bar is placed inside it by
    ''' EnsureReportBuilderSuccessfulQueryActionBar.
    ''' </summary>
    Friend WithEvents reportBuilderOverlayHost As New PanelControl With {.Name = "reportBuilderOverlayHost", .Dock = DockStyle.Bottom, .Visible = False, .BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder}
    Friend WithEvents ReportBuilderSuccessfulQueryActionBar As New PanelControl With {.Name = "ReportBuilderSuccessfulQueryActionBar", .Visible = False}
    Friend WithEvents lblReportBuilderSuccessfulQueryStatus As New LabelControl With {.Name = "lblReportBuilderSuccessfulQueryStatus", .Visible = False}
    Friend WithEvents btnReportBuilderSuccessfulQueryApprove As New SimpleButton With {.Name = "btnReportBuilderSuccessfulQueryApprove", .Text = "Save query"}
    Friend WithEvents btnReportBuilderSuccessfulQueryReject As New SimpleButton With {.Name = "btnReportBuilderSuccessfulQueryReject", .Text = "Not right"}
    ' Raised whenever the bar is shown or hidden again, so a pending delayed dismiss can tell it is stale.
    Private _reportBuilderReplayFeedbackDismissToken As Integer
    Private _reportBuilderSuccessfulQueryFeedbackStatusCompletion As TaskCompletionSource(Of Boolean)

    ''' <summary>
    ''' "approve" and "reject" are the two actions ApplyReportBuilderKnowledgeOutcomeAction scores;
    ''' it matches them after trimming and lower-casing.
    ''' </summary>
    Private Sub btnReportBuilderSuccessfulQueryApprove_Click(sender As Object, e As EventArgs) Handles btnReportBuilderSuccessfulQueryApprove.Click
        OnBuilderAiChatSuccessfulQueryFeedbackSelected("approve")
    End Sub

    Private Sub btnReportBuilderSuccessfulQueryReject_Click(sender As Object, e As EventArgs) Handles btnReportBuilderSuccessfulQueryReject.Click
        OnBuilderAiChatSuccessfulQueryFeedbackSelected("reject")
    End Sub

    ''' <summary>
    ''' Not truly asynchronous: the result comes back as an already completed task. It is Nothing
    ''' when there is no chat id or the registry holds no capture for it.
    ''' </summary>
    Private Function TryResolveReportBuilderSuccessfulQueryCaptureAsync() As Task(Of ReportBuilderSuccessfulQueryCapture)
        Dim chatId = TryCast(builderAiChat?.Tag, String)
        Dim capture As ReportBuilderSuccessfulQueryCapture = Nothing
        ' capture is forced back to Nothing on a failed lookup, so a value TryPeek left behind is
        ' never returned.
        If String.IsNullOrWhiteSpace(chatId) OrElse Not ReportBuilderPendingSuccessfulQueryRegistry.TryPeek(chatId, capture) Then capture = Nothing
        Return Task.FromResult(capture)
    End Function

    ''' <summary>
    ''' Records the user's verdict on the query as a retrieval outcome of the connection's
    ''' knowledge: approval scores it up, rejection down. Other actions are only logged.
    ''' </summary>
    Private Sub ApplyReportBuilderKnowledgeOutcomeAction(capture As ReportBuilderSuccessfulQueryCapture, action As String)
        If capture Is Nothing Then Return
        ' For example, " Approve " becomes "approve"; Nothing becomes "", which matches no case.
        Dim normalizedAction = If(action, "").Trim().ToLowerInvariant()
        Dim connectionName = ResolveReportBuilderValidationConnectionName(capture.ChatId)
        ' Logged before the Select, so unknown actions leave a log entry but no outcome.
        BridgitChatLogger.LogEvent(capture.ChatId, "reportbuilder.knowledge_outcome", New With {.action = normalizedAction}, connectionName, BridgitChatType.ReportBuilder.ToString())
        Select Case normalizedAction
            Case "approve"
                ' Approval and rejection carry opposite weights of the same size, 0.75 and -0.75,
                ' along with the row count and request revision captured when the query ran.
                RecordReportBuilderRetrievalOutcome(connectionName, capture.ChatId, "user_approved", 0.75, "The user approved the query.", capture.ResultRowCount, capture.UserRequestRevision)
            Case "reject"
                RecordReportBuilderRetrievalOutcome(connectionName, capture.ChatId, "user_rejected", -0.75, "The user rejected the query.", capture.ResultRowCount, capture.UserRequestRevision)
        End Select
    End Sub

    ''' <summary>Saves the approved query as query knowledge of its connection; True when it was stored.</summary>
    Private Function RecordReportBuilderHistoryKnowledgePair(chatId As String, capture As ReportBuilderSuccessfulQueryCapture) As Boolean
        If capture Is Nothing Then Return False
        ' A capture without its own chat id takes the caller's; this changes the capture object
        ' itself, so the caller sees the filled id.
        If String.IsNullOrWhiteSpace(capture.ChatId) Then capture.ChatId = chatId
        Return CaptureReportBuilderSuccessfulQuery(capture)
    End Function

    Private Sub SetReportBuilderSuccessfulQueryFeedbackVisible(visible As Boolean)
        If visible Then
            ShowReportBuilderSuccessfulQueryFeedback()
        Else
            ' Hiding is a status update with visible False and a blank message.
            SetReportBuilderSuccessfulQueryFeedbackStatus(False, "")
        End If
    End Sub

    ''' <summary>Sets the status without waiting for it to be dismissed.</summary>
    Private Sub SetReportBuilderSuccessfulQueryFeedbackStatus(visible As Boolean, message As String)
        ' The task is kept in a local and not awaited, so this returns at once and nothing the
        ' task ends with is raised here.
        Dim pending = SetReportBuilderSuccessfulQueryFeedbackStatusAsync(visible, message)
    End Sub

    Private Sub EnsureReportBuilderSuccessfulQueryActionBar()
        ' A Nothing Parent means the bar has not been assembled yet. Labels and buttons go into
        ' the bar and the bar into the host, so repeated calls add nothing twice.
        If ReportBuilderSuccessfulQueryActionBar.Parent Is Nothing Then
            ReportBuilderSuccessfulQueryActionBar.Controls.Add(lblReportBuilderSuccessfulQueryStatus)
            ReportBuilderSuccessfulQueryActionBar.Controls.Add(btnReportBuilderSuccessfulQueryApprove)
            ReportBuilderSuccessfulQueryActionBar.Controls.Add(btnReportBuilderSuccessfulQueryReject)
            reportBuilderOverlayHost.Controls.Add(ReportBuilderSuccessfulQueryActionBar)
        End If
        ' The host joins the form's controls once, where its bottom dock takes effect.
        If reportBuilderOverlayHost.Parent Is Nothing Then
            Controls.Add(reportBuilderOverlayHost)
        End If
    End Sub

    ''' <summary>The bar is as tall as its tallest child plus a margin, in scaled units.</summary>
    Private Sub SyncReportBuilderSuccessfulQueryActionBarHeight()
        ' Makes sure the controls exist first, so the sizes read below belong to the controls in
        ' use.
        EnsureReportBuilderSuccessfulQueryActionBar()
        Dim margin = GetScaledLength(6)
        Dim buttonHeight = Math.Max(btnReportBuilderSuccessfulQueryApprove.Height, GetScaledLength(24))
        Dim labelHeight = If(lblReportBuilderSuccessfulQueryStatus.Visible, lblReportBuilderSuccessfulQueryStatus.PreferredSize.Height, 0)
        ' Example at unscaled units: margin 6, button 23 raised to the 24 minimum, label hidden so
        ' 0; the height is 24 + 12 = 36.
        ReportBuilderSuccessfulQueryActionBar.Height = Math.Max(buttonHeight, labelHeight) + 2 * margin
        ' The host matches the bar's height exactly, so the docked strip shows no gap.
        reportBuilderOverlayHost.Height = ReportBuilderSuccessfulQueryActionBar.Height
    End Sub

    ''' <summary>Status text on the left, the two buttons on the right, the bar across the host.</summary>
    Private Sub LayoutReportBuilderOverlay()
        EnsureReportBuilderSuccessfulQueryActionBar()
        Dim bar = ReportBuilderSuccessfulQueryActionBar
        Dim margin = GetScaledLength(6)
        ' The bar always spans the host's full width at its current height.
        bar.SetBounds(0, 0, reportBuilderOverlayHost.ClientSize.Width, bar.Height)
        ' right is a cursor walked leftward from the bar's right edge, less one margin.
        Dim right = bar.ClientSize.Width - margin
        ' Reject is placed first, so it ends up rightmost with Approve to its left.
        For Each button In {btnReportBuilderSuccessfulQueryReject, btnReportBuilderSuccessfulQueryApprove}
            ' A hidden button takes no space, so the label gains that width.
            If Not button.Visible Then Continue For
            ' Widths only grow to the scaled 90 minimum; a wider button keeps its width.
            button.Width = Math.Max(button.Width, GetScaledLength(90))
            right -= button.Width
            ' Integer division centres the button vertically, rounding any odd pixel down.
            button.Location = New Point(right, (bar.ClientSize.Height - button.Height) \ 2)
            right -= margin
        Next
        lblReportBuilderSuccessfulQueryStatus.Location = New Point(margin, (bar.ClientSize.Height - lblReportBuilderSuccessfulQueryStatus.Height) \ 2)
        ' Bar width 600 and margin 6: right starts at 594, Reject takes 90 (504, then 498),
        ' Approve 90 (408, then 402), so the label gets 402 - 12 = 390. Math.Max stops a narrow
        ' bar from going negative.
        lblReportBuilderSuccessfulQueryStatus.Width = Math.Max(0, right - 2 * margin)
    End Sub

    Private Sub UpdateReportBuilderHostOverlayVisibility()
        ' Safe to call from any thread: off the UI thread it queues itself with BeginInvoke and
        ' returns without waiting.
        If reportBuilderOverlayHost.InvokeRequired Then
            reportBuilderOverlayHost.BeginInvoke(New MethodInvoker(AddressOf UpdateReportBuilderHostOverlayVisibility))
            Return
        End If
        ' The host is shown exactly when the bar is, so an empty strip never stays docked.
        reportBuilderOverlayHost.Visible = ReportBuilderSuccessfulQueryActionBar.Visible
        ' Brought to the front of the z-order so it is not covered by sibling controls.
        If reportBuilderOverlayHost.Visible Then reportBuilderOverlayHost.BringToFront()
    End Sub

    ''' <summary>
    ''' "successfulQuery" offers the save/reject buttons; any other mode shows only the status text.
    ''' </summary>
    Private Sub ApplyReportBuilderSuccessfulQueryActionBarMode(mode As String)
        ' The mode is trimmed and compared case-insensitively, so " SuccessfulQuery " offers the
        ' buttons too.
        Dim offersChoice = String.Equals(If(mode, "").Trim(), "successfulQuery", StringComparison.OrdinalIgnoreCase)
        btnReportBuilderSuccessfulQueryApprove.Visible = offersChoice
        btnReportBuilderSuccessfulQueryReject.Visible = offersChoice
        ' The default prompt appears only when no status is showing, so a message already set is
        ' kept.
        If offersChoice AndAlso Not lblReportBuilderSuccessfulQueryStatus.Visible Then
            lblReportBuilderSuccessfulQueryStatus.Text = "This query ran. Save it as a training example?"
            lblReportBuilderSuccessfulQueryStatus.Visible = True
        End If
    End Sub

    Private Sub UpdateReportBuilderSuccessfulQueryFeedbackChrome(message As String)
        ' The text is stored even when blank; visibility alone decides whether it shows.
        lblReportBuilderSuccessfulQueryStatus.Text = If(message, "")
        lblReportBuilderSuccessfulQueryStatus.Visible = Not String.IsNullOrWhiteSpace(message)
    End Sub

#End Region


#Region "Report Builder chat"

    ''' <summary>
    ''' Binds the standalone chat to the report being built. Without a descriptor factory (no
    ''' connection chosen) the chat is left showing only the notice.
    ''' </summary>
    Private Async Function AttachStandaloneBuilderChatToViewOrRestoreTargetAsync(chat As AIChatControl,
                                                                                 descriptorFactory As Func(Of Task(Of String)),
                                                                                 Optional notice As String = "") As Task
        ' A Nothing or disposed chat is skipped before anything touches it.
        If chat Is Nothing OrElse chat.IsDisposed Then Return
        If descriptorFactory Is Nothing Then
            ' With no factory the chat gets one assistant message holding the notice, or an empty
            ' one when notice is Nothing.
            chat.LoadMessages({New DevExpress.AIIntegration.Blazor.Chat.BlazorChatMessage(Microsoft.Extensions.AI.ChatRole.Assistant, If(notice, ""))})
            ' A blank descriptor clears the context chip.
            Await AiChatWebViewEnhancements.SetStandaloneContextChipAsync(chat, "")
            Return
        End If
        ' The factory is awaited before use, and the chat can be disposed meanwhile, so it is
        ' checked again below.
        Dim descriptor = Await descriptorFactory()
        If chat.IsDisposed Then Return
        Await AiChatWebViewEnhancements.SetStandaloneContextChipAsync(chat, If(descriptor, ""))
    End Function

    ''' <summary>The label the docked chat shows for its target: the view and its connection.</summary>
    Private Function BuildReportBuilderDockedDescriptorAsync() As Task(Of String)
        ' Example: ViewName "Sales.cqv" gives "Sales"; a missing view or blank name gives "New
        ' report".
        Dim viewName = If(GlobalVars.RunInfo?.ReturnView()?.ViewName, "")
        viewName = If(String.IsNullOrWhiteSpace(viewName), "New report", Path.GetFileNameWithoutExtension(viewName))
        Dim connectionName = If(GlobalVars.AppConnections?.SelectedConnection, "")
        ' With connection "Warehouse" the label is "Report Builder: Sales (Warehouse)"; with none
        ' it is "Report Builder: Sales".
        Return Task.FromResult(If(String.IsNullOrWhiteSpace(connectionName), $"Report Builder: {viewName}", $"Report Builder: {viewName} ({connectionName})"))
    End Function

    ''' <summary>A status the workflow made visible in the chat is kept on the chat's context.</summary>
    Private Sub RecordBuilderChatVisibleWorkflowStatus(status As String, runId As String)
        Dim chatId = TryCast(builderAiChat?.Tag, String)
        ' Both a chat id and a non-blank status are needed; otherwise nothing is recorded.
        If String.IsNullOrWhiteSpace(chatId) OrElse String.IsNullOrWhiteSpace(status) Then Return
        ' Recorded under the kind "status" with the workflow's run id.
        MarkBuilderChatVisibleWorkflowStatus(chatId, "status", runId, status)
    End Sub

    ''' <summary>
    ''' Checks the SQL against the report's connection off the UI thread. A SQL error goes back to
    ''' the chat for repair; an unavailable connection is only shown as status.
    ''' </summary>
    Private Async Sub ValidateReportBuilderSqlAsync(sql As String)
        Dim chatId = TryCast(builderAiChat?.Tag, String)
        If String.IsNullOrWhiteSpace(chatId) OrElse String.IsNullOrWhiteSpace(sql) Then Return
        ' The shared counter is raised and captured before any await. A later call raises it
        ' again, so the captured value identifies this run when it is handed on with an error.
        builderChatValidationGeneration += 1
        Dim generation = builderChatValidationGeneration
        Dim connectionName = ResolveReportBuilderValidationConnectionName(chatId)
        ' Falls back to the selected connection when the chat has none of its own.
        If String.IsNullOrWhiteSpace(connectionName) Then connectionName = GlobalVars.AppConnections.SelectedConnection
        UpdateBuilderChatAutomationStatusForChat(chatId, "Validating SQL...")
        Dim failure As ReportBuilderDatabaseFailure = Nothing
        Try
            ' Runs on the thread pool; any exception from it becomes an Unavailable failure, so it
            ' never escapes this Async Sub.
            failure = Await Task.Run(Function() TryValidateReportBuilderSql(chatId, connectionName, sql))
        Catch ex As Exception
            failure = ReportBuilderDatabaseFailure.Unavailable(ex.Message)
        End Try
        ' The "Validating" status is cleared whatever the outcome, before the result is acted on.
        UpdateBuilderChatAutomationStatusForChat(chatId, "")
        ' Nothing means the SQL passed, and nothing more is shown.
        If failure Is Nothing Then Return
        ' Only SQL errors go back to the chat for repair; other failures, such as an unreachable
        ' connection, only replace the status text.
        If failure.Kind = ReportBuilderDatabaseFailureKind.DatabaseSql Then
            SendReportBuilderValidationErrorToChat(chatId, generation, connectionName, failure.Message, "")
        Else
            UpdateBuilderChatAutomationStatusForChat(chatId, failure.Message)
        End If
    End Sub

#End Region

#Region "Bridgit designers"

    ''' <summary>The designer request still belongs to the view it was made for, and that designer can open.</summary>
    Private Function IsAssignedBridgitDesigner(kind As BridgitChatType, view As ViewInfo) As Boolean
        ' ReferenceEquals needs the very same instance, so a view reloaded or switched since the
        ' request does not match.
        Return view IsNot Nothing AndAlso ReferenceEquals(GlobalVars.RunInfo.ReturnView(), view) AndAlso CanOpenBridgitDesigner(kind)
    End Function

    ''' <summary>The same data test the designers make before opening: rows in the results.</summary>
    Private Function HasBridgitDesignerData(kind As BridgitChatType) As Boolean
        ' Multi-query runs count as having data when any table has rows; tables of 0 and 3 rows
        ' give True.
        If RunInfo.MultiQuery Then
            Return RunInfo.MultiQueryDS IsNot Nothing AndAlso RunInfo.MultiQueryDS.Tables.Cast(Of DataTable)().Any(Function(table) table.Rows.Count > 0)
        End If
        ' Single-query runs test the filtered binding table; Nothing or zero rows gives False.
        Return AppConnections.BindingTableFiltered IsNot Nothing AndAlso AppConnections.BindingTableFiltered.Rows.Count > 0
    End Function

    ''' <summary>
    ''' The full path for a bare view file name in the folder; the extension is added when missing.
    ''' Throws ArgumentException for a blank name, a folder part or invalid characters.
    ''' </summary>
    Private Shared Function ResolveBridgitViewSavePath(folder As String, fileName As String, extension As String) As String
        Dim name = If(fileName, "").Trim()
        ' Rejects blanks, invalid characters, anything with a folder part, and "." or "..". For
        ' example, "sub\Sales" and ".." throw, while "Sales" passes.
        If name = "" OrElse name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse name <> Path.GetFileName(name) OrElse name = "." OrElse name = ".." Then
            Throw New ArgumentException("A bare view file name is required.", NameOf(fileName))
        End If
        ' The extension test ignores case, so "Sales.CQV" with ".cqv" is kept as is, and "Sales"
        ' becomes "Sales.cqv".
        If Not String.Equals(Path.GetExtension(name), extension, StringComparison.OrdinalIgnoreCase) Then name &= extension
        Return Path.Combine(folder, name)
    End Function

    ''' <summary>Writes the current view to the given file the way Save does, then points back at the view's own file.</summary>
    Private Sub SaveView(fileName As String)
        ' The save calls take no file name, so the target reaches them only through
        ' GlobalVars.CQVFileName.
        Dim previousFileName = GlobalVars.CQVFileName
        Try
            GlobalVars.CQVFileName = fileName
            Dim view = RunInfo.ReturnView()
            ' VoV views and plain views use different save routines.
            If view.IsVoV Then
                CustomView.SaveVoVQuery(view, False, True)
            Else
                CustomView.SaveCustomQuery(view, True)
            End If
        Finally
            ' Restored in Finally, so the view's own file name comes back even when the save
            ' throws.
            GlobalVars.CQVFileName = previousFileName
        End Try
    End Sub

#End Region

#Region "Libraries"

    ''' <summary>
    ''' Event-handler signatures let the library actions below be attached directly to menu item
    ''' events.
    ''' </summary>
    Private Sub CopyVariableFilterToLibrary(sender As Object, e As EventArgs)
        AddSelectedViewVariableFilterToVariableFilterLibrary()
    End Sub

    Private Sub ApplySelectedParameterLibraryParameterToCurrentView(sender As Object, e As EventArgs)
        ApplySelectedLibraryParameterToCurrentView()
    End Sub

    ''' <summary>Removes every selected parameter node, or the focused one when none is selected.</summary>
    Private Sub DeleteSelectedParameterLibraryParameterNodes(sender As Object, e As EventArgs)
        ' Copied into a list first, so removing nodes does not change the selection while it is
        ' being walked.
        Dim nodes = parameterLibraryTree.Selection.Cast(Of TreeListNode)().Where(Function(node) IsParameterLibraryParameterNode(node)).ToList()
        ' With no selected parameter node, the focused one is used, but only if it is a parameter
        ' node.
        If nodes.Count = 0 AndAlso IsParameterLibraryParameterNode(parameterLibraryTree.FocusedNode) Then nodes.Add(parameterLibraryTree.FocusedNode)
        For Each node In nodes
            RemoveParameterLibraryParameter(node)
        Next
    End Sub

    Private Sub RenameSelectedParameterLibraryCategory(sender As Object, e As EventArgs)
        ' Acts only when the focused node is a category; any other node is ignored.
        If IsParameterLibraryCategoryNode(parameterLibraryTree.FocusedNode) Then RenameParameterLibraryCategory(parameterLibraryTree.FocusedNode)
    End Sub

    Private Sub DeleteSelectedParameterLibraryCategory(sender As Object, e As EventArgs)
        If IsParameterLibraryCategoryNode(parameterLibraryTree.FocusedNode) Then RemoveParameterLibraryCategory(parameterLibraryTree.FocusedNode)
    End Sub

    ''' <summary>Hints come back once the context menu is gone.</summary>
    Private Sub ParameterLibraryTree_PopupMenuClosed(sender As Object, e As EventArgs)
        ' Any failure while turning hints back on is swallowed, so closing the menu never raises.
        Try
            parameterLibraryToolTipController.Active = True
        Catch
        End Try
    End Sub

#End Region

#Region "Search"

    ' Run at the end of the summary thread: the detail process then binds the summary on the UI thread.
    Public SummaryThreadBind As New MethodInvoker(AddressOf FinishBindSummary)
    ''' <summary>
    ''' A delegate kept for binding the group-by speed-filtering results to the grid.
    ''' </summary>
    Private CallGroupBySpeedFilteringBindToDvg As New MethodInvoker(AddressOf DataBindGroupBySpeedFilteringToDataGrid)
    ' Count of rows handled by the current search run.
    Public rj As Integer = 0

    ''' <summary>
    ''' Starts the current view's search. A VoV runs its views one after another; a view with report
    ''' fields, advanced SQL, DeepSee or imported command fields is searched on a background thread;
    ''' anything else is logged as nothing to search (131) and ends the run.
    ''' </summary>
    Public Sub SearchVDMView()
        ' Row count, filter choice and the filter list are cleared on every run.
        tssRowCount.Caption = ""
        EditOrRemoveFilter = ""
        DVFilterArrayList.Clear()
        ' When only the SQL is being viewed, errors, grids and the dataset are left as they are.
        If GlobalVars.ViewSQLQuery = False Then
            VDMError = 0
            ClearDvgs()
            ResetDS()
        End If
        ' LoadedView follows the open file; with no file it keeps its earlier value.
        If CQVFileName <> "" Then LoadedView = CQVFileName

        StartSearchTime = DateTime.Now
        tmrSearch.Start()
        ExecuteQuery = True
        ' Client-side grouping is taken from the checkbox at search time, not when the box
        ' changes.
        RunInfo.View.CSGrouping = chkClientSideGrouping.Checked

        ' Upper-casing makes ".vdmv" and ".VDMVE" both count as VoV files; EndsWith looks at the
        ' last characters only.
        If CQVFileName.ToUpper.EndsWith("VDMV") OrElse CQVFileName.ToUpper.EndsWith("VDMVE") Then
            RunInfo.IsVoV = True
            Usage.VoVsSearched += 1
            ' A fresh job list for every run, so jobs from an earlier run are never carried over.
            RunInfo.VoVQ.Jobs = New List(Of String)
            ' When the VoV has saved data loaded, the list stays empty and no view is queued.
            If Not (HasSavedData AndAlso ReportHasLoadedDataSet(RunInfo.VoV)) Then
                For Each job In RunInfo.VoV.VoVJobs
                    RunInfo.VoVQ.Jobs.Add(job.ViewName)
                Next
            End If
            ' Returning here keeps VoV files out of the single-view path below.
            RunVoVJob()
            Return
        End If

        ' Any one condition is enough to search. Under Option Compare Text, a Type of "vov" also
        ' matches "VoV".
        If lstReportFields.Items.Count <> 0 OrElse (RunInfo.Type = "VoV" AndAlso RunInfo.View.ReportFields.Count <> 0) OrElse ReadAdvancedQueryEditorSqlText() <> "" OrElse AppConnections.DeepSeeEngaged OrElse ImportCommandFields Then
            ' Search, open, recent and reset stay disabled while the thread runs, so no second
            ' search can start over this one.
            btnSearch.Enabled = False
            btnViewSqlQuery.Enabled = False
            iOpen.Enabled = False
            RecentToolStripMenuItem.Enabled = False
            ResetToolStripMenuItem.Enabled = False
            btnAbortSearch.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
            ' With imported command fields, AdvancedSearchString keeps the value it already had.
            If Not ImportCommandFields Then AdvancedSearchString = ReadAdvancedQueryEditorSqlText()
            ProgressBar1.EditValue = 0
            ProgressBar1.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
            tmrVDM.Enabled = True
            tmrVDM.Start()
            ' Evidence is registered before the thread starts, so it exists before any result can
            ' arrive.
            RegisterReportBuilderRunEvidenceBeforeDispatch()
            ' A background thread does not keep the process alive at exit.
            Dim searchThread As New Thread(AddressOf SearchData) With {.IsBackground = True, .Name = "UpdateThread"}
            searchThread.Start()
        Else
            ' No search will run, so the in-progress flag is cleared before the log and the error
            ' display.
            AppConnections.SearchInProgress = False
            WriteLog(ProcessID, RunInfo.View.ViewName, "Please add items to search. Nothing to Search", False, "SearchVDMView - VDMMain", "Error", 131, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            ProgressBar1.EditValue = 0
            ProgressBar1.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
            tmrVDM.Enabled = False
            tmrSearch.Stop()
            BindViewErrors()
            PrepBadges()
            ' A scheduler run still finishes its job, and a VoV moves on to its next view; other
            ' types stop here.
            Select Case RunInfo.Type
                Case "Scheduler"
                    SchedulerPostProcessing()
                    ProcASJob(True)
                Case "VoV"
                    RunVoVJob()
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Sends the job's attachment mail, then its summary mail with the error list; post-command and
    ''' PowerShell steps run only when the job had no errors. Web exports send only the web mail.
    ''' </summary>
    Private Sub SchedulerPostProcessing()
        Dim queued = RunInfo.SchedulerJob
        ' Web exports send only their own mail and skip every step below.
        If RunInfo.WebExport Then
            queued.Job.SendWREmail()
            Return
        End If
        queued.Job.SendEmailAttachments()
        Dim subject As String
        ' Example: SSJobName "Nightly.job" gives "Nightly Master Job" for a master job, "Nightly"
        ' with no schedule, and otherwise the schedule's subject.
        If RunInfo.MasterJob Then
            subject = Path.GetFileNameWithoutExtension(queued.Job.SSJobName) & " Master Job"
        ElseIf queued.Schedule Is Nothing Then
            subject = Path.GetFileNameWithoutExtension(queued.Job.SSJobName)
        Else
            subject = queued.Schedule.Subject
        End If
        ' The summary mail is sent whether or not the job had errors and carries the error list.
        queued.Job.SendEmail(subject, queued.Job.View, queued.HadErrors, queued.ErrorList)
        ' Post-command and PowerShell steps run only after an error-free job.
        If Not queued.HadErrors Then
            queued.Job.PostCommandProcessing()
            queued.Job.PostPowerShellProcessing()
        End If
    End Sub

    ''' <summary>Asks each connection still searching to cancel its running query.</summary>
    Private Sub AbortSearch(connections As List(Of ConnectionSchema))
        For Each connection In connections
            ' Each cancel has its own Try, so one failing connection is logged and the rest are
            ' still asked.
            Try
                connection.CancelActiveQuery()
            Catch ex As Exception
                WriteLog(ProcessID, RunInfo.View.ViewName, "Error aborting search. " & ex.Message, False, "AbortSearch", "Error", 11590, connection, Nothing)
            End Try
        Next
    End Sub

    ''' <summary>Lists the view's tables (report tables and the source tables that own links) with their connections and the report fields taken from each.</summary>
    Private Sub ViewSchema()
        Dim view = RunInfo.ReturnView()
        If view Is Nothing Then Return
        Dim text As New System.Text.StringBuilder()
        ' Union yields each table once even when it sits in both lists.
        For Each table In view.ReportTables.Union(view.VDMSourceTables)
            text.AppendLine($"{table.TableName} ({table.Connection})")
            For Each field In view.ReportFields
                Dim fieldText = Convert.ToString(field.Value)
                ' Example: under table "Orders", "orders.Total" lists as "Total", while
                ' "OrdersArchive.Total" does not match because the dot is required.
                If fieldText.StartsWith(table.TableName & ".", StringComparison.OrdinalIgnoreCase) Then text.AppendLine("    " & fieldText.Substring(table.TableName.Length + 1))
            Next
        Next
        ' Owned by the form; a view without tables shows a fixed line instead of an empty box.
        XtraMessageBox.Show(Me, If(text.Length = 0, "The view has no tables.", text.ToString()), "View Schema")
    End Sub

#End Region

#Region "Logs, profiles, connections"

    ' Encrypted values kept while a profile or job is written.
    Private FTPPassword As String
    Private ExcelPassword As String
    Private DatabaseLoginUsername As String
    Private PDFEncryptedPassword As String
    Private ProfileMailServerPassword As String
    Private ProfileEmailTransport As String
    Private ProfileGraphTenantId As String
    Private ProfileGraphClientId As String
    Private ProfileGraphClientSecret As String

    Private Sub ApplySessionLogs(logs As DataTable)
        GridSessionLogs.DataSource = logs
    End Sub

    Private Sub ApplyServiceLogs(logs As DataTable)
        GridServiceLogs.DataSource = logs
    End Sub

    ''' <summary>
    ''' Re-opens a dropped connection off the UI thread; while it runs the connection stays in
    ''' ConnectionsTryingToReopen, so the heartbeat asks no second reopen. The heartbeat lets go of it
    ''' first: ReOpenConnection waits while the connection is in ConnectionsInHeartbeat.
    ''' </summary>
    Private Async Sub StartReopen(connectionName As String)
        ' Removed from the heartbeat set first, so ReOpenConnection does not wait on it.
        AppConnections.ConnectionsInHeartbeat.Remove(AppConnections.ReturnConnection(connectionName))
        Try
            ' The reopen runs on the thread pool, and the await resumes on the caller's context.
            Await Task.Run(Function() AppConnections.ReOpenConnection(connectionName))
        Finally
            ' In Finally, so the status is refreshed even when the reopen throws; it shows the
            ' selected connection, which need not be the reopened one.
            SetConnectionStatusAndInfo(AppConnections.ReturnConnection(AppConnections.SelectedConnection), False)
        End Try
    End Sub

    Private Sub StartCoVReopen(connection As ConnectionSchema)
        ' Adapts a connection object to the name-based reopen.
        StartReopen(connection.ConnectionName)
    End Sub

#End Region

#Region "Crystal import"

    ''' <summary>A bracketed member becomes the view's parameter or the field's own column name.</summary>
    Private Function ReplaceCrystalReportMemberMatch(match As System.Text.RegularExpressions.Match, currentReport As ViewInfo) As String
        ' Group 1 of the match is used as the member text inside the brackets.
        Dim member = match.Groups(1).Value
        Dim parameterPath = NormalizeCrystalImportedParameterPath(member, currentReport)
        ' A member recognised as a parameter keeps its brackets around the parameter path; Nothing
        ' means it is not a parameter.
        If parameterPath IsNot Nothing Then Return "[" & parameterPath & "]"
        Return "[" & NormalizeCrystalImportedDataMember(member, GetCrystalFinishedReportDataMember(currentReport)) & "]"
    End Function

#End Region

#Region "Saved VoV data"

    ''' <summary>Copies the saved tables of a VoV file into target; False when it saved none.</summary>
    Private Function GetLoadedDataSet(report As ViewInfo, connection As ConnectionSchema, ByRef target As DataSet, fileName As String) As Boolean
        ' Returns False without touching target when the report has no saved tables.
        If Not ReportHasLoadedDataSet(report) Then Return False
        ' The copy is named "VDMSavedVoV" and replaces whatever target held.
        target = CopyDataSet(report.LoadedDataSet, "VDMSavedVoV")
        ' Logged as info with code 11476 under the VoV file's name.
        WriteLog(ProcessID, fileName, "Loaded the saved VoV data.", False, "GetLoadedDataSet", "Info", 11476, connection, Nothing)
        Return True
    End Function

    Private Sub BindVoVDataSet()
        ' Binds dsVoV's primary tables before switching to the details tab, so the tab opens on
        ' bound data.
        BindCompletedVoVPrimaryTables(dsVoV)
        ShowDetailsTabForLoadedData()
    End Sub

#End Region

#Region "Knowledge selection and tables"

    ''' <summary>The text a stored query is matched on: what it is, what it was asked for and what it returns.</summary>
    Private Shared Function BuildQueryKnowledgeSearchText(query As KnowledgeSuccessfulQuery) As String
        If query Is Nothing Then Return ""
        ' Blank parts are dropped, and Nothing lists count as empty. Title "Sales by region" with
        ' phrases {"revenue","area"} gives "Sales by region revenue area" followed by any further
        ' parts.
        Return String.Join(" ", {query.Title, query.Description, query.UserRequest, String.Join(" ", If(query.SearchPhrases, New List(Of String)())),
                                 query.OutputSummary, query.FilterSummary, String.Join(" ", If(query.ResultColumns, New List(Of String)()))}.
                           Where(Function(part) Not String.IsNullOrWhiteSpace(part)))
    End Function

    Private Shared Function BuildUserMemorySearchText(memory As KnowledgeUserMemory) As String
        If memory Is Nothing Then Return ""
        ' Same joining as the query text: kind, scope and content, without blank parts.
        Return String.Join(" ", {memory.Kind, memory.Scope, memory.Content}.Where(Function(part) Not String.IsNullOrWhiteSpace(part)))
    End Function

    ' The tables added to the view, one item per table with its connection name in Tag.
    Friend WithEvents lstReportTables As New ListView With {.Name = "lstReportTables", .View = View.List, .Visible = False}

#End Region

#Region "MCP job runs"

    ' Follows master-job runs started through MCP so their executions and outputs can be read back.
    Private ReadOnly mcpJobRunObserver As New VdmMcpJobRunObserver()

    Friend Function GetMcpJobRun(runId As String, offset As Integer, limit As Integer) As Object
        ' A direct pass-through; paging through offset and limit is left to the observer.
        Return mcpJobRunObserver.Describe(runId, offset, limit)
    End Function

    Friend Function ReadMcpJobOutput(runId As String, outputId As String, offsetBytes As Integer, maxBytes As Integer, cancellationToken As CancellationToken) As Object
        ' Output is read in byte ranges, and the token lets the caller stop a long read.
        Return mcpJobRunObserver.ReadOutput(runId, outputId, offsetBytes, maxBytes, cancellationToken)
    End Function

#End Region

#Region "Service: Export Together and Calendar Detail"

    ' Joined from the other version's VDMMain (VDM/VDMMain.127.vb, VDM/VDMMain.126.vb). Root holds its
    ' CurrentInfo as GlobalVars.RunInfo, StartWait/StopWait as ShowProgressPanel/CloseProgressPanel,
    ' CombinedExportForm's items as Details/Summary/Pivot/Chart and an appointment's jobs as "Jobs".

    Private Sub BtnExportTogether_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnExportTogether.ItemClick
        Dim FilePath As String = ""

        SaveFileDialog1.Filter = "Excel files|*.xlsx"
        ' The name is blanked first, so a cancelled dialog leaves FileName "" and the export stops
        ' at the check below.
        SaveFileDialog1.FileName = FilePath
        SaveFileDialog1.ShowDialog()
        FilePath = SaveFileDialog1.FileName
        If FilePath = "" Then
            Exit Sub
        End If
        ' List and counter are reset before each export, so sheet naming starts again at the first
        ' name.
        GlobalVars.RunInfo.ExportList = New List(Of String)
        GlobalVars.RunInfo.ExportName = 0
        Dim pls As DevExpress.XtraPrinting.IPrintingSystem = New DevExpress.XtraPrinting.PrintingSystem()
        ' Every export gets a new printing system and composite link.
        GlobalVars.RunInfo.ExportLink = New DevExpress.XtraPrintingLinks.CompositeLink(pls)
        Dim sheets As DevExpress.XtraPrinting.PrintingSystemBase = GlobalVars.RunInfo.ExportLink.PrintingSystem
        ' The handler is added to this click's new printing system, so handlers never pile up on
        ' one system.
        AddHandler sheets.XlSheetCreated, AddressOf OnXlSheetCreated
        Dim comb As New CombinedExportForm
        Dim result As DialogResult
        ' The dialog fills ExportList with the chosen parts.
        result = comb.ShowDialog

        ' With nothing chosen, no link is made and no file is written.
        If GlobalVars.RunInfo.ExportList.Count > 0 Then
            For i As Integer = 0 To GlobalVars.RunInfo.ExportList.Count - 1
                Dim link1 As DevExpress.XtraPrinting.PrintableComponentLink = New DevExpress.XtraPrinting.PrintableComponentLink()
                ' Select Case follows Option Compare Text, so "details" also matches. A name
                ' matching no case still adds a link with no component.
                Select Case GlobalVars.RunInfo.ExportList(i)
                    Case "Details"
                        link1.Component = dvgReportResults
                    Case "Summary"
                        link1.Component = dvgSummary
                    Case "Pivot"
                        link1.Component = pvtDetails
                    Case "Chart"
                        link1.Component = ChartControl1
                End Select
                ' Links are added in ExportList order, the same order the sheet names are handed
                ' out.
                GlobalVars.RunInfo.ExportLink.Links.Add(link1)
            Next

            ' Page-by-page single-file export writes one sheet per page, and CreatePageForEachLink
            ' starts each link on its own page, so each chosen part gets its own sheet.
            Dim xlsxopts As DevExpress.XtraPrinting.XlsxExportOptionsEx = New DevExpress.XtraPrinting.XlsxExportOptionsEx With
                {
                    .ExportMode = DevExpress.XtraPrinting.XlsxExportMode.SingleFilePageByPage,
                    .ExportType = DevExpress.Export.ExportType.WYSIWYG
                }
            ' Starts as Nothing, so the Finally below has a defined value even when
            ' ShowProgressPanel throws.
            Dim SplashForm As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing
            Try
                ' CloseProgressPanel in Finally closes the splash even when the export throws; if
                ' ShowProgressPanel itself fails, CloseProgressPanel gets Nothing.
                SplashForm = ShowProgressPanel()
                GlobalVars.RunInfo.ExportLink.CreatePageForEachLink()
                GlobalVars.RunInfo.ExportLink.ExportToXlsx(FilePath, xlsxopts)
            Catch ex As Exception
                ' Export errors are shown to the user and not rethrown.
                XtraMessageBox.Show("Error - " + ex.Message)
            Finally
                CloseProgressPanel(SplashForm)
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Each created sheet takes the next ExportList name, so the Nth sheet is named after the Nth
    ''' view. For example, ExportList {"Summary", "Chart"} gives sheets "Summary" then "Chart".
    ''' </summary>
    Private Sub OnXlSheetCreated(ByVal sender As Object, ByVal e As DevExpress.XtraPrinting.XlSheetCreatedEventArgs)
        ' The counter starts at 0 from the reset before the dialog and moves up one per sheet.
        e.SheetName = GlobalVars.RunInfo.ExportList(GlobalVars.RunInfo.ExportName)
        GlobalVars.RunInfo.ExportName += 1
    End Sub

    Private Sub BtnCalendarDetail_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnCalendarDetail.ItemClick
        Try

            ' Rows are later filled by column position, 0 to 23, so the order of these Add calls
            ' fixes what each index means.
            Dim dtResults As New DataTable

            Dim colAppointmentName As DataColumn = dtResults.Columns.Add("Appointment Name", GetType(String))
            Dim colAppointmentDescription As DataColumn = dtResults.Columns.Add("Description", GetType(String))
            Dim colRecur As DataColumn = dtResults.Columns.Add("Recurring", GetType(Boolean))
            Dim colRecurType As DataColumn = dtResults.Columns.Add("Recurrence Type", GetType(String))
            Dim colRecurPattern As DataColumn = dtResults.Columns.Add("Pattern", GetType(String))
            Dim colException As DataColumn = dtResults.Columns.Add("Exception", GetType(Boolean))
            Dim colScheduledDate As DataColumn = dtResults.Columns.Add("Start Date", GetType(DateTime))
            Dim colScheduledEnd As DataColumn = dtResults.Columns.Add("Expiration", GetType(DateTime))
            Dim colData As DataColumn = dtResults.Columns.Add("Data Warehouse", GetType(String))
            Dim colView As DataColumn = dtResults.Columns.Add("View", GetType(String))
            Dim colViewEnabled As DataColumn = dtResults.Columns.Add("View Enabled", GetType(Boolean))
            Dim colJobName As DataColumn = dtResults.Columns.Add("Excecution", GetType(String))
            Dim colJobEnabled As DataColumn = dtResults.Columns.Add("Enabled", GetType(Boolean))
            Dim colEmailProblem As DataColumn = dtResults.Columns.Add("Email if Error",
                                                                      GetType(Boolean))
            Dim colProfileProblem As DataColumn = dtResults.Columns.Add("Email Profile if Error", GetType(String))
            Dim colEmailComplete As DataColumn =
                    dtResults.Columns.Add("Email if Complete", GetType(Boolean))
            Dim colProfileComplete As DataColumn = dtResults.Columns.Add("Email Profile if Complete", GetType(String))
            Dim colAttachment As DataColumn =
                    dtResults.Columns.Add("Attachments Emailed", GetType(Boolean))
            Dim colEmailTo As DataColumn = dtResults.Columns.Add("Recipients", GetType(String))
            Dim colEmailCC As DataColumn = dtResults.Columns.Add("CC", GetType(String))
            Dim colInsights As DataColumn = dtResults.Columns.Add("Insights", GetType(Boolean))
            Dim colNDNE As DataColumn = dtResults.Columns.Add("Don't Export No Data",
                                                          GetType(Boolean))
            Dim colPath As DataColumn =
                    dtResults.Columns.Add("Export Folder", GetType(String))
            Dim colFileName As DataColumn =
                    dtResults.Columns.Add("Export File Name", GetType(String))
            ' Every appointment in storage is visited, whatever the calendar shows.
            For i As Integer = 0 To SchedulerDataStorage1.Appointments.Items.Count - 1
                Dim recurinstance As Boolean = False
                ' A recurring appointment that is not an exception reads its data from its
                ' recurrence pattern.
                If SchedulerDataStorage1.Appointments.Items(i).RecurrencePattern IsNot Nothing AndAlso Not SchedulerDataStorage1.Appointments.Items(i).IsException Then
                    recurinstance = True
                End If
                Dim AppData As Date = SchedulerDataStorage1.Appointments.Items(i).CustomFields("AppointmentData")
                Dim Appviews As List(Of String) =
                    SchedulerInfo.ReadCustomField(Of List(Of String))(SchedulerDataStorage1.Appointments.Items(i).CustomFields("ViewAssignments"))
                ' Jobs holds job names separated by "|".
                Dim Appjobs As String = SchedulerDataStorage1.Appointments.Items(i).CustomFields("Jobs")
                ' For recurring occurrences the pattern's values replace the appointment's own.
                If recurinstance Then
                    AppData = SchedulerDataStorage1.Appointments.Items(i).RecurrencePattern.CustomFields("AppointmentData")
                    Appviews = SchedulerInfo.ReadCustomField(Of List(Of String))(SchedulerDataStorage1.Appointments.Items(i).RecurrencePattern.CustomFields("ViewAssignments"))
                    Appjobs = SchedulerDataStorage1.Appointments.Items(i).RecurrencePattern.CustomFields("Jobs")
                End If
                ' An appointment with no Jobs value adds no rows.
                If Appjobs IsNot Nothing Then
                    ' Example: "A.job|B.job" gives two jobs, each opened and walked on its own.
                    Dim appjobsarray = Appjobs.Split("|"c)
                    For Each appjob As String In appjobsarray


                        Dim thisjob As New SchedulerJob
                        thisjob.Open(appjob)
                        For Each thisview As SchedulerView In thisjob.Views

                            ' One row per execution of each view of each job: 2 jobs with 3 views
                            ' of 2 executions each give 12 rows for one appointment.
                            For Each thisjobExec As SchedulerExecution In thisview.Executions
                                Dim rowNew As DataRow = dtResults.NewRow()


                                rowNew(0) = (SchedulerDataStorage1.Appointments.Items(i).Subject)
                                rowNew(1) = (SchedulerDataStorage1.Appointments.Items(i).Description)
                                rowNew(2) = (SchedulerDataStorage1.Appointments.Items(i).IsRecurring)
                                ' Recurrence type and pattern are filled only for recurring
                                ' appointments and otherwise stay DBNull.
                                If SchedulerDataStorage1.Appointments.Items(i).IsRecurring Then


                                    ' A recurring appointment without RecurrenceInfo leaves both
                                    ' recurrence columns empty.
                                    If SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo IsNot Nothing Then
                                        rowNew(3) = SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.Type.ToString

                                        ' Each recurrence type builds its own pattern text; a type
                                        ' not listed leaves Pattern empty.
                                        Select Case SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.Type
                                            Case DevExpress.XtraScheduler.RecurrenceType.Minutely
                                                rowNew(4) = "Recurrence every: " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.Periodicity & " minute(s)"

                                            Case DevExpress.XtraScheduler.RecurrenceType.Hourly
                                                rowNew(4) = "Recurrence every: " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.Periodicity & " hour(s)"
                                            Case DevExpress.XtraScheduler.RecurrenceType.Daily
                                                ' A daily series on work days gets fixed text; any
                                                ' other daily series shows its day interval.
                                                Select Case SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.WeekDays
                                                    Case DevExpress.XtraScheduler.WeekDays.WorkDays
                                                        rowNew(4) = "Daily Reccurence"
                                                    Case Else
                                                        rowNew(4) = "Recurrence every: " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.Periodicity & " day(s)"


                                                End Select


                                            Case DevExpress.XtraScheduler.RecurrenceType.Weekly
                                                rowNew(4) = "Weekly Recurrence every " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.Periodicity & " week(s) on " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.WeekDays.ToString

                                            Case DevExpress.XtraScheduler.RecurrenceType.Yearly
                                                ' With no week of month, a yearly series names the
                                                ' month and day: Month 3, DayNumber 15 gives "March
                                                ' 15 of every year" at the end. MonthName uses the
                                                ' current culture.
                                                Select Case SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.WeekOfMonth
                                                    Case DevExpress.XtraScheduler.WeekOfMonth.None
                                                        rowNew(4) = "Monthly Yearly Recurrence on monthly " & MonthName(SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.Month) & " " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.DayNumber & " of every year"

                                                    Case Else
                                                        rowNew(4) = "Monthly Recurrence on  the " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.WeekOfMonth.ToString & " " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.WeekDays.ToString & " of " & MonthName(SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.Month)
                                                End Select


                                            Case DevExpress.XtraScheduler.RecurrenceType.Monthly
                                                ' With no week of month the text gives the day
                                                ' number; otherwise it gives the week and weekdays,
                                                ' both with the month interval.
                                                Select Case SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.WeekOfMonth
                                                    Case DevExpress.XtraScheduler.WeekOfMonth.None
                                                        rowNew(4) = "Monthly Recurrence on monthly " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.DayNumber & " every " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.Periodicity & " month(s)"

                                                    Case Else
                                                        rowNew(4) = "Monthly Recurrence on  the " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.WeekOfMonth.ToString & " " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.WeekDays.ToString & " every " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.Periodicity & " month(s)"
                                                End Select
                                        End Select

                                    End If
                                End If

                                rowNew(5) = (SchedulerDataStorage1.Appointments.Items(i).IsException)
                                rowNew(6) = (SchedulerDataStorage1.Appointments.Items(i).Start)
                                rowNew(7) = (SchedulerDataStorage1.Appointments.Items(i).End)
                                ' The Data Warehouse column shows the job's file name without its
                                ' extension.
                                rowNew(8) = (IO.Path.GetFileNameWithoutExtension(thisjob.Name))
                                rowNew(9) = (thisview.View)
                                rowNew(10) = (thisview.Enabled)
                                rowNew(11) = (thisjobExec.JobName)
                                rowNew(12) = (thisjobExec.Enabled)
                                rowNew(13) = (thisjobExec.EmailOnFailure)
                                rowNew(14) = (thisjobExec.FailureEmailProfile)
                                rowNew(15) = (thisjobExec.EmailOnSuccess)
                                rowNew(16) = (thisjobExec.SuccessEmailProfile)
                                rowNew(17) = (thisjobExec.EmailAttachments)
                                rowNew(18) = (thisjobExec.EmailTo)
                                rowNew(19) = (thisjobExec.EmailCC)
                                rowNew(20) = (thisjobExec.Insights)
                                rowNew(21) = (thisjobExec.NoDataNoExport)
                                ' Each enabled export adds "Kind, value;" in the fixed order
                                ' Detail, Summary, Chart, Pivot, Gauge, Report. Details and Chart
                                ' enabled give "Detail, <folder>;Chart, <folder>;".
                                Dim pathStr As String = ""
                                Dim fileStr As String = ""
                                If thisjobExec.Details.Enabled Then
                                    pathStr &= "Detail, " & thisjobExec.Details.ExportLocation & ";"
                                    fileStr &= "Detail, " & thisjobExec.Details.FileName & ";"
                                End If
                                If thisjobExec.Summary.Enabled Then
                                    pathStr &= "Summary, " & thisjobExec.Summary.ExportLocation & ";"
                                    fileStr &= "Summary, " & thisjobExec.Summary.FileName & ";"
                                End If
                                If thisjobExec.Chart.Enabled Then
                                    pathStr &= "Chart, " & thisjobExec.Chart.ExportLocation & ";"
                                    fileStr &= "Chart, " & thisjobExec.Chart.FileName & ";"
                                End If
                                If thisjobExec.Pivot.Enabled Then
                                    pathStr &= "Pivot, " & thisjobExec.Pivot.ExportLocation & ";"
                                    fileStr &= "Pivot, " & thisjobExec.Pivot.FileName & ";"
                                End If

                                If thisjobExec.Gauge.Enabled Then
                                    pathStr &= "Gauge, " & thisjobExec.Gauge.ExportLocation & ";"
                                    fileStr &= "Gauge, " & thisjobExec.Gauge.FileName & ";"
                                End If
                                If thisjobExec.FinishedReport.Enabled Then
                                    pathStr &= "Report, " & thisjobExec.FinishedReport.ExportLocation & ";"
                                    fileStr &= "Report, " & thisjobExec.FinishedReport.FileName & ";"
                                End If
                                ' Folders and file names are built in step, so the nth entry of
                                ' each refers to the same export.
                                rowNew(22) = (pathStr)
                                rowNew(23) = (fileStr)
                                dtResults.Rows.Add(rowNew)
                            Next
                        Next
                    Next
                End If
            Next
            Dim ctl = New CalendarDetail
            ctl.dvgCalendarDetail.DataSource = dtResults
            ' Columns 6 and 7 are Start Date and Expiration, by the table's column order; both
            ' show as short dates ("d").
            CType(ctl.dvgCalendarDetail.MainView, DevExpress.XtraGrid.Views.Base.ColumnView).Columns(6).DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime
            CType(ctl.dvgCalendarDetail.MainView, DevExpress.XtraGrid.Views.Base.ColumnView).Columns(6).DisplayFormat.FormatString = "d"
            CType(ctl.dvgCalendarDetail.MainView, DevExpress.XtraGrid.Views.Base.ColumnView).Columns(7).DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime
            CType(ctl.dvgCalendarDetail.MainView, DevExpress.XtraGrid.Views.Base.ColumnView).Columns(7).DisplayFormat.FormatString = "d"
            ' Columns are fitted after the data and formats are set, so the widths match what is
            ' displayed.
            ctl.GridView1.BestFitColumns()
            ctl.Show()
        Catch ex As Exception
            ' Any failure while building shows one message, and the form is not shown, since Show
            ' comes last.
            Dim result As DialogResult = DevExpress.XtraEditors.XtraMessageBox.Show("Failure: " & ex.Message, "Error")

        End Try
    End Sub

#End Region

End Class
