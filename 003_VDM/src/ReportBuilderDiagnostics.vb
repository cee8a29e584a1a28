''' <summary>
''' Records one report-builder turn for diagnostics. It holds identity and timing fields plus one
''' sub-trace per pipeline stage, from the request and routing through knowledge retrieval, schema
''' selection, planning, SQL generation, validation, repair and payload optimization to the final
''' disposition. Every stage property and list is created non-null, so it can be filled in without
''' null checks. The lists collect repeated events such as validation passes, state transitions and
''' agent invocations. ReportBuilderAgentInvocationTrace describes a single invocation with its
''' timing, outcome and token usage.
''' </summary>
Public NotInheritable Class ReportBuilderTurnTrace
    ''' <summary>
    ''' Each instance gets a new GUID in "N" format (32 hex digits, no hyphens) unless the value is
    ''' overwritten.
    ''' </summary>
    Public Property TraceId As String = Guid.NewGuid().ToString("N")
    Public Property ChatId As String = ""
    Public Property ConnectionName As String = ""
    Public Property ViewName As String = ""
    ''' <summary>
    ''' Set when the trace is constructed. CompletedAtUtc stays Nothing until it is assigned.
    ''' </summary>
    Public Property StartedAtUtc As DateTime = DateTime.UtcNow
    Public Property CompletedAtUtc As DateTime?
    Public Property Request As New ReportBuilderRequestTrace()
    Public Property Routing As New ReportBuilderRoutingTrace()
    Public Property KnowledgeRetrievalPlan As New ReportBuilderKnowledgeRetrievalPlanTrace()
    Public Property KnowledgeCoordination As New ReportBuilderKnowledgeCoordinationTrace()
    Public Property Retrieval As New ReportBuilderRetrievalTrace()
    Public Property SchemaSelection As New ReportBuilderSchemaSelectionTrace()
    ''' <summary>
    ''' Planning and SqlGeneration share one trace type but are separate instances.
    ''' </summary>
    Public Property Planning As New ReportBuilderAgentStageTrace()
    Public Property SqlGeneration As New ReportBuilderAgentStageTrace()
    Public Property Validation As New System.Collections.Generic.List(Of ReportBuilderValidationTrace)()
    Public Property Repair As New ReportBuilderRepairTrace()
    Public Property PayloadOptimization As New ReportBuilderPayloadOptimizationTrace()
    Public Property ContextSelection As New ReportBuilderContextSelectionContract()
    Public Property StateTransitions As New System.Collections.Generic.List(Of ReportBuilderStateTransitionTrace)()
    Public Property AgentInvocations As New System.Collections.Generic.List(Of ReportBuilderAgentInvocationTrace)()
    Public Property FinalDisposition As New ReportBuilderFinalDispositionTrace()
End Class

Public NotInheritable Class ReportBuilderAgentInvocationTrace
    Public Property StageName As String = ""
    Public Property StageConversationKey As String = ""
    Public Property Model As String = ""
    Public Property StartedAtUtc As DateTime
    Public Property ElapsedMilliseconds As Long
    Public Property UsedPreviousResponse As Boolean
    Public Property StoredResponse As Boolean
    Public Property ConditionalRepair As Boolean
    Public Property Succeeded As Boolean
    Public Property FailureType As String = ""
    ''' <summary>
    ''' Unlike the other string fields, this has no initializer, so it starts as Nothing rather than
    ''' "".
    ''' </summary>
    Public Property RequestedReasoningEffort As String
    ''' <summary>
    ''' Token counts are nullable, so a count that was never reported stays distinct from a real
    ''' zero.
    ''' </summary>
    Public Property InputTokens As Nullable(Of Integer)
    Public Property OutputTokens As Nullable(Of Integer)
    Public Property TotalTokens As Nullable(Of Integer)
    Public Property CachedInputTokens As Nullable(Of Integer)
    Public Property CacheWriteTokens As Nullable(Of Integer)
    Public Property ReasoningTokens As Nullable(Of Integer)
End Class
