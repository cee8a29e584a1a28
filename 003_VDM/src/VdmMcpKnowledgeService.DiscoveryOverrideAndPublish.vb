' Saves discovery SQL into a connection's Bridgit profile and publishes reviewed MCP Knowledge
' entries into that profile. Both write paths first take the Bridgit profile lock and then the
' owned profile lock. They check access and cancellation, compare the caller's expected revision
' with the stored one, and change the document in memory. They then size-check the serialized JSON
' and replace the file with WriteAtomic, which gives a new revision equal to Hash of the written
' bytes. Option Compare Text makes every = and <> on strings in this file case-insensitive,
' including revision and Id matches.
Option Compare Text

Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports ModelContextProtocol

Partial Friend NotInheritable Class VdmMcpKnowledgeService

    ' Saves the current connection's schema discovery SQL and its join discovery
    ' query in the Bridgit profile, or withdraws a legacy MCP override. Existing
    ' schema discovery SQL is replaced only when a test showed it failing: the
    ' saved query must match the hash of the failing query that was tested. An
    ' existing join discovery query is replaced only together with failing schema SQL.
    Friend Function SaveDiscoveryOverride(
            connectionId As String,
            schemaSql As String,
            joinSql As String,
            expectedRevision As String,
            failingSchemaHash As String,
            verify As Action,
            token As Threading.CancellationToken) As Object
        ' The gate serializes discovery saves within this instance. Cancellation, verify and the
        ' access checks run here and again once both file locks are held, so they reflect the
        ' moment of writing rather than the moment of entry.
        SyncLock gate
            token.ThrowIfCancellationRequested()
            verify()
            If configuration.KnowledgeAccess <> VdmMcpKnowledgeAccess.Manage Then _
                Throw New McpException("Knowledge Manage access is required to save discovery SQL.")
            If ConnectionKnowledgePersistenceScope.Mode <> KnowledgePersistenceMode.ReadWrite _
            Then Throw New McpException("Knowledge writes are unavailable in a session overlay.")
            Dim bridgitPath = ResolvePath(connectionId)
            Dim ownedPath = ResolveOwnedPath(connectionId)
            ' Publish takes the same two locks in the same order, Bridgit profile first and then
            ' the owned profile.
            Using ConnectionKnowledgeProfilePersistence.Acquire(bridgitPath)
                Using ConnectionKnowledgeProfilePersistence.Acquire(ownedPath)
                    token.ThrowIfCancellationRequested()
                    verify()
                    CheckPaths(bridgitPath)
                    CheckPaths(ownedPath)

                    Dim loaded = LoadCombined(connectionId)
                    Dim expected = loaded.Revision
                    ' A blank revision is rejected outright. Under Option Compare Text a revision
                    ' that differs only in letter case still matches.
                    If String.IsNullOrWhiteSpace(expectedRevision) OrElse expectedRevision <> expected _
                    Then Throw New McpException("Knowledge changed or expected_revision is missing. Call get_schema_discovery_settings for " &
                                                "the current expected_revision; nothing was saved.")
                    Dim document = loaded.NativeDocument
                    If HasText(document("ConnectionName")) AndAlso
                       Not String.Equals(CStr(document("ConnectionName")), connectionId, StringComparison.OrdinalIgnoreCase) _
                    Then Throw New McpException("The saved profile name does not match this approved connection. Use Knowledge Center to resolve the profile mapping.")
                    ' The missing name is filled in before beforeDocument is captured, so it never
                    ' counts as a change on its own. It is written only together with a real SQL
                    ' change.
                    If Not HasText(document("ConnectionName")) Then _
                        document("ConnectionName") = connectionId

                    ' Normalized value equality decides a no-op across CRLF/LF,
                    ' surrounding whitespace, and absence versus whitespace.
                    Dim removal = String.IsNullOrWhiteSpace(schemaSql) AndAlso
                                  String.IsNullOrWhiteSpace(joinSql)
                    ' DiscoveryText yields "" for an absent or non-string field, so the length and
                    ' equality tests below treat both as no saved query.
                    Dim oldSchemaSql = NormalizeDiscoverySql(DiscoveryText(document, DiscoverySchemaField))
                    Dim oldJoinSql = NormalizeDiscoverySql(DiscoveryText(document, DiscoveryJoinField))
                    Dim newSchemaSql = NormalizeDiscoverySql(schemaSql)
                    Dim newJoinSql = NormalizeDiscoverySql(joinSql)
                    ' Replacing needs an existing query that differs after normalization. For
                    ' example, "SELECT 1" saved and "SELECT 2" sent counts as a replacement. A
                    ' blank schemaSql sent with a non-blank joinSql also differs from any saved
                    ' query and so counts as one.
                    Dim replacesFailingSchema = Not removal AndAlso oldSchemaSql.Length > 0 AndAlso
                                                Not String.Equals(oldSchemaSql, newSchemaSql, StringComparison.Ordinal)
                    ' The hash is taken over the normalized saved text. A test of the same query
                    ' with other line breaks or surrounding spaces still matches, but any edit to
                    ' the saved query since the test does not.
                    If replacesFailingSchema AndAlso
                       Not String.Equals(DiscoveryQueryHash(oldSchemaSql), failingSchemaHash, StringComparison.Ordinal) _
                    Then Throw New McpException("Bridgit already has discovery SQL for this connection and the test did not show it failing. " &
                                                "MCP replaces only a failing discovery query, so nothing was saved. If the saved query " &
                                                "changed since the test, test again; to change a working query, use Edit Knowledge > Schema Discovery.")
                    ' A join query may be added when none is saved, or omitted so the saved one
                    ' stays. A different join query is accepted only when the schema query is
                    ' being replaced in the same call.
                    If Not removal AndAlso newJoinSql.Length > 0 AndAlso oldJoinSql.Length > 0 AndAlso
                       Not String.Equals(oldJoinSql, newJoinSql, StringComparison.Ordinal) AndAlso
                       Not replacesFailingSchema _
                    Then Throw New McpException("Bridgit already has a join discovery query. MCP replaces it only together with a failing " &
                                                "schema discovery query, so nothing was saved. Omit join_sql to keep it, or change it in Edit Knowledge.")

                    ' Reject a schema replacement that would exceed the profile
                    ' size limit before writing any portion of it.
                    Dim beforeDocument = document.ToString(Newtonsoft.Json.Formatting.None)
                    ' A removal leaves the native document untouched. Bridgit's own discovery SQL
                    ' is never cleared here, and only the owned override fields are dropped
                    ' further below.
                    If Not removal Then
                        SetDiscoveryText(document, DiscoverySchemaField, newSchemaSql)
                        If newJoinSql.Length > 0 Then SetDiscoveryText(document, DiscoveryJoinField, newJoinSql)
                    End If
                    ' Comparing compact serializations detects real edits. Resending the saved SQL
                    ' with CRLF versus LF normalizes to identical text, so nativeChanged stays
                    ' False.
                    Dim nativeChanged = Not String.Equals(beforeDocument,
                                        document.ToString(Newtonsoft.Json.Formatting.None), StringComparison.Ordinal)

                    Dim owned = loaded.OwnedDocument
                    ' Any discovery field still present in the owned profile is a legacy override
                    ' to remove, whatever its value.
                    Dim ownedChanged = owned.Property(DiscoverySchemaField) IsNot Nothing OrElse
                                       owned.Property(DiscoveryJoinField) IsNot Nothing
                    ' Nothing to do, so the caller's revision is returned unchanged and can be
                    ' reused.
                    If Not nativeChanged AndAlso Not ownedChanged _
                    Then Return New With {
                        .saved = False, .changed = False, .cleared = removal,
                        .connection_id = connectionId, .expected_revision = expected,
                        .saved_to = "bridgit_profile", .sql_executed = False}

                    ' The loaded native revision stays current unless a write below replaces it.
                    Dim canonicalRevision = loaded.NativeRevision
                    If nativeChanged Then
                        Dim json = document.ToString(Newtonsoft.Json.Formatting.Indented)
                        Dim bytes = New UTF8Encoding(False).GetBytes(json)
                        If bytes.Length > MaxBytes _
                        Then Throw New McpException("The resulting Knowledge profile exceeds the supported size; nothing was saved.")
                        ' The snapshot is built from the candidate document before anything is
                        ' written. Its return value is discarded, so the call matters only for its
                        ' effect or exception.
                        VdmMcpKnowledgeSnapshot.FromDocument(document, Hash(bytes))
                        CheckPaths(bridgitPath & ".bak")
                        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(bridgitPath))
                        ' This is the last cancellation and access check before the file is
                        ' replaced.
                        token.ThrowIfCancellationRequested()
                        verify()
                        ConnectionKnowledgeProfilePersistence.WriteAtomic(bridgitPath, json)
                        ' The new revision is the hash of exactly the bytes that were size-checked
                        ' and written.
                        canonicalRevision = Hash(bytes)
                    End If
                    Dim revision = VdmMcpKnowledgeSources.CombinedRevision(
                        canonicalRevision, loaded.OwnedRevision)
                    ' The owned cleanup runs after the native write. It receives the updated
                    ' native document and its new revision, and its combined revision replaces the
                    ' one computed just above.
                    If ownedChanged Then
                        owned.Remove(DiscoverySchemaField)
                        owned.Remove(DiscoveryJoinField)
                        revision = SaveOwnedKnowledge(
                            connectionId, New VdmMcpKnowledgeSources(document, owned, canonicalRevision, loaded.OwnedRevision),
                            verify, token).Revision
                    End If
                    ' replaced_join_sql repeats the join-replacement condition. join_sql_kept
                    ' reports an omitted join query with a saved one left in place. The backup
                    ' name is reported only when a .bak file exists beside the profile after a
                    ' native write.
                    Return New With {
                        .saved = True,
                        .changed = nativeChanged OrElse ownedChanged,
                        .cleared = removal,
                        .connection_id = connectionId,
                        .saved_to = If(removal, "mcp_override_removed", "bridgit_profile"),
                        .visible_in = If(removal, Nothing, "Edit Knowledge > Schema Discovery"),
                        .replaced_failing_schema_sql = replacesFailingSchema,
                        .replaced_join_sql = replacesFailingSchema AndAlso newJoinSql.Length > 0 AndAlso oldJoinSql.Length > 0 AndAlso
                                             Not String.Equals(oldJoinSql, newJoinSql, StringComparison.Ordinal),
                        .join_sql_kept = Not removal AndAlso newJoinSql.Length = 0 AndAlso oldJoinSql.Length > 0,
                        .bridgit_discovery_sql_unchanged = Not nativeChanged,
                        .previous_profile_backup = If(nativeChanged AndAlso IO.File.Exists(bridgitPath & ".bak"),
                                                      IO.Path.GetFileName(bridgitPath) & ".bak", Nothing),
                        .legacy_mcp_override_removed = ownedChanged,
                        .expected_revision = revision,
                        .previous_revision = expected,
                        .sql_executed = False,
                        .next_step = If(removal,
                            "Run refresh_schema; it uses Bridgit's discovery SQL, VDM's built-in discovery or driver metadata.",
                            "Run refresh_schema to capture the schema with the saved discovery query. Bridgit uses the same query; " &
                            "its own schema index updates on its next Refresh Schema.")}
                End Using
            End Using
        End SyncLock
    End Function

    ' Comparison and audit identity for a discovery field. Case remains significant
    ' (SQL object names may be case sensitive); the line-break forms and surrounding
    ' whitespace that carry no meaning do not, so an equivalent write is recognized as a no-op.
    Friend Shared Function DiscoveryQueryHash(sql As String) As String
        ' The text is normalized before hashing, so equivalent texts produce the same hex
        ' identity.
        Return Net48.ToHexString(Net48.HashData(Encoding.UTF8.GetBytes(NormalizeDiscoverySql(sql))))
    End Function

    Friend Shared Function NormalizeDiscoverySql(sql As String) As String
        ' CRLF is collapsed first so that a CRLF is not turned into two breaks. For example, "a" &
        ' vbCr & "b" & vbLf becomes "a" & vbCrLf & "b" & vbCrLf, and the trailing break is then
        ' trimmed. Nothing becomes "".
        Return (If(sql, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, vbCrLf)).Trim()
    End Function

    Private Shared Function DiscoveryText(document As JObject,
            name As String) As String
        Dim value = document(name)
        ' Only JSON string tokens count. Numbers, nulls and missing fields read as "", and the
        ' value is trimmed but not line-normalized here.
        Return If(value IsNot Nothing AndAlso value.Type = JTokenType.String,
                  CStr(value).Trim(), "")
    End Function

    Private Shared Sub SetDiscoveryText(document As JObject, name As String,
            value As String)
        ' A blank value deletes the property instead of storing an empty string. A blank schema in
        ' a non-removal save therefore removes Bridgit's schema query.
        If String.IsNullOrWhiteSpace(value) Then
            document.Remove(name)
        Else
            document(name) = value.Trim()
        End If
    End Sub

    ''' <summary>
    ''' Copies one reviewed MCP entry into the Bridgit profile. The owned profile is only read and
    ''' is never written. The Bridgit file is rewritten only when the entry actually changes it.
    ''' </summary>
    Private Function Publish(request As VdmMcpKnowledgeRequest, verify As Action, token As Threading.CancellationToken) As Object
        Dim bridgitPath = ResolvePath(request.ConnectionId), ownedPath = ResolveOwnedPath(request.ConnectionId)
        ' Accept the MCP read/write identifier for hand-off convenience, while storing native Bridgit identifiers.
        Dim id = If(request.EntryId, "")
        ' The "mcp:" prefix is stripped with an ordinal, case-sensitive test, so a differently
        ' cased prefix is kept as part of the id.
        If id.StartsWith("mcp:", StringComparison.Ordinal) Then id = id.Substring(4)
        If String.IsNullOrWhiteSpace(id) OrElse String.IsNullOrWhiteSpace(request.ExpectedBridgitRevision) _
        Then Throw New McpException("Select an MCP entry and supply both reviewed store revisions.")
        Using ConnectionKnowledgeProfilePersistence.Acquire(bridgitPath)
            Using ConnectionKnowledgeProfilePersistence.Acquire(ownedPath)
                ' The access check runs only after both locks are held, and again just before the
                ' write.
                CheckPublishAccess(verify, token)
                Dim ownedRead = ReadKnowledgeSource(ownedPath, request.ConnectionId, False)
                Dim bridgitRead = ReadKnowledgeSource(bridgitPath, request.ConnectionId, False)
                Dim owned = ownedRead.Item1, native = bridgitRead.Item1
                Dim ownedRevision = ownedRead.Item2, bridgitRevision = bridgitRead.Item2
                ' A "missing" owned revision is rejected even if the caller echoed it back, so an
                ' absent MCP store can never be published from.
                If ownedRevision = "missing" OrElse ownedRevision <> request.ExpectedRevision _
                Then Throw New McpException("Knowledge changed or a revision is missing. Refresh both sources and review this entry again.")
                ' Both snapshots are built from the documents as read. Their results are
                ' discarded, so the calls matter only for their effect or exception.
                VdmMcpKnowledgeSnapshot.FromDocument(owned, ownedRevision)
                VdmMcpKnowledgeSnapshot.FromDocument(native, bridgitRevision)

                ' The category is matched case-insensitively here. Any other category goes to
                ' PublishRecord, which checks it against Collections.
                Dim published = If(request.Category = "instructions",
                    PublishInstruction(owned, native, id, request.ReplaceExisting),
                    PublishRecord(owned, native, request.Category, id, request.ReplaceExisting))
                Dim bridgitResultRevision = bridgitRevision
                If published Then
                    ' The Bridgit revision is checked only when something would be written. A
                    ' no-op publish succeeds even if Bridgit changed since review. The in-memory
                    ' edits made above are dropped when this throws.
                    If bridgitRevision <> request.ExpectedBridgitRevision _
                    Then Throw New McpException("Bridgit Knowledge changed. Refresh both sources and review the destination again.")
                    Dim json = native.ToString(Newtonsoft.Json.Formatting.Indented)
                    Dim bytes = New UTF8Encoding(False).GetBytes(json)
                    If bytes.Length > MaxBytes _
                    Then Throw New McpException("The resulting Bridgit Knowledge profile exceeds the supported size.")
                    ' The revision is taken from the exact serialized bytes before the snapshot
                    ' and write, and is the one returned.
                    bridgitResultRevision = Hash(bytes)
                    VdmMcpKnowledgeSnapshot.FromDocument(native, bridgitResultRevision)
                    ' The paths are checked before creating the directory and again afterwards,
                    ' just before writing.
                    CheckPaths(bridgitPath)
                    CheckPaths(bridgitPath & ".bak")
                    IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(bridgitPath))
                    CheckPaths(bridgitPath)
                    CheckPublishAccess(verify, token)
                    ConnectionKnowledgeProfilePersistence.WriteAtomic(bridgitPath, json)
                End If
                ' bridgit_revision equals previous_bridgit_revision when nothing was published.
                Return New With {
                    .saved = published, .changed = published,
                    .connection_id = request.ConnectionId, .category = request.Category,
                    .entry_id = id, .source = "mcp", .destination = "bridgit",
                    .mcp_revision = ownedRevision, .bridgit_revision = bridgitResultRevision,
                    .previous_bridgit_revision = bridgitRevision, .embeddings_written = False,
                    .model_called = False,
                    .retrieval_notice = "Existing Bridgit validation and retrieval indexes were not refreshed. Published validation evidence remains historical."}
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Checks cancellation, runs the caller's verify, then requires Manage access and a ReadWrite
    ''' persistence scope. Publish calls it twice, the second time right before writing.
    ''' </summary>
    Private Sub CheckPublishAccess(verify As Action, token As Threading.CancellationToken)
        token.ThrowIfCancellationRequested()
        verify()
        If configuration.KnowledgeAccess <> VdmMcpKnowledgeAccess.Manage OrElse
           ConnectionKnowledgePersistenceScope.Mode <> KnowledgePersistenceMode.ReadWrite _
        Then Throw New McpException("Publishing to Bridgit requires Knowledge Manage and a writable Knowledge session.")
    End Sub

    ''' <summary>
    ''' Returns False when Bridgit already holds the same value and True after copying. An existing
    ''' non-empty instruction is replaced only when replace is set.
    ''' </summary>
    Private Shared Function PublishInstruction(owned As JObject, native As JObject, id As String, replace As Boolean) As Boolean
        ' Array Contains compares ordinally, so the id must match one of the two names in exact
        ' case.
        If Not {"AgentInstructions", "SchemaDiscoveryInstructions"}.Contains(id) _
          OrElse owned(id) Is Nothing OrElse owned(id).Type <> JTokenType.String _
        Then Throw New McpException("Select an existing MCP AgentInstructions or SchemaDiscoveryInstructions entry.")
        Dim current = native(id)
        ' ReportBuilderPrompt stands in for a missing AgentInstructions. If it holds "X" and the
        ' MCP value is "X", the method returns False and nothing is written, even though
        ' AgentInstructions itself is absent.
        If id = "AgentInstructions" AndAlso Not HasText(current) AndAlso HasText(native("ReportBuilderPrompt")) _
        Then current = native("ReportBuilderPrompt")
        If JToken.DeepEquals(owned(id), current) Then Return False
        If HasText(current) AndAlso Not replace _
        Then Throw New McpException("Bridgit already has this instruction. Review it and explicitly request replacement before publishing.")
        native(id) = owned(id).DeepClone()
        If id = "AgentInstructions" Then
            ' Bridgit synchronizes report helper instructions and native prompt with
            ' this runtime value; retain that standard native effect during publication.
            native("ReportBuilderPrompt") = owned(id).DeepClone()
            ' The update time is written in UTC with the round-trip "O" format, and only when
            ' AgentInstructions is published.
            native("ReportBuilderPromptUpdatedOn") = DateTime.UtcNow.ToString("O")
        End If
        Return True
    End Function

    ''' <summary>
    ''' Merges or adds one record by Id. It returns False when the existing Bridgit record already
    ''' matches, and throws for any rule that blocks publication.
    ''' </summary>
    Private Shared Function PublishRecord(owned As JObject, native As JObject, category As String, id As String, replace As Boolean) As Boolean
        If Not Collections.ContainsKey(If(category, "")) _
        Then Throw New McpException("Select one publishable Knowledge category.")
        ' Id matching uses VB = and so ignores case. SingleOrDefault throws
        ' InvalidOperationException when two records share the id.
        Dim ownedItem = Collection(owned, category).OfType(Of JObject)().
            SingleOrDefault(Function([record]) [record]("Id")?.Value(Of String)() = id)
        If ownedItem Is Nothing Then Throw New McpException("The selected entry does not exist in this connection's MCP Knowledge.")
        ' A missing or null Scope becomes "" and counts as connection-scoped. Only "" and
        ' "profile" in exact case pass.
        If category = "memories" AndAlso Not {"", "profile"}.Contains(CStr(ownedItem("Scope")) & "") _
        Then Throw New McpException("Only connection-scoped memories may be published.")
        Dim target = Collection(native, category)
        Dim nativeItem = target.OfType(Of JObject)().SingleOrDefault(Function([record]) [record]("Id")?.Value(Of String)() = id)
        If nativeItem IsNot Nothing Then
            If category = "memories" AndAlso Not {"", "profile"}.Contains(CStr(nativeItem("Scope")) & "") _
            Then Throw New McpException("Publishing cannot modify a global memory.")
            ' Only properties present on the MCP entry are compared. A property present only on
            ' the Bridgit record never counts as a difference and is left as it is.
            Dim differences = ownedItem.Properties().Where(Function(p) Not JToken.DeepEquals(p.Value, nativeItem(p.Name))).ToArray()
            If differences.Length = 0 Then Return False
            If Not replace Then Throw New McpException("Bridgit already contains this ID. Review both entries and explicitly request replacement.")
            ' Collections maps each category to names that may not be replaced on an existing
            ' record. Any difference in one of them blocks the whole publish.
            If differences.Any(Function(p) Collections(category).Contains(p.Name)) _
            Then Throw New McpException("These entries differ in protected state, design, provenance or validation. Publishing cannot replace those fields.")
            ' For example, changing ToColumn on a rule whose Bridgit copy has a JoinStatement also
            ' requires a differing JoinStatement in the same publish.
            If category = "join_rules" AndAlso HasText(nativeItem("JoinStatement")) _
            AndAlso differences.Any(Function(p) {"FromTable", "FromColumn", "ToTable", "ToColumn", "JoinType"}.Contains(p.Name)) _
            AndAlso Not differences.Any(Function(p) p.Name = "JoinStatement") _
            Then Throw New McpException("Publishing changed join endpoints requires the corresponding updated join statement.")
            If category = "example_reports" AndAlso differences.Any(Function(p) p.Name = "SqlTemplate") _
            AndAlso HasNativeDesign(nativeItem) _
            Then Throw New McpException("This native example has a design or parameters. Its SQL cannot be replaced independently.")
            ' Only the differing values are copied, as deep clones, so the Bridgit record keeps
            ' its other properties.
            For Each difference In differences
                nativeItem(difference.Name) = difference.Value.DeepClone()
            Next
        Else
            ' A new entry is cloned whole and added before the evidence checks, so target already
            ' contains it when they compare counts.
            nativeItem = CType(ownedItem.DeepClone(), JObject)
            target.Add(nativeItem)
            ValidatePublishedEvidence(owned, native, nativeItem, category, target)
        End If
        ' The final checks run on the merged or added record against the whole target collection.
        ValidateEntry(nativeItem, category, False)
        RejectNativeCollision(target, nativeItem, category)
        Return True
    End Function

    ''' <summary>
    ''' Evidence is checked only for new successful_queries and repair_lessons entries. Other
    ''' categories pass through unchanged.
    ''' </summary>
    Private Shared Sub ValidatePublishedEvidence(owned As JObject, native As JObject, item As JObject, category As String, target As JArray)
        If category = "successful_queries" OrElse category = "repair_lessons" Then
            If CStr(item("ValidationSource")) <> VoteSource OrElse Not HasText(item("ProviderKind")) _
            Then Throw New McpException("This MCP entry lacks execution and approval evidence for publication.")
            ' candidate holds clones of every record except the new one, matched by reference, so
            ' the upsert cannot touch the live collection.
            Dim candidate = New JArray(target.OfType(Of JObject)().
                Where(Function(record) record IsNot item).
                Select(Function([record]) [record].DeepClone()))
            If category = "successful_queries" Then
                Dim query = item.ToObject(Of KnowledgeSuccessfulQuery)()
                ' At least one validation event needs a real timestamp and at least one result
                ' row. A history whose runs all returned zero rows is rejected.
                If Not HasText(item("Sql")) OrElse query.ValidationHistory Is Nothing _
                OrElse Not query.ValidationHistory.Any(Function(validationEvent) validationEvent IsNot Nothing AndAlso validationEvent.ValidatedAtUtc > Date.MinValue _
                                                       AndAlso validationEvent.ResultRowCount > 0) _
                Then Throw New McpException("Publishing a successful query requires its matching nonempty validation history.")
                ' A lineage or promoted-report reference must already be published unchanged. A
                ' blank reference is allowed.
                RequirePublishedReference(owned, native, "repair_lessons", query.RepairLineage)
                RequirePublishedReference(owned, native, "example_reports", query.PromotedExampleReportId)
                Dim queries = candidate.ToObject(Of List(Of KnowledgeSuccessfulQuery))()
                ConnectionKnowledgeStore.UpsertSuccessfulQuery(queries, query)
                ' target holds N+1 records and candidate holds N. An upsert that appends gives N+1
                ' and passes. One that merges into an existing match leaves N and is rejected as a
                ' duplicate.
                If queries.Count <> target.Count _
                Then Throw New McpException("Bridgit already contains matching successful-query evidence under another ID.")
            Else
                Dim lesson = item.ToObject(Of KnowledgeRepairLesson)()
                ' The lesson's ConnectionName must equal the owned profile's ConnectionName,
                ' ignoring case. A zero or negative row count fails.
                If Not HasText(item("FailedSql")) OrElse Not HasText(item("CorrectedSql")) OrElse
                   Not HasText(item("SchemaFingerprint")) OrElse Not lesson.ValidatedAtUtc.HasValue OrElse
                   lesson.ValidationResultRowCount <= 0 OrElse
                   Not String.Equals(lesson.ConnectionName, CStr(owned("ConnectionName")),
                                     StringComparison.OrdinalIgnoreCase) _
                Then Throw New McpException("The repair is missing validated evidence for this connection.")
                ' This uses the same count test as for successful queries. A merge into an
                ' existing lesson leaves one fewer record than target.
                Dim lessons = candidate.ToObject(Of List(Of KnowledgeRepairLesson))()
                ConnectionKnowledgeStore.UpsertRepairLesson(lessons, lesson)
                If lessons.Count <> target.Count _
                Then Throw New McpException("Bridgit already contains matching repair evidence under another ID.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Requires the referenced record to exist in both stores and be deep-equal, so referenced
    ''' entries must be published first and not edited afterwards.
    ''' </summary>
    Private Shared Sub RequirePublishedReference(owned As JObject, native As JObject, category As String, id As String)
        If String.IsNullOrWhiteSpace(id) Then Return
        Dim ownedItem = Collection(owned, category).OfType(Of JObject)().
            SingleOrDefault(Function([record]) [record]("Id")?.Value(Of String)() = id)
        Dim nativeItem = Collection(native, category).OfType(Of JObject)().
            SingleOrDefault(Function([record]) [record]("Id")?.Value(Of String)() = id)
        If ownedItem Is Nothing OrElse nativeItem Is Nothing OrElse
           Not JToken.DeepEquals(ownedItem, nativeItem) _
        Then Throw New McpException("This query references " & category & " entry " &
                                    id & ". Review and publish that entry separately first.")
    End Sub

End Class
