''' <summary>
''' Data holders for a knowledge retrieval index. Each entry carries an item's text, per-field token
''' lists, usage counts, flags, learned weighted tokens and an embedding vector, and a build result
''' pairs an index with a dirty flag.
''' </summary>
Friend NotInheritable Class KnowledgeRetrievalIndexEntry
    ''' <summary>
    ''' Every string property starts as an empty string, so a new entry has none set to Nothing
    ''' unless one is assigned later.
    ''' </summary>
    Public Property Category As String = ""
    Public Property SourceId As String = ""
    Public Property DisplayName As String = ""
    Public Property NormalizedText As String = ""
    Public Property RetrievalText As String = ""
    Public Property SourceSignature As String = ""
    ''' <summary>
    ''' Each list property starts as its own new empty list.
    ''' </summary>
    Public Property Tokens As List(Of String) = New List(Of String)()
    Public Property SynonymTokens As List(Of String) = New List(Of String)()
    Public Property IdentifierTokens As List(Of String) = New List(Of String)()
    Public Property TableTokens As List(Of String) = New List(Of String)()
    Public Property ColumnTokens As List(Of String) = New List(Of String)()
    Public Property DescriptionTokens As List(Of String) = New List(Of String)()
    Public Property DimensionTokens As List(Of String) = New List(Of String)()
    Public Property MeasureTokens As List(Of String) = New List(Of String)()
    Public Property DateTokens As List(Of String) = New List(Of String)()
    Public Property GroupingTokens As List(Of String) = New List(Of String)()
    Public Property OutputKinds As List(Of String) = New List(Of String)()
    Public Property SourceAffinityTokens As List(Of String) = New List(Of String)()
    ''' <summary>
    ''' These default to zero and Nothing until assigned.
    ''' </summary>
    Public Property BehaviorUseCount As Integer
    Public Property BehaviorRecencyUtc As DateTime?
    Public Property Importance As String = ""
    Public Property Scope As String = ""
    ''' <summary>
    ''' An entry starts enabled but not preferred.
    ''' </summary>
    Public Property IsEnabled As Boolean = True
    Public Property IsPreferred As Boolean
    Public Property LearnedTokens As List(Of KnowledgeRetrievalWeightedToken) = New List(Of KnowledgeRetrievalWeightedToken)()
    Public Property Embedding As List(Of Single) = New List(Of Single)()
    Public Property EmbeddingModel As String = ""
    Public Property EmbeddingUpdatedAtUtc As DateTime?
    Public Property EmbeddingSourceSignature As String = ""
End Class

Friend NotInheritable Class KnowledgeRetrievalIndexBuildResult
    ''' <summary>
    ''' Index has no initializer, so it stays Nothing until set; IsDirty defaults to False.
    ''' </summary>
    Public Property Index As KnowledgeRetrievalIndex
    Public Property IsDirty As Boolean
End Class
