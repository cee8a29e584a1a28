' Serves the retrieval side of the MCP knowledge service: RunRetrieval handles the status,
' index-refresh and ranked-retrieval operations, and ListLearningCandidates pages through learning
' candidates. Every path captures a knowledge revision from the combined profile sources. The
' index operations also hash the SQLite index and its WAL file into a second revision before work
' starts. Both are recomputed afterwards, and any drift raises an McpException, so results from a
' changing store are never returned. Option Compare Text makes every = and <> between strings here
' case-insensitive, including the revision, "missing", operation and entry-id comparisons.
Option Compare Text

Imports System.IO
Imports System.Security.Cryptography
Imports System.Threading
Imports ModelContextProtocol
Imports Newtonsoft.Json.Linq

Partial Friend NotInheritable Class VdmMcpKnowledgeService

    ''' <summary>Unified native MCP retrieval. Ranking is native and deterministic; the MCP assistant retains intent, planning and SQL composition.</summary>
    Private Function RunRetrieval(operation As String, request As VdmMcpKnowledgeRequest, verify As Action, token As CancellationToken) As Object
        ' Native retrieval reads only persisted knowledge; a session overlay must not replace the saved profile/index evidence.
        If ConnectionKnowledgePersistenceScope.Mode <> KnowledgePersistenceMode.ReadWrite Then _
            Throw New McpException("Native MCP retrieval is unavailable in a session overlay. Use saved-knowledge browsing; overlay drafts must not replace persisted profile/index evidence.")
        ' Path.ChangeExtension replaces only the last extension, so a profile at "conn.json" pairs
        ' with an index at "conn.index.db".
        Dim profilePath = ResolvePath(request.ConnectionId)
        Dim indexPath = Path.ChangeExtension(profilePath, "index.db")
        ' Each path the operation may touch, including SQLite's -wal and -shm companions, passes
        ' CheckPaths before any file is opened.
        CheckPaths(profilePath)
        CheckPaths(indexPath)
        CheckPaths(indexPath + "-wal")
        CheckPaths(indexPath + "-shm")
        ' The knowledge revision is captured here, before the index is read, so the recheck after
        ' loading covers the whole read window.
        Dim sources = LoadCombined(request.ConnectionId)
        Dim knowledgeRevision = sources.Revision
        Dim snapshot = VdmMcpKnowledgeSnapshot.FromSources(sources)
        ' The snapshot is stored per connection, overwriting any earlier one; ProjectRanks later
        ' takes its previews from this same snapshot.
        snapshots(request.ConnectionId) = snapshot
        ' The index revision is also taken before loading, for the same before/after comparison as
        ' the knowledge revision.
        Dim indexRevision = RetrievalIndexRevision(indexPath)
        Dim index As KnowledgeRetrievalIndex = Nothing
        Dim indexReadIssue As String = Nothing
        ' This timer covers only the index load and later replaces the load time that the selector
        ' reports.
        Dim indexLoadTimer = Stopwatch.StartNew()
        Try
            ' Only "retrieve" uses the captured-index reader; status and refresh load through the
            ' SQLite store directly.
            index = If(operation = "retrieve", KnowledgeRetrievalIndexService.ReadCapturedKnowledgeIndex(indexPath), New KnowledgeRetrievalSqliteStore().LoadIndex(indexPath, Nothing, True))
        Catch
            ' Any load failure is swallowed, leaving index as Nothing; the text is surfaced only
            ' through the status payload.
            indexReadIssue = "The saved index could not be read without changes. Inspect an explicit native refresh with Manage, or use Knowledge Center; no read-time migration was performed."
        End Try
        indexLoadTimer.Stop()
        ' Connection names are compared case-insensitively, so an index whose stored name differs
        ' only in case is accepted.
        If index IsNot Nothing AndAlso Not String.Equals(index.ConnectionName, request.ConnectionId, StringComparison.OrdinalIgnoreCase) Then Throw New McpException("The retrieval index belongs to a different profile.")
        verify()
        ' Both revisions are recomputed after verify; a change to either profile or the index file
        ' pair means the loaded data may be mixed, so the read is aborted.
        If CurrentKnowledgeRevision(request.ConnectionId) <> knowledgeRevision OrElse RetrievalIndexRevision(indexPath) <> indexRevision Then Throw New McpException("Knowledge or its retrieval index changed during this read. Inspect status again before relying on these results.")

        ' Status returns before request validation, so it needs no user_request or limit.
        If operation = "retrieval_status" Then Return RetrievalStatus(request.ConnectionId, sources, indexRevision, index, indexReadIssue)

        If operation = "refresh_index" Then
            ' Guards run from cheapest to costliest: access level, target store, native profile
            ' presence, embedding grant, then both caller-supplied revisions.
            If configuration.KnowledgeAccess <> VdmMcpKnowledgeAccess.Manage Then Throw New McpException("Knowledge Manage access is required to refresh the persisted retrieval index.")
            If Not String.Equals(request.TargetStore, "bridgit", StringComparison.OrdinalIgnoreCase) Then Throw New McpException("Refreshing Bridgit's shared SQLite index requires explicit target_store=bridgit. To build the separate MCP index, use prepare_external_knowledge_index.")
            ' Native indexing owns a saved Bridgit knowledge profile.
            If sources.NativeRevision = "missing" Then Throw New McpException("There is no saved Bridgit Knowledge profile to index.")
            RequireEmbeddingGrant()
            ' The two revision checks act as optimistic concurrency: the caller must echo both
            ' revisions from the latest status call, so a refresh never runs against state it did
            ' not inspect.
            If request.ExpectedRevision <> knowledgeRevision Then Throw New McpException("Supply the current expected_revision from get_knowledge_retrieval_status. Knowledge changed or the revision is missing; no refresh was started.")
            If request.SnapshotRevision <> indexRevision Then Throw New McpException("Supply the current expected_index_revision from get_knowledge_retrieval_status. The index changed or the revision is missing; no refresh was started.")
            verify()

            ' After verification, the native builder reuses the captured key/model and writes only the derived index.
            Dim targetProfile = New ConnectionKnowledgeStore(request.ConnectionId, configuration.KnowledgeRoot).LoadProfile()
            ' The verify action is passed into the builder so it can be re-checked during the
            ' refresh, not only before and after it.
            Dim refreshed = KnowledgeRetrievalIndexService.RefreshCapturedIndex(request.ConnectionId, targetProfile, configuration.KnowledgeRoot, configuration.KnowledgeEmbeddingApiKey, configuration.KnowledgeEmbeddingModel, Sub() verify())
            ' Sources are reloaded after the refresh; a different revision means the profile
            ' changed while indexing, and the result then asks for another refresh.
            Dim afterRefresh = LoadCombined(request.ConnectionId)
            Dim refreshedRevision = afterRefresh.Revision
            ' Counted on the refreshed index: if 40 entries have retrieval text and 3 still lack
            ' an embedding, embeddings_complete is False and refresh_again_required is True.
            Dim missingEmbeddings = MissingEmbeddingCount(refreshed)
            verify()
            ' The nested status uses a freshly hashed index revision, because the refresh rewrote
            ' the index and the one captured earlier is stale.
            Return New With {.connection_id = request.ConnectionId, .target_store = "bridgit", .index_refresh_completed = True, .knowledge_profile_changed = refreshedRevision <> knowledgeRevision, .profile_saved_by_mcp = False, .profile_revision_used = knowledgeRevision, .current_profile_revision = refreshedRevision, .refresh_again_required = refreshedRevision <> knowledgeRevision OrElse missingEmbeddings > 0, .embeddings_complete = missingEmbeddings = 0, .status = RetrievalStatus(request.ConnectionId, afterRefresh, RetrievalIndexRevision(indexPath), refreshed), .embedding_api_enabled = True, .api_calls_may_have_occurred = True, .sql_executed = False, .learning_run = False, .forms_opened = False, .note = "Used the native index builder, learned vocabulary and missing/stale embedding refresh with the configured Bridgit key/model. Any saves were limited to the derived retrieval index. Coverage below may be incomplete after an embedding API failure; do not blindly retry. No knowledge authoring, discovery SQL, automatic learning or desktop workflow was invoked."}
        End If

        ' Input bounds apply only to retrieval. A missing report_context or prior message counts
        ' as empty, and a limit of 0 or 26 is rejected.
        If String.IsNullOrWhiteSpace(request.UserRequest) OrElse request.UserRequest.Length > 16000 OrElse (If(request.ReportContext, "").Length > 16000) OrElse (If(request.PriorUserMessage, "").Length > 8000) OrElse request.Limit < 1 OrElse request.Limit > 25 Then _
            Throw New McpException("Supply user_request (1..16000 characters), optional report_context <=16000, prior_user_message <=8000 and limit_per_category 1..25.")
        ' The embedding grant is checked only when the caller asks for semantic ranking; lexical
        ' retrieval needs no credentials.
        If request.UseEmbeddings Then RequireEmbeddingGrant()
        ' "owned" means an MCP-owned profile exists; in that case, ranking runs on an index
        ' rebuilt in memory from the combined knowledge.
        Dim owned = sources.OwnedRevision <> "missing"
        ' Without an owned profile, only a saved version-7 native index can be ranked; otherwise a
        ' non-completed result is returned instead of an error.
        If Not owned Then
            ' Without a current native index there is nothing to rank; no index is created here.
            If index Is Nothing OrElse index.Version <> 7 Then _
                Return New With {.connection_id = request.ConnectionId, .retrieval_completed = False, .needs_index_refresh = True, .status = RetrievalStatus(request.ConnectionId, sources, indexRevision, index, indexReadIssue), .embedding_api_called = False, .sql_executed = False, .note = "No current native index is available. Request an explicit refresh with Manage, or use saved knowledge browsing. No automatic index creation or API call occurred."}
        End If

        Dim providerType = ReportBuilderTypeProviderAdapterRegistry.Resolve(If(request.ProviderType, ""), False).ProviderKind
        ' The generic provider kind is cleared so the ranking context carries no provider
        ' preference.
        If providerType = "generic-sql" Then providerType = ""
        ' Owned mode deserializes the combined document; otherwise the native profile is loaded
        ' from the knowledge root.
        Dim profile = If(owned, sources.Document.ToObject(Of ConnectionKnowledgeProfile)(), New ConnectionKnowledgeStore(request.ConnectionId, configuration.KnowledgeRoot).LoadProfile())
        ' Without a caller-supplied catalog, read the schema persisted beside this index.
        Dim discoveryCatalog = request.ExternalSchema?.DiscoveryCatalog
        If discoveryCatalog Is Nothing Then
            ' The persisted catalog is used only when the caller supplied none, did not mark its
            ' schema as live, the index file exists and the profile has a discovery query. A null
            ' ExternalSchema yields a Nothing source, which compares unequal here.
            If request.ExternalSchema?.Source <> "live_provider_schema" AndAlso File.Exists(indexPath) AndAlso Not String.IsNullOrWhiteSpace(profile.SchemaDiscoveryQuery) Then
                Try
                    ' Catalog read failures are ignored; discoveryCatalog stays Nothing and the
                    ' schema fingerprint becomes empty.
                    discoveryCatalog = New KnowledgeRetrievalSqliteStore().LoadSchemaCatalog(indexPath, profile.SchemaDiscoveryQuery, True)
                Catch
                End Try
            End If
        End If
        Dim schemaFingerprint = If(discoveryCatalog?.SchemaFingerprint, "")
        ' A null memory list becomes empty, and memories whose scope CanUseMemoryScope rejects are
        ' dropped before any ranking sees them.
        profile.UserMemories = If(profile.UserMemories, New List(Of KnowledgeUserMemory)()).Where(Function(item) CanUseMemoryScope(profile, item)).ToList()
        ' Taken before any in-memory rebuild, so diagnostics report the saved index's timestamp
        ' rather than the rebuilt one.
        Dim indexUpdatedAtUtc = index?.UpdatedAtUtc
        If owned Then
            ' An index of another version is discarded rather than passed to the builder.
            If index IsNot Nothing AndAlso index.Version <> 7 Then index = Nothing
            Dim model = If(index?.EmbeddingModel, configuration.KnowledgeEmbeddingModel)
            ' The rebuilt index lives only in memory for this request; nothing is written back to
            ' the index file.
            index = New KnowledgeRetrievalIndexBuilder(discoveryCatalog).Build(request.ConnectionId, model, profile, index, Nothing).Index
            ' Only entries whose category maps through ExternalCategory stay rankable; null
            ' entries are removed too.
            index.Entries = index.Entries.Where(Function(item) item IsNot Nothing AndAlso ExternalCategory(item.Category) IsNot Nothing).ToList()
        End If

        Dim context = New KnowledgeRetrievalRequestContext With {.ConnectionName = request.ConnectionId, .LatestUserMessage = request.UserRequest, .PriorSubstantiveUserMessage = If(request.PriorUserMessage, ""), .CurrentReportContext = If(request.ReportContext, ""), .ProviderKind = providerType, .SchemaFingerprint = schemaFingerprint}
        verify()
        Dim rankingFlags = configuration.KnowledgeRankingFlags
        ' Semantic ranking runs only when both the request and the configured ranking flag allow
        ' it.
        Dim retrieved = KnowledgeRetrievalIndexService.SelectFromCapturedIndex(profile, index, context, request.UseEmbeddings AndAlso rankingFlags.EnableSemanticKnowledgeRanking, configuration.KnowledgeEmbeddingApiKey, configuration.KnowledgeEmbeddingModel)
        retrieved.IndexLoadElapsedMilliseconds = indexLoadTimer.ElapsedMilliseconds
        ' A second pass applies the configured trust, curation and example-preference flags on top
        ' of the native scores.
        retrieved = New ReportBuilderKnowledgeSelector(Nothing, rankingFlags).ApplyFlaggedRanking(retrieved, schemaFingerprint, providerType, Nothing)
        ' Cancellation is observed only after ranking, so embedding calls made during selection
        ' have already happened.
        token.ThrowIfCancellationRequested()
        verify()
        ' A second revision check covers the ranking window; any drift discards the finished
        ' results.
        If CurrentKnowledgeRevision(request.ConnectionId) <> knowledgeRevision OrElse RetrievalIndexRevision(indexPath) <> indexRevision Then Throw New McpException("Knowledge/index changed while ranking. Results were discarded; an embedding request may already have incurred API usage. Inspect current status before retrying.")
        ' Each category is projected independently with the same per-category limit; owned mode
        ' reports its load scope as the in-memory combined set.
        Return New With {.connection_id = request.ConnectionId, .retrieval_completed = True, .snapshot_revision = knowledgeRevision, .index_revision = indexRevision, .provider_kind = providerType, .schema_fingerprint = schemaFingerprint, .schema_is_live_verified = False, .diagnostics = New With {.index_entries_loaded = retrieved.LoadedIndexEntryCount, .index_load_scope = If(owned, "combined_knowledge_in_memory", retrieved.IndexLoadScope), .index_updated_at_utc = indexUpdatedAtUtc, .request_embedding_used = retrieved.RequestEmbeddingUsed, .request_embedding_model = retrieved.RequestEmbeddingModel, .request_embedding_cache_hit = retrieved.RequestEmbeddingCacheHit, .request_embedding_status = retrieved.RequestEmbeddingStatus, .index_load_ms = retrieved.IndexLoadElapsedMilliseconds, .embedding_ms = retrieved.RequestEmbeddingElapsedMilliseconds, .ranking_ms = retrieved.RankingElapsedMilliseconds, .semantic_requested = request.UseEmbeddings, .semantic_feature_enabled = rankingFlags.EnableSemanticKnowledgeRanking, .trust_weighted_ranking = rankingFlags.UseTrustWeightedKnowledgeRanking, .curated_examples_preferred = rankingFlags.PreferCuratedExamplesOverRuntimeQueries}, .rankings = New With {.join_rules = ProjectRanks(retrieved.JoinRules, "join_rules", snapshot, request.Limit, Function(item) item.Id), .example_reports = ProjectRanks(retrieved.ExampleReports, "example_reports", snapshot, request.Limit, Function(item) item.Id), .successful_queries = ProjectRanks(retrieved.SuccessfulQueries, "successful_queries", snapshot, request.Limit, Function(item) item.Id), .repair_lessons = ProjectRanks(retrieved.RepairLessons, "repair_lessons", snapshot, request.Limit, Function(item) item.Id), .memories = ProjectRanks(retrieved.Memories, "memories", snapshot, request.Limit, Function(item) item.Id)}, .sql_executed = False, .profile_saved = False, .index_refreshed = False, .learning_run = False, .forms_opened = False, .guidance = "Native retrieval/ranking supports the external assistant; the assistant still owns intent, planning and SQL. Fetch complete selected entries with get_knowledge_entry using snapshot_revision; also read profile instructions and vocabulary. Scores include native recall/semantic/structured/outcome and configured trust/curation adjustments. An embedding status other than generated/cache_hit means semantic retrieval did not run; disclose the fallback. The index/catalog are persisted snapshots, not fresh schema validation. Global memories, inactive/quarantined evidence and unreviewed learning are excluded from returned candidates. No full Bridgit orchestration or automatic learning was triggered."}
    End Function

    ''' <summary>
    ''' Either guard failing stops the operation before any embedding API use: calls must be
    ''' enabled, and both the key and the model must be present.
    ''' </summary>
    Private Sub RequireEmbeddingGrant()
        If Not configuration.KnowledgeEmbeddingCalls Then Throw New McpException("Bridgit embedding API calls are disabled for MCP. Enable 'Allow Bridgit embedding API calls (billed)' in VDM MCP settings and restart sharing, or retrieve with use_embeddings=false.")
        If String.IsNullOrWhiteSpace(configuration.KnowledgeEmbeddingApiKey) OrElse String.IsNullOrWhiteSpace(configuration.KnowledgeEmbeddingModel) Then Throw New McpException("The captured Bridgit API key or embedding model is unavailable. Configure Bridgit in VDM and restart MCP sharing. Credentials are never accepted or returned by this tool.")
    End Sub

    ''' <summary>
    ''' Builds the status payload that callers echo back as expected_revision and
    ''' expected_index_revision. For example, 50 entries with 45 having retrieval text and 5 lacking
    ''' embeddings give 45 eligible and 40 current.
    ''' </summary>
    Private Function RetrievalStatus(connectionId As String, sources As VdmMcpKnowledgeSources, indexRevision As String, index As KnowledgeRetrievalIndex, Optional readIssue As String = Nothing) As Object
        Dim entries = If(index?.Entries, New List(Of KnowledgeRetrievalIndexEntry)())
        ' An entry is embedding-eligible only when it is non-null and has non-blank retrieval
        ' text; MissingEmbeddingCount uses the same test.
        Dim indexedEntries = entries.AsEnumerable().Count(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.RetrievalText))
        Dim missingEmbeddings = MissingEmbeddingCount(index)
        Return New With {.connection_id = connectionId, .expected_revision = sources.Revision, .expected_index_revision = indexRevision, .index_store = "bridgit", .bridgit_knowledge_revision = sources.NativeRevision, .mcp_knowledge_revision = sources.OwnedRevision, .local_ranking_available = sources.OwnedRevision <> "missing" OrElse (index IsNot Nothing AndAlso index.Version = 7), .index_available = index IsNot Nothing, .index_version = index?.Version, .index_current_version = 7, .index_read_issue = readIssue, .index_updated_at_utc = index?.UpdatedAtUtc, .embedding_model = index?.EmbeddingModel, .entry_count = entries.Count, .embedding_eligible_entry_count = indexedEntries, .current_embedding_count = indexedEntries - missingEmbeddings, .missing_or_stale_embedding_count = missingEmbeddings, .learned_link_count = If(index?.LearnedVocabulary?.Links?.Count, 0), .knowledge_access = configuration.KnowledgeAccess.ToString().ToLowerInvariant(), .embedding_api_allowed = configuration.KnowledgeEmbeddingCalls, .embedding_credentials_configured = Not String.IsNullOrWhiteSpace(configuration.KnowledgeEmbeddingApiKey), .configured_embedding_model = configuration.KnowledgeEmbeddingModel, .note = "Index counts describe Bridgit's saved SQLite index. When an MCP Knowledge profile exists, retrieve_query_knowledge also ranks both stores in memory. Use get_external_knowledge_status for client-managed vector coverage. A native rebuild requires explicit target_store=bridgit."}
    End Function

    ''' <summary>
    ''' A null index or entry list counts as zero missing embeddings.
    ''' </summary>
    Private Shared Function MissingEmbeddingCount(index As KnowledgeRetrievalIndex) As Integer
        Return If(index?.Entries, New List(Of KnowledgeRetrievalIndexEntry)()).AsEnumerable().Count(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.RetrievalText) AndAlso item.Embedding Is Nothing)
    End Function

    ''' <summary>
    ''' Null ranks and ranks without items are filtered before Take, so up to limit valid items are
    ''' returned in the selector's order.
    ''' </summary>
    Private Shared Function ProjectRanks(Of T)(ranks As IEnumerable(Of KnowledgeRetrievalRankedItem(Of T)), category As String, snapshot As VdmMcpKnowledgeSnapshot, limit As Integer, id As Func(Of T, String)) As Object
        Return ranks.Where(Function(item) item IsNot Nothing AndAlso item.Item IsNot Nothing).Take(limit).Select(Function(rank)
                                                                                                                    Dim itemId = id(rank.Item)
                                                                                                                    Return New With {.entry_id = itemId, .knowledge_source = RankSource(itemId), .preview = snapshot.BoundJson(itemId, category), .final_score = rank.FinalScore, .recall_score = rank.RecallScore, .semantic_similarity = rank.SemanticSimilarity, .structured_score = rank.StructuredScore, .outcome_adjustment = rank.OutcomeAdjustment, .freshness_adjustment = rank.FreshnessAdjustment, .trust_adjustment = rank.TrustAdjustment, .curation_adjustment = rank.CurationAdjustment, .source_quality_adjustment = rank.SourceQualityAdjustment, .usage_adjustment = rank.UsageAdjustment}
                                                                                                                End Function).ToArray()
    End Function

    Private Shared Function RankSource(id As String) As String
        ' Ordinal comparison overrides Option Compare Text, so only the lowercase "mcp:" prefix
        ' marks an MCP-owned entry.
        Return If(id.StartsWith("mcp:", StringComparison.Ordinal), "mcp", "bridgit")
    End Function

    ''' <summary>
    ''' Recomputes the combined knowledge revision that RunRetrieval compares against
    ''' sources.Revision, while holding persistence locks on the legacy and owned profile paths.
    ''' </summary>
    Private Function CurrentKnowledgeRevision(connectionId As String) As String
        Dim legacyPath = ResolvePath(connectionId)
        Dim ownedPath = ResolveOwnedPath(connectionId)
        Using legacyLock = ConnectionKnowledgeProfilePersistence.Acquire(legacyPath), ownedLock = ConnectionKnowledgeProfilePersistence.Acquire(ownedPath)
            ' The owned profile is hashed at the path returned here, not at ownedPath directly.
            Dim ownedSessionJson = ReadOwnedKnowledgePath(configuration.KnowledgeRoot, connectionId, ownedPath)
            Return VdmMcpKnowledgeSources.CombinedRevision(ProfileFileRevision(legacyPath), ProfileFileRevision(ownedSessionJson))
        End Using
    End Function

    ''' <summary>
    ''' Returns "missing" for an absent file, otherwise a hex hash of its bytes.
    ''' </summary>
    Private Shared Function ProfileFileRevision(filePath As String) As String
        CheckPaths(filePath)
        If Not File.Exists(filePath) Then Return "missing"
        Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
            ' Files over 16 MiB (16 × 1024 × 1024 bytes) are rejected before hashing.
            If stream.Length > 16777216 Then Throw New McpException("The knowledge profile exceeds the supported size.")
            Return Net48.ToHexString(Net48.HashData(stream))
        End Using
    End Function

    ''' <summary>
    ''' A missing main index file yields a plain "missing". Otherwise the result joins the main file
    ''' hash and the WAL component with ":", so an index with no WAL reads as
    ''' "&lt;hash&gt;:missing".
    ''' </summary>
    Private Shared Function RetrievalIndexRevision(filePath As String) As String
        If Not File.Exists(filePath) Then Return "missing"
        ' On Windows, a WAL reader may have no -shm file until its first query. Hash missing companions as stable absence
        ' instead of opening a write lock just to create an empty integrity sentinel.
        Dim components As New List(Of String)
        ' The -shm file is left out of the revision; only the database and the WAL carry committed
        ' content.
        For Each path In {filePath, filePath + "-wal"}
            If File.Exists(path) Then
                ' Sharing read, write and delete lets a concurrent SQLite writer keep working
                ' while the file is hashed.
                Using stream As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read Or FileShare.Write Or FileShare.Delete)
                    ' An empty WAL is treated like an absent one, so checkpoint truncation alone
                    ' does not change the revision.
                    components.Add(If(path <> filePath AndAlso stream.Length = 0, "missing", Net48.ToHexString(Net48.HashData(stream))))
                End Using
            Else
                components.Add("missing")
            End If
        Next
        Return String.Join(":", components)
    End Function

    ''' <summary>
    ''' Lists candidates from both stores for paging. The expected revision is checked only when the
    ''' caller supplies one.
    ''' </summary>
    Private Shared Function ListLearningCandidates(request As VdmMcpKnowledgeRequest, sources As VdmMcpKnowledgeSources, verify As Action) As Object
        If request.Offset < 0 OrElse request.Limit < 1 OrElse request.Limit > 100 Then Throw New McpException("Use offset >= 0 and limit 1..100.")
        If request.ExpectedRevision IsNot Nothing AndAlso request.ExpectedRevision <> sources.Revision Then Throw New McpException("Knowledge changed. Restart the candidate listing.")
        Dim results As New List(Of Object)
        ' Owned candidates are emitted first and native ones after, which fixes the order that
        ' offset and limit page through.
        For Each isOwned In {True, False}
            Dim array = TryCast(If(isOwned, sources.OwnedDocument, sources.NativeDocument)("LearningCandidates"), JArray)
            ' A store without a LearningCandidates array contributes nothing.
            If array Is Nothing Then Continue For
            For Each value As JObject In array.OfType(Of JObject)()
                Dim candidateId = CStr(value("Id"))
                If String.IsNullOrWhiteSpace(candidateId) Then Continue For
                ' The "mcp:" prefix keeps owned ids distinct from native ids that share the same
                ' raw value.
                If isOwned Then candidateId = "mcp:" & candidateId
                ' Under Option Compare Text, this entry-id filter matches case-insensitively.
                If request.EntryId IsNot Nothing AndAlso request.EntryId <> candidateId Then Continue For
                Dim candidate = value.ToObject(Of KnowledgeLearningCandidate)()
                ' Lists return bounded request and issue text; SQL is returned only when a single entry is requested.
                results.Add(New With {.entry_id = candidateId, .knowledge_source = If(isOwned, "mcp", "bridgit"), .kind = candidate.CandidateKind, .state = candidate.State, .evidence_count = candidate.EvidenceCount, .result_row_count = candidate.ResultRowCount, .user_request = BoundedKnowledgeText(If(String.IsNullOrWhiteSpace(candidate.EffectiveUserRequest), candidate.UserRequest, candidate.EffectiveUserRequest), 1000), .issue_summary = BoundedKnowledgeText(candidate.IssueSummary, 1000), .provider_kind = candidate.ProviderKind, .schema_fingerprint = candidate.SchemaFingerprint, .can_promote = CanPromoteCandidate(candidate), .bridgit_candidate_id = CStr(value("McpSourceCandidateId")), .promotion_target_kind = candidate.PromotionTargetKind, .promotion_target_id = If(isOwned AndAlso Not String.IsNullOrEmpty(candidate.PromotionTargetId), "mcp:" & candidate.PromotionTargetId, candidate.PromotionTargetId), .sql = If(request.EntryId Is Nothing, Nothing, BoundedKnowledgeText(candidate.Sql, 8000)), .failed_sql = If(request.EntryId Is Nothing, Nothing, BoundedKnowledgeText(candidate.FailedSql, 8000)), .corrected_sql = If(request.EntryId Is Nothing, Nothing, BoundedKnowledgeText(candidate.CorrectedSql, 8000))})
            Next
        Next
        ' verify runs after the scan, so an invalidated read fails before any page is returned.
        verify()
        ' The sum is computed in Long to avoid Integer overflow. With offset 20, limit 10 and 35
        ' results, next_offset is 30; with exactly 30 results it is Nothing.
        Return New With {.expected_revision = sources.Revision, .total = results.Count, .entries = results.Skip(request.Offset).Take(request.Limit).ToArray(), .next_offset = If(CLng(request.Offset) + CLng(request.Limit) < results.Count, CType(request.Offset + request.Limit, Integer?), Nothing)}
    End Function

    ''' <summary>
    ''' Null becomes empty. A 1200-character value with a maximum of 1000 keeps the first 1000
    ''' characters plus the truncation marker, so the output is longer than the maximum.
    ''' </summary>
    Private Shared Function BoundedKnowledgeText(value As String, maximum As Integer) As String
        Dim text = If(value, "")
        Return If(text.Length > maximum, text.Substring(0, maximum) & " … [truncated]", text)
    End Function

    ''' <summary>
    ''' A candidate is promotable only when it is actionable, returned rows, has a validation
    ''' source, and its normalized kind is one of the two listed. That array lookup uses the default
    ''' string comparer, which is case-sensitive.
    ''' </summary>
    Private Shared Function CanPromoteCandidate(candidate As KnowledgeLearningCandidate) As Boolean
        Dim kind = ConnectionKnowledgeStore.NormalizeLearningCandidateKind(candidate.CandidateKind)
        Return ConnectionKnowledgeMaintenanceService.IsLearningCandidateActionable(candidate) AndAlso
               candidate.ResultRowCount > 0 AndAlso
               Not String.IsNullOrWhiteSpace(candidate.ValidationSource) AndAlso
               {"successful_query", "repair_lesson"}.Contains(kind)
    End Function

End Class
