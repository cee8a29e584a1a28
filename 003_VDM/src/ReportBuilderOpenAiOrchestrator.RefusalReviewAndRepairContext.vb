' Supplies the orchestrator's steps for reviewing a refused SQL safety decision, gathering schema
' context for repairs, validating an opened report against the active profile, and resolving a
' pending rejected-SQL correction. Both schema builders join text from the request context into a
' request and a search string, pass them to the schema lookup coordinator under a stage name, and
' return its prompt or an empty string. The refusal review and the opened-report validation each
' invoke one agent through InvokeAgentAsync, and the validation and correction paths wrap their
' outcomes in contract responses. Option Compare Text makes the string Select Case below match
' without regard to case.
Option Compare Text

Imports Microsoft.Extensions.AI

Partial Friend NotInheritable Class ReportBuilderOpenAiOrchestrator

    ''' <summary>
    ''' Returns the agent's payload or Nothing, so callers must treat Nothing as "no review
    ''' available" and not as an approval.
    ''' </summary>
    Private Async Function RunRefusalReviewAgentAsync(context As ReportBuilderRequestContext,
                                                      taskRequest As String,
                                                      candidateSql As String,
                                                      safetyDecision As ReportBuilderSqlSafetyDecision,
                                                      cancellationToken As System.Threading.CancellationToken) As Task(Of RefusalReviewAgentPayload)
        ' Every exception from the agent call is caught here, including a cancellation exception,
        ' and becomes a logged Nothing instead of propagating.
        Try
            ReportBuilderStatusRegistry.TrySet(context.ChatId, "Reviewing SQL Safety Decision...")
            Dim agentResult = Await InvokeAgentAsync(Of RefusalReviewAgentPayload)(
                context.ChatId,
                "Refusal Review Agent",
                "refusal-review",
                ResolveStageModel("Refusal Review Agent"),
                ReportBuilderPromptCatalog.RefusalReviewAgent(),
                BuildRefusalReviewInput(context, taskRequest, candidateSql, safetyDecision),
                BuildRefusalReviewSchema(),
                cancellationToken,
                False,
                True).ConfigureAwait(False)
            Return agentResult.Payload
        Catch ex As Exception
            ' The null-conditional lets a missing safety decision still be logged, with an empty
            ' reason code.
            BridgitChatLogger.LogEvent(context.ChatId, "reportbuilder.refusal_review_unavailable", New With {
                .reasonCode = If(safetyDecision?.ReasonCode, ""),
                .exceptionType = ex.GetType().FullName,
                .message = ex.Message
            }, context.ConnectionName, BridgitChatType.ReportBuilder.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up schema for a general repair; unlike the pre-apply variant, the request also carries
    ''' the prior substantive user message.
    ''' </summary>
    Private Shared Async Function BuildRepairSchemaContextAsync(context As ReportBuilderRequestContext,
                                                                schemaLookupCoordinator As ReportBuilderSchemaLookupCoordinator,
                                                                cancellationToken As System.Threading.CancellationToken) As Task(Of String)
        ' String.Join treats Nothing elements as empty, and Trim removes the space left by an
        ' empty part; for example "sales by region" plus a missing prior message gives "sales by
        ' region".
        Dim schemaRequest As String = String.Join(" ", New String() {BuildEffectiveTaskRequest(context), If(context.PriorSubstantiveUserMessage, "")}).Trim()
        ' The search text holds the repair feedback and any existing SQL, so the lookup can match
        ' table and column names that appear in that SQL.
        Dim schemaSearchText As String = String.Join(" ", New String() {context.RepairFeedback, If(context.CurrentOpenedReportSql, ""), ResolveExistingConversationSql(context)}).Trim()
        Dim schemaContextResult As ReportBuilderSchemaContextResult = Await schemaLookupCoordinator.BuildAndTraceAsync(
            context,
            "repair",
            schemaRequest,
            BuildSchemaCurrentContext(context),
            schemaSearchText,
            cancellationToken,
            context.WorkingContext,
            Nothing).ConfigureAwait(False)
        ' A missing result or prompt yields an empty string, so callers always receive a non-null
        ' prompt.
        Return If(schemaContextResult?.Prompt, "")
    End Function

    ''' <summary>
    ''' Looks up schema before a candidate SQL is applied; the search text also includes the
    ''' candidate SQL and the selection seed, while the request is only the effective task request.
    ''' </summary>
    Private Shared Async Function BuildPreApplyRepairSchemaContextAsync(context As ReportBuilderRequestContext,
                                                                        schemaLookupCoordinator As ReportBuilderSchemaLookupCoordinator,
                                                                        validationResult As ReportBuilderTypeValidationResult,
                                                                        candidateSql As String,
                                                                        cancellationToken As System.Threading.CancellationToken) As Task(Of String)
        ' When the validation issues count as a self-contained structural repair, no lookup is
        ' made and only the rule codes are logged.
        If IsSelfContainedStructuralRepair(validationResult) Then
            ' Rule codes drop null issues and blank codes, are trimmed and deduplicated ignoring
            ' case, keeping the first seen; "R1", " r1 ", "R2" logs as R1 and R2.
            BridgitChatLogger.LogEvent(If(context?.ChatId, ""), "reportbuilder.preapply_repair_schema_lookup_skipped", New With {
                .reason = "self_contained_structural_repair",
                .ruleCodes = validationResult.Issues.Where(Function(issue) issue IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(issue.RuleCode)).Select(Function(issue) issue.RuleCode.Trim()).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
            }, If(context?.ConnectionName, ""), BridgitChatType.ReportBuilder.ToString())
            ' An empty prompt here means the repair proceeds without extra schema text.
            Return ""
        End If

        Dim schemaRequest As String = BuildEffectiveTaskRequest(context)
        ' This stage is traced as "preapply_repair", which keeps it separate from the "repair"
        ' lookups in the coordinator's trace.
        Dim schemaSearchText As String = String.Join(" ", New String() {context.RepairFeedback, If(context.CurrentOpenedReportSql, ""), ResolveExistingConversationSql(context), If(candidateSql, ""), BuildSelectionSeed(context)}).Trim()
        Dim schemaContextResult As ReportBuilderSchemaContextResult = Await schemaLookupCoordinator.BuildAndTraceAsync(
            context,
            "preapply_repair",
            schemaRequest,
            BuildSchemaCurrentContext(context),
            schemaSearchText,
            cancellationToken,
            context.WorkingContext,
            Nothing).ConfigureAwait(False)
        Return If(schemaContextResult?.Prompt, "")
    End Function

    ''' <summary>
    ''' Answers whether the opened report can run on the active profile by having the Schema Answer
    ''' Agent read a validation context built from the opened report.
    ''' </summary>
    Private Async Function BuildOpenedReportSchemaValidationResponseAsync(context As ReportBuilderRequestContext,
                                                                          taskSummary As String,
                                                                          previousResponseId As String,
                                                                          cancellationToken As System.Threading.CancellationToken) As Task(Of ChatResponse)
        ' Without opened report SQL there is nothing to validate, so a fixed explanatory answer is
        ' returned and no agent is called.
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.CurrentOpenedReportSql) Then
            Return BuildContractResponse(New ReportBuilderAssistantPayload With {
                .intent = "answer",
                .answer = "I cannot validate the opened report against the active profile because no opened report SQL was available in the current context.",
                .sql = "",
                .explanation = "The opened-report schema validation path requires the current opened report SQL."
            }, previousResponseId, context)
        End If

        ReportBuilderStatusRegistry.TrySet(context.ChatId, "Reviewing opened report schema...")
        Dim validationResult As ReportBuilderTypeValidationResult = Nothing
        ' The validation text is built from the context before the agent runs, because it is
        ' passed into the agent input below.
        Dim validationContext As String = BuildOpenedReportSchemaValidationContext(context, validationResult)

        ReportBuilderStatusRegistry.TrySet(context.ChatId, "Running Schema Answer Agent...")
        ' The answer bootstrap and input are both built in their schema-answer mode (True), and
        ' the task summary falls back to a default validation request when blank.
        Dim agentResult As AgentInvocationResult(Of AnswerAgentPayload) = Await InvokeAgentAsync(Of AnswerAgentPayload)(
            context.ChatId,
            "Schema Answer Agent",
            "opened-report-schema-validation",
            ResolveStageModel("Schema Answer Agent"),
            BuildAnswerBootstrap(True),
            BuildAnswerInput(context, NormalizeSummary(taskSummary, "Validate whether the opened report can run on the active connection profile."), validationContext, True),
            BuildAnswerSchema(),
            cancellationToken,
            True,
            True).ConfigureAwait(False)
        ' EnsurePayload is applied to the agent's payload before its answer and explanation are
        ' read.
        Dim payload As AnswerAgentPayload = EnsurePayload(agentResult.Payload)
        ' The response is chained to the agent's response id instead of previousResponseId, so a
        ' later turn continues from this answer.
        Return BuildContractResponse(New ReportBuilderAssistantPayload With {
            .intent = "answer",
            .answer = payload.answer.Trim(),
            .sql = "",
            .explanation = NormalizeSummary(payload.explanation, "Answered from opened-report schema context without deterministic local validation.")
        }, agentResult.ResponseId, context)
    End Function

    ''' <summary>
    ''' Returns a response when a pending rejected-SQL correction is repaired or cancelled, and
    ''' Nothing when there is none or the feedback is unrecognised, so the caller continues normal
    ''' handling.
    ''' </summary>
    Private Async Function TryHandlePendingRejectedSqlCorrectionAsync(context As ReportBuilderRequestContext,
                                                                      intentPayload As IntentAgentPayload,
                                                                      previousResponseId As String,
                                                                      schemaLookupCoordinator As ReportBuilderSchemaLookupCoordinator,
                                                                      cancellationToken As System.Threading.CancellationToken) As Task(Of ChatResponse)
        Dim correctionContext As BuilderChatContext = Nothing
        If Not TryGetPendingRejectedSqlCorrectionContext(context, correctionContext) Then
            Return Nothing
        End If

        ' When the Intent Agent gave no explicit action, a latest turn marked "feedback_only" is
        ' read as a cancel.
        Dim feedbackAction As String = NormalizeRejectedQueryFeedbackAction(If(intentPayload?.rejectedQueryFeedbackAction, ""))
        If String.IsNullOrWhiteSpace(feedbackAction) Then
            If String.Equals(If(intentPayload?.latestTurnDisposition, "").Trim(), "feedback_only", StringComparison.OrdinalIgnoreCase) Then
                feedbackAction = "cancel"
            End If
        End If

        ' Any action other than repair or cancel falls through to the clearing block after this
        ' Select.
        Select Case feedbackAction
            Case "repair"
                ' The repair path prepares the repair context and clears a pending clarification
                ' before building the manual repair response, so that response runs without the
                ' pending clarification.
                PrepareRejectedSqlCorrectionRepairContext(context, correctionContext)
                ClearPendingQueryClarification(context)
                Return Await BuildManualRepairFeedbackResponseAsync(context, schemaLookupCoordinator, previousResponseId, cancellationToken).ConfigureAwait(False)
            Case "cancel"
                ' The cleared context is upserted so the registry no longer holds the pending
                ' correction for later turns.
                ClearPendingRejectedSqlCorrection(correctionContext, context)
                BuilderChatContextRegistry.Upsert(correctionContext)
                BridgitChatLogger.LogEvent(context.ChatId, "reportbuilder.rejected_query_feedback_cancelled", New With {
                    .action = "cancel",
                    .userMessage = context.LatestUserMessage
                }, context.ConnectionName, BridgitChatType.ReportBuilder.ToString())
                Return BuildContractResponse(New ReportBuilderAssistantPayload With {
                    .intent = "answer",
                    .answer = "No changes made.",
                    .sql = "",
                    .explanation = "Cleared the pending rejected-query correction because the Intent Agent determined the latest message did not provide correction feedback."
                }, previousResponseId, context)
        End Select

        ' An unrecognised action still drops the pending correction and logs it with action "none"
        ' before the caller goes on.
        ClearPendingRejectedSqlCorrection(correctionContext, context)
        BuilderChatContextRegistry.Upsert(correctionContext)
        BridgitChatLogger.LogEvent(context.ChatId, "reportbuilder.rejected_query_feedback_cleared", New With {
            .action = "none",
            .userMessage = context.LatestUserMessage
        }, context.ConnectionName, BridgitChatType.ReportBuilder.ToString())
        Return Nothing
    End Function

End Class
