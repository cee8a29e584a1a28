' Serves MCP knowledge requests for one connection's saved profile: reading captured snapshots,
' editing entries in the profile JSON file, and reading, ranking from or rebuilding the retrieval
' index stored beside that file. Run is the single entry point. It holds a lock, checks the access
' level and hands off to Context or snapshot reads, RunRetrieval or Mutate. Disk paths come from
' ResolvePath and are screened for reparse points by CheckPaths. Concurrent change is detected by
' hashing file bytes into revision strings, and writes need the caller's expected revision to
' match. Option Compare Text makes every = and <> string comparison here case-insensitive,
' including the operation, revision and provider checks.
Option Compare Text

Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports Newtonsoft.Json.Linq
Imports ModelContextProtocol

Friend NotInheritable Class VdmMcpKnowledgeService
    ''' <summary>
    ''' Maps each MCP category name to the name of the JSON array property that holds it inside the
    ''' profile document. Mutate rejects any category that is not a key here, and Collection reads
    ''' the array name from this map. The ordinal comparer means category names must match exactly,
    ''' including case.
    ''' </summary>
    Private Shared ReadOnly Collections As New Dictionary(Of String, String)(StringComparer.Ordinal) From {
        {"join_rules", "JoinRules"}, {"schema_vocabulary", "SchemaVocabulary"}, {"example_reports", "ExampleReports"},
        {"successful_queries", "SuccessfulQueries"}, {"repair_lessons", "RepairLessons"}, {"memories", "UserMemories"}}
    ''' <summary>
    ''' Per-category whitelist of the fields that Changes accepts for create and update, also
    ''' reported as editableFields by the capabilities operation. repair_lessons has an empty list,
    ''' so any update to it fails on its first supplied field, while delete and enable still reach
    ''' that category.
    ''' </summary>
    Private Shared ReadOnly Editable As New Dictionary(Of String, String())(StringComparer.Ordinal) From {
        {"join_rules", "FromTable,FromColumn,JoinType,ToTable,ToColumn,AppliesWhen,Notes,JoinStatement,IsPreferred".Split(","c)},
        {"schema_vocabulary", "Term,Variants,Scope,AppliesTo,Notes,Meaning,Units,RowGrain,RelationshipMultiplicity,AggregationGuidance,EvidenceSource".Split(","c)},
        {"example_reports", "Name,Description,UserRequest,SqlTemplate".Split(","c)},
        {"memories", "Content,Kind,Importance".Split(","c)},
        {"successful_queries", "Title,Description,SearchPhrases,OutputSummary,FilterSummary,Explanation".Split(","c)},
        {"repair_lessons", Array.Empty(Of String)()}}
    ''' <summary>
    ''' Size cap of 16 * 1024 * 1024 = 16,777,216 bytes. ReadBytes applies it to the file before
    ''' reading, and Mutate applies it to the serialized UTF-8 output before writing.
    ''' </summary>
    Private Const MaxBytes As Integer = 16 * 1024 * 1024
    ''' <summary>
    ''' Returned as NextStep after every successful save and as the notice in the capabilities
    ''' result. Context repeats the same wording inside its own guidance text.
    ''' </summary>
    Private Const IndexNotice As String = "Saved profile data is current in MCP after this edit. Existing Knowledge Center editors keep their unsaved drafts; refresh/reopen their sections to see saved changes. Use an explicit refresh_knowledge_retrieval_index request (Manage plus embedding-API opt-in), or Knowledge Center's existing Refresh Retrieval Index action, before relying on updated Bridgit rankings/embeddings. MCP has not rebuilt the index, run maintenance/learning, executed SQL or called a model."
    Private ReadOnly configuration As VdmMcpRuntimeConfiguration
    ''' <summary>
    ''' Run locks on this object for its whole body, so calls on one instance never interleave their
    ''' snapshot-dictionary updates or their read-compare-write sequences on the profile file.
    ''' </summary>
    Private ReadOnly gate As New Object()
    ''' <summary>
    ''' Per-connection snapshot cache, keyed case-insensitively by the constructor. It is replaced
    ''' by the refresh operation, by every retrieval load and by every successful save.
    ''' </summary>
    Private ReadOnly snapshots As Dictionary(Of String, VdmMcpKnowledgeSnapshot)

    ''' <summary>
    ''' Handles retrieval_status, retrieve and refresh_index. It first computes a revision for the
    ''' profile bytes and one for the index files, and loads the profile and the index. Both
    ''' revisions are then re-checked, and the method branches to a status report, a guarded rebuild
    ''' or a ranked search. The caller's verify callback is invoked again between stages, so the
    ''' caller can stop the work at each checkpoint.
    ''' </summary>
    Private Function RunRetrieval(operation As String, request As VdmMcpKnowledgeRequest, verify As Action, token As Threading.CancellationToken) As Object
        ' Retrieval reads persisted files only. A session overlay's unsaved drafts would not match
        ' the stored index, so any mode other than ReadWrite is refused before any path is
        ' resolved.
        If ConnectionKnowledgePersistenceScope.Mode <> KnowledgePersistenceMode.ReadWrite Then
            Throw New McpException("Native MCP retrieval is unavailable in a session overlay. Use saved-knowledge browsing; overlay drafts must not replace persisted profile/index evidence.")
        End If
        Dim filePath = ResolvePath(request.ConnectionId)
        ' ChangeExtension swaps the final ".json" for ".index.db", so "<name>.knowledge.json"
        ' becomes "<name>.knowledge.index.db" in the same folder.
        Dim indexPath = IO.Path.ChangeExtension(filePath, "index.db")
        CheckPaths(filePath)
        CheckPaths(indexPath)
        ' The SQLite write-ahead-log and shared-memory companions are screened too, because a link
        ' on either of them would redirect index access just as well as one on the main file.
        CheckPaths(indexPath & "-wal")
        CheckPaths(indexPath & "-shm")
        If Not IO.File.Exists(filePath) Then Throw New McpException("No saved knowledge profile exists. Create/review knowledge in VDM before retrieving or refreshing its index.")

        Dim sourceBytes = ReadBytes(filePath)
        ' The revision is the hex digest of the exact bytes on disk. Every later comparison
        ' against it detects any edit, including whitespace-only edits.
        Dim sourceRevision = Hash(sourceBytes)
        Dim document = Parse(sourceBytes)
        ' CStr of an absent ConnectionName yields Nothing, which never equals the connection id,
        ' so a profile with no name also stops here.
        If Not String.Equals(CStr(document("ConnectionName")), request.ConnectionId, StringComparison.OrdinalIgnoreCase) Then Throw New McpException("Saved knowledge does not match the approved profile.")
        Dim snapshot = VdmMcpKnowledgeSnapshot.FromDocument(document, sourceRevision)
        Dim store As New ConnectionKnowledgeStore(request.ConnectionId, configuration.KnowledgeRoot)
        Dim profile = store.LoadProfile()
        verify.Invoke()
        ' The file is hashed again after profile loading and verify. The snapshot came from the
        ' first read, while LoadProfile read the file separately, and a matching hash shows both
        ' came from the same bytes.
        If Hash(ReadBytes(filePath)) <> sourceRevision Then Throw New McpException("Knowledge changed while loading retrieval context. Refresh and reassess the request.")
        ' The snapshot is cached only after its bytes are confirmed unchanged, so later context,
        ' list and get calls report this same revision.
        snapshots(request.ConnectionId) = snapshot
        ' The index revision is taken before the index load and recomputed afterwards. A change to
        ' the database or its log during the load aborts at the second check.
        Dim indexRevision = RetrievalIndexRevision(indexPath)
        Dim index As KnowledgeRetrievalIndex = Nothing
        Dim readIssue As String = Nothing
        Dim loadTimer = Stopwatch.StartNew()
        Try
            ' retrieve reads through ReadCapturedKnowledgeIndex, while status and refresh use the
            ' SQLite store's LoadIndex. Any exception is turned into readIssue and leaves index as
            ' Nothing. Status then still reports, and retrieve returns needsRefresh instead of
            ' failing.
            index = If(operation = "retrieve", KnowledgeRetrievalIndexService.ReadCapturedKnowledgeIndex(indexPath), New KnowledgeRetrievalSqliteStore().LoadIndex(indexPath, Nothing, True))
        Catch
            readIssue = "The saved index could not be read without changes. Inspect an explicit native refresh with Manage, or use Knowledge Center; no read-time migration was performed."
        End Try
        loadTimer.Stop()
        ' The name check runs only when an index loaded. A readable index that names another
        ' connection is rejected rather than treated as missing.
        If index IsNot Nothing AndAlso Not String.Equals(index.ConnectionName, request.ConnectionId, StringComparison.OrdinalIgnoreCase) Then Throw New McpException("The retrieval index belongs to a different profile.")
        If RetrievalIndexRevision(indexPath) <> indexRevision Then Throw New McpException("The retrieval index changed during this read. Inspect status again before relying on these results.")

        ' Status returns only after both revisions were stable across the load, so the revisions
        ' it reports match the counts it computed.
        If operation = "retrieval_status" Then Return RetrievalStatus(request.ConnectionId, sourceRevision, indexRevision, index, readIssue)
        If operation = "refresh_index" Then
            If configuration.KnowledgeAccess <> VdmMcpKnowledgeAccess.Manage Then Throw New McpException("Knowledge Manage access is required to refresh the persisted retrieval index.")
            RequireEmbeddingGrant()
            ' The caller must echo both revisions from a prior status call: ExpectedRevision for
            ' the profile and SnapshotRevision for the index. An absent value compares as an empty
            ' string and fails. When no index file exists, the matching index value is "missing".
            If request.ExpectedRevision <> sourceRevision Then Throw New McpException("Supply the current expected_revision from get_knowledge_retrieval_status. Knowledge changed or the revision is missing; no refresh was started.")
            If request.SnapshotRevision <> indexRevision Then Throw New McpException("Supply the current expected_index_revision from get_knowledge_retrieval_status. The index changed or the revision is missing; no refresh was started.")
            verify.Invoke()
            ' The callback handed to the refresh service repeats verify, every reparse-point check
            ' and both revision comparisons. It throws if either file moved away from the state
            ' the caller approved.
            Dim refreshed = KnowledgeRetrievalIndexService.RefreshCapturedIndex(request.ConnectionId, profile, configuration.KnowledgeRoot, configuration.KnowledgeEmbeddingApiKey,
                                                                               configuration.KnowledgeEmbeddingModel, Sub()
                                                                                                                     verify.Invoke()
                                                                                                                     CheckPaths(filePath)
                                                                                                                     CheckPaths(indexPath)
                                                                                                                     CheckPaths(indexPath & "-wal")
                                                                                                                     CheckPaths(indexPath & "-shm")
                                                                                                                     If Hash(ReadBytes(filePath)) <> sourceRevision OrElse RetrievalIndexRevision(indexPath) <> indexRevision Then Throw New McpException("Knowledge/index changed while waiting for native refresh. Nothing was rebuilt; inspect status again.")
                                                                                                                 End Sub)
            ' The profile is hashed again after the rebuild. profileChanged and maintenanceApplied
            ' show whether the refresh rewrote the profile bytes as well as the index.
            Dim revisionAfterRefresh = Hash(ReadBytes(filePath))
            ' missingEmbeddings counts entries in the rebuilt index that still lack a current
            ' vector. Zero sets embeddingCoverageComplete; any other count means coverage is
            ' partial, for example after an embedding call failed.
            Dim missingEmbeddings = MissingEmbeddingCount(refreshed)
            verify.Invoke()
            Return New With {request.ConnectionId, .ranOnDemandMaintenance = True, .profileChanged = revisionAfterRefresh <> sourceRevision,
                             .learningChanged = False, .sourceRevision = sourceRevision,
                             .resultSourceRevision = revisionAfterRefresh,
                             .maintenanceApplied = revisionAfterRefresh <> sourceRevision OrElse missingEmbeddings > 0,
                             .embeddingCoverageComplete = missingEmbeddings = 0,
                             .index = RetrievalStatus(request.ConnectionId, revisionAfterRefresh, RetrievalIndexRevision(indexPath), refreshed),
                             .lessonsLearned = True, .indexRebuilt = True, .freshOnDemandLearning = False,
                             .simplificationGateApplied = False,
                             .safeToRetryAnswer = False,
                             .safeContinuationGuidance = "Used the native index builder, learned vocabulary and missing/stale embedding refresh with the configured Bridgit key/model. Any saves were limited to the derived retrieval index. Coverage below may be incomplete after an embedding API failure; do not blindly retry. No knowledge authoring, discovery SQL, automatic learning or desktop workflow was invoked."}
        End If

        ' Input bounds for retrieve. user_request must be non-blank and at most 16000 characters,
        ' report_context at most 16000, prior_user_message at most 8000, and Limit must be 1 to
        ' 25. For example, Limit 0 or 26 throws before any ranking work. Null optional texts count
        ' as empty.
        If String.IsNullOrWhiteSpace(request.UserRequest) OrElse request.UserRequest.Length > 16000 OrElse
            (If(request.ReportContext, "").Length > 16000) OrElse (If(request.PriorUserMessage, "").Length > 8000) OrElse request.Limit < 1 OrElse request.Limit > 25 Then Throw New McpException("Supply user_request (1..16000 characters), optional report_context <=16000, prior_user_message <=8000 and limit_per_category 1..25.")
        ' The embedding grant is checked only when the caller asks for embeddings. Lexical ranking
        ' needs no API configuration.
        If request.UseEmbeddings Then RequireEmbeddingGrant()
        ' Only index version 7 is ranked, the same value that RetrievalStatus reports as
        ' currentIndexVersion. A missing, unreadable or differently versioned index returns
        ' needsRefresh with the status details and makes no API call.
        If index Is Nothing OrElse index.Version <> 7 Then Return New With {request.ConnectionId, .ranOnDemandMaintenance = False, .needsRefresh = True, .index = RetrievalStatus(request.ConnectionId, sourceRevision, indexRevision, index, readIssue), .lessonsLearned = False, .indexRebuilt = False, .safeContinuationGuidance = "No current native index is available. Request an explicit refresh with Manage, or use saved knowledge browsing. No automatic index creation or API call occurred."}
        Dim providerKind = ReportBuilderTypeProviderAdapterRegistry.Resolve(If(request.ProviderType, ""), False).ProviderKind
        ' The comparison is case-insensitive under Option Compare Text. The generic provider is
        ' passed to ranking as an empty kind, meaning no provider-specific preference.
        If providerKind = "generic-sql" Then providerKind = ""
        Dim schemaFingerprint = ""
        ' The schema fingerprint is read from the stored catalog only when the profile defines a
        ' discovery query. Any failure in that read leaves it empty, and ranking proceeds without
        ' schema matching.
        If Not String.IsNullOrWhiteSpace(profile.SchemaDiscoveryQuery) Then
            Try
                schemaFingerprint = If(New KnowledgeRetrievalSqliteStore().LoadSchemaCatalog(indexPath, profile.SchemaDiscoveryQuery, True)?.SchemaFingerprint, "")
            Catch
            End Try
        End If
        Dim requestContext = New KnowledgeRetrievalRequestContext With {.ConnectionName = request.ConnectionId, .LatestUserMessage = request.UserRequest,
                                                                     .PriorSubstantiveUserMessage = If(request.PriorUserMessage, ""),
                                                                     .CurrentReportContext = If(request.ReportContext, ""), .ProviderKind = providerKind,
                                                                     .SchemaFingerprint = schemaFingerprint}
        ' Replaces the loaded profile's memory list with only the non-null memories that the
        ' cached snapshot marks as active. Ranking therefore never sees memories that the snapshot
        ' excludes.
        profile.UserMemories = profile.UserMemories.Where(Function(item) item IsNot Nothing AndAlso snapshot.HasActiveEntry("memories", item.Id)).ToList()
        verify.Invoke()
        Dim flags = configuration.KnowledgeRankingFlags
        ' Semantic ranking runs only when the request asks for embeddings and the configured flag
        ' enables it. When the request asks, the grant was already checked at the UseEmbeddings
        ' line above.
        Dim selection = KnowledgeRetrievalIndexService.SelectFromCapturedIndex(profile, index, requestContext,
                                                                             request.UseEmbeddings AndAlso flags.EnableSemanticKnowledgeRanking,
                                                                             configuration.KnowledgeEmbeddingApiKey, configuration.KnowledgeEmbeddingModel)
        ' The elapsed time is overwritten with the timer around this method's own index load, so
        ' diagnostics report the time actually spent here.
        selection.IndexLoadElapsedMilliseconds = loadTimer.ElapsedMilliseconds
        ' A second pass applies the configured ranking flags, such as trust weighting or
        ' curated-example preference, on top of the native selection.
        selection = New ReportBuilderKnowledgeSelector(Nothing, flags).ApplyFlaggedRanking(selection, schemaFingerprint, providerKind, Nothing)
        ' Cancellation and verify are checked once more before the last revision check, so an
        ' abort after ranking still discards the results.
        token.ThrowIfCancellationRequested()
        verify.Invoke()
        ' The last concurrency guard. If the profile or index changed during ranking, the results
        ' are discarded even though an embedding request may already have been made.
        If Hash(ReadBytes(filePath)) <> sourceRevision OrElse RetrievalIndexRevision(indexPath) <> indexRevision Then Throw New McpException("Knowledge/index changed while ranking. Results were discarded; an embedding request may already have incurred API usage. Inspect current status before retrying.")
        ' Each category is projected through ProjectRanks, so only entries the snapshot marks as
        ' active are returned, at most Limit per category. Full entry content must be fetched
        ' separately by id.
        Return New With {request.ConnectionId, .capturedIndexSnapshot = True, .sourceRevision = sourceRevision, .indexRevision = indexRevision,
                         .providerKind = providerKind, .schemaFingerprint = schemaFingerprint, .ranOnDemandMaintenance = False,
                         .diagnostics = New With {.loadedIndexEntryCount = selection.LoadedIndexEntryCount,
                                                  .indexLoadScope = selection.IndexLoadScope,
                                                  .indexUpdatedAtUtc = index.UpdatedAtUtc, .requestEmbeddingUsed = selection.RequestEmbeddingUsed,
                                                  .requestEmbeddingModel = selection.RequestEmbeddingModel, .requestEmbeddingCacheHit = selection.RequestEmbeddingCacheHit,
                                                  .requestEmbeddingStatus = selection.RequestEmbeddingStatus,
                                                  .indexLoadElapsedMilliseconds = selection.IndexLoadElapsedMilliseconds,
                                                  .requestEmbeddingElapsedMilliseconds = selection.RequestEmbeddingElapsedMilliseconds,
                                                  .rankingElapsedMilliseconds = selection.RankingElapsedMilliseconds,
                                                  .requestedEmbeddings = request.UseEmbeddings, .semanticKnowledgeRanking = flags.EnableSemanticKnowledgeRanking,
                                                  .useTrustWeightedKnowledgeRanking = flags.UseTrustWeightedKnowledgeRanking,
                                                  .preferCuratedExamplesOverRuntimeQueries = flags.PreferCuratedExamplesOverRuntimeQueries},
                         .candidates = New With {.joinRules = ProjectRanks(selection.JoinRules, "join_rules", snapshot, request.Limit, Function(item) item.Id),
                                                 .exampleReports = ProjectRanks(selection.ExampleReports, "example_reports", snapshot, request.Limit, Function(item) item.Id),
                                                 .successfulQueries = ProjectRanks(selection.SuccessfulQueries, "successful_queries", snapshot, request.Limit, Function(item) item.Id),
                                                 .repairLessons = ProjectRanks(selection.RepairLessons, "repair_lessons", snapshot, request.Limit, Function(item) item.Id),
                                                 .memories = ProjectRanks(selection.Memories, "memories", snapshot, request.Limit, Function(item) item.Id)},
                         .lessonsLearned = False, .indexRebuilt = False, .freshOnDemandLearning = False, .simplificationGateApplied = False, .safeToRetryAnswer = False,
                         .safeContinuationGuidance = "Native retrieval/ranking supports the external assistant; the assistant still owns intent, planning and SQL. Fetch complete selected entries with get_knowledge_entry using snapshot_revision; also read profile instructions and vocabulary. Scores include native recall/semantic/structured/outcome and configured trust/curation adjustments. An embedding status other than generated/cache_hit means semantic retrieval did not run; disclose the fallback. The index/catalog are persisted snapshots, not fresh schema validation. Global memories, inactive/quarantined evidence and unreviewed learning are excluded from returned candidates. No full Bridgit orchestration or automatic learning was triggered."}
    End Function

    ''' <summary>
    ''' Both conditions must hold: MCP embedding calls are enabled, and a non-blank API key and
    ''' model were captured in the configuration. Either failure throws before any billed request.
    ''' </summary>
    Private Sub RequireEmbeddingGrant()
        If Not configuration.KnowledgeEmbeddingCalls Then Throw New McpException("Bridgit embedding API calls are disabled for MCP. Enable 'Allow Bridgit embedding API calls (billed)' in VDM MCP settings and restart sharing, or retrieve with use_embeddings=false.")
        If String.IsNullOrWhiteSpace(configuration.KnowledgeEmbeddingApiKey) OrElse String.IsNullOrWhiteSpace(configuration.KnowledgeEmbeddingModel) Then Throw New McpException("The captured Bridgit API key or embedding model is unavailable. Configure Bridgit in VDM and restart MCP sharing. Credentials are never accepted or returned by this tool.")
    End Sub

    ''' <summary>
    ''' Builds the status object from an index that may be Nothing. In that case entries is an empty
    ''' list, every count is zero and indexExists is false. Example: 10 entries, 2 null and 1 with
    ''' blank text, gives capturedEntries 7; with 3 of those missing vectors, embeddedEntries is 7 -
    ''' 3 = 4.
    ''' </summary>
    Private Function RetrievalStatus(connectionId As String, revision As String, indexRevision As String, index As KnowledgeRetrievalIndex, Optional readIssue As String = Nothing) As Object
        Dim entries = If(index?.Entries, New List(Of KnowledgeRetrievalIndexEntry))
        Dim captured = Aggregate entry In entries
                       Where entry IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(entry.RetrievalText)
                       Into Count()
        Dim missingEmbeddings = MissingEmbeddingCount(index)
        Return New With {connectionId, revision, indexRevision, .indexExists = index IsNot Nothing, .indexVersion = index?.Version, .currentIndexVersion = 7, .indexReadIssue = readIssue,
                         .indexUpdatedAtUtc = index?.UpdatedAtUtc, .embeddingModel = index?.EmbeddingModel,
                         .retrievalEntries = entries.Count, .capturedEntries = captured, .embeddedEntries = captured - missingEmbeddings,
                         .missingOrStaleEmbeddings = missingEmbeddings,
                         .curatedVocabularyLinks = If(index?.LearnedVocabulary?.Links?.Count, 0), .management = configuration.KnowledgeAccess.ToString().ToLowerInvariant(),
                         .embeddingCalls = configuration.KnowledgeEmbeddingCalls,
                         .embeddingCredentialAvailable = Not String.IsNullOrWhiteSpace(configuration.KnowledgeEmbeddingApiKey),
                         .embeddingModelConfigured = configuration.KnowledgeEmbeddingModel,
                         .safeContinuationGuidance = "Status reads saved knowledge and SQLite metadata only; it does not create/migrate an index, generate embeddings, execute SQL or change knowledge. Index dates do not establish current schema/profile freshness. Explicit refresh rebuilds the derived index using the saved profile and existing native services."}
    End Function

    ''' <summary>
    ''' Counts entries with retrieval text whose embedding is absent, empty, made by a different
    ''' model than the index's model (ignoring case), or built from an older source signature
    ''' (ordinal match). Such entries need a new vector. A null index yields an empty list and a
    ''' count of zero, so the lambda reaches index.EmbeddingModel only when the index exists.
    ''' </summary>
    Private Shared Function MissingEmbeddingCount(index As KnowledgeRetrievalIndex) As Integer
        Return (If(index?.Entries, New List(Of KnowledgeRetrievalIndexEntry)())).Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.RetrievalText) AndAlso (item.Embedding Is Nothing OrElse item.Embedding.Count = 0 OrElse Not String.Equals(item.EmbeddingModel, index.EmbeddingModel, StringComparison.OrdinalIgnoreCase) OrElse Not String.Equals(item.EmbeddingSourceSignature, item.SourceSignature, StringComparison.Ordinal))).Count()
    End Function

    ''' <summary>
    ''' Keeps the ranking order and drops null matches and entries the snapshot does not mark
    ''' active, before applying Take. The limit therefore counts only visible entries. Example:
    ''' limit 3 and ranks [a inactive, b, c, d, e] returns b, c and d with their component scores.
    ''' </summary>
    Private Shared Function ProjectRanks(Of T)(ranks As IEnumerable(Of KnowledgeRetrievalRankedItem(Of T)), category As String, snapshot As VdmMcpKnowledgeSnapshot, limit As Integer,
                                             id As Func(Of T, String)) As Object
        Return ranks.Where(Function(match) match IsNot Nothing AndAlso match.Item IsNot Nothing AndAlso snapshot.HasActiveEntry(category, id(match.Item))).
            Take(limit).Select(Function(match) New With {category, .id = id(match.Item), match.Score, match.RecallScore, match.SemanticScore,
                                                         match.StructuredScore, match.ExactScore, match.LexicalScore,
                                                         match.SynonymScore, match.LearnedScore, match.IdentifierScore,
                                                         match.OutcomeScore}).ToArray()
    End Function

    ''' <summary>
    ''' Revision of the SQLite index: "missing" when the database file is absent, otherwise the
    ''' digests of the database and its -wal file joined by ":", for example
    ''' "&lt;digest&gt;:missing". The -shm file is not hashed.
    ''' </summary>
    Private Shared Function RetrievalIndexRevision(filePath As String) As String
        If Not IO.File.Exists(filePath) Then Return "missing"
        Dim parts = New List(Of String)()
        For Each actual In {filePath, filePath & "-wal"}
            If IO.File.Exists(actual) Then
                ' Sharing ReadWrite and Delete lets the hash be taken while other handles hold the
                ' database open. It opens the file without taking over its write or delete access.
                Using stream As New IO.FileStream(actual, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite Or IO.FileShare.Delete)
                    ' An empty write-ahead log is recorded as "missing", so an absent log and an
                    ' emptied one give the same revision.
                    parts.Add(If(actual <> filePath AndAlso stream.Length = 0, "missing", Net48.ToHexString(Net48.HashData(stream))))
                End Using
            Else
                parts.Add("missing")
            End If
        Next
        Return String.Join(":", parts)
    End Function

    ''' <summary>
    ''' Copies the configured snapshots into a private dictionary with a case-insensitive comparer.
    ''' Source keys that differ only by case would make the Dictionary constructor throw.
    ''' </summary>
    Friend Sub New(value As VdmMcpRuntimeConfiguration)
        configuration = value
        snapshots = New Dictionary(Of String, VdmMcpKnowledgeSnapshot)(value.KnowledgeSnapshots, StringComparer.OrdinalIgnoreCase)
    End Sub

    ''' <summary>
    ''' The single dispatcher. Under the lock it checks cancellation, runs verify and rejects Off
    ''' access before any operation. Reads are allowed for Browse, and writes additionally require
    ''' Manage, a known write operation and ReadWrite persistence.
    ''' </summary>
    Friend Function Run(operation As String, request As VdmMcpKnowledgeRequest, verify As Action, token As Threading.CancellationToken) As Object
        SyncLock gate
            token.ThrowIfCancellationRequested()
            verify.Invoke()
            If configuration.KnowledgeAccess = VdmMcpKnowledgeAccess.Off Then Throw New McpException("Knowledge access is Off. The VDM user can select Browse or Manage before starting MCP.")
            ' Retrieval operations are routed before the read and write branches, so their Manage
            ' and embedding requirements are enforced inside RunRetrieval.
            If {"retrieval_status", "retrieve", "refresh_index"}.Contains(operation) Then Return RunRetrieval(operation, request, verify, token)
            If operation = "capabilities" Then
                Dim access = configuration.KnowledgeAccess.ToString().ToLowerInvariant()
                ' Categories come from Editable, with create from CanCreate and required fields
                ' for creation. hasEnabledState is false for memories and example_reports, the
                ' categories that SetEnabled rejects.
                Return New With {access, .categories = Editable.Select(Function(pair) New With {.category = pair.Key, .create = CanCreate(pair.Key), .editableFields = pair.Value, .requiredFields = RequiredFields(pair.Key, True), .idGeneratedBySystem = True, .hasEnabledState = pair.Key <> "memories" AndAlso pair.Key <> "example_reports"}).ToArray(),
                         .instructions = New With {.fields = {"AgentInstructions", "SchemaDiscoveryInstructions"}, .editField = "Content", .updateOnly = True},
                         .writes = "Manage and an approved profile are required for every write. Supply the current whole-file expected_revision from get_connection_knowledge or refresh_connection_knowledge. Existing-file revision is SHA-256; a missing profile uses 'missing'. Refresh and reassess conflicts; never blindly retry. All fields are exact PascalCase. Create generates the Id; updates patch only supplied fields. Deletion is single-entry and only on explicit user request. Use set_knowledge_entry_enabled instead of patching protected state/validation metadata.",
                         .preservation = "Unknown fields and untouched records, native parameter definitions, layout XML, history, learning and retrieval metadata are preserved. MCP cannot edit discovery SQL, context limits, global user memories, learning candidates, validation/provenance counters, source paths or layouts. Successful queries/repair lessons may be curated or deleted but cannot be manufactured or have their validated SQL rewritten. Referenced records and quarantined joins require native Knowledge Center handling.",
                         .retrieval = New With {.status = "get_knowledge_retrieval_status", .retrieve = "retrieve_query_knowledge", .refreshIndex = "refresh_knowledge_retrieval_index", .embeddingCalls = configuration.KnowledgeEmbeddingCalls, .embeddingPolicy = "Browse/Manage retrieves ranked evidence. use_embeddings=true also requires the explicit MCP API opt-in and configured Bridgit credentials; it can incur usage. Manage plus API opt-in, explicit refresh intent and current profile/index revisions is required for native index refresh. Ordinary reads/edits never trigger retrieval/model/index operations automatically."},
                         .notice = IndexNotice}
            End If
            ' Refresh takes the profile persistence lock, re-captures the snapshot from disk and
            ' replaces the cached one. It then returns the same shape as the context operation.
            If operation = "refresh" Then
                Using ConnectionKnowledgeProfilePersistence.Acquire(ResolvePath(request.ConnectionId))
                    verify.Invoke()
                    snapshots(request.ConnectionId) = VdmMcpKnowledgeSnapshot.Capture(configuration.KnowledgeRoot, request.ConnectionId)
                End Using
                Return Context(request)
            ElseIf operation = "context" OrElse operation = "list" OrElse operation = "get" Then
                Dim snapshot As VdmMcpKnowledgeSnapshot = Nothing
                If Not snapshots.TryGetValue(request.ConnectionId, snapshot) Then Throw New McpException("No captured knowledge is available. Use refresh_connection_knowledge.")
                Dim result = If(operation = "context", Context(request), snapshot.Read(operation, request))
                token.ThrowIfCancellationRequested()
                verify.Invoke()
                Return result
            End If
            ' The Manage check comes before operation-name validation, so a Browse caller gets an
            ' access error even for an unknown operation name.
            If configuration.KnowledgeAccess <> VdmMcpKnowledgeAccess.Manage Then Throw New McpException("Knowledge Manage access is required. Browse cannot change saved knowledge.")
            If Not {"create", "update", "delete", "enable"}.Contains(operation) Then Throw New McpException("Unsupported knowledge operation.")
            If ConnectionKnowledgePersistenceScope.Mode <> KnowledgePersistenceMode.ReadWrite Then Throw New McpException("MCP knowledge writes are unavailable in a session overlay.")
            Return Mutate(operation, request, verify, token)
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns the snapshot's context read plus access, expected_revision and guidance. The read
    ''' result is serialized to JSON, and each top-level property is cloned into a dictionary so
    ''' extra keys can be added or overwritten.
    ''' </summary>
    Private Function Context(request As VdmMcpKnowledgeRequest) As Object
        Dim snapshot As VdmMcpKnowledgeSnapshot = Nothing
        If Not snapshots.TryGetValue(request.ConnectionId, snapshot) Then Throw New McpException("No captured knowledge is available. Use refresh_connection_knowledge.")
        Dim value = JsonSerializer.SerializeToElement(snapshot.Read("context", request))
        Dim returned = value.EnumerateObject().
            ToDictionary(Function(item) item.Name, Function(item) CObj(item.Value.Clone()))
        returned("access") = configuration.KnowledgeAccess.ToString().ToLowerInvariant()
        ' Uses the snapshot revision when present. Otherwise it gives "missing" when the read
        ' reports state "missing", and Nothing in any other case. When there is no revision, the
        ' read result must include a state property, or GetProperty throws.
        returned("expected_revision") = If(snapshot.SnapshotRevision, If(value.GetProperty("state").GetString() = "missing", "missing", Nothing))
        returned("management_guidance") = "Read get_knowledge_capabilities before editing. Refresh saved knowledge explicitly; all writes require Manage and the current expected_revision. Saved profile data is current in MCP after this edit. Existing Knowledge Center editors keep their unsaved drafts; refresh/reopen their sections to see saved changes. Use an explicit refresh_knowledge_retrieval_index request (Manage plus embedding-API opt-in), or Knowledge Center's existing Refresh Retrieval Index action, before relying on updated Bridgit rankings/embeddings. MCP has not rebuilt the index, run maintenance/learning, executed SQL or called a model."
        Return returned
    End Function

    ''' <summary>
    ''' Performs one create, update, delete or enable under the profile persistence lock. It
    ''' re-reads the file, requires the caller's revision, edits the parsed JSON in place, validates
    ''' it, rewrites the whole file and caches the new snapshot. Any exception before WriteAtomic
    ''' leaves the file unchanged.
    ''' </summary>
    Private Function Mutate(operation As String, request As VdmMcpKnowledgeRequest, verify As Action, token As Threading.CancellationToken) As Object
        Dim filePath = ResolvePath(request.ConnectionId)
        Using ConnectionKnowledgeProfilePersistence.Acquire(filePath)
            token.ThrowIfCancellationRequested()
            verify.Invoke()
            CheckPaths(filePath)
            Dim exists = IO.File.Exists(filePath)
            Dim bytes = If(exists, ReadBytes(filePath), Nothing)
            Dim revision = If(exists, Hash(bytes), "missing")
            ' A blank or stale expected_revision is refused. When the file does not exist yet, the
            ' caller must pass "missing". The comparison ignores case under Option Compare Text.
            If String.IsNullOrWhiteSpace(request.ExpectedRevision) OrElse request.ExpectedRevision <> revision Then Throw New McpException("Knowledge changed or expected_revision is missing. Refresh saved knowledge, review the current entry and reassess the edit; nothing was saved.")
            ' A new profile starts as an object holding only ConnectionName, so a first create
            ' makes the file.
            Dim document = If(exists, Parse(bytes), New JObject(New JProperty("ConnectionName", request.ConnectionId)))
            ' Unlike retrieval, the name is compared only when ConnectionName is a non-blank
            ' string. An unnamed profile can still be edited.
            If HasText(document("ConnectionName")) AndAlso Not String.Equals(CStr(document("ConnectionName")), request.ConnectionId, StringComparison.OrdinalIgnoreCase) Then Throw New McpException("The saved profile name does not match this approved connection. Use Knowledge Center to resolve the profile mapping.")
            ' The snapshot result is discarded. The call runs snapshot construction over the
            ' unedited document, so a document it rejects stops here before any edit.
            VdmMcpKnowledgeSnapshot.FromDocument(document, revision)
            ' A compact serialization from before the edit, compared after the edit to detect a
            ' no-op without writing.
            Dim before = document.ToString(Newtonsoft.Json.Formatting.None)
            Dim entryId = request.EntryId
            If request.Category = "instructions" Then
                ' Instruction fields are updated by property name instead of by an entry id. Only
                ' the two listed names are accepted, with exact case.
                If operation <> "update" OrElse Not {"AgentInstructions", "SchemaDiscoveryInstructions"}.Contains(If(entryId, "")) Then Throw New McpException("Instructions support update only, using AgentInstructions or SchemaDiscoveryInstructions and changes.Content. Clear by setting Content to an empty string.")
                Dim patch = Changes(request, {"Content"})
                If patch.Property("Content") Is Nothing Then Throw New McpException("Supply changes.Content.")
                ' AgentInstructions is copied into ReportBuilderPrompt with a fresh UTC timestamp
                ' only when the content actually differs. Re-sending identical text leaves the
                ' document unchanged.
                Dim instructionChanged = Not JToken.DeepEquals(document(entryId), patch("Content"))
                document(entryId) = patch("Content").DeepClone()
                If entryId = "AgentInstructions" AndAlso instructionChanged Then
                    document("ReportBuilderPrompt") = document(entryId).DeepClone()
                    document("ReportBuilderPromptUpdatedOn") = CType(DateTime.UtcNow.ToString("O"), JToken)
                End If
            Else
                ' Any category not in Collections is refused; "instructions" was handled above.
                If Not Collections.ContainsKey(If(request.Category, "")) Then Throw New McpException("Use a category returned by get_knowledge_capabilities.")
                ' Collection creates the array if it is missing and rejects records without an Id
                ' and duplicate Ids before any edit.
                Dim items = Collection(document, request.Category)
                Dim item As JObject = Nothing
                If operation = "create" Then
                    ' Only join_rules, schema_vocabulary, example_reports and memories can be
                    ' created here.
                    If Not CanCreate(request.Category) Then Throw New McpException("Successful-query and repair evidence can only be created by the existing validated knowledge workflow.")
                    Dim created = Changes(request, Editable(request.Category))
                    ' The new Id is a 32-character hex string with no hyphens ("N" format).
                    entryId = Guid.NewGuid().ToString("N")
                    item = New JObject(New JProperty("Id", entryId))
                    ' Defaults are written before the supplied fields, so a caller may override
                    ' Kind or Importance. Scope is not editable for memories, so new memories
                    ' always stay profile-scoped.
                    If request.Category = "memories" Then
                        item("Scope") = "profile"
                        item("Kind") = "instruction"
                        item("Importance") = "normal"
                    ElseIf request.Category <> "example_reports" Then
                        ' Only join_rules and schema_vocabulary reach this branch, because the
                        ' other creatable categories are handled above and successful_queries and
                        ' repair_lessons cannot be created.
                        item("Source") = "manual"
                        item("IsEnabled") = True
                    End If
                    If request.Category = "schema_vocabulary" OrElse request.Category = "memories" Then item("CreatedAtUtc") = DateTime.UtcNow.ToString("O")
                    For Each field In created.Properties()
                        item(field.Name) = field.Value.DeepClone()
                    Next
                    items.Add(item)
                Else
                    ' The lookup is an exact ordinal Id match. SingleOrDefault cannot meet
                    ' duplicates, because Collection already rejected Ids that repeat even by
                    ' case.
                    item = items.OfType(Of JObject)().SingleOrDefault(Function(record) String.Equals(CStr(record("Id")), entryId, StringComparison.Ordinal))
                    If item Is Nothing Then Throw New McpException("The exact knowledge entry ID is missing. Refresh the category and select a current native ID.")
                    ' Only memories whose Scope is absent, empty or exactly "profile" can be
                    ' updated, deleted or toggled here.
                    If request.Category = "memories" AndAlso Not {"", "profile"}.Contains(If(CStr(item("Scope")), "")) Then Throw New McpException("Only profile memories can be managed through this MCP grant.")
                    Select Case operation
                        Case "update"
                            Dim patch = Changes(request, Editable(request.Category))
                            ' When a saved join has a JoinStatement, changing any endpoint or the
                            ' join type requires sending a JoinStatement in the same patch.
                            ' Example: patching ToColumn to a new value alone throws, while
                            ' patching it to its current value passes.
                            If request.Category = "join_rules" AndAlso HasText(item("JoinStatement")) AndAlso patch.Property("JoinStatement") Is Nothing AndAlso {"FromTable", "FromColumn", "ToTable", "ToColumn", "JoinType"}.Any(Function(name) patch.Property(name) IsNot Nothing AndAlso Not JToken.DeepEquals(patch(name), item(name))) Then Throw New McpException("Changing join endpoints/type requires an explicit updated JoinStatement. Review the complete join instead of retaining stale saved SQL.")
                            ' The SQL of an example report that carries layout or parameter design
                            ' data can be changed only elsewhere. Patches that resend identical
                            ' SQL are allowed.
                            If request.Category = "example_reports" AndAlso patch.Property("SqlTemplate") IsNot Nothing AndAlso Not JToken.DeepEquals(patch("SqlTemplate"), item("SqlTemplate")) AndAlso HasNativeDesign(item) Then Throw New McpException("This example contains a native layout, parameter, filter or expression definition. Edit its SQL through Knowledge Center to preserve the complete design contract.")
                            For Each field In patch.Properties()
                                item(field.Name) = field.Value.DeepClone()
                            Next
                        Case "delete"
                            ' Searches the whole document for string properties named
                            ' PromotedExampleReportId, PromotedJoinRuleId or SourceId whose value
                            ' equals this Id, ignoring case. Any match blocks deletion.
                            If document.Descendants().OfType(Of JProperty)().Any(Function(field) {"PromotedExampleReportId", "PromotedJoinRuleId", "SourceId"}.Contains(field.Name) AndAlso field.Value.Type = JTokenType.String AndAlso String.Equals(CStr(field.Value), entryId, StringComparison.OrdinalIgnoreCase)) Then Throw New McpException("Other knowledge records reference this entry. Use native Knowledge Center handling instead of leaving broken references.")
                            item.Remove()
                        Case "enable"
                            SetEnabled(item, request.Category, request.Enabled)
                    End Select
                End If
                ' Validation runs on the merged record, after defaults and patch, so an update is
                ' checked against its final state and not only the supplied fields.
                If operation = "create" OrElse operation = "update" Then
                    ValidateEntry(item, request.Category, operation = "create")
                    RejectNativeCollision(items, item, request.Category)
                End If
            End If
            ' A no-op edit returns without writing, and both revision fields report the unchanged
            ' revision.
            If String.Equals(before, document.ToString(Newtonsoft.Json.Formatting.None), StringComparison.Ordinal) Then Return New With {.Saved = False, .changed = False, .EntryId = entryId, .SourceRevision = revision, revision}
            Dim saved = document.ToString(Newtonsoft.Json.Formatting.Indented)
            ' The profile is saved as indented UTF-8 without a byte-order mark. The new revision
            ' is the digest of exactly these bytes, so it matches what the next read will hash.
            Dim savedBytes = New UTF8Encoding(False).GetBytes(saved)
            If savedBytes.Length > MaxBytes Then Throw New McpException("The knowledge profile exceeds the supported size.")
            Dim savedRevision = Hash(savedBytes)
            ' The new snapshot is built before writing but cached only after WriteAtomic returns,
            ' so a failed write leaves the cache on the old revision.
            Dim savedSnapshot = VdmMcpKnowledgeSnapshot.FromDocument(document, savedRevision)
            token.ThrowIfCancellationRequested()
            verify.Invoke()
            ' The persistence mode is checked again just before writing. Run checked it before
            ' Mutate began, and this catches a change during the edit.
            If ConnectionKnowledgePersistenceScope.Mode <> KnowledgePersistenceMode.ReadWrite Then Throw New McpException("Knowledge persistence mode changed; nothing was saved.")
            ' Reparse points are checked both before and after creating the folder, so a link
            ' added to the directory chain in between is caught before the write.
            CheckPaths(filePath)
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(filePath))
            CheckPaths(filePath)
            ' The file is rewritten with ConnectionKnowledgeProfilePersistence.WriteAtomic while
            ' the same class's lock acquired above is still held.
            ConnectionKnowledgeProfilePersistence.WriteAtomic(filePath, saved)
            snapshots(request.ConnectionId) = savedSnapshot
            Return New With {.Saved = True, .changed = True, request.ConnectionId, request.Category, .EntryId = entryId, .SourceRevision = savedRevision, .revision = savedRevision, .previousRevision = revision, .PreviousFileExisted = exists, .SearchReady = True, .NextStep = IndexNotice, .lessonsLearned = False, .indexRebuilt = False}
        End Using
    End Function

    ''' <summary>
    ''' Parses and screens the caller's changes object. The raw JSON must be an object of at most
    ''' 60000 characters. Field names must appear in the allowed list with exact case. IsPreferred
    ''' must be boolean, and Variants and SearchPhrases must be arrays of at most 100 strings of at
    ''' most 1000 characters each. Every other field must be a string of at most 48000 characters
    ''' with no NUL character.
    ''' </summary>
    Private Shared Function Changes(request As VdmMcpKnowledgeRequest, allowed As String()) As JObject
        If request.Changes.ValueKind <> JsonValueKind.Object OrElse request.Changes.GetRawText().Length > 60000 Then Throw New McpException("Supply a bounded changes object using fields returned by get_knowledge_capabilities.")
        ' Parsing again through Parse applies the same duplicate-key and depth rules as the
        ' profile file, so {"Name":"a","Name":"b"} is rejected.
        Dim value = Parse(Encoding.UTF8.GetBytes(request.Changes.GetRawText()))
        ' An empty object {} has no values and is refused.
        If Not value.HasValues Then Throw New McpException("Supply at least one editable field.")
        For Each field In value.Properties()
            If allowed.Contains(field.Name) = False Then Throw New McpException($"Unsupported or protected knowledge field: {field.Name}")
            If field.Name = "IsPreferred" Then
                If field.Value.Type <> JTokenType.Boolean Then Throw New McpException("IsPreferred must be boolean.")
            ElseIf field.Name = "Variants" OrElse field.Name = "SearchPhrases" Then
                Dim values = TryCast(field.Value, JArray)
                If values Is Nothing OrElse values.Count > 100 OrElse values.Any(Function(element) element.Type <> JTokenType.String OrElse element.ToString().Length > 1000) Then Throw New McpException("Use at most 100 text phrases, each up to 1000 characters.")
            ElseIf field.Value.Type <> JTokenType.String OrElse field.Value.ToString().Length > 48000 OrElse field.Value.ToString().Contains(ChrW(0)) Then
                Throw New McpException("Editable knowledge text must be a string up to 48000 characters without null characters.")
            End If
        Next
        Return value
    End Function

    ''' <summary>
    ''' Fills a missing JoinType or Scope with its default, then checks the value against a fixed,
    ''' case-sensitive list. A property present as JSON null is not defaulted; it converts to
    ''' Nothing and fails the list check. Memories must carry a listed Kind and Importance. Required
    ''' fields are then checked for non-blank text.
    ''' </summary>
    Private Shared Sub ValidateEntry(item As JObject, category As String, creating As Boolean)
        Select Case category
            Case "join_rules"
                If item("JoinType") Is Nothing Then item("JoinType") = "INNER JOIN"
                If {"INNER JOIN", "LEFT JOIN", "RIGHT JOIN", "FULL JOIN"}.Contains(CStr(item("JoinType"))) = False Then Throw New McpException("Use a native join type: INNER JOIN, LEFT JOIN, RIGHT JOIN or FULL JOIN.")
            Case "schema_vocabulary"
                If item("Scope") Is Nothing Then item("Scope") = "any"
                If {"any", "table", "column", "field", "relationship"}.Contains(CStr(item("Scope"))) = False Then Throw New McpException("Unsupported vocabulary scope.")
            Case "memories"
                If {"identity", "output", "instruction", "preference", "schema_hint", "term_mapping", "note"}.Contains(CStr(item("Kind"))) = False OrElse {"high", "normal", "low"}.Contains(CStr(item("Importance"))) = False Then Throw New McpException("Use a supported native memory kind and importance.")
        End Select
        ' The error message lists every required field for the category, not only the ones that
        ' are missing.
        For Each field In RequiredFields(category, creating)
            If Not HasText(item(field)) Then Throw New McpException("Missing required knowledge fields: " & String.Join(", ", RequiredFields(category, creating)))
        Next
    End Sub

    ''' <summary>
    ''' Required-field lists per category. example_reports needs UserRequest only on create, so
    ''' updating an older example that lacks it still succeeds.
    ''' </summary>
    Private Shared Function RequiredFields(category As String, creating As Boolean) As String()
        Select Case category
            Case "join_rules" : Return {"FromTable", "FromColumn", "ToTable", "ToColumn"}
            Case "schema_vocabulary" : Return {"Term"}
            Case "memories" : Return {"Content"}
            Case "example_reports" : Return If(creating, {"Name", "UserRequest", "SqlTemplate"}, {"Name", "SqlTemplate"})
            Case Else : Return Array.Empty(Of String)()
        End Select
    End Function

    ''' <summary>
    ''' join_rules and schema_vocabulary toggle the boolean IsEnabled, and reactivating an entry
    ''' that has QuarantinedAtUtc text is refused. successful_queries and repair_lessons record
    ''' disabling as a UTC timestamp with a reason, and re-enabling sets null and empty text. Other
    ''' categories throw.
    ''' </summary>
    Private Shared Sub SetEnabled(item As JObject, category As String, enabled As Boolean)
        Select Case category
            Case "join_rules", "schema_vocabulary"
                If enabled AndAlso HasText(item("QuarantinedAtUtc")) Then Throw New McpException("A quarantined join requires native Knowledge Center validation before reactivation.")
                item("IsEnabled") = enabled
            Case "successful_queries", "repair_lessons"
                item("DisabledAtUtc") = If(enabled, JValue.CreateNull(), New JValue(DateTime.UtcNow.ToString("O")))
                item("DisabledReason") = If(enabled, "", "Disabled through MCP by explicit user request.")
            Case Else : Throw New McpException("This category has no native enabled state.")
        End Select
    End Sub

    ''' <summary>
    ''' Returns the live array for the category, replacing a missing or null property with a new
    ''' empty array in the document. Every element must be an object with a non-blank string Id, and
    ''' Ids must be unique ignoring case. Otherwise the whole edit is refused.
    ''' </summary>
    Private Shared Function Collection(profile As JObject, category As String) As JArray
        Dim name = Collections(category)
        If profile(name) Is Nothing OrElse profile(name).Type = JTokenType.Null Then profile(name) = New JArray()
        Dim value = TryCast(profile(name), JArray)
        If value Is Nothing Then Throw New McpException("Unsupported native collection layout.")
        Dim ids As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each element In value
            Dim record = TryCast(element, JObject)
            If record Is Nothing OrElse Not HasText(record("Id")) OrElse Not ids.Add(CStr(record("Id"))) Then Throw New McpException("Legacy or duplicate knowledge identifiers require native Knowledge Center handling.")
        Next
        Return value
    End Function

    ''' <summary>
    ''' Categories allowed to create entries; the capabilities result also reports this as the
    ''' create flag.
    ''' </summary>
    Private Shared Function CanCreate(category As String) As Boolean
        Return {"join_rules", "schema_vocabulary", "example_reports", "memories"}.Contains(category)
    End Function

    ''' <summary>
    ''' Checks the edit against the native upsert rules. The other records are converted to typed
    ''' lists and the edited record is upserted into them. If the upsert merged it into an existing
    ''' record, the count falls short. Example: 5 records, including the edited one, give 4 others;
    ''' an append makes 5 and passes, while a merge leaves 4 and is rejected.
    ''' </summary>
    Private Shared Sub RejectNativeCollision(items As JArray, item As JObject, category As String)
        Dim others = New JArray(items.OfType(Of JObject)().Where(Function(value) value IsNot item).Select(Function(value) value.DeepClone()))
        Dim count As Integer
        Select Case category
            Case "join_rules"
                Dim parsed = others.ToObject(Of List(Of KnowledgeJoinRule))()
                ConnectionKnowledgeStore.UpsertJoinRule(parsed, item.ToObject(Of KnowledgeJoinRule)())
                count = parsed.Count
            Case "schema_vocabulary"
                ' items already includes a newly created entry, so a 501st vocabulary entry is
                ' refused. An update is also refused while the array holds more than 500.
                If items.Count > 500 Then Throw New McpException("Native vocabulary capacity is reached. Review existing entries in Knowledge Center first.")
                Dim parsed = others.ToObject(Of List(Of KnowledgeSchemaVocabularyEntry))()
                ConnectionKnowledgeStore.UpsertSchemaVocabularyEntry(parsed, item.ToObject(Of KnowledgeSchemaVocabularyEntry)())
                count = parsed.Count
            Case "example_reports"
                Dim parsed = others.ToObject(Of List(Of KnowledgeExampleReport))()
                ConnectionKnowledgeStore.UpsertExampleReport(parsed, item.ToObject(Of KnowledgeExampleReport)())
                count = parsed.Count
            Case "memories"
                ' The same rule applies to memories with a limit of 200; a 201st profile memory
                ' fails here.
                If items.Count > 200 Then Throw New McpException("Native profile-memory capacity is reached. Review existing entries in Knowledge Center first.")
                Dim parsed = others.ToObject(Of List(Of KnowledgeUserMemory))()
                ConnectionKnowledgeStore.UpsertUserMemory(parsed, item.ToObject(Of KnowledgeUserMemory)())
                count = parsed.Count
            Case Else
                Return
        End Select
        If count <> items.Count Then Throw New McpException("This edit duplicates another native knowledge entry. Refresh and edit the existing entry instead; nothing was saved.")
    End Sub

    ''' <summary>
    ''' Treats an example as carrying native design when either XML field has text or any of the
    ''' three arrays has at least one element.
    ''' </summary>
    Private Shared Function HasNativeDesign(item As JObject) As Boolean
        Return HasText(item("FinishedReportXml")) OrElse HasText(item("VisualizeXml")) OrElse
            {"Parameters", "VariableFilters", "EmbeddedExpressions"}.Any(Function(name) TypeOf item(name) Is JArray AndAlso DirectCast(item(name), JArray).Count > 0)
    End Function

    ''' <summary>
    ''' Builds "&lt;root&gt;\&lt;segment&gt;\&lt;segment&gt;.knowledge.json" from a fully qualified
    ''' root and the sanitized connection id. Segments ".", ".." or ending in "." are refused so the
    ''' path cannot climb out of the root or be altered by trailing-dot trimming.
    ''' </summary>
    Private Function ResolvePath(connectionId As String) As String
        If Not Net48.IsPathFullyQualified(If(configuration.KnowledgeRoot, "")) Then Throw New McpException("No captured knowledge directory is available. Restart MCP sharing.")
        Dim profileSegment = ConnectionKnowledgeStore.SanitizePathSegment(connectionId)
        If profileSegment = "." OrElse profileSegment = ".." OrElse profileSegment.EndsWith(".", StringComparison.Ordinal) Then Throw New McpException("Unsupported knowledge profile path.")
        Return IO.Path.Combine(configuration.KnowledgeRoot, profileSegment, profileSegment & ".knowledge.json")
    End Function

    ''' <summary>
    ''' Walks from the full path up to the drive root, and any existing component marked as a
    ''' reparse point aborts. Components that do not exist yet are skipped, and the loop ends when
    ''' GetDirectoryName returns Nothing at the root.
    ''' </summary>
    Private Shared Sub CheckPaths(filePath As String)
        Dim path = IO.Path.GetFullPath(filePath)
        Do While Not String.IsNullOrEmpty(path)
            If (IO.File.Exists(path) OrElse IO.Directory.Exists(path)) AndAlso (IO.File.GetAttributes(path) And IO.FileAttributes.ReparsePoint) <> 0 Then Throw New McpException("Linked knowledge paths are unsupported.")
            path = IO.Path.GetDirectoryName(path)
        Loop
    End Sub

    ''' <summary>
    ''' FileShare.Read lets other readers in but makes concurrent writers fail during the copy. The
    ''' length is checked before copying, so an oversized file is never read into memory.
    ''' </summary>
    Private Shared Function ReadBytes(filePath As String) As Byte()
        Using stream As New IO.FileStream(filePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            If stream.Length > MaxBytes Then Throw New McpException("The knowledge profile exceeds the supported size.")
            Using memory As New IO.MemoryStream()
                stream.CopyTo(memory)
                Return memory.ToArray()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Strict decoding throws on invalid UTF-8 and drops a leading byte-order mark.
    ''' DateParseHandling.None keeps date-like strings as text, so re-serializing does not reformat
    ''' them. Depth is capped at 64, duplicate property names are errors, and any token after the
    ''' root object is rejected.
    ''' </summary>
    Private Shared Function Parse(bytes() As Byte) As JObject
        Dim text = New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False, throwOnInvalidBytes:=True).GetString(bytes).TrimStart(ChrW(&HFEFF))
        Using reader = New Newtonsoft.Json.JsonTextReader(New IO.StringReader(text)) With {.DateParseHandling = Newtonsoft.Json.DateParseHandling.None, .MaxDepth = 64}
            Dim value = JObject.Load(reader, New Newtonsoft.Json.Linq.JsonLoadSettings With {.DuplicatePropertyNameHandling = Newtonsoft.Json.Linq.DuplicatePropertyNameHandling.Error})
            If reader.Read() Then Throw New McpException("Unsupported trailing profile content.")
            Return value
        End Using
    End Function

    ''' <summary>
    ''' Revision strings are hex text of Net48.HashData over the given bytes. Comparisons between
    ''' them ignore case under Option Compare Text.
    ''' </summary>
    Private Shared Function Hash(bytes() As Byte) As String
        Return Net48.ToHexString(Net48.HashData(bytes))
    End Function

    ''' <summary>
    ''' Only non-blank JSON strings count as text. Missing properties, nulls, numbers, booleans and
    ''' whitespace-only strings all return False.
    ''' </summary>
    Private Shared Function HasText(value As JToken) As Boolean
        Return value IsNot Nothing AndAlso value.Type = JTokenType.String AndAlso Not String.IsNullOrWhiteSpace(CStr(value))
    End Function
End Class
