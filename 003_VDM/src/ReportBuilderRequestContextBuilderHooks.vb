''' <summary>
''' Holds seven settable delegate slots (predicates, a feedback-text builder and context-updating
''' actions over a request context and a chat context) so callers can plug in that behavior, with
''' none invoked or given a default here, so each stays Nothing until assigned.
''' </summary>
Friend NotInheritable Class ReportBuilderRequestContextBuilderHooks
    Friend Property ShouldSuppressRuntimeRepairFeedback As Func(Of ReportBuilderRequestContext, String, BuilderChatContext, Boolean)
    Friend Property ShouldTreatUserMessageAsRuntimeRepairFeedback As Func(Of ReportBuilderRequestContext, String, BuilderChatContext, Boolean)
    Friend Property BuildRejectedSqlCorrectionFeedback As Func(Of BuilderChatContext, String, String)
    Friend Property ClearPendingRejectedSqlCorrection As Action(Of BuilderChatContext)
    Friend Property RestoreIntentRouting As Action(Of ReportBuilderRequestContext, BuilderChatContext)
    Friend Property EnsureWorkingContext As Action(Of ReportBuilderRequestContext)
    Friend Property HasCurrentSql As Func(Of ReportBuilderRequestContext, Boolean)
End Class
