' Data shapes for an evaluation harness around the report builder. ReportBuilderEvalCase pairs a
' question, its run options and the expected outcome. ReportBuilderEvalObserved records what one
' run actually produced. ReportBuilderEvalRunner fills an Observed instance from the planning
' result and passes it, with the case, to ReportBuilderEvalEvaluator.Evaluate. Every string starts
' as "" and every list starts empty, so code can read or add to them without null checks unless a
' caller assigns Nothing.
Namespace PELLANIA.Admin.ReportBuilder

''' <summary>
''' One scenario to replay. When HistoryId is blank or whitespace, the runner sends "-1" as the
''' history id.
''' </summary>
Public NotInheritable Class ReportBuilderEvalCase
    Public Property Name As String = ""
    Public Property Question As String = ""
    Public Property HistoryId As String = ""
    ''' <summary>
    ''' Can be set to Nothing. The runner's CreateOptions then falls back to no data scan, no model
    ''' curation and one repair.
    ''' </summary>
    Public Property Options As New ReportBuilderEvalOptions
    Public Property Expected As New ReportBuilderEvalExpected
End Class

''' <summary>
''' Copied field by field into ReportBuilderPhaseOptions by the runner. The MaxRepairs default of 1
''' matches the fallback the runner uses when the whole Options object is Nothing.
''' </summary>
Public NotInheritable Class ReportBuilderEvalOptions
    Public Property AllowDataScan As Boolean
    Public Property AllowModelCuration As Boolean
    Public Property MaxRepairs As Integer = 1
End Class

''' <summary>
''' Each property pairs by name with a field of ReportBuilderEvalObserved. For example,
''' SelectedTablesMustInclude pairs with SelectedTables and MaxSemanticModelCalls pairs with
''' SemanticModelCallCount.
''' </summary>
Public NotInheritable Class ReportBuilderEvalExpected
    Public Property Action As String = ""
    Public Property Disposition As String = ""
    Public Property ReasonCode As String = ""
    Public Property AnswerMustContain As New List(Of String)
    Public Property SqlMustContain As New List(Of String)
    Public Property ClarificationMustContain As New List(Of String)
    Public Property SelectedTablesMustInclude As New List(Of String)
    Public Property SelectedColumnsMustInclude As New List(Of String)
    Public Property OmittedTablesMustInclude As New List(Of String)
    Public Property SchemaCoverageGap As String = ""
    Public Property SchemaBudgetProfile As String = ""
    Public Property KnowledgeLanesMustInclude As New List(Of String)
    Public Property KnowledgeRetrievalPlanSearchLanesMustInclude As New List(Of String)
    Public Property KnowledgeRetrievalPlanSchemaRole As String = ""
    Public Property KnowledgeRetrievalPlanDecisionSource As String = ""
    Public Property KnowledgeCoordinationRole As String = ""
    Public Property KnowledgeCoordinationSchemaRole As String = ""
    Public Property KnowledgeCoordinationDecisionSource As String = ""
    Public Property SelectedKnowledgeReferencesMustInclude As New List(Of String)
    Public Property RoutingReasonCode As String = ""
    Public Property RetrievalReasonCode As String = ""
    Public Property SchemaReasonCode As String = ""
    Public Property PlanningReasonCode As String = ""
    Public Property SqlGenerationReasonCode As String = ""
    Public Property RepairReasonCode As String = ""
    Public Property PayloadOptimizerReasonCode As String = ""
    Public Property PayloadOptimizerPolicyName As String = ""
    Public Property PayloadOptimizerFallbackReason As String = ""
    Public Property FinalReasonCode As String = ""
    Public Property TraceReasonCodesMustInclude As New List(Of String)
    Public Property ActionsMustInclude As New List(Of String)
    Public Property FinalSqlMustContain As New List(Of String)
    ''' <summary>
    ''' Both limits are Integers that default to 0. Their observed counterparts are read from the
    ''' request trace after the run.
    ''' </summary>
    Public Property MaxSemanticModelCalls As Integer
    Public Property MaxConditionalRepairCalls As Integer
End Class

End Namespace

''' <summary>
''' Filled only by the runner. Scalar fields are copied from the plan's decision. Lists are cleared
''' and refilled by CopyValues, so the same instances stay in place and stay non-null.
''' </summary>
Public NotInheritable Class ReportBuilderEvalObserved
    Public Property Intent As String = ""
    Public Property QueryAction As String = ""
    Public Property Disposition As String = ""
    Public Property ReasonCode As String = ""
    ''' <summary>
    ''' On a query run this holds the composed answer. Otherwise it holds the plan's chat text,
    ''' which replaces whatever the decision carried.
    ''' </summary>
    Public Property Answer As String = ""
    Public Property Sql As String = ""
    Public Property ClarificationQuestion As String = ""
    Public Property SelectedTables As New List(Of String)
    Public Property SelectedColumns As New List(Of String)
    Public Property OmittedTables As New List(Of String)
    Public Property OmittedColumns As New List(Of String)
    Public Property SchemaCoverageGap As String = ""
    Public Property SchemaBudgetProfile As String = ""
    Public Property KnowledgeLanes As New List(Of String)
    Public Property KnowledgeRetrievalPlanSearchLanes As New List(Of String)
    Public Property KnowledgeRetrievalPlanSchemaRole As String = ""
    Public Property KnowledgeRetrievalPlanDecisionSource As String = ""
    Public Property KnowledgeCoordinationRole As String = ""
    Public Property KnowledgeCoordinationSchemaRole As String = ""
    Public Property KnowledgeCoordinationDecisionSource As String = ""
    Public Property SelectedKnowledgeReferences As New List(Of String)
    Public Property RoutingReasonCode As String = ""
    Public Property RetrievalReasonCode As String = ""
    Public Property SchemaReasonCode As String = ""
    Public Property PlanningReasonCode As String = ""
    Public Property SqlGenerationReasonCode As String = ""
    Public Property RepairReasonCode As String = ""
    Public Property PayloadOptimizerReasonCode As String = ""
    Public Property PayloadOptimizerPolicyName As String = ""
    Public Property PayloadOptimizerFallbackReason As String = ""
    Public Property FinalReasonCode As String = ""
    Public Property TraceReasonCodes As New List(Of String)
    Public Property Actions As New List(Of String)
    ''' <summary>
    ''' Set only when the plan action is QueryWithApproval, and then it equals Sql. Otherwise it
    ''' stays "".
    ''' </summary>
    Public Property FinalSql As String = ""
    Public Property SemanticModelCallCount As Integer
    Public Property ConditionalRepairCallCount As Integer
    ''' <summary>
    ''' Holds any stages the answer composer adds, followed by the fifteen fixed names the runner
    ''' appends on every run.
    ''' </summary>
    Public Property AgentStages As New List(Of String)
    ''' <summary>
    ''' Measures only the planning call. The stopwatch stops before data generation and answer
    ''' composition.
    ''' </summary>
    Public Property ModelElapsedMilliseconds As Long
End Class
