''' <summary>Callbacks used by the Report Builder task frame.</summary>
Friend NotInheritable Class ReportBuilderConversationTaskFrameCallbacks
    ''' <summary>
    ''' Each property holds a delegate set by the caller; a property left unset stays Nothing, so
    ''' the task frame decides how to handle it.
    ''' </summary>
    Friend Property NormalizeSummary As Func(Of String, String, String)
    Friend Property TrimForPrompt As Func(Of String, Integer, String)
    ''' <summary>
    ''' The four context-based callbacks give the frame SQL or schema state from the request context
    ''' without it reading that state itself.
    ''' </summary>
    Friend Property ResolvePendingUnboundedRunSql As Func(Of ReportBuilderRequestContext, String)
    Friend Property HasCompleteLastSchemaResultSet As Func(Of ReportBuilderRequestContext, Boolean)
    Friend Property ResolveCurrentSqlForModification As Func(Of ReportBuilderRequestContext, String)
    Friend Property ResolveExistingConversationSql As Func(Of ReportBuilderRequestContext, String)
End Class
