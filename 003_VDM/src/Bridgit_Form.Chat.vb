' Moves a pending chat request into a work-context form (a designer or viewer) and forwards it
' there, and recovers the chat when such a form closes. InvokeWorkContextOpenAsync runs on the UI
' thread and consumes _pendingWorkContext once. If needed it opens the owner form through a
' captured opener, then detaches the previous standalone owner and rebinds aiChat to the new
' owner's chat settings. It rebuilds the visible history and then forwards the original request.
' After each await it re-checks capture currency, the generation and _workContextTransition, and
' drops the work once another transition has taken over.
Imports System.Threading
Imports Microsoft.Extensions.AI
Imports DevExpress.AIIntegration.Blazor.Chat

Partial Public Class BridgeIt_Form
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IBridgitWorkContextHost, IBridgitViewParameterWorkflowHost

    Private Async Function InvokeWorkContextOpenAsync(originParameterKey As String) As Task

        ' Off the UI thread the call re-enters itself through WorkContextOnUiAsync, which yields
        ' the inner Task. That Task is awaited too, so the caller resumes only after the whole
        ' open has finished on the UI thread.
        If Me.InvokeRequired Then
            Dim cancellationToken As CancellationToken = If(_pendingWorkContext Is Nothing, CancellationToken.None, _pendingWorkContext.Capture.Token)
            Dim forwardedOpen As Task = Await Me.WorkContextOnUiAsync(Of Task)(Function() InvokeWorkContextOpenAsync(originParameterKey), cancellationToken)
            If forwardedOpen IsNot Nothing Then
                Await forwardedOpen
            End If
            Return
        End If

        Dim pending = _pendingWorkContext
        ' A stale capture, or a callback whose key differs (ordinal) from the selection receipt of
        ' the pending snapshot and context, is ignored without side effects.
        If pending Is Nothing OrElse
                Not IsWorkContextCaptureCurrent(pending.Capture) OrElse
                Not String.Equals(originParameterKey, BridgitWorkContextRegistry.SelectionReceipt(pending.Capture.Snapshot, pending.Context), StringComparison.Ordinal) Then
            Return
        End If
        ' The pending entry is cleared before the first await, so a repeated callback with the
        ' same key finds nothing and cannot open the context twice.
        _pendingWorkContext = Nothing

        ' This wait sits outside the Try, so cancelling the capture token here throws
        ' OperationCanceledException to the caller instead of being swallowed.
        Await Task.Delay(150, pending.Capture.Token)
        If Not IsWorkContextCaptureCurrent(pending.Capture) Then
            Return
        End If

        Dim owner As System.Windows.Forms.Form = Nothing
        ' Owners holds weak references keyed by context id; a collected, disposed or disposing
        ' form ends the open.
        If Not pending.Capture.Owners(pending.Context.Id).TryGetTarget(owner) OrElse owner.IsDisposed OrElse owner.Disposing Then
            Return
        End If

        Dim openRequestId As String = pending.Capture.Snapshot.RequestId
        ' Marks this request as the running transition; the Finally clears it only if it still
        ' holds this id, so a newer transition's marker survives.
        _workContextTransition = openRequestId
        Dim captureGeneration As Long = pending.Capture.Generation
        Dim formerEnabled As Boolean = aiChat.Enabled
        Dim openMessage As String = Nothing
        Dim preparedMessage As BlazorChatMessage = Nothing
        Dim controlChatId As String = Nothing
        ' True only when the snapshot's pending context is this context and the original request
        ' text is not blank; it decides whether the source request text is shown in the rebuilt
        ' and prepared histories.
        Dim presentsSourceRequest As Boolean = String.Equals(pending.Capture.Snapshot.PendingContextId, pending.Context.Id, StringComparison.Ordinal) AndAlso
            Not String.IsNullOrWhiteSpace(pending.Capture.Snapshot.PendingOriginalRequest)
        Dim visibleHistory As BlazorChatMessage() = Nothing
        Dim chatSettings As BridgeitSettings = Nothing
        Dim forwardFailed As Boolean = False

        Try
            If pending.Context.RequiresOpen Then
                Dim opener As BridgitNativeDesignerOpener = Nothing
                ' Activation is checked before opening and is also passed as a callback, so the
                ' opener can re-check it while it opens.
                If Not pending.Capture.Openers.TryGetValue(pending.Context.Id, opener) OrElse
                        Not CanActivateStandaloneContextKey("pending-" & pending.Context.Id, False, pending.Capture.Snapshot.SourceChatId, pending.Capture.SourceRequestText) Then
                    Return
                End If
                Dim openResult As BridgitWorkContextOpenResult = Await opener.OpenAsync.Invoke(pending.ViewFileName, pending.Capture.Token, Function() CanActivateStandaloneContextKey("pending-" & pending.Context.Id, False, pending.Capture.Snapshot.SourceChatId, pending.Capture.SourceRequestText))
                If Not IsWorkContextCaptureCurrent(pending.Capture) Then
                    Return
                End If
                ' A null result or null owner means nothing opened: the opener's message, or a
                ' fixed text, is posted and the open stops.
                If openResult?.Owner Is Nothing Then
                    Await aiChat.SendMessage(If(openResult?.Message, "The native Designer could not be opened. No report design was started."), ChatRole.Assistant, Nothing)
                    Return
                End If
                owner = openResult.Owner
                openMessage = openResult.Message
                _workContextSave = Nothing
                BridgitChatLogger.LogEvent(pending.Capture.Snapshot.SourceChatId, "work_context.opened", New With {.RequestId = openRequestId, .Context = pending.Context.Kind.ToString()}, "", "")
            End If
            ' The owner may have just been replaced by the opened form, so disposal and activation
            ' are checked again here.
            If owner.IsDisposed OrElse owner.Disposing OrElse
                    Not CanActivateStandaloneContext(pending.Context.Kind, owner, False, pending.Capture.Snapshot.SourceChatId, pending.Capture.SourceRequestText) Then
                Return
            End If

            ' The chat stays disabled while its history is swapped; formerEnabled is restored
            ' before forwarding and again in Finally.
            aiChat.Enabled = False
            ' Progressive-button messages are dropped so they are not replayed into the new
            ' context.
            visibleHistory = BuildWorkContextVisibleHistory(aiChat.SaveMessages(), Not presentsSourceRequest, Nothing).
                Where(Function(item) item?.Renderer IsNot BridgitProgressiveChatButton.Renderer).ToArray()
            If Not String.IsNullOrWhiteSpace(openMessage) Then
                preparedMessage = New BlazorChatMessage(ChatRole.Assistant, openMessage, Nothing)
                BridgitChatMessageTimestamps.GetTimestampUtc(preparedMessage)
            End If

            If String.IsNullOrWhiteSpace(_workContextHistoryName) Then
                _workContextHistoryName = ResolveActiveChatHistoryName(True)
            End If
            ' The current history is saved before the old owner is detached, because detaching
            ' changes which context is active.
            SaveActiveChatHistory()
            Await DetachStandaloneContextOwnerAsync("work_context_routing", True)
            If Not OwnsWorkContextTransition(openRequestId, captureGeneration, pending.Capture.Token) Then
                Return
            End If
            _standaloneContextType = pending.Context.Kind
            ' Each field takes the owner only when it is of that type and Nothing otherwise, so
            ' references to a previous owner are all replaced.
            _reportBuilderContextOwner = TryCast(owner, VDMMain)
            _finishedReportContextOwner = TryCast(owner, FinishedReportingViewer)
            _visualizeContextOwner = TryCast(owner, VisualizeViewer)
            _finishedReportDesignerContextOwner = TryCast(owner, FinishedReporting)
            _visualizeDesignerContextOwner = TryCast(owner, Visualize)
            If Not String.IsNullOrWhiteSpace(_workContextHistoryName) Then
                ' Maps the new context key to the history name so the same history is used for
                ' this context later.
                _standaloneContextHistoryNames(BuildStandaloneContextKey()) = _workContextHistoryName
            End If

            If _standaloneContextType = BridgitChatType.VDM Then SendInitialSystemMessages(Nothing)
            Await ApplyPendingStandaloneContextAsync(True)
            ' ApplyPendingStandaloneContextAsync must have left this very owner as the current
            ' work-context owner; otherwise another context won and this one stops.
            If Not OwnsWorkContextTransition(openRequestId, captureGeneration, pending.Capture.Token) OrElse
                    Not Object.ReferenceEquals(CurrentWorkContextOwner(), owner) OrElse
                    owner.IsDisposed OrElse owner.Disposing Then
                Return
            End If

            controlChatId = TryCast(aiChat.Tag, String)
            chatSettings = Nothing
            ' The chat id lives in aiChat.Tag; without registered settings for it, the request is
            ' not forwarded.
            If Not ChatSettingsRegistry.TryGet(controlChatId, chatSettings) Then
                Return
            End If
            ' Only the system messages set up by the new context are kept, followed by the saved
            ' visible history rebuilt for the new chat id.
            Dim forwardingHistory As BlazorChatMessage() = aiChat.SaveMessages().Where(Function(message) message.Role = ChatMessageRole.System).ToArray()
            aiChat.LoadMessages(forwardingHistory.Concat(BuildWorkContextVisibleHistory(visibleHistory, False, controlChatId)).ToArray())
            RegisterWorkContextHost()
            ' Voice docking applies only when the snapshot follows the active voice and the
            ' context is not VDM.
            If pending.Capture.Snapshot.FollowActiveVoice AndAlso pending.Context.Kind <> BridgitChatType.VDM Then
                Dim voicePinned As Boolean = PinToDockOwner(owner)
                If Not OwnsWorkContextTransition(openRequestId, captureGeneration, pending.Capture.Token) Then
                    Return
                End If
                BridgitChatLogger.LogEvent(controlChatId, "work_context.voice_chat_docked", New With {.Context = pending.Context.Kind.ToString(), .Pinned = voicePinned AndAlso IsDockedInHost(owner)}, "", "")
            End If
            Await AiChatWebViewEnhancements.TransferActiveVoiceToWorkContextAsync(aiChat, controlChatId)
            If Not OwnsWorkContextTransition(openRequestId, captureGeneration, pending.Capture.Token) Then
                Return
            End If
            BridgitChatLogger.LogEvent(controlChatId, "work_context.context_attached", New With {
                .RequestId = openRequestId,
                .Source = pending.Capture.SourceKind.ToString(),
                .Context = pending.Context.Kind.ToString(),
                .HistoryRestored = Not String.IsNullOrWhiteSpace(_workContextHistoryName),
                .VisibleMessages = visibleHistory.Length}, "", "")

            ' The request is rebound to the new chat id and passed to the registry's bypass before
            ' forwarding.
            pending.OriginalRequest = RebindWorkContextChatId(pending.OriginalRequest, controlChatId)
            BridgitWorkContextRegistry.BypassForwardedRequest(controlChatId, pending.OriginalRequest)
            _workContextCancellation.Dispose()
            aiChat.Enabled = formerEnabled
            ' The presentation scope and tool scope last only for the forward; the source text is
            ' passed only when presentsSourceRequest is set.
            Using forwardSaveScope = BridgitForwardedSavePresentation.BeginForward(controlChatId, pending.OriginalRequest, If(presentsSourceRequest, pending.Capture.SourceRequestText, Nothing))
                Using toolRequestScope = ToolScope.Begin(chatSettings)
                    Await pending.Forward.Invoke(pending.OriginalRequest)
                End Using
            End Using
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ' Cancellation inside the Try is silent; any other exception is logged by type name
            ' only, and the failure message is posted after Finally.
            BridgitChatLogger.LogEvent(TryCast(aiChat?.Tag, String), "work_context.forward_failed", New With {.ErrorType = ex.GetType().Name}, "", "")
            forwardFailed = True
        Finally
            If aiChat IsNot Nothing AndAlso Not aiChat.IsDisposed Then aiChat.Enabled = formerEnabled
            If String.Equals(_workContextTransition, openRequestId, StringComparison.Ordinal) Then _workContextTransition = Nothing
        End Try

        ' The opener's message is merged in after the forward, following a 150 ms pause. This
        ' happens only if the form and chat are alive, the generation is unchanged and aiChat
        ' still carries the same chat id.
        If preparedMessage IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(controlChatId) Then
            Await Task.Delay(150)
            If Not IsDisposed AndAlso Not Disposing AndAlso aiChat IsNot Nothing AndAlso Not aiChat.IsDisposed AndAlso
                    captureGeneration = Interlocked.Read(_workContextGeneration) AndAlso
                    String.Equals(TryCast(aiChat.Tag, String), controlChatId, StringComparison.Ordinal) Then
                Dim savedMessages As BlazorChatMessage() = aiChat.SaveMessages().ToArray()
                Dim preparedHistory As BlazorChatMessage() = BuildWorkContextPreparedHistory(savedMessages, pending.OriginalRequest, preparedMessage, pending.Capture.SourceRequestTimestamp, If(presentsSourceRequest, pending.Capture.SourceRequestText, Nothing))
                ' The history is reloaded and saved only when the prepared sequence differs,
                ' avoiding a needless reload.
                If Not preparedHistory.SequenceEqual(savedMessages) Then
                    aiChat.LoadMessages(preparedHistory)
                    SaveActiveChatHistory()
                End If
            End If
        End If

        ' The failure notice goes out only while the capture is still current, so a superseded
        ' open posts nothing.
        If forwardFailed AndAlso IsWorkContextCaptureCurrent(pending.Capture) Then
            Await aiChat.SendMessage("VDM could not prepare the requested context. Your report request was not completed; please retry after checking the native VDM prompts.", ChatRole.Assistant, Nothing)
        End If
    End Function

    ''' <summary>
    ''' An Async Sub returns nothing the caller could observe, so all failures after the marshal are
    ''' caught and logged inside it.
    ''' </summary>
    Private Async Sub OnWorkContextOwnerClosed(closedOwner As System.Windows.Forms.Form)
        If IsDisposed OrElse Disposing OrElse aiChat Is Nothing OrElse aiChat.IsDisposed Then
            Return
        End If
        If InvokeRequired Then
            ' The close is re-posted to the UI thread and this call returns at once.
            BeginInvoke(New Action(Sub() OnWorkContextOwnerClosed(closedOwner)))
            Return
        End If

        ' The chat id and context key are taken before yielding, so recovery is judged against the
        ' context that was active when the close arrived.
        Dim chatId As String = TryCast(aiChat.Tag, String)
        Dim contextKey As String = _activeStandaloneContextKey
        Try
            ' Yielding lets the current close notification finish before the recovery checks run.
            Await Task.Yield()
            If Not CanRecoverClosedWorkContext(closedOwner, chatId, contextKey) Then
                Return
            End If
            Await HandleWorkContextOwnerClosedAsync(closedOwner, chatId, contextKey)
        Catch ex As Exception
            BridgitChatLogger.LogEvent(chatId, "work_context.owner_close_recovery_failed", New With {.ErrorType = ex.GetType().Name}, "", "")
        End Try
    End Sub

End Class
