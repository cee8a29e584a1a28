Partial Public Class BridgeIt_Form

    ''' <summary>The rest of the voice-recording closure: the session it writes to and the recording flag.</summary>
    Partial Friend NotInheritable Class VoiceRecordingClosure
        Public Session As VoiceRecordingSession
        Public Recording As Boolean
    End Class

    ''' <summary>One voice recording: the stream the captured audio goes to and the capture that feeds it.</summary>
    Friend NotInheritable Class VoiceRecordingSession
        Public Output As System.IO.Stream
        Public Voice As VoiceCapture
    End Class

    Friend NotInheritable Class VoiceCapture
        Public WaveIn As NAudio.Wave.WaveInEvent
        Public Recognizer As VoiceRecognizerState
    End Class

    Friend NotInheritable Class VoiceRecognizerState
        Public Listening As Boolean
    End Class

    ''' <summary>
    ''' Decides whether the chat may move to the context with the given key. Moving to the context
    ''' already active is always allowed. While the chat still has Designer work running, the move
    ''' is refused, unless it is that very request being routed (its source chat and text are given);
    ''' the user is told only when showBusyMessage is set.
    ''' </summary>
    Private Function CanActivateStandaloneContextKey(nextContextKey As String,
                                                     showBusyMessage As Boolean,
                                                     routingSourceChatId As String,
                                                     routingRequestText As String) As Boolean
        If String.Equals(_activeStandaloneContextKey, If(nextContextKey, ""), StringComparison.Ordinal) Then Return True

        Dim chatId As String = TryCast(aiChat?.Tag, String)
        If Not DesignerVoiceWorkflowQueue.BlocksContextSwitch(chatId, routingSourceChatId, routingRequestText) Then Return True

        BridgitChatLogger.LogEvent(chatId, "work_context.activation_refused", New With {.Key = nextContextKey, .Routed = routingSourceChatId IsNot Nothing}, "", "")
        If showBusyMessage Then
            ShowStandaloneContextUnavailableMessage("Bridgit is still working on a request in this chat. Wait until it finishes, then switch windows.")
        End If
        Return False
    End Function

    ''' <summary>
    ''' Runs the callback on the UI thread and hands back its result. A token cancelled before the
    ''' callback runs cancels the task; when the window is gone the result is the default value.
    ''' </summary>
    Private Function WorkContextOnUiAsync(Of T)(callback As Func(Of T), cancellationToken As System.Threading.CancellationToken) As Task(Of T)
        Dim invoke As New UiInvokeClosure(Of T) With {
            .Token = cancellationToken,
            .Completion = New TaskCompletionSource(Of T)(TaskCreationOptions.RunContinuationsAsynchronously),
            .Callback = callback}
        If Not InvokeRequired Then
            invoke.Run()
        ElseIf IsDisposed OrElse Not IsHandleCreated Then
            invoke.Completion.TrySetResult(Nothing)
        Else
            Try
                BeginInvoke(New Action(AddressOf invoke.Run))
            Catch ex As InvalidOperationException
                invoke.Completion.TrySetResult(Nothing)
            End Try
        End If
        Return invoke.Completion.Task
    End Function

    Private Function CaptureAsync(sourceChatId As String, cancellationToken As System.Threading.CancellationToken) As Task(Of BridgitWorkContextSnapshot) Implements IBridgitWorkContextHost.CaptureAsync
        Dim capture As New WorkContextCaptureClosure(Nothing) With {.Token = cancellationToken, .SourceChatId = sourceChatId, .Owner = Me}
        Return WorkContextOnUiAsync(AddressOf capture.CaptureSnapshot, cancellationToken)
    End Function

    Private Function QueueSelectionAsync(snapshot As BridgitWorkContextSnapshot, contextId As String, originalRequest As String, cancellationToken As System.Threading.CancellationToken) As Task(Of Boolean) Implements IBridgitWorkContextHost.QueueSelectionAsync
        Return QueueSelectionAsync(snapshot, contextId, originalRequest, False, cancellationToken)
    End Function

    ''' <summary>
    ''' Records the selected context as pending work. The switch itself runs when the receipt for
    ''' the selection comes back as the chat's response; with force it runs at once.
    ''' </summary>
    Private Async Function QueueSelectionOnUiAsync(snapshot As BridgitWorkContextSnapshot, contextId As String, originalRequest As String, force As Boolean) As Task(Of Boolean)
        Dim selection As New WorkContextSelectionClosure With {
            .Token = If(_workContextCapture Is Nothing, System.Threading.CancellationToken.None, _workContextCapture.Token),
            .Snapshot = snapshot,
            .ContextId = contextId,
            .OriginalRequest = originalRequest,
            .Owner = Me}
        If Not selection.TrySelect() Then Return False

        If force AndAlso _pendingWorkContext IsNot Nothing Then
            Dim dispatch As New PendingDispatchClosure With {
                .Request = BridgitWorkContextRegistry.SelectionReceipt(snapshot, _pendingWorkContext.Context),
                .Pending = _pendingWorkContext,
                .Owner = Me}
            Await dispatch.DispatchAsync()
            Return dispatch.IsCurrent() OrElse _pendingWorkContext Is Nothing
        End If
        Return True
    End Function

    ''' <summary>Opens the pending context once the chat shows the receipt that announced it.</summary>
    Private Async Function DispatchPendingWorkContextAsync(receipt As String) As Task
        Dim pending = _pendingWorkContext
        If pending Is Nothing OrElse Not IsWorkContextCaptureCurrent(pending.Capture) Then Return
        Await InvokeWorkContextOpenAsync(receipt)
    End Function

    ''' <summary>Asks for the view's file name when the selected designer needs the view saved first.</summary>
    Private Async Sub CompleteWorkContextSave(receipt As String)
        Try
            Await TrySaveViewFromWorkContextAfterSelectionCompleteAsync(receipt)
        Catch ex As OperationCanceledException
        Catch ex As Exception
            BridgitChatLogger.LogEvent(TryCast(aiChat?.Tag, String), "work_context.save_question_failed", New With {.ErrorType = ex.GetType().Name}, "", "")
        End Try
    End Sub

    Private Function CreateViewParameterToolSession(snapshot As BridgitWorkContextSnapshot, contextId As String, cancellationToken As System.Threading.CancellationToken) As BridgitViewParameterToolSession
        Dim capture As New ViewParameterCaptureClosure With {.Snapshot = snapshot, .ContextId = contextId, .Token = cancellationToken, .Owner = Me}
        Return capture.CaptureSession()
    End Function

    ''' <summary>Tells the live voice conversation how the view-parameter work ended. False when it could not be told.</summary>
    Private Async Function NotifyViewParameterVoiceResultAsync(snapshot As BridgitWorkContextSnapshot,
                                                               userRequest As String,
                                                               resultText As String,
                                                               requiresUserAction As Boolean,
                                                               cancellationToken As System.Threading.CancellationToken) As Task(Of Boolean)
        Dim result As New ViewParameterResultClosure With {
            .Snapshot = snapshot,
            .UserRequest = userRequest,
            .RequiresUserAction = requiresUserAction,
            .ResultText = resultText,
            .Owner = Me}
        Dim pending = Await WorkContextOnUiAsync(Of Task(Of Boolean))(AddressOf result.Notify, cancellationToken)
        Return If(pending IsNot Nothing, Await pending, False)
    End Function

    ''' <summary>Starts routing work-context requests of the new chat control through this form.</summary>
    Private Sub InitializeWorkContextRouting()
        ' Captures taken for an earlier chat control are stale from here on.
        CancelPendingWorkContext()
        If Not String.IsNullOrWhiteSpace(TryCast(aiChat?.Tag, String)) Then RegisterWorkContextHost()
    End Sub

    ''' <summary>
    ''' Makes the chat control this form's chat: the general chat gets the Bridgit chat id and
    ''' settings, any other context keeps the id its owner gives it; then the chat surface is attached.
    ''' </summary>
    Private Async Function RegisterChatAsync(chat As DevExpress.AIIntegration.WinForms.Chat.AIChatControl) As Task
        If chat Is Nothing OrElse chat.IsDisposed Then Return
        If _standaloneContextType = BridgitChatType.Bridgit Then
            EnsureBridgitChatSettings(BridgitChatId)
        Else
            RegisterWorkContextHost()
        End If
        Await AiChatWebViewEnhancements.AttachAsync(chat)
    End Function

    ''' <summary>The composer options of the general chat, from the Bridgit settings.</summary>
    Private Function GetBridgeITChatOptions() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object)(StringComparer.Ordinal) From {
            {"allowVoiceDiscussion", Not String.IsNullOrWhiteSpace(GlobalVars.VDMSettings.Bridgit_RealtimeModel)},
            {"streaming", GlobalVars.VDMSettings.Bridgit_Streaming},
            {"contextPicker", True}}
    End Function

    ''' <summary>Shows the label of the current context on the chat's context chip, while that context is still active.</summary>
    Private Async Sub RefreshHostWorkContext(chat As DevExpress.AIIntegration.WinForms.Chat.AIChatControl,
                                             label As String,
                                             hostElementId As String,
                                             contextKey As String,
                                             Optional performSingleAttempt As Boolean = False)
        Dim attempts As Integer = If(performSingleAttempt, 1, 5)
        For attempt As Integer = 1 To attempts
            If chat Is Nothing OrElse chat.IsDisposed OrElse Not IsStandaloneContextKeyActive(contextKey) Then Return
            If Await AiChatWebViewEnhancements.AttachAsync(chat) Then
                Await AiChatWebViewEnhancements.SetStandaloneContextChipAsync(chat, label)
                Return
            End If
            Await Task.Delay(200)
        Next
        BridgitChatLogger.LogEvent(TryCast(chat?.Tag, String), "work_context.chip_unavailable", New With {.Host = hostElementId, .Key = contextKey}, "", "")
    End Sub

    ''' <summary>Cancels the request the chat is waiting on before its context changes.</summary>
    Private Async Function CancelActiveRequestAndClearUnpinnedFileBufferAsync(reason As String) As Task
        If aiChat Is Nothing OrElse aiChat.IsDisposed Then Return
        BridgitChatLogger.LogEvent(TryCast(aiChat.Tag, String), "chat.request_cancelled", New With {.Reason = reason}, "", "")
        Await aiChat.CancelRequestAsync()
    End Function

    ''' <summary>
    ''' Leaves a work context for the general chat. True when a work context was active (its
    ''' messages are kept for when it is opened again and the chat is brought forward here).
    ''' </summary>
    Private Async Function ClearWorkContextBeforeGeneralChatAsync(reason As String) As Task(Of Boolean)
        CancelPendingWorkContext()
        If aiChat Is Nothing OrElse aiChat.IsDisposed OrElse _standaloneContextType = BridgitChatType.Bridgit Then Return False

        BridgitChatLogger.LogEvent(TryCast(aiChat.Tag, String), "work_context.general_chat_requested", New With {.Reason = reason, .Context = _standaloneContextType.ToString()}, "", "")
        Await RestoreBridgitMainContextAsync()
        ActivateCurrentHost()
        Return True
    End Function

    ''' <summary>Drops the closed editor's context when this form is the chat's own (floating) host.</summary>
    Private Async Sub ClearBridgitHostStateIfCurrentRoot()
        If _hostPlacement <> BridgitHostPlacement.Standalone Then Return
        Await ClearStandaloneContextAsync()
    End Sub

    ''' <summary>Selects a history element without running the user-selection handler's work.</summary>
    Private Sub SelectChatHistoryProgrammatically(element As DevExpress.XtraBars.Navigation.AccordionControlElement)
        Dim oldSelecting = _selectingChatHistoryProgrammatically
        Try
            _selectingChatHistoryProgrammatically = True
            AccordionChatHistory.SelectedElement = element
        Finally
            _selectingChatHistoryProgrammatically = oldSelecting
        End Try
    End Sub

    ''' <summary>
    ''' Re-adds the Bridgit Home chat after it was closed: as a new chat when closed chats disappear,
    ''' otherwise by reloading the selected chat's history.
    ''' </summary>
    Private Sub ReOpenBridgeIt_Form(startNewChat As Boolean)
        If startNewChat OrElse AccordionChatHistory.SelectedElement Is Nothing Then
            AddingChat()
        Else
            ReadHistoryTable()
        End If
        ActivateCurrentHost()
    End Sub

    ''' <summary>Brings back the Bridgit main context for a chat that is shown while this form has none.</summary>
    Private Async Function ActivateInactiveChatCall(chatId As String) As Task
        ActivateCurrentHost()
        Await RestoreBridgitMainContextAsync()
        BridgitChatLogger.LogEvent(chatId, "chat.inactive_chat_activated", New With {.ChatId = chatId}, "", "")
    End Function

    ''' <summary>
    ''' Gives a viewer marker message the current chat id, so the restored conversation is tied to
    ''' this viewer session. Other messages are returned as they are.
    ''' </summary>
    Private Shared Function _NormalizeViewerSessionMarker(message As DevExpress.AIIntegration.Blazor.Chat.BlazorChatMessage, chatId As String) As DevExpress.AIIntegration.Blazor.Chat.BlazorChatMessage
        If message Is Nothing OrElse Not IsViewerSessionMarker(message.Content) Then Return message
        Dim normalized As New DevExpress.AIIntegration.Blazor.Chat.BlazorChatMessage(message.Role, "[[BRIDGIT_CHAT_ID:" & chatId & "]]", message.Files)
        BridgitChatMessageTimestamps.RestoreTimestamp(normalized, BridgitChatMessageTimestamps.GetTimestampUtc(message))
        Return normalized
    End Function

    ''' <summary>The local time a message was written, as shown beside it.</summary>
    Private Shared Function ToTimestampString(message As DevExpress.AIIntegration.Blazor.Chat.BlazorChatMessage) As String
        Dim utc = BridgitChatMessageTimestamps.GetTimestampUtc(message)
        Return If(utc.HasValue, FormatHistoryTimestamp(utc.Value.UtcDateTime), "")
    End Function

    ''' <summary>
    ''' Called by the query window once it has seeded its builder chat: binds the chat to the Query
    ''' Building context here and labels it, while that context is still the active one.
    ''' </summary>
    Friend Async Function AttachStandaloneReportBuilderChatAsync(chat As DevExpress.AIIntegration.WinForms.Chat.AIChatControl, owner As VDMMain) As Task
        If chat Is Nothing OrElse chat.IsDisposed OrElse Not IsStandaloneContextActive(chat, BridgitChatType.ReportBuilder, owner) Then Return
        RefreshStandaloneContextBinding(chat, BridgitChatType.ReportBuilder, owner)
        If Await AiChatWebViewEnhancements.AttachAsync(chat) Then
            Await AiChatWebViewEnhancements.SetStandaloneContextChipAsync(chat, GetStandaloneContextChipLabel())
        End If
    End Function

    ''' <summary>
    ''' Binds a chat that a designer window shows to Bridgit: the chat takes the designer's chat id
    ''' and settings, starts empty when the conversation is reset, and is routed through this form
    ''' while the designer's context is the active one.
    ''' </summary>
    Friend Async Function AttachExternalChat(owner As Form,
                                             chat As DevExpress.AIIntegration.WinForms.Chat.AIChatControl,
                                             mode As String,
                                             attachmentId As String,
                                             targetChat As DevExpress.AIIntegration.WinForms.Chat.AIChatControl,
                                             targetOwner As Form,
                                             settings As BridgeitSettings,
                                             chatId As String,
                                             resetConversation As Boolean) As Task
        Dim bound = If(targetChat, chat)
        If bound Is Nothing OrElse bound.IsDisposed OrElse String.IsNullOrWhiteSpace(chatId) Then Return
        bound.Tag = chatId
        If settings IsNot Nothing Then ChatSettingsRegistry.Upsert(chatId, settings)
        If resetConversation Then
            ChatTurnState.Clear(chatId)
            bound.LoadMessages(Array.Empty(Of DevExpress.AIIntegration.Blazor.Chat.BlazorChatMessage)())
        End If

        Dim contextOwner = If(targetOwner, owner)
        Dim contextType = If(TypeOf contextOwner Is FinishedReporting, BridgitChatType.FRDesigner,
                          If(TypeOf contextOwner Is Visualize, BridgitChatType.VizDesigner, _standaloneContextType))
        RefreshStandaloneContextBinding(bound, contextType, contextOwner, resetConversation)
        Await AiChatWebViewEnhancements.AttachAsync(bound)
        BridgitChatLogger.LogEvent(chatId, "chat.external_attached", New With {.Mode = mode, .AttachmentId = attachmentId, .Reset = resetConversation}, "", contextType.ToString())
    End Function

End Class
