''' <summary>
''' OpenAI Vector Store Info (Store Id, and Store Name)
''' </summary>
Public Class OpenAIVectorStoreInfo
    ''' <summary>
    ''' Both properties start as an empty string rather than Nothing until assigned.
    ''' </summary>
    Public Property VectorStoreId As String = ""
    Public Property VectorStoreName As String = ""
End Class
