' Hosts the Report Builder AI chat inside a dock panel on the main form and keeps the chat's
' registrations, keyed by its chat id, in step with the current connection and report context.
' AttachStandaloneReportBuilderChatAsync stores the chat in builderAiChat, registers its context,
' seeds it, shows the dock and hands the chat to BridgeIt_Form. RegisterBuilderChatContext writes
' the chat id into the chat's Tag and upserts callbacks and a fresh BuilderChatContext, which
' later steps read back. Pin, pop-out, show and hide control the dock's visibility and persist the
' dock preference. Context refreshes are queued behind Task.Yield and run only while BridgeIt_Form
' reports this chat as the active standalone context. Every Friend entry point except the async
' attach function re-posts itself to the UI thread with BeginInvoke before touching controls.
#Disable Warning IDE1006 ' Naming Styles
Imports DevExpress.AIIntegration.Blazor.Chat
Imports DevExpress.AIIntegration.WinForms.Chat
Imports DevExpress.XtraEditors


Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Stays Nothing until SetupBridgitDocking provides it, so every use checks it for Nothing
    ''' first.
    ''' </summary>
    Private bridgitDockPanel As DevExpress.XtraBars.Docking.DockPanel
    ''' <summary>
    ''' Panel into which BridgeIt_Form docks itself when pinned; if it is missing, pinning falls
    ''' back to showing the report builder context without docking.
    ''' </summary>
    Private bridgitDockContentHost As PanelControl
    ''' <summary>
    ''' The chat currently attached for Report Builder; Nothing means none is attached, and most
    ''' methods here return early in that case. Its Tag holds the builder chat id set by
    ''' RegisterBuilderChatContext.
    ''' </summary>
    Private builderAiChat As AIChatControl

    ''' <summary>
    ''' Pins BridgeIt_Form into the main form in a fixed order: set up docking, show the report
    ''' builder context, make the panel visible, dock the form into the host, queue a placement-only
    ''' refresh, then persist the preference as docked.
    ''' </summary>
    Friend Sub PinStandaloneBridgitToVdmMain()

        ' A closing or closed form must not create dock panels or post further work.
        If IsDisposed OrElse Disposing Then Return

        ' Off the UI thread, the call is posted back to this form and the current call returns, so
        ' the body runs once, on the UI thread.
        If InvokeRequired Then
            BeginInvoke(Sub() PinStandaloneBridgitToVdmMain())
            Return
        End If

        SetupBridgitDocking()
        ' Docking could not be set up, so the context is shown in BridgeIt_Form as it is, and the
        ' docked preference is left unchanged.
        If bridgitDockPanel Is Nothing OrElse bridgitDockContentHost Is Nothing Then
            My.Forms.BridgeIt_Form.ShowReportBuilderContext(Me)
            Return
        End If

        My.Forms.BridgeIt_Form.ShowReportBuilderContext(Me)
        ShowStandaloneBridgitDock()
        My.Forms.BridgeIt_Form.DockIntoVdmMain(Me, bridgitDockContentHost)
        ' placementOnly lets the refresh return early when the existing binding and connection
        ' already match, rather than rebuilding the chat context on every pin.
        QueueBuilderChatContextRefresh("reportbuilder_pinned", placementOnly:=True)
        ' Writes the options file only if the stored value changes.
        SaveBridgitDockPreference(dockInVdmMain:=True)

    End Sub

    ''' <summary>
    ''' Makes the dock panel visible at width 0.32, focuses it and relays out the workspace. It then
    ''' runs any composer focus that attaching deferred, and queues a placement-only context
    ''' refresh.
    ''' </summary>
    Friend Sub ShowStandaloneBridgitDock()

        If IsDisposed OrElse Disposing Then Return

        If InvokeRequired Then
            BeginInvoke(Sub() ShowStandaloneBridgitDock())
            Return
        End If

        SetupBridgitDocking()
        ' Without a panel there is nothing to show, so neither the deferred focus nor the refresh
        ' is queued.
        If bridgitDockPanel Is Nothing Then Return

        bridgitDockPanel.Visibility = DevExpress.XtraBars.Docking.DockVisibility.Visible
        SetDockPanelWidth(bridgitDockPanel, 0.32)
        bridgitDockPanel.Focus()
        RefreshWorkspaceLayoutAfterDockResize()
        ' Attaching without a reset sets this flag, and it is cleared here so the deferred
        ' composer focus happens once per attach.
        If suppressBuilderChatFocusUntilDockShown Then
            suppressBuilderChatFocusUntilDockShown = False
            FocusBuilderChatComposerWhenDockShown()
        End If
        QueueBuilderChatContextRefresh("reportbuilder_dock_shown", placementOnly:=True)

    End Sub

    ''' <summary>
    ''' Fire-and-forget: after a 220 ms delay, focuses the chat and then its text input, selects the
    ''' text and shows the caret.
    ''' </summary>
    Private Async Sub FocusBuilderChatComposerWhenDockShown()

        Await Task.Delay(220)
        ' The form may have closed or the chat may have been detached during the delay, so both
        ' are checked again after the await.
        If IsDisposed OrElse Disposing OrElse builderAiChat Is Nothing Then Return

        builderAiChat.Focus()
        ' The null-conditional calls skip the input steps when the chat has no text input control,
        ' but the chat itself is still focused.
        builderAiChat.TextInputControl?.Focus()
        builderAiChat.TextInputControl?.SelectAll()
        builderAiChat.TextInputControl?.ShowCaret()

    End Sub

    ''' <summary>
    ''' Undocks BridgeIt_Form first, then hides the empty panel and records the undocked preference.
    ''' </summary>
    Friend Sub PopOutStandaloneBridgitFromVdmMain()

        If IsDisposed OrElse Disposing Then Return

        If InvokeRequired Then
            BeginInvoke(Sub() PopOutStandaloneBridgitFromVdmMain())
            Return
        End If

        My.Forms.BridgeIt_Form.PopOutFromVdmMain()
        HideStandaloneBridgitDock(savePreference:=True)

    End Sub

    ''' <summary>
    ''' savePreference defaults to True. The no-connection path of the attach passes False, so
    ''' hiding there leaves the user's stored dock choice unchanged.
    ''' </summary>
    Friend Sub HideStandaloneBridgitDock(Optional savePreference As Boolean = True)

        If IsDisposed OrElse Disposing Then Return

        If InvokeRequired Then
            BeginInvoke(Sub() HideStandaloneBridgitDock(savePreference))
            Return
        End If

        ' The panel may never have been created, in which case only the preference step applies.
        If bridgitDockPanel IsNot Nothing Then
            bridgitDockPanel.Visibility = DevExpress.XtraBars.Docking.DockVisibility.Hidden
        End If
        If savePreference Then
            SaveBridgitDockPreference(dockInVdmMain:=False)
        End If

    End Sub

    ''' <summary>
    ''' Compares against the stored setting first, so repeated pins or pop-outs with the same value
    ''' skip UpdateOptionsFile.WriteOptions; for example, pinning twice writes the file once.
    ''' </summary>
    Private Shared Sub SaveBridgitDockPreference(dockInVdmMain As Boolean)

        If GlobalVars.VDMSettings.Bridgit_DockInVdmMain = dockInVdmMain Then Return

        GlobalVars.VDMSettings.Bridgit_DockInVdmMain = dockInVdmMain
        UpdateOptionsFile.WriteOptions()

    End Sub

    ''' <summary>
    ''' UI-thread wrapper around AttachStandaloneReportBuilderChatAsync for callers that cannot
    ''' await; once on the UI thread, it awaits the attach with the same arguments.
    ''' </summary>
    Friend Async Sub AttachStandaloneReportBuilderChat(chat As AIChatControl,
                                                        Optional resetConversation As Boolean = False,
                                                        Optional boundaryReason As String = "standalone_context_selected")

        If InvokeRequired Then
            BeginInvoke(Sub() AttachStandaloneReportBuilderChat(chat, resetConversation, boundaryReason))
            Return
        End If

        Await AttachStandaloneReportBuilderChatAsync(chat, resetConversation, boundaryReason)

    End Sub

    ''' <summary>
    ''' Attach sequence: record the chat and reset the seed memo, bail out if no SQL connection is
    ''' selected, otherwise attach the view descriptor and register the context. It then logs the
    ''' conversation boundary, seeds if needed, shows the dock, hands the chat to BridgeIt_Form and
    ''' signals the voice runtime.
    ''' </summary>
    Friend Async Function AttachStandaloneReportBuilderChatAsync(chat As AIChatControl,
                                                                  Optional resetConversation As Boolean = False,
                                                                  Optional boundaryReason As String = "standalone_context_selected") As Task

        builderAiChat = chat
        builderChatHostedInStandalone = True
        ' With resetConversation False the composer focus is deferred until
        ' ShowStandaloneBridgitDock runs; with True no focus is deferred.
        suppressBuilderChatFocusUntilDockShown = Not resetConversation
        ' Forgets the previously seeded chat id and prompt before EnsureBuilderChatSeeded runs for
        ' this attach.
        builderChatSeededChatId = ""
        builderChatSeededPrompt = ""

        ' No connection: the chat is attached with no descriptor builder and a prompt to pick a
        ' connection, and every piece of state set above is undone. The suppress flag is cleared,
        ' the dock is hidden without saving, the active-context entry for the chat's Tag id is
        ' cleared, and the chat is released.
        If GlobalVars.AppConnections Is Nothing OrElse String.IsNullOrWhiteSpace(GlobalVars.AppConnections.SelectedConnection) Then
            UpdateBuilderChatAutomationStatus("")
            Await AttachStandaloneBuilderChatToViewOrRestoreTargetAsync(chat, Nothing,
                                                           "Choose a SQL connection before using Report Builder.")
            suppressBuilderChatFocusUntilDockShown = False
            HideStandaloneBridgitDock(savePreference:=False)
            ActiveBridgitChatContextRegistry.Clear(BridgitChatType.ReportBuilder, TryCast(chat.Tag, String))
            builderAiChat = Nothing
            builderChatHostedInStandalone = False
            Return
        End If

        Await AttachStandaloneBuilderChatToViewOrRestoreTargetAsync(chat, AddressOf BuildReportBuilderDockedDescriptorAsync)
        ' A reset passes preserveTransientState False, which clears the per-chat logger session,
        ' turn state and pending registries before the context is rebuilt.
        RegisterBuilderChatContext(Not resetConversation)
        Dim currentContext As BuilderChatContext = Nothing
        ' Read after registration, so when transient state was preserved this is the carried-over
        ' conversation id; it is empty when no context is registered for the id.
        Dim conversationInstanceId As String = If(BuilderChatContextRegistry.TryGet(BuildBuilderChatId(), currentContext), currentContext.ConversationInstanceId, "")
        ' With restored False, the logged mode is "reset" on a reset, otherwise "created" when
        ' this id is blank and "preserved" when it is not.
        LogBuilderChatConversationBoundary(boundaryReason, conversationInstanceId, restored:=False, reset:=resetConversation)
        Dim currentBuilderChatId As String = BuildBuilderChatId()
        ' Reseeding is forced on a reset, or when the chat's messages lack the marker for the
        ' current chat id, for example after the id changed with the connection.
        Dim seedNeeded As Boolean = resetConversation OrElse Not BuilderChatContainsChatIdMarker(currentBuilderChatId)
        EnsureBuilderChatSeeded(allowClearForNewSession:=resetConversation,
                                forceReseed:=seedNeeded)
        ' The dock is shown before BridgeIt_Form attaches the chat.
        ShowStandaloneBridgitDock()
        Await My.Forms.BridgeIt_Form.AttachStandaloneReportBuilderChatAsync(chat, Me)
        ' A reset starts a new voice boundary for the chat's Tag id; otherwise the voice runtime
        ' is only told that the context changed, with the boundary reason.
        If resetConversation Then

            ResetBuilderChatVoiceBoundaryForCurrentContext("reportbuilder_context_reset")
        Else

            NotifyBuilderChatVoiceRuntimeContextChanged(boundaryReason)
        End If

    End Function

    ''' <summary>
    ''' A Nothing argument detaches whatever chat is attached; a specific chat is detached only if
    ''' it is the one held, so a stale detach cannot release a newer chat.
    ''' </summary>
    Friend Sub DetachStandaloneReportBuilderChat(chat As AIChatControl)

        If InvokeRequired Then
            BeginInvoke(Sub() DetachStandaloneReportBuilderChat(chat))
            Return
        End If

        If chat Is Nothing OrElse ReferenceEquals(builderAiChat, chat) Then
            ' The Tag id is read before builderAiChat is set to Nothing, because both registry
            ' removals need it.
            Dim clearedChatId As String = TryCast(If(builderAiChat Is Nothing, Nothing, builderAiChat.Tag), String)
            ' Only the active-context and voice-dispatch entries are removed here.
            ActiveBridgitChatContextRegistry.Clear(BridgitChatType.ReportBuilder, clearedChatId)
            ReportBuilderVoiceWorkflowDispatchRegistry.Remove(clearedChatId)
            builderChatHostedInStandalone = False
            builderAiChat = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the chat's registrations for the current connection and report. With forceReset it
    ''' first empties the messages, seed memo, Tag and status line so the chat starts a new session.
    ''' </summary>
    Private Sub RefreshBuilderChatForCurrentContext(Optional forceReset As Boolean = False,
                                                    Optional boundaryReason As String = "reportbuilder_context_changed")

        If builderAiChat Is Nothing Then Return
        If forceReset Then
            builderAiChat.LoadMessages(Array.Empty(Of BlazorChatMessage)())
            builderChatSeededChatId = ""
            builderChatSeededPrompt = ""
            builderAiChat.Tag = Nothing
            UpdateBuilderChatAutomationStatus("")
        End If

        Dim currentContext As BuilderChatContext = Nothing
        ' The conversation id is captured before re-registering, because a reset builds a context
        ' without the carried-over id and the boundary log needs the previous one.
        BuilderChatContextRegistry.TryGet(BuildBuilderChatId(), currentContext)
        Dim conversationInstanceId As String = If(currentContext?.ConversationInstanceId, "")
        RegisterBuilderChatContext(preserveTransientState:=Not forceReset)
        If forceReset Then
            LogBuilderChatConversationBoundary(boundaryReason, conversationInstanceId, restored:=False, reset:=True)
        End If
        Dim currentBuilderChatId As String = BuildBuilderChatId()
        ' Unlike the attach, a reset alone does not set forceReseed here; seeding depends on the
        ' chat id marker, and allowClearForNewSession carries the reset.
        Dim seedNeeded As Boolean = Not BuilderChatContainsChatIdMarker(currentBuilderChatId)
        EnsureBuilderChatSeeded(allowClearForNewSession:=forceReset,
                                forceReseed:=seedNeeded)
        ' Rebinds BridgeIt_Form to the refreshed chat context, passing forceReset through.
        My.Forms.BridgeIt_Form.RefreshStandaloneContextBinding(
            builderAiChat,
            BridgitChatType.ReportBuilder,
            Me,
            forceReset)

        If forceReset Then

            ResetBuilderChatVoiceBoundaryForCurrentContext("reportbuilder_context_reset")
        Else

            NotifyBuilderChatVoiceRuntimeContextChanged("reportbuilder_context_changed")
        End If

    End Sub

    ''' <summary>
    ''' Async Sub called fire-and-forget from the dock methods. Task.Yield resumes after the calling
    ''' UI code has finished, so the dock work completes before the refresh runs.
    ''' </summary>
    Private Async Sub QueueBuilderChatContextRefresh(reason As String,
                                                     Optional forceReset As Boolean = False,
                                                     Optional placementOnly As Boolean = False)

        Await Task.Yield()
        ' The form or chat may be gone by the time the yielded continuation runs.
        If IsDisposed OrElse Disposing OrElse builderAiChat Is Nothing Then Return

        Dim handled As Boolean = RefreshBuilderChatForCurrentContextIfActive(
            reason,
            forceReset,
            placementOnly)
        ' Layout is refreshed only when the refresh was applied or judged already current.
        If Not handled Then Return

        builderAiChat.RefreshLayout()

    End Sub

    ''' <summary>
    ''' Returns False when no refresh applies: no chat, no connection, or this chat is not the
    ''' active standalone context. Returns True when the context is already current for a
    ''' placement-only call, or after a rebuild.
    ''' </summary>
    Private Function RefreshBuilderChatForCurrentContextIfActive(reason As String,
                                                                 forceReset As Boolean,
                                                                 Optional placementOnly As Boolean = False) As Boolean

        If builderAiChat Is Nothing Then Return False

        If String.IsNullOrWhiteSpace(GlobalVars.AppConnections.SelectedConnection) Then
            Return False
        End If

        If Not My.Forms.BridgeIt_Form.IsStandaloneContextActive(
            builderAiChat,
            BridgitChatType.ReportBuilder,
            Me) Then
            Return False
        End If

        Dim currentChatId As String = BuildBuilderChatId()
        Dim boundChatId As String = TryCast(builderAiChat.Tag, String)
        ' A placement-only call without a reset skips rebuilding when the current binding already
        ' exists and its registered context matches the selected connection.
        If placementOnly AndAlso Not forceReset Then
            If My.Forms.BridgeIt_Form.IsStandaloneContextAttachmentPending(
                builderAiChat,
                BridgitChatType.ReportBuilder,
                Me) Then
                ' An attachment still in progress will bind the context itself, so this call
                ' neither refreshes nor relays out.
                Return False
            End If
            Dim existingContext As BuilderChatContext = Nothing
            ' Connection names match without regard to case, so a context for "Sales" counts as
            ' current while "SALES" is selected.
            If My.Forms.BridgeIt_Form.HasStandaloneContextBinding(
                builderAiChat,
                BridgitChatType.ReportBuilder,
                Me,
                currentChatId) AndAlso
               BuilderChatContextRegistry.TryGet(currentChatId, existingContext) AndAlso
               existingContext IsNot Nothing AndAlso
               String.Equals(existingContext.ConnectionName, GlobalVars.AppConnections.SelectedConnection, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        End If
        ' Computed before the refresh, because RefreshBuilderChatForCurrentContext rewrites the
        ' Tag that boundChatId was read from.
        Dim staleChatId As Boolean = forceReset OrElse
                                     Not String.Equals(boundChatId, currentChatId, StringComparison.OrdinalIgnoreCase) OrElse
                                     Not BuilderChatContainsChatIdMarker(currentChatId)
        RefreshBuilderChatForCurrentContext(forceReset, boundaryReason:=reason)
        ' A repair event is logged only when the chat was stale and a current chat id exists to
        ' log it under.
        If staleChatId AndAlso Not String.IsNullOrWhiteSpace(currentChatId) Then
            BridgitChatLogger.LogEvent(
                currentChatId,
                "reportbuilder.standalone_context_refresh_repaired",
                New With {
                    .reason = If(reason, ""),
                    .force_reset = forceReset,
                    .previous_bound_chat_id = If(boundChatId, "")
                },
                "",
                MainBuilderChatIdPrefix)
        End If
        Return True

    End Function

    ''' <summary>
    ''' Captures the Tag id now and starts the async voice reset without awaiting it.
    ''' </summary>
    Private Sub ResetBuilderChatVoiceBoundaryForCurrentContext(reason As String)

        If builderAiChat Is Nothing OrElse IsDisposed OrElse Disposing Then Return
        Dim chatId As String = TryCast(builderAiChat.Tag, String)
        ResetBuilderChatVoiceBoundaryForCurrentContextAsync(chatId, reason)

    End Sub

    ''' <summary>
    ''' The chat id comes from the caller, but the chat passed on is whatever builderAiChat holds
    ''' when this runs.
    ''' </summary>
    Private Async Sub ResetBuilderChatVoiceBoundaryForCurrentContextAsync(chatId As String, reason As String)

        Await AiChatWebViewEnhancements.ResetReportBuilderVoiceBoundaryAsync(builderAiChat, chatId, reason)

    End Sub

    ''' <summary>
    ''' Reads the chat id from the Tag, so it must run after RegisterBuilderChatContext has set it.
    ''' It logs nothing when no context is registered for that id.
    ''' </summary>
    Private Sub LogBuilderChatConversationBoundary(reason As String,
                                                   previousConversationId As String,
                                                   restored As Boolean,
                                                   reset As Boolean)

        Dim chatId As String = TryCast(builderAiChat.Tag, String)
        Dim boundContext As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(chatId, boundContext) OrElse boundContext Is Nothing Then Return

        BridgitChatLogger.LogEvent(
            chatId,
            "reportbuilder.conversation_boundary",
            New With {
                .reason = reason,
                .mode = If(restored, "restored", If(reset, "reset", If(String.IsNullOrWhiteSpace(previousConversationId), "created", "preserved"))),
                .previous_conversation_instance_id = previousConversationId,
                .conversation_instance_id = boundContext.ConversationInstanceId,
                .view_name = boundContext.ViewName,
                .current_section = boundContext.CurrentSection
            },
            boundContext.ConnectionName,
            BridgitChatType.ReportBuilder.ToString())

    End Sub

    ''' <summary>
    ''' Registers everything keyed by the builder chat id: settings, the active-context entry,
    ''' callbacks into this form, and a fresh BuilderChatContext. A blank chat id registers nothing
    ''' and leaves the Tag unchanged.
    ''' </summary>
    Private Sub RegisterBuilderChatContext(Optional preserveTransientState As Boolean = True)

        If builderAiChat Is Nothing Then Return

        Dim chatId As String = BuildBuilderChatId()
        If String.IsNullOrWhiteSpace(chatId) Then Return

        ' Without preservation, the chat's logger session, turn state, pending and evidence
        ' registries, pending repair and last visible status signature are cleared before anything
        ' is registered anew.
        If Not preserveTransientState Then
            BridgitChatLogger.ResetSession(chatId)
            ChatTurnState.Clear(chatId)
            ReportBuilderPendingSuccessfulQueryRegistry.Clear(chatId)
            ReportBuilderRunEvidenceRegistry.Clear(chatId)
            ClearReportBuilderPendingRepairForChat(chatId)
            builderChatLastVisibleWorkflowStatusSignature = ""
        End If

        ' Other methods in this form read the chat id back from this Tag.
        builderAiChat.Tag = chatId

        Dim reportBuilderPrompt As String = SafeBuildReportBuilderSystemPrompt(Nothing)
        Dim builderSettings As New BridgeitSettings(BridgitChatType.ReportBuilder) With {
            .SystemPrompt = reportBuilderPrompt}
        ChatSettingsRegistry.Upsert(chatId, builderSettings)
        ' With no connection selected, the Report Builder active-context entry is cleared;
        ' otherwise this chat id becomes the active one.
        If String.IsNullOrWhiteSpace(GlobalVars.AppConnections.SelectedConnection) Then
            ActiveBridgitChatContextRegistry.Clear(BridgitChatType.ReportBuilder, Nothing)
        Else
            ActiveBridgitChatContextRegistry.SetActive(BridgitChatType.ReportBuilder, chatId)
        End If

        ' Each registry maps the chat id to a callback on this form.
        ReportBuilderSqlApplyRegistry.UpsertAsync(chatId, AddressOf ApplyReportBuilderSqlToAdvancedQueryAsync)
        ReportBuilderSqlPreviewRegistry.Upsert(chatId, AddressOf PreviewReportBuilderSqlInAdvancedQuery)
        ReportBuilderOpenedReportRunRegistry.Upsert(chatId, AddressOf RunOpenedReportFromBuilderChat)
        ReportBuilderStoredParameterApplyRegistry.Upsert(chatId, Function(bundle) ApplyStoredReportBuilderParameters(bundle))
        ReportBuilderSuccessfulQueryRegistry.Upsert(chatId, AddressOf CaptureReportBuilderSuccessfulQuery)
        ReportBuilderSuccessfulQueryFeedbackRegistry.Upsert(chatId, AddressOf HandleReportBuilderSuccessfulQueryFeedback)
        ' Each status update goes both to the automation status line and to the visible workflow
        ' status record.
        ReportBuilderStatusRegistry.Upsert(chatId,
                                           Sub(status)
                                               UpdateBuilderChatAutomationStatus(status)
                                               RecordBuilderChatVisibleWorkflowStatus(status, Nothing)
                                           End Sub)
        ' The lambda captures chatId so dispatched voice workflows stay tied to the id registered
        ' here.
        ReportBuilderVoiceWorkflowDispatchRegistry.Upsert(
            chatId,
            Sub(envelope) DispatchQueuedBuilderChatVoiceWorkflow(chatId, envelope))
        ReportBuilderAutoRunRegistry.Upsert(chatId, AddressOf UpdateBuilderChatAutoRunEnabled)
        ReportBuilderPreviewChangesRegistry.Upsert(chatId, AddressOf UpdateBuilderChatPreviewChangesEnabled)
        ReportBuilderVoiceWorkflowContextRegistry.Upsert(chatId, AddressOf NotifyBuilderChatVoiceWorkflowContext)
        ReportBuilderWorkflowVisibleStatusRegistry.Upsert(chatId, AddressOf NotifyBuilderChatVisibleWorkflowStatus)

        ' A new context is always built. When preserving, transient state is copied from the
        ' registered one before the Upsert, while the registry still returns the old context.
        Dim newContext As BuilderChatContext = SafeCreateBuilderChatContext(chatId)
        If preserveTransientState Then
            Dim existingContext As BuilderChatContext = Nothing
            If BuilderChatContextRegistry.TryGet(chatId, existingContext) AndAlso
               existingContext IsNot Nothing Then
                PreserveBuilderChatTransientState(existingContext, newContext)
            End If
        End If
        BuilderChatContextRegistry.Upsert(newContext)

    End Sub

    ''' <summary>
    ''' Rebuilds the registered context when the current report changes. Transient state is always
    ''' kept, and nothing happens unless a context is already registered for the Tag id.
    ''' </summary>
    Private Sub RefreshRegisteredBuilderChatCurrentReportContext()

        If builderAiChat Is Nothing Then Return

        Dim chatId As String = TryCast(builderAiChat.Tag, String)
        If String.IsNullOrWhiteSpace(chatId) Then Return

        Dim existingContext As BuilderChatContext = Nothing
        If BuilderChatContextRegistry.TryGet(chatId, existingContext) AndAlso existingContext IsNot Nothing Then
            Dim refreshedContext As BuilderChatContext = SafeCreateBuilderChatContext(chatId)
            PreserveBuilderChatTransientState(existingContext, refreshedContext)
            BuilderChatContextRegistry.Upsert(refreshedContext)
            ' The voice runtime is notified only when a context was actually rebuilt.
            NotifyBuilderChatVoiceRuntimeContextChanged("reportbuilder_current_report_context_changed")
        End If

    End Sub

    ''' <summary>
    ''' Copies conversation, workflow, repair, correction, unbounded-query, vector-store and
    ''' saved-example state from the old context onto the newly built one. Neither context may be
    ''' Nothing.
    ''' </summary>
    Private Shared Sub PreserveBuilderChatTransientState(existingContext As BuilderChatContext,
                                                          nextContext As BuilderChatContext)

        If existingContext Is Nothing OrElse nextContext Is Nothing Then Return

        nextContext.LatestUserRequest = existingContext.LatestUserRequest
        nextContext.WorkspaceId = existingContext.WorkspaceId
        ' A blank old id keeps whatever the new context was built with; otherwise the old id is
        ' trimmed, so " abc " becomes "abc".
        If Not String.IsNullOrWhiteSpace(existingContext.ConversationInstanceId) Then
            nextContext.ConversationInstanceId = existingContext.ConversationInstanceId.Trim()
        End If
        nextContext.LatestUserRequestRevision = existingContext.LatestUserRequestRevision
        nextContext.LatestUserRequestTurnCount = existingContext.LatestUserRequestTurnCount
        nextContext.PendingVoicePasteTask = existingContext.PendingVoicePasteTask
        nextContext.PendingVoicePasteSpokenTranscript = existingContext.PendingVoicePasteSpokenTranscript
        nextContext.PendingVoicePasteMode = existingContext.PendingVoicePasteMode
        nextContext.PendingVoicePasteCreatedAtUtc = existingContext.PendingVoicePasteCreatedAtUtc
        nextContext.PendingVoiceOwnedVisibleResponseMode = existingContext.PendingVoiceOwnedVisibleResponseMode
        nextContext.PendingVoiceOwnedVisibleResponseRequestRevision = existingContext.PendingVoiceOwnedVisibleResponseRequestRevision
        nextContext.PendingVoiceOwnedVisibleResponseCreatedAtUtc = existingContext.PendingVoiceOwnedVisibleResponseCreatedAtUtc
        nextContext.LastQueryAction = existingContext.LastQueryAction
        nextContext.LastPendingUnboundedAction = existingContext.LastPendingUnboundedAction
        nextContext.LastCurrentSqlEditKind = existingContext.LastCurrentSqlEditKind
        nextContext.LastEffectiveUserRequest = existingContext.LastEffectiveUserRequest
        nextContext.PendingQueryClarificationQuestion = existingContext.PendingQueryClarificationQuestion
        nextContext.PendingQueryClarificationEffectiveRequest = existingContext.PendingQueryClarificationEffectiveRequest
        nextContext.PendingQueryClarificationAction = existingContext.PendingQueryClarificationAction
        nextContext.PendingQueryClarificationPlannerSummary = existingContext.PendingQueryClarificationPlannerSummary
        nextContext.LastGeneratedSql = existingContext.LastGeneratedSql
        nextContext.LastGeneratedExplanation = existingContext.LastGeneratedExplanation
        nextContext.LastWorkflowResultUserRequest = existingContext.LastWorkflowResultUserRequest
        nextContext.LastWorkflowResultUserRequestRevision = existingContext.LastWorkflowResultUserRequestRevision
        nextContext.LastWorkflowResultText = existingContext.LastWorkflowResultText
        nextContext.LastWorkflowResultSql = existingContext.LastWorkflowResultSql
        nextContext.LastWorkflowResultDisposition = existingContext.LastWorkflowResultDisposition
        nextContext.LastWorkflowResultUpdatedAtUtc = existingContext.LastWorkflowResultUpdatedAtUtc
        nextContext.LastWorkflowStatusKind = existingContext.LastWorkflowStatusKind
        nextContext.LastWorkflowStatusMessage = existingContext.LastWorkflowStatusMessage
        nextContext.LastWorkflowRunId = existingContext.LastWorkflowRunId
        nextContext.LastWorkflowErrorText = existingContext.LastWorkflowErrorText
        ' A new list is built, so the two contexts do not share this list instance; Nothing
        ' becomes an empty list.
        nextContext.LastWorkflowParameterNames = New List(Of String)(If(existingContext.LastWorkflowParameterNames, New List(Of String)()))
        nextContext.LastWorkflowRequiresUserAction = existingContext.LastWorkflowRequiresUserAction
        nextContext.LastVisibleWorkflowStatusKind = existingContext.LastVisibleWorkflowStatusKind
        nextContext.LastVisibleWorkflowRunId = existingContext.LastVisibleWorkflowRunId
        nextContext.LastVisibleWorkflowStatusMessage = existingContext.LastVisibleWorkflowStatusMessage
        nextContext.LastResultObservation = existingContext.LastResultObservation
        nextContext.WorkflowResultInFlight = existingContext.WorkflowResultInFlight
        nextContext.WorkflowResultInFlightUserRequestRevision = existingContext.WorkflowResultInFlightUserRequestRevision
        nextContext.WorkflowResultInFlightStartedAtUtc = existingContext.WorkflowResultInFlightStartedAtUtc
        nextContext.PendingVoiceWorkflowMessages = existingContext.PendingVoiceWorkflowMessages
        nextContext.LastFailedSql = existingContext.LastFailedSql
        nextContext.LastFailureFeedback = existingContext.LastFailureFeedback
        nextContext.LastFailureValidationSource = existingContext.LastFailureValidationSource
        nextContext.LastFailureUpdatedAtUtc = existingContext.LastFailureUpdatedAtUtc
        nextContext.PendingRepairFailedSql = existingContext.PendingRepairFailedSql
        nextContext.PendingRepairFeedback = existingContext.PendingRepairFeedback
        nextContext.PendingRepairValidationSource = existingContext.PendingRepairValidationSource
        nextContext.PendingRepairConnectionName = existingContext.PendingRepairConnectionName
        nextContext.PendingRepairAttemptCount = existingContext.PendingRepairAttemptCount
        nextContext.PendingRepairChainId = existingContext.PendingRepairChainId
        nextContext.PendingRepairConversationInstanceId = existingContext.PendingRepairConversationInstanceId
        nextContext.PendingRepairSourceUserRequestRevision = existingContext.PendingRepairSourceUserRequestRevision
        nextContext.PendingRepairRootSqlSignature = existingContext.PendingRepairRootSqlSignature
        nextContext.PendingRepairLastReturnedSqlSignature = existingContext.PendingRepairLastReturnedSqlSignature
        nextContext.PendingRepairAutomaticAttemptCount = existingContext.PendingRepairAutomaticAttemptCount
        nextContext.PendingRepairCreatedAtUtc = existingContext.PendingRepairCreatedAtUtc
        nextContext.PendingRepairIssueRuleCode = existingContext.PendingRepairIssueRuleCode
        nextContext.PendingRepairIssueTableKey = existingContext.PendingRepairIssueTableKey
        nextContext.PendingRepairIssueColumnName = existingContext.PendingRepairIssueColumnName
        nextContext.PendingRepairIssueRawType = existingContext.PendingRepairIssueRawType
        nextContext.PendingRepairIssueLogicalType = existingContext.PendingRepairIssueLogicalType
        nextContext.PendingRepairIssueSqlFragment = existingContext.PendingRepairIssueSqlFragment
        nextContext.PendingRepairIssueHint = existingContext.PendingRepairIssueHint
        nextContext.PendingCorrectionRejectedSql = existingContext.PendingCorrectionRejectedSql
        nextContext.PendingCorrectionOriginalRequest = existingContext.PendingCorrectionOriginalRequest
        nextContext.PendingCorrectionBuilderExplanation = existingContext.PendingCorrectionBuilderExplanation
        nextContext.PendingCorrectionSqlSignature = existingContext.PendingCorrectionSqlSignature
        nextContext.PendingCorrectionValidationState = existingContext.PendingCorrectionValidationState
        nextContext.PendingCorrectionResultRowCount = existingContext.PendingCorrectionResultRowCount
        nextContext.PendingCorrectionCreatedAtUtc = existingContext.PendingCorrectionCreatedAtUtc
        nextContext.LastApprovedUnboundedSql = existingContext.LastApprovedUnboundedSql
        nextContext.PendingUnboundedSql = existingContext.PendingUnboundedSql
        nextContext.PendingUnboundedExplanation = existingContext.PendingUnboundedExplanation
        nextContext.PendingUnboundedUserRequest = existingContext.PendingUnboundedUserRequest
        nextContext.PendingUnboundedUserRequestRevision = existingContext.PendingUnboundedUserRequestRevision
        nextContext.PendingUnboundedQueryAction = existingContext.PendingUnboundedQueryAction
        nextContext.PendingOpenedReportRunRequested = existingContext.PendingOpenedReportRunRequested
        nextContext.PendingOpenedReportRunSql = existingContext.PendingOpenedReportRunSql
        nextContext.LastSuccessfulQueryId = existingContext.LastSuccessfulQueryId
        nextContext.VectorStoreId = existingContext.VectorStoreId
        nextContext.VectorStoreName = existingContext.VectorStoreName
        nextContext.SchemaVectorStoreFileId = existingContext.SchemaVectorStoreFileId
        nextContext.SchemaKnowledgeFileName = existingContext.SchemaKnowledgeFileName
        nextContext.SystemCardVectorStoreFileId = existingContext.SystemCardVectorStoreFileId
        nextContext.SystemCardKnowledgeFileName = existingContext.SystemCardKnowledgeFileName
        nextContext.UseVectorStore = existingContext.UseVectorStore
        ' Each saved-example reference is recreated, with Nothing string fields turned into "" and
        ' a Nothing list into an empty one.
        nextContext.LastSavedExampleReferences = If(existingContext.LastSavedExampleReferences, New List(Of ReportBuilderSavedExampleReference)()) _
            .Select(Function(reference) New ReportBuilderSavedExampleReference() With {
                .Number = reference.Number,
                .SourceKind = If(reference.SourceKind, ""),
                .Id = If(reference.Id, ""),
                .Name = If(reference.Name, ""),
                .DisplayTitle = If(reference.DisplayTitle, ""),
                .CreatedAtUtc = reference.CreatedAtUtc
            }).ToList()
        ' Category references are recreated the same way, including each nested candidate
        ' reference list.
        nextContext.LastSavedExampleCategoryReferences = If(existingContext.LastSavedExampleCategoryReferences, New List(Of ReportBuilderSavedExampleCategoryReference)()) _
            .Select(Function(reference) New ReportBuilderSavedExampleCategoryReference() With {
                .Number = reference.Number,
                .Label = If(reference.Label, ""),
                .NormalizedLabel = If(reference.NormalizedLabel, ""),
                .CandidateReferences = If(reference.CandidateReferences, New List(Of ReportBuilderSavedExampleReference)()) _
                    .Select(Function(candidateReference) New ReportBuilderSavedExampleReference() With {
                        .Number = candidateReference.Number,
                        .SourceKind = If(candidateReference.SourceKind, ""),
                        .Id = If(candidateReference.Id, ""),
                        .Name = If(candidateReference.Name, ""),
                        .DisplayTitle = If(candidateReference.DisplayTitle, ""),
                        .CreatedAtUtc = candidateReference.CreatedAtUtc
                    }).ToList(),
                .CreatedAtUtc = reference.CreatedAtUtc
            }).ToList()
        nextContext.LastSavedExampleDisplayKind = If(existingContext.LastSavedExampleDisplayKind, "")
        nextContext.LastRetrievedSavedExampleSourceKind = existingContext.LastRetrievedSavedExampleSourceKind
        nextContext.LastRetrievedSavedExampleName = existingContext.LastRetrievedSavedExampleName
        nextContext.LastRetrievedSavedExampleSql = existingContext.LastRetrievedSavedExampleSql
        ' The copy uses case-insensitive keys, so "Region" and "region" name the same parameter; a
        ' Nothing source gives an empty dictionary.
        nextContext.PendingRetrievedSavedExampleParameterValues = New Dictionary(Of String, List(Of String))(If(existingContext.PendingRetrievedSavedExampleParameterValues, New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)), StringComparer.OrdinalIgnoreCase)
        nextContext.PendingRetrievedSavedExampleRunRequested = existingContext.PendingRetrievedSavedExampleRunRequested
        nextContext.WorkingContext = existingContext.WorkingContext

    End Sub

End Class
