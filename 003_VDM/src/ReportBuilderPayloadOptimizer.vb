' Defines the input, decision and telemetry records for payload optimization of one report-builder
' stage, all as property bags without methods. The input gathers request, schema, validation and
' candidate-count facts with a baseline budget and learned optimization records. The decision
' carries baseline and optimized budgets, lane lists, context-source lists and signatures. The
' telemetry pairs those signatures with an outcome score and prompt size.
Imports System.Text.Json

Friend NotInheritable Class ReportBuilderPayloadOptimizationInput
    Public Property StageName As String = ""
    Public Property ConnectionName As String = ""
    Public Property LatestUserRequest As String = ""
    Public Property QueryAction As String = ""
    Public Property ProviderKind As String = ""
    Public Property SchemaFingerprint As String = ""
    Public Property HasCurrentSql As Boolean
    Public Property IsRepairFeedback As Boolean
    Public Property HasPriorSchemaResultSet As Boolean
    Public Property LastValidationOutcome As String = ""
    Public Property CoverageGap As String = ""
    Public Property CandidateTableCount As Integer
    Public Property RequiredTableCount As Integer
    Public Property CandidateKnowledgeCount As Integer
    ''' <summary>
    ''' Starts as a new empty trace, so reading it needs no null check.
    ''' </summary>
    Public Property BaselineBudget As ReportBuilderPayloadBudgetTrace = New ReportBuilderPayloadBudgetTrace()
    ''' <summary>
    ''' Has no default and stays Nothing until a caller sets it.
    ''' </summary>
    Public Property RankedKnowledge As KnowledgeRetrievalSelection
    ''' <summary>
    ''' Defaults to an empty array rather than Nothing, so it can be enumerated without a null
    ''' check.
    ''' </summary>
    Public Property LearnedPayloadOptimizationRecords As IReadOnlyList(Of KnowledgePayloadOptimizationRecord) = Array.Empty(Of KnowledgePayloadOptimizationRecord)()
End Class

Partial Public NotInheritable Class ReportBuilderPayloadOptimizationDecision
    ''' <summary>
    ''' Enabled defaults to False and ReasonCode to payload_optimizer_disabled, so an untouched
    ''' decision reads as a disabled optimizer under the quality_first_active policy.
    ''' </summary>
    Public Property Enabled As Boolean
    Public Property StageName As String = ""
    Public Property PolicyName As String = "quality_first_active"
    Public Property ReasonCode As String = "payload_optimizer_disabled"
    Public Property FallbackReason As String = ""
    Public Property ConfidenceScore As Double
    Public Property RequestShapeSignature As String = ""
    Public Property PayloadDecisionSignature As String = ""
    ''' <summary>
    ''' Each decision gets its own new baseline and optimized trace, so filling one does not alter
    ''' the other.
    ''' </summary>
    Public Property BaselineBudget As ReportBuilderPayloadBudgetTrace = New ReportBuilderPayloadBudgetTrace()
    Public Property OptimizedBudget As ReportBuilderPayloadBudgetTrace = New ReportBuilderPayloadBudgetTrace()
    ''' <summary>
    ''' Expanded and protected lanes, like the included and excluded context sources, start as
    ''' separate empty lists.
    ''' </summary>
    Public Property ExpandedLanes As List(Of String) = New List(Of String)()
    Public Property ProtectedLanes As List(Of String) = New List(Of String)()
    Public Property IncludedContextSources As List(Of String) = New List(Of String)()
    Public Property ExcludedContextSources As List(Of String) = New List(Of String)()
    Public Property ContextCompressionReason As String = ""
    Public Property ContextRelevanceSignals As List(Of String) = New List(Of String)()
End Class

Friend NotInheritable Class ReportBuilderPayloadOptimizationTelemetry
    Public Property RequestShapeSignature As String = ""
    Public Property PayloadDecisionSignature As String = ""
    Public Property OutcomeScore As Double
    Public Property PromptCharacters As Integer
    Public Property ProviderKind As String = ""
    ''' <summary>
    ''' Holds a hash of the schema fingerprint, while the input record carries the fingerprint
    ''' string itself.
    ''' </summary>
    Public Property SchemaFingerprintHash As String = ""
    Public Property ReasonCode As String = ""
End Class
