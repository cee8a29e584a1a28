''' <summary>
''' Bundles six settable string-handling delegates into one sealed object that can be passed around
''' as a unit; it runs no logic itself, and any delegate left unassigned stays Nothing.
''' </summary>
Friend NotInheritable Class ReportBuilderSchemaResultSetRefinementCallbacks
    Friend Property SlashCommandArgumentRequestsExecutableSql As Func(Of String, Boolean)
    Friend Property NormalizeSchemaLookupMatchScope As Func(Of String, String)
    Friend Property ExtractSchemaTextTokens As Func(Of String, List(Of String))
    Friend Property NormalizeSchemaLookupSeparatorless As Func(Of String, String)
    Friend Property IsSchemaLookupStopWord As Func(Of String, Boolean)
    Friend Property BuildSchemaLookupTextProfile As Func(Of String, SchemaLookupTextProfile)
End Class
