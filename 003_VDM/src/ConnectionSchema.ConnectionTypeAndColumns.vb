Partial Public Class ConnectionSchema

    ''' <summary>
    ''' Database: a provider connection, reopened by name. CoV: a connection read from view files
    ''' in a folder (SharedFolder when others use that folder too), reopened its own way.
    ''' </summary>
    Public Enum ConnectionTypeEnum
        Database
        CoV
    End Enum

    Public Property ConnectionType As ConnectionTypeEnum = ConnectionTypeEnum.Database

    Public Property SharedFolder As Boolean

    ''' <summary>
    ''' The "Columns" schema of a table: from the provider connection, or for a web connection
    ''' (QuaneVo) from the web reports service.
    ''' </summary>
    Public Function ColumnsSchema(ByVal SchemaName As String, ByVal TableName As String) As DataTable
        If DConnection.Type = "QuaneVo" Then Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(WRServices.WRGetSchema(Me, "Columns", TableName, SchemaName).Result)
        Return DConnection.Connection.GetSchema("Columns", New String() {Nothing, SchemaName, TableName})
    End Function

End Class
