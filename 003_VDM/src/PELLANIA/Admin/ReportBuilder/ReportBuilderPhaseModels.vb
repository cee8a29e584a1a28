Namespace PELLANIA.Admin.ReportBuilder

Namespace DxAIChatUtility
    ''' <summary>
    ''' The report query designer an eval runs against: the connection its SQL runs on and the
    ''' report's metadata (field notes and business rules), which feeds the answer manifest.
    ''' </summary>
    Public Class ReportQueryDesignerUtility
        Public Property ConnectionName As String = ""
        Public Property ReportMetaData As String = ""
    End Class
End Namespace

Namespace Chat
    ''' <summary>The chat vendor and model chosen for a run; a blank model uses the configured one.</summary>
    Public Class ChatVendorModelItem
        Public Property Vendor As String = ""
        Public Property Model As String = ""
    End Class
End Namespace

''' <summary>What a planning run decided to do with the request.</summary>
Public Enum ReportBuilderQueryAction
    Answer
    Clarify
    QueryWithApproval
End Enum

Public NotInheritable Class ReportBuilderPhaseOptions
    Public Property AllowDataScan As Boolean
    Public Property AllowModelCuration As Boolean
    Public Property MaxRepairs As Integer = 1
End Class

''' <summary>Model calls counted while a request runs through its phases.</summary>
Public NotInheritable Class ReportBuilderPhaseTrace
    Public Property SemanticModelCallCount As Integer
    Public Property ConditionalRepairCallCount As Integer
End Class

Public NotInheritable Class ReportBuilderPhaseRequest
    Public Property HistoryId As String = "-1"
    Public Property Vendor As String = ""
    Public Property Utility As DxAIChatUtility.ReportQueryDesignerUtility
    Public Property Modelers As Chat.ChatVendorModelItem
    Public Property UserInput As String = ""
    Public Property Options As New ReportBuilderPhaseOptions
    Public Property IsAdmin As Boolean
    Public Property HasPendingClarification As Boolean
    Public Property Trace As New ReportBuilderPhaseTrace
End Class

''' <summary>The turn's decision as the trace recorded it, stage by stage.</summary>
Public NotInheritable Class ReportBuilderPlanDecision
    Public Property Intent As String = ""
    Public Property QueryAction As String = ""
    Public Property Disposition As String = ""
    Public Property ReasonCode As String = ""
    Public Property Answer As String = ""
    Public Property Sql As String = ""
    Public Property ClarificationQuestion As String = ""
    Public Property SchemaCoverageGap As String = ""
    Public Property SchemaBudgetProfile As String = ""
    Public Property KnowledgeRetrievalPlanSchemaRole As String = ""
    Public Property KnowledgeRetrievalPlanDecisionSource As String = ""
    Public Property KnowledgeCoordinationSchemaRole As String = ""
    Public Property KnowledgeCoordinationDecisionSource As String = ""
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
    Public Property SelectedTables As New List(Of String)
    Public Property SelectedColumns As New List(Of String)
    Public Property OmittedTables As New List(Of String)
    Public Property OmittedColumns As New List(Of String)
    Public Property KnowledgeLanes As New List(Of String)
    Public Property KnowledgeRetrievalPlanSearchLanes As New List(Of String)
    Public Property SelectedKnowledgeReferences As New List(Of String)
End Class

Public NotInheritable Class ReportBuilderPlan
    Public Property Action As ReportBuilderQueryAction = ReportBuilderQueryAction.Answer
    ''' <summary>Nothing when the turn left no trace.</summary>
    Public Property Decision As ReportBuilderPlanDecision
    Public Property ChatText As String = ""
    Public Property ClarificationQuestion As String = ""
    Public Property TraceReasonCodes As New List(Of String)
    Public Property Actions As New List(Of String)
End Class

Public NotInheritable Class ReportBuilderEvalResult
    Public Property CaseName As String = ""
    Public Property Passed As Boolean
    Public Property Failures As New List(Of String)
    Public Property Observed As ReportBuilderEvalObserved
End Class

End Namespace
