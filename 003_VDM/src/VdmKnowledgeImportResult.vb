''' <summary>
''' Holds the result of parsing a file for import
''' </summary>
Public NotInheritable Class VdmKnowledgeImportResult
    ''' <summary>
    ''' Defaults to empty strings and lists, so readers need no null checks unless a caller assigns
    ''' Nothing.
    ''' </summary>
    Public Property ViewName As String = ""
    Public Property SourceFilePath As String = ""
    Public Property SqlTemplate As String = ""
    Public Property FinishedReportXml As String = ""
    Public Property VisualizeXml As String = ""
    Public Property EmbeddedExpressions As New List(Of KnowledgeEmbeddedExpression)()
    Public Property Parameters As New List(Of ViewParameter)()
    Public Property VariableFilters As New List(Of VDMVariableFilter)()
End Class
