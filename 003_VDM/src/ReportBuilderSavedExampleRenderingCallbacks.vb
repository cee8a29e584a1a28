''' <summary>
''' Holds caller-supplied delegates for text normalization, prompt trimming, column summaries and
''' SQL parsing. Each starts as Nothing and must be assigned before it is invoked.
''' </summary>
Friend NotInheritable Class ReportBuilderSavedExampleRenderingCallbacks
    Public Property NormalizeSearchText As Func(Of String, String)
    Public Property TrimForPrompt As Func(Of String, Integer, String)
    Public Property BuildResultColumnsSummary As Func(Of IEnumerable(Of String), String)
    Public Property ExtractSqlTableSequence As Func(Of String, List(Of String))
    Public Property ExtractTopLevelJoinPredicates As Func(Of String, List(Of String))
    Public Property ExtractTopLevelWhereClause As Func(Of String, String)
End Class
