''' <summary>
''' The schema lookup that fed SQL generation or repair in one turn.
''' </summary>
Public NotInheritable Class ReportBuilderGenerationTrace
    Public Property SchemaScope As String = ""
    Public Property SchemaProfileId As String = ""
    Public Property NormalizedSchemaContext As String = ""
    Public Property SchemaFieldCount As Integer
    ''' <summary>Nothing until a lookup has run.</summary>
    Public Property SchemaLookupSucceeded As Boolean?
    Public Property SchemaLookupResultSummary As String = ""
End Class
