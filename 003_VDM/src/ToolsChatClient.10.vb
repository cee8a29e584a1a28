Imports System.Text.Json
Imports System.Threading
Imports Microsoft.Extensions.AI

Partial Public NotInheritable Class ToolsChatClient
    Inherits DelegatingChatClient

    ''' <summary>
    ''' Turns one structured planner reply into the user-facing response. It calls itself to retry
    ''' with more context or to repair a rejected plan. repair_attempt and previous_issue_count
    ''' limit the repair loop, and context_stage and allow_context_request limit the context loop.
    ''' </summary>
    Private Async Function NormalizeVisualizeDesignerResponseAsync(
            ai_scope_id As String,
            response As ChatResponse,
            chat_client As IChatClient,
            original_messages As IEnumerable(Of ChatMessage),
            options As ChatOptions,
            ct As CancellationToken,
            repair_attempt As Integer,
            previous_issue_count As Integer,
            previous_revision As String,
            selection As VisualizeDesignerCapabilitySelection,
            context_stage As Integer,
            allow_context_request As Boolean,
            ai_chat_type As String
        ) As Task(Of ChatResponse)

        ' A missing scope or response has nothing to check, so it is passed back unchanged.
        If String.IsNullOrWhiteSpace(ai_scope_id) OrElse response Is Nothing Then
            Return response
        End If
        Dim settings As BridgeitSettings = ToolsChatClient.ResolveScopedSettings(ai_scope_id)
        ' Chat types other than the Visualize designer pass through untouched.
        If Not ToolsChatClient.IsVisualizeDesignerChatType(settings) Then
            Return response
        End If

        ' This check runs before any parsing. It runs again before a successful change is
        ' recorded, because the awaits in between can take a long time.
        VisualizeDesignerBridgitRegistry.EnsureCurrentRequest(ai_scope_id, ai_chat_type, ct)

        Dim contract As VisualizeDesignerAssistantContract = Nothing
        Try
            ' A null Text becomes "". JsonSerializer throws on empty input, so an empty reply
            ' takes the parse-failure message in the Catch.
            contract = JsonSerializer.Deserialize(Of VisualizeDesignerAssistantContract)(If(response.Text, ""), ToolsChatClient.ReportBuilderJsonOptions)
        Catch ex As Exception
            BridgitChatLogger.LogEvent(ai_scope_id, "visualize_designer.contract_parse_failed",
                                       New With {.Message = ex.Message}, "", BridgitChatType.VizDesigner.ToString())
            Return ToolsChatClient.CreateChatResponseWithText(response, "I couldn't translate that request into a safe dashboard plan. Please try the request again.")
        End Try

        ' Deserialize returns Nothing when the JSON is the literal null.
        If contract Is Nothing Then
            Return ToolsChatClient.CreateChatResponseWithText(response, "I couldn't translate that request into a safe dashboard plan. Please try the request again.")
        End If

        ' Defaulting these lets later code read operations.Count without a null check. It also
        ' lets a plan with no revision inherit the one the caller planned against.
        If contract.operations Is Nothing Then contract.operations = New List(Of VisualizeDesignerOperation)
        If String.IsNullOrWhiteSpace(contract.expectedRevision) Then
            contract.expectedRevision = If(previous_revision, "")
        End If
        ' The kind is trimmed and lower-cased once. The ordinal comparisons below then accept
        ' values such as " Apply".
        Dim response_kind As String = If(contract.responseKind, "").Trim().ToLowerInvariant()
        contract.responseKind = response_kind
        contract.interactionMode = If(contract.interactionMode, "design").Trim().ToLowerInvariant()
        Dim answer_text As String = If(contract.answer, "").Trim()
        Dim voice_completion As String = If(contract.voiceCompletion, "").Trim()
        BridgitChatLogger.LogEvent(ai_scope_id, "visualize_designer.contract_received",
                                   New With {.Kind = response_kind, .Answer = answer_text,
                                            .VoiceCompletion = voice_completion,
                                            .IsRepair = (repair_attempt > 0),
                                            .AttemptNumber = repair_attempt,
                                            .ExpectedRevision = contract.expectedRevision,
                                            .Operations = contract.operations,
                                            .DashboardXml = If(contract.dashboardXml, ""),
                                            .DashboardXmlLength = If(contract.dashboardXml, "").Length}, "", BridgitChatType.VizDesigner.ToString())

        ' An explicit request_context and an answer_only stand-down with reason code
        ' missing_context (matched in any case) both lead to context expansion.
        If String.Equals(response_kind, "request_context", StringComparison.Ordinal) OrElse
           (String.Equals(response_kind, "answer_only", StringComparison.Ordinal) AndAlso
            String.Equals((If(contract.standDownReasonCode, "")).Trim(), "missing_context", StringComparison.OrdinalIgnoreCase)) Then
            Dim current_selection As VisualizeDesignerCapabilitySelection =
                VisualizeDesignerCapabilityCatalog.Default.NormalizeSelection(
                    If(selection, New VisualizeDesignerCapabilitySelection()))
            Dim expansion As VisualizeDesignerContextExpansionResult =
                VisualizeDesignerContextExpansionService.Expand(current_selection, contract)
            Dim expanded_selection As VisualizeDesignerCapabilitySelection = expansion.Selection
            Dim progressed As Boolean = expansion.MadeProgress
            ' If expansion added nothing but the selection is still incomplete, the complete
            ' selection is loaded and treated as progress. Once the selection is complete, this
            ' step cannot force any more growth.
            If Not progressed AndAlso Not ToolsChatClient.IsCompleteVisualizeDesignerSelection(current_selection) Then
                expanded_selection = VisualizeDesignerCapabilityCatalog.Default.CreateCompleteSelection()
                expanded_selection.rationale =
                    "Every remaining local capability family and fallback was loaded after the planner requested no new available context."
                progressed = True
            End If

            ' Any growth triggers a retry. Without growth, one more retry happens only when
            ' allow_context_request is False. That retry passes True, so a second request without
            ' growth reaches the stand-down below. This bounds the context loop.
            If progressed OrElse Not allow_context_request Then
                Dim stale_state As DashboardStateRevision = Nothing
                VisualizeDesignerBridgitRegistry.TryGetStateRevision(ai_scope_id, stale_state)
                ' state_advanced is only logged. It is True only when both revisions are known and
                ' differ.
                Dim state_advanced As Boolean = stale_state IsNot Nothing AndAlso
                                                Not String.IsNullOrWhiteSpace(previous_revision) AndAlso
                                                Not String.Equals(stale_state.Revision, previous_revision, StringComparison.Ordinal)
                ' Earlier context system messages are dropped and one rebuilt from the expanded
                ' selection goes first. The rejected assistant reply is appended so the model can
                ' see what it returned.
                Dim retry_messages As List(Of ChatMessage) =
                    ToolsChatClient.StripVisualizeDesignerContextMessages(original_messages).ToList()
                Dim retry_context_message As String =
                    ToolsChatClient.BuildVisualizeDesignerContextSystemMessage(
                        ai_scope_id,
                        settings,
                        ToolsChatClient.GetLatestVisibleUserText(original_messages),
                        expanded_selection)
                If Not String.IsNullOrWhiteSpace(retry_context_message) Then
                    retry_messages.Insert(0, New ChatMessage(ChatRole.System, retry_context_message))
                End If
                retry_messages.Add(New ChatMessage(ChatRole.Assistant, If(response.Text, "")))
                retry_messages.Add(New ChatMessage(ChatRole.User, If(
                    progressed,
                    "[Local context expansion] Additional complete local Visualize capability context is now loaded. Replan the same user request from the authoritative current revision. " &
                    "Return apply, replace_dashboard_xml, undo_last, or a focused clarification/concrete unsafe or unsupported stand-down with a structured reason code. " &
                    "Do not repeat request_context unless a specifically named context source is still absent.",
                    "[Local context exhausted] All available local Visualize capability cards, native commands, examples, and current dashboard XML have been loaded. Return a valid plan, one focused clarification, or answer_only with a concrete unsafe/unsupported/contradictory reason code. Do not return request_context again.")))

                BridgitChatLogger.LogEvent(
                    ai_scope_id,
                    "visualize_designer.context_expanded",
                    New With {
                        .NextStage = context_stage + 1,
                        .MadeProgress = progressed,
                        .StateAdvanced = state_advanced,
                        .RequestedRevision = previous_revision,
                        .CurrentRevision = If(stale_state?.Revision, ""),
                        .Capabilities = expanded_selection.capabilityIds,
                        .IncludeFullDashboardXml = expanded_selection.includeFullDashboardXml,
                        .IncludeNativeCommands = expanded_selection.includeNativeCommands,
                        .IncludeKnowledgeExamples = expanded_selection.includeKnowledgeExamples
                    },
                    "", BridgitChatType.VizDesigner.ToString())

                ' The repair counters reset for the new stage. Integer.MaxValue as the previous
                ' issue count means the first repair in that stage always counts as progressing.
                ' The current registry revision replaces the requested one when one exists.
                Dim retry_response As ChatResponse = Await chat_client.GetResponseAsync(retry_messages, options, ct).ConfigureAwait(False)
                BridgitChatLogger.RecordChatResponseUsage(ai_scope_id, retry_response, "visualize_context_expansion", "chat")
                Return Await NormalizeVisualizeDesignerResponseAsync(
                    ai_scope_id,
                    retry_response,
                    chat_client,
                    retry_messages,
                    options,
                    ct,
                    0,
                    Integer.MaxValue,
                    If(stale_state?.Revision, previous_revision),
                    expanded_selection,
                    context_stage + 1,
                    Not progressed,
                    ai_chat_type).ConfigureAwait(False)
            End If

            ' The reason is appended after "because", so the fallback text starts in lower case.
            Dim stand_down_reason As String = If(contract.standDownReason, "").Trim()
            If String.IsNullOrWhiteSpace(stand_down_reason) Then
                stand_down_reason = "all available local Visualize context was loaded, but the planner still did not return a valid safe action or a concrete clarification."
            End If
            Dim answer As String = "I left the dashboard unchanged because " & stand_down_reason
            BridgitChatLogger.LogEvent(ai_scope_id, "visualize_designer.context_expansion_exhausted",
                                       New With {.ReasonCode = If(contract.standDownReasonCode, ""), .Reason = stand_down_reason},
                                       "", BridgitChatType.VizDesigner.ToString())
            Await VisualizeDesignerBridgitRegistry.PublishAnswerAsync(ai_scope_id, answer, ai_chat_type, ct).ConfigureAwait(False)
            Return ToolsChatClient.CreateChatResponseWithText(response, answer)
        End If

        ' This is answer_only with any reason code other than missing_context. It publishes an
        ' answer and changes nothing.
        If String.Equals(response_kind, "answer_only", StringComparison.Ordinal) Then
            If String.IsNullOrWhiteSpace(answer_text) Then
                answer_text = "I need a little more detail before changing the dashboard."
            End If
            BridgitChatLogger.LogEvent(ai_scope_id, "visualize_designer.answer_only",
                                       New With {.Answer = answer_text}, "", BridgitChatType.VizDesigner.ToString())
            Await VisualizeDesignerBridgitRegistry.PublishAnswerAsync(ai_scope_id, answer_text, ai_chat_type, ct).ConfigureAwait(False)
            Return ToolsChatClient.CreateChatResponseWithText(response, answer_text)
        End If

        ' Only these three kinds can change the dashboard. Any other kind, including an empty one,
        ' is rejected without a repair attempt.
        If Not String.Equals(response_kind, "apply", StringComparison.Ordinal) AndAlso
           Not String.Equals(response_kind, "replace_dashboard_xml", StringComparison.Ordinal) AndAlso
           Not String.Equals(response_kind, "undo_last", StringComparison.Ordinal) Then
            BridgitChatLogger.LogEvent(ai_scope_id, "visualize_designer.contract_rejected",
                                       New With {.Kind = response_kind}, "", BridgitChatType.VizDesigner.ToString())
            Return ToolsChatClient.CreateChatResponseWithText(response, "I didn't receive a recognized dashboard action, so I left the design unchanged.")
        End If

        ' An apply with no operations, or a replace without XML, fails here without reaching
        ' ReviewAndApply. It still goes through the repair path below. undo_last has no check
        ' here.
        Dim coherence_error As String = ""
        If String.Equals(response_kind, "apply", StringComparison.Ordinal) AndAlso contract.operations.Count = 0 Then
            coherence_error = "the model returned an apply action without any dashboard operations."
        ElseIf String.Equals(response_kind, "replace_dashboard_xml", StringComparison.Ordinal) AndAlso
               String.IsNullOrWhiteSpace(contract.dashboardXml) Then
            coherence_error = "the model returned an advanced dashboard action without a dashboard definition."
        End If

        Dim apply_result As VisualizeDesignerApplyResult
        If String.IsNullOrWhiteSpace(coherence_error) Then
            apply_result = Await ReviewAndApplyVisualizeDesignerAsync(ai_scope_id, contract, chat_client, original_messages, ct, ai_chat_type).ConfigureAwait(False)
        Else
            apply_result = New VisualizeDesignerApplyResult With {
                .Success = False,
                .ErrorMessage = coherence_error
            }
        End If

        If apply_result Is Nothing OrElse Not apply_result.Success Then
            ' A missing result is treated as a failure with a generic message.
            Dim issue As String = If(apply_result?.ErrorMessage, "The dashboard change could not be applied.").Trim()
            BridgitChatLogger.LogEvent(ai_scope_id, "visualize_designer.contract_apply_failed",
                                       New With {.Kind = response_kind, .Operations = contract.operations.Count,
                                                .IsRepair = (repair_attempt > 0),
                                                .AttemptNumber = repair_attempt, .ValidationError = issue},
                                       "", BridgitChatType.VizDesigner.ToString())
            ' Repair counts as progressing on the first attempt, and later only when the issue
            ' count strictly drops. For example, 4 issues then 3 continues, but 3 then 3 stops.
            Dim issue_count As Integer = ToolsChatClient.CountVisualizeDesignerValidationIssues(issue)
            Dim repair_progressing As Boolean =
                repair_attempt = 0 OrElse issue_count < previous_issue_count
            ' Repair is skipped when the commit outcome is unknown or the host reports unhealthy.
            ' A missing result counts as a known outcome and a healthy host. Attempts 0 through 2
            ' may request a repair, so at most three repair rounds follow the first plan.
            Dim can_repair As Boolean = Not If(apply_result?.CommitOutcomeUnknown, False) AndAlso
                                        If(apply_result?.HostHealthy, True) AndAlso
                                        repair_attempt < 3 AndAlso
                                        repair_progressing AndAlso
                                        chat_client IsNot Nothing AndAlso
                                        original_messages IsNot Nothing AndAlso
                                        options IsNot Nothing
            If can_repair Then
                Try
                    BridgitChatLogger.LogEvent(ai_scope_id, "visualize_designer.contract_repair_requested",
                                               New With {.Kind = response_kind,
                                                        .Operations = contract.operations.Count,
                                                        .AttemptNumber = repair_attempt + 1,
                                                        .ValidationIssueCount = issue_count,
                                                        .PreviousIssueCount = If(previous_issue_count <> Integer.MaxValue, previous_issue_count, CType(Nothing, Integer?)),
                                                        .ValidationError = issue},
                                               "", BridgitChatType.VizDesigner.ToString())
                    ' Repair starts from the caller's messages. Only when the state is stale is a
                    ' fresh context message put first and the revision refreshed from the
                    ' registry.
                    Dim repair_messages As List(Of ChatMessage) = original_messages.ToList()
                    Dim repair_revision As String = previous_revision
                    If apply_result IsNot Nothing AndAlso apply_result.StaleState Then
                        Dim repair_context_message As String =
                            ToolsChatClient.BuildVisualizeDesignerContextSystemMessage(
                                ai_scope_id,
                                settings,
                                ToolsChatClient.GetLatestVisibleUserText(original_messages),
                                selection)
                        If Not String.IsNullOrWhiteSpace(repair_context_message) Then
                            repair_messages.Insert(0, New ChatMessage(ChatRole.System, repair_context_message))
                        End If
                        Dim repair_state As DashboardStateRevision = Nothing
                        If VisualizeDesignerBridgitRegistry.TryGetStateRevision(ai_scope_id, repair_state) Then
                            repair_revision = repair_state.Revision
                        End If
                    End If
                    repair_messages.Add(New ChatMessage(ChatRole.Assistant, If(response.Text, "")))
                    repair_messages.Add(New ChatMessage(ChatRole.User, "[Host validation feedback]" & vbCrLf &
                        "The previous dashboard plan was rejected and the dashboard remains unchanged." & vbCrLf &
                        "Validation error: " & issue & vbCrLf &
                        "Return one complete corrected VisualizeDesignerAssistantContract for the same user request. " &
                        "Preserve every requested detail; do not reduce the request to avoid the error. " &
                        "Keep itemName values unique even when visible titles repeat. " &
                        "move_item requires itemName, relativeItemName, and position Above, Below, Left, or Right. " &
                        "Pie label/tooltip content uses ArgumentValueAndPercent for all three values. " &
                        "Leave optional Top N fields null unless Top N was requested. " &
                        "Prefer typed operations when their fields cover the request, then an exact command from the live native Visualize Designer command surface. " &
                        "Do not switch to advanced XML merely because a typed property value was invalid; correct the typed plan first. " &
                        "If advanced XML is genuinely required, use retrieved Knowledge XML only as guidance, copy the authoritative current XML, use exact DevExpress serialization names, and verify that the complete XML can be loaded as a DevExpress dashboard. " &
                        "This is validation feedback, not a new user request."))

                    ' The recursive call keeps context_stage and allow_context_request. Repair
                    ' rounds therefore do not reopen the context loop.
                    Dim repair_response As ChatResponse = Await chat_client.GetResponseAsync(repair_messages, options, ct).ConfigureAwait(False)
                    BridgitChatLogger.RecordChatResponseUsage(ai_scope_id, repair_response, "visualize_repair", "chat")
                    BridgitChatLogger.LogEvent(ai_scope_id, "visualize_designer.contract_repair_received",
                                               New With {.ResponseId = If(repair_response?.ResponseId, "")}, "", BridgitChatType.VizDesigner.ToString())
                    Return Await NormalizeVisualizeDesignerResponseAsync(
                        ai_scope_id,
                        repair_response,
                        chat_client,
                        original_messages,
                        options,
                        ct,
                        repair_attempt + 1,
                        issue_count,
                        repair_revision,
                        selection,
                        context_stage,
                        allow_context_request,
                        ai_chat_type).ConfigureAwait(False)
                Catch ex As OperationCanceledException
                    ' Cancellation propagates. Any other repair failure is logged and falls
                    ' through to publish the original failure.
                    Throw
                Catch ex As Exception
                    BridgitChatLogger.LogEvent(ai_scope_id, "visualize_designer.contract_repair_failed",
                                               New With {.Message = ex.Message}, "", BridgitChatType.VizDesigner.ToString())
                End Try
            End If

            ' PublishResultAsync and the text below both need a result object.
            If apply_result Is Nothing Then
                apply_result = New VisualizeDesignerApplyResult With {
                    .Success = False,
                    .ErrorMessage = issue
                }
            End If
            Await VisualizeDesignerBridgitRegistry.PublishResultAsync(
                ai_scope_id, contract, apply_result, ai_chat_type, ct).ConfigureAwait(False)
            ' The "left unchanged" wording is used only when the commit outcome is known and the
            ' host is healthy. Otherwise the issue text is returned as it is.
            Return ToolsChatClient.CreateChatResponseWithText(response,
                If(apply_result.CommitOutcomeUnknown OrElse Not apply_result.HostHealthy,
                   issue,
                   "I left the dashboard unchanged because " & issue))
        End If

        ' The success text is the model's answer, then the host status, separated by a blank line.
        ' A fixed sentence is used when both are empty.
        Dim status_parts As New List(Of String)()
        If Not String.IsNullOrWhiteSpace(answer_text) Then
            status_parts.Add(answer_text)
        End If
        If Not String.IsNullOrWhiteSpace(apply_result.StatusMarkdown) Then
            status_parts.Add(apply_result.StatusMarkdown.Trim())
        End If
        If status_parts.Count = 0 Then
            status_parts.Add("The dashboard design is updated.")
        End If

        BridgitChatLogger.LogEvent(
            ai_scope_id,
            "visualize_designer.contract_applied",
            New With {.Kind = response_kind,
                      .Operations = contract.operations.Count,
                      .AppliedOperations = apply_result.AppliedOperationCount,
                      .DashboardXmlLength = If(contract.dashboardXml, "").Length},
            "",
            BridgitChatType.VizDesigner.ToString())

        VisualizeDesignerBridgitRegistry.EnsureCurrentRequest(ai_scope_id, ai_chat_type, ct)

        ' A checkpoint is recorded only after a successful change. It is keyed by the canonical
        ' user request, not by repair or context messages.
        VisualizeDesignerConversationCheckpointRegistry.RecordSuccessfulMutation(
            ai_scope_id, ToolsChatClient.GetCanonicalVisualizeDesignerUserRequest(original_messages),
            contract, apply_result)

        Await VisualizeDesignerBridgitRegistry.PublishResultAsync(
            ai_scope_id, contract, apply_result, ai_chat_type, ct).ConfigureAwait(False)
        Return ToolsChatClient.CreateChatResponseWithText(response, String.Join(vbCrLf & vbCrLf, status_parts))
    End Function

End Class
