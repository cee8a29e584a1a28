' Drives one evaluation case end to end. It builds a phase request, awaits the coordinator's
' planning phase and copies the plan's decision into an observed record. For a QueryWithApproval
' plan it also generates report data from the SQL, extracts a rule and awaits a composed answer;
' for any other action it takes the plan's chat text and clarification. It then reads model-call
' counts from the shared request's Trace, records planning time, appends fixed stage names and
' returns the evaluator's verdict.
Namespace PELLANIA.Admin.ReportBuilder

Public NotInheritable Class ReportBuilderEvalRunner
    Private Const MANIFEST_SECTION_LIMIT As Integer = 120000
    Private Const MANIFEST_RULE_LIMIT As Integer = 12000
    Private Const MANIFEST_MAX_RETRIEVAL_CARDS As Integer = 8
    Private Const MANIFEST_MAX_CAPABILITY_LINES As Integer = 14

    ''' <summary>
    ''' Both collaborators are fixed at construction, and the constructor rejects Nothing for
    ''' either.
    ''' </summary>
    Private ReadOnly _coordinator As ReportBuilderCoordinatorService
    Private ReadOnly _utilities As ReportBuilderPhase1Utilities

    ''' <summary>
    ''' Convenience constructor that creates new default collaborators.
    ''' </summary>
    Public Sub New()
        Me.New(New ReportBuilderCoordinatorService, New ReportBuilderPhase1Utilities)
    End Sub

    Public Sub New(ByVal coordinator As ReportBuilderCoordinatorService, ByVal utilities As ReportBuilderPhase1Utilities)
        If coordinator Is Nothing Then Throw New ArgumentNullException(NameOf(coordinator))
        If utilities Is Nothing Then Throw New ArgumentNullException(NameOf(utilities))

        _coordinator = coordinator
        _utilities = utilities
    End Sub

    ''' <summary>
    ''' Throws on a Nothing case. Utility must be non-Nothing because its ReportMetaData is read on
    ''' every path.
    ''' </summary>
    Public Async Function RunAsync(ByVal evalCaseArg As ReportBuilderEvalCase, vendor As String, utility As DxAIChatUtility.ReportQueryDesignerUtility, modelers As Chat.ChatVendorModelItem, isAdmin As Boolean) As Task(Of ReportBuilderEvalResult)
        If evalCaseArg Is Nothing Then Throw New ArgumentNullException(NameOf(evalCaseArg))

        ' HasPendingClarification is always False here.
        Dim request = New ReportBuilderPhaseRequest() With {
            .HistoryId = If(String.IsNullOrWhiteSpace(evalCaseArg.HistoryId), "-1", evalCaseArg.HistoryId),
            .Vendor = vendor,
            .Utility = utility,
            .Modelers = modelers,
            .UserInput = evalCaseArg.Question,
            .Options = CreateOptions(evalCaseArg.Options),
            .IsAdmin = isAdmin,
            .HasPendingClarification = False
        }
        Dim observed = New ReportBuilderEvalObserved
        ' Timing wraps only the planning call.
        Dim sw = Stopwatch.StartNew()
        Dim plan = Await _coordinator.RunPlanningPhaseAsync(request)
        sw.Stop()
        Dim data As String
        Dim logRule As String

        ' Copies the plan into observed first, so that Sql and RoutingReasonCode are set before
        ' data generation and rule extraction use them.
        CaptureObservedDecisionFields(observed, plan)

        If plan.Action = ReportBuilderQueryAction.QueryWithApproval Then
            data = _utilities.GenerateReportData(observed.Sql)
            logRule = _utilities.ExtractReportRule(utility.ReportMetaData, observed.Sql, observed.RoutingReasonCode)

            ' Copies the plan again. This resets every decision field and refills every list from
            ' the plan before the query-path overrides below.
            CaptureObservedDecisionFields(observed, plan)
            ' Only on this path does ReasonCode become the retrieval reason code. On the other
            ' path it keeps the decision's ReasonCode.
            observed.ReasonCode = observed.RetrievalReasonCode
            observed.FinalSql = observed.Sql
            ' Passes the AgentStages list itself, so any stages the composer adds come before the
            ' names AgentAnswerManifest appends.
            observed.Answer = Await _coordinator.RunManifestedAnswerComposerAsync(request, observed.Intent, observed.ReasonCode, utility.ReportMetaData, data, observed.Sql, logRule, "", observed.AgentStages)
        Else
            ' Replaces the decision's Answer and ClarificationQuestion with the plan-level values.
            observed.Answer = plan.ChatText
            observed.ClarificationQuestion = plan.ClarificationQuestion
        End If

        ' Read after every awaited coordinator call, so the counts reflect whatever the
        ' coordinator recorded on this request's Trace.
        observed.SemanticModelCallCount = request.Trace.SemanticModelCallCount
        observed.ConditionalRepairCallCount = request.Trace.ConditionalRepairCallCount
        observed.ModelElapsedMilliseconds = sw.ElapsedMilliseconds
        AgentAnswerManifest(observed.AgentStages, utility.ReportMetaData)
        Return ReportBuilderEvalEvaluator.Evaluate(evalCaseArg, observed)
    End Function

    ''' <summary>
    ''' A Nothing argument yields AllowDataScan=False, AllowModelCuration=False and MaxRepairs=1.
    ''' Otherwise all three values are copied as they are.
    ''' </summary>
    Private Shared Function CreateOptions(ByVal optionsArg As ReportBuilderEvalOptions) As ReportBuilderPhaseOptions
        Return New ReportBuilderPhaseOptions() With {
            .AllowDataScan = optionsArg IsNot Nothing AndAlso optionsArg.AllowDataScan,
            .AllowModelCuration = optionsArg IsNot Nothing AndAlso optionsArg.AllowModelCuration,
            .MaxRepairs = If(optionsArg Is Nothing, 1, optionsArg.MaxRepairs)
        }
    End Function

    ''' <summary>
    ''' Returns silently if either argument is Nothing. Scalar fields are copied only when Decision
    ''' exists; otherwise they keep earlier values ("" on the first call). TraceReasonCodes and
    ''' Actions are refilled whether or not Decision exists.
    ''' </summary>
    Private Shared Sub CaptureObservedDecisionFields(ByVal observed As ReportBuilderEvalObserved, ByVal plan As ReportBuilderPlan)
        If observed Is Nothing Then Return
        If plan Is Nothing Then Return

        If plan.Decision IsNot Nothing Then
            observed.Intent = plan.Decision.Intent
            observed.QueryAction = plan.Decision.QueryAction
            observed.Disposition = plan.Decision.Disposition
            observed.ReasonCode = plan.Decision.ReasonCode
            observed.Answer = plan.Decision.Answer
            observed.Sql = plan.Decision.Sql
            observed.ClarificationQuestion = plan.Decision.ClarificationQuestion
            observed.SchemaCoverageGap = plan.Decision.SchemaCoverageGap
            observed.SchemaBudgetProfile = plan.Decision.SchemaBudgetProfile
            observed.KnowledgeRetrievalPlanSchemaRole = plan.Decision.KnowledgeRetrievalPlanSchemaRole
            observed.KnowledgeRetrievalPlanDecisionSource = plan.Decision.KnowledgeRetrievalPlanDecisionSource
            observed.KnowledgeCoordinationSchemaRole = plan.Decision.KnowledgeCoordinationSchemaRole
            observed.KnowledgeCoordinationDecisionSource = plan.Decision.KnowledgeCoordinationDecisionSource
            observed.RoutingReasonCode = plan.Decision.RoutingReasonCode
            observed.RetrievalReasonCode = plan.Decision.RetrievalReasonCode
            observed.SchemaReasonCode = plan.Decision.SchemaReasonCode
            observed.PlanningReasonCode = plan.Decision.PlanningReasonCode
            observed.SqlGenerationReasonCode = plan.Decision.SqlGenerationReasonCode
            observed.RepairReasonCode = plan.Decision.RepairReasonCode
            observed.PayloadOptimizerReasonCode = plan.Decision.PayloadOptimizerReasonCode
            observed.PayloadOptimizerPolicyName = plan.Decision.PayloadOptimizerPolicyName
            observed.PayloadOptimizerFallbackReason = plan.Decision.PayloadOptimizerFallbackReason
            observed.FinalReasonCode = plan.Decision.FinalReasonCode
            CopyValues(observed.SelectedTables, plan.Decision.SelectedTables)
            CopyValues(observed.SelectedColumns, plan.Decision.SelectedColumns)
            CopyValues(observed.OmittedTables, plan.Decision.OmittedTables)
            CopyValues(observed.OmittedColumns, plan.Decision.OmittedColumns)
            CopyValues(observed.KnowledgeLanes, plan.Decision.KnowledgeLanes)
            CopyValues(observed.KnowledgeRetrievalPlanSearchLanes, plan.Decision.KnowledgeRetrievalPlanSearchLanes)
            CopyValues(observed.SelectedKnowledgeReferences, plan.Decision.SelectedKnowledgeReferences)
        End If

        CopyValues(observed.TraceReasonCodes, plan.TraceReasonCodes)
        CopyValues(observed.Actions, plan.Actions)
    End Sub

    ''' <summary>
    ''' Clears the target, then appends the non-Nothing items in source order and keeps duplicates.
    ''' For example, {"a", Nothing, "a"} becomes {"a", "a"}. A Nothing source leaves the target
    ''' empty.
    ''' </summary>
    Private Shared Sub CopyValues(ByVal target As List(Of String), ByVal source As IEnumerable(Of String))
        If target Is Nothing Then Return
        target.Clear()
        If source Is Nothing Then Return
        target.AddRange(source.Where(Function(value) value IsNot Nothing))
    End Sub

    ''' <summary>
    ''' Appends fifteen stage names in a fixed order on both branches. It does not check for
    ''' duplicates, so names already added by the composer can appear twice.
    ''' </summary>
    Private Shared Sub AgentAnswerManifest(agents As List(Of String), reportMetaData As String)
        agents.Add("Source")
        agents.Add("Section")
        agents.Add("BusinessRule")
        agents.Add("CapabilityPosture")
        agents.Add("RoutingReasonCode")
        agents.Add("RetrievalReasonCode")
        agents.Add("SchemaReasonCode")
        agents.Add("PlanningReasonCode")
        agents.Add("SchemaIntent")
        agents.Add("SupportingEntityExpansion")
        agents.Add("JoinSelection")
        agents.Add("ConstraintSelection")
        agents.Add("SqlGenerationReasonCode")
        agents.Add("ValidatorRepair")
        agents.Add("Approval")
    End Sub

End Class

End Namespace
