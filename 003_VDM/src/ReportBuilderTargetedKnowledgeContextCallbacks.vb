' Holds, as settable delegate properties, the functions a caller supplies for building knowledge
' context for report-builder requests. The class has no logic or state of its own beyond these
' references. Each property is Nothing until assigned, so invoking one that was never set throws a
' NullReferenceException. Delegates that produce a KnowledgeRetrievalSelection or
' KnowledgeContextPolicy yield values that other delegates here take as arguments.
Imports VDM.Agents
Imports VDM.BusinessLogic

Friend NotInheritable Class ReportBuilderTargetedKnowledgeContextCallbacks
    ''' <summary>
    ''' The third argument and the result are both KnowledgeContextPolicy, so the delegate can hand
    ''' back a replacement for the policy it receives.
    ''' </summary>
    Friend Property ApplyPayloadOptimizerKnowledgePolicy As Func(Of ReportBuilderRequestContext, String, KnowledgeContextPolicy, KnowledgeRetrievalSelection, KnowledgeContextPolicy)
    Friend Property BuildEffectiveTaskRequest As Func(Of ReportBuilderRequestContext, String)
    Friend Property BuildExplicitExampleContext As Func(Of IEnumerable(Of KnowledgeExampleReport), ReportBuilderImportedLayoutScope, ReportBuilderExampleRenderMode, String)
    Friend Property BuildKnowledgeContextPolicy As Func(Of String, KnowledgeContextPolicy)
    Friend Property BuildProfileGuidanceContext As Func(Of ConnectionKnowledgeProfile, String)
    ''' <summary>
    ''' These Build delegates each reduce a sequence of ranked items to one String; three of them
    ''' take KnowledgeSuccessfulQuery items.
    ''' </summary>
    Friend Property BuildSelectedJoinRuleContext As Func(Of IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeJoinRule)), String)
    Friend Property BuildSelectedMemoryContext As Func(Of IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeUserMemory)), String)
    Friend Property BuildSelectedRepairLessonContext As Func(Of IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeRepairLesson)), String)
    Friend Property BuildSelectedSuccessfulQueryContext As Func(Of IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery)), String)
    Friend Property BuildSelectedSuccessfulQuerySummaryContext As Func(Of IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery)), String)
    Friend Property BuildSelectedJoinSkeletonSupportContext As Func(Of IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery)), String)
    Friend Property BuildSuccessfulQueryShapeSignature As Func(Of KnowledgeSuccessfulQuery, String)
    ''' <summary>
    ''' Its result type is the selection argument expected by ApplyPayloadOptimizerKnowledgePolicy
    ''' and ShouldSuppressExamplesForCurrentSqlRevision.
    ''' </summary>
    Friend Property EnsureKnowledgeSelection As Func(Of ReportBuilderRequestContext, KnowledgeRetrievalSelection)
    ''' <summary>
    ''' These five predicates test one ranked item against the request context and policy.
    ''' </summary>
    Friend Property IsExampleReportRelevantToStage As Func(Of KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport), ReportBuilderRequestContext, KnowledgeContextPolicy, Boolean)
    Friend Property IsJoinSkeletonSupportRelevantToStage As Func(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery), ReportBuilderRequestContext, KnowledgeContextPolicy, Boolean)
    Friend Property IsMemoryRelevantToStage As Func(Of KnowledgeRetrievalRankedItem(Of KnowledgeUserMemory), ReportBuilderRequestContext, KnowledgeContextPolicy, Boolean)
    ''' <summary>
    ''' Unlike the other four predicates, this one also takes a String argument before the policy.
    ''' </summary>
    Friend Property IsRepairLessonRelevantToStage As Func(Of KnowledgeRetrievalRankedItem(Of KnowledgeRepairLesson), ReportBuilderRequestContext, String, KnowledgeContextPolicy, Boolean)
    Friend Property IsSuccessfulQueryRelevantToStage As Func(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery), ReportBuilderRequestContext, KnowledgeContextPolicy, Boolean)
    Friend Property ShouldSuppressExamplesForCurrentSqlRevision As Func(Of ReportBuilderRequestContext, KnowledgeRetrievalSelection, Boolean)
End Class
