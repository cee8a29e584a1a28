' A flat record of one turn's decision: intent, query action, disposition, answer, SQL and
' clarification, plus a reason code per stage. Strings start as "" and lists as empty, so an unset
' field reads as blank, not Nothing.
Namespace PELLANIA.Admin.ReportBuilder

''' <summary>The turn's decision as the trace recorded it, stage by stage.</summary>
Public NotInheritable Class ReportBuilderPlanDecision
    Public Property Intent As String = ""
    ''' <summary>
    ''' QueryAction is text here, while ReportBuilderPlan.Action uses the enum.
    ''' </summary>
    Public Property QueryAction As String = ""
    Public Property Disposition As String = ""
    Public Property ReasonCode As String = ""
    Public Property Answer As String = ""
    Public Property Sql As String = ""
    Public Property ClarificationQuestion As String = ""
    Public Property SchemaCoverageGap As String = ""
    Public Property SchemaBudgetProfile As String = ""
    ''' <summary>
    ''' Schema role and decision source appear twice: once for the retrieval plan, once for
    ''' coordination.
    ''' </summary>
    Public Property KnowledgeRetrievalPlanSchemaRole As String = ""
    Public Property KnowledgeRetrievalPlanDecisionSource As String = ""
    Public Property KnowledgeCoordinationSchemaRole As String = ""
    Public Property KnowledgeCoordinationDecisionSource As String = ""
    ''' <summary>
    ''' One reason code per stage, routing through repair and payload optimizing, then the final
    ''' code.
    ''' </summary>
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
    ''' <summary>
    ''' Chosen and left-out tables and columns sit in four independent lists.
    ''' </summary>
    Public Property SelectedTables As New List(Of String)
    Public Property SelectedColumns As New List(Of String)
    Public Property OmittedTables As New List(Of String)
    Public Property OmittedColumns As New List(Of String)
    Public Property KnowledgeLanes As New List(Of String)
    Public Property KnowledgeRetrievalPlanSearchLanes As New List(Of String)
    Public Property SelectedKnowledgeReferences As New List(Of String)
End Class

End Namespace
