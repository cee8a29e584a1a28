' Reviews learning candidates, reports Knowledge Health and applies health actions, and refreshes
' stored knowledge from a discovered schema. Review and health actions change JSON records in the
' owned document that sources expose. RefreshFromSchema takes Gate and file locks only while it
' folds schema results into the owned profile and saves it, then runs the external index
' preparation with no locks held. Health changes need the schema_fingerprint that
' ReadKnowledgeHealth returned, and an issue that is still actionable. Option Compare Text makes
' every = and <> string comparison in the file case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Net.Security
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Threading
Imports ModelContextProtocol
Imports Newtonsoft.Json.Linq

Partial Friend NotInheritable Class VdmMcpKnowledgeService
    ' Person manage scope: mutable state is serialized by Gate, external I/O is released.
    Private ReadOnly preparations As New Dictionary(Of String, ExternalPreparation)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' RefreshFromSchema takes this lock before both persistence locks, so any other code that
    ''' nests these locks should take them in the same order.
    ''' </summary>
    Private ReadOnly gate As New Object()

    ''' <summary>
    ''' Item2 of the source tells whether the candidate is MCP-owned. For a Bridgit candidate, the
    ''' review is kept as a separate MCP record, and the native document is never changed.
    ''' </summary>
    Private Shared Function ReviewLearningCandidate(request As VdmMcpKnowledgeRequest, sources As VdmMcpKnowledgeSources) As Object
        Dim source = ReadKnowledgeRecord(sources, "LearningCandidates", request.EntryId)
        Dim candidate = source.Item1.ToObject(Of KnowledgeLearningCandidate)()
        Dim center = sources.OwnedDocument
        Dim records = GetCenterRecords(center, "LearningCandidates")
        ' An owned candidate keeps its id. For a Bridgit candidate the id is a hash of
        ' "bridgit-learning-candidate:" plus the candidate id, so the same input always yields the
        ' same id and a later review finds the earlier MCP record in the FindKnowledgeRecord
        ' lookup.
        Dim id = If(source.Item2, candidate.Id, Hash(Encoding.UTF8.GetBytes("bridgit-learning-candidate:" & candidate.Id)))
        Dim record = If(source.Item2, source.Item1, FindKnowledgeRecord(records, id))
        ' Only owned candidates can be deleted. Remove detaches the record from its array in the
        ' owned document.
        If request.ReviewAction = "delete" Then
            If Not source.Item2 Then Throw New McpException("Delete requires an MCP-owned candidate. Use dismiss to record a review of a Bridgit candidate in MCP.")
            record.Remove()
            Return New With {.entry_id = "mcp:" & id, .state = "deleted"}
        End If
        ' A decided candidate is final. Repeating the same action returns the stored result
        ' without changing anything, and any other action throws. The Contains check uses default
        ' string equality, so unlike the = comparisons it is case-sensitive.
        If record IsNot Nothing AndAlso ({"promoted", "dismissed"}).Contains(CStr(record("State"))) Then
            Dim state = CStr(record("State"))
            If (state = "promoted" AndAlso request.ReviewAction = "promote") OrElse (state = "dismissed" AndAlso request.ReviewAction = "dismiss") Then Return New With {.entry_id = "mcp:" & id, .state = state, .promotion_target_id = If(state = "promoted", "mcp:" & CStr(record("PromotionTargetId")), Nothing)}
            Throw New McpException("This candidate already has an MCP review decision.")
        End If
        ' A Bridgit candidate with no earlier review is deep-cloned here. The clone has no Parent,
        ' and the check further down relies on that to append it.
        record = If(record, CType(source.Item1.DeepClone(), JObject))
        Dim targetId As String = Nothing
        If request.ReviewAction = "promote" Then
            ' This check runs before anything is written, so a rejected promotion leaves every
            ' collection untouched.
            If Not CanPromoteCandidate(candidate) Then Throw New McpException("This candidate does not have actionable, nonempty validated evidence.")
            Dim kind = ConnectionKnowledgeStore.NormalizeLearningCandidateKind(candidate.CandidateKind)
            If kind = "successful_query" Then
                Dim query = ConnectionKnowledgeStore.BuildSuccessfulQueryFromLearningCandidate(candidate)
                If query Is Nothing Then Throw New McpException("This candidate is missing query evidence.")
                Dim queries = Collection(sources.OwnedDocument, "successful_queries")
                ' Duplicates are found by the normalized SQL signature, compared ignoring case. If
                ' a match exists, the candidate points at that query's Id and no second copy is
                ' added.
                Dim existing = queries.OfType(Of JObject)().FirstOrDefault(Function(item) String.Equals(ConnectionKnowledgeStore.NormalizeExampleSqlSignature(CStr(item("Sql"))), ConnectionKnowledgeStore.NormalizeExampleSqlSignature(query.Sql), StringComparison.OrdinalIgnoreCase))
                If existing Is Nothing Then queries.Add(JObject.FromObject(query))
                targetId = If(existing Is Nothing, query.Id, CStr(existing("Id")))
                ' Join evidence is recorded only when a new query was added, so promoting a
                ' duplicate does not count its joins again.
                If existing Is Nothing Then LearnKnowledgeJoins(sources.OwnedDocument, Function(profile) ConnectionKnowledgeStore.RecordLearnedJoinsFromSuccessfulQuery(profile, query))
            Else
                ' Every kind other than successful_query becomes a repair lesson, built with the
                ' request's ConnectionId in both connection arguments.
                Dim lesson = ConnectionKnowledgeStore.BuildRepairLessonFromLearningCandidate(candidate, request.ConnectionId, request.ConnectionId)
                ' A lesson needs a validation time and at least one result row. Zero or negative
                ' row counts are refused.
                If lesson Is Nothing OrElse Not lesson.ValidatedAtUtc.HasValue OrElse lesson.ValidationResultRowCount <= 0 Then Throw New McpException("This candidate is missing validated repair evidence.")
                Collection(sources.OwnedDocument, "repair_lessons").Add(JObject.FromObject(lesson))
                targetId = lesson.Id
            End If
            ' These fields link the candidate to the query or lesson it produced, and a repeated
            ' promote returns that target.
            record("PromotionTargetKind") = kind
            record("PromotionTargetId") = targetId
            record("State") = "promoted"
        ElseIf request.ReviewAction = "dismiss" Then
            record("State") = "dismissed"
        Else
            Throw New McpException("Use action=promote, dismiss or delete.")
        End If
        ' Only the cloned Bridgit record reaches this branch with no parent. It gets the hashed id
        ' and a link back to the source candidate before being appended to the owned
        ' LearningCandidates.
        If record.Parent Is Nothing Then
            record("Id") = id
            record("McpSourceCandidateId") = candidate.Id
            records.Add(record)
        End If
        ' Every returned id carries the "mcp:" prefix. promotion_target_id stays null for dismiss.
        Return New With {.entry_id = "mcp:" & id, .state = CStr(record("State")), .promotion_target_id = If(targetId Is Nothing, Nothing, "mcp:" & targetId)}
    End Function

    ''' <summary>
    ''' The document is deserialized into a profile and scored as one health report. Catalog
    ''' presence and its fingerprint go in, with an empty string when there is no catalog, and the
    ''' False and three zero arguments are fixed. Maintenance issues for the same catalog are then
    ''' appended.
    ''' </summary>
    Private Shared Function BuildCenterHealth(connectionId As String, document As JObject, catalog As ReportBuilderSchemaCatalog) As ReportBuilderKnowledgeHealthReport
        Dim profile = document.ToObject(Of ConnectionKnowledgeProfile)()
        Dim report = New ReportBuilderKnowledgeHealthService().BuildReportForProfile(
            connectionId, profile, catalog IsNot Nothing, False, 0, 0, 0, If(catalog?.SchemaFingerprint, ""))
        ReportBuilderKnowledgeHealthService.AddMaintenanceIssues(report, profile, catalog)
        Return report
    End Function

    ''' <summary>
    ''' Offset must be at least 0 and limit must be 1 to 100. ExpectedRevision is optional, but when
    ''' sent it must match the current revision, so the pages of one audit all come from the same
    ''' knowledge state.
    ''' </summary>
    Private Shared Function ReadKnowledgeHealth(request As VdmMcpKnowledgeRequest, sources As VdmMcpKnowledgeSources, verify As Action) As Object
        If request.Offset < 0 OrElse request.Limit < 1 OrElse request.Limit > 100 Then Throw New McpException("Use offset >= 0 and limit 1..100.")
        If request.ExpectedRevision IsNot Nothing AndAlso request.ExpectedRevision <> sources.Revision Then Throw New McpException("Knowledge changed. Restart the audit.")
        Dim catalog = request.ExternalSchema?.DiscoveryCatalog
        Dim owned = BuildCenterHealth(request.ConnectionId, sources.OwnedDocument, catalog)
        Dim native = BuildCenterHealth(request.ConnectionId, sources.NativeDocument, catalog)
        ' Retrieval and Schema issues are dropped from both reports. Owned issues come first and
        ' native ones after, which keeps offsets stable between pages of the same revision.
        Dim issues = owned.Issues.Where(Function(issue) issue.Area <> "Retrieval" AndAlso issue.Area <> "Schema").Select(Function(issue) ProjectHealthIssue(issue, True)) _
            .Concat(native.Issues.Where(Function(issue) issue.Area <> "Retrieval" AndAlso issue.Area <> "Schema").Select(Function(issue) ProjectHealthIssue(issue, False))).ToArray()
        ' verify runs after both reports are built and before anything is returned.
        verify.Invoke()
        ' CLng stops Offset + Limit from overflowing. With 100 issues, offset 0 and limit 20 give
        ' next_offset 20, while offset 90 and limit 20 reach 110 >= 100, so next_offset is null.
        Return New With {
            .expected_revision = sources.Revision,
            .schema_fingerprint = If(catalog?.SchemaFingerprint, ""),
            .has_schema_catalog = catalog IsNot Nothing,
            .total_issues = issues.Length,
            .issues = issues.Skip(request.Offset).Take(request.Limit).ToArray(),
            .next_offset = If(CLng(request.Offset) + request.Limit >= issues.Length, New Integer?(), New Integer?(request.Offset + request.Limit)),
            .mcp_evidence = New With {.examples = owned.ExampleReportCount, .successful_queries = owned.SuccessfulQueryCount, .join_rules = owned.JoinRuleCount, .repair_lessons = owned.RepairLessonCount, .memories = owned.MemoryCount, .vocabulary = owned.SchemaVocabularyCount},
            .embedding_coverage_tool = "get_external_knowledge_status"}
    End Function

    ''' <summary>
    ''' Only the Join Rules, Successful Queries and Repair Lessons areas get a category, and the
    ''' rest get null. MCP entry ids get the "mcp:" prefix, and Bridgit ids stay bare. can_apply is
    ''' true only for owned join rules and successful queries, the two categories
    ''' ChangeKnowledgeHealth maps to an area.
    ''' </summary>
    Private Shared Function ProjectHealthIssue(issue As ReportBuilderKnowledgeHealthIssue, owned As Boolean) As Object
        Dim category = If(issue.Area = "Join Rules", "join_rules", If(issue.Area = "Successful Queries", "successful_queries", If(issue.Area = "Repair Lessons", "repair_lessons", Nothing)))
        Return New With {
            .knowledge_source = If(owned, "mcp", "bridgit"),
            .category = category,
            .entry_id = If(String.IsNullOrWhiteSpace(issue.ItemId), Nothing, If(owned, "mcp:", "") & issue.ItemId),
            .area = issue.Area,
            .severity = issue.Severity,
            .reason_code = issue.ReasonCode,
            .item = BoundedKnowledgeText(issue.ItemName, 240),
            .detail = BoundedKnowledgeText(issue.ActionText, 500),
            .action = issue.ActionKind,
            .can_apply = owned AndAlso (category = "join_rules" OrElse category = "successful_queries") AndAlso issue.CanApply}
    End Function

    Private Function ChangeKnowledgeHealth(request As VdmMcpKnowledgeRequest, sources As VdmMcpKnowledgeSources, verify As Action, token As CancellationToken) As Object
        ' The prefix check is ordinal, so "MCP:" is refused, and Substring(4) strips exactly
        ' "mcp:".
        If Not (If(request.EntryId, "")).StartsWith("mcp:", StringComparison.Ordinal) Then Throw New McpException("Health actions apply to MCP-owned entries.")
        Dim id = request.EntryId.Substring(4)
        Dim catalog = request.ExternalSchema?.DiscoveryCatalog
        Dim schema = catalog?.SchemaFingerprint
        If schema Is Nothing Then schema = ""
        ' A missing catalog counts as the fingerprint "", so the caller must send back the exact
        ' value the health read returned. Sending no fingerprint at all always fails.
        If request.ExpectedSchemaFingerprint Is Nothing OrElse schema <> request.ExpectedSchemaFingerprint Then Throw New McpException("Schema changed. Read Knowledge Health again.")
        Dim report = BuildCenterHealth(request.ConnectionId, sources.OwnedDocument, catalog)
        Dim area = If(request.Category = "join_rules", "Join Rules", If(request.Category = "successful_queries", "Successful Queries", Nothing))
        ' The report is rebuilt from current owned data, and the action must match a live
        ' actionable issue with the same review action, area and item id, with the id compared
        ' ignoring case. Health that changed since the read therefore blocks the action.
        Dim issue = report.Issues.FirstOrDefault(Function(item) item.IsActionable AndAlso item.ReviewAction = request.ReviewAction AndAlso item.Area = area AndAlso String.Equals(If(item.ItemId, ""), id, StringComparison.OrdinalIgnoreCase))
        If issue Is Nothing Then Throw New McpException("Select a current actionable MCP Knowledge Health issue.")
        ' Item1 is the JSON record itself, so the edits below change the owned document in place.
        Dim record = ReadKnowledgeRecord(sources, Collections(request.Category), request.EntryId).Item1
        Select Case request.ReviewAction
            Case "quarantine"
                ' Quarantine disables the entry and clears preferred. It stamps the UTC time in
                ' round-trip "O" format and stores the issue text and the current fingerprint as
                ' the reason.
                record("IsEnabled") = False : record("IsPreferred") = False : record("QuarantinedAtUtc") = DateTime.UtcNow.ToString("O")
                record("QuarantineReason") = issue.ActionText : record("QuarantineSchemaFingerprint") = schema
            Case "restore"
                ' A join can be restored only if the current catalog can canonicalize it. Only the
                ' five shape fields are copied from the canonical form, so the other fields on the
                ' record are left alone, and IsPreferred is not set back.
                If area = "Join Rules" Then
                    Dim join = record.ToObject(Of KnowledgeJoinRule)()
                    Dim joinSignature As String = Nothing
                    If Not ConnectionKnowledgeMaintenanceService.TryCanonicalizeJoinRule(join, catalog, joinSignature) Then
                        Throw New McpException("The current catalog does not support restoring this join.")
                    End If
                    Dim updated = JObject.FromObject(join)
                    For Each name In {"FromTable", "FromColumn", "ToTable", "ToColumn", "JoinStatement"}
                        record(name) = updated(name).DeepClone()
                    Next
                    record("IsEnabled") = True : record("QuarantinedAtUtc") = JValue.CreateNull() : record("QuarantineReason") = ""
                    record("QuarantineSchemaFingerprint") = ""
                Else
                    ' For successful queries, restore only clears the disabled marker and reason.
                    record("DisabledAtUtc") = JValue.CreateNull() : record("DisabledReason") = ""
                End If
            Case "revalidate"
                ' The revalidation runs on a deserialized copy of the owned profile and covers
                ' only this id. Its results are copied back into the JSON record afterwards.
                Dim validator As New McpKnowledgeCompatibilityValidator(configuration, request.AuthorizeValidation, verify, token)
                Dim profile = sources.OwnedDocument.ToObject(Of ConnectionKnowledgeProfile)()
                Dim result = New ConnectionKnowledgeRevalidationService().Revalidate(profile, {id}, request.ConnectionId, schema, validator, token, Nothing)
                ' Cancellation is checked after the revalidation and before any field is copied,
                ' so a cancelled run leaves the record unchanged.
                token.ThrowIfCancellationRequested()
                If result.Changed Then
                    ' Single throws unless exactly one query has this id. Only the four validation
                    ' fields and the newest history entry are written back.
                    Dim query = profile.SuccessfulQueries.Single(Function(item) item.Id = id)
                    Dim updated = JObject.FromObject(query)
                    For Each name In {"SchemaFingerprint", "ValidationSource", "DisabledAtUtc", "DisabledReason"}
                        record(name) = updated(name).DeepClone()
                    Next
                    GetCenterRecords(record, "ValidationHistory").Add(JObject.FromObject(query.ValidationHistory.Last()))
                End If
                ' This branch returns early, with the single validation item and whether the
                ' validator ran a metadata query.
                Dim revalidation = result.Items.Single()
                Return New With {.entry_id = request.EntryId, .action = request.ReviewAction, .validation = revalidation, .metadata_query_executed = validator.MetadataQueryExecuted}
            Case Else : Throw New McpException("Use action=revalidate, quarantine or restore.")
        End Select
        ' Quarantine and restore run no query, so they report metadata_query_executed as False.
        Return New With {.entry_id = request.EntryId, .action = request.ReviewAction, .metadata_query_executed = False}
    End Function

    ''' <summary>
    ''' The manage-access and read-write checks, the knowledge merge, the maintenance and the save
    ''' all happen under Gate. The slower index preparation runs after the lock is released, and if
    ''' it fails the saved knowledge stays in place.
    ''' </summary>
    Friend Function RefreshFromSchema(snapshot As VdmMcpConnectionSnapshot, progress As VdmMcpSchemaRefreshProgress, verify As Action, token As CancellationToken) As Object
        Dim discovered = 0
        Dim id = snapshot.ConnectionId
        Dim seeded As Integer
        Dim maintenance As KnowledgeMaintenanceReport
        Dim changedKnowledge As Boolean
        SyncLock gate
            verify()
            If configuration.KnowledgeAccess <> VdmMcpKnowledgeAccess.Manage OrElse ConnectionKnowledgePersistenceScope.Mode <> KnowledgePersistenceMode.ReadWrite Then
                Throw New McpException("Full schema refresh requires writable MCP Knowledge Manage access.")
            End If
            progress.Stage(6, "Updating MCP vocabulary and preferred joins, then maintaining saved Knowledge")
            ' The native path is locked first and the owned path second, and both stay held until
            ' the owned save finishes.
            Using ConnectionKnowledgeProfilePersistence.Acquire(ResolvePath(id))
                Using ConnectionKnowledgeProfilePersistence.Acquire(ResolveOwnedPath(id))
                    Dim combined = LoadCombined(id)
                    Dim profile = combined.OwnedDocument.ToObject(Of ConnectionKnowledgeProfile)()
                    ' Person manage scope: frozen I/O result is folded into state only under Gate.
                    Dim previous = JObject.FromObject(profile)
                    Dim automation = New KnowledgeAutomationService()
                    ' Vocabulary seeding and join signatures fall back to a catalog built from
                    ' metadata. Maintenance below receives only snapshot.DiscoveryCatalog, which
                    ' can be Nothing, and the result reports that as
                    ' maintenance_has_discovery_catalog.
                    Dim catalog = If(snapshot.DiscoveryCatalog, BuildMetadataCatalog(snapshot, SchemaRevision(snapshot)))
                    seeded = automation.SeedSchemaVocabularyFromCatalog(profile, catalog)
                    If snapshot.DiscoveredJoinRules IsNot Nothing Then
                        If profile.JoinRules Is Nothing Then profile.JoinRules = New List(Of KnowledgeJoinRule)()
                        ' Null rules are skipped. Several existing rules can share one refresh
                        ' signature, which is why this is a lookup and not a dictionary.
                        Dim existingBySource = profile.JoinRules.Where(Function(rule) rule IsNot Nothing).ToLookup(Function(rule) JoinRefreshSignature(rule, catalog), StringComparer.OrdinalIgnoreCase)
                        ' Join rules that already carry an MCP id pass through as they are.
                        ' The others are converted, with existing rules looked up by canonical
                        ' join ignoring case.
                        Dim seededDiscoveries = snapshot.DiscoveredJoinRules.Select(Function(rule)
                                                                                         Return If(ConnectionKnowledgeEvidenceSchema.IsMcp(rule.Id),
                                                                                                   rule,
                                                                                                   mcpJoinRule(rule, existingBySource, catalog))
                                                                                     End Function).ToList()
                        ' discovered stays 0 when the snapshot has no discovered joins.
                        discovered = automation.MergeDiscoveredJoinRules(profile.JoinRules, seededDiscoveries)
                    End If
                    maintenance = New ConnectionKnowledgeMaintenanceService().Maintain(profile, snapshot.DiscoveryCatalog, KnowledgeMaintenanceMode.ApplySafeRepairs)
                    Dim updated = JObject.FromObject(profile)
                    ' The full profile is compared as JSON before and after. A refresh that
                    ' changes nothing writes nothing and leaves knowledge_changed False.
                    changedKnowledge = Not JToken.DeepEquals(previous, updated)
                    If changedKnowledge Then
                        ' Only these five collections are merged into the owned document. Any
                        ' other profile change made in memory is not written.
                        ApplyKnowledgeCollectionChanges(combined.OwnedDocument, previous, updated, "SchemaVocabulary", "JoinRules", "LearnedJoinEvidence", "RepairLessons", "LearningCandidates")
                        SaveOwnedKnowledge(id, combined, verify, token)
                    End If
                End Using
            End Using
        End SyncLock
        ' This request carries the snapshot and the progress reporter into the external
        ' preparation.
        Dim request = New VdmMcpKnowledgeRequest() With {.ConnectionId = id, .ExternalSchema = snapshot, .SchemaRefreshProgress = progress}
        Dim indexResult As System.Text.Json.JsonElement? = Nothing
        Dim indexError As System.Text.Json.JsonElement? = Nothing
        Dim indexStatus As String
        Try
            Dim embeddings = System.Text.Json.JsonSerializer.SerializeToElement(RunExternalPreparation("external_refresh_schema", request, verify, SchemaRefreshForegroundBudget, token))
            indexResult = embeddings
            Dim stage As System.Text.Json.JsonElement
            Dim dimensions As System.Text.Json.JsonElement
            ' "preparing" wins first. Otherwise equal embedded and document counts mean complete,
            ' which includes 0 of 0. Any shortfall depends on dimensions: 0 gives
            ' awaiting_embedding_model, anything else gives awaiting_client_embeddings. A missing
            ' property throws and ends up as index_refresh_failed.
            If embeddings.TryGetProperty("status", stage) AndAlso stage.GetString() = "preparing" Then
                indexStatus = "index_preparing"
            ElseIf embeddings.GetProperty("embedded_count").GetInt32() = embeddings.GetProperty("document_count").GetInt32() Then
                indexStatus = "complete"
            Else
                dimensions = embeddings.GetProperty("dimensions")
                indexStatus = If(dimensions.GetInt32() = 0, "awaiting_embedding_model", "awaiting_client_embeddings")
            End If
        Catch ex As Exception When Not TypeOf ex Is OperationCanceledException
            verify()
            indexStatus = "index_refresh_failed"
            Dim content = VdmMcpApplicationErrors.Create("refresh_schema", ex).StructuredContent
            indexError = If(content.HasValue, content.Value.GetProperty("error"), New Nullable(Of JsonElement)())
        End Try
        ' Stage 18 follows stage 6, which was reported before the locks were taken.
        progress.Stage(18, "MCP schema and Knowledge saved. Index status: " & indexStatus)
        Return New With {
            .status = indexStatus,
            .catalog_verified = True,
            .knowledge_changed = changedKnowledge,
            .schema_vocabulary_seeded = seeded,
            .preferred_join_rules_processed = discovered,
            .maintenance_issue_count = maintenance.Issues.Count,
            .maintenance_has_discovery_catalog = snapshot.DiscoveryCatalog IsNot Nothing,
            .external_index = indexResult,
            .index_error = indexError,
            .vdm_api_called = False,
            .bridgit_modified = False}
    End Function

    ''' <summary>
    ''' The rule is cloned so canonicalization cannot change the stored rule. When the catalog
    ''' cannot canonicalize it, the signature falls back to the rule as stored, so unmatched rules
    ''' still get a stable key.
    ''' </summary>
    Private Shared Function JoinRefreshSignature(rule As KnowledgeJoinRule, catalog As ReportBuilderSchemaCatalog) As String
        Dim canonical = ConnectionKnowledgeStore.CloneJoinRule(rule)
        Return If(ConnectionKnowledgeMaintenanceService.TryCanonicalizeJoinRule(canonical, catalog, Nothing),
                  ConnectionKnowledgeStore.BuildJoinRuleSignature(canonical),
                  ConnectionKnowledgeStore.BuildJoinRuleSignature(rule))
    End Function

    ''' <summary>
    ''' The configured snapshots are copied into a new dictionary whose keys ignore case, so lookups
    ''' by connection id ignore case.
    ''' </summary>
    Friend Sub New(value As VdmMcpRuntimeConfiguration)
        configuration = value
        snapshots = New Dictionary(Of String, VdmMcpKnowledgeSnapshot)(value.KnowledgeSnapshots, StringComparer.OrdinalIgnoreCase)
    End Sub

End Class
