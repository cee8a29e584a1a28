' Turns one ReportBuilder request context into a single ChatResponse, and changes that context as
' it goes so that later steps and persisted routing see the same decisions. Local checks and
' shortcuts run first and need no routing. After them come the join-rule refresh, the retrieval
' plan and opened-report evidence selection, then the Intent Agent and a series of targeted
' retries and recovery calls, each of which can replace the intent payload. The final payload is
' stored as the task decision, persisted and traced, then offered to the handlers in order, and a
' query that no handler claims gets schema context, a plan and generated SQL. Option Compare Text
' makes plain string `=` and `Like` case-insensitive in this file, but the routing checks here use
' explicit ordinal comparisons instead.
Option Compare Text

Imports System.Net.Http
Imports System.Runtime.CompilerServices
Imports System.Text.Json
Imports System.Threading
Imports Microsoft.Extensions.AI
Imports VDM.Infrastructure
Imports Bridgit.Domain.Models.ReportBuilder
Imports Bridgit.Domain.Services.Agents

Partial Friend NotInheritable Class ReportBuilderOpenAiOrchestrator

    ''' <summary>
    ''' Handles one ReportBuilder turn as a chain of early returns. It runs local checks, the
    ''' saved-example and direct-run shortcuts, repair feedback, then intent routing with retries
    ''' and recovery, then handlers in a fixed order, and finally planning and SQL generation. Each
    ''' step that returns a response ends the turn.
    ''' </summary>
    Private Async Function ProcessQueryInternalAsync(requestContext As ReportBuilderRequestContext, cancellationToken As CancellationToken) As Task(Of ChatResponse)
        ' The chat id is read once for status updates and the opening log event, while most later
        ' log calls read requestContext.ChatId directly.
        Dim chatId As String = requestContext.ChatId
        ' A fresh schema context service is made for each turn and handed to the schema lookup
        ' flow on the intent-failure fallback, the answer/schema route and the planner retry path.
        Dim schemaContextService As New ReportBuilderSchemaContextService()
        ' The pipeline's coordinator is shared by manual repair, rejected-SQL correction and every
        ' schema lookup flow call in this turn.
        Dim schemaLookupCoordinator = _dependencies.SchemaLookupCoordinator
        ' The feedback service is used only for the successful-query feedback action that the
        ' routed intent may carry.
        Dim feedbackService As New ReportBuilderSuccessfulQueryFeedbackService()
        ' The whole incoming context is logged before any branch, so a turn that ends on a local
        ' shortcut still leaves a record of the transcript, the report context and the repair
        ' flags.
        BridgitChatLogger.LogEvent(chatId, "reportbuilder.request_context", New With {
            Key .ConnectionName = requestContext.ConnectionName,
            Key .ViewName = requestContext.ViewName,
            Key .LatestUserMessage = requestContext.LatestUserMessage,
            Key .PriorSubstantiveUserMessage = requestContext.PriorSubstantiveUserMessage,
            Key .PriorAssistantMessage = requestContext.PriorAssistantMessage,
            Key .CurrentReportContext = requestContext.CurrentReportContext,
            Key .ConversationTranscript = requestContext.ConversationTranscript,
            Key .IsRepairFeedback = requestContext.IsRepairFeedback,
            Key .RepairFeedback = requestContext.RepairFeedback,
            Key .RepairAttemptCount = requestContext.RepairAttemptCount,
            Key .SuppressedRuntimeRepairFeedback = requestContext.SuppressedRuntimeRepairFeedback,
            Key .SuppressedRuntimeRepairFeedbackSummary = requestContext.SuppressedRuntimeRepairFeedbackSummary
        }, requestContext.ConnectionName, BridgitChatType.ReportBuilder.ToString())

        ' This runs before the blank-message check, so a suppressed runtime repair returns the
        ' withheld-repair answer even when the user text is empty. The SQL is neither changed nor
        ' rerun.
        If requestContext.SuppressedRuntimeRepairFeedback AndAlso Not ShouldContinueAfterSuppressedRuntimeFeedback(requestContext) Then
            ' The response id is empty because no agent ran for this answer. The explanation is
            ' the summary recorded when the feedback was classified, with a fixed text passed as
            ' its fallback.
            Return BuildContractResponse(
                New ReportBuilderAssistantPayload With {
                    .intent = "answer",
                    .answer = "I did not change or rerun the SQL because the reported feedback does not establish a current database SQL error.",
                    .sql = "",
                    .explanation = NormalizeSummary(requestContext.SuppressedRuntimeRepairFeedbackSummary, "SQL repair was withheld because the feedback was classified as a runtime or validation infrastructure issue.")
                },
                "",
                requestContext)
        End If

        ' No agent is called for a blank request.
        If String.IsNullOrWhiteSpace(requestContext.LatestUserMessage) Then
            ' Whitespace-only text counts as blank here. The reply carries no SQL and no response
            ' id.
            Return BuildContractResponse(
                New ReportBuilderAssistantPayload With {
                    .intent = "answer",
                    .answer = "Enter a request and I will help with the current report.",
                    .sql = "",
                    .explanation = "No user request was available for the ReportBuilder pipeline."
                },
                "",
                requestContext)
        End If

        ' Help and invalid slash commands are answered locally before any agent call, with help
        ' checked first.
        If requestContext.SlashCommand IsNot Nothing AndAlso requestContext.SlashCommand.IsHelp Then
            ' A request that is both help and invalid never reaches the invalid branch, because
            ' help is tested first and returns.
            Return BuildContractResponse(
                New ReportBuilderAssistantPayload With {
                    .intent = "answer",
                    .answer = ReportBuilderSlashCommandParser.BuildHelpMarkdown(),
                    .sql = "",
                    .explanation = "Returned local ReportBuilder slash command help."
                },
                "",
                requestContext)
        End If

        ' SlashCommand is Nothing for plain text, so both slash checks guard it before reading
        ' IsHelp or IsInvalid.
        If requestContext.SlashCommand IsNot Nothing AndAlso requestContext.SlashCommand.IsInvalid Then
            ' The parser's validation message is shown when it has text, and otherwise the
            ' fallback directs the user to /help.
            Return BuildContractResponse(
                New ReportBuilderAssistantPayload With {
                    .intent = "answer",
                    .answer = NormalizeSummary(requestContext.SlashCommand.ValidationMessage, "Unknown slash command. Use `/help` to see available commands."),
                    .sql = "",
                    .explanation = "Rejected an invalid ReportBuilder slash command before routing."
                },
                "",
                requestContext)
        End If

        ' Mechanical saved-example handling runs before the direct SQL run and before intent
        ' routing. A non-Nothing response ends the turn.
        Dim mechanicalSavedExampleResponse = Await TryBuildMechanicalSavedExampleResponseAsync(requestContext, cancellationToken).ConfigureAwait(False)
        ' The saved-example service was called with an empty response id, since no agent has run
        ' yet in this turn.
        If mechanicalSavedExampleResponse IsNot Nothing Then
            Return mechanicalSavedExampleResponse
        End If

        ' OpenedReportRunRequested stays True even when no run response is built. The turn then
        ' continues through normal routing with the flag still set.
        Dim directCurrentSql As String = TryExtractDirectSqlForSlashRun(requestContext)
        ' Only SQL that was extracted for a slash run triggers this path, and a blank result falls
        ' through to the normal flow.
        If Not String.IsNullOrWhiteSpace(directCurrentSql) Then
            ' Clearing the pending clarification first means a slash run replaces any question
            ' that the previous turn left open.
            ClearPendingQueryClarification(requestContext)
            requestContext.OpenedReportRunRequested = True
            ' The call passes the extracted SQL and no response id, the reverse of the routed run
            ' call further down.
            Dim directRunResponse = TryBuildOpenedReportRunResponse(requestContext, "", directCurrentSql)
            If directRunResponse IsNot Nothing Then
                Return directRunResponse
            End If
        End If

        ' This is read once, so the whole turn uses the same workflow mode for retrieval planning,
        ' the task decision and plan selection.
        Dim simplifiedWorkflowEnabled As Boolean = IsSimplifiedWorkflowEnabled()
        ' Join rules are refreshed before manual repair, retrieval planning and any agent call in
        ' this turn.
        Await RefreshPreferredJoinRulesAsync(requestContext, cancellationToken).ConfigureAwait(False)

        ' Manual repair is eligible when no source revision was recorded (zero or less), when
        ' there is no turn envelope, or when the envelope's revision is not newer than the
        ' revision the repair came from. For example, a repair source revision of 3 with an
        ' envelope revision of 3 is eligible, but an envelope revision of 4 is not.
        Dim manualRepairFeedbackEligible As Boolean =
            requestContext.RepairSourceUserRequestRevision <= 0 OrElse
            requestContext.TurnEnvelope Is Nothing OrElse
            requestContext.TurnEnvelope.UserRequestRevision <= requestContext.RepairSourceUserRequestRevision
        ' Repair feedback skips intent routing entirely. The only case that falls through is a
        ' required continuation choice whose feedback is no longer eligible, and then the Intent
        ' Agent decides the turn.
        If requestContext.IsRepairFeedback AndAlso Not (requestContext.RepairContinuationChoiceRequired AndAlso Not manualRepairFeedbackEligible) Then
            ' Manual repair gets the schema lookup coordinator so that it can run its own lookup,
            ' and an empty response id because no routing call was made.
            Dim manualRepairResponse = Await BuildManualRepairFeedbackResponseAsync(
                requestContext,
                schemaLookupCoordinator,
                "",
                cancellationToken).ConfigureAwait(False)

            ' The result is returned as it is, so even a Nothing result ends the turn here instead
            ' of falling through to intent routing.
            Return manualRepairResponse
        End If

        ' Simplified mode builds the retrieval plan locally and records it in the trace. The other
        ' mode asks an agent for the plan.
        If simplifiedWorkflowEnabled Then
            ' The plan is built from the context alone, with no agent call.
            requestContext.ReportKnowledgeRetrievalPlan = BuildSimplifiedTaskDecisionRetrievalPlan(requestContext)
            ' The trace entry is tagged with the "task_decision" stage together with a reason
            ' text, so a reader of the trace can tell that no planner agent produced this plan.
            ReportBuilderTraceCollector.RecordKnowledgeRetrievalPlan(
                requestContext.Trace,
                requestContext.ReportKnowledgeRetrievalPlan,
                "task_decision",
                "The Intent Agent owns semantic retrieval selection; the host supplied bounded current-report evidence and the ranked knowledge manifest.")
        Else
            ' The agent-built plan replaces any plan already on the context, and the evidence
            ' selection below reads it straight away.
            requestContext.ReportKnowledgeRetrievalPlan = Await PlanReportKnowledgeRetrievalAsync(requestContext, cancellationToken).ConfigureAwait(False)
        End If
        ' The plan may be Nothing here, and the selector then receives Nothing for the requests.
        requestContext.SelectedOpenedReportEvidence =
            ReportBuilderOpenedReportEvidenceService.SelectEvidence(
                requestContext.OpenedReportEvidenceCatalog,
                requestContext.ReportKnowledgeRetrievalPlan?.openedReportEvidenceRequests)
        ' This is logged only when some evidence text was selected.
        If Not String.IsNullOrWhiteSpace(requestContext.SelectedOpenedReportEvidence) Then
            ' Each selected reference is logged as its section, exact references and purpose,
            ' along with the character count of the selected evidence text. Truncated is written
            ' as a literal False.
            BridgitChatLogger.LogEvent(
                requestContext.ChatId,
                "reportbuilder.opened_report_evidence_selected",
                New With {
                    Key .SelectedReferences = requestContext.ReportKnowledgeRetrievalPlan.openedReportEvidenceRequests.
                        Select(Function(item) New With {Key .section = item.section, Key .exactReferences = item.exactReferences, Key .purpose = item.purpose}).
                        ToList(),
                    Key .EvidenceCharacterCount = requestContext.SelectedOpenedReportEvidence.Length,
                    Key .Truncated = False
                },
                requestContext.ConnectionName,
                BridgitChatType.ReportBuilder.ToString())
        End If

        ' The status is set before the routing call, so a client polling the registry sees the
        ' Intent Agent stage while it runs.
        ReportBuilderStatusRegistry.TrySet(chatId, "Running Intent Agent...")
        ' This is assigned only in the Try block. Every path on which the Try fails returns before
        ' the first read, so the value is set wherever it is used.
        Dim resolvedIntentResult As AgentInvocationResult(Of IntentAgentPayload)
        ' Nothing here means routing succeeded, and the check below tests only this variable.
        Dim intentRouteFailure As Exception = Nothing

        ' Cancellation is rethrown so that a cancelled turn is not treated as an agent failure.
        ' Every other exception is kept for the fallback below.
        Try
            ' The routing input is the standard intent prompt built from the context. The last
            ' argument, False, is what separates this first route from the pending-unbounded
            ' repair route.
            resolvedIntentResult = Await _dependencies.IntentRouter.RouteAsync(
                requestContext.ChatId,
                ResolveStageModel("Intent Agent"),
                BuildIntentInput(requestContext),
                BuildIntentSchema(),
                cancellationToken,
                False).ConfigureAwait(False)
        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            ' The failure is only stored here and handled after End Try, because Visual Basic does
            ' not allow Await inside a Catch block, and the fallback path below awaits.
            intentRouteFailure = ex
        End Try

        If intentRouteFailure IsNot Nothing Then
            ' The log records the exception type and message, whether this is a voice handoff, and
            ' whether explainable report or query context exists, beside the user's latest
            ' message.
            BridgitChatLogger.LogEvent(
                requestContext.ChatId,
                "reportbuilder.intent_agent_failed",
                New With {
                    Key .Exception = intentRouteFailure.GetType().FullName,
                    Key .Message = intentRouteFailure.Message,
                    Key .VoiceWorkflowHandoff = requestContext.IsVoiceWorkflowHandoff,
                    Key .LatestUserMessage = requestContext.LatestUserMessage,
                    Key .HasExplainableReportOrQueryContext = HasExplainableReportOrQueryContext(requestContext)
                },
                requestContext.ConnectionName,
                BridgitChatType.ReportBuilder.ToString())

            ' The fallback payload goes through the same normalization, schema-mapping and
            ' persistence steps as a normal routing result. Routing state and the task frame are
            ' therefore saved before the answer path runs.
            If ShouldFallbackIntentFailureToAnswer(requestContext) Then
                ' The fallback is an intent payload built from the context, so it can pass through
                ' the same steps as a real routing result.
                Dim fallbackPayload = BuildIntentFailureAnswerFallbackPayload(requestContext)
                ' A separate normalization service is created for this path, and only its resolved
                ' intent is used.
                Dim fallbackResolvedIntent = New ReportBuilderIntentNormalizationService(
                    BuildIntentNormalizationCallbacks()).Normalize(requestContext, fallbackPayload).ResolvedIntent

                ApplyIntentSchemaMappingActions(requestContext, fallbackPayload)
                PersistIntentRouting(requestContext)
                ' The "intent_agent_failure_answer_fallback" source marks the saved task frame, so
                ' later turns can tell that this frame did not come from a routing decision.
                PersistConversationTaskFrame(
                    requestContext,
                    fallbackPayload,
                    fallbackResolvedIntent,
                    "intent_agent_failure_answer_fallback")

                ' The resolved intent and the effective request are logged after persistence, so
                ' the event shows what was actually stored.
                BridgitChatLogger.LogEvent(
                    requestContext.ChatId,
                    "reportbuilder.intent_failure_answer_fallback",
                    New With {
                        Key .ResolvedIntent = fallbackResolvedIntent,
                        Key .Summary = fallbackPayload.summary,
                        Key .EffectiveUserRequest = requestContext.EffectiveUserRequest,
                        Key .LatestUserMessage = requestContext.LatestUserMessage
                    },
                    requestContext.ConnectionName,
                    BridgitChatType.ReportBuilder.ToString())

                ' The fallback payload's schema-lookup flag and summary decide whether the flow
                ' answers directly or looks up schema first. The response id is empty because the
                ' failed route returned none.
                Dim fallbackResponse = Await CreateSchemaLookupFlowService().TryHandleAnswerOrSchemaAsync(
                    requestContext,
                    schemaContextService,
                    schemaLookupCoordinator,
                    fallbackResolvedIntent,
                    fallbackPayload.requiresSchemaLookup,
                    fallbackPayload.summary,
                    "",
                    cancellationToken).ConfigureAwait(False)

                ' The flow's result is returned whatever it is, so a Nothing result still ends the
                ' turn on this path.
                Return fallbackResponse
            End If

            ' Any other route failure ends the turn as a query clarification with no SQL and no
            ' response id.
            Return BuildContractResponse(
                New ReportBuilderAssistantPayload With {
                    .intent = "query",
                    .answer = "Please rephrase the next ReportBuilder action so I can continue with the current task.",
                    .sql = "",
                    .explanation = "The Intent Agent did not return a usable routing decision.",
                    .sqlDisposition = "clarification"
                },
                "",
                requestContext)
        End If

        ' From here on, each retry and recovery can reassign intentResult and intentPayload.
        ' Everything after the recovery step reads the final values.
        Dim intentResult = resolvedIntentResult
        ' From here the routing result object is read directly, so a routing call that does not
        ' throw has to return a result object.
        Dim intentPayload = EnsurePayload(Of IntentAgentPayload)(intentResult.Payload)
        ' The repair route passes True as its last argument, unlike every other RouteAsync call in
        ' this method. If it fails, the first result is kept.
        If ShouldRepairPendingUnboundedRouting(requestContext, intentPayload) Then
            ' This status covers the second routing call, which runs only when the first result is
            ' judged to need pending-unbounded repair.
            ReportBuilderStatusRegistry.TrySet(chatId, "Resolving Pending Report Decision...")
            Try
                ' Normalization runs after this block, so replacing the payload and result here
                ' needs no Normalize call of its own, unlike the retries further down.
                Dim repairedIntentResult = Await _dependencies.IntentRouter.RouteAsync(
                    requestContext.ChatId,
                    ResolveStageModel("Intent Agent"),
                    BuildIntentInput(requestContext),
                    BuildIntentSchema(),
                    cancellationToken,
                    True).ConfigureAwait(False)

                intentPayload = EnsurePayload(Of IntentAgentPayload)(repairedIntentResult.Payload)
                intentResult = repairedIntentResult
            Catch ex As OperationCanceledException
                Throw
            Catch ex As Exception
                ' The first Intent Agent result is safer than failing the whole turn.
                BridgitChatLogger.LogEvent(
                    requestContext.ChatId,
                    "reportbuilder.pending_unbounded_repair_routing_failed",
                    New With {
                        Key .Exception = ex.GetType().FullName,
                        Key .Message = ex.Message
                    },
                    requestContext.ConnectionName,
                    BridgitChatType.ReportBuilder.ToString())
            End Try
        End If

        ' One normalization service serves every retry and recovery below. Each place that
        ' replaces intentPayload must run Normalize again and reassign all the derived values, or
        ' later routing, logging and recovery will read a mix of old and new results.
        Dim intentNormalizationService = New ReportBuilderIntentNormalizationService(
            BuildIntentNormalizationCallbacks())
        ' This first normalization covers the first result or the repaired one. Its five values
        ' are the routing state that later logging, persistence, the trace and recovery all read.
        Dim intentNormalization = intentNormalizationService.Normalize(requestContext, intentPayload)
        Dim routingOverrideReason As String = intentNormalization.RoutingOverrideReason
        ' The resolved intent can differ from the payload's raw intent field. The route checks
        ' below use the resolved value, while the logs and the trace record both.
        Dim resolvedIntent As String = intentNormalization.ResolvedIntent
        Dim routingOverrideKind As String = intentNormalization.RoutingOverrideKind
        Dim routingOverrideCoverageTag As String = intentNormalization.RoutingOverrideCoverageTag
        Dim suppressedModelFallbackReasonCode As String = intentNormalization.SuppressedModelFallbackReasonCode

        ' When the resolver returns a reference, the Intent Agent is asked once more with that
        ' reference in the prompt. A failed retry is only logged, and the earlier payload and its
        ' normalization stay in effect.
        Dim savedKnowledgeContractFingerprint As String =
            ResolveSavedKnowledgeReviewRetryReference(requestContext, intentPayload, resolvedIntent)
        ' A blank reference means the retry does not apply, and the first payload goes on
        ' unchanged.
        If Not String.IsNullOrWhiteSpace(savedKnowledgeContractFingerprint) Then
            ' The original routing fields are logged before the retry, so they can be compared
            ' with the retry_result event if the retry succeeds.
            BridgitChatLogger.LogEvent(
                requestContext.ChatId,
                "reportbuilder.saved_knowledge_intent_contract_retry",
                New With {
                    Key .CandidateReference = savedKnowledgeContractFingerprint,
                    Key .OriginalIntent = intentPayload.intent,
                    Key .OriginalQueryAction = intentPayload.queryAction,
                    Key .OriginalRequestKind = intentPayload.requestKind,
                    Key .OriginalWorkflowPath = intentPayload.workflowPath
                },
                requestContext.ConnectionName,
                BridgitChatType.ReportBuilder.ToString())

            Try
                ' The correction block is appended to the normal intent input. It names the exact
                ' candidate reference and lists the field values the agent should return if the
                ' candidate covers the request.
                Dim reconsiderationMessage =
                    BuildIntentInput(requestContext) & vbCrLf & vbCrLf &
                    "Saved-knowledge routing contract reconsideration:" & vbCrLf &
                    $"- The first Intent result selected exactly one saved candidate with reusable SQL: {savedKnowledgeContractFingerprint}" & vbCrLf &
                    "- The same result kept an otherwise ambiguous desired-result request on schema lookup." & vbCrLf &
                    "- Re-evaluate the route using the selected candidate's title, purpose, original request, output shape, and SQL provenance. The existence of additional schema objects alone is not a material conflict with the model-selected saved pattern." & vbCrLf &
                    "- If that candidate materially covers the requested result, return intent=query, requestKind=saved_report_review, workflowPath=retrieve_saved_example, queryAction=retrieve_saved_example, savedExampleMode=retrieve, savedExampleDisposition=review_only, requiresSchemaLookup=false, and set both savedExamplePrimaryReference and evidenceSelectedExamples to the exact reference above." & vbCrLf &
                    "- This is review only; do not set run_existing unless the user explicitly requested execution or returned rows." & vbCrLf &
                    "- Keep ambiguous_information only if a concrete mismatch or materially different competing saved result remains, and identify that specific unresolved difference in stateUnresolvedAsks and stateReason."

                ' The retry uses the same model and schema as the first route, and passes False
                ' like it.
                Dim retriedIntentResult = Await _dependencies.IntentRouter.RouteAsync(
                    requestContext.ChatId,
                    ResolveStageModel("Intent Agent"),
                    reconsiderationMessage,
                    BuildIntentSchema(),
                    cancellationToken,
                    False).ConfigureAwait(False)

                ' The payload, the result and all five normalized values are replaced together, in
                ' the same way as the first normalization.
                intentPayload = EnsurePayload(Of IntentAgentPayload)(retriedIntentResult.Payload)
                intentResult = retriedIntentResult
                intentNormalization = intentNormalizationService.Normalize(requestContext, intentPayload)
                routingOverrideReason = intentNormalization.RoutingOverrideReason
                resolvedIntent = intentNormalization.ResolvedIntent
                routingOverrideKind = intentNormalization.RoutingOverrideKind
                routingOverrideCoverageTag = intentNormalization.RoutingOverrideCoverageTag
                suppressedModelFallbackReasonCode = intentNormalization.SuppressedModelFallbackReasonCode

                ' ResolvedCandidateReference runs the resolver again on the retried payload, so
                ' the log shows whether the new result would still call for this retry.
                BridgitChatLogger.LogEvent(
                    requestContext.ChatId,
                    "reportbuilder.saved_knowledge_intent_contract_retry_result",
                    New With {
                        Key .CandidateReference = savedKnowledgeContractFingerprint,
                        Key .ResolvedCandidateReference = ResolveSavedKnowledgeReviewRetryReference(requestContext, intentPayload, resolvedIntent),
                        Key .Intent = intentPayload.intent,
                        Key .QueryAction = intentPayload.queryAction,
                        Key .RequestKind = intentPayload.requestKind,
                        Key .WorkflowPath = intentPayload.workflowPath,
                        Key .SavedExamplePrimaryReference = intentPayload.savedExamplePrimaryReference
                    },
                    requestContext.ConnectionName,
                    BridgitChatType.ReportBuilder.ToString())
            Catch ex As OperationCanceledException
                Throw
            Catch ex As Exception
                ' The failure log keeps the candidate reference, so the failed retry can be
                ' matched to the retry event that started it.
                BridgitChatLogger.LogEvent(
                    requestContext.ChatId,
                    "reportbuilder.saved_knowledge_intent_contract_retry_failed",
                    New With {
                        Key .CandidateReference = savedKnowledgeContractFingerprint,
                        Key .Exception = ex.GetType().FullName,
                        Key .Message = ex.Message
                    },
                    requestContext.ConnectionName,
                    BridgitChatType.ReportBuilder.ToString())
            End Try
        End If

        ' This runs after the saved-knowledge retry, so it checks whichever payload that retry
        ' left. One corrective retry is made, then the mismatch is recomputed, and if it persists
        ' the Intent Recovery Agent decides. If the retry throws, the recomputation sees the
        ' unchanged payload and recovery still runs.
        Dim voiceIntentContractIssues As List(Of String) = BuildVoiceIntentContractMismatch(requestContext, intentPayload, resolvedIntent)
        ' Each entry in the list is one mismatch between the structured voice workflow and the
        ' routed result, and an empty list skips both the retry and the recovery.
        If voiceIntentContractIssues.Count > 0 Then
            ' The log records the envelope's workflow action and current output references, using
            ' empty values when there is no envelope, together with the issues and the original
            ' intent.
            BridgitChatLogger.LogEvent(
                requestContext.ChatId,
                "reportbuilder.voice_intent_contract_retry",
                New With {
                    Key .WorkflowAction = If(requestContext.TurnEnvelope?.WorkflowAction, ""),
                    Key .CurrentOutputReferences = If(requestContext.TurnEnvelope?.CurrentOutputReferences, New List(Of String)()),
                    Key .Issues = voiceIntentContractIssues,
                    Key .OriginalIntent = intentPayload.intent,
                    Key .OriginalQueryAction = intentPayload.queryAction
                },
                requestContext.ConnectionName,
                BridgitChatType.ReportBuilder.ToString())

            Try
                ' Each issue becomes its own "- " line between the header and the closing
                ' instruction. Two issues, for example, give two bullet lines.
                Dim retryMessage =
                    BuildIntentInput(requestContext) & vbCrLf & vbCrLf &
                    "Voice handoff contract mismatch correction:" & vbCrLf &
                    String.Join(vbCrLf, voiceIntentContractIssues.Select(Function(issue) $"- {issue}")) & vbCrLf &
                    "Return a corrected Intent result that honors the structured workflowAction and exact currentOutputReferences. Do not reinterpret the user's natural-language wording into a new query."

                ' The corrective retry goes through the ordinary route call with False as its last
                ' argument, so only the prompt text differs from the first attempt.
                Dim retriedIntentResult = Await _dependencies.IntentRouter.RouteAsync(
                    requestContext.ChatId,
                    ResolveStageModel("Intent Agent"),
                    retryMessage,
                    BuildIntentSchema(),
                    cancellationToken,
                    False).ConfigureAwait(False)

                ' The same replacement as after the saved-knowledge retry: the payload, the result
                ' and every normalized value change together.
                intentPayload = EnsurePayload(Of IntentAgentPayload)(retriedIntentResult.Payload)
                intentResult = retriedIntentResult
                intentNormalization = intentNormalizationService.Normalize(requestContext, intentPayload)
                routingOverrideReason = intentNormalization.RoutingOverrideReason
                resolvedIntent = intentNormalization.ResolvedIntent
                routingOverrideKind = intentNormalization.RoutingOverrideKind
                routingOverrideCoverageTag = intentNormalization.RoutingOverrideCoverageTag
                suppressedModelFallbackReasonCode = intentNormalization.SuppressedModelFallbackReasonCode
            Catch ex As OperationCanceledException
                Throw
            Catch ex As Exception
                ' This failure log has no issue list. The recovery request logged just below
                ' records the issues if the mismatch remains.
                BridgitChatLogger.LogEvent(
                    requestContext.ChatId,
                    "reportbuilder.voice_intent_contract_retry_failed",
                    New With {
                        Key .Exception = ex.GetType().FullName,
                        Key .Message = ex.Message
                    },
                    requestContext.ConnectionName,
                    BridgitChatType.ReportBuilder.ToString())
            End Try

            ' This check is recomputed against the payload left after the retry, and it is the
            ' only gate for the recovery call below.
            voiceIntentContractIssues = BuildVoiceIntentContractMismatch(requestContext, intentPayload, resolvedIntent)
            ' If the retry fixed every issue, recovery is skipped and the turn goes on with the
            ' retried payload.
            If voiceIntentContractIssues.Count > 0 Then
                ' The log records the issues that remain after the retry, so it can be compared
                ' with the earlier retry event.
                BridgitChatLogger.LogEvent(
                    requestContext.ChatId,
                    "reportbuilder.voice_intent_contract_recovery_requested",
                    New With {
                        Key .WorkflowAction = If(requestContext.TurnEnvelope?.WorkflowAction, ""),
                        Key .CurrentOutputReferences = If(requestContext.TurnEnvelope?.CurrentOutputReferences, New List(Of String)()),
                        Key .Issues = voiceIntentContractIssues,
                        Key .OriginalIntent = intentPayload.intent,
                        Key .OriginalQueryAction = intentPayload.queryAction
                    },
                    requestContext.ConnectionName,
                    BridgitChatType.ReportBuilder.ToString())

                Try
                    ' A separate status tells a polling client that voice contract recovery is
                    ' running.
                    ReportBuilderStatusRegistry.TrySet(requestContext.ChatId, "Resolving Voice Workflow Contract...")
                    ' The trigger is built here with ShouldInvoke True and a fixed reason code
                    ' instead of coming from EvaluateTrigger. Its summary joins two fixed
                    ' sentences and the issues, which are joined by "; ", with spaces.
                    Dim contractRecoveryTrigger = New ReportBuilderIntentRecoveryTrigger With {
                        .ShouldInvoke = True,
                        .ReasonCode = "intent_recovery_voice_contract_mismatch",
                        .Summary = String.Join(" ",
                            "The structured voice workflow and both Intent attempts selected the same workflow action, but exact current-output evidence references did not align.",
                            "Determine whether the differences are equivalent user-facing labels versus physical/current SQL output names or a genuine workflow ambiguity.",
                            String.Join("; ", voiceIntentContractIssues))
                    }
                    ' Recovery gets its own input and schema, built from the trigger, the current
                    ' payload, the resolved intent and the routing reason, and it returns a
                    ' recovery payload instead of a routing payload.
                    Dim contractRecoveryResult = Await _dependencies.IntentRouter.RecoverAsync(
                        requestContext.ChatId,
                        ResolveStageModel("Intent Agent"),
                        BuildIntentRecoveryInput(
                            requestContext,
                            contractRecoveryTrigger,
                            intentPayload,
                            resolvedIntent,
                            routingOverrideReason),
                        BuildIntentRecoverySchema(),
                        cancellationToken).ConfigureAwait(False)
                    ' The raw recovery payload supplies both the chosen action and, for
                    ' use_recovered_intent, the new intent fields.
                    Dim contractRecoveryRawPayload = EnsurePayload(Of IntentRecoveryAgentPayload)(contractRecoveryResult.Payload)
                    ' The action is normalized first, so the Select below compares only the
                    ' normalized value.
                    Dim contractRecoveryAction = ReportBuilderIntentRecoveryService.NormalizeRecoveryAction(
                        contractRecoveryRawPayload.recoveryAction)

                    ' Both the original and the recovered intent and query action are logged,
                    ' along with the reason and the confidence the recovery agent gave.
                    BridgitChatLogger.LogEvent(
                        requestContext.ChatId,
                        "reportbuilder.voice_intent_contract_recovery_resolved",
                        New With {
                            Key .RecoveryAction = contractRecoveryAction,
                            Key .RecoveryReason = contractRecoveryRawPayload.recoveryReason,
                            Key .RecoveryConfidence = contractRecoveryRawPayload.recoveryConfidence,
                            Key .OriginalIntent = intentPayload.intent,
                            Key .OriginalQueryAction = intentPayload.queryAction,
                            Key .RecoveredIntent = contractRecoveryRawPayload.intent,
                            Key .RecoveredQueryAction = contractRecoveryRawPayload.queryAction,
                            Key .Issues = voiceIntentContractIssues
                        },
                        requestContext.ConnectionName,
                        BridgitChatType.ReportBuilder.ToString())

                    ' Only the actions listed here end or change the turn. Any other value keeps
                    ' the current payload, and only "continue_original" tags the routing reason.
                    Select Case contractRecoveryAction
                        Case "use_recovered_intent"
                            intentPayload = contractRecoveryRawPayload
                            ' A new result wraps the recovery response id, so later handlers and
                            ' the final response carry the recovery call's id instead of the
                            ' routing call's.
                            intentResult = New AgentInvocationResult(Of IntentAgentPayload) With {
                                .ResponseId = contractRecoveryResult.ResponseId,
                                .Payload = contractRecoveryRawPayload
                            }
                            ' The recovered payload is normalized with the same service, so its
                            ' resolved intent and fallback code are derived by the same rules as
                            ' the routed ones.
                            intentNormalization = intentNormalizationService.Normalize(requestContext, intentPayload)
                            resolvedIntent = intentNormalization.ResolvedIntent
                            suppressedModelFallbackReasonCode = intentNormalization.SuppressedModelFallbackReasonCode
                            ' The reason code wraps the fresh normalization's own reason, so the
                            ' recorded routing source names both the trigger and the chosen
                            ' action.
                            routingOverrideReason = ReportBuilderIntentRecoveryService.BuildRecoveryReasonCode(
                                contractRecoveryTrigger,
                                contractRecoveryAction,
                                intentNormalization.RoutingOverrideReason)
                            ' Kind and coverage tag come straight from the fresh normalization.
                            ' Only the reason is wrapped in the recovery code.
                            routingOverrideKind = intentNormalization.RoutingOverrideKind
                            routingOverrideCoverageTag = intentNormalization.RoutingOverrideCoverageTag
                        Case "ask_clarification"
                            ' A clarification uses the recovery agent's message when it gives one,
                            ' otherwise a fixed question, and it carries the recovery response id.
                            Return BuildContractResponse(
                                New ReportBuilderAssistantPayload With {
                                    .intent = "query",
                                    .answer = NormalizeSummary(contractRecoveryRawPayload.userFacingMessage, "What would you like to change in the current report?"),
                                    .sql = "",
                                    .explanation = NormalizeSummary(contractRecoveryRawPayload.recoveryReason, "The Intent Recovery Agent needs one workflow clarification."),
                                    .sqlDisposition = "clarification"
                                },
                                contractRecoveryResult.ResponseId,
                                requestContext)
                        Case "answer_only"
                            ' An answer-only recovery ends the turn with no SQL and no
                            ' sqlDisposition, so nothing in the report changes.
                            Return BuildContractResponse(
                                New ReportBuilderAssistantPayload With {
                                    .intent = "answer",
                                    .answer = NormalizeSummary(contractRecoveryRawPayload.userFacingMessage, "I did not change the current report."),
                                    .sql = "",
                                    .explanation = NormalizeSummary(contractRecoveryRawPayload.recoveryReason, "The Intent Recovery Agent resolved the turn without a report mutation.")
                                },
                                contractRecoveryResult.ResponseId,
                                requestContext)
                        Case "continue_original"
                            ' The current payload is kept and only the routing reason is wrapped,
                            ' so persistence and the trace show that recovery looked at this turn
                            ' and kept the routed result.
                            routingOverrideReason = ReportBuilderIntentRecoveryService.BuildRecoveryReasonCode(
                                contractRecoveryTrigger,
                                contractRecoveryAction,
                                routingOverrideReason)
                    End Select
                Catch ex As OperationCanceledException
                    Throw
                Catch ex As Exception
                    ' A failed recovery is logged with its issues, and the turn goes on with the
                    ' payload left after the retry.
                    BridgitChatLogger.LogEvent(
                        requestContext.ChatId,
                        "reportbuilder.voice_intent_contract_recovery_failed",
                        New With {
                            Key .Exception = ex.GetType().FullName,
                            Key .Message = ex.Message,
                            Key .Issues = voiceIntentContractIssues
                        },
                        requestContext.ConnectionName,
                        BridgitChatType.ReportBuilder.ToString())
                End Try
            End If
        End If

        ' Only one retry is made. StillMismatched is logged, but a mismatch that persists does not
        ' block the turn.
        Dim stateModeTransitionIssue As String = BuildStateModeTransitionMismatch(
            requestContext,
            intentPayload,
            resolvedIntent)

        ' A blank issue means the state mode transition is consistent, and no retry is made.
        If Not String.IsNullOrWhiteSpace(stateModeTransitionIssue) Then
            ' The prior mode and objective are logged from the conversation state, beside the
            ' objective and summary that the current payload gave.
            BridgitChatLogger.LogEvent(
                requestContext.ChatId,
                "reportbuilder.state_mode_intent_retry",
                New With {
                    Key .Issue = stateModeTransitionIssue,
                    Key .PriorMode = If(requestContext.ConversationState?.CurrentMode, ""),
                    Key .PriorObjective = If(requestContext.ConversationState?.ActiveObjective, ""),
                    Key .RetriedStateActiveObjective = If(intentPayload.stateActiveObjective, ""),
                    Key .RetriedStateTaskSummary = If(intentPayload.stateTaskSummary, "")
                },
                requestContext.ConnectionName,
                BridgitChatType.ReportBuilder.ToString())

            Try
                ' The correction prompt quotes the single issue and asks only for the state
                ' objective and summary to be restated.
                Dim retryMessage =
                    BuildIntentInput(requestContext) & vbCrLf & vbCrLf &
                    "Conversation-state mode transition correction:" & vbCrLf &
                    $"- {stateModeTransitionIssue}" & vbCrLf &
                    "Return the current query task as stateActiveObjective and stateTaskSummary. Do not repeat the prior schema-search objective after switching into query mode."

                ' This retry also passes False as its last argument and uses the same intent
                ' schema.
                Dim retriedIntentResult = Await _dependencies.IntentRouter.RouteAsync(
                    requestContext.ChatId,
                    ResolveStageModel("Intent Agent"),
                    retryMessage,
                    BuildIntentSchema(),
                    cancellationToken,
                    False).ConfigureAwait(False)

                ' The state retry replaces the payload and every normalized value, the same as the
                ' other retries.
                intentPayload = EnsurePayload(Of IntentAgentPayload)(retriedIntentResult.Payload)
                intentResult = retriedIntentResult
                intentNormalization = intentNormalizationService.Normalize(requestContext, intentPayload)
                routingOverrideReason = intentNormalization.RoutingOverrideReason
                resolvedIntent = intentNormalization.ResolvedIntent
                routingOverrideKind = intentNormalization.RoutingOverrideKind
                routingOverrideCoverageTag = intentNormalization.RoutingOverrideCoverageTag
                suppressedModelFallbackReasonCode = intentNormalization.SuppressedModelFallbackReasonCode

                ' StillMismatched recomputes the check on the retried payload. A blank value means
                ' the retry resolved the issue.
                BridgitChatLogger.LogEvent(
                    requestContext.ChatId,
                    "reportbuilder.state_mode_intent_retry_result",
                    New With {
                        Key .StillMismatched = BuildStateModeTransitionMismatch(requestContext, intentPayload, resolvedIntent),
                        Key .StateActiveObjective = intentPayload.stateActiveObjective,
                        Key .StateTaskSummary = intentPayload.stateTaskSummary
                    },
                    requestContext.ConnectionName,
                    BridgitChatType.ReportBuilder.ToString())
            Catch ex As OperationCanceledException
                Throw
            Catch ex As Exception
                ' A failed state retry is only logged, and the earlier payload stays in effect.
                BridgitChatLogger.LogEvent(
                    requestContext.ChatId,
                    "reportbuilder.state_mode_intent_retry_failed",
                    New With {
                        Key .Exception = ex.GetType().FullName,
                        Key .Message = ex.Message
                    },
                    requestContext.ConnectionName,
                    BridgitChatType.ReportBuilder.ToString())
            End Try
        End If

        ' This is evaluated once, after every targeted retry, so the trigger sees the final
        ' payload and routing reason. The feature flags also take part in the decision.
        Dim intentRecoveryTrigger = ReportBuilderIntentRecoveryService.EvaluateTrigger(
            requestContext,
            intentPayload,
            resolvedIntent,
            routingOverrideReason,
            suppressedModelFallbackReasonCode,
            _dependencies.FeatureFlags)
        ' Only the trigger's own decision controls this call, and a trigger that declines leaves
        ' the payload as it is.
        If intentRecoveryTrigger.ShouldInvoke Then
            ' This status covers the general recovery call, separate from the voice contract
            ' recovery status.
            ReportBuilderStatusRegistry.TrySet(chatId, "Checking ReportBuilder Recovery...")
            Try
                ' The recovery input is built from the trigger, the final payload, the resolved
                ' intent and the routing reason, the same shape that the voice recovery uses.
                Dim intentRecoveryResult = Await _dependencies.IntentRouter.RecoverAsync(
                    requestContext.ChatId,
                    ResolveStageModel("Intent Agent"),
                    BuildIntentRecoveryInput(
                        requestContext,
                        intentRecoveryTrigger,
                        intentPayload,
                        resolvedIntent,
                        routingOverrideReason),
                    BuildIntentRecoverySchema(),
                    cancellationToken).ConfigureAwait(False)
                ' The raw recovery payload supplies both the action and, if the action is used,
                ' the replacement intent fields.
                Dim recoveryRawPayload = EnsurePayload(Of IntentRecoveryAgentPayload)(intentRecoveryResult.Payload)
                ' Normalization maps the agent's recovery action text to the values that the
                ' Select below tests.
                Dim recoveryAction = ReportBuilderIntentRecoveryService.NormalizeRecoveryAction(recoveryRawPayload.recoveryAction)

                ' The trigger's reason code and summary are logged with the chosen action, so each
                ' recovery event can be traced back to what set it off.
                BridgitChatLogger.LogEvent(
                    requestContext.ChatId,
                    "reportbuilder.intent_recovery_resolved",
                    New With {
                        Key .TriggerReason = intentRecoveryTrigger.ReasonCode,
                        Key .Summary = intentRecoveryTrigger.Summary,
                        Key .RecoveryAction = recoveryAction,
                        Key .RecoveryReason = recoveryRawPayload.recoveryReason,
                        Key .RecoveryConfidence = recoveryRawPayload.recoveryConfidence,
                        Key .OriginalIntent = intentPayload.intent,
                        Key .OriginalQueryAction = intentPayload.queryAction,
                        Key .RecoveredIntent = recoveryRawPayload.intent,
                        Key .RecoveredQueryAction = recoveryRawPayload.queryAction
                    },
                    requestContext.ConnectionName,
                    BridgitChatType.ReportBuilder.ToString())

                ' Unlike the voice recovery, there is no "continue_original" case here. Any action
                ' other than the three handled ones leaves the payload and routing reason
                ' unchanged.
                Select Case recoveryAction
                    Case "use_recovered_intent"
                        intentPayload = recoveryRawPayload
                        ' The wrapped result carries the recovery response id into the blocked
                        ' check, the handlers and the final response.
                        intentResult = New AgentInvocationResult(Of IntentAgentPayload) With {
                            .ResponseId = intentRecoveryResult.ResponseId,
                            .Payload = recoveryRawPayload
                        }
                        ' The recovered payload is normalized again, and each derived value is
                        ' reassigned below so that no value from the earlier payload remains.
                        intentNormalization = intentNormalizationService.Normalize(requestContext, intentPayload)
                        resolvedIntent = intentNormalization.ResolvedIntent
                        suppressedModelFallbackReasonCode = intentNormalization.SuppressedModelFallbackReasonCode
                        ' The recovery reason code wraps the fresh normalization's reason, in the
                        ' same way as the voice recovery branch.
                        routingOverrideReason = ReportBuilderIntentRecoveryService.BuildRecoveryReasonCode(
                            intentRecoveryTrigger,
                            recoveryAction,
                            intentNormalization.RoutingOverrideReason)
                        routingOverrideKind = intentNormalization.RoutingOverrideKind
                        routingOverrideCoverageTag = intentNormalization.RoutingOverrideCoverageTag
                    Case "ask_clarification"
                        ' The clarification carries the recovery response id and a fixed fallback
                        ' question when the agent gave no message.
                        Return BuildContractResponse(
                            New ReportBuilderAssistantPayload With {
                                .intent = "query",
                                .answer = NormalizeSummary(recoveryRawPayload.userFacingMessage,
                                    "I need one detail before I can safely recover the ReportBuilder workflow. What should I do next with the current report task?"),
                                .sql = "",
                                .explanation = NormalizeSummary(recoveryRawPayload.recoveryReason, "The recovery agent asked for a focused clarification before changing workflow state."),
                                .sqlDisposition = "clarification"
                            },
                            intentRecoveryResult.ResponseId,
                            requestContext)
                    Case "answer_only"
                        ' An answer-only recovery returns without SQL, and the report workflow is
                        ' left unchanged.
                        Return BuildContractResponse(
                            New ReportBuilderAssistantPayload With {
                                .intent = "answer",
                                .answer = NormalizeSummary(recoveryRawPayload.userFacingMessage, "I did not change the current report workflow."),
                                .sql = "",
                                .explanation = NormalizeSummary(recoveryRawPayload.recoveryReason, "The recovery agent handled the latest turn without workflow mutation.")
                            },
                            intentRecoveryResult.ResponseId,
                            requestContext)
                End Select
            Catch ex As OperationCanceledException
                Throw
            Catch ex As Exception
                ' A failed recovery is only logged, and the turn continues with the payload from
                ' before recovery.
                BridgitChatLogger.LogEvent(
                    requestContext.ChatId,
                    "reportbuilder.intent_recovery_failed",
                    New With {
                        Key .TriggerReason = intentRecoveryTrigger.ReasonCode,
                        Key .Exception = ex.GetType().FullName,
                        Key .Message = ex.Message
                    },
                    requestContext.ConnectionName,
                    BridgitChatType.ReportBuilder.ToString())
            End Try
        End If

        ' This is checked after recovery, so a recovered intent can still be blocked.
        Dim structuredIntentBlockedResponse = TryBuildStructuredIntentBlockedResponse(
            requestContext,
            intentPayload,
            intentResult.ResponseId)
        ' The blocked response uses the response id of whichever call produced the final payload,
        ' whether that was a routing call or a recovery call.
        If structuredIntentBlockedResponse IsNot Nothing Then
            Return structuredIntentBlockedResponse
        End If

        ' TaskDecision holds the final payload. In simplified mode the evidence needs are built
        ' before knowledge coordination, and in the other mode they are built after the async
        ' coordination.
        requestContext.TaskDecision = intentPayload
        If simplifiedWorkflowEnabled Then
            ' Evidence needs are built from the task decision alone here. The planner's needs are
            ' merged in later, after a plan exists.
            requestContext.DeclaredEvidenceNeeds = ReportBuilderContextSelectionContractService.BuildEvidenceNeeds(intentPayload, Nothing)
            ' In simplified mode, knowledge coordination runs locally from the task decision
            ' instead of through the async coordination call.
            ApplyTaskDecisionKnowledgeCoordination(requestContext, intentPayload, resolvedIntent)
            ' Opened-report evidence is applied from the task decision, after the evidence needs
            ' have been built.
            ApplyTaskDecisionOpenedReportEvidence(requestContext, intentPayload)
        Else
            ' The async coordination runs first, and the evidence needs are built after it from
            ' the same payload.
            Await CoordinateReportKnowledgeAsync(requestContext, intentPayload, resolvedIntent, cancellationToken).ConfigureAwait(False)
            requestContext.DeclaredEvidenceNeeds = ReportBuilderContextSelectionContractService.BuildEvidenceNeeds(intentPayload, Nothing)
        End If
        ' The saved-example primary reference is applied after knowledge coordination in both
        ' modes, so it sees whatever that coordination set.
        ApplySavedExamplePrimaryReference(requestContext, intentPayload)
        ' A newer routing decision supersedes every cache that may have been
        ' populated by a prior pass on this context (e.g., conflict repair
        ' reruns Intent Agent against the same context).
        requestContext.CachedKnowledgeSelection = Nothing
        requestContext.KnowledgeRetrievalExpansionApplied = False
        ' The text log records the resolved intent and the query action, not the raw intent.
        BridgitTextLog.LogRouteSelected(requestContext.ChatId, "reportbuilder", resolvedIntent, intentPayload.queryAction)
        Dim routedRepairIntentSuppressed = False
        ' Schema-mapping actions are applied before routing is persisted, the same order the
        ' intent-failure fallback uses.
        ApplyIntentSchemaMappingActions(requestContext, intentPayload)
        PersistIntentRouting(requestContext)
        ' A blank override reason is stored as "intent_agent", and any other reason is stored
        ' verbatim as the frame's source.
        PersistConversationTaskFrame(
            requestContext,
            intentPayload,
            resolvedIntent,
            If(String.IsNullOrWhiteSpace(routingOverrideReason), "intent_agent", routingOverrideReason))
        ' An empty override reason is logged here as "openai", but the task frame and the trace's
        ' second source record it as "intent_agent".
        BridgitChatLogger.LogEvent(requestContext.ChatId, "reportbuilder.intent_resolved", New With {
            .RoutingSource = If(String.IsNullOrWhiteSpace(routingOverrideReason), "openai", routingOverrideReason),
            .RoutingOverrideKind = routingOverrideKind,
            .RoutingOverrideCoverageTag = routingOverrideCoverageTag,
            .SuppressedModelFallbackReasonCode = suppressedModelFallbackReasonCode,
            .Intent = intentPayload.intent,
            .ResolvedIntent = resolvedIntent,
            .RoutedRepairIntentSuppressed = routedRepairIntentSuppressed,
            .Summary = intentPayload.summary,
            .OpenedReportAction = intentPayload.openedReportAction,
            .QueryAction = intentPayload.queryAction,
            .PendingUnboundedAction = intentPayload.pendingUnboundedAction,
            .PreviewRowCount = requestContext.PreviewRowCount,
            .MemoryAction = intentPayload.memoryAction,
            .SuccessfulQueryFeedbackAction = intentPayload.successfulQueryFeedbackAction,
            .RejectedQueryFeedbackAction = intentPayload.rejectedQueryFeedbackAction,
            .PendingStateTarget = intentPayload.pendingStateTarget,
            .IsReplyToPendingQuestion = intentPayload.isReplyToPendingQuestion,
            .RequiresSchemaLookup = intentPayload.requiresSchemaLookup,
            .UserCorrectionTarget = intentPayload.userCorrectionTarget,
            .SavedExampleReferenceKind = intentPayload.savedExampleReferenceKind,
            .SavedExampleDisposition = intentPayload.savedExampleDisposition,
            .CurrentSqlEditKind = intentPayload.currentSqlEditKind,
            .SafetyDecisionIntent = intentPayload.safetyDecisionIntent,
            .FollowUpMode = intentPayload.followUpMode,
            .LatestTurnDisposition = intentPayload.latestTurnDisposition,
            .LatestTurnActionEvidence = intentPayload.latestTurnActionEvidence,
            .EffectiveRequest = requestContext.EffectiveUserRequest,
            .StateAction = intentPayload.stateAction,
            .StateActiveObjective = intentPayload.stateActiveObjective,
            .StateTaskSummary = intentPayload.stateTaskSummary,
            .StateConfidence = intentPayload.stateConfidence,
            .StateReason = intentPayload.stateReason,
            .VdmParameterValues = requestContext.SuppliedVdmParameterValues.Select(
                Function(item) New With {
                    Key .ParameterName = item.parameterName,
                    Key .Values = item.values
                }
            ).ToList(),
            .SchemaMappingActions = If(intentPayload.schemaMappingActions, New List(Of SchemaMappingActionPayload)()).Select(
                Function(item) New With {
                    Key .Action = If(item.action, ""),
                    Key .SourceLabel = If(item.sourceLabel, ""),
                    Key .TargetLabel = If(item.targetLabel, ""),
                    Key .TargetTableKey = If(item.targetTableKey, ""),
                    Key .TargetColumnName = If(item.targetColumnName, ""),
                    Key .Reason = If(item.reason, "")
                }
            ).ToList(),
            .SavedExampleMode = requestContext.SavedExampleMode,
            .SavedExampleSourceKind = requestContext.SavedExampleSourceKind,
            .SavedExampleSearchText = requestContext.SavedExampleSearchText,
            .SlashCommand = If(requestContext.SlashCommand IsNot Nothing AndAlso requestContext.SlashCommand.IsSlashCommand,
                New With {
                    Key .CommandName = requestContext.SlashCommand.CommandName,
                    Key .Action = requestContext.SlashCommand.NormalizedAction,
                    Key .Arguments = requestContext.SlashCommand.ArgumentText,
                    Key .PreviewRowCount = requestContext.SlashCommand.PreviewRowCount
                },
                Nothing),
            .ClarificationQuestion = intentPayload.clarificationQuestion,
            .PendingQueryClarification = Not String.IsNullOrWhiteSpace(requestContext.PendingQueryClarificationQuestion),
            .PendingQueryClarificationAction = requestContext.PendingQueryClarificationAction
        }, requestContext.ConnectionName, BridgitChatType.ReportBuilder.ToString())
        ' The trace takes every routing field from the final payload, plus the resolved intent,
        ' the two routing sources, the override kind and the coverage tag.
        ReportBuilderTraceCollector.RecordRouting(
            requestContext.Trace,
            intentPayload.intent,
            resolvedIntent,
            intentPayload.queryAction,
            intentPayload.openedReportAction,
            intentPayload.pendingUnboundedAction,
            intentPayload.memoryAction,
            intentPayload.successfulQueryFeedbackAction,
            intentPayload.pendingStateTarget,
            intentPayload.isReplyToPendingQuestion,
            intentPayload.requiresSchemaLookup,
            intentPayload.userCorrectionTarget,
            intentPayload.savedExampleReferenceKind,
            intentPayload.savedExampleDisposition,
            intentPayload.currentSqlEditKind,
            intentPayload.safetyDecisionIntent,
            If(String.IsNullOrWhiteSpace(routingOverrideReason), "openai", routingOverrideReason),
            If(String.IsNullOrWhiteSpace(routingOverrideReason), "intent_agent", routingOverrideReason),
            intentPayload.summary,
            intentPayload.workflowPath,
            intentPayload.userGoal,
            intentPayload.sourceReferences,
            intentPayload.blockingReason,
            intentPayload.blockingAlternatives,
            routingOverrideKind,
            routingOverrideCoverageTag,
            intentPayload.requestKind,
            intentPayload.savedExampleMode,
            intentPayload.savedExampleSearchText)

        ' This is marked before the handler chain, so it is set whichever handler below ends the
        ' turn.
        If ShouldRunCurrentSqlRevisionAfterApply(requestContext, intentPayload) Then
            ' The pending run is marked from the final payload before any handler can end the
            ' turn.
            MarkPendingCurrentSqlRevisionRunAfterApply(requestContext, intentPayload)
        End If

        ' From here the handlers run in a fixed order, and the first non-Nothing response ends the
        ' turn. Reordering them changes which intent wins.
        Dim rejectedSqlCorrectionResponse = Await TryHandleRejectedSqlCorrectionIntentAsync(
            requestContext,
            intentPayload,
            intentResult.ResponseId,
            schemaLookupCoordinator,
            cancellationToken).ConfigureAwait(False)
        ' The rejected-SQL correction handler runs first, so it wins over memory, feedback and run
        ' intents.
        If rejectedSqlCorrectionResponse IsNot Nothing Then
            Return rejectedSqlCorrectionResponse
        End If

        ' The memory handler gets the final payload and the response id, and it returns Nothing
        ' when the intent does not concern memory.
        Dim memoryIntentResponse = Await CreateMemoryIntentResponseService().TryHandleAsync(
            requestContext,
            intentPayload,
            intentResult.ResponseId,
            cancellationToken).ConfigureAwait(False)
        ' A handled memory intent also clears any pending query clarification.
        If memoryIntentResponse IsNot Nothing Then
            ClearPendingQueryClarification(requestContext)
            Return memoryIntentResponse
        End If

        ' The feedback action is resolved from the payload first, and the feedback service then
        ' decides whether there is anything to handle.
        Dim successfulQueryFeedbackAction = ResolveSuccessfulQueryFeedbackActionForHandling(intentPayload)
        Dim successfulQueryFeedbackResult = Await feedbackService.TryHandleIntentActionAsync(
            requestContext.ChatId,
            requestContext.ConnectionName,
            successfulQueryFeedbackAction,
            cancellationToken).ConfigureAwait(False)
        ' Handled feedback returns a fixed answer with no SQL.
        If successfulQueryFeedbackResult.Handled Then
            ' The handled action and the service's message are logged before the fixed answer is
            ' built from that message.
            BridgitChatLogger.LogEvent(
                requestContext.ChatId,
                "reportbuilder.successful_query_feedback_handled",
                New With {
                    Key .Action = successfulQueryFeedbackAction,
                    Key .AssistantMessage = successfulQueryFeedbackResult.AssistantMessage
                },
                requestContext.ConnectionName,
                BridgitChatType.ReportBuilder.ToString())

            Return BuildContractResponse(
                New ReportBuilderAssistantPayload With {
                    .intent = "answer",
                    .answer = successfulQueryFeedbackResult.AssistantMessage,
                    .sql = "",
                    .explanation = "Handled as successful-query save feedback."
                },
                intentResult.ResponseId,
                requestContext)
        End If

        ' A schema validation intent clears the pending clarification and ends the turn with the
        ' validation answer, using the payload summary.
        If IsOpenedReportSchemaValidationIntent(intentPayload) Then
            ClearPendingQueryClarification(requestContext)
            Dim validationResponse = Await BuildOpenedReportSchemaValidationAnswerAsync(
                requestContext,
                intentPayload.summary,
                intentResult.ResponseId,
                cancellationToken).ConfigureAwait(False)
            ' The validation result is returned as it is, so a Nothing result still ends the turn
            ' here.
            Return validationResponse
        End If

        ' The same reuse service handles saved-example retrieval here and direct knowledge reuse
        ' after the answer and schema routes.
        Dim knowledgeReuseService = New ReportBuilderKnowledgeReuseService(
            BuildKnowledgeReuseCallbacks())

        ' Saved-example retrieval runs before any run intent, so a retrieval request is handled
        ' even when it also looks like a run.
        Dim savedExampleRetrievalResponse = Await knowledgeReuseService.TryHandleSavedExampleRetrievalAsync(
            requestContext,
            intentPayload,
            intentResult.ResponseId,
            cancellationToken).ConfigureAwait(False)

        ' Nothing here means the payload did not ask for saved-example retrieval, and the run
        ' checks follow.
        If savedExampleRetrievalResponse IsNot Nothing Then
            Return savedExampleRetrievalResponse
        End If

        ' If no run response is built, the flag stays True and the turn continues to the
        ' current-SQL run check.
        If IsOpenedReportRunIntent(requestContext, intentPayload) OrElse IsPendingUnboundedRunIntent(requestContext, intentPayload) Then
            ' A pending clarification is cleared even if no run response is built below.
            ClearPendingQueryClarification(requestContext)
            requestContext.OpenedReportRunRequested = True
            ' This call passes the routing response id and no SQL, the reverse of the slash-run
            ' call near the top.
            Dim openedReportRunResponse = TryBuildOpenedReportRunResponse(requestContext, intentResult.ResponseId, "")
            If openedReportRunResponse IsNot Nothing Then
                Return openedReportRunResponse
            End If
        End If

        ' This check reads only the payload. A run intent whose SQL cannot be found is not
        ' rejected here.
        If IsRunCurrentSqlIntent(intentPayload) Then
            ' SQL pending from an unbounded run takes precedence over the conversation's existing
            ' SQL.
            Dim runExistingSql As String = ResolvePendingUnboundedRunSql(requestContext)
            ' When there is no pending unbounded SQL, the conversation's existing SQL is tried
            ' next.
            If String.IsNullOrWhiteSpace(runExistingSql) Then
                runExistingSql = ResolveExistingConversationSql(requestContext)
            End If

            ' If neither source yields SQL, the run intent falls through to the clarification and
            ' planning steps below.
            If Not String.IsNullOrWhiteSpace(runExistingSql) Then
                ' A saved example that still needs parameter values prompts for them before any
                ' SQL runs.
                Dim activeSavedExampleParameterPrompt =
                    TryBuildActiveSavedExampleRunParameterPromptResponse(requestContext, intentResult.ResponseId, runExistingSql)
                ' The parameter prompt ends the turn, so no SQL runs until the values are
                ' supplied.
                If activeSavedExampleParameterPrompt IsNot Nothing Then
                    Return activeSavedExampleParameterPrompt
                End If

                ' Supplied parameter values are applied to the trimmed SQL, and the logged SQL is
                ' this final text.
                Dim directRunSql = ApplySuppliedVdmParameterValues(requestContext, runExistingSql.Trim())
                ' The log records the SQL after parameter values are applied, which is the text
                ' that is run.
                BridgitChatLogger.LogEvent(
                    requestContext.ChatId,
                    "reportbuilder.reuse_existing_sql",
                    New With {
                        .Sql = directRunSql
                    },
                    requestContext.ConnectionName,
                    BridgitChatType.ReportBuilder.ToString())

                ' The action summary falls back to a fixed sentence when the payload's summary is
                ' empty, and the routing response id goes with the run.
                Dim directRunResponse = Await BuildSafeQueryResponseAsync(
                    requestContext,
                    directRunSql,
                    NormalizeSummary(intentPayload.summary, "Handled the requested current report SQL action."),
                    intentResult.ResponseId,
                    cancellationToken,
                    True).ConfigureAwait(False)
                ' The run response ends the turn whatever it contains, so a found SQL never goes
                ' on to planning.
                Return directRunResponse
            End If
        End If

        ' A missing workflow path counts as an empty string, and the comparison ignores case and
        ' surrounding spaces.
        Dim clarificationWorkflowPath As Boolean =
            String.Equals(If(intentPayload.workflowPath, "").Trim(), "clarify", StringComparison.OrdinalIgnoreCase)

        ' A clarification is returned only when a question is present, the workflow path is
        ' "clarify" or the resolved intent is not "query", and no schema lookup is needed. For
        ' example, resolved intent "query" with workflowPath "plan" and a question set goes on to
        ' planning.
        If Not String.IsNullOrWhiteSpace(intentPayload.clarificationQuestion) AndAlso
            (clarificationWorkflowPath OrElse Not String.Equals(resolvedIntent, "query", StringComparison.OrdinalIgnoreCase)) AndAlso
            Not intentPayload.requiresSchemaLookup Then
            ' A missing disposition is read as an empty string before the comparisons below.
            Dim latestTurnDisposition = If(intentPayload.latestTurnDisposition, "").Trim()
            ' Side questions, answer requests and schema questions return the question text as a
            ' plain answer rather than as a clarification.
            If String.Equals(If(intentPayload.stateAction, "").Trim(), "answer_side_question", StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(latestTurnDisposition, "answer_request", StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(latestTurnDisposition, "schema_question", StringComparison.OrdinalIgnoreCase) Then
                ' These answers carry intent "answer" and no sqlDisposition, so they are not
                ' marked as pending clarifications.
                Return BuildContractResponse(
                    New ReportBuilderAssistantPayload With {
                        .intent = "answer",
                        .answer = intentPayload.clarificationQuestion.Trim(),
                        .sql = "",
                        .explanation = NormalizeSummary(intentPayload.summary, "Answered the latest non-query request without changing SQL.")
                    },
                    intentResult.ResponseId,
                    requestContext)
            End If

            ' Any other clarification keeps intent "query" with a clarification disposition and no
            ' SQL.
            Return BuildContractResponse(
                New ReportBuilderAssistantPayload With {
                    .intent = "query",
                    .answer = intentPayload.clarificationQuestion.Trim(),
                    .sql = "",
                    .explanation = NormalizeSummary(intentPayload.summary, "A clarification is needed before the pipeline can continue."),
                    .sqlDisposition = "clarification"
                },
                intentResult.ResponseId,
                requestContext)
        End If

        ' The lightweight check gets the resolved intent, so it judges the same route the checks
        ' below use.
        Dim lightweightAnswerResponse = TryBuildLightweightAnswerOnlyResponse(
            requestContext,
            intentPayload,
            resolvedIntent,
            intentResult.ResponseId)

        ' A lightweight answer ends the turn before any schema lookup runs.
        If lightweightAnswerResponse IsNot Nothing Then
            Return lightweightAnswerResponse
        End If

        ' Answer and schema intents end here. Every other resolved intent goes on to SQL planning.
        If String.Equals(resolvedIntent, "answer", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(resolvedIntent, "schema", StringComparison.OrdinalIgnoreCase) Then
            ' The resolved intent tells the flow whether it is answering or handling schema, and
            ' the payload's lookup flag decides whether a lookup runs first.
            Dim answerOrSchemaResponse = Await CreateSchemaLookupFlowService().TryHandleAnswerOrSchemaAsync(
                requestContext,
                schemaContextService,
                schemaLookupCoordinator,
                resolvedIntent,
                intentPayload.requiresSchemaLookup,
                intentPayload.summary,
                intentResult.ResponseId,
                cancellationToken).ConfigureAwait(False)

            ' The flow's result is returned as it is, so answer and schema intents never reach SQL
            ' planning.
            Return answerOrSchemaResponse
        End If

        ' directReuseResult can be Nothing. A non-Nothing Response ends the turn; otherwise its
        ' override flag, request text and examples feed planning.
        Dim directReuseResult = Await knowledgeReuseService.TryReuseDirectKnowledgeAsync(
            requestContext,
            cancellationToken).ConfigureAwait(False)

        ' The null-conditional check skips this return when reuse gave no result object at all.
        If directReuseResult?.Response IsNot Nothing Then
            Return directReuseResult.Response
        End If

        Dim useKnowledgeOverride As Boolean = directReuseResult?.UseKnowledgeOverride = True
        ' Without reuse data, the task request is built from the context and an empty example
        ' selection is used.
        Dim effectiveQueryRequest As String = If(directReuseResult?.EffectiveQueryRequest, BuildEffectiveTaskRequest(requestContext))
        Dim selectedExamples As ReportBuilderExampleSelection = If(directReuseResult?.SelectedExamples, New ReportBuilderExampleSelection())

        ' The narrow revision path is ruled out whenever current-output decision planning is
        ' required.
        Dim useNarrowCurrentSqlRevisionPath As Boolean =
            ShouldUseNarrowCurrentSqlRevisionPath(requestContext, intentPayload) AndAlso
            Not RequiresCurrentOutputDecisionPlanning(requestContext)

        ' The status and log mark the start of query schema work, with the request text that
        ' planning will use.
        ReportBuilderStatusRegistry.TrySet(chatId, "Building schema context...")
        BridgitChatLogger.LogEvent(requestContext.ChatId, "reportbuilder.schema_context_started", New With {
            .Route = "query",
            .EffectiveRequest = effectiveQueryRequest
        }, requestContext.ConnectionName, BridgitChatType.ReportBuilder.ToString())

        ' Starting from Nothing means the null-conditional prompt check below also covers a
        ' session that returns no result.
        Dim querySchema As ReportBuilderSchemaContextResult = Nothing
        Try
            ' The schema comes from the ambient evidence tool scope's session, not from
            ' schemaContextService.
            querySchema = Await ReportBuilderEvidenceToolScope.Current.Session.BuildSchemaSummaryAsync(cancellationToken).ConfigureAwait(False)
        Catch ex As OperationCanceledException
            ' Cancellation propagates. Any other failure is replaced by a fallback prompt so
            ' planning still runs.
            Throw
        Catch ex As Exception
            ' The failure is logged with the query route before a fallback schema result takes its
            ' place.
            BridgitChatLogger.LogEvent(requestContext.ChatId, "reportbuilder.schema_context_failed", New With {
                .Route = "query",
                .Exception = ex.GetType().FullName,
                .Message = ex.Message
            }, requestContext.ConnectionName, BridgitChatType.ReportBuilder.ToString())
            ' The fallback sets a coverage gap and a delivery mode, so later steps and the trace
            ' can tell that no local schema was built.
            querySchema = New ReportBuilderSchemaContextResult() With {
                .Prompt = "Local focused schema context was unavailable for this turn. Use current report SQL, conversation context, saved examples, successful-query knowledge, and runtime context when available. Do not invent schema details; if exact schema is required, ask a focused clarification or return SQL for review rather than treating the local schema-context failure as a hard stop.",
                .CoverageGap = "Local schema context construction failed before the Query Planner Agent ran.",
                .DeliveryMode = "fallback_no_local_schema_context"
            }
        End Try
        ' An empty prompt is kept when the knowledge override is on; otherwise it is replaced.
        ' After a caught failure the prompt is already set, so it is not replaced again here.
        If String.IsNullOrWhiteSpace(querySchema?.Prompt) AndAlso Not useKnowledgeOverride Then
            ' This event is logged only for a returned prompt that is empty, not for a caught
            ' failure.
            BridgitChatLogger.LogEvent(requestContext.ChatId, "reportbuilder.schema_context_empty_fallback", New With {
                .Route = "query",
                .EffectiveRequest = effectiveQueryRequest
            }, requestContext.ConnectionName, BridgitChatType.ReportBuilder.ToString())

            ' This fallback uses its own delivery mode, separate from the failure fallback, so the
            ' two cases stay apart downstream.
            querySchema = New ReportBuilderSchemaContextResult() With {
                .Prompt = "Local focused schema context returned no usable prompt for this turn. Continue with the Query Planner Agent and SQL Builder Agent using current report SQL, conversation context, saved examples, successful-query knowledge, and runtime context when available. Do not invent schema details; if exact schema is unavailable, produce safe review SQL from grounded context or ask a focused clarification.",
                .CoverageGap = "Local schema context returned no usable prompt before planning.",
                .DeliveryMode = "fallback_empty_local_schema_context"
            }
        End If

        ' Both branches below assign the plan, so every path that reaches SQL generation has one.
        Dim effectiveQueryPlan As QueryPlannerAgentPayload
        ' The combined task-decision plan is used only in simplified mode. When both it and the
        ' narrow revision path apply, the task-decision plan wins.
        Dim useCombinedTaskDecisionPlan As Boolean = simplifiedWorkflowEnabled AndAlso CanUseCombinedTaskDecisionQueryBuilder(intentPayload)
        ' Either local plan skips the planner flow, and with it that flow's chance to replace the
        ' schema result.
        If useNarrowCurrentSqlRevisionPath OrElse useCombinedTaskDecisionPlan Then
            ' The task-decision plan is built from the payload, while the revision plan uses only
            ' the context and the payload summary.
            effectiveQueryPlan = If(useCombinedTaskDecisionPlan,
                BuildTaskDecisionQueryPlan(requestContext, intentPayload),
                BuildCurrentSqlRevisionPlan(requestContext, intentPayload.summary))
            ' The Query Planner OpenAI call is skipped on this path; surface
            ' the local plan in the harness so consumers see why no
            ' planner_agent record exists.
            ReportBuilderTraceCollector.RecordAgentStage(
                requestContext.Trace,
                If(useCombinedTaskDecisionPlan, "Task Decision Query Handoff", "Query Planner Agent"),
                If(useCombinedTaskDecisionPlan, "host", ResolveStageModel("Query Planner Agent")),
                "",
                If(useCombinedTaskDecisionPlan, "task_decision_query_plan", "current_sql_revision_local_plan"),
                effectiveQueryPlan.summary,
                effectiveQueryPlan.clarificationQuestion)
            ' The log records the task request rebuilt from the context, not the reuse request,
            ' together with whether current SQL for modification exists.
            BridgitChatLogger.LogEvent(
                requestContext.ChatId,
                If(useCombinedTaskDecisionPlan,
                    "reportbuilder.planner_consolidated_into_task_decision",
                    "reportbuilder.planner_skipped_for_current_sql_revision"),
                New With {
                    Key .PlannerAction = requestContext.QueryAction,
                    Key .Objective = BuildEffectiveTaskRequest(requestContext),
                    Key .CurrentSqlPresent = Not String.IsNullOrWhiteSpace(ResolveCurrentSqlForModification(requestContext))
                },
                requestContext.ConnectionName,
                BridgitChatType.ReportBuilder.ToString())
        Else
            ' The planner flow can replace querySchema. A clarification response ends the turn
            ' before SQL generation.
            Dim plannerSchemaFlowResult = Await CreateSchemaLookupFlowService().RunPlannerWithSchemaRetryAsync(
            requestContext,
            schemaContextService,
            schemaLookupCoordinator,
            querySchema,
            intentPayload.summary,
            effectiveQueryRequest,
            useKnowledgeOverride,
            cancellationToken).ConfigureAwait(False)
            ' The schema result is replaced before the clarification check, although a
            ' clarification return discards it.
            querySchema = plannerSchemaFlowResult.QuerySchema
            effectiveQueryPlan = plannerSchemaFlowResult.PlannerPayload
            ' Only a clarification ends the turn here. Otherwise the planner payload goes on to
            ' SQL generation.
            If plannerSchemaFlowResult.ClarificationResponse IsNot Nothing Then
                Return plannerSchemaFlowResult.ClarificationResponse
            End If
        End If
        ' Planner-required tables are appended without case-insensitive duplicates. For example,
        ' declared ["Orders"] plus planner ["orders", "Customers"] gives ["Orders", "Customers"].
        If requestContext.DeclaredEvidenceNeeds Is Nothing Then requestContext.DeclaredEvidenceNeeds = New ReportBuilderEvidenceNeeds()
        ' Planner evidence needs are built from the plan alone, the mirror of the task-decision
        ' call earlier.
        Dim plannerEvidenceNeeds As ReportBuilderEvidenceNeeds = ReportBuilderContextSelectionContractService.BuildEvidenceNeeds(Nothing, effectiveQueryPlan)
        For Each requiredSqlTable In plannerEvidenceNeeds.RequiredSqlTables
            If Not requestContext.DeclaredEvidenceNeeds.RequiredSqlTables.Contains(requiredSqlTable, StringComparer.OrdinalIgnoreCase) Then
                requestContext.DeclaredEvidenceNeeds.RequiredSqlTables.Add(requiredSqlTable)
            End If
        Next
        ' The planner's evidence tables are applied to the schema result before SQL generation
        ' reads it.
        ReportBuilderSchemaContextService.ApplyPlannerRequiredSqlTables(querySchema, effectiveQueryPlan.evidenceTables)
        ' SQL generation receives the final plan, the schema result with the planner tables
        ' applied, the selected examples and the override flag.
        Dim sqlResponseResult = Await CreateSqlGenerationFlowService().GenerateSqlResponseAsync(
            requestContext,
            intentPayload.summary,
            effectiveQueryPlan,
            querySchema,
            selectedExamples,
            useKnowledgeOverride,
            cancellationToken).ConfigureAwait(False)

        ' The generation result is the last response in the chain and is returned unchanged.
        Return sqlResponseResult

    End Function


End Class
