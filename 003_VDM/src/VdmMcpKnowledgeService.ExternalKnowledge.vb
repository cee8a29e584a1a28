' Runs the MCP-owned external knowledge operations for one connection: status, index preparation
' or schema refresh, document listing and reading, client vector upload, and semantic search. The
' external index sits next to the connection's metadata file as a SQLite vector store or an older
' JSON file, and the native retrieval index sits beside it as "index.db". The single method checks
' mode, access and the captured schema, loads the combined knowledge sources and both indexes, and
' computes profile, schema, native and external revisions. It then branches on the operation name,
' and every mutating or reading branch demands the revisions a status call returned. Option
' Compare Text makes every = and <> on strings here case-insensitive, including operation names,
' hashes and connection ids.
Option Compare Text
Imports System.Buffers.Binary
Imports System.Text.Json.Serialization
Imports Microsoft.Data.Sqlite
Imports ModelContextProtocol
Imports Newtonsoft.Json.Linq

Partial Friend NotInheritable Class VdmMcpKnowledgeService

    ''' <summary>
    ''' Returns an anonymous result object or receipt for the operation; verify runs once the
    ''' vector-path handle is held and before any file is read, and token is checked before reading
    ''' and inside the long loops.
    ''' </summary>
    Private Function RunExternalKnowledge(ByVal operation As String, ByVal request As VdmMcpKnowledgeRequest, ByVal verify As System.Action, ByVal token As System.Threading.CancellationToken) As Object
        ' External knowledge runs only in document-database read mode.
        ' External knowledge runs only in read-write mode.
        If ConnectionKnowledgePersistenceScope.Mode <> KnowledgePersistenceMode.ReadWrite Then Throw New McpException("External knowledge is unavailable in a session overlay.")
        ' Every operation needs the captured schema, because its hash is part of the staleness
        ' check and it can supply schema documents when no catalog exists.
        If request.ExternalSchema Is Nothing Then Throw New McpException("Captured approved schema is required.")
        ' A schema refresh counts as preparing, so both share the rebuild path below and differ
        ' only in how the embedding space is chosen.
        Dim refreshSchema = (operation = "external_refresh_schema"), preparing = refreshSchema OrElse operation = "external_prepare"
        ' Status, list, document reading and search stay available without Manage access; only
        ' operations that write the external index need it.
        If (preparing OrElse operation = "external_upload") AndAlso configuration.KnowledgeAccess <> VdmMcpKnowledgeAccess.Manage Then Throw New McpException("Knowledge Manage access is required for external index preparation and vector uploads.")
        Dim metaPath = ResolvePath(request.ConnectionId)
        ' Only a search with source "native" is native; list, document and upload always work on
        ' the external index, whatever source says.
        Dim native = operation = "external_search" AndAlso request.Source = "native"
        ' ChangeExtension swaps the metadata file's last extension, so "conn.profile" gives
        ' "conn.mcp-vectors.db", "conn.mcp-vectors.json" and "conn.index.db"; the native index's
        ' -wal and -shm SQLite sidecar files are checked as well.
        Dim vectorPath = System.IO.Path.ChangeExtension(metaPath, "mcp-vectors.db"), legacy = System.IO.Path.ChangeExtension(metaPath, "mcp-vectors.json"), path = System.IO.Path.ChangeExtension(metaPath, "index.db") : CheckPaths(metaPath) : CheckPaths(path) : CheckPaths(path & "-wal") : CheckPaths(path & "-shm")
        ' Native search never touches the external files, so it holds no handle; a Using on
        ' Nothing simply skips disposal.
        Using If(native, Nothing, ConnectionKnowledgeProfilePersistence.Acquire(vectorPath))
            ' Read-only store for the whole call; the Finally block disposes it on every return
            ' and throw.
            Dim sqliteStore As ExternalIndexStore = Nothing
            Try
                verify.Invoke() : token.ThrowIfCancellationRequested()
                ' revision identifies the combined sources; profile is the snapshot that
                ' ProjectRanks uses for the native weighted rankings.
                Dim combinedSources = LoadCombined(request.ConnectionId), revision = combinedSources.Revision, profile = VdmMcpKnowledgeSnapshot.FromSources(combinedSources)
                If native AndAlso combinedSources.NativeRevision = "missing" Then Throw New McpException("Native search requires saved Bridgit Knowledge. Use the MCP external index for MCP-only Knowledge.")
                ' The profile is deserialized into a working copy that later seeding and builds
                ' may change; a null memory list becomes empty, and memories marked as internally
                ' imported are dropped.
                Dim document = (If(native, combinedSources.NativeDocument, combinedSources.Document)).ToObject(Of ConnectionKnowledgeProfile)() : document.UserMemories = If(document.UserMemories, New List(Of KnowledgeUserMemory)()).Where(Function(memory) Not memory.InternalImportedProfile).ToList()
                ' externalHash and externalStorage stay "missing" unless a file is read below, and
                ' status reports exactly those markers.
                Dim schemaHash = SchemaRevision(request.ExternalSchema), nativeHash = RetrievalIndexRevision(path), externalHash = "missing", externalStorage = "missing"
                Dim external As ExternalIndex = Nothing
                ' Assigned only for status; every other path leaves the default (0, 0).
                Dim counts As (Integer, Integer)
                If Not native Then
                    Try
                        CheckExternalPaths(vectorPath, legacy)
                        ' When both files exist, only the SQLite store is read and the legacy JSON
                        ' is ignored.
                        If System.IO.File.Exists(vectorPath) Then
                            sqliteStore = New ExternalIndexStore(vectorPath, SqliteOpenMode.ReadOnly)
                            external = sqliteStore.ReadHeader(externalHash)
                            externalStorage = "ready"
                        ElseIf System.IO.File.Exists(legacy) Then
                            Dim bytes = ReadLegacyExternal(legacy)
                            ' A legacy revision is the hash of the raw file bytes, so any byte
                            ' change makes earlier revisions stale.
                            externalHash = Hash(bytes)
                            external = System.Text.Json.JsonSerializer.Deserialize(Of ExternalIndex)(bytes)
                            If external Is Nothing OrElse external.Version <> 1 Then Throw New System.IO.InvalidDataException("Invalid legacy external index.")
                            externalStorage = "legacy_json"
                        End If
                        ' Dimensions must lie in 0..4096, and zero dimensions must go with an
                        ' empty embedding model: 0 with "m" fails, and 384 with an empty model
                        ' fails. Zero means documents were prepared but no client model was chosen
                        ' yet.
                        If external IsNot Nothing Then If external.Index?.Entries Is Nothing OrElse external.Index.ConnectionName <> request.ConnectionId OrElse external.Dimensions < 0 OrElse external.Dimensions > 4096 OrElse (external.Dimensions = 0) <> String.IsNullOrEmpty(external.Index.EmbeddingModel) Then Throw New System.IO.InvalidDataException("Invalid external index.")
                        If operation = "external_status" Then counts = If(sqliteStore IsNot Nothing, sqliteStore.Counts(Nothing), ExternalCounts(external))
                    Catch ex As Exception When TypeOf ex Is System.IO.IOException OrElse TypeOf ex Is System.IO.InvalidDataException OrElse TypeOf ex Is Microsoft.Data.Sqlite.SqliteException OrElse TypeOf ex Is System.Text.Json.JsonException OrElse TypeOf ex Is McpException OrElse TypeOf ex Is UnauthorizedAccessException
                        ' Only the listed read failures land here. Status degrades to
                        ' "unavailable" and keeps reporting; every other operation stops, because
                        ' it would act on an index it could not read.
                        If operation <> "external_status" Then Throw New McpException("External index is unreadable. Review or relocate the MCP index locally before rebuilding. Native search remains available.")
                        ' The store is disposed and cleared here so later branches see the
                        ' legacy-free, store-free state and the Finally block does not touch it
                        ' again.
                        externalStorage = "unavailable" : externalHash = "unavailable" : external = Nothing : sqliteStore?.Dispose() : sqliteStore = Nothing
                    End Try
                End If
                Dim index As KnowledgeRetrievalIndex = Nothing, indexStorage = "missing" : Dim schemaCatalog As ReportBuilderSchemaCatalog = Nothing
                If System.IO.File.Exists(path) Then
                    Try
                        ' The native index is only needed for native search, status and
                        ' preparation; list, document and upload skip this load.
                        If native OrElse operation = "external_status" OrElse preparing Then
                            index = New KnowledgeRetrievalSqliteStore().LoadIndex(path, Nothing, True)
                            ' Only version 7 native indexes are used; any other version is
                            ' reported as "unsupported" and treated as absent.
                            If index IsNot Nothing AndAlso index.Version <> 7 Then index = Nothing
                            indexStorage = If(index Is Nothing, "unsupported", "ready")
                        End If
                        ' The saved schema catalog is loaded whenever a discovery query exists,
                        ' whatever the operation; failures here are ignored and leave the catalog
                        ' Nothing.
                        If Not String.IsNullOrWhiteSpace(document.SchemaDiscoveryQuery) Then
                            Try
                                schemaCatalog = New KnowledgeRetrievalSqliteStore().LoadSchemaCatalog(path, document.SchemaDiscoveryQuery, True)
                            Catch
                                schemaCatalog = Nothing
                            End Try
                        End If
                    Catch
                        ' Any failure while loading the native index keeps the operation going
                        ' without it, reporting "unavailable_read_only".
                        index = Nothing : indexStorage = "unavailable_read_only"
                    End Try
                End If
                If index IsNot Nothing AndAlso Not String.Equals(index.ConnectionName, request.ConnectionId, StringComparison.OrdinalIgnoreCase) Then Throw New McpException("Native index belongs to another connection.")
                Dim discoveryCatalog = request.ExternalSchema.DiscoveryCatalog
                ' A live provider schema never uses a catalog for execution; otherwise the
                ' client's discovery catalog wins over the saved one. Labels: no catalog gives
                ' "mcp_captured_metadata", a discovery catalog gives "mcp_discovery_catalog", and
                ' the saved catalog gives "native_saved_catalog". The label is stored in the
                ' index, so changing the source makes it stale.
                Dim executionCatalog = If(request.ExternalSchema.Source <> "live_provider_schema", If(discoveryCatalog, schemaCatalog), Nothing), schemaSource = If(executionCatalog Is Nothing, "mcp_captured_metadata", If(discoveryCatalog IsNot Nothing, "mcp_discovery_catalog", "native_saved_catalog"))
                If Not native AndAlso discoveryCatalog IsNot Nothing Then
                    ' Vocabulary is seeded only into the working copy of the profile, so index
                    ' texts and search ranking see the discovery catalog's terms.
                    If preparing OrElse operation = "external_search" Then Call New KnowledgeAutomationService().SeedSchemaVocabularyFromCatalog(document, discoveryCatalog)
                End If
                ' The external index is stale when any recorded revision, the schema source or the
                ' inner index version differs from the current values; a missing index is never
                ' reported as stale.
                Dim profileChanged = external IsNot Nothing AndAlso (external.ProfileRevision <> revision OrElse external.SchemaRevision <> schemaHash OrElse external.SchemaSource <> schemaSource OrElse external.NativeRevision <> nativeHash OrElse external.Index.Version <> 7)
                ' Deletes the legacy JSON support files; the save and upload paths receive it so
                ' they can run it after writing.
                Dim remove As System.Action = Sub() RemoveSupportFiles(legacy)
                ' Re-checks the external paths just before each successful return.
                Dim excluded As System.Action = Sub() CheckExternalPaths(vectorPath, legacy)
                If operation = "external_status" Then
                    excluded()
                    ' Native embedding spaces are grouped by model and vector length, so 10
                    ' entries of model A at 384 and 5 of model A at 768 appear as two spaces. A
                    ' stored index without a granularity reports "column".
                    Return New With {.connection_id = request.ConnectionId, .expected_revision = revision, .expected_index_revision = externalHash, .mcp_knowledge_revision = combinedSources.OwnedRevision, .bridgit_knowledge_revision = combinedSources.NativeRevision, .native_index_revision = nativeHash, .schema_revision = schemaHash, .external_index_present = externalStorage <> "missing", .external_index_stale = profileChanged, .external_read_status = externalStorage, .native_read_status = indexStorage, .schema_source = schemaSource, .external_index_schema_source = external?.SchemaSource, .embedding_space_id = external?.Index.EmbeddingModel, .dimensions = If(external?.Dimensions, 0), .awaiting_embedding_model = external IsNot Nothing AndAlso external.Dimensions = 0, .document_count = counts.Item1, .embedded_count = counts.Item2, .schema_granularity = If(external IsNot Nothing, If(external.SchemaGranularity, "column"), Nothing), .preparation = PreparationStatus(request.ConnectionId), .recommended_client_model = VdmMcpClientEmbeddingRecommendation.Describe(), .native_embedding_spaces = If(index?.Entries, New List(Of KnowledgeRetrievalIndexEntry)()).Where(Function(entry) entry.Embedding IsNot Nothing AndAlso entry.Embedding.Count > 0).GroupBy(Function(entry) New With {Key .Model = entry.EmbeddingModel, Key .Dimensions = entry.Embedding.Count}).Select(Function(space) New With {.embedding_space_id = space.Key.Model, .dimensions = space.Key.Dimensions, .documents = space.Count()}).ToArray(), .instructions = ReportBuilderPromptCatalog.McpExternalKnowledgeAgent(), .vdm_api_called = False, .model_installed_by_vdm = False, .native_index_modified = False}
                End If
                If preparing Then
                    If refreshSchema Then
                        ' A schema refresh keeps the current space and dimensions; with no
                        ' external index it prepares documents with an empty space and zero
                        ' dimensions, which then await a client model.
                        request.EmbeddingSpaceId = If(external?.Index.EmbeddingModel, "")
                        request.Dimensions = If(external?.Dimensions, 0)
                    Else
                        ' Optimistic concurrency: a prepare built on an older status call fails
                        ' instead of overwriting newer work.
                        If request.ExpectedRevision <> revision OrElse request.ExpectedIndexRevision <> externalHash Then Throw New McpException("Supply current profile/index revisions from get_external_knowledge_status.")
                        If String.IsNullOrWhiteSpace(request.EmbeddingSpaceId) OrElse request.EmbeddingSpaceId.Length > 200 OrElse request.Dimensions < 1 OrElse request.Dimensions > 4096 Then Throw New McpException("Declare embedding_space_id (1..200 characters, including exact model/revision/preprocessing identity) and dimensions 1..4096.")
                        If request.ReplaceExisting AndAlso request.RefreshExistingExternalIndex Then Throw New McpException("Choose either refresh_existing or replace_existing.")
                    End If
                    ' Applies only when an embedded index already exists and this is a full
                    ' prepare; a schema refresh skips the choice and rebuilds directly.
                    If external IsNot Nothing AndAlso external.Dimensions > 0 AndAlso Not refreshSchema Then
                        If request.RefreshExistingExternalIndex Then
                            If external.Index.EmbeddingModel <> request.EmbeddingSpaceId OrElse external.Dimensions <> request.Dimensions Then Throw New McpException("Refreshing an existing index requires exactly its current embedding space and dimensions.")
                            ' With an unchanged space and nothing stale, nothing is written and
                            ' the receipt reports the existing index.
                            If Not profileChanged Then
                                Dim tables = If(sqliteStore IsNot Nothing, sqliteStore.Counts(Nothing), ExternalCounts(external))
                                excluded()
                                Return ExternalReceipt(external, externalHash, tables, False)
                            End If
                        ElseIf Not request.ReplaceExisting Then
                            Throw New McpException("Use refresh_existing=true to keep the existing embedding space, or explicitly request replace_existing=true to rebuild.")
                        End If
                    End If
                    ' The sentinel query is set only when the profile has none, so a discovery
                    ' catalog can drive schema documents without overriding a saved query.
                    If discoveryCatalog IsNot Nothing AndAlso String.IsNullOrWhiteSpace(document.SchemaDiscoveryQuery) Then document.SchemaDiscoveryQuery = "__VDM_PROVIDER_SCHEMA_COLUMNS__"
                    Dim texts = New KnowledgeRetrievalIndexBuilder(executionCatalog).Build(request.ConnectionId, request.EmbeddingSpaceId, document, index, request.SchemaRefreshProgress).Index
                    ' Without any catalog, schema documents come from the captured metadata. The
                    ' throwaway profile carries only the name and sentinel query, and only
                    ' "schema" entries are appended, so profile knowledge is not duplicated.
                    If executionCatalog Is Nothing Then
                        Dim metadataCatalog = BuildMetadataCatalog(request.ExternalSchema, schemaHash)
                        Dim executionProfile = New ConnectionKnowledgeProfile With {.ConnectionName = request.ConnectionId, .SchemaDiscoveryQuery = "__VDM_PROVIDER_SCHEMA_COLUMNS__"}
                        Dim metadataIndex = New KnowledgeRetrievalIndexBuilder(metadataCatalog).Build(request.ConnectionId, request.EmbeddingSpaceId, executionProfile, Nothing, Nothing).Index
                        texts.Entries.AddRange(metadataIndex.Entries.Where(Function(item) item.Scope = "schema"))
                    End If
                    ' Documents with blank retrieval text are dropped before the limit checks and
                    ' embedding reuse.
                    texts.Entries = texts.Entries.Where(Function(entry) Not String.IsNullOrWhiteSpace(entry.RetrievalText)).ToList()
                    Dim schemaGranularity = "column"
                    ' Over the limits, column documents are folded into one document per table,
                    ' and the granularity is recorded so status can report it.
                    If ExceedsExternalLimits(texts.Entries) Then
                        FoldSchemaColumnsIntoTables(texts.Entries)
                        schemaGranularity = "table"
                    End If
                    Dim progress = request.SchemaRefreshProgress
                    progress?.Stage(15, "Checking current and reusable embeddings")
                    ' Vectors are read from the SQLite store only when it matches the requested
                    ' space and dimensions; otherwise the entries already in memory, or an empty
                    ' list, are the reuse source. ToDictionary throws if two existing entries
                    ' share a document id.
                    Dim existingEntries = If(sqliteStore Is Nothing OrElse request.Dimensions <= 0 OrElse external.Index.EmbeddingModel <> request.EmbeddingSpaceId OrElse external.Dimensions <> request.Dimensions, If(external?.Index.Entries, New List(Of KnowledgeRetrievalIndexEntry)()), sqliteStore.ReadEmbeddedEntries(external.Dimensions, token))
                    Dim priorEntries = existingEntries.ToDictionary(AddressOf DocumentId)
                    For Each entry In texts.Entries
                        token.ThrowIfCancellationRequested()
                        Dim prior As KnowledgeRetrievalIndexEntry = Nothing
                        ' A prior vector is reused only for an entry that lacks a compatible one,
                        ' when the source signature is unchanged and the prior vector is itself
                        ' compatible. The list is copied so the later Clear never empties the
                        ' prior entry.
                        If Not Compatible(entry, request.EmbeddingSpaceId, request.Dimensions) AndAlso priorEntries.TryGetValue(DocumentId(entry), prior) AndAlso prior.SourceSignature = entry.SourceSignature AndAlso Compatible(prior, request.EmbeddingSpaceId, request.Dimensions) Then entry.Embedding = New List(Of Single)(prior.Embedding) : entry.EmbeddingModel = prior.EmbeddingModel : entry.EmbeddingSourceSignature = prior.EmbeddingSourceSignature : entry.EmbeddingUpdatedAtUtc = prior.EmbeddingUpdatedAtUtc
                    Next
                    ' This check repeats the limit test after any folding; if the table-level
                    ' corpus is still too large, nothing is saved.
                    If ExceedsExternalLimits(texts.Entries) Then Throw New McpException($"The external corpus has {texts.Entries.Count:N0} documents even with one document per table; the limit is {MaxExternalDocuments:N0} documents / {MaxExternalCharacters:N0} characters. Narrow the schema discovery before rebuilding.")
                    For Each entry In texts.Entries
                        ' Whatever Compatible rejects is cleared, so vectors from another space
                        ' are never saved under the new space id.
                        If Not Compatible(entry, request.EmbeddingSpaceId, request.Dimensions) Then entry.Embedding.Clear()
                    Next
                    If texts.Entries.Any(Function(entry) entry.Embedding.Count = 0) Then progress?.Stage(16, "Missing embeddings require client-generated vectors")
                    ' The header records every current revision and the schema source, so the
                    ' staleness test above treats the saved index as current.
                    external = New ExternalIndex With {.ProfileRevision = revision, .SchemaRevision = schemaHash, .SchemaSource = schemaSource, .NativeRevision = nativeHash, .Dimensions = request.Dimensions, .Index = texts, .SchemaGranularity = schemaGranularity}
                    progress?.Stage(17, "Saving the MCP retrieval index")
                    ' The read hash is passed only when the index came from the SQLite store; a
                    ' legacy or new index gets Nothing.
                    Return SaveExternal(vectorPath, external, If(sqliteStore Is Nothing, Nothing, externalHash), excluded, remove, token)
                End If
                ' Both values pass this check, but only search honours "native"; list, document
                ' and upload still use the external index.
                If request.Source <> "external" AndAlso request.Source <> "native" Then Throw New McpException("source must be external or native.")
                Dim selected As KnowledgeRetrievalIndex, dimensions As Integer
                If native Then
                    If request.ExpectedIndexRevision <> nativeHash OrElse request.ExpectedRevision <> revision OrElse index Is Nothing Then Throw New McpException("Supply current native/profile revisions and an available native index.")
                    ' Native search takes its dimensions from the request, so the query-dimension
                    ' check below always passes for it and only the zero check applies.
                    selected = New KnowledgeRetrievalIndexBuilder(schemaCatalog).Build(request.ConnectionId, index.EmbeddingModel, document, index, Nothing).Index : dimensions = request.Dimensions
                Else
                    ' Every external read or upload needs a current, non-stale index whose
                    ' revision the caller quotes, so callers working from old state are rejected.
                    If external Is Nothing OrElse profileChanged OrElse request.ExpectedIndexRevision <> externalHash Then Throw New McpException("External index is missing/stale or its revision changed. Inspect status and explicitly prepare it first.")
                    selected = external.Index : dimensions = external.Dimensions
                End If
                If dimensions = 0 AndAlso {"external_upload", "external_search"}.Contains(operation) Then Throw New McpException("The MCP documents are prepared. Select a compatible client embedding model with prepare_external_knowledge_index before uploading or searching vectors.")
                If operation = "external_search" AndAlso request.Dimensions <> dimensions Then Throw New McpException("Query dimensions do not match the selected embedding space.")
                If operation = "external_list" Then
                    If request.Offset < 0 OrElse request.Limit < 1 OrElse request.Limit > 100 Then Throw New McpException("Use offset >= 0 and limit 1..100.")
                    ' next_offset is computed in Long so Offset + Limit cannot overflow. Offset
                    ' 90, limit 20 and total 100 give 110 ≥ 100 and no next page; offset 0 and
                    ' limit 20 give 20.
                    Dim total = If(sqliteStore IsNot Nothing, sqliteStore.Counts(Nothing).Item1, selected.Entries.Count), items = If(sqliteStore IsNot Nothing, sqliteStore.Page(request.Offset, request.Limit), selected.Entries.Skip(request.Offset).Take(request.Limit).Select(AddressOf ExternalSummary).ToArray()) : excluded()
                    Return New With {.index_revision = externalHash, .documents = items, .total = total, .next_offset = If(CLng(request.Offset) + request.Limit >= total, Nothing, CType(request.Offset + request.Limit, Integer?))}
                End If
                If operation = "external_document" Then
                    Dim entry = If(sqliteStore IsNot Nothing, sqliteStore.ReadEntry(request.DocumentId, dimensions), selected.Entries.SingleOrDefault(Function(candidate) request.DocumentId = DocumentId(candidate)))
                    ' Because the offset must be below the text length, a document with empty text
                    ' cannot be read.
                    If entry Is Nothing OrElse request.JsonOffset < 0 OrElse request.JsonOffset >= entry.RetrievalText.Length OrElse request.MaxCharacters < 256 OrElse request.MaxCharacters > 32000 Then Throw New McpException("Select a listed document and valid text offset; max_characters 256..32000.")
                    ' Text 1000 long, offset 768, max 256 gives count 232, and next_text_offset is
                    ' Nothing because 768 + 232 reaches the end.
                    Dim count = Math.Min(request.MaxCharacters, entry.RetrievalText.Length - request.JsonOffset) : excluded()
                    Return New With {.document_id = DocumentId(entry), .text_revision = TextRevision(entry), .has_embedding = Compatible(entry, selected.EmbeddingModel, dimensions), .text = entry.RetrievalText.Substring(request.JsonOffset, count), .next_text_offset = If(request.JsonOffset + count >= entry.RetrievalText.Length, Nothing, CType(request.JsonOffset + count, Integer?)), .index_revision = externalHash}
                End If
                If operation = "external_upload" Then
                    ' Matching dimensions alone is not enough; the space id must match exactly.
                    If request.EmbeddingSpaceId <> selected.EmbeddingModel OrElse request.Dimensions <> dimensions Then Throw New McpException("Embedding space/dimensions differ. Different model vectors must not be mixed, even at equal dimensions.")
                    ' Null records are rejected; a null vector counts as 0 components here and is
                    ' left to CheckedVector. The component sum is taken in Long.
                    If request.Vectors Is Nothing OrElse request.Vectors.Count < 1 OrElse request.Vectors.Count > 25 OrElse request.Vectors.Any(Function(value) value Is Nothing) OrElse request.Vectors.Sum(Function(value) CLng(If(value.Vector IsNot Nothing, value.Vector.Count, 0))) > 100000 Then Throw New McpException("Supply 1..25 vector records with at most 100000 total components.")
                    Dim seen As New HashSet(Of String)(StringComparer.Ordinal), commit As New List(Of KnowledgeRetrievalIndexEntry)()
                    For Each value As VdmMcpExternalVector In request.Vectors
                        Dim entry = If(sqliteStore IsNot Nothing, sqliteStore.ReadEntry(value.DocumentId, 0), selected.Entries.SingleOrDefault(Function(candidate) value.DocumentId = DocumentId(candidate)))
                        ' Every record is validated before anything is persisted; a throw mid-loop
                        ' leaves changes only in memory objects that are discarded, so the batch
                        ' is all-or-nothing.
                        If entry Is Nothing OrElse Not seen.Add(value.DocumentId) OrElse TextRevision(entry) <> value.TextRevision Then Throw New McpException("Unknown/duplicate document or stale text_revision; no batch was saved.")
                        ' The embedding signature is set to the entry's current source signature,
                        ' so a later prepare can reuse this vector while the text is unchanged.
                        entry.Embedding = CheckedVector(value.Vector, dimensions) : entry.EmbeddingModel = selected.EmbeddingModel : entry.EmbeddingSourceSignature = entry.SourceSignature : entry.EmbeddingUpdatedAtUtc = Date.UtcNow : commit.Add(entry)
                    Next
                    ' Without a SQLite store, selected is external.Index, so the entries changed
                    ' above are saved by rewriting the whole index.
                    If sqliteStore Is Nothing Then Return SaveExternal(vectorPath, external, Nothing, excluded, remove, token)
                    excluded()
                    Using writable As New ExternalIndexStore(vectorPath, SqliteOpenMode.ReadWrite)
                        ' The receipt uses the revision and counts that Upload returns, and the
                        ' read-only store stays open until the Finally block.
                        Dim transfer = writable.Upload(commit, externalHash, token, remove) : Return ExternalReceipt(external, transfer.Item1, transfer.Item2, True)
                    End Using
                End If
                ' Any operation name not handled above ends here.
                If operation <> "external_search" Then Throw New McpException("Unsupported external knowledge operation.")
                ' For search, Limit is the number of results per category, capped at 25.
                If request.Limit < 1 OrElse request.Limit > 25 OrElse String.IsNullOrWhiteSpace(request.UserRequest) OrElse request.UserRequest.Length > 16000 Then Throw New McpException("Supply user_request 1..16000 characters and limit_per_category 1..25.")
                If request.EmbeddingSpaceId <> selected.EmbeddingModel Then Throw New McpException("Query embedding space must exactly match the selected index model identity.")
                Dim query = CheckedVector(request.QueryVector, dimensions)
                ' With a SQLite store, the vectors are read from it at this point, replacing the
                ' entries held in the header.
                If sqliteStore IsNot Nothing Then selected.Entries = sqliteStore.ReadEmbeddedEntries(dimensions, token)
                selected.Entries = selected.Entries.Where(Function(entry) Compatible(entry, selected.EmbeddingModel, dimensions)).ToList()
                ' Search never falls back to lexical matching when no compatible vectors remain.
                If selected.Entries.Count = 0 Then Throw New McpException("No current compatible embedded documents exist; no lexical fallback was substituted.")
                Dim registryCatalog = If(native, schemaCatalog, executionCatalog)
                Dim requestContext = New KnowledgeRetrievalRequestContext With {.ConnectionName = request.ConnectionId, .LatestUserMessage = request.UserRequest, .ProviderKind = ReportBuilderTypeProviderAdapterRegistry.Resolve(If(request.ProviderType, ""), False).ProviderKind, .SchemaFingerprint = If(registryCatalog?.SchemaFingerprint, ""), .QueryEmbedding = query, .QueryEmbeddingModel = request.EmbeddingSpaceId, .QueryEmbeddingStatus = "externally_supplied"}
                ' The "generic-sql" provider kind is passed on as empty.
                If requestContext.ProviderKind = "generic-sql" Then requestContext.ProviderKind = ""
                Dim rankedBundle = New KnowledgeRetrievalRanker().SelectRelevantKnowledge(document, selected, requestContext)
                ' Native weighted rankings come from the hybrid ranker and flags, independent of
                ' the semantic list below, and may include documents without vectors.
                rankedBundle = New ReportBuilderKnowledgeSelector(Nothing, configuration.KnowledgeRankingFlags).ApplyFlaggedRanking(rankedBundle, requestContext.SchemaFingerprint, requestContext.ProviderKind, Nothing)
                Dim queryVectorNorm = Math.Sqrt(query.Sum(Function(value) CDbl(value) * value))
                ' The score is Dot × 0.97 + 0.12, so Dot 1 gives 1.09, Dot 0 gives 0.12 and Dot −1
                ' gives −0.85. A positive scale keeps the order the same as ordering by Dot, and
                ' the ordering keeps ties in entry order.
                Dim ranked = selected.Entries.Select(Function(entry) New With {.Entry = entry, .Semantic = Dot(query, entry, queryVectorNorm) * 0.97 + 0.12}).OrderByDescending(Function(candidate) candidate.Semantic).Take(request.Limit).Select(Function(candidate) New With {.source_id = candidate.Entry.SourceId, .category = candidate.Entry.Category, .embedding_status = candidate.Entry.EmbeddingStatus, .match = "semantic", .embedding_space_id = candidate.Entry.EmbeddingModel, .semantic_score = candidate.Semantic}).ToArray()
                excluded()
                ' index_revision echoes the caller's revision, which was already required to equal
                ' the current one.
                Return New With {.connection_id = request.ConnectionId, .source = request.Source, .index_revision = request.ExpectedIndexRevision, .snapshot_revision = revision, .schema_fingerprint = requestContext.SchemaFingerprint, .semantic_results = ranked, .native_weighted_rankings = New With {.join_rules = ProjectRanks(Of KnowledgeJoinRule)(rankedBundle.JoinRules, "join_rules", profile, request.Limit, Function(item) item.Id), .example_reports = ProjectRanks(Of KnowledgeExampleReport)(rankedBundle.ExampleReports, "example_reports", profile, request.Limit, Function(item) item.Id), .successful_queries = ProjectRanks(Of KnowledgeSuccessfulQuery)(rankedBundle.SuccessfulQueries, "successful_queries", profile, request.Limit, Function(item) item.Id), .repair_lessons = ProjectRanks(Of KnowledgeRepairLesson)(rankedBundle.RepairLessons, "repair_lessons", profile, request.Limit, Function(item) item.Id), .memories = ProjectRanks(Of KnowledgeUserMemory)(rankedBundle.Memories, "memories", profile, request.Limit, Function(item) item.Id)}, .embedding_space_id = request.EmbeddingSpaceId, .dimensions = dimensions, .compatible_documents = selected.Entries.Count, .query_embedding_origin = "client_supplied_not_independently_attested", .vdm_api_called = False, .native_index_modified = False, .ranking_coverage = "semantic_results contains compatible vectors only. Native weighted rankings retain the existing hybrid lexical/structured/learned/outcome rules and may include candidates without vectors; inspect per-candidate semantic_score. No fallback occurs when compatible vectors are entirely unavailable.", .guidance = "Fetch complete evidence with get_knowledge_entry at snapshot_revision or external document tools. Read all profile instructions/vocabulary. The assistant owns relevance and SQL; neither vector similarity nor saved examples prove business meaning or live schema. No silent model mixing or API/lexical fallback."}
            Finally
                ' Only the read-only store is disposed here; the writable upload store has its own
                ' Using.
                sqliteStore?.Dispose()
            End Try
        End Using
    End Function

End Class
