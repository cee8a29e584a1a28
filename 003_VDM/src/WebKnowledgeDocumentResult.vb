''' <summary>
''' Carries one fetched web document; every property starts as an empty string.
''' </summary>
Public Class WebKnowledgeDocumentResult

    Public Sub New()
    End Sub

    Public Property Url As String = ""
    Public Property Title As String = ""
    Public Property FileName As String = ""
    Public Property Content As String = ""

End Class
