' Moves the chat form between saved chat histories and standalone contexts, and returns it to the
' plain general chat. Accordion selection saves any open work-context history, cancels pending
' work, and leaves a standalone context before it reloads the history table. Context-key selection
' reattaches the chat to whichever matching designer or viewer form is open. Shared fields such as
' _workContextHistoryName, _standaloneContextType, _activeStandaloneContextKey and the context
' owner fields are read and reset along each path, so the order of steps inside each method
' matters.
Option Compare Text

Imports System.Net.Http
Imports DevExpress.AIIntegration.Blazor.Chat
Imports DevExpress.XtraBars.Navigation
Imports Newtonsoft.Json

Partial Public Class BridgeIt_Form
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IBridgitWorkContextHost, IBridgitViewParameterWorkflowHost

#Region "--- Form Events ---"

    ''' <summary>
    ''' Readies the chat for a move to targetHistoryName. Only the "work_context_routing" target
    ''' keeps the pending work context and _workContextHistoryName; any other target cancels and
    ''' clears both. Standalone messages are captured, when requested, before the visible messages
    ''' are cleared and the owner references are detached.
    ''' </summary>
    Private Async Function PrepareChatHistoryTransitionAsync(targetHistoryName As String, shouldClearReportBuilderFollowUpMode As Boolean) As Task
        If Not String.Equals(targetHistoryName, "work_context_routing", StringComparison.Ordinal) Then
            CancelPendingWorkContext()
        End If

        If aiChat IsNot Nothing Then
            ' Turns off the voice context registered under the key held in aiChat.Tag.
            ReportViewerVoiceContextRegistry.SetActive(TryCast(aiChat.Tag, String), False)
        End If

        If shouldClearReportBuilderFollowUpMode Then
            CaptureActiveStandaloneContextMessages()
        End If

        If Not String.Equals(targetHistoryName, "work_context_routing", StringComparison.Ordinal) Then
            _workContextHistoryName = Nothing
        End If

        ClearVisibleStandaloneMessagesForTransition()
        DetachStandaloneContextOwnerReferences()

        ' Everything above still runs without a chat control; only the web view calls below need
        ' one.
        If aiChat Is Nothing Then Return

        ' Failures from the web view calls are swallowed, so a failed composer reset does not stop
        ' the transition.
        Try
            Dim contextKey As String = TryCast(aiChat.Tag, String)
            Await AiChatWebViewEnhancements.ResetReportBuilderVoiceBoundaryAsync(aiChat, contextKey, targetHistoryName)
            Await AiChatWebViewEnhancements.SetReportBuilderComposerOptionsAsync(aiChat, False, False, False)
        Catch
        End Try
    End Function

#End Region

