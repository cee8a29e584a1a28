''' <summary>
''' Bundles text-normalization, SQL-parsing and saved-query-description helpers as delegates so they
''' can be passed around as one object; each property stays Nothing until assigned, and invoking an
''' unassigned one throws.
''' </summary>
Friend NotInheritable Class ReportBuilderSavedExampleSearchCallbacks
    Public Property NormalizeSearchText As Func(Of String, String)
    Public Property TrimForPrompt As Func(Of String, Integer, String)
    Public Property ContainsNormalizedPhrase As Func(Of String, String, Boolean)
    Public Property ExtractIdentifierTokens As Func(Of String, HashSet(Of String))
    Public Property ExtractSqlProjections As Func(Of String, List(Of SqlProjectionInfo))
    Public Property BuildSuccessfulQueryDescription As Func(Of KnowledgeSuccessfulQuery, String)
    ''' <summary>
    ''' Has the same input type as the property above but is a separate delegate, so both must be
    ''' set independently.
    ''' </summary>
    Public Property BuildSuccessfulQueryShapeSignature As Func(Of KnowledgeSuccessfulQuery, String)
    Public Property ExtractSqlTableSequence As Func(Of String, List(Of String))
End Class
