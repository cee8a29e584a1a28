Imports System.Threading
Imports Microsoft.Extensions.AI

Partial Friend NotInheritable Class ReportBuilderOpenAiOrchestrator

    Private _agentInvokerInstance As ReportBuilderAgentInvoker

    ''' <summary>
    ''' Made on first use from the pipeline's agent client and turn-state store, so every stage of
    ''' this orchestrator shares one invoker.
    ''' </summary>
    Private ReadOnly Property _agentInvoker As ReportBuilderAgentInvoker
        Get
            Return LazyInitializer.EnsureInitialized(_agentInvokerInstance,
                Function() New ReportBuilderAgentInvoker(_dependencies?.AgentClient, _dependencies?.TurnStateStore))
        End Get
    End Property

    ''' <summary>Chat log events carry the trimmed connection name, or "" without one.</summary>
    Private Shared Function ResolveLogConnectionName(connectionName As String) As String
        Return If(connectionName, "").Trim()
    End Function

    ''' <summary>
    ''' The knowledge retrieval planner's input: the latest and effective requests, the current
    ''' report or SQL, the opened-report manifest and the structured workflow action.
    ''' </summary>
    Private Shared Function BuildReportKnowledgeRetrievalPlanningInput(context As ReportBuilderRequestContext) As String
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.LatestUserMessage) Then Return ""
        Return String.Join(vbCrLf, New String() {
            $"Latest user message: {TrimForPrompt(context.LatestUserMessage, 1800)}",
            $"Existing effective request: {TrimForPrompt(context.EffectiveUserRequest, 2200)}",
            $"Prior substantive user request: {TrimForPrompt(context.PriorSubstantiveUserMessage, 1200)}",
            $"Current report or SQL context: {TrimForPrompt(BuildCurrentReportOrSqlContextForKnowledge(context), 2200)}",
            ReportBuilderOpenedReportEvidenceService.BuildManifest(context.OpenedReportEvidenceCatalog),
            $"Structured workflow action: {If(context.TurnEnvelope?.WorkflowAction, "none")}",
            $"Structured run target: {If(context.TurnEnvelope?.RunTarget, "none")}"
        }).Trim()
    End Function

    ''' <summary>
    ''' Asks the answer agent to restate a drafted answer from the given facts for the given
    ''' purpose. The draft comes back unchanged when the agent fails or returns nothing.
    ''' </summary>
    Private Async Function TryPolishStructuredAnswerAsync(context As ReportBuilderRequestContext,
                                                          purpose As String,
                                                          factsText As String,
                                                          fallbackAnswer As String,
                                                          cancellationToken As CancellationToken) As Task(Of String)
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) OrElse String.IsNullOrWhiteSpace(factsText) Then Return fallbackAnswer
        Dim input = String.Join(vbCrLf, New String() {
            $"Purpose: {If(purpose, "").Trim()}",
            $"Latest user message: {TrimForPrompt(context.LatestUserMessage, 1800)}",
            "",
            "Facts (use only these; keep every numbered item, name and number exactly as written):",
            factsText.Trim(),
            "",
            "Draft answer to polish:",
            If(fallbackAnswer, "").Trim()
        })
        Try
            Dim invocation = Await InvokeAgentAsync(Of AnswerAgentPayload)(
                context.ChatId,
                "Answer Agent",
                "answer-polish",
                ResolveStageModel("Answer Agent"),
                ReportBuilderPromptCatalog.AnswerAgent(False),
                input,
                BuildAnswerSchema(),
                cancellationToken,
                usePreviousResponse:=False,
                storeResponse:=False).ConfigureAwait(False)
            Dim polished = If(invocation?.Payload?.answer, "").Trim()
            Return If(polished = "", fallbackAnswer, polished)
        Catch ex As OperationCanceledException
            Throw
        Catch
            Return fallbackAnswer
        End Try
    End Function

    ''' <summary>
    ''' The saved-example reply that needs no agent: parameter values given for the saved example
    ''' retrieved last turn. Nothing when the turn is not such a reply.
    ''' </summary>
    Private Async Function TryBuildMechanicalSavedExampleResponseAsync(requestContext As ReportBuilderRequestContext,
                                                                      cancellationToken As CancellationToken) As Task(Of ChatResponse)
        If requestContext Is Nothing Then Return Nothing
        Return Await CreateSavedExampleResponseService().TryBuildRetrievedSavedExampleParameterValueResponseAsync(requestContext, "", cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Plans a schema lookup: a bare /schema command is planned locally, anything else goes to the
    ''' Schema Context Planner Agent. Either plan is normalized against the task request.
    ''' </summary>
    Private NotInheritable Class ReportBuilderSchemaPlanningService
        Friend Shared Async Function BuildRetrievalPlanAsync(context As ReportBuilderRequestContext,
                                                             orchestrator As ReportBuilderOpenAiOrchestrator,
                                                             effectiveTaskRequest As String,
                                                             cancellationToken As CancellationToken) As Task(Of SchemaLookupRetrievalPlanPayload)
            Dim plan As SchemaLookupRetrievalPlanPayload = RequestFocus.TryBuildBareSchemaSlashCommandRetrievalPlan(context)
            If plan Is Nothing AndAlso context IsNot Nothing AndAlso orchestrator IsNot Nothing Then
                ReportBuilderStatusRegistry.TrySet(context.ChatId, "Planning Schema Lookup...")
                Dim invocation = Await orchestrator.InvokeAgentAsync(Of SchemaLookupRetrievalPlanPayload)(
                    context.ChatId,
                    "Schema Context Planner Agent",
                    "schema-context-planner",
                    ResolveStageModel("Schema Context Planner Agent"),
                    BuildSchemaLookupRetrievalPlanBootstrap(),
                    BuildSchemaLookupRetrievalPlanInput(context, effectiveTaskRequest),
                    BuildSchemaLookupRetrievalPlanSchema(),
                    cancellationToken,
                    usePreviousResponse:=False,
                    storeResponse:=False).ConfigureAwait(False)
                plan = invocation?.Payload
            End If
            plan = If(plan, New SchemaLookupRetrievalPlanPayload())
            NormalizeSchemaLookupRetrievalPlan(plan, effectiveTaskRequest)
            Return plan
        End Function
    End Class

    ''' <summary>
    ''' The SQL repair service wired to this orchestrator, using the pipeline's schema lookup
    ''' coordinator for the fresh lookup a repair runs first.
    ''' </summary>
    Private Function CreateSqlRepairService() As ReportBuilderSqlRepairService
        Return New ReportBuilderSqlRepairService(BuildSqlRepairCallbacks(_dependencies.SchemaLookupCoordinator))
    End Function

    ''' <summary>
    ''' The repair agent's instructions: the SQL Repair Agent prompt, then each non-blank part in
    ''' order - status, what to repair, the failed SQL, validation details, earlier repair notes,
    ''' the schema lookup summary, the schema context and its guidance - and the request's own
    ''' repair input.
    ''' </summary>
    Private Shared Function BuildRepairPrompt(context As ReportBuilderRequestContext,
                                              failedSql As String,
                                              repairInstruction As String,
                                              status As String,
                                              schemaLookupSummary As String,
                                              validationDetails As String,
                                              repairNotes As String,
                                              schemaContextPayload As String,
                                              schemaContextGuidance As String) As String
        Dim parts As New List(Of String) From {ReportBuilderPromptCatalog.SqlRepairAgent()}
        Dim add = Sub(title As String, value As String)
                      If Not String.IsNullOrWhiteSpace(value) Then parts.Add(If(title = "", value.Trim(), title & ":" & vbCrLf & value.Trim()))
                  End Sub
        add("", status)
        add("", repairInstruction)
        add("Failed SQL", failedSql)
        add("Validation details", validationDetails)
        add("Earlier repair notes", repairNotes)
        add("Schema lookup", schemaLookupSummary)
        add("Schema context", schemaContextPayload)
        add("Schema guidance", schemaContextGuidance)
        If context IsNot Nothing Then add("", AgentInputs.BuildRepairInput(context, ""))
        Return String.Join(vbCrLf & vbCrLf, parts)
    End Function

End Class
