' Editor operations on a connection's stored knowledge profile. Most public methods pass a mutate
' callback to UpdateStoredProfileAsync, which loads a fresh profile on a worker thread, runs the
' callback and saves only when it returns True. The Create helpers build unsaved items that
' callers then hand to the matching Upsert method. Items are looked up by SameId. An exception
' thrown inside a callback faults the returned task, and nothing is saved.
Partial Public Class ConnectionKnowledgeStore

    ''' <summary>
    ''' The key two join rules share when they describe the same relationship: join type plus both
    ''' endpoints, each in its place (UpsertJoinRule merges a match From with From and To with To).
    ''' Blank parts keep their position.
    ''' </summary>
    Friend Shared Function GetEffectiveJoinRuleScopeSignature(rule As KnowledgeJoinRule) As String
        ' Every Nothing rule shares the empty signature.
        If rule Is Nothing Then Return ""
        Dim joinType = NormalizeJoinType(rule.JoinType)
        ' The From and To ends stay in their own slots, so a rule from A to B and one from B to A
        ' get different signatures and are never treated as the same relationship.
        Dim fromEnd = NormalizeRequestSignature(rule.FromTable) & "." & NormalizeRequestSignature(rule.FromColumn)
        Dim toEnd = NormalizeRequestSignature(rule.ToTable) & "." & NormalizeRequestSignature(rule.ToColumn)
        Return String.Join("|", {joinType, fromEnd, toEnd})
    End Function

    ''' <summary>
    ''' Two learned-join sources are the same when kind matches and, if either has an id, the ids
    ''' match; sources without ids match on name. Case is ignored.
    ''' </summary>
    Private Shared Function SourceMatches(existing As KnowledgeLearnedJoinSource, candidate As KnowledgeLearnedJoinSource) As Boolean
        ' A Nothing on either side never matches, even when both are Nothing.
        If existing Is Nothing OrElse candidate Is Nothing Then Return False
        If Not String.Equals(existing.SourceKind, candidate.SourceKind, StringComparison.OrdinalIgnoreCase) Then Return False
        ' Once either side has an id, the ids alone decide, so a source with an id never matches
        ' one without.
        If Not String.IsNullOrWhiteSpace(existing.SourceId) OrElse Not String.IsNullOrWhiteSpace(candidate.SourceId) Then
            Return String.Equals(existing.SourceId, candidate.SourceId, StringComparison.OrdinalIgnoreCase)
        End If
        ' This runs only when neither side has an id. String.Equals counts two Nothing names as
        ' equal, so two nameless sources of the same kind match.
        Return String.Equals(existing.SourceName, candidate.SourceName, StringComparison.OrdinalIgnoreCase)
    End Function

#Region "Stored-profile operations used by the Knowledge editor"

    ''' <summary>Longest memory text the editor accepts.</summary>
    Public Const MaxMemoryLength As Integer = 2000

    ''' <summary>
    ''' Loads the connection's stored profile on a worker thread, lets mutate change it and saves it
    ''' (updating the retrieval index) when mutate reports a change.
    ''' </summary>
    Private Shared Function UpdateStoredProfileAsync(connectionName As String,
                                                     mutate As Func(Of ConnectionKnowledgeProfile, Boolean),
                                                     cancellationToken As Threading.CancellationToken) As Task
        ' This method is not Async, so the exception comes straight from the call rather than
        ' through the returned task.
        If String.IsNullOrWhiteSpace(connectionName) Then Throw New InvalidOperationException("No connection is selected.")
        Return Task.Run(Sub()
                            ' This first check comes before any file is read.
                            cancellationToken.ThrowIfCancellationRequested()
                            ' Each call builds its own store and loads what is stored now, so
                            ' mutate always works on the current stored profile and never on an
                            ' editor's copy.
                            Dim store As New ConnectionKnowledgeStore(connectionName)
                            Dim profile = store.LoadProfile()
                            ' When mutate returns False, nothing is written. When mutate throws,
                            ' the task faults and the save is skipped.
                            If mutate(profile) Then
                                ' A cancellation that arrives after mutate still throws away its
                                ' in-memory changes before they are written.
                                cancellationToken.ThrowIfCancellationRequested()
                                store.SaveProfile(profile, True)
                            End If
                        End Sub, cancellationToken)
    End Function

    Private Shared Function SameId(left As String, right As String) As Boolean
        ' A blank left id never matches, so an item with no id cannot be targeted. The right side
        ' may be Nothing. Example: " Q1 " matches "q1".
        Return Not String.IsNullOrWhiteSpace(left) AndAlso String.Equals(left.Trim(), If(right, "").Trim(), StringComparison.OrdinalIgnoreCase)
    End Function

    Public Shared Function CreateJoinRuleForPaths(connectionName As String, fromTable As String, fromColumn As String,
                                                  toTable As String, toColumn As String, joinType As String, preferred As Boolean) As KnowledgeJoinRule
        ' The rule is only built here, not stored. Nothing parts become empty and the rest are
        ' trimmed. Source "manual" is one that DeleteJoinEvidenceAndInferredJoinRulesAsync leaves
        ' in place.
        Dim rule As New KnowledgeJoinRule With {
            .Source = "manual",
            .FromTable = If(fromTable, "").Trim(),
            .FromColumn = If(fromColumn, "").Trim(),
            .ToTable = If(toTable, "").Trim(),
            .ToColumn = If(toColumn, "").Trim(),
            .JoinType = NormalizeJoinType(joinType),
            .IsPreferred = preferred,
            .IsEnabled = True
        }
        ' This runs last because BuildJoinStatement reads the rule's fields, which are complete
        ' only at this point.
        rule.JoinStatement = BuildJoinStatement(rule)
        Return rule
    End Function

    Public Shared Function UpsertJoinRuleAsync(connectionName As String, rule As KnowledgeJoinRule, cancellationToken As Threading.CancellationToken) As Task
        Return UpdateStoredProfileAsync(connectionName, Function(profile)
                                                            ' The list is created when missing, so
                                                            ' UpsertJoinRule always receives a list.
                                                            If profile.JoinRules Is Nothing Then profile.JoinRules = New List(Of KnowledgeJoinRule)()
                                                            UpsertJoinRule(profile.JoinRules, rule)
                                                            ' This always returns True, so the profile is saved
                                                            ' even when the upsert left the list unchanged.
                                                            Return True
                                                        End Function, cancellationToken)
    End Function

    Public Shared Function DeleteJoinRuleForPathsAsync(connectionName As String, fromTable As String, fromColumn As String,
                                                       toTable As String, toColumn As String, cancellationToken As Threading.CancellationToken) As Task
        Return UpdateStoredProfileAsync(connectionName, Function(profile)
                                                            ' Rules match on the four endpoint parts only,
                                                            ' case-insensitively and untrimmed. Join type is
                                                            ' ignored. Every matching rule in that direction is
                                                            ' removed. A missing list gives 0, so nothing is
                                                            ' saved.
                                                            Return If(profile.JoinRules?.RemoveAll(Function(rule) rule IsNot Nothing AndAlso
                                                                String.Equals(rule.FromTable, fromTable, StringComparison.OrdinalIgnoreCase) AndAlso
                                                                String.Equals(rule.FromColumn, fromColumn, StringComparison.OrdinalIgnoreCase) AndAlso
                                                                String.Equals(rule.ToTable, toTable, StringComparison.OrdinalIgnoreCase) AndAlso
                                                                String.Equals(rule.ToColumn, toColumn, StringComparison.OrdinalIgnoreCase)), 0) > 0
                                                        End Function, cancellationToken)
    End Function

    ''' <summary>Drops recorded join evidence and the join rules learned or inferred from it; manual and preferred rules stay.</summary>
    Public Shared Function DeleteJoinEvidenceAndInferredJoinRulesAsync(connectionName As String, cancellationToken As Threading.CancellationToken) As Task
        Return UpdateStoredProfileAsync(connectionName, Function(profile)
                                                            ' The evidence is counted before the list is
                                                            ' replaced, so clearing a non-empty list counts as a
                                                            ' change.
                                                            Dim removed = If(profile.LearnedJoinEvidence?.Count, 0)
                                                            profile.LearnedJoinEvidence = New List(Of KnowledgeLearnedJoinEvidence)()
                                                            ' Only Source decides what goes: "learned" or
                                                            ' "inferred", trimmed and case-insensitive. Rules
                                                            ' with any other source stay.
                                                            removed += If(profile.JoinRules?.RemoveAll(Function(rule) rule IsNot Nothing AndAlso
                                                                {"learned", "inferred"}.Contains(If(rule.Source, "").Trim(), StringComparer.OrdinalIgnoreCase)), 0)
                                                            Return removed > 0
                                                        End Function, cancellationToken)
    End Function

    ''' <summary>Runs the profile's Preferred Join SQL (when it has one) and merges the rules; returns how many were imported.</summary>
    Public Shared Async Function RefreshPreferredJoinRulesIfNeededAsync(connectionName As String, connection As ConnectionSchema) As Task(Of Integer)
        ' With no connection name or schema, nothing is loaded or saved.
        If String.IsNullOrWhiteSpace(connectionName) OrElse connection Is Nothing Then Return 0
        Dim store As New ConnectionKnowledgeStore(connectionName)
        Dim profile = store.LoadProfile()
        Dim discoverySql = If(profile?.PreferredJoinDiscoveryQuery, "").Trim()
        ' A profile without a Preferred Join SQL returns 0 before any discovery runs.
        If discoverySql.Length = 0 Then Return 0

        Dim automation As New KnowledgeAutomationService()
        ' Discovery is given no cancellation. ConfigureAwait(False) lets the rest of the method
        ' continue off the caller's context.
        Dim rules = Await automation.DiscoverJoinRulesAsync(connectionName, discoverySql, Threading.CancellationToken.None).ConfigureAwait(False)
        If profile.JoinRules Is Nothing Then profile.JoinRules = New List(Of KnowledgeJoinRule)()
        Dim imported = automation.MergeDiscoveredJoinRules(profile.JoinRules, rules)
        ' The profile is marked refreshed and saved even when the merge imported 0 rules.
        MarkPreferredJoinRulesRefreshed(profile)
        ' The load and save here bypass UpdateStoredProfileAsync, so neither has its cancellation
        ' checks.
        store.SaveProfile(profile, True)
        Return imported
    End Function

    ''' <summary>The catalog's own fingerprint, or a hash of its tables, columns and types when it has none.</summary>
    Friend Shared Function ComputeSchemaFingerprint(catalog As ReportBuilderSchemaCatalog) As String
        ' A Nothing catalog yields an empty fingerprint.
        If catalog Is Nothing Then Return ""
        ' A fingerprint the catalog already carries is returned trimmed and is not hashed.
        If Not String.IsNullOrWhiteSpace(catalog.SchemaFingerprint) Then Return catalog.SchemaFingerprint.Trim()
        ' Each non-null column of each non-null table gives one lowercase line. Example: table key
        ' Orders with column Id of type Int gives "orders.id:int". The ordinal sort makes the hash
        ' independent of the order of tables and columns.
        Dim lines = If(catalog.Tables, New List(Of ReportBuilderSchemaTableMetadata)()).
            Where(Function(table) table IsNot Nothing).
            SelectMany(Function(table) If(table.Columns, New List(Of ReportBuilderSchemaColumnMetadata)()).
                Where(Function(column) column IsNot Nothing).
                Select(Function(column) $"{table.Key}.{column.Name}:{column.DataType}".ToLowerInvariant())).
            OrderBy(Function(line) line, StringComparer.Ordinal)
        Using sha = Security.Cryptography.SHA256.Create()
            ' The lines are joined with LF and hashed as UTF-8. A catalog with no columns hashes
            ' the empty string.
            Dim hash = sha.ComputeHash(Text.Encoding.UTF8.GetBytes(String.Join(vbLf, lines)))
            ' The 32 hash bytes become 64 lowercase hex characters, with BitConverter's dashes
            ' removed.
            Return BitConverter.ToString(hash).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ''' <summary>Seeds schema vocabulary from the connection's saved catalog.</summary>
    Public Shared Function EnsureSchemaVocabularyProfileAsync(connectionName As String, schemaFingerprint As String, cancellationToken As Threading.CancellationToken) As Task
        Return UpdateStoredProfileAsync(connectionName, Function(profile)
                                                            ' The catalog is loaded with the discovery query of
                                                            ' the profile just loaded, inside the same worker
                                                            ' step. A save happens only when seeding added at
                                                            ' least one entry.
                                                            Dim catalog = New ConnectionKnowledgeStore(connectionName).LoadSchemaCatalog(profile.SchemaDiscoveryQuery)
                                                            Return New KnowledgeAutomationService().SeedSchemaVocabularyFromCatalog(profile, catalog) > 0
                                                        End Function, cancellationToken)
    End Function

    Public Shared Function CreateExampleReport(connectionName As String, description As String, userRequest As String, sqlTemplate As String) As KnowledgeExampleReport
        ' Description and request are each trimmed.
        Dim text = If(description, "").Trim()
        Dim request = If(userRequest, "").Trim()
        Return New KnowledgeExampleReport With {
            .Name = If(text.Length > 0, text, If(request.Length > 80, request.Substring(0, 80), request)),
            .Description = text,
            .UserRequest = request,
            .SqlTemplate = If(sqlTemplate, "").Trim(),
            .SourceKind = "manual"
        }
    End Function

    Public Shared Function UpsertExampleReportAsync(connectionName As String, report As KnowledgeExampleReport,
                                                    Optional cancellationToken As Threading.CancellationToken = Nothing) As Task
        Return UpdateStoredProfileAsync(connectionName, Function(profile)
                                                            If profile.ExampleReports Is Nothing Then profile.ExampleReports = New List(Of KnowledgeExampleReport)()
                                                            ' UpsertExampleReport returns the stored item, and
                                                            ' joins are learned from that item rather than from
                                                            ' the argument.
                                                            Dim stored = UpsertExampleReport(profile.ExampleReports, report)
                                                            RecordLearnedJoinsFromExampleReport(profile, stored)
                                                            ' This always returns True, so every upsert saves.
                                                            Return True
                                                        End Function, cancellationToken)
    End Function

    Public Shared Function DeleteExampleReportAsync(connectionName As String, reportId As String, cancellationToken As Threading.CancellationToken) As Task
        ' Every report whose id matches is removed. A save happens only when something was
        ' removed.
        Return UpdateStoredProfileAsync(connectionName, Function(profile) If(profile.ExampleReports?.RemoveAll(Function(item) item IsNot Nothing AndAlso SameId(item.Id, reportId)), 0) > 0, cancellationToken)
    End Function

    Public Shared Function DeleteSuccessfulQueryAsync(connectionName As String, queryId As String, cancellationToken As Threading.CancellationToken) As Task
        ' Same pattern as the delete above, applied to successful queries.
        Return UpdateStoredProfileAsync(connectionName, Function(profile) If(profile.SuccessfulQueries?.RemoveAll(Function(item) item IsNot Nothing AndAlso SameId(item.Id, queryId)), 0) > 0, cancellationToken)
    End Function

    ''' <summary>
    ''' Promotes a successful query to an example report. When the id names a learning candidate
    ''' instead, the candidate becomes a successful query.
    ''' </summary>
    Public Shared Function PromoteSuccessfulQueryAsync(connectionName As String, itemId As String, cancellationToken As Threading.CancellationToken) As Task
        Return UpdateStoredProfileAsync(connectionName, Function(profile)
                                                            ' Successful queries are searched first. A learning
                                                            ' candidate is tried only when no query has this id.
                                                            Dim query = profile.SuccessfulQueries?.FirstOrDefault(Function(item) item IsNot Nothing AndAlso SameId(item.Id, itemId))
                                                            If query Is Nothing Then
                                                                Dim candidate = profile.LearningCandidates?.FirstOrDefault(Function(item) item IsNot Nothing AndAlso SameId(item.Id, itemId))
                                                                Dim built = If(candidate Is Nothing, Nothing, BuildSuccessfulQueryFromLearningCandidate(candidate))
                                                                ' The exception faults the task, so the profile is
                                                                ' left as stored.
                                                                If built Is Nothing Then Throw New InvalidOperationException("This item does not contain enough information to promote into Successful Queries.")
                                                                Dim promoted = UpsertSuccessfulQuery(profile.SuccessfulQueries, built)
                                                                If promoted Is Nothing Then Throw New InvalidOperationException("The successful query could not be stored.")
                                                                RecordLearnedJoinsFromSuccessfulQuery(profile, promoted)
                                                                ' The candidate records where it was promoted to.
                                                                ' Its State is not changed here.
                                                                candidate.PromotionTargetKind = "successful_query"
                                                                candidate.PromotionTargetId = promoted.Id
                                                                Return True
                                                            End If
                                                            ' The query is turned into an example report and
                                                            ' upserted. The query then keeps the stored report's
                                                            ' id and name as a link back.
                                                            Dim report = UpsertExampleReport(profile.ExampleReports, PromoteSuccessfulQueryToExampleReport(query))
                                                            query.IsPromotedToExampleReport = True
                                                            query.PromotedExampleReportId = report.Id
                                                            query.PromotedExampleReportName = report.Name
                                                            Return True
                                                        End Function, cancellationToken)
    End Function

    Public Shared Function SetSuccessfulQueryDisabledAsync(connectionName As String, queryId As String, disable As Boolean, cancellationToken As Threading.CancellationToken) As Task
        Return UpdateStoredProfileAsync(connectionName, Function(profile)
                                                            Dim query = profile.SuccessfulQueries?.FirstOrDefault(Function(item) item IsNot Nothing AndAlso SameId(item.Id, queryId))
                                                            If query Is Nothing Then Return False
                                                            ' Disabling stamps the current UTC time and a
                                                            ' reason, and doing it again overwrites the stamp.
                                                            ' Enabling clears both.
                                                            query.DisabledAtUtc = If(disable, Date.UtcNow, CType(Nothing, Date?))
                                                            query.DisabledReason = If(disable, "Disabled from Knowledge editor.", "")
                                                            Return True
                                                        End Function, cancellationToken)
    End Function

    ''' <summary>Re-records the join evidence each enabled successful query carries.</summary>
    Public Shared Function RefreshSuccessfulQueryDerivedMemoriesAsync(connectionName As String, connection As ConnectionSchema, cancellationToken As Threading.CancellationToken) As Task
        Return UpdateStoredProfileAsync(connectionName, Function(profile)
                                                            Dim learned = 0
                                                            ' The loop walks a copy of the list, so it is
                                                            ' unaffected if recording joins changes the
                                                            ' profile's list.
                                                            For Each query In If(profile.SuccessfulQueries, New List(Of KnowledgeSuccessfulQuery)()).ToList()
                                                                ' Disabled queries give no evidence.
                                                                If query Is Nothing OrElse query.DisabledAtUtc.HasValue Then Continue For
                                                                learned += RecordLearnedJoinsFromSuccessfulQuery(profile, query)
                                                            Next
                                                            ' Counts are summed across queries. The profile is
                                                            ' saved only when at least one join was recorded.
                                                            Return learned > 0
                                                        End Function, cancellationToken)
    End Function

    ''' <summary>Turns repair candidates that carry both failed and corrected SQL into repair lessons.</summary>
    Public Shared Function RefreshRepairLessonsAsync(connectionName As String, connection As ConnectionSchema, cancellationToken As Threading.CancellationToken) As Task
        Return UpdateStoredProfileAsync(connectionName, Function(profile)
                                                            If profile.RepairLessons Is Nothing Then profile.RepairLessons = New List(Of KnowledgeRepairLesson)()
                                                            Dim changed = False
                                                            For Each candidate In If(profile.LearningCandidates, New List(Of KnowledgeLearningCandidate)())
                                                                If candidate Is Nothing OrElse Not ConnectionKnowledgeMaintenanceService.IsRepairLessonLearningCandidate(candidate) Then Continue For
                                                                ' Only dismissed candidates are skipped. Every other
                                                                ' state, including promoted, is rebuilt.
                                                                If String.Equals(candidate.State, "dismissed", StringComparison.OrdinalIgnoreCase) Then Continue For
                                                                Dim lesson = BuildRepairLessonFromLearningCandidate(candidate, connectionName, connectionName)
                                                                ' A Nothing from UpsertRepairLesson means the lesson
                                                                ' was not stored, so it does not count as a change.
                                                                If lesson IsNot Nothing AndAlso UpsertRepairLesson(profile.RepairLessons, lesson) IsNot Nothing Then changed = True
                                                            Next
                                                            Return changed
                                                        End Function, cancellationToken)
    End Function

    ''' <summary>Runs safe maintenance on the profile so the inbox shows what is actionable now.</summary>
    Public Shared Function RefreshLearningCandidatesAsync(connectionName As String, connection As ConnectionSchema, cancellationToken As Threading.CancellationToken) As Task
        Return UpdateStoredProfileAsync(connectionName, Function(profile)
                                                            Dim catalog = New ConnectionKnowledgeStore(connectionName).LoadSchemaCatalog(profile.SchemaDiscoveryQuery)
                                                            ' The Changed flag of the maintenance result decides
                                                            ' whether the repaired profile is saved.
                                                            Return New ConnectionKnowledgeMaintenanceService().Maintain(profile, catalog, KnowledgeMaintenanceMode.ApplySafeRepairs).Changed
                                                        End Function, cancellationToken)
    End Function

    Public Shared Function GetLearningCandidatesAsync(connectionName As String, connection As ConnectionSchema, cancellationToken As Threading.CancellationToken) As Task(Of List(Of KnowledgeLearningCandidate))
        ' This read-only path never saves and does not go through UpdateStoredProfileAsync, so a
        ' blank name is not rejected up front.
        Return Task.Run(Function()
                            Dim profile = New ConnectionKnowledgeStore(connectionName).LoadProfile()
                            ' Nothing entries are dropped and the rest are returned as clones. A
                            ' profile with no candidates gives an empty list.
                            Return If(profile.LearningCandidates, New List(Of KnowledgeLearningCandidate)()).
                                Where(Function(item) item IsNot Nothing).
                                Select(Function(item) CloneLearningCandidate(item)).ToList()
                        End Function, cancellationToken)
    End Function

    Public Shared Function DeleteRepairLessonAsync(connectionName As String, lessonId As String, cancellationToken As Threading.CancellationToken) As Task
        Return UpdateStoredProfileAsync(connectionName, Function(profile) If(profile.RepairLessons?.RemoveAll(Function(item) item IsNot Nothing AndAlso SameId(item.Id, lessonId)), 0) > 0, cancellationToken)
    End Function

    Public Shared Function SetRepairLessonDisabledAsync(connectionName As String, lessonId As String, disable As Boolean, cancellationToken As Threading.CancellationToken) As Task
        Return UpdateStoredProfileAsync(connectionName, Function(profile)
                                                            Dim lesson = profile.RepairLessons?.FirstOrDefault(Function(item) item IsNot Nothing AndAlso SameId(item.Id, lessonId))
                                                            If lesson Is Nothing Then Return False
                                                            lesson.DisabledAtUtc = If(disable, Date.UtcNow, CType(Nothing, Date?))
                                                            lesson.DisabledReason = If(disable, "Disabled from Knowledge editor.", "")
                                                            Return True
                                                        End Function, cancellationToken)
    End Function

    ''' <summary>
    ''' Makes a repair lesson active: an existing lesson is re-enabled; a learning candidate id is
    ''' turned into a lesson (which must have been validated with returned rows).
    ''' </summary>
    Public Shared Function PromoteRepairLessonAsync(connectionName As String, itemId As String, cancellationToken As Threading.CancellationToken) As Task
        Return UpdateStoredProfileAsync(connectionName, Function(profile)
                                                            If profile.RepairLessons Is Nothing Then profile.RepairLessons = New List(Of KnowledgeRepairLesson)()
                                                            ' An existing lesson with this id wins over a
                                                            ' candidate that shares the id.
                                                            Dim lesson = profile.RepairLessons.FirstOrDefault(Function(item) item IsNot Nothing AndAlso SameId(item.Id, itemId))
                                                            If lesson IsNot Nothing Then
                                                                ' Re-enabling always saves, even when the lesson was
                                                                ' already enabled.
                                                                lesson.DisabledAtUtc = Nothing
                                                                lesson.DisabledReason = ""
                                                                Return True
                                                            End If
                                                            Dim candidate = profile.LearningCandidates?.FirstOrDefault(Function(item) item IsNot Nothing AndAlso SameId(item.Id, itemId))
                                                            Dim built = If(candidate Is Nothing, Nothing, BuildRepairLessonFromLearningCandidate(candidate, connectionName, connectionName))
                                                            ' This message covers both a missing candidate and a
                                                            ' candidate that could not be built.
                                                            If built Is Nothing Then Throw New InvalidOperationException("This candidate needs both failed SQL and corrected SQL before it can become a Repair Lesson.")
                                                            Dim promoted = UpsertRepairLesson(profile.RepairLessons, built)
                                                            ' Building succeeded but the upsert refused the
                                                            ' lesson. The second message tells that case apart
                                                            ' from the first.
                                                            If promoted Is Nothing Then Throw New InvalidOperationException("This candidate could not be promoted because the repaired SQL has not been validated with returned rows.")
                                                            ' The candidate records its link to the new lesson.
                                                            ' Its State is not changed here.
                                                            candidate.PromotionTargetKind = "repair_lesson"
                                                            candidate.PromotionTargetId = promoted.Id
                                                            Return True
                                                        End Function, cancellationToken)
    End Function

    Public Shared Function AcceptLearningCandidateAsync(connectionName As String, candidateId As String, cancellationToken As Threading.CancellationToken) As Task
        ' This shares SetLearningCandidateStateAsync with Dismiss and differs only in the state
        ' and note it passes.
        Return SetLearningCandidateStateAsync(connectionName, candidateId, "promoted", "Promoted from Knowledge editor.", cancellationToken)
    End Function

    Public Shared Function DismissLearningCandidateAsync(connectionName As String, candidateId As String, cancellationToken As Threading.CancellationToken) As Task
        Return SetLearningCandidateStateAsync(connectionName, candidateId, "dismissed", "Dismissed from Knowledge editor.", cancellationToken)
    End Function

    Private Shared Function SetLearningCandidateStateAsync(connectionName As String, candidateId As String, state As String, note As String, cancellationToken As Threading.CancellationToken) As Task
        Return UpdateStoredProfileAsync(connectionName, Function(profile)
                                                            Dim candidate = profile.LearningCandidates?.FirstOrDefault(Function(item) item IsNot Nothing AndAlso SameId(item.Id, candidateId))
                                                            ' An unknown id changes nothing and does not save.
                                                            If candidate Is Nothing Then Return False
                                                            candidate.State = state
                                                            ' Any state change also updates the observation
                                                            ' time.
                                                            candidate.LastObservedAtUtc = Date.UtcNow
                                                            ' The note is appended on a new line, and a blank
                                                            ' existing note is dropped so no leading newline
                                                            ' appears. Example: "seen twice" becomes "seen
                                                            ' twice", a newline, then "Promoted from Knowledge
                                                            ' editor.". Repeating an accept appends the note
                                                            ' again.
                                                            candidate.Notes = String.Join(Environment.NewLine, {If(candidate.Notes, "").Trim(), note}.Where(Function(part) part.Length > 0))
                                                            Return True
                                                        End Function, cancellationToken)
    End Function

    Public Shared Function DeleteLearningCandidateAsync(connectionName As String, candidateId As String, cancellationToken As Threading.CancellationToken) As Task
        ' Every candidate whose id matches is removed. A save happens only when something was
        ' removed.
        Return UpdateStoredProfileAsync(connectionName, Function(profile) If(profile.LearningCandidates?.RemoveAll(Function(item) item IsNot Nothing AndAlso SameId(item.Id, candidateId)), 0) > 0, cancellationToken)
    End Function

    Public Shared Function ClampMemoryContent(content As String) As String
        Dim text = If(content, "").Trim()
        ' The text is trimmed, cut to MaxMemoryLength, then trimmed at the end, so the result may
        ' be shorter than 2000. Example: 2500 characters with a space at position 2000 give 1999.
        Return If(text.Length > MaxMemoryLength, text.Substring(0, MaxMemoryLength).TrimEnd(), text)
    End Function

    Public Shared Function CreateMemory(connectionName As String, content As String, kind As String, scope As String) As KnowledgeUserMemory
        ' Content is clamped, and a blank kind or scope falls back to "note" or "general".
        Return New KnowledgeUserMemory With {
            .Content = ClampMemoryContent(content),
            .Kind = If(String.IsNullOrWhiteSpace(kind), "note", kind.Trim()),
            .Scope = If(String.IsNullOrWhiteSpace(scope), "general", scope.Trim())
        }
    End Function

    Public Shared Async Function UpsertMemoryAsync(connectionName As String, memory As KnowledgeUserMemory, cancellationToken As Threading.CancellationToken) As Task(Of KnowledgeUserMemory)
        ' This is set inside the callback on the worker thread and read after the await.
        Dim saved As KnowledgeUserMemory = Nothing
        Await UpdateStoredProfileAsync(connectionName, Function(profile)
                                                           If profile.UserMemories Is Nothing Then profile.UserMemories = New List(Of KnowledgeUserMemory)()
                                                           ' The caller gets a clone of the stored memory, so
                                                           ' editing it cannot change the profile that was
                                                           ' saved.
                                                           saved = CloneUserMemory(UpsertUserMemory(profile.UserMemories, memory))
                                                           Return True
                                                       End Function, cancellationToken).ConfigureAwait(False)
        ' When cancellation or an error stops the update, the await throws and this line is never
        ' reached.
        Return saved
    End Function

#End Region

End Class
