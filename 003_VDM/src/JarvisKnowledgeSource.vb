Public Class KnowledgeWebSource
    ''' <summary>
    ''' Each new instance gets a fresh GUID in "N" format, which is 32 hex digits with no hyphens.
    ''' </summary>
    Public Property Id As String = Guid.NewGuid().ToString("N")
    Public Property Title As String = ""
    Public Property Url As String = ""
    Public Property VectorStoreFileId As String = ""
    Public Property KnowledgeFileName As String = ""
    ''' <summary>
    ''' This is nullable, so Nothing means no import time is recorded.
    ''' </summary>
    Public Property ImportedOn As DateTime?
    Public Property LastSyncError As String = ""
End Class

Public Class OpenAIVectorStoreFileItem
    Public Property Id As String = ""
    Public Property FileName As String = ""
    Public Property Status As String = ""
    ''' <summary>
    ''' Size and creation time are nullable and may stay unset.
    ''' </summary>
    Public Property SizeBytes As Long?
    Public Property CreatedAt As DateTime?
End Class
