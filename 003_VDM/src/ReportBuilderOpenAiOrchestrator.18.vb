Imports System.Runtime.CompilerServices
Imports System.Text.Json.Nodes
Imports System.Threading

Partial Friend NotInheritable Class ReportBuilderOpenAiOrchestrator

    Private Async Function InvokeAgentAsync(Of T)(chatId As String,
                                                  agentName As String,
                                                  stage As String,
                                                  model As String,
                                                  bootstrapPrompt As String,
                                                  inputText As String,
                                                  responseFormat As JsonObject,
                                                  cancellationToken As CancellationToken,
                                                  Optional includeHistory As Boolean = False,
                                                  Optional addToHistory As Boolean = False) As Task(Of AgentInvocationResult(Of T))
        ' Each call builds a new invoker from the shared agent client and turn state store.
        Return Await New ReportBuilderAgentInvoker(_dependencies.AgentClient, _dependencies.TurnStateStore) _
            .InvokeAsync(Of T)(chatId,
                               agentName,
                               stage,
                               model,
                               bootstrapPrompt,
                               inputText,
                               responseFormat,
                               cancellationToken,
                               includeHistory,
                               addToHistory) _
            .ConfigureAwait(False)
    End Function

    Private Async Function BuildSuccessfulQuerySummaryAsync(contextObj As ReportBuilderRequestContext,
                                                            effectiveUserRequest As String,
                                                            userMessage As String,
                                                            cancellationToken As CancellationToken) As Task(Of String)
        ' The fallback is the trimmed user message, with null treated as empty. The fixed sentence
        ' is used only when that leaves nothing.
        Dim fallbackSummary As String = If(userMessage, "").Trim()
        If String.IsNullOrWhiteSpace(fallbackSummary) Then
            fallbackSummary = "Applied the requested report query."
        End If

        ' Without a context or an effective request, the agent is not called and only the fallback
        ' is returned.
        If contextObj Is Nothing OrElse String.IsNullOrWhiteSpace(effectiveUserRequest) Then
            Return fallbackSummary
        End If

        ' Any exception from the agent call or the payload handling falls through to the fallback
        ' summary. It is never rethrown to the caller.
        Try
            ReportBuilderStatusRegistry.TrySet(contextObj.ChatId, "Summarizing query changes...")

            ' Unlike the knowledge stages, this call both reads the chat history and adds its turn
            ' to it.
            Dim invocation = Await InvokeAgentAsync(Of AnswerAgentPayload)(contextObj.ChatId,
                                                                          "Query Summary Agent",
                                                                          "query-summary",
                                                                          ResolveStageModel("Query Summary Agent"),
                                                                          BuildQuerySummaryBootstrap(),
                                                                          BuildQuerySummaryInput(contextObj, effectiveUserRequest),
                                                                          BuildAnswerSchema(),
                                                                          cancellationToken,
                                                                          includeHistory:=True,
                                                                          addToHistory:=True).ConfigureAwait(False)

            Dim payload = EnsurePayload(Of AnswerAgentPayload)(invocation.Payload)
            Dim summary As String = NormalizeSummary(payload.answer, payload.explanation)
            ' A blank normalized summary gives the fallback summary instead of an empty string.
            If Not String.IsNullOrWhiteSpace(summary) Then
                Return summary.Trim()
            End If
        Catch
        End Try

        Return fallbackSummary
    End Function

    Private Async Function CoordinateReportKnowledgeAsync(contextObj As ReportBuilderRequestContext,
                                                          intent As IntentAgentPayload,
                                                          intentName As String,
                                                          cancellationToken As CancellationToken) As Task
        If Not ShouldCoordinateReportKnowledge(intent, intentName) Then
            ' This records in the trace that the coordinator was skipped for this route, so a
            ' missing selection is explained rather than silent.
            ReportBuilderTraceCollector.RecordKnowledgeCoordination(contextObj?.Trace, Nothing, "not_applicable", "The resolved workflow does not use the separate Report Knowledge Agent.")
            Return
        End If

        Dim selection As KnowledgeRetrievalSelection = EnsureKnowledgeSelection(contextObj)
        Dim candidateManifest As String = ReportBuilderKnowledgeEvidenceContractService.BuildReportKnowledgeCandidateManifest(selection)
        ' With no candidate manifest, the agent is never invoked and the trace records
        ' "no_candidates".
        If String.IsNullOrWhiteSpace(candidateManifest) Then
            ReportBuilderTraceCollector.RecordKnowledgeCoordination(contextObj?.Trace, Nothing, "no_candidates", "No eligible Example Report or Successful Query candidates were available for coordination.")
            Return
        End If

        ' The prompt lines are joined with CRLF. The empty entry puts a blank line before the
        ' manifest. The final Trim only strips the outer ends.
        Dim inputText As String = String.Join(vbCrLf, New String() {
            $"Latest user message: {TrimForPrompt(contextObj?.LatestUserMessage, 1600)}",
            $"Effective request: {TrimForPrompt(contextObj?.EffectiveUserRequest, 2000)}",
            String.Format("Current route: intent={0}; requestKind={1}; workflowPath={2}; queryAction={3}",
                          If(intentName, ""),
                          If(intent?.requestKind, ""),
                          If(intent?.workflowPath, ""),
                          If(intent?.queryAction, "")),
            "",
            candidateManifest
        }).Trim()

        ReportBuilderStatusRegistry.TrySet(contextObj.ChatId, "Selecting Proven Report Knowledge...")

        Try
            Dim invocation As AgentInvocationResult(Of ReportKnowledgeAgentPayload) =
                Await InvokeAgentAsync(Of ReportKnowledgeAgentPayload)(contextObj.ChatId,
                                                                      "Report Knowledge Agent",
                                                                      "report-knowledge",
                                                                      ResolveStageModel("Intent Agent"),
                                                                      ReportBuilderPromptCatalog.ReportKnowledgeAgent(),
                                                                      inputText,
                                                                      ReportBuilderAgentSchemaFactory.BuildReportKnowledgeSchema(),
                                                                      cancellationToken,
                                                                      includeHistory:=False,
                                                                      addToHistory:=False).ConfigureAwait(False)

            ' A missing payload becomes an empty one, so the filter and role check below still
            ' run.
            Dim payload As ReportKnowledgeAgentPayload = If(invocation?.Payload, New ReportKnowledgeAgentPayload())
            Dim references As List(Of String) = ReportBuilderKnowledgeEvidenceContractService.FilterReportKnowledgeReferences(selection, payload.selectedKnowledgeReferences)

            ' A null knowledgeRole counts as not "none". An explicit "none", in any letter case,
            ' clears the filtered references, so nothing is merged into the intent and the stored
            ' payload carries an empty list.
            If Not String.Equals(If(payload.knowledgeRole, ""), "none", StringComparison.OrdinalIgnoreCase) Then
                For Each reference As String In references
                    ' Merges into the intent's selected examples and skips references already
                    ' present under a case-insensitive match. This requires intent and its
                    ' evidenceSelectedExamples list to be non-null at this point.
                    If Not intent.evidenceSelectedExamples.Contains(reference, StringComparer.OrdinalIgnoreCase) Then
                        intent.evidenceSelectedExamples.Add(reference)
                    End If
                Next
            Else
                references.Clear()
            End If

            ' The payload's own list is replaced with the filtered one, so the stored
            ' coordination, the trace and the log all show the same references that reached the
            ' intent.
            payload.selectedKnowledgeReferences = references
            contextObj.ReportKnowledgeCoordination = payload

            ReportBuilderTraceCollector.RecordKnowledgeCoordination(contextObj.Trace, payload, "openai", "")
            BeltalorChatLogger.LogEvent(contextObj.ChatId,
                                       "reportbuilder.report_knowledge_coordinated",
                                       New With {
                                           .knowledgeRole = payload.knowledgeRole,
                                           .schemaRole = payload.schemaRole,
                                           .selectedKnowledgeReferences = references,
                                           .reason = payload.reason,
                                           .intent = intentName,
                                           .requestKind = intent.requestKind,
                                           .queryAction = intent.queryAction
                                       },
                                       contextObj.ConnectionName,
                                       BeltalorChatType.ReportBuilder.ToString())
        Catch ex As Exception
            ' Any failure is traced as ranked_advisory_fallback and logged, then swallowed.
            ' ReportKnowledgeCoordination is left unassigned unless the failure came after the
            ' assignment.
            ReportBuilderTraceCollector.RecordKnowledgeCoordination(contextObj?.Trace, Nothing, "ranked_advisory_fallback", $"{ex.GetType().Name}: {ex.Message}")
            BeltalorChatLogger.LogEvent(contextObj.ChatId, "reportbuilder.report_knowledge_coordination_failed", New With {
                .exceptionType = ex.GetType().FullName,
                .message = ex.Message
            }, contextObj.ConnectionName, BeltalorChatType.ReportBuilder.ToString())
        End Try
    End Function

    Private Async Function RunReportKnowledgeRetrievalPlanningAsync(contextObj As ReportBuilderRequestContext,
                                                                   cancellationToken As CancellationToken) As Task(Of ReportKnowledgeRetrievalPlanPayload)
        ' This empty payload is what the caller gets on the early exit and on any failure. A
        ' partially built plan is never returned.
        Dim payload As New ReportKnowledgeRetrievalPlanPayload()
        ' A connection name and a latest user message are both required. A missing earlier request
        ' or report context does not stop planning.
        If contextObj Is Nothing OrElse
           String.IsNullOrWhiteSpace(contextObj.ConnectionName) OrElse
           String.IsNullOrWhiteSpace(contextObj.LatestUserMessage) Then
            ReportBuilderTraceCollector.RecordKnowledgeRetrievalPlan(contextObj?.Trace, payload, "not_applicable", "A connection name and latest user message are required before planning knowledge retrieval.")
            Return payload
        End If

        ' The opened-report manifest is inserted without a label. The workflow action and run
        ' target show "none" when no turn envelope or value exists.
        Dim inputText As String = String.Join(vbCrLf, New String() {
            $"Latest user message: {TrimForPrompt(contextObj.LatestUserMessage, 1800)}",
            $"Existing effective request: {TrimForPrompt(contextObj.EffectiveUserRequest, 2200)}",
            $"Prior substantive user request: {TrimForPrompt(contextObj.PriorSubstantiveUserMessage, 1200)}",
            $"Current report or SQL context: {TrimForPrompt(BuildCurrentReportOrSqlContextForKnowledge(contextObj), 2200)}",
            ReportBuilderOpenedReportEvidenceService.BuildManifest(contextObj.OpenedReportEvidenceCatalog),
            $"Structured workflow action: {If(contextObj.TurnEnvelope?.WorkflowAction, "none")}",
            $"Structured run target: {If(contextObj.TurnEnvelope?.RunTarget, "none")}"
        }).Trim()

        ReportBuilderStatusRegistry.TrySet(contextObj.ChatId, "Planning Knowledge Retrieval...")

        Try
            Dim invocation As AgentInvocationResult(Of ReportKnowledgeRetrievalPlanPayload) =
                Await InvokeAgentAsync(Of ReportKnowledgeRetrievalPlanPayload)(contextObj.ChatId,
                                                                              "Report Knowledge Retrieval Agent",
                                                                              "report-knowledge-retrieval",
                                                                              ResolveStageModel("Intent Agent"),
                                                                              ReportBuilderPromptCatalog.ReportKnowledgeRetrievalAgent(),
                                                                              inputText,
                                                                              ReportBuilderAgentSchemaFactory.BuildReportKnowledgeRetrievalPlanSchema(),
                                                                              cancellationToken,
                                                                              includeHistory:=False,
                                                                              addToHistory:=False).ConfigureAwait(False)

            ' The log below enumerates searches and openedReportEvidenceRequests from the
            ' normalized plan, so both must be non-null after normalization.
            Dim normalized As ReportKnowledgeRetrievalPlanPayload = NormalizeReportKnowledgeRetrievalPlan(invocation?.Payload)

            ReportBuilderTraceCollector.RecordKnowledgeRetrievalPlan(contextObj.Trace, normalized, "openai", "")
            BeltalorChatLogger.LogEvent(contextObj.ChatId,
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
                                       BeltalorChatType.ReportBuilder.ToString())
            Return normalized
        Catch ex As Exception
            ' A failure returns the empty default plan, and the trace records that same payload
            ' under ranked_advisory_fallback.
            ReportBuilderTraceCollector.RecordKnowledgeRetrievalPlan(contextObj?.Trace, payload, "ranked_advisory_fallback", $"{ex.GetType().Name}: {ex.Message}")
            BeltalorChatLogger.LogEvent(contextObj.ChatId, "reportbuilder.report_knowledge_retrieval_plan_failed", New With {
                .exceptionType = ex.GetType().FullName,
                .message = ex.Message
            }, contextObj.ConnectionName, BeltalorChatType.ReportBuilder.ToString())
            Return payload
        End Try
    End Function

    Private Async Function CreateSchemaLookupPlanAsync(contextObj As ReportBuilderRequestContext,
                                                       promptBuilder As ReportBuilderSchemaContextService,
                                                       userText As String,
                                                       cancellationToken As CancellationToken) As Task(Of String)
        ' Schema lookup is delegated to a newly created flow service, and its context string is
        ' returned unchanged.
        Return Await CreateSchemaLookupFlowService().BuildLocalSchemaLookupContextAsync(contextObj,
                                                                                       promptBuilder,
                                                                                       userText,
                                                                                       cancellationToken).ConfigureAwait(False)
    End Function

    Private Async Function BuildCurrentSqlRevisionSchemaContextAsync(contextObj As ReportBuilderRequestContext,
                                                                     promptBuilder As ReportBuilderSchemaContextService,
                                                                     schemaContext As ReportBuilderSchemaContextResult,
                                                                     userText As String,
                                                                     cancellationToken As CancellationToken) As Task(Of ReportBuilderSchemaContextResult)
        ' Revising the current SQL passes the existing schema context to the flow service, which
        ' returns the augmented result.
        Return Await CreateSchemaLookupFlowService().AugmentCurrentSqlRevisionSchemaContextAsync(contextObj,
                                                                                               promptBuilder,
                                                                                               schemaContext,
                                                                                               userText,
                                                                                               cancellationToken).ConfigureAwait(False)
    End Function

End Class
