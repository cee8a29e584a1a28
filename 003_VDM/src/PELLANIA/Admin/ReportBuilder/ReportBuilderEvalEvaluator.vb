' Compares one observed run with its case's expectations through three helpers and two call-count
' limits. Every mismatch is collected as a readable line instead of stopping at the first one, and
' the case passes only when that list ends empty. The order of the checks below fixes the order of
' the failure messages. An absent Expected is replaced by a fresh ReportBuilderEvalExpected, so
' the limits then come from that class's defaults.
Namespace PELLANIA.Admin.ReportBuilder

''' <summary>
''' Scores one observed run against its case: a blank expected value or an empty list is not
''' checked; values compare ignoring case and padding; "must contain" texts are searched ignoring
''' case; "must include" lists need every expected item among the observed ones.
''' </summary>
Public NotInheritable Class ReportBuilderEvalEvaluator
    ''' <summary>
    ''' Only shared members are used, and the private constructor stops instances.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function Evaluate(evalCase As ReportBuilderEvalCase, observed As ReportBuilderEvalObserved) As ReportBuilderEvalResult
        If evalCase Is Nothing Then Throw New ArgumentNullException(NameOf(evalCase))
        If observed Is Nothing Then Throw New ArgumentNullException(NameOf(observed))
        ' Without expectations every text and list check is skipped, leaving only the call-count
        ' limits.
        Dim expected = If(evalCase.Expected, New ReportBuilderEvalExpected)
        Dim failures As New List(Of String)

        ' The expected Action is compared against the observed QueryAction, not a field named
        ' Action.
        CheckEqual(failures, "Action", expected.Action, observed.QueryAction)
        CheckEqual(failures, "Disposition", expected.Disposition, observed.Disposition)
        CheckEqual(failures, "ReasonCode", expected.ReasonCode, observed.ReasonCode)
        CheckEqual(failures, "SchemaCoverageGap", expected.SchemaCoverageGap, observed.SchemaCoverageGap)
        CheckEqual(failures, "SchemaBudgetProfile", expected.SchemaBudgetProfile, observed.SchemaBudgetProfile)
        CheckEqual(failures, "KnowledgeRetrievalPlanSchemaRole", expected.KnowledgeRetrievalPlanSchemaRole, observed.KnowledgeRetrievalPlanSchemaRole)
        CheckEqual(failures, "KnowledgeRetrievalPlanDecisionSource", expected.KnowledgeRetrievalPlanDecisionSource, observed.KnowledgeRetrievalPlanDecisionSource)
        CheckEqual(failures, "KnowledgeCoordinationRole", expected.KnowledgeCoordinationRole, observed.KnowledgeCoordinationRole)
        CheckEqual(failures, "KnowledgeCoordinationSchemaRole", expected.KnowledgeCoordinationSchemaRole, observed.KnowledgeCoordinationSchemaRole)
        CheckEqual(failures, "KnowledgeCoordinationDecisionSource", expected.KnowledgeCoordinationDecisionSource, observed.KnowledgeCoordinationDecisionSource)
        CheckEqual(failures, "RoutingReasonCode", expected.RoutingReasonCode, observed.RoutingReasonCode)
        CheckEqual(failures, "RetrievalReasonCode", expected.RetrievalReasonCode, observed.RetrievalReasonCode)
        CheckEqual(failures, "SchemaReasonCode", expected.SchemaReasonCode, observed.SchemaReasonCode)
        CheckEqual(failures, "PlanningReasonCode", expected.PlanningReasonCode, observed.PlanningReasonCode)
        CheckEqual(failures, "SqlGenerationReasonCode", expected.SqlGenerationReasonCode, observed.SqlGenerationReasonCode)
        CheckEqual(failures, "RepairReasonCode", expected.RepairReasonCode, observed.RepairReasonCode)
        CheckEqual(failures, "PayloadOptimizerReasonCode", expected.PayloadOptimizerReasonCode, observed.PayloadOptimizerReasonCode)
        CheckEqual(failures, "PayloadOptimizerPolicyName", expected.PayloadOptimizerPolicyName, observed.PayloadOptimizerPolicyName)
        CheckEqual(failures, "PayloadOptimizerFallbackReason", expected.PayloadOptimizerFallbackReason, observed.PayloadOptimizerFallbackReason)
        CheckEqual(failures, "FinalReasonCode", expected.FinalReasonCode, observed.FinalReasonCode)

        ' Each listed text must appear somewhere in the observed value. Partial matches count.
        CheckContains(failures, "Answer", expected.AnswerMustContain, observed.Answer)
        CheckContains(failures, "Sql", expected.SqlMustContain, observed.Sql)
        CheckContains(failures, "ClarificationQuestion", expected.ClarificationMustContain, observed.ClarificationQuestion)
        CheckContains(failures, "FinalSql", expected.FinalSqlMustContain, observed.FinalSql)

        ' List checks only demand presence, so extra observed items never fail a case.
        CheckIncludes(failures, "SelectedTables", expected.SelectedTablesMustInclude, observed.SelectedTables)
        CheckIncludes(failures, "SelectedColumns", expected.SelectedColumnsMustInclude, observed.SelectedColumns)
        CheckIncludes(failures, "OmittedTables", expected.OmittedTablesMustInclude, observed.OmittedTables)
        CheckIncludes(failures, "KnowledgeLanes", expected.KnowledgeLanesMustInclude, observed.KnowledgeLanes)
        CheckIncludes(failures, "KnowledgeRetrievalPlanSearchLanes", expected.KnowledgeRetrievalPlanSearchLanesMustInclude, observed.KnowledgeRetrievalPlanSearchLanes)
        CheckIncludes(failures, "SelectedKnowledgeReferences", expected.SelectedKnowledgeReferencesMustInclude, observed.SelectedKnowledgeReferences)
        CheckIncludes(failures, "TraceReasonCodes", expected.TraceReasonCodesMustInclude, observed.TraceReasonCodes)
        CheckIncludes(failures, "Actions", expected.ActionsMustInclude, observed.Actions)

        ' A limit of 0 means the run may make no such calls at all.
        If observed.SemanticModelCallCount > expected.MaxSemanticModelCalls Then
            ' Reads, for example, "SemanticModelCallCount: 3 > 2".
            failures.Add($"SemanticModelCallCount: {observed.SemanticModelCallCount} > {expected.MaxSemanticModelCalls}")
        End If
        ' Checked independently of the semantic-call limit, so both can fail in one run.
        If observed.ConditionalRepairCallCount > expected.MaxConditionalRepairCalls Then
            failures.Add($"ConditionalRepairCallCount: {observed.ConditionalRepairCallCount} > {expected.MaxConditionalRepairCalls}")
        End If

        ' Observed is returned with the result so a report can show what the run actually
        ' produced.
        Return New ReportBuilderEvalResult With {
            .CaseName = If(evalCase.Name, ""),
            .Passed = failures.Count = 0,
            .Failures = failures,
            .Observed = observed
        }
    End Function

    ''' <summary>
    ''' A blank expectation means unchecked. A null actual compares as "". For example, expected "
    ''' Clarify " passes for "clarify", and a null actual fails with "expected 'Clarify', got ''".
    ''' </summary>
    Private Shared Sub CheckEqual(failures As List(Of String), name As String, expected As String, actual As String)
        If String.IsNullOrWhiteSpace(expected) Then Return
        If Not String.Equals(expected.Trim(), If(actual, "").Trim(), StringComparison.OrdinalIgnoreCase) Then
            failures.Add($"{name}: expected '{expected.Trim()}', got '{If(actual, "").Trim()}'")
        End If
    End Sub

    ''' <summary>
    ''' A null list checks nothing. Each non-blank text is trimmed and searched in the untrimmed
    ''' actual, e.g. "select" is found in "SELECT 1". A null actual fails every text.
    ''' </summary>
    Private Shared Sub CheckContains(failures As List(Of String), name As String, expected As IEnumerable(Of String), actual As String)
        For Each text As String In If(expected, Enumerable.Empty(Of String)()).Where(Function(value) Not String.IsNullOrWhiteSpace(value))
            If If(actual, "").IndexOf(text.Trim(), StringComparison.OrdinalIgnoreCase) < 0 Then
                failures.Add($"{name}: missing '{text.Trim()}'")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Observed values are trimmed into a case-insensitive set with nulls dropped. An expected item
    ''' must equal one of them exactly after trimming, so "Orders" matches " orders " but "Order"
    ''' does not.
    ''' </summary>
    Private Shared Sub CheckIncludes(failures As List(Of String), name As String, expected As IEnumerable(Of String), actual As IEnumerable(Of String))
        Dim present As New HashSet(Of String)(If(actual, Enumerable.Empty(Of String)()).Where(Function(value) value IsNot Nothing).Select(Function(value) value.Trim()), StringComparer.OrdinalIgnoreCase)
        For Each item As String In If(expected, Enumerable.Empty(Of String)()).Where(Function(value) Not String.IsNullOrWhiteSpace(value))
            ' Each missing item adds its own line. An item listed twice is reported twice.
            If Not present.Contains(item.Trim()) Then failures.Add($"{name}: missing '{item.Trim()}'")
        Next
    End Sub
End Class

End Namespace
