' Holds a list of connection schemas, a logon database connection, one current schema and a
' selected connection name as settable properties.
Imports System.Xml.Serialization
Imports VDM.Data

Namespace VDM
Partial Public Class ApplicationConnections

    Public Property Connections As List(Of ConnectionSchema)
    Public Property LogonConnection As DatabaseConnection
    Public Property Connection As ConnectionSchema
    Public Property SelectedConnection As String

End Class
End Namespace
