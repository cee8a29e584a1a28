' Runs the planning-stage agent calls of the report builder orchestrator. The query summary step
' asks a summary agent to describe the applied query changes. It falls back to the user's own
' message, or a fixed sentence, when the context is missing, the agent call throws, or the summary
' comes back blank. The knowledge retrieval step packs the latest message, earlier requests, the
' current report or SQL context and the opened-report evidence manifest into one prompt, then asks
' a separate agent for a search plan. It records that plan in the trace and chat log and returns
' an empty plan on any failure. The two schema methods pass their arguments straight to the
' service returned by CreateSchemaLookupFlowService.
Imports System.Runtime.CompilerServices
Imports System.Text.Json.Nodes
Imports System.Threading

Partial Friend NotInheritable Class ReportBuilderOpenAiOrchestrator

    ''' <summary>
    ''' Returns a user-facing summary of a query change and never an empty string.
    ''' </summary>
    Private Async Function BuildSuccessfulQuerySummaryAsync(contextObj As ReportBuilderRequestContext,
                                                            effectiveUserRequest As String,
                                                            userMessage As String,
                                                            cancellationToken As CancellationToken) As Task(Of String)
        ' The fallback is computed before any other work so every exit has a value; a Nothing
        ' message becomes "", and a message such as "   " trims to blank and is replaced by the
        ' fixed sentence.
        Dim fallbackSummary As String = If(userMessage, "").Trim()
        If String.IsNullOrWhiteSpace(fallbackSummary) Then
            fallbackSummary = "Applied the requested report query."
        End If

        ' Without a context or an effective request, no status is posted and no agent is invoked.
        If contextObj Is Nothing OrElse String.IsNullOrWhiteSpace(effectiveUserRequest) Then
            Return fallbackSummary
        End If

        Try
            ReportBuilderStatusRegistry.TrySet(contextObj.ChatId, "Summarizing query changes...")

            ' Unlike retrieval planning, this call passes True for both usePreviousResponse and
            ' storeResponse, and resolves its model under its own stage name.
            Dim invocation = Await InvokeAgentAsync(Of AnswerAgentPayload)(contextObj.ChatId,
                                                                          "Query Summary Agent",
                                                                          "query-summary",
                                                                          ResolveStageModel("Query Summary Agent"),
                                                                          BuildQuerySummaryBootstrap(),
                                                                          BuildQuerySummaryInput(contextObj, effectiveUserRequest),
                                                                          BuildAnswerSchema(),
                                                                          cancellationToken,
                                                                          usePreviousResponse:=True,
                                                                          storeResponse:=True).ConfigureAwait(False)

            Dim payload = EnsurePayload(Of AnswerAgentPayload)(invocation.Payload)
            ' NormalizeSummary merges the answer and explanation fields; a blank merge falls
            ' through to the fallback instead of returning whitespace.
            Dim summary As String = NormalizeSummary(payload.answer, payload.explanation)
            If Not String.IsNullOrWhiteSpace(summary) Then
                Return summary.Trim()
            End If
        Catch
        End Try

        ' Reached after a blank summary and after any exception, which the untyped Catch swallows,
        ' so a cancellation also yields the fallback instead of propagating.
        Return fallbackSummary
    End Function

    ''' <summary>
    ''' Produces a knowledge search plan, which is either the normalized agent output or an empty
    ''' payload.
    ''' </summary>
    Private Async Function RunReportKnowledgeRetrievalPlanningAsync(contextObj As ReportBuilderRequestContext,
                                                                   cancellationToken As CancellationToken) As Task(Of ReportKnowledgeRetrievalPlanPayload)
        ' This empty payload is the result for both the not-applicable path and the failure path,
        ' so callers always receive a non-null plan.
        Dim payload As New ReportKnowledgeRetrievalPlanPayload()
        If contextObj Is Nothing OrElse
           String.IsNullOrWhiteSpace(contextObj.ConnectionName) OrElse
           String.IsNullOrWhiteSpace(contextObj.LatestUserMessage) Then
            ' The null-conditional is needed here because this branch also runs when contextObj
            ' itself is Nothing.
            ReportBuilderTraceCollector.RecordKnowledgeRetrievalPlan(contextObj?.Trace, payload, "not_applicable", "A connection name and latest user message are required before planning knowledge retrieval.")
            Return payload
        End If

        ' Each free-text part is capped by TrimForPrompt: 1800 characters for the latest message,
        ' 2200 for the effective request and for the report or SQL context, and 1200 for the prior
        ' request. The evidence manifest is added uncapped, and a missing turn envelope value
        ' reads "none".
        Dim inputText As String = String.Join(vbCrLf, New String() {
            $"Latest user message: {TrimForPrompt(contextObj.LatestUserMessage, 1800)}",
            $"Existing effective request: {TrimForPrompt(contextObj.EffectiveUserRequest, 2200)}",
            $"Prior substantive user request: {TrimForPrompt(contextObj.PriorSubstantiveUserMessage, 1200)}",
            $"Current report or SQL context: {TrimForPrompt(BuildCurrentReportOrSqlContextForKnowledge(contextObj), 2200)}",
            ReportBuilderOpenedReportEvidenceService.BuildManifest(contextObj.OpenedReportEvidenceCatalog),
            $"Structured workflow action: {If(contextObj.TurnEnvelope?.WorkflowAction, "none")}",
            $"Structured run target: {If(contextObj.TurnEnvelope?.RunTarget, "none")}"
        }).Trim()

        ' The status is posted before the Try, so it is still shown when planning then fails.
        ReportBuilderStatusRegistry.TrySet(contextObj.ChatId, "Planning Knowledge Retrieval...")

        Try
            ' The model comes from the "Intent Agent" stage setting, and both response flags are
            ' False.
            Dim invocation As AgentInvocationResult(Of ReportKnowledgeRetrievalPlanPayload) =
                Await InvokeAgentAsync(Of ReportKnowledgeRetrievalPlanPayload)(contextObj.ChatId,
                                                                              "Report Knowledge Retrieval Agent",
                                                                              "report-knowledge-retrieval",
                                                                              ResolveStageModel("Intent Agent"),
                                                                              ReportBuilderPromptCatalog.ReportKnowledgeRetrievalAgent(),
                                                                              inputText,
                                                                              ReportBuilderAgentSchemaFactory.BuildReportKnowledgeRetrievalPlanSchema(),
                                                                              cancellationToken,
                                                                              usePreviousResponse:=False,
                                                                              storeResponse:=False).ConfigureAwait(False)

            ' The null-conditional lets a Nothing invocation reach normalization instead of
            ' throwing here.
            Dim normalized As ReportKnowledgeRetrievalPlanPayload = NormalizeReportKnowledgeRetrievalPlan(invocation?.Payload)

            ReportBuilderTraceCollector.RecordKnowledgeRetrievalPlan(contextObj.Trace, normalized, "openai", "")
            ' Select on searches and openedReportEvidenceRequests would throw if either list were
            ' Nothing; that exception would land in the Catch below and turn a planned result into
            ' the empty fallback.
            BridgitChatLogger.LogEvent(contextObj.ChatId,
                                       "reportbuilder.report_knowledge_retrieval_planned",
                                       New With {
                                           .searches = normalized.searches.Select(Function(search) New With {
                                                .lane = search.lane,
                                                .searchText = search.searchText,
                                                .requiredConcepts = search.requiredConcepts,
                                                .purpose = search.purpose
                                            }).ToList(),
                                           .openedReportEvidenceRequests = normalized.openedReportEvidenceRequests.Select(Function(item) New With {
                                                .section = item.section,
                                                .exactReferences = item.exactReferences,
                                                .purpose = item.purpose
                                            }).ToList(),
                                           .schemaRole = normalized.schemaRole,
                                           .reason = normalized.reason
                                       },
                                       contextObj.ConnectionName,
                                       BridgitChatType.ReportBuilder.ToString())
            Return normalized
        Catch ex As Exception
            ' Failures are traced as "ranked_advisory_fallback" with the exception type name and
            ' message, and cancellation is caught here as well.
            ReportBuilderTraceCollector.RecordKnowledgeRetrievalPlan(contextObj?.Trace, payload, "ranked_advisory_fallback", $"{ex.GetType().Name}: {ex.Message}")
            ' contextObj is dereferenced directly here; only exceptions raised after the
            ' early-return check above can reach this block, so it is non-null.
            BridgitChatLogger.LogEvent(contextObj.ChatId, "reportbuilder.report_knowledge_retrieval_plan_failed", New With {
                .exceptionType = ex.GetType().FullName,
                .message = ex.Message
            }, contextObj.ConnectionName, BridgitChatType.ReportBuilder.ToString())
            Return payload
        End Try
    End Function

    ''' <summary>
    ''' Builds the schema lookup context text locally through the flow service, adding no logic of
    ''' its own.
    ''' </summary>
    Private Async Function CreateSchemaLookupPlanAsync(contextObj As ReportBuilderRequestContext,
                                                       promptBuilder As ReportBuilderSchemaContextService,
                                                       userText As String,
                                                       cancellationToken As CancellationToken) As Task(Of String)
        Return Await CreateSchemaLookupFlowService().BuildLocalSchemaLookupContextAsync(contextObj,
                                                                                       promptBuilder,
                                                                                       userText,
                                                                                       cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Lets the flow service extend an existing schema context for a revision of the current SQL,
    ''' returning its result unchanged.
    ''' </summary>
    Private Async Function BuildCurrentSqlRevisionSchemaContextAsync(contextObj As ReportBuilderRequestContext,
                                                                     promptBuilder As ReportBuilderSchemaContextService,
                                                                     schemaContext As ReportBuilderSchemaContextResult,
                                                                     userText As String,
                                                                     cancellationToken As CancellationToken) As Task(Of ReportBuilderSchemaContextResult)
        Return Await CreateSchemaLookupFlowService().AugmentCurrentSqlRevisionSchemaContextAsync(contextObj,
                                                                                               promptBuilder,
                                                                                               schemaContext,
                                                                                               userText,
                                                                                               cancellationToken).ConfigureAwait(False)
    End Function

End Class
