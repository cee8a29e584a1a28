' Serializable holder for a query text plus the table type, name, schema and connection name.
Namespace VDM
<Serializable()> Public Class WRParameter

    Public Property Query As String
    Public Property TableType As String
    Public Property TableName As String
    Public Property TableSchema As String
    Public Property ConnectionName As String

End Class
End Namespace
