' Saves external vector indexes, runs long index preparations in the background, and dispatches
' Knowledge Center actions for one connection. A new index is built in a temporary SQLite file and
' moved into place, while an existing one is replaced in place against an expected revision.
' Preparations are tracked per connection id in the shared preparations map under gate, so status
' polls and later calls see the same job. Knowledge Center changes edit the owned JSON document in
' place, and a save happens only when that document differs from a deep clone taken first, with
' the revision rechecked under two persistence locks. Because of Option Compare Text, every = and
' <> string comparison here ignores case, including operation names, revisions and record ids.
Option Compare Text

Imports System.IO
Imports System.Text
Imports System.Threading
Imports Microsoft.Data.Sqlite
Imports Newtonsoft.Json.Linq
Imports ModelContextProtocol

Partial Friend NotInheritable Class VdmMcpKnowledgeService

    ''' <summary>
    ''' Checks the index file and the -wal, -shm and -journal sidecar names SQLite may create beside
    ''' it. The legacy path is checked only when no file exists at the main path.
    ''' </summary>
    Private Shared Sub CheckExternalPaths(path As String, legacy As String)
        For Each suffix In {"", "-wal", "-shm", "-journal"}
            CheckPaths(path & suffix)
        Next
        If Not File.Exists(path) Then CheckPaths(legacy)
    End Sub

    Private Shared Function ExternalCounts(saved As ExternalIndex) As (Columns As Integer, Joins As Integer)
        If saved Is Nothing Then Return (0, 0)
        ' The second count is the number of entries that carry a vector, and the receipt
        ' reports it as embedded_count. A null saved gives (0, 0).
        Return (saved.Index.Entries.Count, saved.Index.Entries.Where(Function(entry) entry.Embedding?.Count > 0).Count)
    End Function

    ''' <summary>
    ''' Builds the save receipt. Counts are computed by the caller before any change, and Joins is
    ''' reported as embedded_count. saved must not be null here because its fields are read
    ''' directly. A null SchemaGranularity is reported as "column".
    ''' </summary>
    Private Shared Function ExternalReceipt(saved As ExternalIndex, revision As String, counts As (Columns As Integer, Joins As Integer), Optional changed As Boolean = True) As Object
        Return New With {
            Key .saved = changed,
            Key .expected_index_revision = revision,
            Key .document_count = counts.Columns,
            Key .embedded_count = counts.Joins,
            Key .embedding_space_id = saved.Index.EmbeddingModel,
            Key .dimensions = saved.Dimensions,
            Key .schema_source = saved.SchemaSource,
            Key .schema_granularity = If(saved.SchemaGranularity, "column"),
            Key .vdm_api_called = False,
            Key .native_index_modified = False,
            Key .knowledge_profile_modified = False,
            Key .model_installed_by_vdm = False
        }
    End Function

    ''' <summary>
    ''' Has two paths. With an existing revision, the store is opened without create rights and
    ''' Replace is given that revision and checkSources. Without one, a fresh database is built in a
    ''' temporary file and moved to the target path.
    ''' </summary>
    Private Shared Function SaveExternal(path As String, saved As ExternalIndex, existingRevision As String, check As Action, checkSources As Action, token As Threading.CancellationToken) As Object
        ' The counts are taken before Version is set. saved must not be null, because the next
        ' line writes to it.
        Dim counts = ExternalCounts(saved)
        saved.Version = 2
        If existingRevision IsNot Nothing Then
            check()
            Using store As New ExternalIndexStore(path, SqliteOpenMode.ReadWrite)
                Return ExternalReceipt(saved, store.Replace(saved, existingRevision, token, checkSources), counts, True)
            End Using
        End If

        Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        ' A GUID in "N" format is 32 hex digits with no dashes, so each call gets its own
        ' temporary name in the same directory as the target.
        Dim temp = path & "." & Guid.NewGuid().ToString("N") & ".tmp"
        CheckPaths(temp)
        ' CreateNew fails if the name already exists. This reserves the temporary file before
        ' SQLite opens it, and the stream is closed at once.
        Using New FileStream(temp, FileMode.CreateNew, FileAccess.Write, FileShare.None)
        End Using
        Try
            Dim revision As String
            ' The Using block closes the store before the move, so no open handle stays on the
            ' temporary file when it is renamed.
            Using store As New ExternalIndexStore(temp, SqliteOpenMode.ReadWriteCreate)
                revision = store.Replace(saved, Nothing, token, Nothing)
            End Using
            ' check runs after the build and just before the move, so a condition that changed
            ' during the build still stops the save.
            check()
            ' File.Move throws when the destination exists, so an index created meanwhile by
            ' another caller is not overwritten.
            File.Move(temp, path)
            Return ExternalReceipt(saved, revision, counts, True)
        Finally
            ' After a successful move the temporary name no longer exists, and File.Delete does
            ' not throw for a missing file. After a failure this removes the partial database.
            File.Delete(temp)
        End Try
    End Function

    ''' <summary>
    ''' Allows one active preparation per connection. A caller asking for the same operation while a
    ''' job runs waits on that job instead of starting a new one. A different operation is refused.
    ''' A finished or absent entry is replaced by a new job.
    ''' </summary>
    Private Function RunExternalPreparation(operation As String, request As VdmMcpKnowledgeRequest, verify As Action, budget As TimeSpan, token As Threading.CancellationToken) As Object
        Dim job As ExternalPreparation
        Dim completed As Boolean
        SyncLock gate
            If preparations.TryGetValue(request.ConnectionId, job) AndAlso Not job.Job.IsCompleted Then
                If job.Operation <> operation Then _
                    Throw New McpException("An index preparation is already running for this connection. Poll get_external_knowledge_status until preparation.state is complete, then retry with its current revisions.")
            Else
                job = New ExternalPreparation With {.Operation = operation, .StartedAtUtc = DateTimeOffset.UtcNow}
                Dim original = request.SchemaRefreshProgress
                ' The progress callback writes the count into this job's ForwardProgress. The
                ' original callback is restored in the continuation once the job ends.
                request.SchemaRefreshProgress = New VdmMcpSchemaRefreshProgress(Sub(count, message) Volatile.Write(job.ForwardProgress, count))
                job.Job = Task.Run(Function() PrepareExternal(operation, request, verify))
                preparations(request.ConnectionId) = job
                ' The continuation takes gate, so PreparationStatus never reads a half-recorded
                ' completion. Only the base exception is kept as the error payload.
                job.Job.ContinueWith(Sub(t)
                                         SyncLock gate
                                             job.CompletedAtUtc = DateTimeOffset.UtcNow
                                             If t.IsFaulted Then job.ErrorPayload = StructuredErrorPayload(t.Exception.GetBaseException())
                                             request.SchemaRefreshProgress = original
                                         End SyncLock
                                     End Sub, TaskScheduler.Default)
            End If
        End SyncLock
        ' Cancelling token stops only this wait, because the job was started without it. An
        ' AggregateException means the job faulted, so it counts as completed and GetResult below
        ' rethrows the job's own exception.
        Try
            completed = job.Job.Wait(budget, token)
        Catch ex As OperationCanceledException
            completed = False
        Catch ex As AggregateException
            completed = True
        End Try
        ' After the budget runs out, the caller gets a "preparing" reply with the current status
        ' and must poll, while the job keeps running.
        If Not completed Then
            Volatile.Write(job.ForwardProgress, 0)
            Return New With {Key .connection_id = request.ConnectionId, Key .status = "preparing", Key .preparation = PreparationStatus(request.ConnectionId), Key .note = "Index preparation continues in the background because this catalog takes longer than one tool call. Poll get_external_knowledge_status until preparation.state is complete (or failed), then use its revisions. Do not start another preparation meanwhile.", Key .vdm_api_called = False, Key .native_index_modified = False}
        End If
        Return job.Job.GetAwaiter().GetResult()
    End Function

    ''' <summary>
    ''' Returns Nothing for a connection with no recorded preparation. Elapsed time uses the
    ''' completion time once it is set, otherwise the current time. For example, 90.6 seconds
    ''' becomes 91 after CInt rounding. The continuation records that time a moment after the task
    ''' completes, so a "complete" state can briefly show no completion time.
    ''' </summary>
    Private Function PreparationStatus(connectionId As String) As Object
        SyncLock gate
            Dim job As ExternalPreparation = Nothing
            If Not preparations.TryGetValue(connectionId, job) Then Return Nothing
            Dim state = If(Not job.Job.IsCompleted, "running", If(job.Job.IsFaulted, "failed", "complete"))
            Return New With {Key .state = state, Key .operation = job.Operation, Key .stage = job.Stage, Key .started_at_utc = job.StartedAtUtc, Key .completed_at_utc = job.CompletedAtUtc, Key .elapsed_seconds = CInt(((If(job.CompletedAtUtc, DateTimeOffset.UtcNow) - job.StartedAtUtc).TotalSeconds)), Key .[error] = job.ErrorPayload}
        End SyncLock
    End Function

    ''' <summary>
    ''' The combined sources are loaded once, and every branch works on that snapshot. The two read
    ''' operations return directly with no permission or revision check.
    ''' </summary>
    Private Function RunKnowledgeCenter(operation As String, request As VdmMcpKnowledgeRequest, verify As Action, token As Threading.CancellationToken) As Object
        Dim sources = LoadCombined(request.ConnectionId)
        Select Case operation
            Case "list_learning_candidates"
                Return ListLearningCandidates(request, sources, verify)
            Case "knowledge_health"
                Return ReadKnowledgeHealth(request, sources, verify)
            Case Else
                ' Despite its name, mutateReport is true only for an import_example preview. Such
                ' a preview returns before any change, so it skips the Manage, writable-store and
                ' revision checks.
                Dim mutateReport = operation = "import_example" AndAlso request.ReviewAction = "preview"
                If Not mutateReport Then
                    If Not (configuration.KnowledgeAccess = VdmMcpKnowledgeAccess.Manage AndAlso ConnectionKnowledgePersistenceScope.Mode = KnowledgePersistenceMode.ReadWrite) _
                        Then Throw New McpException("This action requires Knowledge Manage and a writable MCP Knowledge store.")
                    If sources.Revision <> request.ExpectedRevision _
                        Then Throw New McpException("Knowledge changed. Review the current combined revision before saving.")
                End If
                ' The handlers below change sources.OwnedDocument in place. This deep clone is the
                ' baseline for deciding whether anything needs saving.
                Dim baseline = sources.OwnedDocument.DeepClone()
                Dim previewView As VdmMcpNativeViewDocument = Nothing
                Dim result As Object = Nothing
                Select Case operation
                    Case "import_example"
                        previewView = ReadKnowledgeExampleView(request)
                        If mutateReport Then
                            verify()
                            ' A preview returns the view revision that the later import must send
                            ' back as ExpectedViewRevision. The check below refuses the import if
                            ' the view changed in between.
                            Return New With {Key .saved = False, Key .view_revision = previewView.Revision, Key .view_name = IO.Path.GetFileName(previewView.SavedPath), Key .expected_revision = sources.Revision, Key .sections = previewView.Sections, Key .destination = "mcp"}
                        End If
                        If previewView.Revision <> request.ExpectedViewRevision _
                            Then Throw New McpException("The saved view changed. Preview the import again.")
                        result = ImportKnowledgeExample(request, sources, previewView)
                    Case "promote_query"
                        result = PromoteKnowledgeQuery(request, sources)
                    Case "review_learning_candidate"
                        result = ReviewLearningCandidate(request, sources)
                    Case "change_knowledge_health"
                        result = ChangeKnowledgeHealth(request, sources, verify, token)
                    Case Else
                        Throw New McpException("Unknown Knowledge Center action.")
                End Select
                Dim changed = Not JToken.DeepEquals(baseline, sources.OwnedDocument)
                ' The handlers ran without locks, so the revision is checked again after both
                ' persistence locks are taken. The locks are always taken in the same order,
                ' shared path first and then owned path. SaveOwnedKnowledge returns refreshed
                ' sources, and their revisions fill the receipt.
                If changed Then
                    Using ConnectionKnowledgeProfilePersistence.Acquire(ResolvePath(request.ConnectionId))
                        Using ConnectionKnowledgeProfilePersistence.Acquire(ResolveOwnedPath(request.ConnectionId))
                            If CurrentKnowledgeRevision(request.ConnectionId) <> sources.Revision _
                                Then Throw New McpException("Knowledge changed while preparing this action. Review again before saving.")
                            If previewView IsNot Nothing Then
                                CheckPaths(previewView.SavedPath)
                                previewView.VerifySource()
                            End If
                            sources = SaveOwnedKnowledge(request.ConnectionId, sources, verify, token)
                        End Using
                    End Using
                End If
                ' When nothing changed, verify is still called here, so both outcomes pass through
                ' it.
                If Not changed Then verify()
                ' expected_revision and snapshot_revision both carry the combined revision after
                ' any save. The embedding follow-up text is set only when a view was read, which
                ' only happens for imports.
                Return New With {Key .saved = changed, Key .destination = "mcp", Key .expected_revision = sources.Revision, Key .snapshot_revision = sources.Revision, Key .mcp_revision = sources.OwnedRevision, Key .bridgit_revision = sources.NativeRevision, Key .result = result, Key .model_called = False, Key .embedding_follow_up = If(previewView Is Nothing, Nothing, "For an import request, continue with get_external_knowledge_status and its import workflow. Use result.embedding_document_id to index this report if the client has an authorized compatible model. Report import and embedding outcomes separately.")}
        End Select
    End Function

    ''' <summary>
    ''' The root is chosen before the source is validated: "views" maps to SchedulerViewRoot and
    ''' anything else to ViewRoot, and values other than the two allowed names are then rejected.
    ''' </summary>
    Private Function ReadKnowledgeExampleView(request As VdmMcpKnowledgeRequest) As VdmMcpNativeViewDocument
        Dim root = If(request.Source = "views", configuration.SchedulerViewRoot, configuration.ViewRoot)
        If request.Source <> "views" AndAlso request.Source <> "mcp_views" _
            Then Throw New McpException("Use source=views or source=mcp_views.")
        If Not If(request.ViewName, "").EndsWith(".vdm", StringComparison.OrdinalIgnoreCase) _
            Then Throw New McpException("Supply an exact .vdm filename.")
        CheckPaths(VdmMcpQueryViewStore.ResolvePath(root, request.ViewName, False))
        Dim view = VdmMcpNativeViewDocument.Read(root, request.ConnectionId, request.ViewName)
        ' Rejects a view of views and any view that touches another connection. A view listing no
        ' connection ids passes, because Any is then False.
        If view.IsVoV OrElse view.ConnectionIds.Any(Function(connectionId) connectionId <> request.ConnectionId) _
            Then Throw New McpException("This import requires a .vdm with all queries and tables on the selected connection.")
        Return view
    End Function

    ''' <summary>
    ''' The report id is a hash of "imported-view:" and the view revision, so the same view content
    ''' imports only once. A repeat returns already_imported before any extraction.
    ''' </summary>
    Private Shared Function ImportKnowledgeExample(request As VdmMcpKnowledgeRequest, sources As VdmMcpKnowledgeSources, view As VdmMcpNativeViewDocument) As Object
        Dim reportId = Hash(Encoding.UTF8.GetBytes("imported-view:" & view.Revision))
        Dim entryId = "mcp:" & reportId
        Dim embeddingId = DocumentId("example_report", entryId)
        Dim reports = Collection(sources.OwnedDocument, "example_reports")
        If FindKnowledgeRecord(reports, reportId) IsNot Nothing Then
            Return New With {Key .entry_id = entryId, Key .embedding_document_id = embeddingId, Key .already_imported = True}
        End If
        Dim providerType = If(request.ProviderType, "")
        ' Only two exact provider type names, compared without case, get a dialect label. Any
        ' other provider, or none, gets an empty string.
        Dim dialect = If(providerType = "Oracle.ManagedDataAccess.Client.OracleConnection", "Oracle", If(providerType = "U2.Data.Client.U2Connection", "Rocket U2", ""))
        Dim imported = VdmKnowledgeViewHelper.ExtractExampleReportImport(view.Lines, view.SavedPath, request.ConnectionId, dialect)
        If String.IsNullOrWhiteSpace(imported.SqlTemplate) _
            Then Throw New McpException("The saved view has no extractable SQL.")
        ' Checked after extraction. A blank request is replaced by "Use <view name> as a report
        ' example.", and any other request is trimmed.
        If If(request.UserRequest, "").Length > 16000 _
            Then Throw New McpException("Supply example_request up to 16000 characters.")
        Dim report As New KnowledgeExampleReport With {
            .Id = reportId,
            .Name = imported.ViewName,
            .Description = "Imported from " & Path.GetFileName(view.SavedPath),
            .UserRequest = If(String.IsNullOrWhiteSpace(request.UserRequest), "Use " & imported.ViewName & " as a report example.", request.UserRequest.Trim()),
            .SqlTemplate = imported.SqlTemplate,
            .SourceSqlTemplate = imported.SqlTemplate,
            .SourceSqlSha256 = Hash(Encoding.UTF8.GetBytes(imported.SqlTemplate)),
            .SourceKind = "vdm",
            .SourceViewName = imported.ViewName,
            .FinishedReportXml = imported.FinishedReportXml,
            .VisualizeXml = imported.VisualizeXml,
            .Parameters = imported.Parameters,
            .VariableFilters = imported.VariableFilters,
            .EmbeddedExpressions = imported.EmbeddedExpressions
        }
        ' The new report is added to the owned document. Join learning then updates only the
        ' JoinRules and LearnedJoinEvidence collections of that same document.
        reports.Add(JObject.FromObject(report))
        Dim learned = LearnKnowledgeJoins(sources.OwnedDocument, Function(profile) ConnectionKnowledgeStore.RecordLearnedJoinsFromExampleReport(profile, report))
        Return New With {Key .entry_id = entryId, Key .embedding_document_id = embeddingId, Key .view_revision = view.Revision, Key .parameter_count = report.Parameters.Count, Key .has_finished_report_layout = HasText(JToken.FromObject(report.FinishedReportXml)), Key .has_visualize_layout = HasText(JToken.FromObject(report.VisualizeXml)), Key .learned_join_observations = learned}
    End Function

    ''' <summary>
    ''' Ignores entries that are not objects. SingleOrDefault throws if two rows share an id,
    ''' compared without case. A row with no Id reads as an empty string and so matches an empty id.
    ''' </summary>
    Private Shared Function FindKnowledgeRecord(rows As JArray, id As String) As JObject
        Return rows.OfType(Of JObject)().SingleOrDefault(Function(row) CStr(row("Id")) = id)
    End Function

    ''' <summary>
    ''' A case-sensitive "mcp:" prefix selects the owned document and is removed before the lookup.
    ''' For example, "mcp:abc" looks up "abc" in the owned rows, while "abc" looks in the native
    ''' rows.
    ''' </summary>
    Private Shared Function ReadKnowledgeRecord(sources As VdmMcpKnowledgeSources, collectionName As String, entryId As String) As (Record As JObject, Owned As Boolean)
        Dim id = If(entryId, "")
        Dim owned = id.StartsWith("mcp:", StringComparison.Ordinal)
        If owned Then id = id.Substring(4)
        Dim rows = TryCast(If(owned, sources.OwnedDocument, sources.NativeDocument)(collectionName), JArray)
        Dim record = If(rows Is Nothing, Nothing, FindKnowledgeRecord(rows, id))
        If record Is Nothing _
            Then Throw New McpException("Select the exact entry ID from the current Knowledge results.")
        Return (record, owned)
    End Function

    ''' <summary>
    ''' Only enabled queries with SQL can be promoted. An owned query reuses its recorded promoted
    ''' report id. Otherwise the id is a hash of "promoted-query:" and the entry id as sent,
    ''' including any prefix. If that report already exists, nothing is added, and the same entry id
    ''' comes back.
    ''' </summary>
    Private Shared Function PromoteKnowledgeQuery(request As VdmMcpKnowledgeRequest, sources As VdmMcpKnowledgeSources) As Object
        Dim found = ReadKnowledgeRecord(sources, "SuccessfulQueries", request.EntryId)
        Dim query = found.Record.ToObject(Of KnowledgeSuccessfulQuery)()
        If query.DisabledAtUtc.HasValue OrElse String.IsNullOrWhiteSpace(query.Sql) _
            Then Throw New McpException("Select an enabled successful query with saved SQL.")
        Dim reports = Collection(sources.OwnedDocument, "example_reports")
        Dim reportId = If(found.Owned, query.PromotedExampleReportId, "")
        If String.IsNullOrWhiteSpace(reportId) Then reportId = Hash(Encoding.UTF8.GetBytes("promoted-query:" & request.EntryId))
        If FindKnowledgeRecord(reports, reportId) Is Nothing Then
            Dim report = ConnectionKnowledgeStore.PromoteSuccessfulQueryToExampleReport(query)
            report.Id = reportId
            report.SourceKind = "successful_query"
            report.UserRequest = query.UserRequest
            reports.Add(JObject.FromObject(report))
            ' found.Record is a node inside the owned document, so these marks change that
            ' document and show up in the deep comparison. Native queries are never marked.
            If found.Owned Then
                found.Record("IsPromotedToExampleReport") = True
                found.Record("PromotedExampleReportId") = reportId
                found.Record("PromotedExampleReportName") = report.Name
            End If
        End If
        Return New With {Key .entry_id = "mcp:" & reportId, Key .source_query_id = request.EntryId}
    End Function

    ''' <summary>
    ''' Round-trips the document through the typed profile so the callback can change it. Only the
    ''' two join collections are merged back, so other fields altered by the round trip are never
    ''' written.
    ''' </summary>
    Private Shared Function LearnKnowledgeJoins(document As JObject, learn As Func(Of ConnectionKnowledgeProfile, Integer)) As Integer
        Dim profile = document.ToObject(Of ConnectionKnowledgeProfile)()
        Dim baseline = JObject.FromObject(profile)
        Dim learned = learn(profile)
        ApplyKnowledgeCollectionChanges(document, baseline, JObject.FromObject(profile), {"JoinRules", "LearnedJoinEvidence"})
        Return learned
    End Function

    ''' <summary>
    ''' Merges changed collections by record Id. New records are cloned in. For existing records,
    ''' only properties that differ from the baseline are copied, so other properties in the target
    ''' stay as they are. Records missing from the updated array are never removed.
    ''' </summary>
    Private Shared Sub ApplyKnowledgeCollectionChanges(document As JObject, baseline As JObject, updated As JObject, ParamArray names As String())
        For Each name In names
            If Not JToken.DeepEquals(baseline(name), updated(name)) Then
                Dim records = GetCenterRecords(document, name)
                For Each record As JObject In DirectCast(updated(name), JArray).OfType(Of JObject)()
                    Dim id = CStr(record("Id"))
                    Dim before = FindKnowledgeRecord(DirectCast(baseline(name), JArray), id)
                    If Not JToken.DeepEquals(before, record) Then
                        Dim target = FindKnowledgeRecord(records, id)
                        If target Is Nothing Then
                            records.Add(record.DeepClone())
                        Else
                            For Each prop In record.Properties()
                                If before Is Nothing OrElse Not JToken.DeepEquals(before(prop.Name), prop.Value) Then
                                    target(prop.Name) = prop.Value.DeepClone()
                                End If
                            Next
                        End If
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' A missing or JSON-null collection is replaced with an empty array inside the document
    ''' itself. Any other value that is not an array is rejected.
    ''' </summary>
    Private Shared Function GetCenterRecords(document As JObject, name As String) As JArray
        If document(name) Is Nothing OrElse document(name).Type = JTokenType.Null Then
            document(name) = New JArray()
        End If
        Dim records = TryCast(document(name), JArray)
        If records Is Nothing _
            Then Throw New McpException("Unsupported Knowledge collection.")
        Return records
    End Function

    ''' <summary>
    ''' When knowledge access is off or no root is set, returns empty texts with Source "none" and
    ''' Readable left at its default.
    ''' </summary>
    Friend Function ReadDiscoverySettingsDetail(connectionId As String) As DiscoverySettingsDetail
        Dim detail As New DiscoverySettingsDetail With {
            .Schema = "",
            .Joins = "",
            .Source = "none",
            .OverrideSchema = "",
            .OverrideJoins = "",
            .BridgitSchema = "",
            .BridgitJoins = ""
        }
        If configuration.KnowledgeAccess = VdmMcpKnowledgeAccess.Off OrElse String.IsNullOrWhiteSpace(configuration.KnowledgeRoot) Then
            Return detail
        End If
        Dim sources = LoadCombined(connectionId)
        detail.Readable = True
        detail.ExpectedRevision = sources.Revision
        detail.OverrideSchema = DiscoveryText(sources.OwnedDocument, DiscoverySchemaField)
        detail.OverrideJoins = DiscoveryText(sources.OwnedDocument, DiscoveryJoinField)
        Dim nativeSchema = DiscoveryText(sources.NativeDocument, DiscoverySchemaField)
        Dim nativeJoins = DiscoveryText(sources.NativeDocument, DiscoveryJoinField)
        detail.BridgitSchema = nativeSchema
        detail.BridgitJoins = nativeJoins
        detail.BridgitHasCustomSchema = nativeSchema.Length > 0
        detail.BridgitHasCustomJoins = nativeJoins.Length > 0
        ' The override wins as a pair once either of its texts is non-empty. For example, an
        ' override schema "x" with empty override joins and native joins "y" gives Joins "". The
        ' native texts are used only when both override texts are empty.
        If detail.OverrideSchema.Length > 0 OrElse detail.OverrideJoins.Length > 0 Then
            detail.Schema = detail.OverrideSchema
            detail.Joins = detail.OverrideJoins
            detail.Source = "mcp_override"
        ElseIf nativeSchema.Length > 0 OrElse nativeJoins.Length > 0 Then
            detail.Schema = nativeSchema
            detail.Joins = nativeJoins
            detail.Source = "bridgit_profile"
        End If
        Return detail
    End Function

End Class
