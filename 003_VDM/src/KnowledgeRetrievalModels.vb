''' <summary>
''' Two plain data holders for knowledge retrieval with no logic of their own. The first carries a
''' request's connection and view identity, provider and schema details, recent conversation
''' messages, gathered evidence lists and the query embedding with its model, cache flag and status.
''' The second pairs a retrieved item with an overall score and separate per-signal scores.
''' </summary>
Friend NotInheritable Class KnowledgeRetrievalRequestContext

    Public Property ConnectionName As String = ""
    Public Property ViewName As String = ""
    Public Property ProviderKind As String = ""
    Public Property ProviderVersion As String = ""
    Public Property SchemaFingerprint As String = ""
    Public Property LatestUserMessage As String = ""
    Public Property PriorSubstantiveUserMessage As String = ""
    Public Property PriorAssistantMessage As String = ""
    Public Property CurrentReportContext As String = ""
    Public Property EvidenceFields As New List(Of String)
    Public Property EvidenceTables As New List(Of String)
    Public Property EvidenceFilters As New List(Of String)
    Public Property EvidenceOutputs As New List(Of String)
    Public Property EvidenceJoins As New List(Of String)
    Public Property EvidenceSelectedExamples As New List(Of String)
    Public Property EvidenceRepairNeeds As New List(Of String)
    ''' <summary>
    ''' Unlike the strings and lists, which start empty, this stays Nothing until an embedding is
    ''' assigned.
    ''' </summary>
    Public Property QueryEmbedding As List(Of Single)
    Public Property QueryEmbeddingModel As String = ""
    Public Property QueryEmbeddingCacheHit As Boolean
    ''' <summary>
    ''' Starts as "not_attempted" until something records another status.
    ''' </summary>
    Public Property QueryEmbeddingStatus As String = "not_attempted"

End Class

''' <summary>
''' Generic over the retrieved item's type. Every score property is a Double that starts at zero, so
''' a signal that is never set reads as zero.
''' </summary>
Friend NotInheritable Class KnowledgeRetrievalRankedItem(Of T)
    Public Property Item As T
    Public Property Score As Double
    Public Property RecallScore As Double
    Public Property SemanticScore As Double
    Public Property StructuredScore As Double
    Public Property ExactScore As Double
    Public Property LexicalScore As Double
    Public Property SynonymScore As Double
    Public Property LearnedScore As Double
    Public Property IdentifierScore As Double
    Public Property OutcomeScore As Double
End Class
