''' <summary>
''' Holds optional delegates for SQL parsing, preview and trimming that
''' ReportBuilderExampleContextRenderingService calls. When a delegate is left Nothing, the service
''' falls back to an empty result, the trimmed raw text or its own truncation.
''' </summary>
Friend NotInheritable Class ReportBuilderExampleContextRenderingCallbacks
    Public Property ExtractSqlProjections As Func(Of String, List(Of SqlProjectionInfo))
    Public Property ExtractTopLevelSqlTableSequence As Func(Of String, List(Of String))
    Public Property ExtractTopLevelJoinPredicates As Func(Of String, List(Of String))
    Public Property ExtractTopLevelWhereClause As Func(Of String, String)
    Public Property ExtractTopLevelOrderByClause As Func(Of String, String)
    Public Property BuildSqlPreview As Func(Of String, Integer, String)
    Public Property TrimForPrompt As Func(Of String, Integer, String)
End Class
