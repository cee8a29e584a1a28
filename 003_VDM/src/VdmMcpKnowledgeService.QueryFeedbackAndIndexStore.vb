' Records a user's approve or reject vote on a validated query result into the connection's owned
' knowledge profile JSON, and wraps the SQLite file that holds the external retrieval index.
' SaveQueryFeedback takes the process gate and both file locks, then re-checks the schema
' fingerprint and knowledge revision. It then credits the selected retrieval candidates through
' ApplySelectedFeedback and, on approval, upserts a repair lesson and a successful query.
' PatchScalars merges each result back into the JSON arrays before an atomic write.
' ExternalIndexStore keeps one header row in corpus and one row per document, with the entry JSON
' stored apart from its float vector blob. Under Option Compare Text, every = and <> on strings in
' this file compares case-insensitively.
Option Compare Text

Imports Microsoft.Data.Sqlite
Imports ModelContextProtocol
Imports Newtonsoft.Json.Linq
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports System.Threading

Partial Friend NotInheritable Class VdmMcpKnowledgeService

    ''' <summary>
    ''' Returns an anonymous result object whose revision fields let the caller detect later
    ''' staleness. The verify and token arguments are checked twice, once before reading and once
    ''' before writing. getSchema, when supplied, is called twice so that a live schema can be
    ''' compared at both points.
    ''' </summary>
    Friend Function SaveQueryFeedback(connectionId As String, decision As String, sql As String, userRequest As String,
        columns As String(), rowCount As Integer, providerKind As String, providerVersion As String, schemaFingerprint As String,
        expectedRevision As String, selected As KnowledgeRetrievalOutcomeRecord(), repair As KnowledgeRepairLesson,
        verify As Action, token As CancellationToken, Optional parameters As VdmMcpViewParameter() = Nothing,
        Optional getSchema As Func(Of VdmMcpConnectionSnapshot) = Nothing) As Object
        ' catalog is the shared native profile path and ownedPath is this service's own profile;
        ' both are locked below, but only ownedPath is ever written.
        Dim catalog As String = ResolvePath(connectionId), ownedPath As String = ResolveOwnedPath(connectionId)
        ' Because of Option Compare Text, "Approve" or "APPROVE" also counts as approval, and the
        ' same applies to "reject" on the next line.
        Dim approved As Boolean = decision = "approve"
        If Not approved AndAlso decision <> "reject" Then
            Throw New McpException("Use approve or reject for this query result.")
        End If
        ' A vote needs a real result: at least one row, at least one column and non-blank SQL; a
        ' zero-row run cannot be voted on.
        If rowCount <= 0 OrElse columns Is Nothing OrElse columns.Length = 0 OrElse String.IsNullOrWhiteSpace(sql) Then
            Throw New McpException("No validated query result is available.")
        End If
        selected = If(selected, Array.Empty(Of KnowledgeRetrievalOutcomeRecord)())
        userRequest = If(userRequest, "").Trim()
        Dim successful As KnowledgeSuccessfulQuery = Nothing : Dim repairRecord As KnowledgeRepairLesson = Nothing
        Dim saved, savedNativeRevision, savedRevision, currentNativeRevision As String
        ' Lock order is fixed as gate, then catalog, then ownedPath; everything from the load to
        ' the write happens inside all three.
        SyncLock gate
            Using ConnectionKnowledgeProfilePersistence.Acquire(catalog)
                Using ConnectionKnowledgeProfilePersistence.Acquire(ownedPath)
                    CheckFeedbackAccess(verify, token)
                    Dim current As VdmMcpKnowledgeSources = LoadCombined(connectionId)
                    Dim displayRevision As String = current.Revision : currentNativeRevision = current.NativeRevision
                    ' The schema catalog is resolved from the loaded native document plus the live
                    ' schema, if any, so the fingerprint reflects the database as it is now.
                    Dim document As JObject = current.OwnedDocument : Dim native As ReportBuilderSchemaCatalog = FeedbackCatalog(
                     connectionId, catalog, providerKind, current.NativeDocument, If(getSchema IsNot Nothing, getSchema(), Nothing))
                    ' Ordinal comparison: a fingerprint that differs only in letter case still
                    ' makes the vote stale.
                    If Not String.Equals(If(native?.SchemaFingerprint, ""), schemaFingerprint, StringComparison.Ordinal) Then
                        Throw New McpException("The schema changed after the query ran. This vote is stale.")
                    End If
                    ' The revision only matters when the vote touches existing knowledge (selected
                    ' evidence or a repair). A plain approval with neither skips this check.
                    If (selected.Length > 0 OrElse repair IsNot Nothing) AndAlso displayRevision <> expectedRevision Then
                        Throw New McpException("Knowledge changed after this evidence was selected. This vote is stale.")
                    End If
                    ' A rejection with no selected evidence has nothing to record, so it returns
                    ' saved = False without writing and reports the unchanged revisions.
                    If Not approved AndAlso selected.Length = 0 Then
                        Return New With {decision, .saved = False, .destination = "mcp", .outcome_count = 0, .expected_revision = displayRevision, .snapshot_revision = displayRevision, .mcp_revision = current.OwnedRevision, .bridgit_revision = currentNativeRevision, .sql_executed = False}
                    End If
                    ' Three outcomes are possible. Approving without a repair gives
                    ' "approved_success", approving with a repair gives "repair_success", and
                    ' rejecting gives "user_rejected". ApplySelectedFeedback turns this outcome
                    ' into a score multiplier.
                    Dim outcome As String = If(approved, If(repair Is Nothing, "approved_success", "repair_success"), "user_rejected")
                    ' Selected candidates are checked against a snapshot of the same loaded
                    ' sources, so a candidate that was disabled or removed since selection is
                    ' refused.
                    If selected.Length > 0 Then
                        Dim selectedSnapshot As VdmMcpKnowledgeSnapshot = VdmMcpKnowledgeSnapshot.FromSources(current)
                        ApplySelectedFeedback(document, selectedSnapshot, selected, userRequest, rowCount, providerKind,
                         providerVersion, schemaFingerprint, outcome)
                    End If
                    If approved Then
                        If repair IsNot Nothing Then
                            ' A repair lesson needs a fingerprint and the failed SQL, plus at
                            ' least one of the affected table or column; otherwise the whole vote
                            ' fails before anything is written.
                            If String.IsNullOrWhiteSpace(schemaFingerprint) OrElse String.IsNullOrWhiteSpace(repair.FailedSql) _
                             OrElse (String.IsNullOrWhiteSpace(repair.AffectedTable) AndAlso String.IsNullOrWhiteSpace(repair.AffectedColumn)) Then
                                Throw New McpException("Incomplete repair validation evidence.")
                            End If
                            ' These assignments overwrite fields on the caller's repair object, so
                            ' the approved SQL becomes CorrectedSql and the vote becomes its
                            ' validation evidence.
                            repair.CorrectedSql = sql : repair.ProviderKind = providerKind : repair.ProviderVersion = providerVersion
                            repair.SchemaFingerprint = schemaFingerprint : repair.ConnectionName = connectionId
                            repair.ProfileName = connectionId : repair.SourceRequestSignature = ConnectionKnowledgeStore.BuildRequestSignature(userRequest)
                            repair.ValidationSource = VoteSource : repair.ValidatedAtUtc = DateTime.UtcNow : repair.ValidationResultRowCount = rowCount
                            repair.LessonKind = "database_sql_error" : repair.Guidance = "Use the approved correction to the query rejected with " & repair.ValidatorIssueSummary & "."
                            repair.ConfidenceScore = 0.75
                            Dim repairs As JArray = Collection(document, "repair_lessons")
                            ' The upsert is given the profile's existing lessons for the same
                            ' provider and fingerprint as merge candidates. FeedbackCandidates
                            ' throws if a matching one is disabled.
                            repairRecord = ConnectionKnowledgeStore.UpsertRepairLesson(FeedbackCandidates(Of KnowledgeRepairLesson)(repairs.OfType(Of JObject)().Where(Function(item) item("DisabledAtUtc") IsNot Nothing), providerKind, schemaFingerprint), repair)
                            ' Only the listed counters and timestamps are copied onto an existing
                            ' lesson; its other fields in the JSON stay as stored.
                            PatchScalars(repairs, repairRecord.Id, JObject.FromObject(repairRecord), "LastUsedAtUtc", "ValidatedAtUtc", "EvidenceCount", "ValidationResultRowCount", "ConfidenceScore")
                        End If
                        ' Confidence is 0.85 for a direct approval and 0.75 when the query came
                        ' from a repair; RepairLineage links it to the lesson id. The title falls
                        ' back to the first four column names joined by commas.
                        Dim sq As New KnowledgeSuccessfulQuery With {
                            .Sql = sql,
                            .UserRequest = userRequest,
                            .ProviderKind = providerKind,
                            .ProviderVersion = providerVersion,
                            .SchemaFingerprint = schemaFingerprint,
                            .ValidationSource = VoteSource,
                            .ResultRowCount = rowCount,
                            .ConfidenceScore = If(repairRecord Is Nothing, 0.85, 0.75),
                            .RepairLineage = If(repairRecord?.Id, ""),
                            .ResultColumns = columns.ToList(),
                            .Title = If(userRequest.Length > 0, userRequest, String.Join(", ", columns.Take(4)).Trim())
                        }
                        ' refs holds the parameter names the SQL actually references, matched
                        ' case-insensitively, so that parameters the query never uses are not
                        ' stored.
                        Dim refs As HashSet(Of String) = VdmMcpParameterService.References(sql).ToHashSet(StringComparer.OrdinalIgnoreCase) : Dim validationEvent As KnowledgeSuccessfulQueryValidationEvent
                        Dim existingQuery, persistedQuery As JObject
                        For Each p As VdmMcpViewParameter In If(parameters, Array.Empty(Of VdmMcpViewParameter)()).Where(Function(item) refs.Contains(item.Name))
                            Dim n As New VdmMcpViewParameter With {
                                .Name = p.Name,
                                .DataType = p.DataType,
                                .IsList = p.IsList,
                                .ListParentheses = p.ListParentheses,
                                .Required = p.Required
                            }
                            ' The next 1-based position is passed to NativeFields and reused as
                            ' Order, so the first stored parameter gets 1, the second 2, and so
                            ' on. The field indexes read here come from the array NativeFields
                            ' returns.
                            Dim fields As String() = n.NativeFields(sq.Parameters.Count + 1)
                            sq.Parameters.Add(New ViewParameter With {
                                .Name = fields(0),
                                .Type = fields(1),
                                .DataType = fields(6),
                                .ObjectIdentifier = fields(7),
                                .Enabled = True,
                                .Required = n.Required,
                                .Order = sq.Parameters.Count + 1,
                                .PromptPage = 1,
                                .DateTimePickerType = fields(20),
                                .DateFormat = fields(21),
                                .TimeFormat = fields(22)
                            })
                        Next

                        ' Each approval adds one "passed" event. RepairAttemptCount is 1 only when
                        ' a repair lesson came with the vote.
                        validationEvent = New KnowledgeSuccessfulQueryValidationEvent With {.ProviderKind = providerKind, .ProviderVersion = providerVersion, .SchemaFingerprint = schemaFingerprint, .ValidationSource = VoteSource, .Outcome = "passed", .ResultRowCount = rowCount, .RepairAttemptCount = If(repair IsNot Nothing, 1, 0)} : sq.ValidationHistory.Add(validationEvent)
                        Dim successfulRecords As JArray = Collection(document, "successful_queries")
                        successful = ConnectionKnowledgeStore.UpsertSuccessfulQuery(FeedbackCandidates(Of KnowledgeSuccessfulQuery)(successfulRecords.OfType(Of JObject)().Where(Function(item) item("DisabledAtUtc") IsNot Nothing), providerKind, schemaFingerprint), sq)
                        ' The existing record is looked up before patching so the code knows
                        ' afterwards whether the upsert merged into a stored query or PatchScalars
                        ' inserted a new one at the front.
                        existingQuery = FindFeedbackRecord(successfulRecords, successful.Id) : persistedQuery = PatchScalars(successfulRecords, successful.Id, JObject.FromObject(successful), "LastUsedAtUtc", "UseCount", "VariantCount", "ResultRowCount", "ConfidenceScore", "RepairLineage")
                        If existingQuery IsNot Nothing Then
                            ' A stored query keeps its parameters. They are only filled in when it
                            ' has none and this run found some.
                            If sq.Parameters.Count > 0 AndAlso If(TryCast(persistedQuery("Parameters"), JArray)?.Count, 0) = 0 Then persistedQuery("Parameters") = JArray.FromObject(sq.Parameters)
                            ' Newest validation event goes first. The loop then trims from the
                            ' end, so at most the 25 most recent events are kept on merged
                            ' records.
                            Dim history As JArray = FeedbackList(persistedQuery, "ValidationHistory") : history.Insert(0, JObject.FromObject(validationEvent))
                            While history.Count > 25
                                history.RemoveAt(history.Count - 1)
                            End While
                        End If
                    End If
                    ' UTF-8 without a byte-order mark, so the size limit and the hash both apply
                    ' to exactly the bytes that are written.
                    saved = document.ToString(Newtonsoft.Json.Formatting.Indented) : Dim content As Byte() = New UTF8Encoding(False).GetBytes(saved)
                    If content.Length > MaxBytes Then Throw New McpException("The knowledge profile exceeds the supported size.")
                    ' The owned revision is the hash of those bytes. The document is also built
                    ' into a snapshot here, before any file is touched.
                    savedNativeRevision = Hash(content) : VdmMcpKnowledgeSnapshot.FromDocument(document, savedNativeRevision)
                    ' The schema is checked a second time right before writing, so a change while
                    ' the JSON was being prepared aborts the vote with nothing saved.
                    CheckFeedbackAccess(verify, token) : Dim finalNative As ReportBuilderSchemaCatalog = FeedbackCatalog(
                     connectionId, catalog, providerKind, current.NativeDocument, If(getSchema IsNot Nothing, getSchema(), Nothing))
                    If If(finalNative?.SchemaFingerprint, "") <> schemaFingerprint Then
                        Throw New McpException("The schema changed during the vote. Nothing was saved.")
                    End If
                    ' The target path is checked both before and after its directory is created,
                    ' and the .bak sibling is checked as well, before WriteAtomic runs.
                    CheckPaths(ownedPath) : Directory.CreateDirectory(Path.GetDirectoryName(ownedPath)) : CheckPaths(ownedPath) : CheckPaths(ownedPath & ".bak")
                    ' This connection's entry is removed from snapshots after the write, so later
                    ' reads do not use the state from before the vote.
                    ConnectionKnowledgeProfilePersistence.WriteAtomic(ownedPath, saved) : snapshots.Remove(connectionId)
                End Using
            End Using
        End SyncLock
        ' The combined revision mixes the native revision read under the lock with the new owned
        ' hash. The caller must send it back as expectedRevision for its next evidence-bearing
        ' vote.
        savedRevision = VdmMcpKnowledgeSources.CombinedRevision(currentNativeRevision, savedNativeRevision)
        ' Ids are prefixed "mcp:" to mark them as owned-profile records. Approved votes flag that
        ' the vector index must be prepared again, because nothing here re-embeds or refreshes it.
        Return New With {decision, .saved = True, .destination = "mcp", .expected_revision = savedRevision, .snapshot_revision = savedRevision, .mcp_revision = savedNativeRevision, .bridgit_revision = currentNativeRevision,
            .successful_query_id = If(successful Is Nothing, Nothing, "mcp:" & successful.Id),
            .repair_lesson_id = If(repairRecord Is Nothing, Nothing, "mcp:" & repairRecord.Id),
            .outcome_count = selected.Length, .retrieval_index_refreshed = False,
            .retrieval_index_refresh_required = approved, .index_notice = If(approved, "Prepare the MCP external knowledge index again before using vectors for the approved query.", Nothing),
            .embedding_api_called = False, .sql_executed = False}
    End Function

    ''' <summary>
    ''' Provider is matched case-insensitively and fingerprint ordinally; a missing property counts
    ''' as "". Matching records are deserialized into T for the store's upsert, and non-matching
    ''' ones are skipped.
    ''' </summary>
    Private Shared Function FeedbackCandidates(Of T)(exact As IEnumerable(Of JObject), provider As String, fingerprint As String) As List(Of T)
        Dim values As New List(Of T)()
        For Each record As JObject In exact
            If String.Equals(If(CType(record("ProviderKind"), String), ""), provider, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(If(CType(record("SchemaFingerprint"), String), ""), fingerprint, StringComparison.Ordinal) Then
                ' A property holding JSON null does not count as disabled; any other value aborts
                ' the whole vote.
                If record("DisabledAtUtc") IsNot Nothing AndAlso record("DisabledAtUtc").Type <> JTokenType.Null Then Throw New McpException("This matching Knowledge entry is disabled.")
                values.Add(record.ToObject(Of T)())
            End If
        Next
        Return values
    End Function

    ''' <summary>
    ''' A missing or null field is replaced in place with an empty array, so callers can append
    ''' straight into the profile.
    ''' </summary>
    Private Shared Function FeedbackList(profile As JObject, field As String) As JArray
        If profile(field) Is Nothing OrElse profile(field).Type = JTokenType.Null Then profile(field) = New JArray()
        Dim values As JArray = TryCast(profile(field), JArray)
        ' An empty array is accepted. An array holding any non-object item, or a field that is not
        ' an array at all, is rejected as an unsupported layout.
        If values IsNot Nothing AndAlso Not values.Any(Function(item) item.Type <> JTokenType.Object) Then
            Return values
        End If
        Throw New McpException("Unsupported native " & field & " layout.")
    End Function

    ''' <summary>
    ''' SingleOrDefault returns Nothing when no id matches, and throws if two records share the same
    ''' id.
    ''' </summary>
    Private Shared Function FindFeedbackRecord(records As JArray, id As String) As JObject
        Return records.OfType(Of JObject)().SingleOrDefault(Function(item) VdmMcpKnowledgeSnapshot.Id(item) = id)
    End Function

    ''' <summary>
    ''' For an unknown id the full typed object is inserted at the front and returned. For a known
    ''' id, only the named scalar fields are overwritten on the stored object, or every scalar when
    ''' no names are given.
    ''' </summary>
    Private Shared Function PatchScalars(records As JArray, id As String, typed As JObject, ParamArray fields As String()) As JObject
        Dim target As JObject = FindFeedbackRecord(records, id)
        If target Is Nothing Then
            records.AddFirst(typed) : Return typed
        End If
        ' Only JValue properties are copied, so nested arrays and objects on the stored record,
        ' such as Parameters or ValidationHistory, are never replaced here.
        For Each [property] As JProperty In typed.Properties().Where(Function(item) TypeOf item.Value Is JValue)
            If fields.Length = 0 OrElse fields.Contains([property].Name) Then target([property].Name) = [property].Value.DeepClone()
        Next
        Return target
    End Function

    Private Shared Sub ApplySelectedFeedback(profile As JObject, snapshot As VdmMcpKnowledgeSnapshot, selected As KnowledgeRetrievalOutcomeRecord(), request As String, rows As Integer, provider As String, version As String, fingerprint As String, outcome As String)
        If selected.Length = 0 Then Return
        ' records is a typed copy that the store's upsert works against, while outcomeList is the
        ' live JSON that PatchScalars edits. maxScore is the highest retrieval score among the
        ' selected candidates.
        Dim outcomeList As JArray = FeedbackList(profile, "RetrievalOutcomeRecords") : Dim records As List(Of KnowledgeRetrievalOutcomeRecord) = outcomeList.ToObject(Of List(Of KnowledgeRetrievalOutcomeRecord))() : Dim maxScore As Double = selected.Max(Function(item) item.LastScore)
        For Each candidate As KnowledgeRetrievalOutcomeRecord In selected
            Dim category As String = ExternalCategory(candidate.CandidateKind)
            If category Is Nothing OrElse Not snapshot.HasActiveEntry(category, candidate.CandidateId) Then Throw New McpException("The selected Knowledge entry is unavailable.")
            ' Credit weight runs from 0.5 to 1.0 in proportion to the candidate's share of the top
            ' score. For example, with a max of 0.8, a candidate at 0.4 gives a ratio of 0.5 and a
            ' weight of 0.75. When the max is 0 or less, every candidate gets 0.75.
            Dim weight As Double = Math.Round(If(maxScore > 0, 0.5 + 0.5 * Net48.Clamp(candidate.LastScore / maxScore, 0.0, 1.0), 0.75), 4)
            ' Because weight is at least 0.5, a rejection always gives a score between -0.75 and
            ' -0.375. A repair success gives at most 0.85, and a plain approval gives at most 1.0.
            Dim score As Double = If(outcome = "user_rejected", -0.75, If(outcome = "repair_success", 0.85, 1.0)) * weight
            Dim typed As New KnowledgeRetrievalOutcomeRecord With {
                .CandidateKind = candidate.CandidateKind,
                .CandidateId = candidate.CandidateId,
                .RequestText = request,
                .RequestSignature = ConnectionKnowledgeStore.BuildRequestSignature(request),
                .StageName = "execute_query",
                .SelectionRole = "selected",
                .SelectionSource = "model_selected_candidate",
                .EvidenceCount = 1,
                .ProviderKind = provider,
                .ProviderVersion = version,
                .SchemaFingerprint = fingerprint,
                .OutcomeScoreTotal = score,
                .LastOutcomeScore = score,
                .LastOutcomeKind = outcome,
                .LastResultRowCount = rows,
                .LastScore = candidate.LastScore,
                .LastOutcomeCreditWeight = weight
            }
            ' A positive score happens exactly when the outcome is not a rejection, so each
            ' candidate gets one positive or one negative evidence count.
            If score > 0 Then
                typed.PositiveEvidenceCount = 1 : typed.LastPositiveAtUtc = DateTime.UtcNow
            Else
                typed.NegativeEvidenceCount = 1 : typed.LastNegativeAtUtc = DateTime.UtcNow
            End If
            ' The upsert merges with a prior record for the same candidate and request, or returns
            ' Nothing when the candidate has no usable identity, which aborts the vote.
            Dim persisted As KnowledgeRetrievalOutcomeRecord = ConnectionKnowledgeStore.UpsertRetrievalOutcomeRecord(records, typed)
            If persisted Is Nothing Then Throw New McpException("The selected evidence lacks a native retrieval identity.")
            PatchScalars(outcomeList, persisted.Id, JObject.FromObject(persisted))
        Next
    End Sub

    Partial Private NotInheritable Class ExternalIndexStore
        Implements IDisposable

        ''' <summary>
        ''' 512 MiB, which is 536,870,912 bytes; the file size and the page limit below are both
        ''' checked against it.
        ''' </summary>
        Private Const MaximumBytes As Long = 512L * 1024 * 1024
        Private ReadOnly connection As SqliteConnection

        ''' <summary>
        ''' Pooling is off, so disposing the store really closes the file, and the 5-second default
        ''' timeout limits waits on a busy database. A path that does not exist makes
        ''' FileInfo.Length throw before any connection is made.
        ''' </summary>
        Friend Sub New(path As String, mode As SqliteOpenMode)
            If New FileInfo(path).Length > MaximumBytes Then Throw New McpException("External knowledge database exceeds 512 MiB.")
            connection = New SqliteConnection((New SqliteConnectionStringBuilder With {
                .DataSource = path,
                .Mode = mode,
                .Pooling = False,
                .DefaultTimeout = 5
            }).ToString())
            Try
                connection.Open()
                ' Read-only opens skip this step. For writable opens, the page limit stops SQLite
                ' from growing the file past the cap.
                If mode <> SqliteOpenMode.ReadOnly Then
                    Using command As SqliteCommand = Me.Command("PRAGMA page_size")
                        ' For example, a page size of 4096 gives a limit of 131,072 pages.
                        Dim limit As Long = MaximumBytes \ CLng(command.ExecuteScalar())
                        Using maximum As SqliteCommand = Me.Command("PRAGMA max_page_count=" & limit.ToString(System.Globalization.CultureInfo.InvariantCulture))
                            ' SQLite will not lower max_page_count below the current page count,
                            ' so a returned value above the limit means the file is already larger
                            ' than the cap.
                            If CLng(maximum.ExecuteScalar()) > limit Then Throw New McpException("External knowledge database exceeds 512 MiB.")
                        End Using
                    End Using
                End If
            Catch ex As Exception
                ' The connection is disposed before rethrowing, because the caller never receives
                ' a store it could dispose itself.
                connection.Dispose()
                Throw
            End Try
        End Sub

        Private Function Command(sql As String, Optional transaction As SqliteTransaction = Nothing) As SqliteCommand
            Dim cmd As SqliteCommand = connection.CreateCommand() : cmd.CommandText = sql : cmd.Transaction = transaction : Return cmd
        End Function

        ''' <summary>
        ''' The header lives in the single corpus row with id 1. revision is set through ByRef
        ''' before the header is validated.
        ''' </summary>
        Friend Function ReadHeader(ByRef revision As String) As VdmMcpKnowledgeService.ExternalIndex
            Using cmd As SqliteCommand = Command("SELECT revision, header FROM corpus WHERE id=1")
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    If Not reader.Read() Then Throw New InvalidDataException("External knowledge header is missing.")
                    revision = reader.GetString(0) : Dim header As VdmMcpKnowledgeService.ExternalIndex = JsonSerializer.Deserialize(Of VdmMcpKnowledgeService.ExternalIndex)(reader.GetString(1))
                    Dim parsed As Guid
                    ' Only version 2 headers are accepted. Their embedded index must have an
                    ' Entries list that is empty, because entries live in the documents table. The
                    ' revision must be a 32-digit hex Guid in "N" format.
                    If header Is Nothing OrElse header.Version <> 2 OrElse header.Index?.Entries Is Nothing OrElse header.Index.Entries.Count <> 0 OrElse Not Guid.TryParseExact(revision, "N", parsed) Then
                        Throw New InvalidDataException("Invalid external knowledge header.")
                    End If
                    Return header
                End Using
            End Using
        End Function

        ''' <summary>
        ''' count(vector) skips NULLs, so the pair is the number of documents and the number of
        ''' those that have an embedding. The optional transaction lets a writer read counts inside
        ''' its own transaction.
        ''' </summary>
        Friend Function Counts(Optional transaction As SqliteTransaction = Nothing) As (Integer, Integer)
            Using cmd As SqliteCommand = Command("SELECT count(*), count(vector) FROM documents", transaction)
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    reader.Read() : Return (reader.GetInt32(0), reader.GetInt32(1))
                End Using
            End Using
        End Function

        Friend Function Page(offset As Integer, limit As Integer) As Object()
            Dim values As New List(Of Object)()
            ' Rows are paged in ordinal order, and has_embedding comes straight from whether the
            ' vector column is NULL.
            Using cmd As SqliteCommand = Command("SELECT id, category, source_id, text_revision, characters, vector IS NOT NULL FROM documents ORDER BY ordinal LIMIT $limit OFFSET $offset")
                cmd.Parameters.AddWithValue("$limit", limit) : cmd.Parameters.AddWithValue("$offset", offset)
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        values.Add(New With {.document_id = reader.GetString(0), .category = reader.GetString(1), .entry_id = reader.GetString(2), .text_revision = reader.GetString(3), .characters = reader.GetInt32(4), .has_embedding = reader.GetBoolean(5)})
                    End While
                End Using
            End Using
            Return values.ToArray()
        End Function

        Friend Function ReadEntry(id As String, Optional dimensions As Integer = 0) As KnowledgeRetrievalIndexEntry
            ' With zero dimensions the vector column is not read, so the entry comes back without
            ' an embedding. A missing id returns Nothing, and a null id is queried as "".
            Dim sql As String = If(dimensions > 0, "SELECT entry, vector FROM documents WHERE id=$id", "SELECT entry, NULL FROM documents WHERE id=$id")
            Using cmd As SqliteCommand = Command(sql)
                cmd.Parameters.AddWithValue("$id", If(id, ""))
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    Return If(reader.Read(), DecodeEntry(reader, dimensions), Nothing)
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Only rows with a vector are read, in ordinal order. Cancellation is checked before each
        ''' row is decoded.
        ''' </summary>
        Friend Function ReadEmbeddedEntries(dimensions As Integer, token As CancellationToken) As List(Of KnowledgeRetrievalIndexEntry)
            Dim values As New List(Of KnowledgeRetrievalIndexEntry)()
            Using cmd As SqliteCommand = Command("SELECT entry, vector FROM documents WHERE vector IS NOT NULL ORDER BY ordinal")
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        token.ThrowIfCancellationRequested() : values.Add(DecodeEntry(reader, dimensions))
                    End While
                End Using
            End Using
            Return values
        End Function

        ''' <summary>
        ''' The stored JSON must carry an empty, non-null Embedding list; the real vector comes from
        ''' the blob column when one is present.
        ''' </summary>
        Private Shared Function DecodeEntry(reader As SqliteDataReader, dimensions As Integer) As KnowledgeRetrievalIndexEntry
            Dim entry As KnowledgeRetrievalIndexEntry = JsonSerializer.Deserialize(Of KnowledgeRetrievalIndexEntry)(reader.GetString(0))
            If entry?.Embedding Is Nothing OrElse entry.Embedding.Count <> 0 Then Throw New InvalidDataException("Invalid external knowledge entry.")
            If Not reader.IsDBNull(1) Then
                Dim bytes As Byte() = DirectCast(reader.GetValue(1), Byte())
                ' The blob must be exactly 4 bytes per dimension, so 1536 dimensions need 6144
                ' bytes. The bytes are copied directly into a Single array.
                If bytes.Length <> dimensions * 4 Then Throw New InvalidDataException("Invalid external knowledge vector length.")
                Dim vector(dimensions - 1) As Single : Buffer.BlockCopy(bytes, 0, vector, 0, bytes.Length) : entry.Embedding = New List(Of Single)(vector)
            End If
            Return entry
        End Function

        ''' <summary>
        ''' Parameters are cleared first so a single prepared command can be rebound for each entry.
        ''' </summary>
        Private Shared Sub BindEntry(cmd As SqliteCommand, entry As KnowledgeRetrievalIndexEntry, token As CancellationToken)
            token.ThrowIfCancellationRequested() : cmd.Parameters.Clear()
            Dim vectors As List(Of Single) = entry.Embedding : Dim blob As Byte() = Nothing
            If vectors.Count > 0 Then
                Dim values As Single() = vectors.ToArray() : blob = New Byte(values.Length * 4 - 1) {} : Buffer.BlockCopy(values, 0, blob, 0, blob.Length)
            End If
            ' Embedding is emptied only while serializing, so the JSON always has an empty list,
            ' which is what DecodeEntry requires. Finally puts the caller's vector back even if
            ' serialization throws.
            entry.Embedding = New List(Of Single)()
            Try
                cmd.Parameters.AddWithValue("$entry", JsonSerializer.Serialize(entry))
            Finally
                entry.Embedding = vectors
            End Try
            ' An entry with no embedding is stored with a NULL vector, which Counts, Page and
            ' ReadEmbeddedEntries all treat as "not embedded".
            cmd.Parameters.Add("$vector", SqliteType.Blob).Value = If(CObj(blob), DBNull.Value)
            cmd.Parameters.AddWithValue("$id", VdmMcpKnowledgeService.DocumentId(entry))
        End Sub

    End Class
End Class
