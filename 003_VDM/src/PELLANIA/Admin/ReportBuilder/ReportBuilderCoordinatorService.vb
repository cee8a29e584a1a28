' Runs one eval request as a chat turn through ReportBuilderOpenAiOrchestrator, then reads the
' trace the pipeline recorded as latest for the chat's connection and turns it into a
' ReportBuilderPlan. RunPlanningPhaseAsync finds or registers the BuilderChatContext before the
' model call, and the trace is fetched afterwards by the connection name that context holds.
' BuildPlan takes the SQL from the first fenced block in the reply and copies the trace's
' decisions, reason codes, schema picks and knowledge lanes. RunManifestedAnswerComposerAsync
' builds an answer from the facts it is given, without calling a model.
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Microsoft.Extensions.AI

Namespace PELLANIA.Admin.ReportBuilder

''' <summary>
''' Runs an eval request through the Report Builder and reads the turn's decision back from the
''' trace the pipeline recorded for the connection.
''' </summary>
Public NotInheritable Class ReportBuilderCoordinatorService
    ''' <summary>
    ''' Lazy match stops at the first closing fence, and the "sql" tag is optional and matched in
    ''' any case. For example, "```SQL\nSELECT 1\n```" captures "SELECT 1\n", which BuildPlan trims
    ''' to "SELECT 1".
    ''' </summary>
    Private Shared ReadOnly FencedSqlPattern As New Regex("```(?:sql)?\s*(?<sql>[\s\S]*?)```", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' A blank or "-1" history id starts a new chat; any other id continues that chat. The
    ''' request's model calls and repair attempts are added to its trace.
    ''' </summary>
    Public Async Function RunPlanningPhaseAsync(request As ReportBuilderPhaseRequest) As Task(Of ReportBuilderPlan)
        If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))
        Dim historyId = If(request.HistoryId, "").Trim()
        ' A blank or "-1" id gets "eval-" plus 32 hex digits, new on every call, so each such
        ' request is its own chat.
        Dim chatId = If(historyId = "" OrElse historyId = "-1", "eval-" & Guid.NewGuid().ToString("N"), historyId)

        Dim builderContext As BuilderChatContext = Nothing
        ' A context already registered for a continued chat is reused unchanged, so its connection
        ' name wins over the request's.
        If Not BuilderChatContextRegistry.TryGet(chatId, builderContext) OrElse builderContext Is Nothing Then
            builderContext = New BuilderChatContext With {.ChatId = chatId, .ConnectionName = If(request.Utility?.ConnectionName, ""), .ViewName = "Default"}
            BuilderChatContextRegistry.Upsert(builderContext)
        End If

        ' A missing settings object gives a blank API key rather than an exception here.
        Dim orchestrator As New ReportBuilderOpenAiOrchestrator(If(GlobalVars.VDMSettings?.Bridgit_APIKey, ""))
        ' Only the current user input is sent, as one user message, and the call cannot be
        ' cancelled.
        Dim response = Await orchestrator.GenerateResponseAsync(chatId, {New ChatMessage(ChatRole.User, If(request.UserInput, ""))}, CancellationToken.None).ConfigureAwait(False)

        Dim trace As ReportBuilderTurnTrace = Nothing
        ' The latest trace for the connection is dropped unless its ChatId matches this chat
        ' ignoring case, so a newer turn from another chat on the same connection is never read.
        If Not ReportBuilderTraceDiagnosticsRegistry.TryGetLatest(builderContext.ConnectionName, trace) OrElse
           Not String.Equals(trace?.ChatId, chatId, StringComparison.OrdinalIgnoreCase) Then trace = Nothing
        If trace IsNot Nothing Then
            ' Counts are added to request.Trace, not assigned, so several runs on one request sum.
            ' request.Trace must not be null.
            request.Trace.SemanticModelCallCount += trace.AgentInvocations.Count
            request.Trace.ConditionalRepairCallCount += trace.Repair.AttemptCount
        End If
        ' A null response becomes empty text. Without a matching trace the plan carries only that
        ' text.
        Return BuildPlan(If(response?.Text, ""), trace)
    End Function

    ''' <summary>
    ''' Writes the answer for an approved query from the plan's facts, in a fixed order: what was
    ''' asked, the SQL, the data it returns and the report rule that applies. Adds its own stage
    ''' to agentStages.
    ''' </summary>
    Public Function RunManifestedAnswerComposerAsync(request As ReportBuilderPhaseRequest,
                                                     intent As String,
                                                     reasonCode As String,
                                                     reportMetaData As String,
                                                     data As String,
                                                     sql As String,
                                                     logRule As String,
                                                     priorAnswer As String,
                                                     agentStages As List(Of String)) As Task(Of String)
        ' The stage is recorded before composing. A null list is simply skipped.
        agentStages?.Add("AnswerComposer")
        Dim parts As New List(Of String)
        If Not String.IsNullOrWhiteSpace(priorAnswer) Then parts.Add(priorAnswer.Trim())
        parts.Add($"Request: {If(request?.UserInput, "").Trim()}")
        ' A null reason code still prints its parentheses, e.g. "Intent: Lookup ()".
        If Not String.IsNullOrWhiteSpace(intent) Then parts.Add($"Intent: {intent.Trim()} ({If(reasonCode, "").Trim()})")
        If Not String.IsNullOrWhiteSpace(sql) Then parts.Add("```sql" & vbCrLf & sql.Trim() & vbCrLf & "```")
        If Not String.IsNullOrWhiteSpace(data) Then parts.Add($"Data: {data.Trim()}")
        If Not String.IsNullOrWhiteSpace(logRule) Then parts.Add($"Report rule: {logRule.Trim()}")
        ' Parts are separated by a blank line. For example, UserInput " totals " and sql "SELECT
        ' 1", with the other arguments blank, give "Request: totals", a blank line, then the
        ' fenced SQL. The result is already complete when returned.
        Return Task.FromResult(String.Join(vbCrLf & vbCrLf, parts))
    End Function

    Private Shared Function BuildPlan(chatText As String, trace As ReportBuilderTurnTrace) As ReportBuilderPlan
        Dim plan As New ReportBuilderPlan With {.ChatText = chatText}
        ' Without a trace, Decision, Action, Actions and TraceReasonCodes stay at their defaults.
        If trace Is Nothing Then Return plan

        Dim sqlMatch = FencedSqlPattern.Match(chatText)
        Dim schema = trace.SchemaSelection
        ' Every trace section read below must be non-null. Both ReasonCode and FinalReasonCode
        ' come from FinalDisposition, and RoutingReasonCode takes Routing.QueryAction. Selected
        ' columns are written "TableKey.column", and null tables and searches are skipped.
        Dim decision As New ReportBuilderPlanDecision With {
            .Intent = trace.FinalDisposition.Intent,
            .QueryAction = trace.FinalDisposition.QueryAction,
            .Disposition = trace.FinalDisposition.Disposition,
            .ReasonCode = trace.FinalDisposition.ReasonCode,
            .Answer = chatText,
            .Sql = If(sqlMatch.Success, sqlMatch.Groups("sql").Value.Trim(), ""),
            .ClarificationQuestion = trace.FinalDisposition.ClarificationQuestion,
            .SchemaCoverageGap = schema.CoverageGap,
            .SchemaBudgetProfile = schema.BudgetProfile,
            .KnowledgeRetrievalPlanSchemaRole = trace.KnowledgeRetrievalPlan.SchemaRole,
            .KnowledgeRetrievalPlanDecisionSource = trace.KnowledgeRetrievalPlan.DecisionSource,
            .KnowledgeCoordinationSchemaRole = trace.KnowledgeCoordination.SchemaRole,
            .KnowledgeCoordinationDecisionSource = trace.KnowledgeCoordination.DecisionSource,
            .RoutingReasonCode = trace.Routing.QueryAction,
            .RetrievalReasonCode = trace.Retrieval.ReasonCode,
            .SchemaReasonCode = schema.ReasonCode,
            .PlanningReasonCode = trace.Planning.ReasonCode,
            .SqlGenerationReasonCode = trace.SqlGeneration.ReasonCode,
            .RepairReasonCode = trace.Repair.ReasonCode,
            .PayloadOptimizerReasonCode = trace.PayloadOptimization.ReasonCode,
            .PayloadOptimizerPolicyName = trace.PayloadOptimization.PolicyName,
            .PayloadOptimizerFallbackReason = trace.PayloadOptimization.FallbackReason,
            .FinalReasonCode = trace.FinalDisposition.ReasonCode,
            .SelectedTables = schema.SelectedTables.Where(Function(table) table IsNot Nothing).Select(Function(table) table.TableKey).ToList(),
            .SelectedColumns = schema.SelectedTables.Where(Function(table) table IsNot Nothing).SelectMany(Function(table) table.Columns.Select(Function(column) $"{table.TableKey}.{column}")).ToList(),
            .OmittedTables = schema.OmittedTables.ToList(),
            .OmittedColumns = schema.OmittedColumns.ToList(),
            .KnowledgeLanes = trace.PayloadOptimization.ExpandedLanes.Concat(trace.PayloadOptimization.ProtectedLanes).Distinct(StringComparer.OrdinalIgnoreCase).ToList(),
            .KnowledgeRetrievalPlanSearchLanes = trace.KnowledgeRetrievalPlan.Searches.Where(Function(search) search IsNot Nothing).Select(Function(search) search.Lane).Distinct(StringComparer.OrdinalIgnoreCase).ToList(),
            .SelectedKnowledgeReferences = trace.KnowledgeCoordination.SelectedKnowledgeReferences.ToList()
        }
        plan.Decision = decision
        plan.ClarificationQuestion = decision.ClarificationQuestion
        ' Found SQL outranks a clarification question. A reply with a fenced block is
        ' QueryWithApproval even if a question is set. With no SQL, a blank question gives Answer,
        ' otherwise Clarify.
        plan.Action = If(decision.Sql <> "", ReportBuilderQueryAction.QueryWithApproval,
                         If(String.IsNullOrWhiteSpace(decision.ClarificationQuestion), ReportBuilderQueryAction.Answer, ReportBuilderQueryAction.Clarify))
        ' The eight codes keep this fixed order. Blanks are dropped and case-insensitive
        ' duplicates keep the first, so a schema code "OK" and a final code "ok" yield one "OK".
        plan.TraceReasonCodes = {decision.RoutingReasonCode, decision.RetrievalReasonCode, decision.SchemaReasonCode, decision.PlanningReasonCode,
                                 decision.SqlGenerationReasonCode, decision.RepairReasonCode, decision.PayloadOptimizerReasonCode, decision.FinalReasonCode}.
            Where(Function(code) Not String.IsNullOrWhiteSpace(code)).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        ' Stage names follow invocation order, and repeats are kept.
        plan.Actions = trace.AgentInvocations.Where(Function(item) item IsNot Nothing).Select(Function(item) item.StageName).ToList()
        Return plan
    End Function
End Class

End Namespace
