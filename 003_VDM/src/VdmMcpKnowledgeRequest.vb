' Carries the parameters of one knowledge request as settable properties; only Limit,
' MaxCharacters and UseEmbeddings start with non-default values, and the rest begin as Nothing,
' False or zero.
Imports System.Text.Json

Friend NotInheritable Class VdmMcpKnowledgeRequest
    Public Property ConnectionId As String
    Public Property Category As String
    Public Property EntryId As String
    Public Property SnapshotRevision As String
    Public Property Search As String
    Public Property IncludeInactive As Boolean
    Public Property Offset As Integer
    Public Property Limit As Integer = 25
    Public Property JsonOffset As Integer
    Public Property MaxCharacters As Integer = 24000
    Public Property ExpectedRevision As String
    ''' <summary>
    ''' An unset JsonElement has ValueKind Undefined, so a missing Changes value can be told apart
    ''' from an explicit JSON null.
    ''' </summary>
    Public Property Changes As JsonElement
    Public Property Enabled As Boolean
    Public Property UserRequest As String
    Public Property ReportContext As String
    Public Property PriorUserMessage As String
    Public Property UseEmbeddings As Boolean = True
    Public Property ProviderType As String
End Class
