''' <summary>
''' Splits ranked example reports into a primary list and an alternatives list, both created empty
''' so callers can add items without a null check.
''' </summary>
Friend NotInheritable Class ReportBuilderExampleSelection
    Public Property Primary As List(Of KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport)) = New List(Of KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport))()
    Public Property Alternatives As List(Of KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport)) = New List(Of KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport))()
End Class
