' Handles three chat lifecycle events on the Bridgit form: a work-context owner form closing, a
' new chat starting inside a designer context, and an assistant response arriving. When an owner
' closes, the form keeps the visible conversation, clears every context-owner field back to plain
' Bridgit, rebuilds the chat from fresh system messages plus that history, and then applies any
' pending standalone context. Both async flows re-check shared state after each await, such as the
' generation counter, the context key and the chat tag, because another context switch can happen
' while they wait.
Imports System.Threading
Imports DevExpress.AIIntegration.Blazor.Chat
Imports DevExpress.AIIntegration.Blazor.Chat.WebView
Imports DevExpress.AIIntegration.WinForms.Chat

Partial Public Class BridgeIt_Form
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IBridgitWorkContextHost
    Implements IBridgitViewParameterWorkflowHost

    Private Async Function HandleWorkContextOwnerClosedAsync(owner As Form, contextId As String, ownerKey As String) As Task
        If Not CanRecoverClosedWorkContext(owner, contextId, ownerKey) Then
            Return
        End If

        ' Captured before the type is reset to Bridgit below, so the log event reports the context
        ' that was closed rather than Bridgit.
        Dim closedContextType As BridgitChatType = _standaloneContextType
        Dim historyName As String = ResolveActiveChatHistoryName(True)
        ' Taken before LoadMessages empties the control, because the conversation is restored
        ' after the new system messages are sent.
        Dim visibleHistory As BlazorChatMessage() = BuildWorkContextVisibleHistory(aiChat.SaveMessages(), False, BridgitChatId)

        CaptureActiveStandaloneContextMessages()
        CancelPendingWorkContext()
        DesignerVoiceWorkflowQueue.RemoveOwner(contextId, owner)
        _workContextOwnerLifetime?.Watch(Nothing)

        _standaloneContextType = BridgitChatType.Bridgit
        _reportBuilderContextOwner = Nothing
        _finishedReportContextOwner = Nothing
        _visualizeContextOwner = Nothing
        _finishedReportDesignerContextOwner = Nothing
        _visualizeDesignerContextOwner = Nothing
        _activeStandaloneContextKey = "Bridgit"
        _workContextHistoryName = historyName
        lastResponseId = ""

        ' Clearing first and then sending initial system messages gives the Bridgit chat its own
        ' fresh system prompts instead of those of the closed context.
        aiChat.LoadMessages(Array.Empty(Of BlazorChatMessage)())
        ChatTurnState.Clear(BridgitChatId)
        SendInitialSystemMessages(BridgitChatId)

        ' Only system-role messages are kept from the rebuilt chat, and the saved visible history
        ' follows them, so the user's conversation stays visible under the new prompts.
        Dim systemMessages As IEnumerable(Of BlazorChatMessage) = aiChat.SaveMessages().Where(Function(message) message.Role = ChatMessageRole.System)
        aiChat.LoadMessages(systemMessages.Concat(visibleHistory).ToArray())

        RegisterWorkContextHost()
        Me.Text = "Bridgit AI"
        UpdateHostModePanel()
        SaveActiveChatHistory()

        BridgitChatLogger.LogEvent(BridgitChatId, "work_context.owner_closed", New With {
            .ContextType = closedContextType.ToString(),
            .HasHistory = Not String.IsNullOrWhiteSpace(historyName),
            .MessageCount = visibleHistory.Length
        }, "", "")

        ' Snapshot taken before the await. If the generation changes, the context type leaves
        ' Bridgit, or the control's tag no longer matches BridgitChatId during the reset, another
        ' transition has taken over and the pending context must not be applied.
        Dim generation As Long = Interlocked.Read(_workContextGeneration)
        Await AiChatWebViewEnhancements.ResetReportBuilderVoiceBoundaryAsync(aiChat, BridgitChatId, "work_context_owner_closed")

        If generation <> Interlocked.Read(_workContextGeneration) OrElse
           _standaloneContextType <> BridgitChatType.Bridgit OrElse
           Not String.Equals(TryCast(aiChat?.Tag, String), BridgitChatId, StringComparison.Ordinal) Then
            Return
        End If

        Await ApplyPendingStandaloneContextAsync(False)
    End Function

    Private Async Function StartDesignerNewChatAsync(chat As AIChatControl, showBlockedMessage As Boolean) As Task(Of Boolean)
        ' The _designerNewChatStarting flag rejects a second request while one is still awaiting.
        If chat Is Nothing OrElse Not ReferenceEquals(chat, aiChat) OrElse Me.IsDisposed OrElse Me.Disposing OrElse _designerNewChatStarting Then
            Return False
        End If

        If _standaloneContextType <> BridgitChatType.FRDesigner AndAlso _standaloneContextType <> BridgitChatType.VizDesigner Then
            Return False
        End If

        Dim chatId As String = TryCast(chat.Tag, String)
        ' A new chat is refused while voice workflow work is queued for this chat id, so that work
        ' is not cut off mid-request.
        If DesignerVoiceWorkflowQueue.HasActiveWork(chatId) Then
            Dim blockedMessage As String = "Bridgit is still working. Let the current request finish or stop it before starting a new chat."
            BridgitChatLogger.LogEvent(chatId, "designer.new_chat_blocked", New With {.Message = blockedMessage}, "", "")
            If showBlockedMessage Then
                ShowStandaloneContextUnavailableMessage(blockedMessage)
            End If
            Return False
        End If

        Dim contextKey As String = _activeStandaloneContextKey
        Dim contextType As BridgitChatType = _standaloneContextType
        Dim finishedReportOwner As FinishedReporting = _finishedReportDesignerContextOwner
        Dim visualizeOwner As Visualize = _visualizeDesignerContextOwner

        ' A missing or disposed designer owner means there is no form to attach the new chat to.
        If (contextType = BridgitChatType.FRDesigner AndAlso (finishedReportOwner Is Nothing OrElse finishedReportOwner.IsDisposed)) OrElse
           (contextType = BridgitChatType.VizDesigner AndAlso (visualizeOwner Is Nothing OrElse visualizeOwner.IsDisposed)) Then
            Return False
        End If

        ' Casting the first branch to Form gives the If operator a common result type for the two
        ' owner classes.
        Dim owner As Form = If(contextType = BridgitChatType.FRDesigner, DirectCast(finishedReportOwner, Form), visualizeOwner)

        _designerNewChatStarting = True
        Try
            CaptureActiveStandaloneContextMessages()
            ClearActiveStandaloneContextMessages()
            ResetBridgitChatLogForNewChat(chatId)
            DetachStandaloneContextOwnerReferences()
            ClearVisibleStandaloneMessagesForTransition()

            Await AiChatWebViewEnhancements.ResetReportBuilderVoiceBoundaryAsync(chat, chatId, "designer_new_chat")

            ' The voice reset awaited above can let the user switch contexts, so the key and owner
            ' are checked again before attaching.
            If Not IsStandaloneContextKeyActive(contextKey) OrElse Not IsStandaloneContextActive(chat, contextType, owner) Then
                Return False
            End If

            If contextType = BridgitChatType.FRDesigner Then
                Await finishedReportOwner.AttachStandaloneFinishedReportDesignerChatAsync(chat, True, False)
            Else
                Await visualizeOwner.AttachStandaloneVisualizeDesignerChatAsync(chat, True, False)
            End If

            ' This check repeats after the attach await for the same reason, so the voice runtime
            ' is only notified for a context that is still active.
            If Not IsStandaloneContextKeyActive(contextKey) OrElse Not IsStandaloneContextActive(chat, contextType, owner) Then
                Return False
            End If

            Await AiChatWebViewEnhancements.NotifyReportBuilderVoiceRuntimeContextAsync(chat, chatId, True)
            Return True
        Finally
            ' Runs on every exit path, including the early returns and exceptions, so the guard
            ' flag never stays set.
            _designerNewChatStarting = False
        End Try
    End Function

    Private Async Sub AiChatControl1_ResponseReceived(sender As Object, e As AIChatControlResponseReceivedEventArgs)
        ' User, system and other non-assistant messages are ignored.
        If e.Message Is Nothing OrElse e.Message.Role <> ChatMessageRole.Assistant Then
            Return
        End If

        ' Queued before the awaits, so history is saved even if the follow-up work is cancelled.
        QueueChatHistorySave()

        ' Because this is an Async Sub, cancellation is caught and dropped here. Other exceptions
        ' are not caught.
        Try
            Await NotifyWorkContextSaveQuestionAsync(e.Message.Content)
            Await DispatchPendingWorkContextAsync(e.Message.Content)
        Catch ex As OperationCanceledException
        End Try
    End Sub

End Class
