Partial Public Class ConnectionKnowledgeStore

End Class
