''' <summary>
''' Bundles delegates that each map a ReportBuilderRequestContext, or plain strings, to a string, a
''' Boolean or a BuilderChatContext, so the logic lives in whatever code assigns them. Every
''' property starts as Nothing, and invoking one before it is set throws a NullReferenceException.
''' </summary>
Friend NotInheritable Class ReportBuilderAgentInputRenderingCallbacks

    Public Property BuildConversationTaskFramePrompt As Func(Of ReportBuilderRequestContext, String)

    Public Property BuildEffectiveTaskRequest As Func(Of ReportBuilderRequestContext, String)

    Public Property BuildExplainCurrentReportOrQueryContext As Func(Of ReportBuilderRequestContext, String)

    Public Property BuildLastSavedExampleReferenceSummary As Func(Of ReportBuilderRequestContext, String)

    ''' <summary>
    ''' The last type argument is the result; the four Booleans and the String before it are passed
    ''' in order after the context.
    ''' </summary>
    Public Property BuildRuntimeContext As Func(Of ReportBuilderRequestContext, Boolean, Boolean, Boolean, Boolean, String, String)

    Public Property BuildWorkingContextPrompt As Func(Of ReportBuilderRequestContext, String, String)

    Public Property HasActiveSavedExampleSelectionContext As Func(Of ReportBuilderRequestContext, Boolean)

    Public Property IsExplainSlashCommand As Func(Of ReportBuilderRequestContext, Boolean)

    Public Property LooksLikeReadOnlySql As Func(Of String, Boolean)

    Public Property NormalizeSummary As Func(Of String, String, String)

    Public Property ResolveApprovedUnboundedSql As Func(Of ReportBuilderRequestContext, String)

    Public Property ResolveCurrentSqlForModification As Func(Of ReportBuilderRequestContext, String)

    Public Property ResolveCurrentSqlSourceLabel As Func(Of ReportBuilderRequestContext, String)

    ''' <summary>
    ''' This is the one delegate here that returns a BuilderChatContext instead of text or a flag.
    ''' </summary>
    Public Property ResolvePendingRejectedSqlCorrectionContext As Func(Of ReportBuilderRequestContext, BuilderChatContext)

    Public Property ResolvePendingUnboundedRunSql As Func(Of ReportBuilderRequestContext, String)

    ''' <summary>
    ''' The Integer comes after the text being passed in.
    ''' </summary>
    Public Property TrimForPrompt As Func(Of String, Integer, String)

End Class