#Region "--- Work Context Execute + Restore Delegates ---"

    ''' <summary>
    ''' Switches the chat to the history the user clicked in the accordion and reloads its messages
    ''' from the history table.
    ''' </summary>
    Private Async Sub AccordionControl2_SelectedElementChanged(sender As Object, e As DevExpress.XtraBars.Navigation.SelectedElementChangedEventArgs)
        ' Selections made from code set this flag, so they do not reload the history.
        If _selectingChatHistoryProgrammatically Then Return
        If e.Element Is Nothing Then Return

        ' Null text becomes an empty string and is trimmed before the name comparisons below.
        Dim selectedHistoryName As String = (If(e.Element.Text, "")).Trim()

        If Not String.IsNullOrWhiteSpace(_workContextHistoryName) AndAlso
       String.Equals(selectedHistoryName, _workContextHistoryName, StringComparison.OrdinalIgnoreCase) Then
            ' Avoid re-entrancy during programmatic chat selection.
            Return
        End If

        ' Clicking the history that is already active while a standalone context is shown does
        ' nothing.
        If _standaloneContextType <> BridgitChatType.Bridgit AndAlso
           String.Equals(selectedHistoryName, ResolveActiveChatHistoryName(False), StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        ' The work-context chat is saved while its name is still set; the name is cleared just
        ' after.
        If Not String.IsNullOrWhiteSpace(_workContextHistoryName) Then SaveActiveChatHistory()

        _workContextHistoryName = Nothing
        CancelPendingWorkContext()

        ' Any normal chat selection leaves a visible work context or standalone context:
        ' same context clicked again, general/standalone to work context, work context to
        ' general/standalone, or work context to another work context.
        If _standaloneContextType <> BridgitChatType.Bridgit Then
            Await PrepareBridgitHistorySelectionAsync()

            ' Skip if the form is closing or closed
            If aiChat Is Nothing OrElse IsDisposed OrElse Disposing Then Return
        End If

        AccordionChatHistory.Enabled = False  ' Disable so no events fire during the selection

        AccordionChatHistory.SelectedElement = e.Element

        ' The response id and conversation are cleared before ReadHistoryTable, so the loaded
        ' history does not mix with the previous chat.
        lastResponseId = ""
        conversationHistory.Clear()

        ' Show the progress panel
        Dim progressHandle As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing
        ' Finally closes the progress panel even if reading the history throws.
        Try
            progressHandle = ShowProgressPanel()
            ReadHistoryTable()

            ' Hide the progress panel
        Finally
            CloseProgressPanel(progressHandle)
        End Try

        lastInput = ""
        DeleteShown = False

    End Sub

#End Region

#Region "--- Bridgit Mode Bar ---"

    ''' <summary>
    ''' Lets callers that cannot await start the async clear of the standalone context.
    ''' </summary>
    Private Async Sub ClearStandaloneContextNow()
        Await ClearStandaloneContextAsync()
    End Sub

    ''' <summary>Handles a standalone context selection and resets to the general chat when selecting it.</summary>
    Private Async Sub SelectStandaloneContext(contextKey As String)
        ' Calls from other threads are queued onto the UI thread and rerun there.
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() SelectStandaloneContext(contextKey)))
            Exit Sub
        End If

        CancelPendingWorkContext()

        ' Null becomes an empty string, then trimmed and lower-cased, so " ReportBuilder " matches
        ' "reportbuilder".
        Dim normalizedContext As String = (If(contextKey, "")).Trim().ToLowerInvariant()

        Select Case normalizedContext
            Case "general"
                ' If the chat is already the general Bridgit chat, only the composer options are
                ' reapplied; otherwise the whole standalone context is cleared.
                If _standaloneContextType = BridgitChatType.Bridgit Then
                    Await ApplyGeneralChatComposerOptionsAsync()
                Else
                    Await ClearStandaloneContextAsync()
                End If
                Exit Sub

            Case "reportbuilder"
                Dim reportBuilder = ResolveOpenForm(Of VDMMain)()
                If reportBuilder Is Nothing Then
                    ShowStandaloneContextUnavailableMessage("Query Building is not available until PELLANIA Main is open.")
                    Exit Sub
                End If

                ShowReportBuilderContext(reportBuilder)
                Exit Sub

            Case "finishedreports"
                ' An open viewer is preferred; without one the designer is used, and with neither
                ' a message is shown.
                Dim finishedReports = ResolveOpenForm(Of FinishedReportingViewer)()
                If finishedReports Is Nothing Then
                    Dim finishedReportDesigner = ResolveOpenForm(Of FinishedReporting)()
                    If finishedReportDesigner IsNot Nothing Then
                        ShowFinishedReportDesignerContext(finishedReportDesigner)
                    Else
                        ShowStandaloneContextUnavailableMessage("Open a Finished Reports viewer or Designer before selecting this context.")
                    End If
                    Exit Sub
                End If

                ShowFinishedReportViewerContext(finishedReports)
                Exit Sub

            Case "visualize"
                Dim visualizeViewer = ResolveOpenForm(Of VisualizeViewer)()
                If visualizeViewer Is Nothing Then
                    Dim visualize = ResolveOpenForm(Of Visualize)()
                    If visualize IsNot Nothing Then
                        ShowVisualizeDesignerContext(visualize)
                    Else
                        ShowStandaloneContextUnavailableMessage("Open a Visualize viewer or Designer before selecting this context.")
                    End If
                    Exit Sub
                End If

                ShowVisualizeViewerContext(visualizeViewer)
                Exit Sub

            Case "finishedreportsdesigner"
                Dim finishedReportDesigner = ResolveOpenForm(Of FinishedReporting)()
                If finishedReportDesigner Is Nothing Then
                    ShowStandaloneContextUnavailableMessage("Open Finished Reports Designer before selecting this context.")
                    Exit Sub
                End If

                ShowFinishedReportDesignerContext(finishedReportDesigner)
                Exit Sub

            Case "visualizedesigner"
                Dim visualizeDesigner = ResolveOpenForm(Of Visualize)()
                If visualizeDesigner Is Nothing Then
                    ShowStandaloneContextUnavailableMessage("Open Visualize Designer before selecting this context.")
                    Exit Sub
                End If

                ShowVisualizeDesignerContext(visualizeDesigner)
                Exit Sub

            ' Unknown keys are ignored without a message.
            Case Else
                Exit Sub
        End Select
    End Sub

    ''' <summary>
    ''' Stores the chat name and prompt first, so they remain available whether the chat is seeded
    ''' now or the form is only shown.
    ''' </summary>
    Public Async Sub OpenPendingChat(chatName As String, prompt As String)
        _pendingChatName = chatName
        _pendingPrompt = prompt

        ' Any standalone context is cleared first, so the pending chat opens in the general chat.
        If aiChat IsNot Nothing AndAlso _standaloneContextType <> BridgitChatType.Bridgit Then
            Await ClearStandaloneContextAsync()
        End If

        ' Seeding happens only when the chat and root group exist and the form is visible or
        ' hosted outside standalone placement; otherwise the form is just shown.
        If aiChat IsNot Nothing AndAlso RootGroup IsNot Nothing AndAlso
           (Visible OrElse _hostPlacement <> BridgitHostPlacement.Standalone) Then
            TrySeedPendingChat()
            ActivateCurrentHost()
        Else
            Show()
            BringToFront()
        End If
    End Sub

