' Ranks the knowledge entries of a store against a search text. SearchKnowledge loads every entry
' and asks for a single query embedding, but only when lexical-only mode is off and some entry
' already carries a vector from the chosen model. Each entry is then scored by cosine similarity
' if both it and the query have vectors, and by word overlap otherwise, so both kinds of score end
' up in one list. Zero scores are dropped, the rest are sorted from highest down, and the first
' matchCount are kept.
Imports System.Text.RegularExpressions

''' <summary>
''' Ranks a store's knowledge entries against a search text: by cosine similarity of embeddings made
''' with the given model when the entry has one from that model, otherwise by the share of the
''' search words the entry contains.
''' </summary>
Friend NotInheritable Class VectorKnowledgeSearchProvider

    ''' <summary>
    ''' Never Nothing after construction, because a missing store is replaced with a default one.
    ''' </summary>
    Private ReadOnly _store As SqlKnowledgeVectorStore

    Public Sub New(store As SqlKnowledgeVectorStore)
        _store = If(store, New SqlKnowledgeVectorStore())
    End Sub

    ''' <param name="lexicalOnly">True skips the embedding request and ranks by shared words only.</param>
    Public Function SearchKnowledge(query As String, matchCount As Integer, lexicalOnly As Boolean, model As String) As SearchKnowledgeResult
        ' A blank model falls back to the configured embedding model, and any other value is
        ' trimmed.
        Dim embeddingModel = If(String.IsNullOrWhiteSpace(model), GlobalVars.VDMSettings.Bridgit_EmbeddingModel, model.Trim())
        Dim result As New SearchKnowledgeResult With {.Query = If(query, "").Trim(), .Model = embeddingModel}
        ' An empty query or a matchCount of zero or less returns before any load, with the query
        ' and model filled in but no matches assigned.
        If result.Query.Length = 0 OrElse matchCount <= 0 Then Return result

        Dim entries = _store.LoadEntries()
        Dim queryEmbedding As List(Of Single) = Nothing
        ' The embedding request is skipped when no entry could be compared with its result.
        If Not lexicalOnly AndAlso entries.Any(Function(entry) HasEmbedding(entry, embeddingModel)) Then
            queryEmbedding = New KnowledgeEmbeddingClient(GlobalVars.VDMSettings.Bridgit_APIKey, embeddingModel).TryCreateRequestEmbedding(result.Query)
        End If
        ' A failed or empty embedding sets this to False, so every entry is then scored by word
        ' overlap.
        result.UsedEmbeddings = queryEmbedding IsNot Nothing AndAlso queryEmbedding.Count > 0

        Dim queryWords = Words(result.Query)
        result.Matches = entries.
            Select(Function(entry) New SearchKnowledgeResult.SearchKnowledgeMatch With {
                .Category = entry.Category,
                .SourceId = entry.SourceId,
                .DisplayName = entry.DisplayName,
                .Text = entry.RetrievalText,
                .Score = If(result.UsedEmbeddings AndAlso HasEmbedding(entry, embeddingModel),
                            Cosine(queryEmbedding, entry.Embedding),
                            WordOverlap(queryWords, Words(entry.RetrievalText & " " & entry.DisplayName)))
            }).
            Where(Function(match) match.Score > 0).
            OrderByDescending(Function(match) match.Score).
            Take(matchCount).
            ToList()
        Return result
    End Function

    Private Shared Function HasEmbedding(entry As KnowledgeRetrievalIndexEntry, model As String) As Boolean
        Return entry.Embedding IsNot Nothing AndAlso entry.Embedding.Count > 0 AndAlso
            String.Equals(entry.EmbeddingModel, model, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function Cosine(left As List(Of Single), right As List(Of Single)) As Double
        ' Vectors of different lengths score 0, so an entry embedded at another dimension never
        ' matches by cosine.
        If left Is Nothing OrElse right Is Nothing OrElse left.Count <> right.Count Then Return 0
        Dim dot As Double = 0, leftNorm As Double = 0, rightNorm As Double = 0
        For i = 0 To left.Count - 1
            dot += left(i) * right(i)
            leftNorm += left(i) * left(i)
            rightNorm += right(i) * right(i)
        Next
        ' A zero-length vector scores 0 instead of dividing by zero.
        If leftNorm = 0 OrElse rightNorm = 0 Then Return 0
        Return dot / (Math.Sqrt(leftNorm) * Math.Sqrt(rightNorm))
    End Function

    Private Shared Function Words(text As String) As HashSet(Of String)
        ' Keeps lowercase runs of two or more ASCII letters or digits, without duplicates, so "Q3
        ' sales, a EU sales" gives {q3, sales, eu}. Single characters and non-ASCII letters are
        ' dropped.
        Return New HashSet(Of String)(Regex.Matches(If(text, "").ToLowerInvariant(), "[a-z0-9]{2,}").Cast(Of Match)().Select(Function(m) m.Value))
    End Function

    Private Shared Function WordOverlap(queryWords As HashSet(Of String), entryWords As HashSet(Of String)) As Double
        If queryWords.Count = 0 Then Return 0
        ' The share of query words the entry contains: for query {sales, q3, eu} and an entry
        ' holding sales and eu, the score is 2/3 ≈ 0.67. This score lies in 0..1, while a cosine
        ' score can range from -1 to 1.
        Return queryWords.Where(Function(word) entryWords.Contains(word)).Count() / CDbl(queryWords.Count)
    End Function

End Class
