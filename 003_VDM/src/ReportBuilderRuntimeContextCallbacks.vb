''' <summary>
''' Groups optional delegates that a report-builder runtime can invoke with the request context to
''' prepare its working context and build prompt, knowledge, clarification and task-request text.
''' </summary>
Friend NotInheritable Class ReportBuilderRuntimeContextCallbacks

    Public Property EnsureWorkingContext As Action(Of ReportBuilderRequestContext)
    Public Property BuildConversationTaskFramePrompt As Func(Of ReportBuilderRequestContext, String)
    Public Property BuildTargetedKnowledgeContext As Func(Of ReportBuilderRequestContext, String, String)
    Public Property BuildClarificationRecoveryGuidance As Func(Of ReportBuilderRequestContext, String)
    Public Property BuildEffectiveTaskRequest As Func(Of ReportBuilderRequestContext, String)

End Class
