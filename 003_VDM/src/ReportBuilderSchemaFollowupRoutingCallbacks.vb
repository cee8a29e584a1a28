' Pairs an empty partial part of the schema context service with a class of settable delegate
' properties that bundle the checks, text builders and SQL-state action used for schema follow-up
' routing.
Partial Friend NotInheritable Class ReportBuilderSchemaContextService
End Class

''' <summary>
''' Every property starts as Nothing, so each one that is used must be assigned before it is
''' invoked.
''' </summary>
Friend NotInheritable Class ReportBuilderSchemaFollowupRoutingCallbacks
    Friend Property HasCompleteLastSchemaResultSet As Func(Of ReportBuilderRequestContext, Boolean)
    Friend Property BuildSchemaResultSetRefinementRequestText As Func(Of ReportBuilderRequestContext, String)
    Friend Property RequestTextAsksForExecutableQueryOutput As Func(Of String, Boolean)
    Friend Property SchemaResultRequestNamesDifferentExplicitTable As Func(Of String, ReportBuilderSchemaResultSet, Boolean)
    Friend Property ResolveCurrentSqlForModification As Func(Of ReportBuilderRequestContext, String)
    Friend Property LooksLikeSchemaResultSetRefinementText As Func(Of String, Boolean)
    Friend Property ExtractSchemaObjectLookupHints As Func(Of String, HashSet(Of String))
    Friend Property NormalizeSummary As Func(Of String, String, String)
    ''' <summary>
    ''' Unlike the other properties, this one returns no value and only acts on the given context
    ''' and string.
    ''' </summary>
    Friend Property ClearPendingUnboundedRunSql As Action(Of ReportBuilderRequestContext, String)
End Class
