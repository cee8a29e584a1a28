' Keeps per-chat-control state for the chat pane extras and builds the text that a spoken request
' hands to the report builder chat. Each setter fetches the chat's ChatState through GetState and
' writes one field. The Task-returning methods do their work synchronously and return tasks that
' are already complete. The voice session is tracked only through VoiceChatId: the transfer, query
' and notify methods read it, the transfer methods replace it only while a session exists, and
' ResetReportBuilderVoiceBoundaryAsync clears it. Report viewer thinking lines are not tied to any
' chat and sit in one shared dictionary keyed by status id.
Imports System.Runtime.CompilerServices
Imports DevExpress.AIIntegration.WinForms.Chat

''' <summary>
''' Extras the Bridgit chat panes add on top of the chat control: composer focus and options, context
''' chips, thinking-status lines, the voice session that follows a chat, and the text handed to the
''' Report Builder when a spoken request becomes a workflow request. State is kept per chat control.
''' </summary>
Friend Module AiChatWebViewEnhancements

    ''' <summary>
    ''' One record per chat control. The string fields start empty rather than Nothing, so the code
    ''' below can compare them with "" without a null check, and ComposerOptions starts as an empty
    ''' array.
    ''' </summary>
    Friend Class ChatState
        Public Attached As Boolean
        Public ContextChip As String = ""
        Public ActivityChip As String = ""
        Public ActivityRequestId As String = ""
        Public ThinkingStatus As String = ""
        Public DesignerChatId As String = ""
        Public VoiceChatId As String = ""
        Public VoiceEnabled As Boolean
        Public VoiceAutoSend As Boolean
        Public ComposerOptions As Boolean() = Array.Empty(Of Boolean)()
        Public SuccessfulQueryFeedback As String = ""
        Public SaveVoiceQuestion As String = ""
        ''' <summary>
        ''' Only set while a voice session exists, and cleared when that session is reset.
        ''' </summary>
        Public LastVoiceWorkflowResult As ReportBuilderVoiceWorkflowContextUpdate
        Public PickerOptions As Object
    End Class

    ''' <summary>
    ''' Holds each control's state without keeping the control alive, so a ChatState goes away with
    ''' its collected control.
    ''' </summary>
    Private ReadOnly States As New ConditionalWeakTable(Of AIChatControl, ChatState)()
    ''' <summary>
    ''' Shared by every chat and thread and keyed by status id, ignoring case. Each value is the
    ''' message followed by its elapsed seconds.
    ''' </summary>
    Private ReadOnly ViewerStatus As New Concurrent.ConcurrentDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Event NewChatRequested(chat As AIChatControl)
    Public Event StandaloneContextClosed(chat As AIChatControl)
    Public Event StandaloneContextSelectionRequested(chat As AIChatControl, contextKey As String)

    ''' <summary>
    ''' A Nothing chat gets a new ChatState that is thrown away, so writes to it are lost and reads
    ''' see only defaults. Otherwise GetValue creates the state on first use and returns the same
    ''' instance after that.
    ''' </summary>
    Friend Function GetState(chat As AIChatControl) As ChatState
        Return If(chat Is Nothing, New ChatState(), States.GetValue(chat, Function(c) New ChatState()))
    End Function

    ''' <summary>
    ''' From another thread the action is only queued with BeginInvoke, so the returned completed
    ''' task does not mean the action has run. On the UI thread the action runs before the method
    ''' returns. A Nothing or disposed control skips the action.
    ''' </summary>
    Private Function OnUi(chat As AIChatControl, action As Action) As Task
        If chat Is Nothing OrElse chat.IsDisposed Then Return Task.CompletedTask
        If chat.InvokeRequired Then
            chat.BeginInvoke(action)
        Else
            action()
        End If
        Return Task.CompletedTask
    End Function

    Friend Sub RaiseNewChatRequested(chat As AIChatControl)
        RaiseEvent NewChatRequested(chat)
    End Sub

    Friend Sub RaiseStandaloneContextClosed(chat As AIChatControl)
        ' The chip is cleared before the handlers run, so a handler that reads the state sees it
        ' empty.
        GetState(chat).ContextChip = ""
        RaiseEvent StandaloneContextClosed(chat)
    End Sub

    Friend Sub RaiseStandaloneContextSelectionRequested(chat As AIChatControl, contextKey As String)
        RaiseEvent StandaloneContextSelectionRequested(chat, contextKey)
    End Sub

    ''' <summary>True once the chat control is there to attach to.</summary>
    Public Function AttachAsync(chat As AIChatControl) As Task(Of Boolean)
        ' A disposed control returns False and its state is left untouched.
        If chat Is Nothing OrElse chat.IsDisposed Then Return Task.FromResult(False)
        GetState(chat).Attached = True
        Return Task.FromResult(True)
    End Function

    Public Function FocusComposerAsync(chat As AIChatControl) As Task
        Return OnUi(chat, Sub() chat.Focus())
    End Function

    Public Function SetViewerVoiceComposerOptionsAsync(chat As AIChatControl, voiceEnabled As Boolean, autoSend As Boolean) As Task
        Dim state = GetState(chat)
        state.VoiceEnabled = voiceEnabled
        state.VoiceAutoSend = autoSend
        Return Task.CompletedTask
    End Function

    Public Function SetReportBuilderComposerOptionsAsync(chat As AIChatControl, ParamArray options As Boolean()) As Task
        ' An explicit Nothing array is stored as empty, so ComposerOptions is never Nothing.
        GetState(chat).ComposerOptions = If(options, Array.Empty(Of Boolean)())
        Return Task.CompletedTask
    End Function

    Public Function SetStandaloneContextChipAsync(chat As AIChatControl, label As String) As Task
        GetState(chat).ContextChip = If(label, "")
        Return Task.CompletedTask
    End Function

    Public Function SetStandaloneContextPickerOptionsAsync(chat As AIChatControl, options As Object) As Task
        GetState(chat).PickerOptions = options
        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' For example, request "a" sets "Loading". A clear sent with request "b" is then ignored,
    ''' while a clear sent with "a" empties both the chip and the stored id.
    ''' </summary>
    Public Function SetBridgitActivityChipAsync(chat As AIChatControl, label As String, requestId As String, Optional cancellationToken As Threading.CancellationToken = Nothing) As Task
        Dim state = GetState(chat)
        ' Clearing only removes the chip that this request set.
        If String.IsNullOrEmpty(label) AndAlso Not String.Equals(state.ActivityRequestId, requestId, StringComparison.Ordinal) Then Return Task.CompletedTask
        state.ActivityChip = If(label, "")
        state.ActivityRequestId = If(String.IsNullOrEmpty(label), "", requestId)
        Return Task.CompletedTask
    End Function

    Public Function SetReportBuilderThinkingStatusAsync(chat As AIChatControl, status As Object) As Task
        ' Any object is stored as its ToString text, and Nothing becomes empty.
        GetState(chat).ThinkingStatus = If(status?.ToString(), "")
        Return Task.CompletedTask
    End Function

    Public Function SetReportBuilderSuccessfulQueryFeedbackAsync(chat As AIChatControl, visible As Boolean, statusText As String, animationMode As String) As Task
        ' When the feedback is hidden, the stored text is always empty.
        GetState(chat).SuccessfulQueryFeedback = If(visible, If(statusText, ""), "")
        Return Task.CompletedTask
    End Function

    Public Function SetReportViewerThinkingStatusAsync(snapshot As Object, statusId As String, message As String, startedAt As DateTime, isNew As Boolean) As Task
        ' Without a status id the call does nothing. An empty message removes the entry, and any
        ' other message replaces it.
        If String.IsNullOrEmpty(statusId) Then Return Task.CompletedTask
        If String.IsNullOrEmpty(message) Then
            Dim removed As String = Nothing
            ViewerStatus.TryRemove(statusId, removed)
        Else
            ' CInt rounds to the nearest whole number, so a status started 12.7 seconds ago shows
            ' as "(13s)". A start time in the future gives a negative value, which is clamped to
            ' 0s.
            ViewerStatus(statusId) = $"{message} ({Math.Max(0, CInt((DateTime.Now - startedAt).TotalSeconds))}s)"
        End If
        Return Task.CompletedTask
    End Function

    Public Sub InitializeFinishedReportDesignerChat(chat As AIChatControl, chatId As String)
        GetState(chat).DesignerChatId = If(chatId, "")
    End Sub

    Public Function SetFinishedReportDesignerThinkingStatusAsync(chat As AIChatControl, status As String, Optional stillCurrent As Boolean = True) As Task
        ' When stillCurrent is False the current status is left as it is.
        If stillCurrent Then GetState(chat).ThinkingStatus = If(status, "")
        Return Task.CompletedTask
    End Function

    Public Sub ClearFinishedReportDesignerThinkingStatus(chat As AIChatControl)
        GetState(chat).ThinkingStatus = ""
    End Sub

    Public Sub ClearWorkContextSaveVoiceQuestion(chat As AIChatControl)
        GetState(chat).SaveVoiceQuestion = ""
    End Sub

    Public Function HasActiveVoiceConversation(chat As AIChatControl) As Boolean
        ' Only a non-empty VoiceChatId counts as an active session.
        Return GetState(chat).VoiceChatId <> ""
    End Function

    Public Function TransferActiveVoiceToWorkContextAsync(chat As AIChatControl, chatId As String) As Task
        Dim state = GetState(chat)
        ' The session moves to chatId only if one already exists. A Nothing chatId ends the
        ' session by leaving the id empty.
        If state.VoiceChatId <> "" Then state.VoiceChatId = If(chatId, "")
        Return Task.CompletedTask
    End Function

    Public Function TransferActiveVoiceToDesignerAsync(chat As AIChatControl, chatId As String) As Task
        Return TransferActiveVoiceToWorkContextAsync(chat, chatId)
    End Function

    Public Function IsReportBuilderVoiceSessionActiveAsync(chat As AIChatControl, chatId As String, includeConversationFallback As Boolean) As Task(Of Boolean)
        Dim state = GetState(chat)
        ' The id match ignores case, and the fallback accepts any active session. For example,
        ' with session "A" and chatId "b" the result is False, or True when the fallback is on.
        Dim active = state.VoiceChatId <> "" AndAlso (String.Equals(state.VoiceChatId, chatId, StringComparison.OrdinalIgnoreCase) OrElse includeConversationFallback)
        Return Task.FromResult(active)
    End Function

    <Extension>
    Public Function NotifyReportBuilderVoiceWorkflowResultAsync(chat As AIChatControl, update As ReportBuilderVoiceWorkflowContextUpdate) As Task(Of Boolean)
        Dim state = GetState(chat)
        ' Stores nothing and returns False unless a voice session exists. Each accepted update
        ' replaces the one before it.
        If update Is Nothing OrElse state.VoiceChatId = "" Then Return Task.FromResult(False)
        state.LastVoiceWorkflowResult = update
        Return Task.FromResult(True)
    End Function

    Public Function NotifyReportBuilderVoiceRuntimeContextAsync(chat As AIChatControl, chatId As String, includeConversationFallback As Boolean) As Task(Of Boolean)
        Return IsReportBuilderVoiceSessionActiveAsync(chat, chatId, includeConversationFallback)
    End Function

    Public Function NotifyReportViewerVoiceRuntimeContextAsync(chatId As String) As Task
        Return Task.CompletedTask
    End Function

    ''' <summary>Ends the voice session bound to this context; True when one was ended.</summary>
    Public Function ResetReportBuilderVoiceBoundaryAsync(chat As AIChatControl, contextId As String, reason As String) As Task(Of Boolean)
        Dim state = GetState(chat)
        ' Only ends a session whose id equals contextId, ignoring case. The reason is not
        ' recorded.
        If state.VoiceChatId = "" OrElse Not String.Equals(state.VoiceChatId, contextId, StringComparison.OrdinalIgnoreCase) Then Return Task.FromResult(False)
        state.VoiceChatId = ""
        state.LastVoiceWorkflowResult = Nothing
        Return Task.FromResult(True)
    End Function

    ''' <summary>
    ''' Turns the voice agent's workflow request into the request the Report Builder gets. When the target is
    ''' the latest visible chat SQL (structured, or a run request with only that SQL at hand), it becomes a
    ''' /run of that SQL; otherwise the written request stands.
    ''' </summary>
    Public Function NormalizeReportBuilderVoiceWorkflowRequest(workflowRequest As String, spokenReply As String, context As BuilderChatContext,
                                                               requestKind As String, target As String, stateAction As String, confidence As String) As String
        Dim request = If(workflowRequest, "").Trim()
        Dim latestSql = If(context?.LastWorkflowResultSql, "").Trim()
        ' The \b word boundaries mean "run" or "execute" must appear as a whole word, in any case,
        ' in the spoken reply or in the request. Words like "rerun" or "running" do not match.
        Dim runAsked = Text.RegularExpressions.Regex.IsMatch(If(spokenReply, "") & " " & request, "\b(run|execute)\b", Text.RegularExpressions.RegexOptions.IgnoreCase)
        Dim targetsLatest As Boolean
        ' An explicit target decides on its own. Only a blank target falls back to the heuristic:
        ' a run word is present, latest SQL exists, the opened report has no advanced query, and
        ' the request names both "Home" and "Run View".
        If Not String.IsNullOrWhiteSpace(target) Then
            targetsLatest = String.Equals(target, "latest_visible_sql", StringComparison.OrdinalIgnoreCase)
        Else
            targetsLatest = runAsked AndAlso latestSql <> "" AndAlso
                Not If(context?.OpenedReportUsesAdvancedQuery, False) AndAlso
                request.IndexOf("Home", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso request.IndexOf("Run View", StringComparison.OrdinalIgnoreCase) >= 0
        End If
        ' Even when the latest SQL is targeted, an empty latest SQL returns the trimmed request.
        ' With SQL "SELECT 1" the result is the /run line, a newline, then SELECT 1.
        If Not targetsLatest OrElse latestSql = "" Then Return request
        Return "/run Run the latest visible chat SQL result through VDM." & Environment.NewLine & latestSql
    End Function

    ''' <summary>Builds the user message a voice hand-off sends to the Report Builder chat.</summary>
    Public Function BuildReportBuilderVoiceWorkflowMessage(workflowRequest As String, spokenReply As String, currentSql As String, attachmentKind As String,
                                                           attachment As Object, requestKind As String, target As String, stateAction As String) As String
        ' Each section is added only when its text is not blank, with a blank line before it. For
        ' example, "Add totals" with SQL "SELECT 1" becomes "Add totals", an empty line, "Current
        ' SQL:", then "SELECT 1".
        Dim text As New Text.StringBuilder(If(workflowRequest, "").Trim())
        If Not String.IsNullOrWhiteSpace(currentSql) Then text.AppendLine().AppendLine().Append("Current SQL:").AppendLine().Append(currentSql.Trim())
        If Not String.IsNullOrWhiteSpace(spokenReply) Then text.AppendLine().AppendLine().Append("Original spoken user request: ").Append(spokenReply.Trim())
        Return text.ToString()
    End Function
End Module