#End Region


    ''' <summary>Resets Bridgit back to its static no-context state.</summary>
    Private Async Function ClearStandaloneContextAsync() As Task
        ' Without a chat control there is nothing to reset.
        If aiChat Is Nothing Then Return

        ' The key is read before the fields are reset below, so its saved messages can still be
        ' removed.
        Dim activeKey = _activeStandaloneContextKey
        Await DetachStandaloneContextOwnerAsync("standalone_context_cleared", False)

        ' An empty key skips the removal; otherwise that context's saved messages are dropped.
        If Not String.IsNullOrWhiteSpace(activeKey) Then _standaloneContextMessages.Remove(activeKey)
        _standaloneContextType = BridgitChatType.Bridgit
        _reportBuilderContextOwner = Nothing
        _finishedReportContextOwner = Nothing
        _visualizeContextOwner = Nothing
        _finishedReportDesignerContextOwner = Nothing
        _visualizeDesignerContextOwner = Nothing
        _activeStandaloneContextKey = ""
        Text = "Bridgit AI"

        ' The new general chat is rebuilt in order: settings, empty message list, chat settings,
        ' log reset, then the initial system messages.
        ApplyBridgitStreamingSetting()
        BridgitChatFileUploadSettings.ApplyToBridgitFormChat(aiChat)
        aiChat.LoadMessages(Array.Empty(Of BlazorChatMessage))
        EnsureBridgitChatSettings(BridgitChatId)
        ResetBridgitChatLogForNewChat(BridgitChatId)
        SendInitialSystemMessages(BridgitChatId)
        Await ApplyGeneralChatComposerOptionsAsync(False)
        UpdateHostModePanel()
    End Function
End Class
