' Maintains a per-connection retrieval index of knowledge entries and answers two kinds of lookup
' from it: ranked knowledge selection for a request, optionally with a query embedding, and
' token-scored schema column search. Rebuilds go through EnsureIndex, which loads the persisted
' index, hands it to the index builder as the existing state, optionally fills missing embeddings
' and saves only when something changed. Reads go through TryLoadPersistedIndex, which caches
' loaded indexes per connection and category set and reuses one only while the store's stamp is
' unchanged. Rebuilding and recording calls serialize on one shared lock object per connection,
' and validated query or example reuse is added to the learned vocabulary before the index is
' rebuilt and saved.
Imports System.Collections.Concurrent
Imports System.Diagnostics
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Every member is Shared, so the caches and lock objects below are process-wide and shared by all
''' callers working on the same connection.
''' </summary>
Friend NotInheritable Class KnowledgeRetrievalIndexService

    ''' <summary>
    ''' TryLoadPersistedIndex treats a stored index with any other Version as absent, so ranking
    ''' then runs against an empty index.
    ''' </summary>
    Friend Const CurrentIndexVersion As Integer = 7

    ''' <summary>
    ''' Categories loaded for knowledge ranking and for captured-index reads; schema_column is not
    ''' among them, so schema column search loads the index through a separate call and cache slot.
    ''' </summary>
    Private Shared ReadOnly KnowledgeCandidateCategories As String() = {"join_rule", "example_report", "successful_query", "repair_lesson", "memory"}

    ''' <summary>
    ''' One lock object per trimmed connection name, compared ignoring case, so names differing only
    ''' in case share a lock; entries are never removed.
    ''' </summary>
    Private Shared ReadOnly ConnectionLocks As New ConcurrentDictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Pairs a loaded index with the store stamp read before loading; the entry is reused only
    ''' while the store still reports exactly that stamp.
    ''' </summary>
    Private NotInheritable Class CachedKnowledgeIndex
        Public Property Stamp As String = ""
        Public Property Index As KnowledgeRetrievalIndex
    End Class

    ''' <summary>
    ''' Cap for RequestEmbeddingCache; the queue below holds keys in insertion order so trimming
    ''' evicts the oldest first, and reading a cached embedding does not move its key.
    ''' </summary>
    Private Const MaxCachedRequestEmbeddings As Integer = 512
    Private Shared ReadOnly RequestEmbeddingCache As New ConcurrentDictionary(Of String, List(Of Single))(StringComparer.Ordinal)
    Private Shared ReadOnly RequestEmbeddingCacheOrder As New ConcurrentQueue(Of String)

    ''' <summary>
    ''' Cap for KnowledgeIndexCache, whose keys combine connection name and category list; eviction
    ''' is oldest-inserted first, as with request embeddings.
    ''' </summary>
    Private Const MaxCachedKnowledgeIndexes As Integer = 12
    Private Shared ReadOnly KnowledgeIndexCache As New ConcurrentDictionary(Of String, CachedKnowledgeIndex)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly KnowledgeIndexCacheOrder As New ConcurrentQueue(Of String)


    ''' <summary>
    ''' Rebuilds without fetching embeddings; EnsureIndex takes the connection lock itself, and a
    ''' blank name or missing profile does nothing.
    ''' </summary>
    Public Shared Sub UpdatePersistedIndex(connectionName As String, profile As ConnectionKnowledgeProfile)
        If String.IsNullOrWhiteSpace(connectionName) OrElse profile Is Nothing Then Return
        EnsureIndex(connectionName, profile, False)
    End Sub

    Friend Shared Sub UpdatePersistedIndexFromStore(connectionName As String)
        If String.IsNullOrWhiteSpace(connectionName) Then Return
        ' SyncLock is reentrant for the same thread, so EnsureIndex taking this same lock again
        ' inside does not block; holding it here keeps the profile load and the rebuild in one
        ' critical section.
        SyncLock ConnectionLocks.GetOrAdd(connectionName.Trim(), Function(connectionKey) New Object())
            Dim store As New ConnectionKnowledgeStore(connectionName)
            EnsureIndex(connectionName, store.LoadProfile(), False)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Loads only the knowledge categories, attaches a query embedding when semantic ranking is on,
    ''' ranks, and then stamps the selection with cache and timing data. A blank connection or
    ''' missing profile returns an empty selection with no timings.
    ''' </summary>
    Public Shared Function SelectRelevantKnowledge(
        connectionName As String,
        profile As ConnectionKnowledgeProfile,
        request As KnowledgeRetrievalRequestContext,
        Optional enableSemanticRanking As Boolean = True) As KnowledgeRetrievalSelection
        If String.IsNullOrWhiteSpace(connectionName) OrElse profile Is Nothing Then
            Return New KnowledgeRetrievalSelection()
        End If

        Dim indexLoadStopwatch = Stopwatch.StartNew()
        Dim indexCacheHit As Boolean = False
        Dim index = TryLoadPersistedIndex(connectionName, KnowledgeCandidateCategories, indexCacheHit)
        indexLoadStopwatch.Stop()
        ' A missing, stale-version or unreadable index still yields a ranking, done against an
        ' empty index.
        If index Is Nothing Then index = New KnowledgeRetrievalIndex()
        Dim requestEmbeddingStopwatch = Stopwatch.StartNew()
        If enableSemanticRanking Then
            TryPopulateRequestEmbedding(index, request)
        ElseIf request IsNot Nothing Then
            request.QueryEmbedding = Nothing
            request.QueryEmbeddingModel = ""
            request.QueryEmbeddingCacheHit = False
            request.QueryEmbeddingStatus = "disabled_by_feature_flag"
        End If
        requestEmbeddingStopwatch.Stop()
        Dim rankingStopwatch = Stopwatch.StartNew()
        Dim ranker As New KnowledgeRetrievalRanker()
        Dim selection = ranker.SelectRelevantKnowledge(profile, index, request)
        rankingStopwatch.Stop()
        selection.IndexLoadScope = "knowledge_categories_only"
        selection.IndexCacheHit = indexCacheHit
        selection.IndexLoadElapsedMilliseconds = indexLoadStopwatch.ElapsedMilliseconds
        selection.RequestEmbeddingElapsedMilliseconds = requestEmbeddingStopwatch.ElapsedMilliseconds
        selection.RankingElapsedMilliseconds = rankingStopwatch.ElapsedMilliseconds
        Return selection
    End Function

    ''' <summary>
    ''' Loads the index with no category list, which gives it a cache slot apart from the
    ''' knowledge-category load, and returns an empty list when nothing could be loaded.
    ''' </summary>
    Public Shared Function SelectRelevantSchemaColumns(
        connectionName As String,
        requestText As String,
        Optional finalLimit As Integer = 25
    ) As List(Of KnowledgeSchemaColumnSearchResult)
        Dim index = TryLoadPersistedIndex(connectionName)
        If index Is Nothing OrElse index.Entries Is Nothing Then
            Return New List(Of KnowledgeSchemaColumnSearchResult)()
        End If
        Return SelectRelevantSchemaColumns(index, requestText, finalLimit)
    End Function

    Public Shared Function SelectRelevantSchemaColumnsBatch(
        connectionName As String,
        requestTexts As IEnumerable(Of String),
        Optional finalLimit As Integer = 25
    ) As Dictionary(Of String, List(Of KnowledgeSchemaColumnSearchResult))
        Dim resultMap As New Dictionary(Of String, List(Of KnowledgeSchemaColumnSearchResult))(StringComparer.OrdinalIgnoreCase)
        ' Blank texts are dropped and the rest trimmed and deduplicated ignoring case, so "Order
        ' Date" and " order date " are scored once under one key; the map is also
        ' case-insensitive.
        Dim values = (If(requestTexts, Enumerable.Empty(Of String)()).
            Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
            Select(Function(value) value.Trim()).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList())
        ' With no usable texts or no index the map has no keys at all rather than keys with empty
        ' lists, so a missing key means no matches.
        If values.Count = 0 Then Return resultMap

        ' One index load serves every text in the batch.
        Dim index = TryLoadPersistedIndex(connectionName)
        If index Is Nothing OrElse index.Entries Is Nothing Then Return resultMap

        For Each requestText In values
            resultMap(requestText) = SelectRelevantSchemaColumns(index, requestText, finalLimit)
        Next
        Return resultMap
    End Function

    ''' <summary>
    ''' Scores only enabled schema_column entries against the tokenized request.
    ''' </summary>
    Private Shared Function SelectRelevantSchemaColumns(
        index As KnowledgeRetrievalIndex,
        requestText As String,
        finalLimit As Integer
    ) As List(Of KnowledgeSchemaColumnSearchResult)
        If index Is Nothing OrElse index.Entries Is Nothing Then Return New List(Of KnowledgeSchemaColumnSearchResult)()

        Dim requestTokenList = ExtractSchemaColumnSearchTokens(requestText)
        Dim requestTokenSet As New HashSet(Of String)(requestTokenList, StringComparer.OrdinalIgnoreCase)
        Dim requestSeparatorless = NormalizeSchemaSearchSeparatorless(requestText)
        ' When the text yields neither tokens nor a separatorless form, nothing can score, so the
        ' scan is skipped.
        If requestTokenList.Count = 0 AndAlso String.IsNullOrWhiteSpace(requestSeparatorless) Then
            Return New List(Of KnowledgeSchemaColumnSearchResult)()
        End If

        ' Highest score first; ties break alphabetically by table and then column so results are
        ' stable. Take never goes below one, so a finalLimit of 0 or -5 still returns the top
        ' result.
        Return index.Entries.
            Where(Function(entry) entry IsNot Nothing AndAlso
                entry.IsEnabled AndAlso
                String.Equals(entry.Category, "schema_column", StringComparison.OrdinalIgnoreCase)).
            Select(Function(entry) ScoreSchemaColumnEntry(entry, requestTokenList, requestTokenSet, requestSeparatorless)).
            Where(Function(result) result IsNot Nothing AndAlso result.Score > 0).
            OrderByDescending(Function(result) result.Score).
            ThenBy(Function(result) result.TableKey, StringComparer.OrdinalIgnoreCase).
            ThenBy(Function(result) result.ColumnName, StringComparer.OrdinalIgnoreCase).
            Take(Math.Max(1, finalLimit)).
            ToList()
    End Function

    ''' <summary>
    ''' Builds a score from whole-request and per-token matches against the column name, description
    ''' tokens, table name and learned tokens, returning Nothing when the entry can't be placed or
    ''' nothing matched.
    ''' </summary>
    Private Shared Function ScoreSchemaColumnEntry(
        entry As KnowledgeRetrievalIndexEntry,
        requestTokens As List(Of String),
        requestTokenSet As HashSet(Of String),
        requestSeparatorless As String
    ) As KnowledgeSchemaColumnSearchResult
        ' SourceId holds fingerprint, table key and column name separated by pipes; fewer than
        ' three parts means the entry is skipped, and parts after the third are ignored.
        Dim sourceParts = (If(entry.SourceId, "")).Split("|"c)
        If sourceParts.Length < 3 Then Return Nothing
        Dim schemaFingerprint = sourceParts(0)
        Dim tableKey = sourceParts(1)
        Dim columnName = sourceParts(2)
        If String.IsNullOrWhiteSpace(tableKey) OrElse String.IsNullOrWhiteSpace(columnName) Then Return Nothing

        Dim columnTokens = If(entry.ColumnTokens, New List(Of String)()).
            Where(Function(token) Not String.IsNullOrWhiteSpace(token)).
            ToList()
        ' Stored token lists take precedence; the column and table names are tokenized here only
        ' when the entry carries no usable list. Description tokens get no such fallback.
        If columnTokens.Count = 0 Then columnTokens = ExtractSchemaColumnSearchTokens(columnName)
        Dim tableTokens = If(entry.TableTokens, New List(Of String)()).
            Where(Function(token) Not String.IsNullOrWhiteSpace(token)).
            ToList()
        If tableTokens.Count = 0 Then tableTokens = ExtractSchemaColumnSearchTokens(tableKey)
        Dim descriptionTokens = If(entry.DescriptionTokens, New List(Of String)()).
            Where(Function(token) Not String.IsNullOrWhiteSpace(token)).
            ToList()
        Dim columnSeparatorless = NormalizeSchemaSearchSeparatorless(columnName)
        Dim tableSeparatorless = NormalizeSchemaSearchSeparatorless(tableKey)
        Dim matchedTokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim score As Double = 0
        Dim matchType As String = ""

        ' The whole request is compared first: an exact separatorless match with the column adds
        ' 120, otherwise the request being contained in the column's separatorless name adds 70.
        ' An exact match plus two request tokens found among the column tokens scores 120 + 28 +
        ' 28 = 176.
        If Not String.IsNullOrWhiteSpace(requestSeparatorless) AndAlso
           String.Equals(requestSeparatorless, columnSeparatorless, StringComparison.OrdinalIgnoreCase) Then
            score += 120
            matchType = "exact_normalized_column"
            matchedTokens.Add(requestSeparatorless)
        ElseIf Not String.IsNullOrWhiteSpace(requestSeparatorless) AndAlso
               columnSeparatorless.Contains(requestSeparatorless, StringComparison.OrdinalIgnoreCase) Then
            score += 70
            matchType = "partial_normalized_column"
            matchedTokens.Add(requestSeparatorless)
        End If

        ' Each request token counts in the first bucket it hits only, column (28), then
        ' description (14), then table (6), so a token in both the column and table names adds 28,
        ' not 34. The first kind of hit fixes matchType.
        For Each token In requestTokens
            If columnTokens.Contains(token, StringComparer.OrdinalIgnoreCase) Then
                score += 28
                matchedTokens.Add(token)
                If String.IsNullOrWhiteSpace(matchType) Then matchType = "column_token"
            ElseIf descriptionTokens.Contains(token, StringComparer.OrdinalIgnoreCase) Then
                ' A description hit scores 90 instead of 14 only for a one-token request whose
                ' separatorless form equals that token's, that is, a single word naming a
                ' description term.
                Dim descriptionDirectMatch = requestTokens.Count = 1 AndAlso
                    String.Equals(NormalizeSchemaSearchSeparatorless(token), requestSeparatorless, StringComparison.OrdinalIgnoreCase)
                score += If(descriptionDirectMatch, 90, 14)
                matchedTokens.Add(token)
                If String.IsNullOrWhiteSpace(matchType) Then matchType = If(descriptionDirectMatch, "exact_description_token", "description_token")
            ElseIf tableTokens.Contains(token, StringComparer.OrdinalIgnoreCase) Then
                score += 6
                matchedTokens.Add(token)
                If String.IsNullOrWhiteSpace(matchType) Then matchType = "table_token"
            End If
        Next

        ' Learned tokens add to the bucket scores even for tokens already counted there. Each hit
        ' adds weight times 4 clamped to 1..12: weight 2 adds 8, weight 5 adds 12, weight 0.1 adds
        ' 1.
        If entry.LearnedTokens IsNot Nothing Then
            For Each weightedToken In entry.LearnedTokens.Where(Function(item) item IsNot Nothing)
                If requestTokenSet.Contains(weightedToken.Token) Then
                    score += Math.Min(12, Math.Max(1, weightedToken.Weight * 4))
                    matchedTokens.Add(weightedToken.Token)
                    If String.IsNullOrWhiteSpace(matchType) Then matchType = "learned_token"
                End If
            Next
        End If

        ' Entries with no positive score are dropped here; the caller filters on Score > 0 as
        ' well.
        If score <= 0 Then Return Nothing

        Return New KnowledgeSchemaColumnSearchResult() With {
            .TableKey = tableKey,
            .ColumnName = columnName,
            .DataType = ResolveSchemaColumnEntryDataType(entry),
            .Description = ResolveSchemaColumnEntryDescription(entry),
            .SchemaFingerprint = schemaFingerprint,
            .Score = score,
            .MatchType = If(String.IsNullOrWhiteSpace(matchType), "token", matchType),
            .MatchedTokens = matchedTokens.ToList(),
            .HasEmbedding = entry.Embedding IsNot Nothing AndAlso entry.Embedding.Count > 0
        }
    End Function

    ''' <summary>
    ''' Takes the first affinity token containing any listed type name as a substring, so "bigint"
    ''' and "nvarchar(50)" both qualify. A missing list gives an empty string, while a list with no
    ''' such token gives Nothing.
    ''' </summary>
    Private Shared Function ResolveSchemaColumnEntryDataType(entry As KnowledgeRetrievalIndexEntry) As String
        If entry Is Nothing OrElse entry.SourceAffinityTokens Is Nothing Then Return ""
        Return entry.SourceAffinityTokens.
            FirstOrDefault(Function(token)
                               Return Not String.IsNullOrWhiteSpace(token) AndAlso
                                      {"int", "integer", "float", "decimal", "money", "numeric", "datetime", "date", "nvarchar", "varchar", "char", "text", "bit", "boolean"}.Any(
                                       Function(typeToken) token.IndexOf(typeToken, StringComparison.OrdinalIgnoreCase) >= 0)
                           End Function)
    End Function

    Private Shared Function ResolveSchemaColumnEntryDescription(entry As KnowledgeRetrievalIndexEntry) As String
        Dim retrievalText = If(entry?.RetrievalText, "")
        If String.IsNullOrWhiteSpace(retrievalText) Then Return ""
        Return retrievalText.Trim()
    End Function

    ''' <summary>
    ''' Each regex match is a letter followed by letters, digits or underscores, or a run of digits;
    ''' the whole match and its parts are normalized and kept only when learnable, then deduplicated
    ''' ignoring case.
    ''' </summary>
    Private Shared Function ExtractSchemaColumnSearchTokens(value As String) As List(Of String)
        Return Regex.Matches(If(value, ""), "[A-Za-z][A-Za-z0-9_]*|\d+").
            Cast(Of Match)().
            SelectMany(Function(match)
                           Dim rawValue = match.Value
                           Dim normalized = KnowledgeRetrievalVocabulary.NormalizeScoringToken(rawValue)
                           Dim tokens As New List(Of String)()
                           If KnowledgeRetrievalVocabulary.IsLearnableToken(normalized) Then tokens.Add(normalized)
                           ' Parts split at a lowercase letter or digit followed by an uppercase
                           ' letter, or at underscores; "OrderDate" yields "Order" and "Date"
                           ' besides the whole word. Hyphens, dots and spaces never occur inside a
                           ' match, so only underscores and case changes split in practice.
                           For Each part In Regex.Split(rawValue, "(?<=[a-z0-9])(?=[A-Z])|[_\s\-\.]+")
                               Dim partToken = KnowledgeRetrievalVocabulary.NormalizeScoringToken(part)
                               If KnowledgeRetrievalVocabulary.IsLearnableToken(partToken) Then tokens.Add(partToken)
                           Next
                           Return tokens
                       End Function).
            Where(Function(token) Not String.IsNullOrWhiteSpace(token)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
    End Function

    ''' <summary>
    ''' After the scoring normalization every character outside lowercase a-z and digits is removed,
    ''' which lets "order_date" and "order date" compare equal when normalization gives both the
    ''' same letters.
    ''' </summary>
    Private Shared Function NormalizeSchemaSearchSeparatorless(value As String) As String
        Return Regex.Replace(KnowledgeRetrievalVocabulary.NormalizeScoringToken(If(value, "")), "[^a-z0-9]+", "")
    End Function


    ''' <summary>
    ''' Sets QueryEmbedding and a status on the request. Each early exit leaves the embedding
    ''' cleared and records why, so callers can tell a failure from semantic ranking being off.
    ''' </summary>
    Private Shared Sub TryPopulateRequestEmbedding(
        index As KnowledgeRetrievalIndex,
        request As KnowledgeRetrievalRequestContext,
        Optional capturedApiKey As String = Nothing,
        Optional capturedModel As String = Nothing
    )
        If request Is Nothing Then Return

        ' Reset first so a request reused across calls never keeps an embedding from a previous
        ' model or text.
        request.QueryEmbedding = Nothing
        request.QueryEmbeddingModel = ""
        request.QueryEmbeddingCacheHit = False
        request.QueryEmbeddingStatus = "not_attempted"

        If index Is Nothing OrElse index.Entries Is Nothing Then
            request.QueryEmbeddingStatus = "no_candidate_embeddings"
            Return
        End If

        ' The index's model wins, so the query vector matches the stored vectors; only when the
        ' index names none does the captured model, or else the global setting, apply.
        Dim model = If(index.EmbeddingModel, "").Trim()
        If String.IsNullOrWhiteSpace(model) Then
            model = If(capturedModel, If(GlobalVars.VDMSettings?.Bridgit_EmbeddingModel, "")).Trim()
        End If
        ' A captured key that is an empty string is not Nothing, so it blocks the fallback to the
        ' global setting and ends in embedding_settings_unavailable.
        Dim apiKey = If(capturedApiKey, If(GlobalVars.VDMSettings?.Bridgit_APIKey, "")).Trim()
        If String.IsNullOrWhiteSpace(model) OrElse String.IsNullOrWhiteSpace(apiKey) Then
            request.QueryEmbeddingStatus = "embedding_settings_unavailable"
            Return
        End If

        ' A query vector is only worth generating when some entry has a non-empty embedding from
        ' the same model or with no model recorded.
        If Not index.Entries.Any(Function(entry) entry IsNot Nothing AndAlso
                                 entry.Embedding IsNot Nothing AndAlso
                                 entry.Embedding.Count > 0 AndAlso
                                 (String.IsNullOrWhiteSpace(entry.EmbeddingModel) OrElse String.Equals(entry.EmbeddingModel, model, StringComparison.OrdinalIgnoreCase))) Then
            request.QueryEmbeddingStatus = "no_compatible_candidate_embeddings"
            Return
        End If

        ' The text sent for embedding comes from the ranker, so the ranker and this cache agree on
        ' what the request means.
        Dim requestText = KnowledgeRetrievalRanker.BuildEmbeddingRequestText(request)
        If String.IsNullOrWhiteSpace(requestText) Then
            request.QueryEmbeddingStatus = "empty_request_text"
            Return
        End If

        ' Only a non-empty cached embedding counts as a hit; anything else falls through to
        ' generation.
        Dim cacheKey = BuildRequestEmbeddingCacheKey(model, requestText)
        Dim cachedEmbedding As List(Of Single) = Nothing
        If RequestEmbeddingCache.TryGetValue(cacheKey, cachedEmbedding) AndAlso
           cachedEmbedding IsNot Nothing AndAlso
           cachedEmbedding.Count > 0 Then
            request.QueryEmbedding = cachedEmbedding
            request.QueryEmbeddingModel = model
            request.QueryEmbeddingCacheHit = True
            request.QueryEmbeddingStatus = "cache_hit"
            Return
        End If

        ' The request embedding call is limited to 15 seconds; a null or empty result is reported
        ' as generation_failed and is not cached.
        Dim client As New KnowledgeEmbeddingClient(apiKey, model, TimeSpan.FromSeconds(15))
        Dim embedding = client.TryCreateRequestEmbedding(requestText)
        If embedding Is Nothing OrElse embedding.Count = 0 Then
            request.QueryEmbeddingStatus = "generation_failed"
            Return
        End If

        ' New embeddings are cached and queued before trimming, so the entry just added stays
        ' unless more than 512 newer keys follow it.
        RequestEmbeddingCache(cacheKey) = embedding
        RequestEmbeddingCacheOrder.Enqueue(cacheKey)
        TrimRequestEmbeddingCache()

        request.QueryEmbedding = embedding
        request.QueryEmbeddingModel = model
        request.QueryEmbeddingStatus = "generated"
    End Sub

    ''' <summary>
    ''' The model is lowercased but the request text keeps its case, so texts differing only in case
    ''' get separate entries; the NUL separator keeps model and text boundaries unambiguous before
    ''' hashing the UTF-8 bytes to a lowercase hex key.
    ''' </summary>
    Private Shared Function BuildRequestEmbeddingCacheKey(model As String, requestText As String) As String
        Dim rawKey = (If(model, "").Trim().ToLowerInvariant()) & ChrW(0) & (If(requestText, "").Trim())
        Return Net48.ToHexString(Net48.HashData(Encoding.UTF8.GetBytes(rawKey))).ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Removes keys in queue order until the count is back at the cap; an empty queue ends the loop
    ''' even if the count is still over.
    ''' </summary>
    Private Shared Sub TrimRequestEmbeddingCache()
        While RequestEmbeddingCache.Count > MaxCachedRequestEmbeddings
            Dim keyToRemove As String = Nothing
            If Not RequestEmbeddingCacheOrder.TryDequeue(keyToRemove) Then Exit While
            Dim embedding As List(Of Single) = Nothing
            RequestEmbeddingCache.TryRemove(keyToRemove, embedding)
        End While
    End Sub

    ''' <summary>
    ''' Convenience overload for callers that don't need to know whether the cache served the index.
    ''' </summary>
    Private Shared Function TryLoadPersistedIndex(
        connectionName As String,
        Optional categories As IEnumerable(Of String) = Nothing
    ) As KnowledgeRetrievalIndex
        Dim cacheHit As Boolean = False
        Return TryLoadPersistedIndex(connectionName, categories, cacheHit)
    End Function

    ''' <summary>
    ''' Returns the index for a connection and category set, reporting whether it came from cache,
    ''' or Nothing when the name is blank, the stored index is rejected or loading throws.
    ''' </summary>
    Private Shared Function TryLoadPersistedIndex(
        connectionName As String,
        categories As IEnumerable(Of String),
        ByRef cacheHit As Boolean
    ) As KnowledgeRetrievalIndex
        cacheHit = False
        Dim normalizedConnection = If(connectionName, "").Trim()
        If String.IsNullOrWhiteSpace(normalizedConnection) Then Return Nothing
        Try
            Dim store As New ConnectionKnowledgeStore(normalizedConnection)
            Const categorySeparator As String = "|"
            ' Categories are trimmed, lowercased, deduplicated and sorted before joining, so
            ' {"Memory", "join_rule", "memory"} and {"join_rule", "memory"} both give
            ' "join_rule|memory" and share a cache slot.
            Dim normalizedCategories = String.Join(categorySeparator,
                (If(categories, Enumerable.Empty(Of String)())).
                    Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
                    Select(Function(value) value.Trim().ToLowerInvariant()).
                    Distinct(StringComparer.OrdinalIgnoreCase).
                    OrderBy(Function(value) value, StringComparer.OrdinalIgnoreCase))
            Dim cacheKey = normalizedConnection & ChrW(0) & normalizedCategories
            Dim indexStamp = store.GetRetrievalIndexStamp()
            Dim cachedIndex As CachedKnowledgeIndex = Nothing
            ' A blank stamp disables caching entirely, so such a store is read from disk on every
            ' call.
            If Not String.IsNullOrWhiteSpace(indexStamp) AndAlso
               KnowledgeIndexCache.TryGetValue(cacheKey, cachedIndex) AndAlso
               cachedIndex IsNot Nothing AndAlso
               cachedIndex.Index IsNot Nothing AndAlso
               String.Equals(cachedIndex.Stamp, indexStamp, StringComparison.Ordinal) Then
                cacheHit = True
                Return cachedIndex.Index
            End If

            ' The store is asked for the original category list; only the cache key uses the
            ' normalized form.
            Dim index = store.LoadRetrievalIndex(categories)
            ' An index from another format version or recorded under a different connection name
            ' is rejected rather than ranked.
            If index Is Nothing OrElse
               index.Version <> CurrentIndexVersion OrElse
               Not String.Equals(If(index.ConnectionName, ""), normalizedConnection, StringComparison.OrdinalIgnoreCase) Then
                Return Nothing
            End If
            ' The stamp is read again after loading, and the index is cached only when that value
            ' still equals the stamp read before loading.
            Dim stampAfterLoad = store.GetRetrievalIndexStamp()
            If Not String.IsNullOrWhiteSpace(indexStamp) AndAlso
               String.Equals(stampAfterLoad, indexStamp, StringComparison.Ordinal) Then
                ' The key is queued only when it is new, so replacing a stale entry does not put a
                ' second copy of its key into the eviction order.
                Dim existingEntry = KnowledgeIndexCache.ContainsKey(cacheKey)
                KnowledgeIndexCache(cacheKey) = New CachedKnowledgeIndex() With {
                    .Stamp = indexStamp,
                    .Index = index
                }
                If Not existingEntry Then KnowledgeIndexCacheOrder.Enqueue(cacheKey)
                TrimKnowledgeIndexCache()
            End If
            Return index
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same oldest-first eviction as the request embedding cache, bounded at 12 entries.
    ''' </summary>
    Private Shared Sub TrimKnowledgeIndexCache()
        While KnowledgeIndexCache.Count > MaxCachedKnowledgeIndexes
            Dim keyToRemove As String = Nothing
            If Not KnowledgeIndexCacheOrder.TryDequeue(keyToRemove) Then Exit While
            Dim cachedIndex As CachedKnowledgeIndex = Nothing
            KnowledgeIndexCache.TryRemove(keyToRemove, cachedIndex)
        End While
    End Sub

    ''' <summary>
    ''' Loads the profile when none is given, outside the connection lock, then rebuilds with
    ''' embedding refresh allowed; without a profile it only reports progress and returns.
    ''' </summary>
    Public Shared Sub RefreshPersistedIndexEmbeddings(connectionName As String, Optional profile As ConnectionKnowledgeProfile = Nothing, Optional progress As IProgress(Of KnowledgeSchemaRefreshProgress) = Nothing)
        If String.IsNullOrWhiteSpace(connectionName) Then Return
        Dim activeProfile = profile
        If activeProfile Is Nothing Then
            ReportIndexServiceProgress(progress, "Loading Knowledge profile for retrieval index refresh.", 7, "Loading retrieval index")
            Dim store As New ConnectionKnowledgeStore(connectionName)
            activeProfile = store.LoadProfile()
        End If
        If activeProfile Is Nothing Then
            ReportIndexServiceProgress(progress, "No Knowledge profile is available for retrieval index refresh.", 7, "Loading retrieval index")
            Return
        End If
        EnsureIndex(connectionName, activeProfile, True, progress)
    End Sub

    ''' <summary>
    ''' Records that a successful query answered this request, using the ranker's shape signature
    ''' for the query and "successful_query" as the validation source.
    ''' </summary>
    Public Shared Sub RecordValidatedSuccessfulQuery(
        connectionName As String,
        userRequest As String,
        successfulQuery As KnowledgeSuccessfulQuery,
        Optional profile As ConnectionKnowledgeProfile = Nothing,
        Optional progress As IProgress(Of KnowledgeSchemaRefreshProgress) = Nothing)
        If successfulQuery Is Nothing Then Return

        RecordValidatedMatch(
            connectionName,
            profile,
            "successful_query",
            successfulQuery.Id,
            KnowledgeRetrievalRanker.BuildSuccessfulQueryShapeSignature(successfulQuery),
            userRequest,
            "successful_query",
            progress)
    End Sub

    ''' <summary>
    ''' Records reuse of an example report, using the store's normalized SQL signature as shape and
    ''' "example_reuse" as the validation source.
    ''' </summary>
    Public Shared Sub RecordValidatedExampleReuse(
        connectionName As String,
        userRequest As String,
        exampleReport As KnowledgeExampleReport,
        Optional profile As ConnectionKnowledgeProfile = Nothing,
        Optional progress As IProgress(Of KnowledgeSchemaRefreshProgress) = Nothing)
        If exampleReport Is Nothing Then Return

        RecordValidatedMatch(
            connectionName,
            profile,
            "example_report",
            exampleReport.Id,
            ConnectionKnowledgeStore.NormalizeExampleSqlSignature(exampleReport.SqlTemplate),
            userRequest,
            "example_reuse",
            progress)
    End Sub

    ''' <summary>
    ''' Reads an index file directly from a path, limited to the knowledge categories, bypassing the
    ''' connection store and both caches.
    ''' </summary>
    Friend Shared Function ReadCapturedKnowledgeIndex(indexPath As String) As KnowledgeRetrievalIndex
        Return (New KnowledgeRetrievalSqliteStore()).LoadIndex(indexPath, KnowledgeCandidateCategories, True)
    End Function

    ''' <summary>
    ''' Ranks against an index the caller already holds, so no index load time or cache hit is
    ''' reported; embeddings use the supplied key and model rather than only global settings.
    ''' </summary>
    Friend Shared Function SelectFromCapturedIndex(
        profile As ConnectionKnowledgeProfile,
        index As KnowledgeRetrievalIndex,
        request As KnowledgeRetrievalRequestContext,
        useEmbeddings As Boolean,
        apiKey As String,
        model As String) As KnowledgeRetrievalSelection

        Dim requestEmbeddingStopwatch = Stopwatch.StartNew()
        If useEmbeddings Then
            ' Passing empty strings instead of Nothing keeps TryPopulateRequestEmbedding from
            ' falling back to the global key and model settings.
            TryPopulateRequestEmbedding(index, request, If(apiKey, ""), If(model, ""))
        Else
            request.QueryEmbeddingStatus = "disabled_by_mcp_request"
        End If
        requestEmbeddingStopwatch.Stop()

        Dim rankingStopwatch = Stopwatch.StartNew()
        Dim ranker As New KnowledgeRetrievalRanker()
        Dim selection = ranker.SelectRelevantKnowledge(profile, index, request)
        rankingStopwatch.Stop()
        selection.RequestEmbeddingElapsedMilliseconds = requestEmbeddingStopwatch.ElapsedMilliseconds
        selection.RankingElapsedMilliseconds = rankingStopwatch.ElapsedMilliseconds
        selection.IndexLoadScope = "knowledge_categories_only_read_only_sqlite"
        Return selection
    End Function

    ''' <summary>
    ''' Rebuilds with embeddings for an explicit knowledge directory. Because the model is never
    ''' Nothing here, ResolveEmbeddingModel is not consulted even when an empty model is passed.
    ''' </summary>
    Friend Shared Function RefreshCapturedIndex(
        connectionName As String,
        profile As ConnectionKnowledgeProfile,
        knowledgeDirectory As String,
        apiKey As String,
        model As String,
        Optional verifyBeforeBuild As Action = Nothing) As KnowledgeRetrievalIndex

        Return EnsureIndex(
            connectionName,
            profile,
            True,
            knowledgeDirectory:=knowledgeDirectory,
            capturedApiKey:=If(apiKey, ""),
            capturedModel:=If(model, ""),
            verifyBeforeBuild:=verifyBeforeBuild)
    End Function

    ''' <summary>
    ''' Runs the whole load, build, embed and save sequence under the connection lock and returns
    ''' the built index whether or not it was saved.
    ''' </summary>
    Private Shared Function EnsureIndex(
        connectionName As String,
        profile As ConnectionKnowledgeProfile,
        allowEmbeddings As Boolean,
        Optional progress As IProgress(Of KnowledgeSchemaRefreshProgress) = Nothing,
        Optional knowledgeDirectory As String = Nothing,
        Optional capturedApiKey As String = Nothing,
        Optional capturedModel As String = Nothing,
        Optional verifyBeforeBuild As Action = Nothing
    ) As KnowledgeRetrievalIndex

        Dim normalizedConnection = If(connectionName, "").Trim()
        ReportIndexServiceProgress(progress, "Waiting for retrieval index lock.", 7, "Loading retrieval index")

        SyncLock ConnectionLocks.GetOrAdd(normalizedConnection, Function(connectionKey) New Object())
            ' The verification callback runs inside the lock and before anything is loaded; an
            ' exception from it leaves the lock and stops the rebuild.
            If verifyBeforeBuild IsNot Nothing Then
                verifyBeforeBuild.Invoke()
            End If
            ReportIndexServiceProgress(progress, "Loading persisted retrieval index.", 7, "Loading retrieval index")
            Dim store As New ConnectionKnowledgeStore(normalizedConnection, knowledgeDirectory)
            ' The existing index is loaded with no category list and handed to the builder, which
            ' decides from it what changed.
            Dim existing = store.LoadRetrievalIndex(Nothing)
            ReportIndexServiceProgress(progress, If(existing Is Nothing, "No persisted retrieval index found; building a new index.", "Persisted retrieval index loaded."), 7, "Loading retrieval index")
            ReportIndexServiceProgress(progress, "Resolving retrieval index embedding model.", 7, "Loading retrieval index")
            ' A captured model, even an empty one, takes precedence over the configured model.
            Dim embeddingModel = If(capturedModel, ResolveEmbeddingModel())
            ' A schema catalog is loaded from the store, using the profile's discovery query, only
            ' when an explicit knowledge directory was given.
            Dim builder = If(knowledgeDirectory Is Nothing,
                New KnowledgeRetrievalIndexBuilder(),
                New KnowledgeRetrievalIndexBuilder(store.LoadSchemaCatalog(profile.SchemaDiscoveryQuery)))
            ReportIndexServiceProgress(progress, "Building retrieval index entries and learned vocabulary.", 8, "Building retrieval entries")
            Dim buildResult = builder.Build(normalizedConnection, embeddingModel, profile, existing, progress)
            Dim index = buildResult.Index

            Dim isDirty = buildResult.IsDirty
            If allowEmbeddings Then
                ReportIndexServiceProgress(progress, "Checking retrieval index embeddings.", 15, "Checking retrieval embeddings")
                Dim client As New KnowledgeEmbeddingClient(If(capturedApiKey, If(GlobalVars.VDMSettings.Bridgit_APIKey, "")), embeddingModel, Nothing)
                ' The embedding call comes before OrElse so it always runs; with isDirty first, a
                ' dirty build would skip populating embeddings.
                isDirty = client.TryPopulateMissingEmbeddings(index, progress) OrElse isDirty
            Else
                ReportIndexServiceProgress(progress, "Skipping retrieval index embedding refresh for this operation.", 15, "Checking retrieval embeddings")
            End If

            ' Saving only when the build or embedding step reported changes avoids rewriting an
            ' unchanged index and changing its stamp.
            If isDirty Then
                ReportIndexServiceProgress(progress, "Saving refreshed retrieval index.", 17, "Saving retrieval index")
                index.UpdatedAtUtc = Date.UtcNow
                store.SaveRetrievalIndex(index)
                ReportIndexServiceProgress(progress, "Saved refreshed retrieval index.", 17, "Saving retrieval index")
            Else
                ReportIndexServiceProgress(progress, "Retrieval index is already current; no save needed.", 17, "Saving retrieval index")
            End If

            Return index
        End SyncLock
    End Function

    ''' <summary>
    ''' Reports steps of a fixed 18-step refresh sequence; this service only uses steps 7, 8, 15 and
    ''' 17, and a null progress sink makes every report a no-op.
    ''' </summary>
    Private Shared Sub ReportIndexServiceProgress(progress As IProgress(Of KnowledgeSchemaRefreshProgress), detailText As String, stepNumber As Integer, statusText As String)
        If progress Is Nothing Then Return
        progress.Report(New KnowledgeSchemaRefreshProgress() With {
            .StepNumber = stepNumber,
            .StepCount = 18,
            .StatusText = statusText,
            .DetailText = (If(detailText, "")).Trim()
        })
    End Sub

    ''' <summary>
    ''' Adds or strengthens a validated match between a request and a knowledge source, then
    ''' rebuilds, fills embeddings and saves the index under the connection lock.
    ''' </summary>
    Private Shared Sub RecordValidatedMatch(
        connectionName As String,
        profile As ConnectionKnowledgeProfile,
        category As String,
        sourceId As String,
        shapeSignature As String,
        userRequest As String,
        validationSource As String,
        Optional progress As IProgress(Of KnowledgeSchemaRefreshProgress) = Nothing)

        Dim normalizedCategory = category
        Dim normalizedSourceId = sourceId
        Dim normalizedConnection = If(connectionName, "").Trim()
        Dim normalizedRequest = If(userRequest, "").Trim()
        If String.IsNullOrWhiteSpace(normalizedConnection) OrElse
           String.IsNullOrWhiteSpace(normalizedCategory) OrElse
           String.IsNullOrWhiteSpace(normalizedSourceId) OrElse
           String.IsNullOrWhiteSpace(normalizedRequest) Then
            Return
        End If

        ' Requests whose tokens give no signature are not recorded, since nothing could later be
        ' matched against them.
        Dim requestTokens = ExtractValidatedRequestTokens(normalizedRequest)
        Dim requestSignature = KnowledgeRetrievalVocabulary.BuildTokenSignature(requestTokens)
        If String.IsNullOrWhiteSpace(requestSignature) Then Return

        SyncLock ConnectionLocks.GetOrAdd(normalizedConnection, Function(connectionKey) New Object())
            Dim store As New ConnectionKnowledgeStore(normalizedConnection)
            ' The store profile is loaded only when none was passed; returning inside SyncLock
            ' still releases the lock.
            Dim activeProfile = If(profile, store.LoadProfile())
            If activeProfile Is Nothing Then Return
            ' EnsureIndex re-enters the lock already held and may itself save a rebuilt index
            ' before the match is added.
            Dim index = EnsureIndex(normalizedConnection, activeProfile, False, progress)
            If index.LearnedVocabulary Is Nothing Then index.LearnedVocabulary = New KnowledgeRetrievalLearnedVocabulary()
            ' A match is identified by category, source id and request signature together, all
            ' compared ignoring case.
            Dim match = index.LearnedVocabulary.ValidatedMatches.
                FirstOrDefault(Function(item) item IsNot Nothing AndAlso
                    String.Equals(item.Category, normalizedCategory, StringComparison.OrdinalIgnoreCase) AndAlso
                    String.Equals(item.SourceId, normalizedSourceId, StringComparison.OrdinalIgnoreCase) AndAlso
                    String.Equals(item.RequestSignature, requestSignature, StringComparison.OrdinalIgnoreCase))
            If match Is Nothing Then
                match = New KnowledgeRetrievalValidatedMatch() With {
                    .Category = normalizedCategory,
                    .SourceId = normalizedSourceId,
                    .ShapeSignature = If(shapeSignature, "").Trim(),
                    .RequestSignature = requestSignature,
                    .RequestText = normalizedRequest,
                    .RequestTokens = requestTokens,
                    .ValidationSource = If(validationSource, "").Trim(),
                    .EvidenceCount = 0,
                    .LastValidatedAtUtc = Date.UtcNow
                }
                index.LearnedVocabulary.ValidatedMatches.Add(match)
            End If
            ' Text, source and shape from the first validation are kept, while tokens are replaced
            ' and the evidence count grows; a new match starts at 0 and so ends this call at 1.
            match.RequestText = If(String.IsNullOrWhiteSpace(match.RequestText), normalizedRequest, match.RequestText)
            match.RequestTokens = requestTokens
            match.ValidationSource = If(String.IsNullOrWhiteSpace(match.ValidationSource), If(validationSource, "").Trim(), match.ValidationSource)
            match.ShapeSignature = If(String.IsNullOrWhiteSpace(match.ShapeSignature), If(shapeSignature, "").Trim(), match.ShapeSignature)
            match.EvidenceCount += 1
            match.LastValidatedAtUtc = Date.UtcNow
            Dim embeddingModel = ResolveEmbeddingModel()
            Dim builder As New KnowledgeRetrievalIndexBuilder()
            ' The index is rebuilt with the updated vocabulary as the existing state, so learned
            ' tokens reflect the new evidence.
            Dim updatedIndex = builder.Build(normalizedConnection, embeddingModel, activeProfile, index, progress).Index
            Dim embeddingClient As New KnowledgeEmbeddingClient(If(GlobalVars.VDMSettings.Bridgit_APIKey, ""), embeddingModel, Nothing)
            embeddingClient.TryPopulateMissingEmbeddings(updatedIndex, progress)
            updatedIndex.UpdatedAtUtc = Date.UtcNow
            ' The updated index is saved unconditionally, unlike in EnsureIndex, because the match
            ' data always changed.
            store.SaveRetrievalIndex(updatedIndex)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Punctuation becomes spaces, and tokens are normalized, filtered to learnable ones,
    ''' deduplicated and sorted before taking 18, so word order doesn't change the list and a
    ''' request with 20 distinct tokens keeps the alphabetically first 18.
    ''' </summary>
    Private Shared Function ExtractValidatedRequestTokens(userRequest As String) As List(Of String)
        Return Regex.Replace(If(userRequest, ""), "[^A-Za-z0-9_]+", " ").
            Split({" "c}, StringSplitOptions.RemoveEmptyEntries).
            Select(Function(token) KnowledgeRetrievalVocabulary.NormalizeScoringToken(token)).
            Where(Function(token) KnowledgeRetrievalVocabulary.IsLearnableToken(token)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            OrderBy(Function(token) token, StringComparer.OrdinalIgnoreCase).
            Take(18).
            ToList()
    End Function

    ''' <summary>
    ''' Falls back to a fixed default model name when the setting is blank.
    ''' </summary>
    Private Shared Function ResolveEmbeddingModel() As String
        Dim configured = If(GlobalVars.VDMSettings.Bridgit_EmbeddingModel, "").Trim()
        Return If(String.IsNullOrWhiteSpace(configured), "text-embedding-3-large", configured)
    End Function

End Class
