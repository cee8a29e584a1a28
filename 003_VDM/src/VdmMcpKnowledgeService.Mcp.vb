' Dispatches MCP knowledge operations for one connection and applies edits to that connection's
' MCP-owned knowledge profile. Run checks access level, cancellation and the caller's verify
' callback, then routes each operation to retrieval, external-index, Knowledge Center, read,
' publish or mutation handlers. All but external_prepare run under the gate lock, which also
' guards the per-connection snapshots cache that reads fill and writes replace. Mutate loads
' native and owned sources together, compares the caller's expected_revision with the combined
' revision, and edits only the owned document. SaveOwnedKnowledge then writes that document
' atomically and stores a fresh snapshot. Under Option Compare Text the = and <> string operators
' here ignore case, while the array Contains checks and the ordinal StartsWith checks compare
' exactly.
Option Compare Text

Imports System.Text
Imports System.Text.Json
Imports Newtonsoft.Json.Linq

Partial Friend NotInheritable Class VdmMcpKnowledgeService
    ''' <summary>
    ''' Upper limit on the UTF-8 size of a saved owned profile: 16 MiB (16 × 1024 × 1024 bytes),
    ''' checked in SaveOwnedKnowledge before anything is written.
    ''' </summary>
    Private Const MaxBytes As Integer = 16777216

    ''' <summary>
    ''' Every branch rechecks cancellation and verify, and rejects the Off access level, before
    ''' doing any work. The order of the checks below decides which operations need only Browse:
    ''' anything that reaches the Manage check further down is a write.
    ''' </summary>
    Friend Function Run(ByVal operation As String, ByVal request As VdmMcpKnowledgeRequest,
                        ByVal verify As Action, ByVal token As Threading.CancellationToken) As Object
        ' External preparation is handled before SyncLock gate, so it runs here without holding
        ' gate and receives the PrepareForegroundBudget limit.
        If operation = "external_prepare" Then
            token.ThrowIfCancellationRequested()
            verify()
            If configuration.KnowledgeAccess = VdmMcpKnowledgeAccess.Off Then
                Throw New ModelContextProtocol.McpException("Knowledge access is Off. The VDM user can select Browse or Manage before starting MCP.")
            End If
            Return RunExternalPreparation(operation, request, verify, PrepareForegroundBudget, token)
        End If
        ' Taking gate serializes all other operations and all access to the snapshots cache.
        ' Cancellation and verify are checked again after the lock is acquired, because waiting
        ' for the lock can take time.
        SyncLock gate
            token.ThrowIfCancellationRequested()
            verify()
            If configuration.KnowledgeAccess = VdmMcpKnowledgeAccess.Off Then
                Throw New ModelContextProtocol.McpException("Knowledge access is Off. The VDM user can select Browse or Manage before starting MCP.")
            End If
            ' The prefix test is ordinal, so only an exact lowercase "external_" prefix is routed
            ' to the external knowledge handler.
            If operation.StartsWith("external_", StringComparison.Ordinal) Then
                Return RunExternalKnowledge(operation, request, verify, token)
            End If
            If {"retrieval_status", "retrieve", "refresh_index"}.Contains(operation) Then
                Return RunRetrieval(operation, request, verify, token)
            End If
            ' Capabilities reports can_delete as True for every category. can_set_enabled is False
            ' only for memories and example_reports, the two categories that Mutate creates
            ' without an IsEnabled field.
            If operation = "capabilities" Then
                Return New With {.access = configuration.KnowledgeAccess.ToString().ToLowerInvariant(),
                    .categories = Editable.Select(Function(pair) New With {.category = pair.Key, .can_create = CanCreate(pair.Key), .editable_fields = pair.Value, .required_create_fields = RequiredFields(pair.Key, True), .can_delete = True, .can_set_enabled = pair.Key <> "memories" AndAlso pair.Key <> "example_reports"}).ToArray(),
                    .instructions = New With {.entry_ids = {"AgentInstructions", "SchemaDiscoveryInstructions"}, .editable_field = "Content", .can_clear_by_update = True},
                    .query_feedback = New With {.tool = "submit_query_feedback", .source_tool = "execute_query",
                        .requirements = "An executable profile with Knowledge Manage can offer a feedback_id after a complete nonempty report query. Show the result before asking the user. Approval saves that query to this connection's MCP Knowledge. Rejection discards it and can lower the weight of evidence used. Skip requires no action."},
                    .requirements = "Manage and an approved profile are required for every write. Supply the combined expected_revision from get_connection_knowledge. Edit an entry from Bridgit to create an MCP copy. Use its returned mcp: entry ID for subsequent changes. Only MCP-owned entries can be deleted. To copy an entry into Bridgit on explicit user request, use publish_knowledge_entry_to_bridgit with the current revisions for both stores.",
                    .preservation = "Generic edits preserve opaque fields, native definitions, layout XML and history. Use the dedicated review and Health actions for learning candidates and validation state. Discovery SQL (see get_schema_discovery_settings), context limits, global user memories, source paths and layout editing are outside Knowledge authoring. Validated SQL cannot be rewritten. Referenced records cannot be deleted.",
                    .retrieval = New With {.status_tool = "get_knowledge_retrieval_status", .retrieval_tool = "retrieve_query_knowledge", .refresh_tool = "refresh_knowledge_retrieval_index", .embedding_api_allowed = configuration.KnowledgeEmbeddingCalls,
                        .requirements = "Browse/Manage retrieves ranked evidence. use_embeddings=true also requires the explicit MCP API opt-in and configured Bridgit credentials; it can incur usage. Manage plus API opt-in, explicit target_store=bridgit and current profile/index revisions are required for native index refresh. Ordinary reads/edits never trigger retrieval/model/index operations automatically."},
                    .external_embeddings = New With {.status_tool = "get_external_knowledge_status", .prepare_tool = "prepare_external_knowledge_index", .upload_tool = "set_external_knowledge_embeddings", .retrieve_tool = "retrieve_external_query_knowledge",
                        .requirements = "Client generates document/query embeddings externally, optionally managing its own model/runtime installation. VDM installs no model and calls no API/key on this path. Native compatible embeddings are supported read-only; different models/dimensions/source revisions must not be mixed. Only a separate MCP derived index is writable; native Knowledge Center/Bridgit remain unchanged."},
                    .center_tools = {"preview_knowledge_example_report_import", "import_knowledge_example_report", "promote_knowledge_query", "list_knowledge_learning_candidates", "review_knowledge_learning_candidate", "get_knowledge_health", "apply_knowledge_health_action"},
                    .retrieval_notice = IndexNotice}
            End If
            If {"list_learning_candidates", "knowledge_health", "import_example", "promote_query", "review_learning_candidate", "change_knowledge_health"}.Contains(operation) Then
                Return RunKnowledgeCenter(operation, request, verify, token)
            End If
            ' Read operations are served from the cached snapshot. A missing cache entry is
            ' captured from disk, and "refresh" always recaptures. Context then reads the snapshot
            ' just stored, so "context" never fails for lack of a capture.
            If {"context", "refresh", "list", "get"}.Contains(operation) Then
                Dim snapshot As VdmMcpKnowledgeSnapshot = Nothing
                If operation = "refresh" OrElse Not snapshots.TryGetValue(request.ConnectionId, snapshot) Then
                    snapshot = VdmMcpKnowledgeSnapshot.Capture(configuration.KnowledgeRoot, request.ConnectionId)
                    snapshots(request.ConnectionId) = snapshot
                End If
                Dim result As Object = If(operation = "context" OrElse operation = "refresh", Context(request), snapshot.Read(operation, request))
                ' The checks are repeated after the read so that a result is not returned if the
                ' request was cancelled, or verify failed, while the read was running.
                token.ThrowIfCancellationRequested()
                verify()
                Return result
            End If
            ' Every operation past this point changes saved knowledge. It needs Manage access and
            ' a read-write persistence scope; a session overlay is refused.
            If configuration.KnowledgeAccess <> VdmMcpKnowledgeAccess.Manage Then _
                Throw New ModelContextProtocol.McpException("Knowledge Manage access is required. Browse cannot change saved knowledge.")
            If ConnectionKnowledgePersistenceScope.Mode <> KnowledgePersistenceMode.ReadWrite Then
                Throw New ModelContextProtocol.McpException("MCP knowledge writes are unavailable in a session overlay.")
            End If
            If operation = "publish" Then
                Dim published As Object = Me.Publish(request, verify, token)
                ' Publishing drops the cached snapshot, so the next read for this connection
                ' recaptures both stores from disk.
                snapshots.Remove(request.ConnectionId)
                Return published
            End If
            If Not {"create", "update", "delete", "enable"}.Contains(operation) Then _
                Throw New ModelContextProtocol.McpException("Unsupported knowledge operation.")
            Return Mutate(operation, request, verify, token)
        End SyncLock
    End Function

    ''' <summary>
    ''' Adds access level, expected_revision and guidance to the snapshot's "context" view. The view
    ''' is round-tripped through System.Text.Json, and each JsonElement is cloned so that it stays
    ''' valid on its own in the returned dictionary.
    ''' </summary>
    Private Function Context(ByVal request As VdmMcpKnowledgeRequest) As Object
        Dim snapshot As VdmMcpKnowledgeSnapshot = Nothing
        If Not snapshots.TryGetValue(request.ConnectionId, snapshot) Then Throw New ModelContextProtocol.McpException("No captured knowledge is available. Use refresh_connection_knowledge.")
        Dim state As JsonElement = JsonSerializer.SerializeToElement(snapshot.Read("context", request))
        Dim result = state.EnumerateObject().ToDictionary(Function(item) item.Name, Function(item) CType(item.Value.Clone(), Object))
        result("access") = configuration.KnowledgeAccess.ToString().ToLowerInvariant()
        ' A null SnapshotRevision becomes "missing" when the captured state is "missing", and
        ' otherwise stays Nothing. Callers pass this value back as expected_revision on writes.
        result("expected_revision") = If(snapshot.SnapshotRevision, If(state.GetProperty("state").GetString() = "missing", "missing", Nothing))
        result("management_guidance") = "Read get_knowledge_capabilities before editing. Refresh saved knowledge explicitly; all writes require Manage and the current expected_revision. MCP reads saved evidence from both stores. Edits and votes go to this connection's MCP Knowledge. To embed new or changed MCP content, prepare the external index and upload client-generated vectors. Publish an entry to Bridgit only when the user explicitly requests that destination."
        Return result
    End Function

    ''' <summary>
    ''' Acquires the profile path and then the owned path, and holds both while it loads, edits and
    ''' saves. The chain is: revision check, edit of the owned document, validation, a no-op test,
    ''' and finally SaveOwnedKnowledge.
    ''' </summary>
    Private Function Mutate(ByVal operation As String, ByVal request As VdmMcpKnowledgeRequest,
                                ByVal verify As Action, ByVal token As Threading.CancellationToken) As Object
        Dim profilePath = ResolvePath(request.ConnectionId)
        Dim ownedPath = ResolveOwnedPath(request.ConnectionId)
        Using ConnectionKnowledgeProfilePersistence.Acquire(profilePath)
            Using ConnectionKnowledgeProfilePersistence.Acquire(ownedPath)
                token.ThrowIfCancellationRequested()
                verify()
                CheckPaths(ownedPath)
                Dim current = LoadCombined(request.ConnectionId)
                ' Recorded before any edit, and reported later as backup_available.
                Dim ownedKnowledgeExisted As Boolean = current.OwnedRevision <> "missing"
                Dim beforeRevision = current.Revision
                ' Optimistic concurrency: the caller must echo the combined revision of both
                ' stores. For example, if either store changed after get_connection_knowledge, the
                ' revisions differ and nothing is written.
                If String.IsNullOrWhiteSpace(request.ExpectedRevision) OrElse
                    request.ExpectedRevision <> beforeRevision Then _
                    Throw New ModelContextProtocol.McpException("Knowledge changed or expected_revision is missing. Refresh saved knowledge, review the current entry and reassess the edit; nothing was saved.")
                Dim document = current.OwnedDocument
                ' An owned profile whose ConnectionName is set must match the requested
                ' connection, ignoring case. An empty name is accepted.
                If HasText(document("ConnectionName")) AndAlso
                    Not String.Equals(CStr(document("ConnectionName")), request.ConnectionId, StringComparison.OrdinalIgnoreCase) Then _
                    Throw New ModelContextProtocol.McpException("The saved profile name does not match this approved connection. Use Knowledge Center to resolve the profile mapping.")
                VdmMcpKnowledgeSnapshot.FromSources(current)
                ' The compact JSON taken before editing is compared after editing to detect a
                ' request that changes nothing.
                Dim beforeProfileJson = document.ToString(Newtonsoft.Json.Formatting.None)
                ' An "mcp:" prefix selects an owned entry, and the first four characters are
                ' stripped: "mcp:3f2a" becomes item ID "3f2a". A bare ID names a Bridgit entry,
                ' and a null EntryId gives form False and itemId Nothing.
                Dim form = If(request.EntryId, "").StartsWith("mcp:", StringComparison.Ordinal)
                Dim itemId = If(form, request.EntryId.Substring(4), request.EntryId)
                If request.Category = "instructions" Then
                    If operation <> "update" OrElse Not {"AgentInstructions", "SchemaDiscoveryInstructions"}.Contains(If(itemId, "")) Then
                        Throw New ModelContextProtocol.McpException("Instructions support update only, using AgentInstructions or SchemaDiscoveryInstructions and changes.Content. Clear by setting Content to an empty string.")
                    End If
                    ' A bare instruction ID is refused once the owned profile already holds that
                    ' instruction, so that existing MCP guidance is edited only on purpose.
                    If Not form AndAlso document.Property(itemId) IsNot Nothing Then
                        Throw New ModelContextProtocol.McpException("Select the mcp: instruction ID to edit the existing MCP guidance.")
                    End If
                    Dim edits = Changes(request, {"Content"})
                    If edits.Property("Content") Is Nothing Then Throw New ModelContextProtocol.McpException("Supply changes.Content.")
                    ' The change flag is computed before the overwrite. ReportBuilderPrompt and
                    ' its UTC timestamp are refreshed only when AgentInstructions actually
                    ' changes, so an update with the same text stays a no-op.
                    Dim contentChanged = Not JToken.DeepEquals(document(itemId), edits("Content"))
                    document(itemId) = edits("Content").DeepClone()
                    If itemId = "AgentInstructions" Then
                        If contentChanged Then
                            document("ReportBuilderPrompt") = document(itemId).DeepClone()
                            document("ReportBuilderPromptUpdatedOn") = DateTime.UtcNow.ToString("O")
                        End If
                    End If
                Else
                    If Not Collections.ContainsKey(If(request.Category, "")) Then _
                        Throw New ModelContextProtocol.McpException("Use a category returned by get_knowledge_capabilities.")
                    Dim entries = Collection(document, request.Category)
                    Dim item As JObject = Nothing
                    ' New entries get a 32-character hex GUID as Id, plus category defaults:
                    ' profile/instruction/normal for memories, and manual source and enabled for
                    ' the others except example_reports. The caller's fields are copied
                    ' afterwards, so they override any default they share a name with.
                    If operation = "create" Then
                        If Not CanCreate(request.Category) Then Throw New ModelContextProtocol.McpException("Successful-query and repair evidence can only be created by the existing validated knowledge workflow.")
                        Dim edits = Changes(request, Editable(request.Category))
                        itemId = Guid.NewGuid().ToString("N")
                        item = New JObject(New JProperty("Id", itemId))
                        If request.Category = "memories" Then
                            item("Scope") = "profile" : item("Kind") = "instruction" : item("Importance") = "normal"
                        ElseIf request.Category <> "example_reports" Then
                            item("Source") = "manual" : item("IsEnabled") = True
                        End If
                        If request.Category = "schema_vocabulary" OrElse request.Category = "memories" Then item("CreatedAtUtc") = DateTime.UtcNow.ToString("O")
                        For Each prop In edits.Properties()
                            item(prop.Name) = prop.Value.DeepClone()
                        Next
                        entries.Add(item)
                    Else
                        ' SingleOrDefault throws if two owned entries share the same Id.
                        item = entries.OfType(Of JObject)().SingleOrDefault(Function(value) CStr(value("Id")) = itemId)
                        ' A bare ID is handled as copy-on-write. Deleting a Bridgit entry is
                        ' refused, and an owned entry already using the ID is treated as
                        ' ambiguous. Otherwise the native entry is deep-cloned into the owned
                        ' collection and the edit is applied to the copy. Adding that copy alone
                        ' changes the owned JSON, so it is saved even when the edits repeat
                        ' existing values.
                        If Not form Then
                            If operation = "delete" Then Throw New ModelContextProtocol.McpException("This entry belongs to Bridgit. MCP deletion accepts only an MCP-owned entry.")
                            If item IsNot Nothing Then Throw New ModelContextProtocol.McpException("An MCP record already uses this ID. Review both sources and select the MCP entry explicitly.")
                            Dim nativeItem = Collection(current.NativeDocument, request.Category).OfType(Of JObject)().SingleOrDefault(Function(value) CStr(value("Id")) = itemId)
                            If nativeItem IsNot Nothing Then
                                item = DirectCast(nativeItem.DeepClone(), JObject)
                                entries.Add(item)
                            End If
                        End If
                        If item Is Nothing Then _
                            Throw New ModelContextProtocol.McpException("The exact knowledge entry ID is missing. Read the current category and select an entry.")
                        ' Only memories whose Scope is absent, empty or "profile" can be changed;
                        ' any other scope is refused.
                        If request.Category = "memories" AndAlso Not {"", "profile"}.Contains(If(CStr(item("Scope")), "")) Then
                            Throw New ModelContextProtocol.McpException("Only profile memories can be managed through this MCP grant.")
                        End If
                        Select Case operation
                            Case "update"
                                Dim edits = Changes(request, Editable(request.Category))
                                ' A join rule that already has SQL text must have that
                                ' JoinStatement supplied again whenever an endpoint or the join
                                ' type is edited.
                                If request.Category = "join_rules" AndAlso HasText(item("JoinStatement")) AndAlso edits.Property("JoinStatement") Is Nothing AndAlso
                                    {"FromTable", "FromColumn", "ToTable", "ToColumn", "JoinType"}.Any(Function(name) edits.Property(name) IsNot Nothing) Then
                                    Throw New ModelContextProtocol.McpException("Changing join endpoints/type requires an explicit updated JoinStatement. Review the complete join instead of retaining stale saved SQL.")
                                End If
                                ' Changing SqlTemplate is refused only when the new value differs
                                ' and the example carries a native design.
                                If request.Category = "example_reports" AndAlso edits.Property("SqlTemplate") IsNot Nothing AndAlso Not JToken.DeepEquals(edits("SqlTemplate"), item("SqlTemplate")) AndAlso HasNativeDesign(item) Then
                                    Throw New ModelContextProtocol.McpException("This example contains a native layout, parameter, filter or expression definition. Edit its SQL through Knowledge Center to preserve the complete design contract.")
                                End If
                                For Each prop In edits.Properties()
                                    item(prop.Name) = prop.Value.DeepClone()
                                Next
                            Case "delete"
                                ' Searches the whole owned document for any RelatedEntryId
                                ' property equal to the item ID, and refuses the delete if one is
                                ' found.
                                If document.Descendants().OfType(Of JProperty)().Any(Function([property]) [property].Name = "RelatedEntryId" AndAlso CStr([property].Value) = itemId) Then
                                    Throw New ModelContextProtocol.McpException("Another MCP Knowledge record references this entry. Deleting it would leave a broken reference.")
                                End If
                                item.Remove()
                            Case "enable"
                                SetEnabled(item, request.Category, request.Enabled)
                        End Select
                    End If
                    ' Validation runs on the merged entry, not on the raw changes, so fields
                    ' already stored count toward the required ones.
                    If operation = "create" OrElse operation = "update" Then
                        ValidateEntry(item, request.Category, operation = "create")
                        RejectNativeCollision(entries, item, request.Category)
                    End If
                End If
                ' When the compact JSON is unchanged, nothing is written and the caller's
                ' revisions are returned as they were.
                If String.Equals(beforeProfileJson, document.ToString(Newtonsoft.Json.Formatting.None), StringComparison.Ordinal) Then
                    Return New With {.saved = False, .changed = False, .entry_id = "mcp:" & itemId, .knowledge_source = "mcp",
                                     .expected_revision = beforeRevision, .snapshot_revision = beforeRevision,
                                     .bridgit_revision = current.NativeRevision, .mcp_revision = current.OwnedRevision}
                End If
                Dim latest = SaveOwnedKnowledge(request.ConnectionId, current, verify, token)
                ' The entry ID is always reported with the "mcp:" prefix, because after any write
                ' the entry lives in the owned store.
                Return New With {.saved = True, .changed = True, .connection_id = request.ConnectionId, .category = request.Category,
                                 .entry_id = "mcp:" & itemId, .knowledge_source = "mcp", .bridgit_revision = current.NativeRevision, .mcp_revision = latest.OwnedRevision,
                                 .expected_revision = latest.Revision, .snapshot_revision = latest.Revision, .previous_revision = beforeRevision,
                                 .backup_available = ownedKnowledgeExisted, .retrieval_index_refresh_required = True, .retrieval_notice = IndexNotice,
                                 .sql_executed = False, .model_called = False}
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The new owned revision is the hash of the indented UTF-8 bytes, written without a byte-order
    ''' mark. The native document and native revision are carried over unchanged.
    ''' </summary>
    Private Function SaveOwnedKnowledge(ByVal connectionId As String, ByVal sources As VdmMcpKnowledgeSources,
                                                  ByVal verify As Action, ByVal token As Threading.CancellationToken) As VdmMcpKnowledgeSources
        Dim ownedJson = sources.OwnedDocument.ToString(Newtonsoft.Json.Formatting.Indented)
        Dim ownedBytes = New UTF8Encoding(False).GetBytes(ownedJson)
        If ownedBytes.Length > MaxBytes Then _
            Throw New ModelContextProtocol.McpException("The knowledge profile exceeds the supported size.")
        Dim latest = New VdmMcpKnowledgeSources(sources.NativeDocument, sources.OwnedDocument, sources.NativeRevision, Hash(ownedBytes))
        Dim latestSnapshot = VdmMcpKnowledgeSnapshot.FromSources(latest)
        Dim ownedPath = ResolveOwnedPath(connectionId)
        ' The owned path and its ".bak" sibling are checked before the directory is created, and
        ' the owned path is checked again afterwards.
        CheckPaths(ownedPath)
        CheckPaths(ownedPath & ".bak")
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(ownedPath))
        CheckPaths(ownedPath)
        ' Cancellation, verify and the persistence mode are checked one last time, immediately
        ' before anything is written to disk.
        token.ThrowIfCancellationRequested()
        verify()
        If ConnectionKnowledgePersistenceScope.Mode <> KnowledgePersistenceMode.ReadWrite Then _
            Throw New ModelContextProtocol.McpException("Knowledge persistence mode changed; nothing was saved.")
        ' When owned knowledge was loaded but no file exists at the resolved path,
        ' MigrateOwnedKnowledge runs before the write.
        If sources.OwnedRevision <> "missing" AndAlso Not IO.File.Exists(ownedPath) Then _
            MigrateOwnedKnowledge(configuration.KnowledgeRoot, connectionId)

        ConnectionKnowledgeProfilePersistence.WriteAtomic(ownedPath, ownedJson)
        ' The cache is replaced with a snapshot of the saved sources, so later reads see the new
        ' revision without capturing again.
        snapshots(connectionId) = latestSnapshot
        Return latest
    End Function

    ''' <summary>
    ''' Parses the caller's changes and accepts only listed field names and limited value types. The
    ''' raw JSON length is capped by MaxDiscoverySqlLength, and an empty object {} is rejected.
    ''' </summary>
    Private Shared Function Changes(ByVal request As VdmMcpKnowledgeRequest, ByVal allowed As String()) As JObject
        If request.Changes.ValueKind <> JsonValueKind.Object OrElse request.Changes.GetRawText().Length > MaxDiscoverySqlLength Then
            Throw New ModelContextProtocol.McpException("Supply a bounded changes object using fields returned by get_knowledge_capabilities.")
        End If
        Dim result = Parse(Encoding.UTF8.GetBytes(request.Changes.GetRawText()))
        If Not result.HasValues Then Throw New ModelContextProtocol.McpException("Supply at least one editable field.")
        For Each prop In result.Properties()
            If Not allowed.Contains(prop.Name) Then Throw New ModelContextProtocol.McpException("Unsupported or protected knowledge field: " & prop.Name)
            ' IsPreferred must be a JSON boolean. Variants and SearchPhrases must be arrays of at
            ' most 100 strings of up to 1000 characters each. Any other field must be a string of
            ' at most 48000 characters with no NUL; for example, {"Content": 5} is rejected
            ' because 5 is a number.
            If prop.Name = "IsPreferred" Then
                If prop.Value.Type <> JTokenType.Boolean Then Throw New ModelContextProtocol.McpException("IsPreferred must be boolean.")
            ElseIf prop.Name = "Variants" OrElse prop.Name = "SearchPhrases" Then
                Dim phrases = TryCast(prop.Value, JArray)
                If phrases Is Nothing OrElse phrases.Count > 100 OrElse phrases.Any(Function(element) element.Type <> JTokenType.String OrElse element.ToString().Length > 1000) Then
                    Throw New ModelContextProtocol.McpException("Use at most 100 text phrases, each up to 1000 characters.")
                End If
            ElseIf prop.Value.Type <> JTokenType.String OrElse prop.Value.ToString().Length > 48000 OrElse prop.Value.ToString().Contains(ChrW(0)) Then
                Throw New ModelContextProtocol.McpException("Editable knowledge text must be a string up to 48000 characters without null characters.")
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Fills a missing JoinType or vocabulary Scope with its default, then checks values against
    ''' fixed lists with exact, case-sensitive matching. Because it also runs on updates, a default
    ''' is filled in on older entries that lack the field.
    ''' </summary>
    Private Shared Sub ValidateEntry(ByVal item As JObject, ByVal category As String, ByVal creating As Boolean)
        Dim required = RequiredFields(category, creating)
        Select Case category
            Case "join_rules"
                If item("JoinType") Is Nothing Then item("JoinType") = "INNER JOIN"
                If Not {"INNER JOIN", "LEFT JOIN", "RIGHT JOIN", "FULL JOIN"}.Contains(CStr(item("JoinType"))) Then Throw New ModelContextProtocol.McpException("Use a native join type: INNER JOIN, LEFT JOIN, RIGHT JOIN or FULL JOIN.")
            Case "schema_vocabulary"
                If item("Scope") Is Nothing Then item("Scope") = "any"
                If Not {"any", "table", "column", "field", "relationship"}.Contains(CStr(item("Scope"))) Then Throw New ModelContextProtocol.McpException("Unsupported vocabulary scope.")
            Case "memories"
                ' Kind and Importance must both be in their lists. A memory missing either field
                ' fails this check.
                If Not {"identity", "output", "instruction", "preference", "schema_hint", "term_mapping", "note"}.Contains(CStr(item("Kind"))) OrElse Not {"high", "normal", "low"}.Contains(CStr(item("Importance"))) Then Throw New ModelContextProtocol.McpException("Use a supported native memory kind and importance.")
        End Select
        ' The error message names every required field, not only the ones that are empty.
        If required.Any(Function(field) Not HasText(item(field))) Then Throw New ModelContextProtocol.McpException("Missing required knowledge fields: " & String.Join(", ", required))
    End Sub

End Class
