Partial Friend NotInheritable Class KnowledgeRetrievalIndexEntry
    ''' <summary>
    ''' "missing" without a vector, "current" when the vector was built from the entry's current
    ''' text, otherwise "stale".
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore, System.Text.Json.Serialization.JsonIgnore>
    Public ReadOnly Property EmbeddingStatus As String
        Get
            If Embedding Is Nothing OrElse Embedding.Count = 0 Then Return "missing"
            Return If(String.Equals(EmbeddingSourceSignature, SourceSignature, StringComparison.Ordinal), "current", "stale")
        End Get
    End Property
End Class
