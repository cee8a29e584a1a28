''' <summary>
''' Defaults mark a snapshot as not loaded and unavailable until capture fills it in.
''' </summary>
Friend NotInheritable Class VdmMcpConnectionSnapshot
    Public Property ConnectionId As String
    Public Property ProviderType As String = "unknown"
    Public Property StateAtCapture As String = "not_loaded"
    ''' <summary>
    ''' This is set when the object is created, not when capture finishes, unless it is overwritten.
    ''' </summary>
    Public Property CapturedAtUtc As DateTimeOffset = DateTimeOffset.UtcNow
    Public Property SchemaRefreshedAtUtc As DateTimeOffset?
    Public Property Source As String = "unavailable"
    Public Property MetadataWarnings As String = ""
    Public Property Objects As New List(Of VdmMcpObjectSnapshot)
End Class

Friend NotInheritable Class VdmMcpObjectSnapshot
    Public Property ObjectId As String
    Public Property Catalog As String = ""
    Public Property Schema As String = ""
    Public Property Name As String = ""
    Public Property Kind As String = "table"
    Public Property Description As String = ""
    Public Property Columns As New List(Of VdmMcpColumnSnapshot)
    Public Property Relationships As New List(Of VdmMcpRelationshipSnapshot)
End Class

Friend NotInheritable Class VdmMcpColumnSnapshot
    Public Property Name As String
    Public Property DataType As String
    Public Property Description As String = ""
    ''' <summary>
    ''' Nothing means the source did not report the value, not False.
    ''' </summary>
    Public Property IsNullable As Boolean?
    Public Property IsPrimaryKey As Boolean?
End Class

Friend NotInheritable Class VdmMcpRelationshipSnapshot
    Public Property FromObject As String
    Public Property FromColumn As String
    Public Property ToObject As String
    Public Property ToColumn As String
    Public Property Kind As String
    Public Property Source As String
    Public Property Confidence As Double
End Class
