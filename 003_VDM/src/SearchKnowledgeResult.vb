''' <summary>
''' The knowledge entries that best match a search text, best first, and whether the ranking used
''' embeddings (True) or only shared words (False).
''' </summary>
Friend NotInheritable Class SearchKnowledgeResult
    Public Property Query As String = ""
    Public Property Model As String = ""
    Public Property UsedEmbeddings As Boolean
    Public Property Matches As New List(Of SearchKnowledgeMatch)

    Friend NotInheritable Class SearchKnowledgeMatch
        Public Property Category As String = ""
        Public Property SourceId As String = ""
        Public Property DisplayName As String = ""
        Public Property Text As String = ""
        Public Property Score As Double
    End Class
End Class
