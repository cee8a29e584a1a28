' Point-in-time schema capture for one connection. Public properties form the JSON-serializable
' data, while the Friend members hold in-process extras that System.Text.Json skips by default.
Imports System.Text.Json

Friend NotInheritable Class VdmMcpConnectionSnapshot
    Public Property ConnectionId As String
    Public Property ProviderType As String = "unknown"
    Public Property StateAtCapture As String = "not_loaded"
    ''' <summary>
    ''' Defaults to the time the snapshot object is constructed, not the time its objects are filled
    ''' in.
    ''' </summary>
    Public Property CapturedAtUtc As DateTimeOffset = DateTimeOffset.UtcNow
    Public Property SchemaRefreshedAtUtc As DateTimeOffset?
    Public Property Source As String = "unavailable"
    Public Property MetadataWarnings As String = ""
    Public Property Objects As New List(Of VdmMcpObjectSnapshot)
    Friend Property BeforePublish As Action

    ''' <summary>
    ''' MemberwiseClone copies scalars and shares references, so Objects is rebuilt through a JSON
    ''' round trip. BeforePublish, DiscoveryCatalog and DiscoveredJoinRules stay shared with the
    ''' original.
    ''' </summary>
    Friend Function CopySnapshot() As VdmMcpConnectionSnapshot
        Dim copy = CType(MemberwiseClone(), VdmMcpConnectionSnapshot)
        copy.Objects = JsonSerializer.Deserialize(Of List(Of VdmMcpObjectSnapshot))(JsonSerializer.Serialize(Objects))
        Return copy
    End Function

    Friend Property DiscoveryCatalog As ReportBuilderSchemaCatalog
    Friend Property DiscoveredJoinRules As List(Of KnowledgeJoinRule)
End Class

Friend NotInheritable Class VdmMcpObjectSnapshot
    Public Property ObjectId As String
    Public Property Catalog As String = ""
    Public Property [Schema] As String = ""
    Public Property Name As String = ""
    Public Property Kind As String = "table"
    Public Property Description As String = ""
    Public Property Columns As New List(Of VdmMcpColumnSnapshot)
    Public Property Relationships As New List(Of VdmMcpRelationshipSnapshot)
End Class
