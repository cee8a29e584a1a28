Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' The discovery SQL saved on the connection's knowledge profile.
''' </summary>
Friend NotInheritable Class ReportBuilderSchemaDiscoverySqlProvider
    Friend Shared Function GetDiscoverySql(connectionName As String) As String
        If String.IsNullOrWhiteSpace(connectionName) Then Return ""
        Dim profile = New ConnectionKnowledgeStore(connectionName).LoadProfile()
        Return If(profile?.SchemaDiscoveryQuery, "")
    End Function
End Class
