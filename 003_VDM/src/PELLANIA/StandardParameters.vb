' Holds a username, password, query text and a table's type, name and schema as settable string
' properties.
Namespace PELLANIA
Public Class StandardParameters

    Public Property Username As String
    Public Property Password As String
    Public Property Query As String
    Public Property TableType As String
    Public Property TableName As String
    Public Property TableSchema As String

End Class
End Namespace
