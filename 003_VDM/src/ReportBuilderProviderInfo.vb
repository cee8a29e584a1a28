''' <summary>
''' Identifying text for a provider and its connection type, every field defaulting to empty.
''' </summary>
Friend NotInheritable Class ReportBuilderProviderInfo
    Public Property ProviderKind As String = ""
    Public Property ProviderName As String = ""
    Public Property ProviderVersion As String = ""
    Public Property ConnectionType As String = ""
End Class
