''' <summary>
''' Two data holders for knowledge retrieval. The first holds flags and a minimum successful-query
''' field overlap, which defaults to 2, that shape the retrieval context. The second holds delegates
''' that a caller fills to look up request-dependent values: effective task text, provider kind,
''' current SQL, schema completeness, field tokens and grounded matches. Neither class has logic of
''' its own.
''' </summary>
Friend NotInheritable Class KnowledgeContextPolicy
    Public Property RequiresFocusedSqlOverlap As Boolean
    Public Property IsRepairStage As Boolean
    Public Property MinSuccessfulQueryFieldOverlap As Integer = 2
    Public Property SuppressExamplesForCurrentSqlRevision As Boolean
    Public Property CompactExamplesForCurrentSqlRevision As Boolean
    Public Property RequiresSchemaGroundedKnowledge As Boolean
End Class

Friend NotInheritable Class ReportBuilderKnowledgeContextPolicyCallbacks
    Friend Property BuildEffectiveTaskRequest As Func(Of ReportBuilderRequestContext, String)
    Friend Property ResolveCurrentProviderKind As Func(Of String, String)
    Friend Property ResolveCurrentSqlForModification As Func(Of ReportBuilderRequestContext, String)
    Friend Property HasCompleteLastSchemaResultSet As Func(Of ReportBuilderRequestContext, Boolean)
    Friend Property ShouldUseNarrowCurrentSqlRevisionPath As Func(Of ReportBuilderRequestContext, Boolean)
    Friend Property ExtractKnowledgeFieldTokens As Func(Of String, HashSet(Of String))
    ''' <summary>
    ''' Takes one ranked successful-query item and returns whether it counts as grounded.
    ''' </summary>
    Friend Property HasGroundedSuccessfulQueryMatch As Func(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery), Boolean)
End Class
