''' <summary>
''' Plain data types hold a retrieval index, its learned vocabulary, and the results of column
''' searches and ranked knowledge selection; none of them has behavior. The index owns one learned
''' vocabulary and a list of entries, and the vocabulary in turn owns token links and validated
''' request matches, so they form one object graph. Every list property starts as an empty list and
''' every string as an empty string, so a newly built object can be read without null checks.
''' Timestamp properties take the current UTC time when the object is constructed, not when it is
''' saved.
''' </summary>
Friend NotInheritable Class KnowledgeRetrievalIndex
    Public Property Version As Integer = 1
    Public Property ConnectionName As String = ""
    Public Property EmbeddingModel As String = ""
    Public Property UpdatedAtUtc As DateTime = DateTime.UtcNow
    Public Property LearnedVocabulary As KnowledgeRetrievalLearnedVocabulary = New KnowledgeRetrievalLearnedVocabulary()
    Public Property Entries As List(Of KnowledgeRetrievalIndexEntry) = New List(Of KnowledgeRetrievalIndexEntry)()
End Class

Friend NotInheritable Class KnowledgeRetrievalLearnedVocabulary
    Public Property Version As Integer = 1
    ''' <summary>
    ''' The vocabulary keeps its own version and timestamp apart from the index's, so the two can
    ''' change independently.
    ''' </summary>
    Public Property UpdatedAtUtc As DateTime = DateTime.UtcNow
    Public Property Links As List(Of KnowledgeRetrievalLearnedLink) = New List(Of KnowledgeRetrievalLearnedLink)()
    Public Property ValidatedMatches As List(Of KnowledgeRetrievalValidatedMatch) = New List(Of KnowledgeRetrievalValidatedMatch)()
End Class

Friend NotInheritable Class KnowledgeRetrievalValidatedMatch
    Public Property Category As String = ""
    Public Property SourceId As String = ""
    Public Property ShapeSignature As String = ""
    Public Property RequestSignature As String = ""
    Public Property RequestText As String = ""
    Public Property RequestTokens As List(Of String) = New List(Of String)()
    Public Property ValidationSource As String = ""
    ''' <summary>
    ''' Starts at zero for a new match; nothing in these types increments it.
    ''' </summary>
    Public Property EvidenceCount As Integer
    Public Property LastValidatedAtUtc As DateTime = DateTime.UtcNow
End Class

Friend NotInheritable Class KnowledgeRetrievalLearnedLink
    Public Property Token As String = ""
    Public Property RelatedToken As String = ""
    Public Property Sources As List(Of String) = New List(Of String)()
    Public Property Weight As Double
    Public Property Confidence As Double
    Public Property EvidenceCount As Integer
    ''' <summary>
    ''' Nullable, unlike the timestamp on validated matches, so a link can exist with no validation
    ''' time recorded at all.
    ''' </summary>
    Public Property LastValidatedAtUtc As DateTime?
End Class

Friend NotInheritable Class KnowledgeRetrievalWeightedToken
    Public Property Token As String = ""
    Public Property Weight As Double
End Class

Friend NotInheritable Class KnowledgeSchemaColumnSearchResult
    Public Property TableKey As String = ""
    Public Property ColumnName As String = ""
    Public Property DataType As String = ""
    Public Property Description As String = ""
    Public Property SchemaFingerprint As String = ""
    Public Property Score As Double
    Public Property MatchType As String = ""
    ''' <summary>
    ''' Starts empty, so a result with no matched tokens still has a list to enumerate.
    ''' </summary>
    Public Property MatchedTokens As List(Of String) = New List(Of String)()
    Public Property HasEmbedding As Boolean
End Class

' ── Selection result types ───────────────────────────────────────────────────

Friend NotInheritable Class KnowledgeRetrievalSelection
    Public Property JoinRules As List(Of KnowledgeRetrievalRankedItem(Of KnowledgeJoinRule)) = New List(Of KnowledgeRetrievalRankedItem(Of KnowledgeJoinRule))()
    Public Property ExampleReports As List(Of KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport)) = New List(Of KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport))()
    Public Property SuccessfulQueries As List(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery)) = New List(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery))()
    Public Property RepairLessons As List(Of KnowledgeRetrievalRankedItem(Of KnowledgeRepairLesson)) = New List(Of KnowledgeRetrievalRankedItem(Of KnowledgeRepairLesson))()
    Public Property Memories As List(Of KnowledgeRetrievalRankedItem(Of KnowledgeUserMemory)) = New List(Of KnowledgeRetrievalRankedItem(Of KnowledgeUserMemory))()
    Public Property LoadedIndexEntryCount As Integer
    Public Property IndexLoadScope As String = ""
    Public Property IndexCacheHit As Boolean
    Public Property RequestEmbeddingUsed As Boolean
    Public Property RequestEmbeddingModel As String = ""
    Public Property RequestEmbeddingCacheHit As Boolean
    ''' <summary>
    ''' Starts as "not_attempted", so a selection that never tries to embed the request still
    ''' reports a status rather than an empty string.
    ''' </summary>
    Public Property RequestEmbeddingStatus As String = "not_attempted"
    ''' <summary>
    ''' The three elapsed counters are separate Long values in milliseconds, so index loading,
    ''' request embedding and ranking are each timed on their own.
    ''' </summary>
    Public Property IndexLoadElapsedMilliseconds As Long
    Public Property RequestEmbeddingElapsedMilliseconds As Long
    Public Property RankingElapsedMilliseconds As Long
End Class
