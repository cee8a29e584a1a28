''' <summary>
''' Holds optional delegates that ReportBuilderRequestFocusService calls for SQL lookup, read-only
''' checks, prompt trimming, pending-request lookup, table extraction and working-context prompts;
''' when one is left unset, the service falls back to a default result.
''' </summary>
Friend NotInheritable Class ReportBuilderRequestFocusCallbacks
    Friend Property ResolveCurrentSqlForModification As Func(Of ReportBuilderRequestContext, String)
    Friend Property LooksLikeReadOnlySql As Func(Of String, Boolean)
    Friend Property TrimForPrompt As Func(Of String, Integer, String)
    Friend Property ResolvePendingUnboundedUserRequest As Func(Of ReportBuilderRequestContext, String)
    Friend Property ExtractTopLevelSqlTableSequence As Func(Of String, List(Of String))
    Friend Property ExtractSqlTableSequence As Func(Of String, List(Of String))
    Friend Property BuildWorkingContextPrompt As Func(Of ReportBuilderRequestContext, String, String)
End Class
