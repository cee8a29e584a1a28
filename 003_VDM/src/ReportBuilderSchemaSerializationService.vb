Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' Serializes a schema catalog to the JSON text the schema context reads back.
''' </summary>
Friend NotInheritable Class ReportBuilderSchemaSerializationService
    Friend Shared Function Serialize(catalog As ReportBuilderSchemaCatalog) As String
        If catalog Is Nothing Then Return ""
        Return JsonSerializer.Serialize(catalog)
    End Function
End Class
