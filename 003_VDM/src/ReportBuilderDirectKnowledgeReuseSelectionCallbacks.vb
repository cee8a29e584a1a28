''' <summary>
''' Bundles caller-supplied functions as settable delegate properties. They take a request context,
''' a knowledge retrieval selection, a policy or plain strings, and return strings, a selection, a
''' policy, Boolean flags, a string list or a string set. The class invokes none of them itself, and
''' any property left unassigned stays Nothing, so whoever calls one must have set it first.
''' </summary>
Friend NotInheritable Class ReportBuilderDirectKnowledgeReuseSelectionCallbacks
    Friend Property ResolveCurrentSqlForModification As Func(Of ReportBuilderRequestContext, String)
    Friend Property BuildEffectiveTaskRequest As Func(Of ReportBuilderRequestContext, String)
    Friend Property BuildFocusedRequestOverlapText As Func(Of ReportBuilderRequestContext, String)
    Friend Property EnsureKnowledgeSelection As Func(Of ReportBuilderRequestContext, KnowledgeRetrievalSelection)
    Friend Property BuildKnowledgeContextPolicy As Func(Of String, KnowledgeContextPolicy)
    Friend Property ShouldSuppressExamplesForCurrentSqlRevision As Func(Of ReportBuilderRequestContext, KnowledgeRetrievalSelection, Boolean)
    Friend Property ExtractVdmParameterPlaceholders As Func(Of String, List(Of String))
    Friend Property ExtractKnowledgeFieldTokens As Func(Of String, HashSet(Of String))
    Friend Property IsExampleReportRelevantToStage As Func(Of KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport), ReportBuilderRequestContext, KnowledgeContextPolicy, Boolean)
End Class
