' Keeps one connection's knowledge in a folder named after the sanitized connection name: a JSON
' profile and a SQLite file holding the retrieval index and cached schema catalogs. Every read
' first asks ConnectionKnowledgePersistenceScope for a session copy and only then falls back to
' disk, and in SessionOverlay mode every write goes to that scope and leaves the files alone.
' Profile loads and saves run inside the scope returned by
' ConnectionKnowledgeProfilePersistence.Acquire for the profile path. Saves merge with the
' persisted JSON, run maintenance, deduplicate and cap the learned lists, then refresh the
' retrieval index. The shared helpers at the end merge join rules and record learned join evidence
' from SQL.
Imports System.IO
Imports System.Globalization
Imports Newtonsoft.Json

Partial Public Class ConnectionKnowledgeStore

    Private ReadOnly _connectionName As String
    Private ReadOnly _rootPath As String
    Private ReadOnly _profilePath As String
    Private ReadOnly _indexDbPath As String

    ''' <summary>
    ''' Passing Nothing for the directory makes the other constructor use
    ''' GlobalVars.VDMSettings.KnowledgeDirectory.
    ''' </summary>
    Public Sub New(connectionName As String)
        Me.New(connectionName, Nothing)
    End Sub

    ''' <summary>
    ''' A Nothing name becomes "" and is trimmed, so " Sales " is stored as "Sales". The folder and
    ''' both file names all use the same sanitized segment, giving
    ''' &lt;dir&gt;\&lt;seg&gt;\&lt;seg&gt;.knowledge.json and &lt;seg&gt;.knowledge.index.db.
    ''' </summary>
    Public Sub New(connectionName As String, knowledgeDirectory As String)
        ConnectionKnowledgePersistenceScope.LogCurrentModeOnce()

        _connectionName = If(connectionName, "").Trim()

        Dim safeConnectionName = SanitizePathSegment(_connectionName)
        _rootPath = Path.Combine(If(knowledgeDirectory, GlobalVars.VDMSettings.KnowledgeDirectory), safeConnectionName)
        _profilePath = Path.Combine(_rootPath, $"{safeConnectionName}.knowledge.json")
        _indexDbPath = Path.Combine(_rootPath, $"{safeConnectionName}.knowledge.index.db")
    End Sub

    ''' <summary>
    ''' Runs the load inside the same Acquire scope that SaveProfile and UpdateProfile use.
    ''' </summary>
    Public Function LoadProfile() As ConnectionKnowledgeProfile
        Using ConnectionKnowledgeProfilePersistence.Acquire(_profilePath)
            Return LoadProfileCore()
        End Using
    End Function

    ''' <summary>
    ''' Source order is session JSON, then the disk file, then a new empty profile. Each result is
    ''' normalized and passed to Remember with the JSON it came from. The fallback passes Nothing
    ''' because nothing was persisted. Malformed JSON is not caught here, so a JsonException reaches
    ''' the caller.
    ''' </summary>
    Private Function LoadProfileCore() As ConnectionKnowledgeProfile
        EnsureDirectories()

        Dim json As String = Nothing
        ' JSON that deserializes to Nothing, such as the literal null, does not stop the load; it
        ' falls through to the disk file.
        If ConnectionKnowledgePersistenceScope.TryLoadProfileJson(_connectionName, json) Then
            Dim cachedProfile = JsonConvert.DeserializeObject(Of ConnectionKnowledgeProfile)(json)
            If cachedProfile IsNot Nothing Then
                NormalizeProfile(cachedProfile)
                ConnectionKnowledgeProfilePersistence.Remember(cachedProfile, _profilePath, json)
                Return cachedProfile
            End If
        End If

        If File.Exists(_profilePath) Then
            Dim diskJson = File.ReadAllText(_profilePath)
            Dim profile = JsonConvert.DeserializeObject(Of ConnectionKnowledgeProfile)(diskJson)
            If profile IsNot Nothing Then
                NormalizeProfile(profile)
                ConnectionKnowledgeProfilePersistence.Remember(profile, _profilePath, diskJson)
                Return profile
            End If
        End If

        Dim fallback = New ConnectionKnowledgeProfile With {
            .ConnectionName = _connectionName
        }
        NormalizeProfile(fallback)
        ConnectionKnowledgeProfilePersistence.Remember(fallback, _profilePath, Nothing)
        Return fallback
    End Function

    ''' <summary>
    ''' The index refresh runs after the Acquire scope is released. Its failures are swallowed, so
    ''' the call still succeeds once the profile itself is written.
    ''' </summary>
    Public Sub SaveProfile(profile As ConnectionKnowledgeProfile, Optional updateRetrievalIndex As Boolean = True)
        If profile Is Nothing Then
            Throw New ArgumentNullException(NameOf(profile))
        End If

        Using ConnectionKnowledgeProfilePersistence.Acquire(_profilePath)
            SaveProfileCore(profile)
        End Using

        If updateRetrievalIndex Then
            RefreshIndexAfterSave()
        End If
    End Sub

    ''' <summary>
    ''' Load, modify and save happen inside one Acquire scope, so the callback always edits the
    ''' latest persisted state. If the callback returns False, both the save and the index refresh
    ''' are skipped. The returned object is the instance the callback edited; after a save it has
    ''' been repopulated with the merged result.
    ''' </summary>
    Public Function UpdateProfile(update As Func(Of ConnectionKnowledgeProfile, Boolean), Optional updateRetrievalIndex As Boolean = True) As ConnectionKnowledgeProfile
        If update Is Nothing Then
            Throw New ArgumentNullException(NameOf(update))
        End If

        Dim profile As ConnectionKnowledgeProfile
        Dim changed As Boolean
        Using ConnectionKnowledgeProfilePersistence.Acquire(_profilePath)
            profile = LoadProfileCore()
            changed = update(profile)
            If changed Then
                SaveProfileCore(profile)
            End If
        End Using

        If changed Then
            If updateRetrievalIndex Then
                RefreshIndexAfterSave()
            End If
        End If
        Return profile
    End Function

    ''' <summary>
    ''' Swallowing exceptions keeps an index failure from turning a completed profile save into an
    ''' error.
    ''' </summary>
    Private Sub RefreshIndexAfterSave()
        Try
            KnowledgeRetrievalIndexService.UpdatePersistedIndexFromStore(_connectionName)
        Catch
        End Try
    End Sub

    Private Sub SaveProfileCore(profile As ConnectionKnowledgeProfile)
        EnsureDirectories()
        Dim previousDiscoverySql As String = Nothing
        Dim persistedJsonForComparison As String = Nothing
        ' The baseline for comparison is the session JSON when there is one; the disk file is read
        ' only when the scope has none.
        If Not ConnectionKnowledgePersistenceScope.TryLoadProfileJson(_connectionName, persistedJsonForComparison) AndAlso File.Exists(_profilePath) Then
            persistedJsonForComparison = File.ReadAllText(_profilePath)
        End If
        ' A blank baseline leaves previousDiscoverySql as Nothing, and that later forces the
        ' schema cache to be invalidated.
        If Not String.IsNullOrWhiteSpace(persistedJsonForComparison) Then
            Try
                Dim previousProfile = JsonConvert.DeserializeObject(Of ConnectionKnowledgeProfile)(persistedJsonForComparison)
                ' A baseline that deserializes to Nothing or fails to parse aborts the save, so an
                ' unreadable profile is never overwritten.
                If previousProfile Is Nothing Then
                    Throw New InvalidDataException("The saved knowledge profile is invalid. Your changes were not saved.")
                End If
                previousDiscoverySql = If(previousProfile?.SchemaDiscoveryQuery, "").Trim()
            Catch ex As JsonException
                Throw New InvalidDataException("The saved knowledge profile is invalid. Your changes were not saved.", ex)
            End Try
        End If

        NormalizeProfile(profile)
        ' Merge may return a different object than the one it receives, so the caller's instance
        ' is kept here to be refreshed afterwards.
        Dim requestedProfile As ConnectionKnowledgeProfile = profile
        profile = ConnectionKnowledgeProfilePersistence.Merge(profile, _profilePath, persistedJsonForComparison, AddressOf NormalizeProfile)
        ' The catalog is looked up with the merged profile's discovery query. It is Nothing when
        ' the query is blank or no catalog is stored, and it is passed to maintenance as is.
        Dim schemaCatalog = LoadSchemaCatalog(profile.SchemaDiscoveryQuery)
        Dim maintenanceService = New ConnectionKnowledgeMaintenanceService()
        maintenanceService.Maintain(
            profile,
            schemaCatalog,
            KnowledgeMaintenanceMode.ApplySafeRepairs)

        ' Deduplication runs after maintenance, so the serialized JSON holds the merged and capped
        ' lists.
        profile.JoinRules = DeduplicateJoinRules(profile.JoinRules)
        profile.LearnedJoinEvidence = DeduplicateLearnedJoinEvidence(profile.LearnedJoinEvidence)
        profile.ExampleReports = DeduplicateExampleReports(profile.ExampleReports)
        profile.SuccessfulQueries = DeduplicateSuccessfulQueries(profile.SuccessfulQueries)
        profile.RepairLessons = DeduplicateRepairLessons(profile.RepairLessons)
        profile.UserMemories = DeduplicateUserMemories(profile.UserMemories)
        profile.SchemaVocabulary = DeduplicateSchemaVocabulary(profile.SchemaVocabulary)
        profile.PayloadOptimizationRecords = DeduplicatePayloadOptimizationRecords(profile.PayloadOptimizationRecords)
        profile.RetrievalOutcomeRecords = DeduplicateRetrievalOutcomeRecords(profile.RetrievalOutcomeRecords)
        profile.LearningCandidates = DeduplicateLearningCandidates(profile.LearningCandidates)

        Dim json = JsonConvert.SerializeObject(profile, Formatting.Indented)
        ' SessionOverlay mode keeps the new JSON only in the session scope; every other mode
        ' writes the disk file through WriteAtomic.
        If ConnectionKnowledgePersistenceScope.Mode = KnowledgePersistenceMode.SessionOverlay Then
            ConnectionKnowledgePersistenceScope.SaveProfileJson(_connectionName, json)
        Else
            ConnectionKnowledgeProfilePersistence.WriteAtomic(_profilePath, json)
        End If
        If Not Object.ReferenceEquals(profile, requestedProfile) Then
            ' ObjectCreationHandling.Replace makes the caller's lists be replaced by the saved
            ' ones instead of having items appended to them.
            JsonConvert.PopulateObject(
                json,
                requestedProfile,
                New JsonSerializerSettings With {.ObjectCreationHandling = ObjectCreationHandling.Replace})
            requestedProfile.ConcurrentChangesMerged = profile.ConcurrentChangesMerged
        End If
        ' Remember receives the caller's instance together with the exact JSON just written.
        ConnectionKnowledgeProfilePersistence.Remember(requestedProfile, _profilePath, json)
        Dim currentDiscoverySql = If(profile.SchemaDiscoveryQuery, "").Trim()
        ' Both sides are trimmed and compared by ordinal. "SELECT a " against "SELECT a" keeps the
        ' cache, "select a" against "SELECT a" clears it, and a missing baseline (Nothing) always
        ' clears it.
        If previousDiscoverySql Is Nothing OrElse Not String.Equals(previousDiscoverySql, currentDiscoverySql, StringComparison.Ordinal) Then
            ReportBuilderSchemaContextService.InvalidateCatalogCache(_connectionName)
            ClearSchemaCatalog()
        End If
    End Sub

    ''' <summary>
    ''' A Nothing list becomes empty, and records with no RequestShapeSignature are dropped. Records
    ''' are grouped case-insensitively by request and decision signature, and the most recently seen
    ''' record in each group absorbs the rest, which mutates it in place. Example: counts 3 and -1
    ''' with scores 2 and -5 give an EvidenceCount of 3, because negatives are clamped to zero, and
    ''' an OutcomeScoreTotal of -3. Only the 500 most recently seen groups are kept.
    ''' </summary>
    Private Shared Function DeduplicatePayloadOptimizationRecords(records As List(Of KnowledgePayloadOptimizationRecord)) As List(Of KnowledgePayloadOptimizationRecord)
        If records Is Nothing Then Return New List(Of KnowledgePayloadOptimizationRecord)()

        Return records _
            .Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.RequestShapeSignature)) _
            .GroupBy(Function(item) $"{item.RequestShapeSignature}|{item.PayloadDecisionSignature}", StringComparer.OrdinalIgnoreCase) _
            .Select(Function(group)
                        Dim items = group.OrderByDescending(Function(item) item.LastSeenAtUtc).ToList()
                        Dim record = items.First()
                        record.EvidenceCount = items.Sum(Function(item) Math.Max(0, item.EvidenceCount))
                        record.OutcomeScoreTotal = items.Sum(Function(item) item.OutcomeScoreTotal)
                        record.LastSuccessfulAtUtc = items _
                            .Where(Function(item) item.LastSuccessfulAtUtc.HasValue) _
                            .Select(Function(item) item.LastSuccessfulAtUtc.Value) _
                            .OrderByDescending(Function(value) value) _
                            .Cast(Of DateTime?)() _
                            .FirstOrDefault()
                        record.LastFailureAtUtc = items _
                            .Where(Function(item) item.LastFailureAtUtc.HasValue) _
                            .Select(Function(item) item.LastFailureAtUtc.Value) _
                            .OrderByDescending(Function(value) value) _
                            .Cast(Of DateTime?)() _
                            .FirstOrDefault()
                        Return record
                    End Function) _
            .OrderByDescending(Function(item) item.LastSeenAtUtc) _
            .Take(500) _
            .ToList()
    End Function

    ''' <summary>
    ''' Each input item goes through CloneRetrievalOutcomeRecord before UpsertRetrievalOutcomeRecord
    ''' folds it into the working list. The result is sorted newest first, ties are broken by higher
    ''' OutcomeScoreTotal, and the list is capped at 750.
    ''' </summary>
    Private Shared Function DeduplicateRetrievalOutcomeRecords(records As IEnumerable(Of KnowledgeRetrievalOutcomeRecord)) As List(Of KnowledgeRetrievalOutcomeRecord)
        Dim deduplicated As New List(Of KnowledgeRetrievalOutcomeRecord)()
        If records Is Nothing Then Return deduplicated

        For Each item In records
            UpsertRetrievalOutcomeRecord(deduplicated, CloneRetrievalOutcomeRecord(item))
        Next

        Return deduplicated _
            .OrderByDescending(Function(item) item.LastSeenAtUtc) _
            .ThenByDescending(Function(item) item.OutcomeScoreTotal) _
            .Take(750) _
            .ToList()
    End Function

    ''' <summary>
    ''' The session index wins when present. Otherwise a missing database file or any read error
    ''' returns Nothing, so callers must handle Nothing.
    ''' </summary>
    Friend Function LoadRetrievalIndex(Optional categories As IEnumerable(Of String) = Nothing) As KnowledgeRetrievalIndex
        EnsureDirectories()
        Dim cached As KnowledgeRetrievalIndex = Nothing
        If ConnectionKnowledgePersistenceScope.TryLoadRetrievalIndex(_connectionName, cached) Then Return cached

        Dim store As New KnowledgeRetrievalSqliteStore()
        If File.Exists(_indexDbPath) Then
            Try
                Return store.LoadIndex(_indexDbPath, categories, False)
            Catch
                Return Nothing
            End Try
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Outside SessionOverlay mode the stamp is the file length and the UTC write-time ticks joined
    ''' by a colon, for example "40960:" followed by the ticks. A missing file or an I/O error gives
    ''' "".
    ''' </summary>
    Friend Function GetRetrievalIndexStamp() As String
        EnsureDirectories()
        If ConnectionKnowledgePersistenceScope.Mode = KnowledgePersistenceMode.SessionOverlay Then
            Return ConnectionKnowledgePersistenceScope.GetOverlayStamp(_connectionName)
        End If
        If Not File.Exists(_indexDbPath) Then Return ""
        Try
            Dim info As New FileInfo(_indexDbPath)
            Return $"{info.Length.ToString(CultureInfo.InvariantCulture)}:{info.LastWriteTimeUtc.Ticks.ToString(CultureInfo.InvariantCulture)}"
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Unlike the load methods, this does not catch store errors, so they reach the caller.
    ''' </summary>
    Friend Sub SaveRetrievalIndex(index As KnowledgeRetrievalIndex)
        EnsureDirectories()
        If ConnectionKnowledgePersistenceScope.Mode = KnowledgePersistenceMode.SessionOverlay Then
            ConnectionKnowledgePersistenceScope.SaveRetrievalIndex(_connectionName, index)
        Else
            Dim store As New KnowledgeRetrievalSqliteStore()
            store.SaveIndex(_indexDbPath, index)
        End If
    End Sub

    ''' <summary>
    ''' Catalogs are keyed by the discovery SQL exactly as passed; it is not trimmed here. A blank
    ''' query returns Nothing before any lookup is made.
    ''' </summary>
    Friend Function LoadSchemaCatalog(discoverySql As String) As ReportBuilderSchemaCatalog
        EnsureDirectories()

        If String.IsNullOrWhiteSpace(discoverySql) Then
            Return Nothing
        End If

        Dim cached As ReportBuilderSchemaCatalog = Nothing
        If ConnectionKnowledgePersistenceScope.TryLoadSchemaCatalog(_connectionName, discoverySql, cached) Then Return cached

        If Not File.Exists(_indexDbPath) Then Return Nothing

        Dim store As New KnowledgeRetrievalSqliteStore()
        Try
            Return store.LoadSchemaCatalog(_indexDbPath, discoverySql, False)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A blank query or a Nothing catalog is a silent no-op, though the directories are still
    ''' created first.
    ''' </summary>
    Friend Sub SaveSchemaCatalog(discoverySql As String, catalog As ReportBuilderSchemaCatalog)
        EnsureDirectories()

        If String.IsNullOrWhiteSpace(discoverySql) OrElse catalog Is Nothing Then
            Return
        End If

        If ConnectionKnowledgePersistenceScope.Mode = KnowledgePersistenceMode.SessionOverlay Then
            ConnectionKnowledgePersistenceScope.SaveSchemaCatalog(_connectionName, discoverySql, catalog)
            Return
        End If

        Dim store As New KnowledgeRetrievalSqliteStore()
        store.SaveSchemaCatalog(_indexDbPath, discoverySql, catalog)
    End Sub

    ''' <summary>
    ''' The whole stored catalog is cleared, not one query's entry. A missing file means there is
    ''' nothing to clear, and store errors are ignored.
    ''' </summary>
    Friend Sub ClearSchemaCatalog()
        EnsureDirectories()
        If ConnectionKnowledgePersistenceScope.Mode = KnowledgePersistenceMode.SessionOverlay Then
            ConnectionKnowledgePersistenceScope.ClearSchemaCatalog(_connectionName)
            Return
        End If
        If Not File.Exists(_indexDbPath) Then Return

        Dim store As New KnowledgeRetrievalSqliteStore()
        Try
            store.ClearSchemaCatalog(_indexDbPath)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The first existing rule that Matches the incoming one is merged and keeps its stored Id. The
    ''' enabled and preferred flags are copied from the incoming rule only when it carries the same
    ''' Id, compared case-insensitively. A match under a different Id keeps whatever MergeJoinRules
    ''' produced. A new rule is cloned and, if its Id is blank, gets a 32-character hex GUID. The
    ''' stored instance is returned.
    ''' </summary>
    Public Shared Function UpsertJoinRule(existingRules As List(Of KnowledgeJoinRule), joinRule As KnowledgeJoinRule) As KnowledgeJoinRule
        If existingRules Is Nothing Then
            Throw New ArgumentNullException(NameOf(existingRules))
        End If
        If joinRule Is Nothing Then
            Throw New ArgumentNullException(NameOf(joinRule))
        End If

        Dim index As Integer = existingRules.FindIndex(Function(rule) rule.Matches(joinRule))
        If index >= 0 Then
            Dim existingId = existingRules(index).Id
            Dim mergedRule = MergeJoinRules(existingRules(index), joinRule)
            mergedRule.Id = existingId
            If String.Equals(existingId, joinRule.Id, StringComparison.OrdinalIgnoreCase) Then
                mergedRule.IsEnabled = joinRule.IsEnabled
                mergedRule.IsPreferred = joinRule.IsPreferred
            End If
            existingRules(index) = mergedRule
            Return mergedRule
        End If

        Dim added = CloneJoinRule(joinRule)
        added.Id = If(String.IsNullOrWhiteSpace(added.Id), Guid.NewGuid().ToString("N"), added.Id)
        existingRules.Add(added)
        Return added
    End Function

    ''' <summary>
    ''' Imported reports are recorded as neither validated nor repair-validated. The source name
    ''' falls back from the view name, to the report name, to a fixed label.
    ''' </summary>
    Public Shared Function RecordLearnedJoinsFromExampleReport(profile As ConnectionKnowledgeProfile, exampleReport As KnowledgeExampleReport) As Integer
        If profile Is Nothing OrElse exampleReport Is Nothing OrElse String.IsNullOrWhiteSpace(exampleReport.SqlTemplate) Then Return 0

        Dim sourceName = FirstNonEmpty(exampleReport.SourceViewName, exampleReport.Name, "Imported VDM report")
        Return RecordLearnedJoinsFromSql(profile, exampleReport.SqlTemplate, "imported_vdm", sourceName, exampleReport.Id, False, False)
    End Function

    ''' <summary>
    ''' Approved queries count as validated, and as repair-validated when RepairLineage is
    ''' non-blank.
    ''' </summary>
    Public Shared Function RecordLearnedJoinsFromSuccessfulQuery(profile As ConnectionKnowledgeProfile, successfulQuery As KnowledgeSuccessfulQuery) As Integer
        If profile Is Nothing OrElse successfulQuery Is Nothing OrElse String.IsNullOrWhiteSpace(successfulQuery.Sql) Then Return 0

        Return RecordLearnedJoinsFromSql(
            profile,
            successfulQuery.Sql,
            "successful_query",
            FirstNonEmpty(successfulQuery.Description, successfulQuery.UserRequest, "Approved successful query"),
            successfulQuery.Id,
            True,
            Not String.IsNullOrWhiteSpace(successfulQuery.RepairLineage))
    End Function

    ''' <summary>
    ''' The catalog comes from a new store that uses the default knowledge directory. It is loaded
    ''' only when both the connection name and the discovery query are present; otherwise
    ''' canonicalization gets Nothing.
    ''' </summary>
    Private Shared Function RecordLearnedJoinsFromSql(
            profile As ConnectionKnowledgeProfile,
            sql As String,
            sourceKind As String,
            sourceName As String,
            sourceId As String,
            isValidatedSuccessfulQuery As Boolean,
            isRepairValidated As Boolean) As Integer
        If profile Is Nothing Then Return 0
        If profile.JoinRules Is Nothing Then profile.JoinRules = New List(Of KnowledgeJoinRule)()
        If profile.LearnedJoinEvidence Is Nothing Then profile.LearnedJoinEvidence = New List(Of KnowledgeLearnedJoinEvidence)()

        Dim inferredRules = ExtractLearnedJoinRules(sql)
        Dim catalog As ReportBuilderSchemaCatalog = Nothing
        If Not String.IsNullOrWhiteSpace(profile.ConnectionName) AndAlso Not String.IsNullOrWhiteSpace(profile.SchemaDiscoveryQuery) Then
            catalog = New ConnectionKnowledgeStore(profile.ConnectionName).LoadSchemaCatalog(profile.SchemaDiscoveryQuery)
        End If

        Dim recordedCount = 0
        For Each inferredRule In inferredRules
            Dim canonicalTable As String = Nothing
            ' Evidence is recorded whether or not the rule canonicalizes. Only canonicalized rules
            ' are offered for promotion; the others are reset to "observed" with no promoted rule
            ' Id.
            Dim isCanonicalized = ConnectionKnowledgeMaintenanceService.TryCanonicalizeJoinRule(inferredRule, catalog, canonicalTable)
            Dim evidence = UpsertLearnedJoinEvidence(profile.LearnedJoinEvidence, inferredRule, sourceKind, sourceName, sourceId, isValidatedSuccessfulQuery, isRepairValidated)
            If evidence IsNot Nothing Then
                If isCanonicalized Then
                    PromoteLearnedJoinEvidenceIfReady(profile, evidence, catalog)
                Else
                    evidence.State = "observed"
                    evidence.PromotedJoinRuleId = ""
                End If
                ' The count is of evidence entries recorded, not of promotions.
                recordedCount += 1
            End If
        Next

        Return recordedCount
    End Function
End Class
