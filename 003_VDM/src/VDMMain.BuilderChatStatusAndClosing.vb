' Holds the report builder chat's automation and status plumbing, the dock panel sizing helpers,
' the SQL editor setup and the form's closing logic. After a database error, a synchronous AI
' analysis of the error is built, and a hidden repair prompt is sent to the chat, but only while
' the validation generation, the active chat id and the pending repair's request revision all
' still match. Workflow and status updates may arrive on any thread and are marshalled to the UI
' thread first. A failed run becomes one deduplicated assistant message, which is also recorded on
' the chat's entry in BuilderChatContextRegistry, the same shared store that receives the auto-run
' and preview toggles. On closing, the recent list is saved, the close is blocked while designers
' are open, the user is offered a save, and the dock host is released; after the form closes, the
' message filter is removed and the whole application may exit.
Option Compare Text

#Disable Warning BC42105, BC42105, BC42016, BC42016, BC42105, BC42105, BC42016

Imports System.ComponentModel
Imports System.Reflection
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions
Imports DevExpress.AIIntegration.Blazor.Chat
Imports DevExpress.AIIntegration.WinForms.Chat
Imports DevExpress.XtraEditors.Filtering

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Header text that UpdateTablesFieldsHeaderLayout puts on lblSelectedPage, only while the
    ''' Tables and Fields page is selected.
    ''' </summary>
    Private Const TablesFieldsPageHeaderText As String = "Report Fields"
    ''' <summary>
    ''' The sizing helpers compare panels against this one: it gets a 450 pixel minimum width with
    ''' no upper cap, while every other panel is clamped to 420-900.
    ''' </summary>
    Private tablesFieldsDockPanel As DevExpress.XtraBars.Docking.DockPanel
    ''' <summary>
    ''' Its client width is the base for percentage panel widths; while it is Nothing,
    ''' SetDockPanelWidth does nothing.
    ''' </summary>
    Private tablesFieldsDockHost As UserControl
    ''' <summary>
    ''' Application-wide message filter; FormClosed removes it and clears the field so it stops
    ''' receiving messages after the form is gone.
    ''' </summary>
    Private tablesFieldsAutoHideClickFilter As TablesFieldsAutoHideMessageFilter
    ''' <summary>
    ''' Delegate that PopulateTablesAndFields posts to the UI thread with BeginInvoke, so it must be
    ''' assigned before that method runs.
    ''' </summary>
    Private CallRefeshFileThreadStart As Threading.ThreadStart
    ''' <summary>
    ''' Set to True by BindTablesAndFieldsToTv once the tree has been bound.
    ''' </summary>
    Private LoadTables As Boolean

    ''' <summary>
    ''' Builds a schema context for the chat's latest user request, asks the error analysis service
    ''' to explain the failed SQL, and returns labelled sections joined with CRLF. Both async calls
    ''' are blocked on with GetAwaiter().GetResult(), so the calling thread waits for the network
    ''' round trips. For example, an analysis with only UserMessage "Column X not found" returns
    ''' "Execution analysis:" &amp; vbCrLf &amp; "Column X not found". Any failure returns "", which
    ''' callers treat as having no extra analysis.
    ''' </summary>
    Private Function AnalyzeReportBuilderExecutionError(connectionName As String, chatId As String, sql As String, validationError As String, currentReportContext As String) As String
        Try
            ' Stays empty when the chat has no registered context; the empty request is then
            ' passed to both services.
            Dim userRequest As String = ""
            Dim context As BuilderChatContext = Nothing
            If BuilderChatContextRegistry.TryGet(chatId, context) AndAlso context IsNot Nothing Then
                userRequest = If(context.LatestUserRequest, "").Trim()
            End If

            Dim schemaService As New ReportBuilderSchemaContextService()
            ' CancellationToken.None means this wait cannot be cancelled from here.
            Dim schemaResult As ReportBuilderSchemaContextResult = schemaService.BuildSchemaContextAsync(connectionName, userRequest, "", "", Threading.CancellationToken.None, Nothing, Nothing, Nothing).GetAwaiter().GetResult()

            Dim service As New ReportBuilderQueryErrorAnalysisService(VDMSettings.Bridgit_APIKey)
            Dim analysis As ReportBuilderQueryErrorAnalysisResult =
                service.AnalyzeAsync(connectionName, userRequest, sql, If(schemaResult?.Prompt, ""), validationError, Threading.CancellationToken.None).GetAwaiter().GetResult()

            If analysis Is Nothing Then
                Return ""
            End If

            ' Each section is added only when its text is non-blank, so with neither field set the
            ' list is empty and the join yields "".
            Dim parts As New List(Of String)()
            If Not String.IsNullOrWhiteSpace(analysis.UserMessage) Then
                parts.Add("Execution analysis:")
                parts.Add(analysis.UserMessage.Trim())
            End If
            If Not String.IsNullOrWhiteSpace(analysis.GuidanceRequest) Then
                parts.Add("Follow-up if repair remains ambiguous:")
                parts.Add(analysis.GuidanceRequest.Trim())
            End If
            Return String.Join(vbCrLf, parts).Trim()
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Sends a hidden follow-up that asks the chat to repair SQL that failed at execution. Every
    ''' guard must pass: the generation must be the current one and newer than the last one
    ''' notified, the chat must be the active one, its context must exist, and it must have a
    ''' pending repair chain. For example, with builderChatValidationGeneration 5 and 5 already
    ''' notified, a second call for 5 is dropped as a duplicate, and a call for 4 is dropped as
    ''' stale.
    ''' </summary>
    Private Sub SendReportBuilderValidationErrorToChat(chatId As String, validationGeneration As Integer, connectionName As String, validationError As String, analyzedError As String)
        If validationGeneration <> builderChatValidationGeneration OrElse validationGeneration <= builderChatLastValidationGenerationNotified Then
            Return
        End If
        If builderAiChat Is Nothing OrElse String.IsNullOrWhiteSpace(validationError) Then
            Return
        End If

        ' The chat control's Tag holds the id of the chat it is showing; an id from another chat
        ' means the error belongs to a conversation that is no longer on screen.
        Dim activeChatId As String = TryCast(builderAiChat.Tag, String)
        If Not String.Equals(chatId, activeChatId, StringComparison.Ordinal) Then
            Return
        End If

        Dim contextForGuard As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(chatId, contextForGuard) OrElse contextForGuard Is Nothing Then
            Return
        End If
        ' If the user has sent a newer request since the repair chain started, the revisions
        ' differ and the out-of-date repair is dropped.
        If String.IsNullOrWhiteSpace(contextForGuard.PendingRepairChainId) OrElse contextForGuard.PendingRepairSourceUserRequestRevision <> contextForGuard.LatestUserRequestRevision Then
            Return
        End If

        ' The generation is recorded before the send, so a repeat call for the same generation
        ' fails the first guard.
        builderChatLastValidationGenerationNotified = validationGeneration

        UpdateBuilderChatAutomationStatus("Reviewing returned database error and revising query...")

        ' The database error comes first, then the optional analysis from
        ' AnalyzeReportBuilderExecutionError, then fixed instructions that keep the reply a
        ' "query" intent with a corrected SELECT.
        Dim validationFollowUp As String =
            $"The last SQL query returned this database error when executed against connection '{connectionName}':" & vbCrLf & vbCrLf &
            validationError &
            If(String.IsNullOrWhiteSpace(analyzedError), "", vbCrLf & vbCrLf & analyzedError) &
            vbCrLf & vbCrLf &
            "Return a corrected response using the same ReportBuilder JSON contract." & vbCrLf &
            "Before revising the SQL, use the current report query context and the saved example reports for this connection as your primary guidance." & vbCrLf &
            "Anchor the correction to those known patterns. Do not guess table names, column names, joins, or business rules that are not supported by the available context." & vbCrLf &
            "In the visible response, start by briefly explaining the actual database error in plain language. Do not imply the report ran, returned rows, or is currently running." & vbCrLf &
            "For an automatic repair after a database error, return the corrected SQL for review unless the current user turn explicitly asks to run the corrected SQL." & vbCrLf &
            "This is still a query request, so intent must be ""query"" and sql must contain a corrected executable SELECT statement." & vbCrLf &
            "Do not switch to an explanation-only answer."


        ' The marker line is built from the guarded context and placed ahead of the follow-up
        ' text.
        Dim validationMarker As String = ReportBuilderRuntimeRepairFeedbackService.BuildDatabaseErrorMarker(contextForGuard)
        Dim runtimeMarkerFollowUp As String = validationMarker & vbCrLf & validationFollowUp

        ' The whole payload carries the hidden feedback marker prefix and is sent as a User turn,
        ' so the model answers it like a request.
        builderAiChat.SendMessage(GlobalVars.NormalizePromptForChat(ReportBuilderHiddenFeedbackMarker & runtimeMarkerFollowUp), Microsoft.Extensions.AI.ChatRole.User, Nothing)
    End Sub

    ''' <summary>
    ''' Skips a disposed or disposing form before marshalling, so no BeginInvoke is queued on a dead
    ''' handle. After re-posting itself to the UI thread, it changes the status only when chatId
    ''' equals the active chat's Tag exactly (ordinal).
    ''' </summary>
    Private Sub UpdateBuilderChatAutomationStatusForChat(chatId As String, statusText As String)
        If IsDisposed OrElse Disposing Then
            Return
        End If
        If InvokeRequired Then
            BeginInvoke(New Action(Of String, String)(AddressOf UpdateBuilderChatAutomationStatusForChat), chatId, statusText)
            Return
        End If
        If builderAiChat IsNot Nothing AndAlso String.Equals(TryCast(builderAiChat.Tag, String), chatId, StringComparison.Ordinal) Then
            UpdateBuilderChatAutomationStatus(statusText)
        End If
    End Sub

    ''' <summary>
    ''' Re-posts itself to the UI thread when needed; unlike the chat-specific overload, it does no
    ''' disposal or chat id check.
    ''' </summary>
    Private Sub UpdateBuilderChatAutomationStatus(statusText As String)
        If InvokeRequired Then
            BeginInvoke(New Action(Of String)(AddressOf UpdateBuilderChatAutomationStatus), statusText)
            Return
        End If
        SetBuilderChatThinkingStatus(statusText)
    End Sub

    ''' <summary>
    ''' Drops blank input or a chat control or form that is gone, then posts the work through the
    ''' chat control's own BeginInvoke, so the send runs later on that control's thread.
    ''' </summary>
    Private Sub DispatchQueuedBuilderChatVoiceWorkflow(chatId As String, message As String)
        If String.IsNullOrWhiteSpace(chatId) OrElse String.IsNullOrWhiteSpace(message) OrElse builderAiChat Is Nothing OrElse builderAiChat.IsDisposed OrElse IsDisposed OrElse Disposing Then
            Return
        End If

        builderAiChat.BeginInvoke(New Action(Of String, String)(AddressOf DispatchQueuedBuilderChatVoiceWorkflowCore), chatId, message)
    End Sub


    Private Sub DispatchQueuedBuilderChatVoiceWorkflowCore(chatId As String, message As String)
        ' Checked again because the form or chat may have been disposed between posting and
        ' running.
        If builderAiChat Is Nothing OrElse builderAiChat.IsDisposed OrElse IsDisposed OrElse Disposing Then
            Return
        End If

        ' This id check ignores case, unlike the ordinal checks used elsewhere in this class; a
        ' mismatch is logged with the active id rather than dropped silently.
        If Not String.Equals(TryCast(builderAiChat.Tag, String), chatId, StringComparison.OrdinalIgnoreCase) Then
            BridgitChatLogger.LogEvent(chatId, "reportbuilder.queued_voice_handoff_dispatch_skipped", New With {.reason = "chat_id_mismatch", .activeChatId = If(TryCast(builderAiChat.Tag, String), "")}, "", "ReportBuilder")
            Return
        End If

        builderAiChat.SendMessage(GlobalVars.NormalizePromptForChat(message), Microsoft.Extensions.AI.ChatRole.User, Nothing)
    End Sub

    ''' <summary>
    ''' Only "run_failed" updates (case-insensitive) for the active chat reach the transcript; every
    ''' other status kind returns without effect.
    ''' </summary>
    Private Sub NotifyBuilderChatVisibleWorkflowStatus(update As ReportBuilderVoiceWorkflowContextUpdate)
        If update Is Nothing OrElse builderAiChat Is Nothing Then
            Return
        End If

        If InvokeRequired Then
            BeginInvoke(New Action(Of ReportBuilderVoiceWorkflowContextUpdate)(AddressOf NotifyBuilderChatVisibleWorkflowStatus), update)
            Return
        End If

        ' A Nothing StatusKind becomes "", which never matches "run_failed".
        Dim statusKind As String = If(update.StatusKind, "").Trim()

        If Not String.Equals(statusKind, "run_failed", StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        Dim activeChatId As String = TryCast(builderAiChat.Tag, String)
        ' Both ids are trimmed and Nothing is treated as "", so two missing ids count as a match
        ' here; AppendBuilderChatAssistantStatusMessage then rejects a blank chat id.
        If Not String.Equals(If(update.ChatId, "").Trim(), If(activeChatId, "").Trim(), StringComparison.Ordinal) Then
            Return
        End If

        Dim visibleMessage As String = BuildBuilderChatVisibleWorkflowStatusMessage(update)
        AppendBuilderChatAssistantStatusMessage(update.ChatId, statusKind, update.RunId, visibleMessage)
    End Sub

    ''' <summary>
    ''' Picks the first non-blank text in this order: StatusMessage, then a failure message built
    ''' from ErrorText, then ResultText. Any run of whitespace becomes one space, so "Query\r\n
    ''' failed" becomes "Query failed".
    ''' </summary>
    Private Function BuildBuilderChatVisibleWorkflowStatusMessage(update As ReportBuilderVoiceWorkflowContextUpdate) As String
        If update Is Nothing Then
            Return ""
        End If

        Dim visibleMessage As String = If(update.StatusMessage, "").Trim()
        If String.IsNullOrWhiteSpace(visibleMessage) AndAlso Not String.IsNullOrWhiteSpace(update.ErrorText) Then
            visibleMessage = BuildReportBuilderRunFailureUserMessage(update.ErrorText)
        End If
        If String.IsNullOrWhiteSpace(visibleMessage) Then
            visibleMessage = If(update.ResultText, "").Trim()
        End If

        Return Regex.Replace(If(visibleMessage, ""), "\s+", " ").Trim()
    End Function

    ''' <summary>
    ''' Returns True when the message is now shown or was already shown. Returns False when the chat
    ''' is gone, the input is blank, the chat is not the active one, or the update throws.
    ''' </summary>
    Private Function AppendBuilderChatAssistantStatusMessage(chatId As String, statusKind As String, runId As String, visibleMessage As String) As Boolean
        If builderAiChat Is Nothing OrElse builderAiChat.IsDisposed Then
            Return False
        End If

        If String.IsNullOrWhiteSpace(chatId) OrElse String.IsNullOrWhiteSpace(visibleMessage) Then
            Return False
        End If

        Dim activeChatId As String = TryCast(builderAiChat.Tag, String)
        If Not String.Equals(If(chatId, "").Trim(), If(activeChatId, "").Trim(), StringComparison.Ordinal) Then
            Return False
        End If

        ' Dedupe key built from the trimmed chat id, lowercased kind, run id and message, e.g.
        ' "abc|run_failed|r1|Query failed". Because the kind is lowercased, "RUN_FAILED" and
        ' "run_failed" produce the same key.
        Dim signature As String = String.Join("|",
            If(chatId, "").Trim(),
            If(statusKind, "").Trim().ToLowerInvariant(),
            If(runId, "").Trim(),
            visibleMessage.Trim())

        ' A repeat of the last shown status is not appended again, but the context is marked again
        ' so the registry stays in step.
        If String.Equals(builderChatLastVisibleWorkflowStatusSignature, signature, StringComparison.Ordinal) Then
            MarkBuilderChatVisibleWorkflowStatus(chatId, statusKind, runId, visibleMessage)
            Return True
        End If

        Try
            ' The transcript is copied out with SaveMessages, extended, and then written back
            ' whole with LoadMessages, because the new message is added by replacing the
            ' transcript.
            Dim existingMessages As List(Of BlazorChatMessage) = builderAiChat.SaveMessages()?.ToList()
            If existingMessages Is Nothing Then
                existingMessages = New List(Of BlazorChatMessage)()
            End If

            If existingMessages.Count > 0 Then
                Dim lastMessage As BlazorChatMessage = existingMessages(existingMessages.Count - 1)
                ' Only a trailing assistant message with exactly the same trimmed text counts as
                ' already shown; a matching text under any other role still gets a new message
                ' appended.
                If String.Equals(lastMessage.Role.ToString(), Microsoft.Extensions.AI.ChatRole.Assistant.ToString(), StringComparison.OrdinalIgnoreCase) Then
                    ' Do not overwrite the assistant transcript. A run-state receipt changes
                    ' what is known about a command run; it is not a revision of prior advice
                    ' or of a system-to-user prompt.
                    If String.Equals(If(lastMessage.Content, "").Trim(), visibleMessage.Trim(), StringComparison.Ordinal) Then
                        builderChatLastVisibleWorkflowStatusSignature = signature
                        MarkBuilderChatVisibleWorkflowStatus(chatId, statusKind, runId, visibleMessage)
                        Return True
                    End If
                End If
            End If

            existingMessages.Add(New BlazorChatMessage(
                Microsoft.Extensions.AI.ChatRole.Assistant,
                visibleMessage.Trim(),
                Nothing))

            ' The signature and the context mark are updated only after the reload succeeds.
            builderAiChat.LoadMessages(existingMessages.ToArray())
            builderChatLastVisibleWorkflowStatusSignature = signature
            MarkBuilderChatVisibleWorkflowStatus(chatId, statusKind, runId, visibleMessage)

            BridgitChatLogger.LogEvent(
                chatId,
                "reportbuilder.workflow_status_visible_message_inserted",
                New With {
                    .statusKind = If(statusKind, ""),
                    .runId = If(runId, ""),
                    .messageLength = visibleMessage.Trim().Length
                },
                "",
                "ReportBuilder")
            Return True
        Catch ex As Exception
            BridgitChatLogger.LogEvent(
                chatId,
                "reportbuilder.workflow_status_visible_message_failed",
                New With {
                    .statusKind = If(statusKind, ""),
                    .runId = If(runId, ""),
                    .error = ex.Message
                },
                "",
                "ReportBuilder")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the last shown status kind, run id and whitespace-collapsed message onto the chat's
    ''' registered context, and Upsert stores it back; a chat with no context is left alone.
    ''' </summary>
    Private Sub MarkBuilderChatVisibleWorkflowStatus(chatId As String, statusKind As String, runId As String, visibleMessage As String)
        If String.IsNullOrWhiteSpace(chatId) OrElse String.IsNullOrWhiteSpace(visibleMessage) Then
            Return
        End If

        Dim context As BuilderChatContext = Nothing
        If BuilderChatContextRegistry.TryGet(chatId, context) AndAlso context IsNot Nothing Then
            context.LastVisibleWorkflowStatusKind = If(statusKind, "").Trim()
            context.LastVisibleWorkflowRunId = If(runId, "").Trim()
            context.LastVisibleWorkflowStatusMessage = Regex.Replace(visibleMessage, "\s+", " ").Trim()
            BuilderChatContextRegistry.Upsert(context)
        End If
    End Sub

    ''' <summary>
    ''' Marshals to the UI thread, then passes the update to NotifyBuilderChatVoiceWorkflowResult.
    ''' </summary>
    Private Sub NotifyBuilderChatVoiceWorkflowContext(update As ReportBuilderVoiceWorkflowContextUpdate)
        If update Is Nothing OrElse builderAiChat Is Nothing Then
            Return
        End If

        If InvokeRequired Then
            BeginInvoke(New Action(Of ReportBuilderVoiceWorkflowContextUpdate)(AddressOf NotifyBuilderChatVoiceWorkflowContext), update)
            Return
        End If

        NotifyBuilderChatVoiceWorkflowResult(update)
    End Sub

    ''' <summary>
    ''' Shared logger for voice-context freshness; every Nothing string is logged as "", and a blank
    ''' chat id logs nothing.
    ''' </summary>
    Private Shared Sub LogBuilderChatVoiceContextFreshness(chatId As String, contextKind As String, freshnessState As String, reasonCode As String, Optional userRequest As String = "", Optional userRequestRevision As Long = 0, Optional disposition As String = "", Optional resultLength As Integer = 0, Optional hasSql As Boolean = False, Optional reason As String = "", Optional restartSession As Boolean = False)
        If String.IsNullOrWhiteSpace(chatId) Then
            Return
        End If

        BridgitChatLogger.LogEvent(chatId, "reportbuilder.voice_context_freshness_state", New With {
            .contextKind = If(contextKind, ""),
            .freshnessState = If(freshnessState, ""),
            .reasonCode = If(reasonCode, ""),
            .userRequest = If(userRequest, ""),
            .userRequestRevision = userRequestRevision,
            .disposition = If(disposition, ""),
            .resultLength = resultLength,
            .hasSql = hasSql,
            .reason = If(reason, ""),
            .restartSession = restartSession
        }, "", "ReportBuilder")
    End Sub

    ''' <summary>
    ''' Stores the flag on the UI thread, then pushes both runtime flags into the chat context.
    ''' </summary>
    Private Sub UpdateBuilderChatAutoRunEnabled(enabled As Boolean)
        If InvokeRequired Then
            BeginInvoke(New Action(Of Boolean)(AddressOf UpdateBuilderChatAutoRunEnabled), enabled)
            Return
        End If

        builderChatAutoRunEnabled = enabled
        UpdateBuilderChatRuntimeOptionsContext()
    End Sub

    Private Sub UpdateBuilderChatPreviewChangesEnabled(enabled As Boolean)
        If InvokeRequired Then
            BeginInvoke(New Action(Of Boolean)(AddressOf UpdateBuilderChatPreviewChangesEnabled), enabled)
            Return
        End If

        builderChatPreviewChangesEnabled = enabled
        UpdateBuilderChatRuntimeOptionsContext()
    End Sub

    ''' <summary>
    ''' Copies the auto-run and preview flags into the active chat's context and marks the composer
    ''' options as available. The voice runtime is notified only when that context exists, so with
    ''' no Tag or no context nothing changes.
    ''' </summary>
    Private Sub UpdateBuilderChatRuntimeOptionsContext()
        If builderAiChat Is Nothing Then
            Return
        End If

        Dim chatId As String = TryCast(builderAiChat.Tag, String)
        If String.IsNullOrWhiteSpace(chatId) Then
            Return
        End If

        Dim context As BuilderChatContext = Nothing
        If BuilderChatContextRegistry.TryGet(chatId, context) AndAlso context IsNot Nothing Then
            context.ReportBuilderComposerOptionsAvailable = True
            context.ReportBuilderAutoRunEnabled = builderChatAutoRunEnabled
            context.ReportBuilderPreviewChangesEnabled = builderChatPreviewChangesEnabled
            BuilderChatContextRegistry.Upsert(context)
            NotifyBuilderChatVoiceRuntimeContextChanged("reportbuilder_runtime_options_changed")
        End If
    End Sub

    ''' <summary>
    ''' Width is pct of the host's client width, or of the form width when the host reports 0. For
    ''' example, a host width of 1600 with pct 0.25 gives 400, which becomes 450 for the tables
    ''' panel and 420 for any other panel; pct 0.7 gives 1120, which another panel caps at 900.
    ''' </summary>
    Private Sub SetDockPanelWidth(panel As DevExpress.XtraBars.Docking.DockPanel, pct As Double)
        If panel Is Nothing OrElse tablesFieldsDockHost Is Nothing Then Return
        Dim w As Integer = CInt(If(tablesFieldsDockHost.ClientSize.Width > 0, tablesFieldsDockHost.ClientSize.Width, Width) * pct)
        If panel Is tablesFieldsDockPanel Then
            w = Math.Max(450, w)
        Else
            w = Math.Max(420, Math.Min(w, 900))
        End If
        ' A hidden panel is made visible first so that the width assignments below take effect.
        If Not panel.Visible Then panel.Visibility = DevExpress.XtraBars.Docking.DockVisibility.Visible
        panel.Width = w
        ' OriginalSize keeps its height and takes only the new width.
        panel.OriginalSize = New Size(w, panel.OriginalSize.Height)
        ApplyDockPanelFloatSize(panel, w)
        tablesFieldsDockHost.PerformLayout()
    End Sub

    ''' <summary>
    ''' Float width defaults to 40% of the form's client width and uses the same clamps as
    ''' SetDockPanelWidth. Height is 70% of the client height, clamped to 520-900; a client height
    ''' of 1000 gives 700.
    ''' </summary>
    Private Sub ApplyDockPanelFloatSize(panel As DevExpress.XtraBars.Docking.DockPanel, Optional preferredWidth As Integer? = Nothing)
        If panel Is Nothing Then
            Return
        End If

        Dim floatWidth As Integer = If(preferredWidth.HasValue, preferredWidth.Value, CInt(ClientSize.Width * 0.4))
        If panel Is tablesFieldsDockPanel Then
            floatWidth = Math.Max(450, floatWidth)
        Else
            floatWidth = Math.Max(420, Math.Min(floatWidth, 900))
        End If

        Dim floatHeight As Integer = CInt(ClientSize.Height * 0.7)
        floatHeight = Math.Max(520, Math.Min(floatHeight, 900))
        Dim floatSize As New Size(floatWidth, floatHeight)

        ' Both property names are tried through reflection; only one that exists, is writable and
        ' has type Size gets set.
        SetDockPanelSizeProperty(panel, "FloatSize", floatSize)
        SetDockPanelSizeProperty(panel, "FloatingSize", floatSize)

        ' A panel already floating in its own form is resized directly, as well as through the
        ' properties above.
        Dim floatFormProperty As PropertyInfo = panel.GetType().GetProperty("FloatForm")
        If floatFormProperty IsNot Nothing Then
            Dim floatForm As Form = TryCast(floatFormProperty.GetValue(panel), Form)
            If floatForm IsNot Nothing Then
                floatForm.Size = floatSize
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when the property is absent, read-only or not of type Size, and swallows any
    ''' exception from the setter.
    ''' </summary>
    Private Shared Sub SetDockPanelSizeProperty(panel As DevExpress.XtraBars.Docking.DockPanel, propertyName As String, value As Size)
        Dim prop As PropertyInfo = panel.GetType().GetProperty(propertyName)
        If prop Is Nothing OrElse Not prop.CanWrite OrElse prop.PropertyType IsNot GetType(Size) Then
            Return
        End If

        Try
            prop.SetValue(panel, value, Nothing)
        Catch
        End Try
    End Sub

    Private Sub SetupAdvancedQueryLayout()
        ' Designer hosting skips the layout change, so the designer still shows both split panels.
        If LicenseManager.UsageMode = LicenseUsageMode.Designtime Then
            Exit Sub
        End If
        If SplitContainerControl11 Is Nothing Then Return
        ' Runtime layout shows only the second panel of the split container.
        SplitContainerControl11.PanelVisibility = DevExpress.XtraEditors.SplitPanelVisibility.Panel2
    End Sub
    Private Sub UpdateTablesFieldsHeaderLayout()
        If lblSelectedPage Is Nothing Then
            Return
        End If
        ' The label always returns to its default location, but its text changes only on the
        ' Tables and Fields page.
        lblSelectedPage.Location = defaultSelectedPageLocation
        If NavigationFrameMain IsNot Nothing AndAlso NavigationFrameMain.SelectedPage Is NavPageTablesAndFields Then
            lblSelectedPage.Text = TablesFieldsPageHeaderText
        End If
    End Sub

    ''' <summary>
    ''' The returned handle must be passed to CloseProgressPanel; passing Nothing there is ignored.
    ''' </summary>
    Private Function ShowProgressPanel() As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle
        Return DevExpress.XtraSplashScreen.SplashScreenManager.ShowOverlayForm(Me)
    End Function

    Private Sub CloseProgressPanel(handle As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle)
        If handle IsNot Nothing Then
            DevExpress.XtraSplashScreen.SplashScreenManager.CloseOverlayForm(handle)
        End If
    End Sub

    Private Function ShowDevExpressYesNoCancelPrompt(message As String, caption As String, Optional icon As MessageBoxIcon = MessageBoxIcon.Exclamation) As DialogResult
        Return DevExpress.XtraEditors.XtraMessageBox.Show(Me, message, caption, MessageBoxButtons.YesNoCancel, icon)
    End Function

    Private Function ShowSaveChangesPrompt(Optional forViewOfViews As Boolean = False) As DialogResult
        ' An unsaved view is named by a placeholder; a saved one by its file name, e.g.
        ' "C:\Views\Sales.cqv" shows as "Sales.cqv".
        Dim viewName As String = If(String.IsNullOrEmpty(GlobalVars.CQVFileName),
            If(forViewOfViews, "the new VoV", "the new view"),
            System.IO.Path.GetFileName(GlobalVars.CQVFileName))

        Return ShowDevExpressYesNoCancelPrompt(
            $"Want to save your changes to {viewName}?",
            "Save Changes",
            MessageBoxIcon.Exclamation)
    End Function

    Public Sub InitializeRichedit()
        Try
            ' Any configuration failure is swallowed, so the editor stays usable even without SQL
            ' formatting.
            SqlRichEditEditorConfigurator.ConfigureSqlEditor(txtSQLAdvancedDetails, "", False, True, True)
            ApplyAdvancedQueryWordWrap()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ApplyAdvancedQueryWordWrap()
        Try
            ' Word wrap is on only when the checkbox exists and is checked.
            SqlRichEditEditorConfigurator.SetSqlEditorWordWrap(txtSQLAdvancedDetails, chkAdvQueryWordWrap IsNot Nothing AndAlso chkAdvQueryWordWrap.Checked)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub AdjustFSGSSplitters()
    End Sub

    Sub InitializeRicheditFilter()
        Try
            ' Configuration errors are swallowed, as with the other editor setup helpers.
            SqlRichEditEditorConfigurator.ConfigureSqlFilterEditor(txtFilterStatement)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub InitializeRicheditExpressionFilter()
        Try
            SqlRichEditEditorConfigurator.ConfigureSqlFilterEditor(txtDataSetFilter)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub VDM_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        ' The filter is removed before anything else, so it never handles messages for a closed
        ' form.
        If tablesFieldsAutoHideClickFilter IsNot Nothing Then
            Application.RemoveMessageFilter(tablesFieldsAutoHideClickFilter)
            tablesFieldsAutoHideClickFilter = Nothing
        End If
        ' Usage is sent before the decision whether to exit the whole application.
        SendUsage()
        If GlobalVars.CloseVDM Then 'I use this so if the user goes to VDM from another program, close the entire application vs just the VDM form.
            Application.Exit()
        Else
            GlobalVars.CloseVDM = True 'for next time
        End If
    End Sub

    ''' <summary>
    ''' Runs in a fixed order: persist the recent list, refuse while designers are open, offer to
    ''' save changes, then release the BridgeIt dock host only if the close is still going ahead.
    ''' </summary>
    Private Sub VDM_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try

            ' With Option Compare Text this is a text comparison. The recent list is written
            ' before the designer check, so it is saved even when the close is later cancelled.
            If WebAPISessionID = "" And UpdateOptionsFile.CanWriteOptions() Then
                Dim fsRecent As New System.IO.StreamWriter(VDMSettings.AppData & "\RECENT")
                For intcount As Integer = 0 To RecentToolStripMenuItem.Strings.Count - 1
                    fsRecent.WriteLine(RecentToolStripMenuItem.Strings.Item(intcount))
                Next
                fsRecent.Close()


            End If

            ' While either designer form is visible the close is cancelled before any save prompt
            ' appears.
            If FinishedReporting.Visible Or Visualize.Visible Then
                DevExpress.XtraEditors.XtraMessageBox.Show("Please close Finished Reports/Visualize designer.")
                e.Cancel = True
                Exit Sub
            End If


            If GlobalVars.ViewChangesMade Then
                ' Yes clicks the save button and cancels the close if the save dialog was
                ' dismissed; No sets CloseVDM so FormClosed exits the whole application; Cancel
                ' stops the close.
                Select Case ShowSaveChangesPrompt(False)
                    Case DialogResult.Yes
                        iSave.PerformClick()
                        If GlobalVars.SaveFileDialogCanceled Then
                            e.Cancel = True
                        End If
                    Case DialogResult.No
                        GlobalVars.CloseVDM = True
                    Case DialogResult.Cancel
                        e.Cancel = True
                        Exit Sub

                End Select

            End If

            If Not e.Cancel Then
                Dim bridgeIt As BridgeIt_Form = Nothing
                ' Only the first open BridgeIt_Form found is asked to release this form.
                For Each openForm As Form In Application.OpenForms
                    bridgeIt = TryCast(openForm, BridgeIt_Form)
                    If bridgeIt IsNot Nothing Then
                        Exit For
                    End If
                Next
                If bridgeIt IsNot Nothing Then
                    bridgeIt.ReleaseVdmMainDockHost(Me)
                End If
            End If

        Catch ex As Exception
            ' Any exception in this handler, including one from the save prompt or the save, is
            ' logged with the same recent-files text, and the close goes ahead unless e.Cancel was
            ' already set.
            WriteLog(ProcessID, "", "Error writing recent files. " & ex.Message, False, "VDMMainClosing - VDMMain", "Error", 101, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try

    End Sub

    Private Sub LoadingImagePaint(sender As PictureBox, e As PaintEventArgs)

    End Sub

    ''' <summary>
    ''' Applies the initial dock width, binds the tree under a progress overlay except in non-web
    ''' service or task runs, and always closes the overlay in Finally even if binding fails. A chat
    ''' context refresh is queued afterwards so the chat sees the new tables.
    ''' </summary>
    Public Sub PrepareToPopulateTablesAndFields()
        ApplyInitialTablesFieldsDockWidth()
        Dim progressForm As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing
        If (RunInfo.ServiceProcess = True Or RunInfo.TaskProcess = True) AndAlso RunInfo.WebAPI = False AndAlso RunInfo.WebExport = False Then
            'Task is running, do not show the progress panel
            BindTablesAndFieldsToTv()
        Else
            Try
                progressForm = ShowProgressPanel()
                BindTablesAndFieldsToTv()
            Finally
                CloseProgressPanel(progressForm)
            End Try
        End If
        QueueBuilderChatContextRefresh("tables_fields_populated", False, False)

    End Sub

    Private Sub PopulateTablesAndFields()
        If GlobalVars.DontRunSleep = False Then
            ' DontRunSleep skips this pause once; BindTablesAndFieldsToTv resets it to False.
            System.Threading.Thread.Sleep(500)  'This pauses the thread so the progress panel has a chance to load before being hidden again.
        End If
        ' The delegate runs later on the UI thread, so this method returns before the tree is
        ' bound.
        Me.BeginInvoke(CallRefeshFileThreadStart)
    End Sub

    Private Sub BindTablesAndFieldsToTv()
        ' A single opened connection without multiple-database mode lists its tables; otherwise
        ' the tree lists connections.
        If AppConnections.OpenedByOpenConnection And Not VDMSettings.MultipleDatabase Then PopulateTables.PopulateTVTables() Else PopulateTables.PopulateTVConnections()

        ' Search, SQL view, open and recent/reset menus are disabled while the tree is rebuilt and
        ' enabled again at the end.
        btnSearch.Enabled = False
        btnViewSqlQuery.Enabled = False
        iOpen.Enabled = False
        RecentToolStripMenuItem.Enabled = False
        ResetToolStripMenuItem.Enabled = False

        If Not GlobalVars.AgencyLicense = True Then
            CheckForAgencyTables()
        End If

        LoadTables = True

        ' Reset so that the next PopulateTablesAndFields pauses again.
        GlobalVars.DontRunSleep = False

        If AppConnections.MDSLoadedByView Then
            EnableForConnections()
            ResetTVFilesImages()
        End If

        ' Column index 6 of TLFilter is always made visible after a bind.
        TLFilter.Columns(6).Visible = True

        btnSearch.Enabled = True
        btnViewSqlQuery.Enabled = True
        iOpen.Enabled = True
        RecentToolStripMenuItem.Enabled = True
        ResetToolStripMenuItem.Enabled = True

    End Sub

End Class



#Enable Warning BC42105, BC42105
