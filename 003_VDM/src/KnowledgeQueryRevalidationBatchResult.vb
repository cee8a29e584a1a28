''' <summary>
''' What one revalidation batch did: an item per processed query, whether the batch was cancelled
''' and whether any query changed (so the profile needs saving).
''' </summary>
Public Class KnowledgeQueryRevalidationBatchResult
    Public Property Items As List(Of KnowledgeQueryRevalidationItemResult) = New List(Of KnowledgeQueryRevalidationItemResult)
    Public Property Cancelled As Boolean
    Public Property Changed As Boolean
End Class
