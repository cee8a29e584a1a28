Partial Friend Module ReportBuilderEvalLogicHelpers
    ''' <summary>
    ''' Places the same parameterized SQL in the opened report, the last workflow result and the
    ''' last retrieved example. It then records whether the voice runtime instructions and the
    ''' normalized "run that" request keep parameter entry in the VDM prompt instead of asking for
    ''' values by voice. The example SQL differs from the other two only in the letter case of the
    ''' table name.
    ''' </summary>
    Private Function BuildVoiceRunLatestVisibleSqlDefersMatchingParametersSummary() As String
        Dim chatId = "eval-voice-run-latest-visible-sql-parameters"
        Dim context = New BuilderChatContext() With {
            .ChatId = chatId,
            .ConnectionName = "ABCLocal",
            .ViewName = "Default",
            .CurrentReportContext = String.Join(Environment.NewLine, {
                "Current opened report context:",
                "- Query source: advanced query editor",
                "- Opened report uses advanced query: True",
                "- Opened report has enabled parameters: True",
                "- Opened report enabled parameter names: ?StartDate?, ?EndDate?",
                "- Current report query contains VDM parameter placeholders: True",
                "- Opened report run mode: normal-run"}),
            .CurrentReportQuerySql = "SELECT Agent_ID FROM SQLUser_Call_Logging_Audit WHERE Date_Call_Began >= ?StartDate? AND Date_Call_Began <= ?EndDate?",
            .CurrentReportQuerySqlSource = "advanced query editor",
            .OpenedReportRunMode = "normal-run",
            .OpenedReportUsesAdvancedQuery = True,
            .OpenedReportHasEnabledParameters = True,
            .OpenedReportEnabledParameterNames = New List(Of String) From {"?StartDate?", "?EndDate?"},
            .LastWorkflowResultSql = "SELECT Agent_ID FROM SQLUser_Call_Logging_Audit WHERE Date_Call_Began >= ?StartDate? AND Date_Call_Began <= ?EndDate?",
            .LastRetrievedSavedExampleSourceKind = "example_report",
            .LastRetrievedSavedExampleName = "Agent Call Stats",
            .LastRetrievedSavedExampleSql = "SELECT Agent_ID FROM SQLUser_Call_Logging_AUDIT WHERE Date_Call_Began >= ?StartDate? AND Date_Call_Began <= ?EndDate?"}
        ' BuildRuntimeInstructions below receives only the chat id, so this registered context is
        ' the only way those instructions can reflect the opened report's parameters.
        BuilderChatContextRegistry.Upsert(context)

        Dim runtimeInstructions = ReportBuilderRealtimeVoiceSessionService.BuildRuntimeInstructions(chatId)
        Dim voiceTranscript = "Go ahead and run that for me."
        ' The transcript is vague ("run that"), while the explicit target and mode arguments
        ' ("latest_visible_sql", "use_latest_workflow_result") name the latest visible SQL as the
        ' thing to run.
        Dim normalizedRequest = AiChatWebViewEnhancements.NormalizeReportBuilderVoiceWorkflowRequest(
            "Run the latest visible example report query so VDM prompts for StartDate and EndDate before execution.",
            voiceTranscript,
            context,
            "report_request",
            "latest_visible_sql",
            "use_latest_workflow_result",
            "high")

        ' Produces e.g. "hasPromptRule=True|...|asksValues=False". Booleans interpolate as
        ' True/False, and every Contains test ignores case, so only wording changes in the checked
        ' phrases alter the result.
        Return String.Join("|", {
            $"hasPromptRule={runtimeInstructions.Contains("let VDM show its normal parameter prompt", StringComparison.OrdinalIgnoreCase)}",
            $"hasLatestSqlNoVoiceParameterRule={runtimeInstructions.Contains("asking for parameter values aloud", StringComparison.OrdinalIgnoreCase)}",
            $"hasRuntimePromptContext={runtimeInstructions.Contains("VDM run parameter prompt", StringComparison.OrdinalIgnoreCase)}",
            $"slashRun={normalizedRequest.Contains("/run", StringComparison.OrdinalIgnoreCase)}",
            $"latestSql={normalizedRequest.Contains("latest visible chat SQL result", StringComparison.OrdinalIgnoreCase)}",
            $"asksValues={normalizedRequest.Contains("Please provide", StringComparison.OrdinalIgnoreCase)}"})
    End Function

    ''' <summary>
    ''' Same scenario as the latest-SQL check, but the target is the currently opened report and no
    ''' workflow result or example is set. It also confirms that the message built from the
    ''' normalized request parses as a slash command.
    ''' </summary>
    Private Function BuildVoiceRunCurrentOpenedReportDefersParametersSummary() As String
        Dim chatId = "eval-voice-run-opened-report-parameters"
        Dim context = New BuilderChatContext() With {
            .ChatId = chatId,
            .ConnectionName = "ABCLocal",
            .ViewName = "Parameterized Activity",
            .CurrentReportContext = String.Join(Environment.NewLine, {
                "Current opened report context:",
                "- Query source: advanced query editor",
                "- Opened report uses advanced query: True",
                "- Opened report has enabled parameters: True",
                "- Opened report enabled parameter names: ?StartDate?, ?EndDate?",
                "- Opened report run mode: normal-run"}),
            .CurrentReportQuerySql = "SELECT EntityId FROM SQLUser_Activity WHERE ActivityDate >= ?StartDate? AND ActivityDate <= ?EndDate?",
            .CurrentReportQuerySqlSource = "advanced query editor",
            .OpenedReportRunMode = "normal-run",
            .OpenedReportUsesAdvancedQuery = True,
            .OpenedReportHasEnabledParameters = True,
            .OpenedReportEnabledParameterNames = New List(Of String) From {"?StartDate?", "?EndDate?"}}
        BuilderChatContextRegistry.Upsert(context)

        Dim runtimeInstructions = ReportBuilderRealtimeVoiceSessionService.BuildRuntimeInstructions(chatId)
        ' "Run it." is passed both as the request's transcript and again to
        ' BuildReportBuilderVoiceWorkflowMessage, so both steps see the same spoken text.
        Dim normalizedRequest = AiChatWebViewEnhancements.NormalizeReportBuilderVoiceWorkflowRequest(
            "Run the currently opened report through VDM.",
            "Run it.",
            context,
            "report_request",
            "current_opened_report",
            "use_current_report_state",
            "high")
        ' The message is built with empty or "none" values for the other arguments so that only
        ' the normalized request drives what the parser recognises.
        Dim parsed = ReportBuilderSlashCommandParser.TryParse(
            AiChatWebViewEnhancements.BuildReportBuilderVoiceWorkflowMessage(normalizedRequest, "Run it.", "", "none", Nothing, "report_request", "none", "none"))

        ' parsedAction is empty when TryParse returns Nothing, so a message that is not a slash
        ' command shows as "parsedAction=" instead of throwing. asksValues is true if either
        ' prompting phrase appears.
        Return String.Join("|", {
            $"hasCurrentOpenedRunTargetRule={runtimeInstructions.Contains("runTarget = current_opened_report", StringComparison.OrdinalIgnoreCase)}",
            $"hasNoVoiceParameterRule={runtimeInstructions.Contains("Do not ask for those values aloud", StringComparison.OrdinalIgnoreCase)}",
            $"slashRun={normalizedRequest.Contains("/run", StringComparison.OrdinalIgnoreCase)}",
            $"currentOpened={normalizedRequest.Contains("currently opened report", StringComparison.OrdinalIgnoreCase)}",
            $"parsedAction={If(parsed Is Nothing, "", parsed.NormalizedAction)}",
            $"latestSql={normalizedRequest.Contains("latest visible chat SQL result", StringComparison.OrdinalIgnoreCase)}",
            $"asksValues={normalizedRequest.Contains("Please provide", StringComparison.OrdinalIgnoreCase) OrElse normalizedRequest.Contains("What value", StringComparison.OrdinalIgnoreCase)}"})
    End Function

    ''' <summary>
    ''' No context is registered for this chat id, so the check reads the general instruction text
    ''' only. It confirms the runtime instructions and the discovery agent's catalog prompt both
    ''' carry the rule to fetch underlying definitions when the chat showed just a summary.
    ''' </summary>
    Private Function BuildVoiceFollowupLookupRetrievesUnderlyingDetailsSummary() As String
        Dim runtimeInstructions = ReportBuilderRealtimeVoiceSessionService.BuildRuntimeInstructions("eval-voice-followup-lookup")
        Dim catalogInstructions = ReportBuilderPromptCatalog.ReportDiscoveryVoiceAgent()

        ' underlyingDefinitions requires both sources at once, with different wording in each:
        ' "example definitions" in runtime, "saved-query definitions" in catalog.
        Return String.Join("|", {
            $"runtimeRule={runtimeInstructions.Contains("visible chat only showed a summary or list", StringComparison.OrdinalIgnoreCase)}",
            $"catalogRule={catalogInstructions.Contains("visible chat only showed a summary or list", StringComparison.OrdinalIgnoreCase)}",
            $"underlyingDefinitions={runtimeInstructions.Contains("example definitions", StringComparison.OrdinalIgnoreCase) AndAlso catalogInstructions.Contains("saved-query definitions", StringComparison.OrdinalIgnoreCase)}",
            $"noVisibleSummaryRefusal={runtimeInstructions.Contains("instead of saying the details are not available", StringComparison.OrdinalIgnoreCase)}"})
    End Function

    ''' <summary>
    ''' Calls both guards with one varying input at a time, a differing pair of revisions (2 and 1)
    ''' against a matching pair (2 and 2), plus a False flag with matching revisions. This shows how
    ''' each guard separates stale, current and missing results.
    ''' </summary>
    Private Function BuildVoiceWorkflowResultCurrentGuardSummary() As String
        Dim stalePending = ReportBuilderVoiceWorkflowResultGuards.HasPendingCurrentResult(True, 2L, 1L)
        Dim staleCurrent = ReportBuilderVoiceWorkflowResultGuards.HasCurrentResult(True, 2L, 1L)
        Dim matchingPending = ReportBuilderVoiceWorkflowResultGuards.HasPendingCurrentResult(True, 2L, 2L)
        Dim matchingCurrent = ReportBuilderVoiceWorkflowResultGuards.HasCurrentResult(True, 2L, 2L)
        Dim missingCurrent = ReportBuilderVoiceWorkflowResultGuards.HasCurrentResult(False, 2L, 2L)

        Return String.Join("|", {
            $"stalePending={stalePending}",
            $"staleCurrent={staleCurrent}",
            $"matchingPending={matchingPending}",
            $"matchingCurrent={matchingCurrent}",
            $"missingCurrent={missingCurrent}"})
    End Function

    ''' <summary>
    ''' Returns True only if busy follow-ups queue in arrival order and dispatch one at a time,
    ''' oldest first, once a dispatch handler exists. It also requires that nothing dispatches while
    ''' no handler is registered.
    ''' </summary>
    Private Function VoiceBusyFollowUpQueueFifo() As Boolean
        ' A fresh GUID id keeps the dispatch-registry entry unique to this run.
        Dim chatId = $"eval-voice-busy-followup-{Guid.NewGuid():N}"
        ' The in-flight request revision (7) equals the latest revision (7) and the start time is
        ' now, so the in-flight guard should treat the result as current.
        Dim context = New BuilderChatContext() With {
            .ChatId = chatId,
            .LatestUserRequestRevision = 7L,
            .WorkflowResultInFlight = True,
            .WorkflowResultInFlightUserRequestRevision = 7L,
            .WorkflowResultInFlightStartedAtUtc = DateTime.UtcNow}
        Dim dispatchedPayloads = New List(Of String)()

        Try
            ' A precondition rather than the subject of the test: if the context does not read as
            ' busy, the queue check would prove nothing, so it fails early.
            Dim hasInFlightResult = ReportBuilderVoiceWorkflowResultGuards.HasInFlightCurrentResult(
                context.WorkflowResultInFlight,
                context.WorkflowResultInFlightUserRequestRevision,
                context.LatestUserRequestRevision,
                context.WorkflowResultInFlightStartedAtUtc)
            If Not hasInFlightResult Then
                Return False
            End If

            ' Enqueue returns the queue length after adding, so two enqueues must yield 1 then 2.
            Dim queueCountAfterFirstEnqueue = ReportBuilderVoiceWorkflowQueueService.Enqueue(context, "first-follow-up")
            Dim queueCountAfterSecondEnqueue = ReportBuilderVoiceWorkflowQueueService.Enqueue(context, "second-follow-up")
            ' dispatchedPayloads must still be empty here because no handler that writes to it has
            ' been registered yet.
            If queueCountAfterFirstEnqueue <> 1 OrElse queueCountAfterSecondEnqueue <> 2 OrElse dispatchedPayloads.Count <> 0 Then
                Return False
            End If

            Dim dispatchedWhileBusy As Integer
            ' With no handler registered, TryDispatchNext must return False and leave both items
            ' queued, reporting 2 through its out argument.
            If ReportBuilderVoiceWorkflowQueueService.TryDispatchNext(chatId, context, dispatchedWhileBusy) OrElse dispatchedWhileBusy <> 2 Then
                Return False
            End If

            ' Registers the handler that records each dispatched payload, so later dispatches
            ' become observable in order.
            ReportBuilderVoiceWorkflowDispatchRegistry.Upsert(chatId, Sub(payload) dispatchedPayloads.Add(payload))

            Dim firstDispatch As Integer
            ' The first dispatch must deliver "first-follow-up" and report 1 remaining. The check
            ' expects this even though the context still shows an in-flight result.
            If Not ReportBuilderVoiceWorkflowQueueService.TryDispatchNext(chatId, context, firstDispatch) OrElse firstDispatch <> 1 OrElse dispatchedPayloads.Count <> 1 OrElse Not String.Equals(dispatchedPayloads(0), "first-follow-up", StringComparison.Ordinal) Then
                Return False
            End If

            Dim secondDispatch As Integer
            ' The second dispatch must deliver "second-follow-up" and report 0 remaining, which
            ' proves first-in, first-out order.
            If Not ReportBuilderVoiceWorkflowQueueService.TryDispatchNext(chatId, context, secondDispatch) OrElse secondDispatch <> 0 OrElse dispatchedPayloads.Count <> 2 OrElse Not String.Equals(dispatchedPayloads(1), "second-follow-up", StringComparison.Ordinal) Then
                Return False
            End If

            Dim finalDispatch As Integer
            ' On an empty queue TryDispatchNext must return False and report 0.
            Return Not ReportBuilderVoiceWorkflowQueueService.TryDispatchNext(chatId, context, finalDispatch) AndAlso finalDispatch = 0
        Finally
            ' Always drops the handler, including on early False returns, so the closure over
            ' dispatchedPayloads is not left registered.
            ReportBuilderVoiceWorkflowDispatchRegistry.Remove(chatId)
        End Try
    End Function

    ''' <summary>
    ''' Checks that unbalanced parentheses produce NeedsRepair without the SQL being rewritten. It
    ''' also checks that the structure description points at the exact lines that opened them.
    ''' </summary>
    Private Function SqlStructuralParenthesisLocations() As Boolean
        Dim sql = String.Join(vbCrLf, {
            "SELECT",
            "    CASE",
            "        WHEN (",
            "            (1 + 2) > 0 THEN 1",
            "        ELSE (",
            "            0",
            "    END AS Value"})
        Dim service = New ReportBuilderSqlSafetyService(New ReportBuilderSqlSafetyCallbacks())

        Dim decision = service.Evaluate(
            New ReportBuilderRequestContext() With {.ChatId = "eval-structural-parenthesis-locations"},
            sql,
            "Eval generated SQL.",
            True)
        ' DescribeStructureForEvaluation is shared and works on the text alone, so it needs no
        ' request context.
        Dim summary = ReportBuilderSqlSafetyService.DescribeStructureForEvaluation(sql)

        ' decision.Sql must equal the input exactly, ordinal, meaning the safety pass flags the
        ' problem without changing the query.
        Return decision.Outcome = ReportBuilderSqlSafetyOutcome.NeedsRepair AndAlso
               String.Equals(decision.Sql, sql, StringComparison.Ordinal) AndAlso
               summary.Contains("line 3", StringComparison.OrdinalIgnoreCase) AndAlso
               summary.Contains("line 5", StringComparison.OrdinalIgnoreCase) AndAlso
               summary.Contains("WHEN (", StringComparison.Ordinal) AndAlso
               summary.Contains("ELSE (", StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Drives the pre-apply repair loop with a scripted repair agent. With recoverOnSecondAttempt,
    ''' attempt 1 returns the unchanged invalid SQL and attempt 2 returns valid SQL. Without it,
    ''' both attempts return the unchanged SQL. The result is compared against expected counts and
    ''' the final contract payload.
    ''' </summary>
    Private Function PreApplyRepairNoOpRecovery(recoverOnSecondAttempt As Boolean) As Boolean
        Dim successSql = "SELECT CASE WHEN (1 = 1) THEN 1 ELSE 0 END AS Value"
        ' Differs from successSql only by the missing ")" after "1 = 1", so it fails to compile
        ' while keeping the same shape.
        Dim invalidSql = "SELECT CASE WHEN (1 = 1 THEN 1 ELSE 0 END AS Value"
        Dim chatId = $"eval-preapply-repair-{Guid.NewGuid():N}"
        Dim context = New BuilderChatContext() With {
            .ChatId = chatId,
            .ConnectionName = "Eval",
            .ConversationInstanceId = Guid.NewGuid().ToString("N"),
            .LatestUserRequest = "Build the requested report.",
            .LatestUserRequestRevision = 1L}
        ' Registered so the repair service can find the conversation by chat id. It is removed in
        ' Finally.
        BuilderChatContextRegistry.Upsert(context)

        Try
            ' Counters and the captured payload are closed over by the callbacks below and read
            ' after the repair finishes.
            Dim repairAttemptCount = 0
            Dim validatedRepairCount = 0
            Dim lastContractPayload As ReportBuilderAssistantPayload = Nothing
            Dim requestContext = New ReportBuilderRequestContext() With {
                .ChatId = chatId,
                .ConnectionName = "Eval",
                .EffectiveUserRequest = context.LatestUserRequest,
                .RepairSourceUserRequestRevision = 1L}
            Dim safetyService = New ReportBuilderSqlSafetyService(New ReportBuilderSqlSafetyCallbacks())
            ' Only the Validation part is passed to the repair service. It describes a
            ' database-compile failure that the repair must address.
            Dim validationDecision = New ReportBuilderSqlSafetyDecision() With {
                .Outcome = ReportBuilderSqlSafetyOutcome.NeedsRepair,
                .Provenance = ReportBuilderValidationProvenance.Database,
                .Validation = New ReportBuilderTypeValidationResult() With {
                    .Outcome = ReportBuilderTypeValidationOutcome.Failed,
                    .Provenance = ReportBuilderValidationProvenance.Database,
                    .Summary = "Incorrect syntax near THEN.",
                    .ValidationScope = "database_compile"}}

            Dim callbacks = New ReportBuilderSqlRepairCallbacks() With {
                .BuildContractResponse = Function(payload, answer, effectiveContext)
                                             ' Captures the payload so the no-recovery case can
                                             ' inspect the clarification answer the service built.
                                             lastContractPayload = payload
                                             Return New ReportBuilderContractResponseService(Nothing, Nothing).Build(payload, answer, effectiveContext)
                                         End Function,
                .BuildPreApplyRepairSchemaPromptAsync = Function(repairContext, activeValidation, sql, cancellationToken) Task.FromResult("Eval schema prompt"),
                .RunRepairAgentAsync = Function(repairContext, prompt, cancellationToken)
                                           ' Attempt 1 always returns invalidSql, identical to the
                                           ' SQL being repaired. Only attempt 2 can return
                                           ' successSql, and only when recoverOnSecondAttempt is
                                           ' set.
                                           repairAttemptCount += 1
                                           Return Task.FromResult(New AgentInvocationResult(Of SqlBuilderAgentPayload) With {
                                               .ResponseId = "{}",
                                               .Payload = New SqlBuilderAgentPayload With {
                                                   .Sql = If(recoverOnSecondAttempt AndAlso repairAttemptCount > 1, successSql, invalidSql)}})
                                       End Function,
                .NormalizeSummary = Function(primary, fallback)
                                        ' Blank or whitespace primary falls back to the fallback
                                        ' text, or "" when that is Nothing. Otherwise the primary
                                        ' is trimmed.
                                        If String.IsNullOrWhiteSpace(primary) Then
                                            Return If(fallback, "")
                                        End If

                                        Return primary.Trim()
                                    End Function,
                .BuildValidationIssueDetails = Function(validation) If(validation?.Summary, ""),
                .BuildValidationFailureAnswer = Function(validation) If(validation?.Summary, "Validation failed."),
                .PreserveRepairVdmDateTokens = Function(repairContext, sql) If(sql, ""),
                .PreserveRepairParameterValues = Function(repairContext, sql) If(sql, ""),
                .BuildBlockedSqlPreviewAnswer = Function(fallback) If(fallback, ""),
                .BuildBlockedSqlPreviewExplanation = Function(blockedSummary, fallback) If(Not String.IsNullOrWhiteSpace(blockedSummary), blockedSummary, fallback),
                .BuildAppliedQueryExplanation = Function(repairContext, fallback) If(fallback, ""),
                .BuildQueryResponseExplanationAsync = Function(repairContext, sql, explanation, cancellationToken) Task.FromResult(If(explanation, "")),
                .ValidateRepairedSql = Function(repairContext, proposedSql, effectiveExplanation)
                                           ' Counts how often a proposed repair reaches real
                                           ' validation. A repair identical to the input is
                                           ' expected not to get here.
                                           validatedRepairCount += 1
                                           ' Uses the real safety service so successSql is judged
                                           ' by the same rules as generated SQL.
                                           Return safetyService.Evaluate(repairContext, proposedSql, effectiveExplanation, True)
                                       End Function,
                .BuildSafeQueryResponseAsync = Function(repairContext, sql, answer, explanation, cancellationToken)
                                                   ' Wraps the repaired SQL in a contract response
                                                   ' directly, bypassing BuildContractResponse, so
                                                   ' lastContractPayload stays Nothing on the success
                                                   ' path.
                                                   Return Task.FromResult(New ReportBuilderContractResponseService(Nothing, Nothing).Build(New ReportBuilderAssistantPayload() With {
                                                       .Sql = sql,
                                                       .Answer = answer,
                                                       .Explanation = explanation}, answer, repairContext))
                                               End Function}

            Dim service = New ReportBuilderSqlRepairService(callbacks)
            ' Blocks on the async call because this check is synchronous. The returned response is
            ' discarded and the outcome is judged from the counters and captured payload.
            service.TryRepairInvalidGeneratedSqlAsync(requestContext, invalidSql, "Initial invalid SQL.", "eval-initial", validationDecision.Validation, Threading.CancellationToken.None).GetAwaiter().GetResult()

            ' Recovery case: two agent attempts, and one validation, for the second attempt only.
            ' No contract payload may have been built through BuildContractResponse.
            If recoverOnSecondAttempt Then
                Return repairAttemptCount = 2 AndAlso
                       validatedRepairCount = 1 AndAlso
                       lastContractPayload Is Nothing
            End If

            ' No-recovery case: both attempts return the unchanged SQL, so nothing is validated.
            ' The service must answer with a clarification carrying no SQL and the expected
            ' phrases telling the user the query was kept.
            Return repairAttemptCount = 2 AndAlso
                   validatedRepairCount = 0 AndAlso
                   lastContractPayload IsNot Nothing AndAlso
                   String.IsNullOrWhiteSpace(lastContractPayload.sql) AndAlso
                   String.Equals(lastContractPayload.sqlDisposition, "clarification", StringComparison.OrdinalIgnoreCase) AndAlso
                   lastContractPayload.answer.Contains("current query was not changed", StringComparison.OrdinalIgnoreCase) AndAlso
                   lastContractPayload.answer.Contains("closest grounded example", StringComparison.OrdinalIgnoreCase) AndAlso
                   lastContractPayload.answer.Contains("without starting over", StringComparison.OrdinalIgnoreCase)
        Finally
            ' Always removes the registered context, including when an assertion fails early or
            ' the repair throws.
            BuilderChatContextRegistry.Remove(chatId)
        End Try
    End Function

    ''' <summary>
    ''' Four contexts each change one factor from the voice "explain" case: voice handoff off, a run
    ''' request instead of an explain request, or no current report context. This shows which factor
    ''' decides the fallback to an answer.
    ''' </summary>
    Private Function BuildIntentFailureAnswerFallbackSummary() As String
        Dim voiceContext = New ReportBuilderRequestContext() With {
            .IsVoiceWorkflowHandoff = True,
            .LatestUserMessage = "Explain the finished report calculated field from the current opened report context.",
            .CurrentReportContext = "Finished report context is available."}
        Dim nonVoiceContext = New ReportBuilderRequestContext() With {
            .IsVoiceWorkflowHandoff = False,
            .LatestUserMessage = voiceContext.LatestUserMessage,
            .CurrentReportContext = voiceContext.CurrentReportContext}
        Dim voiceRunContext = New ReportBuilderRequestContext() With {
            .IsVoiceWorkflowHandoff = True,
            .LatestUserMessage = "Run the current report.",
            .CurrentReportContext = voiceContext.CurrentReportContext}
        ' CurrentReportContext is left unset here, unlike the other three contexts.
        Dim emptyContext = New ReportBuilderRequestContext() With {
            .IsVoiceWorkflowHandoff = True,
            .LatestUserMessage = voiceContext.LatestUserMessage}

        Return String.Join("|", {
            $"explainVoice={ReportBuilderOpenAiOrchestrator.ShouldFallbackIntentFailureToAnswer(voiceContext)}",
            $"nonVoice={ReportBuilderOpenAiOrchestrator.ShouldFallbackIntentFailureToAnswer(nonVoiceContext)}",
            $"runVoice={ReportBuilderOpenAiOrchestrator.ShouldFallbackIntentFailureToAnswer(voiceRunContext)}",
            $"noContext={ReportBuilderOpenAiOrchestrator.ShouldFallbackIntentFailureToAnswer(emptyContext)}"})
    End Function

    ''' <summary>
    ''' Compares the run-after-apply decision for example-derived SQL with literal filters against
    ''' SQL that has an unfilled ?CallType? placeholder. The request and context are the same in
    ''' both.
    ''' </summary>
    Private Function BuildExampleDerivedSqlRunAfterApplySummary() As String
        Dim context = New BuilderChatContext() With {
            .LastRetrievedSavedExampleSourceKind = "example_report",
            .LastRetrievedSavedExampleName = "Inbound Call by Hour",
            .LastEffectiveUserRequest = "Please make the change and run the report."}
        Dim runnableSql = "SELECT Agent_ID FROM SQLUser_Call_Logging_Audit WHERE Call_Type = 'NIN' AND Date_Call_Began >= '2016-01-01'"
        Dim parameterPlaceholderSql = "SELECT Agent_ID FROM SQLUser_Call_Logging_Audit WHERE Call_Type = ?CallType?"

        Dim canRunRunnableExample = ToolsChatClient.ShouldRunExampleDerivedSqlAfterApplyForTest(
            context,
            "Modify the selected example and run the report.",
            runnableSql)
        Dim canRunParameterExample = ToolsChatClient.ShouldRunExampleDerivedSqlAfterApplyForTest(
            context,
            "Modify the selected example and run the report.",
            parameterPlaceholderSql)

        ' blockedByParameter holds the raw decision for the placeholder SQL, so True there means
        ' the run would go ahead.
        Return $"runnable={canRunRunnableExample}|blockedByParameter={canRunParameterExample}"
    End Function

    ''' <summary>
    ''' Takes "providerKind|count", resolves that provider's capabilities and applies the preview
    ''' limit to sql. For example, " kindA | 25 " becomes kind "kindA" with count 25, and "kindA"
    ''' alone keeps the default of 10.
    ''' </summary>
    Private Function ApplyPreviewLimit(providerKindAndCount As String, sql As String) As String
        ' Nothing becomes "", which splits into one empty part, so the provider kind is "" and the
        ' count stays 10.
        Dim parts = If(providerKindAndCount, "").Split("|"c).Select(Function(part) part.Trim()).ToList()
        Dim providerKind = If(parts.Count > 0, parts(0), "")
        Dim configuredCount = 10
        If parts.Count > 1 Then
            ' The TryParse result is ignored. A non-numeric count such as "kindA|abc" sets
            ' configuredCount to 0, not 10.
            Integer.TryParse(parts(1), configuredCount)
        End If

        Dim capabilities = ReportBuilderProviderMetadataService.ResolveCapabilities(providerKind)
        ' The final True is passed through unchanged for every provider kind this helper receives.
        Return ReportBuilderOpenAiOrchestrator.ApplyProviderPreviewLimitForCapabilities(sql, configuredCount, capabilities, True)
    End Function

    ''' <summary>
    ''' Builds a knowledge-health report for the given profile and signals. It returns its distinct
    ''' reason codes as a stable, sorted, semicolon-separated string, or "none".
    ''' </summary>
    Private Function BuildHealthIssueCodes(
            profile As ConnectionKnowledgeProfile,
            hasStoredSchemaCatalog As Boolean,
            hasRetrievalIndex As Boolean,
            retrievalEntryCount As Integer,
            missingEmbeddingCount As Integer,
            staleEmbeddingCount As Integer,
            currentSchemaFingerprint As String) As String

        Dim report = New ReportBuilderKnowledgeHealthService().BuildReportForProfile(
            "EvalHealth",
            profile,
            hasStoredSchemaCatalog,
            hasRetrievalIndex,
            retrievalEntryCount,
            missingEmbeddingCount,
            staleEmbeddingCount,
            currentSchemaFingerprint)

        ' A Nothing report or issues list becomes an empty list, which yields "none".
        Dim issues = If(report?.Issues, New List(Of ReportBuilderKnowledgeHealthIssue)())
        ' Null issues and blank codes are skipped and codes are trimmed. Duplicates are removed
        ' ignoring case, keeping the first spelling seen. For example, "b ", "A", "a" gives "A;b".
        Dim reasonCodes = issues.
            Where(Function(issue) issue IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(issue.ReasonCode)).
            Select(Function(issue) issue.ReasonCode.Trim()).
            Distinct(StringComparer.OrdinalIgnoreCase).
            OrderBy(Function(reasonCode) reasonCode, StringComparer.OrdinalIgnoreCase).
            ToList()

        Return If(reasonCodes.Count = 0, "none", String.Join(";", reasonCodes))
    End Function

End Module
