Partial Public Class OpenAIVectorStoreFileItem
    ''' <summary>The vector store the file was listed from.</summary>
    Public Property VectorStoreId As String = ""
End Class
