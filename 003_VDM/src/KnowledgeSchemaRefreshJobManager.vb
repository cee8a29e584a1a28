' Runs background refresh jobs for named connections, keeping at most one active job per
' connection so callers receive the running job's snapshot instead of starting a duplicate. There
' are three kinds of job: a full schema refresh (discovery, save, verify, vocabulary seeding, join
' rules, maintenance, then the retrieval index), a retrieval-index-only refresh, and a refresh
' that records validated successful-query feedback. Retrieval index requests that arrive while a
' job is active are queued per connection. Each job's task ends by calling
' StartPendingRetrievalIndexRefreshIfNeeded, so a queued request starts once the connection's job
' finishes. Both dictionaries share one key form: trimmed, case-insensitive connection names.
Imports System.Collections.Concurrent
Imports System.Threading

Friend NotInheritable Class KnowledgeSchemaRefreshJobManager
    ''' <summary>
    ''' Holds the latest job for each connection. Finished jobs are never removed; they stay until a
    ''' new job replaces them, so their final snapshot can still be read.
    ''' </summary>
    Private Shared ReadOnly Jobs As New ConcurrentDictionary(Of String, KnowledgeSchemaRefreshJob)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Holds one queued retrieval index request per connection. A later request overwrites the
    ''' reason of an earlier one, so requests collapse into one follow-up refresh.
    ''' </summary>
    Private Shared ReadOnly PendingRetrievalIndexRefreshReasons As New ConcurrentDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns Nothing for a blank name. If a job is already active, it returns that job's
    ''' snapshot; the given discoverySql is then ignored and nothing is queued.
    ''' </summary>
    Friend Shared Function StartOrGet(connectionName As String, discoverySql As String) As KnowledgeSchemaRefreshJobSnapshot
        Dim normalizedConnectionName = NormalizeConnectionName(connectionName)
        If String.IsNullOrWhiteSpace(normalizedConnectionName) Then
            Return Nothing
        End If

        Dim existingJob As KnowledgeSchemaRefreshJob = Nothing
        ' The lock makes the check for an active job and the replacement of the dictionary entry
        ' one step, so two callers cannot both start a job for the same connection. The
        ' ConcurrentDictionary alone would not prevent that.
        SyncLock Jobs
            If Jobs.TryGetValue(normalizedConnectionName, existingJob) AndAlso existingJob IsNot Nothing AndAlso existingJob.IsActive Then
                Return existingJob.Snapshot()
            End If

            Dim job As New KnowledgeSchemaRefreshJob(normalizedConnectionName, discoverySql)
            Jobs(normalizedConnectionName) = job
            ' RunJobAsync turns every exception into MarkFailed, so the await does not throw and
            ' the queued retrieval refresh check on the next line always runs.
            job.Task = Task.Run(Async Function()
                                    Await RunJobAsync(job).ConfigureAwait(False)
                                    StartPendingRetrievalIndexRefreshIfNeeded(normalizedConnectionName)
                                    Return 0
                                End Function)
            Return job.Snapshot()
        End SyncLock
    End Function

    ''' <summary>
    ''' Unlike StartOrGet, a request made while a job is active is not dropped. It is recorded as
    ''' pending and returns the active job's snapshot.
    ''' </summary>
    Friend Shared Function StartOrGetRetrievalIndexRefresh(connectionName As String, Optional reason As String = "") As KnowledgeSchemaRefreshJobSnapshot
        Dim normalizedConnectionName = NormalizeConnectionName(connectionName)
        If String.IsNullOrWhiteSpace(normalizedConnectionName) Then
            Return Nothing
        End If

        SyncLock Jobs
            Dim existingJob As KnowledgeSchemaRefreshJob = Nothing
            If Jobs.TryGetValue(normalizedConnectionName, existingJob) AndAlso existingJob IsNot Nothing AndAlso existingJob.IsActive Then
                ' A second job is not started while one is active. The request is queued and runs
                ' after the active job drains the queue.
                MarkPendingRetrievalIndexRefresh(normalizedConnectionName, reason)
                Return existingJob.Snapshot()
            End If

            Return StartRetrievalIndexRefreshJob(normalizedConnectionName, reason)
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns Nothing when the name is blank or there is no successful query. While another job is
    ''' active, the feedback itself is not recorded. Only a plain retrieval index refresh is queued,
    ''' with a fixed reason.
    ''' </summary>
    Friend Shared Function StartOrGetValidatedSuccessfulQueryRefresh(connectionName As String,
                                                                    userRequest As String,
                                                                    successfulQuery As KnowledgeSuccessfulQuery) As KnowledgeSchemaRefreshJobSnapshot
        Dim normalizedConnectionName = NormalizeConnectionName(connectionName)
        If String.IsNullOrWhiteSpace(normalizedConnectionName) OrElse successfulQuery Is Nothing Then
            Return Nothing
        End If

        SyncLock Jobs
            Dim existingJob As KnowledgeSchemaRefreshJob = Nothing
            If Jobs.TryGetValue(normalizedConnectionName, existingJob) AndAlso existingJob IsNot Nothing AndAlso existingJob.IsActive Then
                MarkPendingRetrievalIndexRefresh(normalizedConnectionName, "Refreshing retrieval index after successful query feedback.")
                Return existingJob.Snapshot()
            End If

            Dim queryClone = ConnectionKnowledgeStore.CloneSuccessfulQuery(successfulQuery)
            ' A null request becomes an empty string before trimming, so the job never receives
            ' Nothing.
            Dim safeRequest = If(userRequest, "").Trim()
            Dim job As New KnowledgeSchemaRefreshJob(normalizedConnectionName, "", True)
            Jobs(normalizedConnectionName) = job
            job.Task = Task.Run(Function()
                                    RunValidatedSuccessfulQueryJob(job, safeRequest, queryClone)
                                    StartPendingRetrievalIndexRefreshIfNeeded(normalizedConnectionName)
                                    Return 0
                                End Function)
            Return job.Snapshot()
        End SyncLock
    End Function

    ''' <summary>
    ''' Callers must hold the lock on Jobs and pass an already normalized name; this method neither
    ''' locks nor normalizes.
    ''' </summary>
    Private Shared Function StartRetrievalIndexRefreshJob(connectionName As String, reason As String) As KnowledgeSchemaRefreshJobSnapshot
        Dim normalizedConnectionName = connectionName
        Dim normalizedReason = reason
        Dim job As New KnowledgeSchemaRefreshJob(normalizedConnectionName, "", True)
        Jobs(normalizedConnectionName) = job
        job.Task = Task.Run(Function()
                                RunRetrievalIndexJob(job, normalizedReason)
                                StartPendingRetrievalIndexRefreshIfNeeded(normalizedConnectionName)
                                Return 0
                            End Function)
        Return job.Snapshot()
    End Function

    Private Shared Sub MarkPendingRetrievalIndexRefresh(connectionName As String, reason As String)
        Dim normalizedConnectionName = NormalizeConnectionName(connectionName)
        If String.IsNullOrWhiteSpace(normalizedConnectionName) Then Return
        ' A null or blank reason is stored as an empty string.
        ' StartPendingRetrievalIndexRefreshIfNeeded later replaces it with its default message.
        PendingRetrievalIndexRefreshReasons(normalizedConnectionName) = If(reason, "").Trim()
    End Sub

    ''' <summary>
    ''' Runs on the finishing job's thread after the job has called MarkSucceeded or MarkFailed.
    ''' </summary>
    Private Shared Sub StartPendingRetrievalIndexRefreshIfNeeded(connectionName As String)
        Dim normalizedConnectionName = NormalizeConnectionName(connectionName)
        If String.IsNullOrWhiteSpace(normalizedConnectionName) Then Return

        Dim pendingReason As String = Nothing
        SyncLock Jobs
            Dim existingJob As KnowledgeSchemaRefreshJob = Nothing
            ' If another job is active by now, the pending entry is left in place. That job's own
            ' completion call will pick it up later.
            If Jobs.TryGetValue(normalizedConnectionName, existingJob) AndAlso existingJob IsNot Nothing AndAlso existingJob.IsActive Then Return
            ' TryRemove inside the lock hands a queued request to exactly one caller, so a request
            ' starts at most one job.
            If PendingRetrievalIndexRefreshReasons.TryRemove(normalizedConnectionName, pendingReason) Then
                StartRetrievalIndexRefreshJob(normalizedConnectionName,
                                              If(String.IsNullOrWhiteSpace(pendingReason),
                                                    "Refreshing retrieval index after queued knowledge changes.",
                                                    pendingReason))
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns the latest job for the connection whether it is active or finished. It returns
    ''' Nothing if that connection has never had a job.
    ''' </summary>
    Friend Shared Function TryGetSnapshot(connectionName As String) As KnowledgeSchemaRefreshJobSnapshot
        Dim job As KnowledgeSchemaRefreshJob = Nothing
        If Jobs.TryGetValue(NormalizeConnectionName(connectionName), job) AndAlso job IsNot Nothing Then
            Return job.Snapshot()
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' With a name, only that connection's job counts. Without one, the first active job found is
    ''' returned, and with several active jobs the choice follows the dictionary's enumeration
    ''' order, which is not defined.
    ''' </summary>
    Friend Shared Function TryGetActiveSnapshot(Optional connectionName As String = Nothing) As KnowledgeSchemaRefreshJobSnapshot
        Dim normalizedConnectionName = NormalizeConnectionName(connectionName)
        If Not String.IsNullOrWhiteSpace(normalizedConnectionName) Then
            Dim snapshot = TryGetSnapshot(normalizedConnectionName)
            If snapshot IsNot Nothing AndAlso snapshot.IsActive Then
                Return snapshot
            End If
            Return Nothing
        End If

        For Each job In Jobs.Values
            If job IsNot Nothing AndAlso job.IsActive Then
                Return job.Snapshot()
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Progress runs from step 7 to step 18 of 18, matching the later part of the full schema
    ''' refresh. The index service's updates pass straight to job.MarkRunning.
    ''' </summary>
    Private Shared Sub RunRetrievalIndexJob(job As KnowledgeSchemaRefreshJob, reason As String)
        Try
            ' A null reason is shown as an empty status detail.
            Dim normalizedReason = If(reason, "").Trim()
            job.MarkRunning("Loading retrieval index", 7, 18, normalizedReason, 0, 0)
            Dim retrievalProgress As New Progress(Of KnowledgeSchemaRefreshProgress)(Sub(update) job.MarkRunning(update))
            KnowledgeRetrievalIndexService.RefreshPersistedIndexEmbeddings(job.ConnectionName, Nothing, retrievalProgress)
            job.MarkRunning("Completing index refresh", 18, 18, "Retrieval index saved; finalizing refresh status.", 0, 0)
            job.MarkSucceeded("Retrieval index refresh complete.", 0, 0, 0)
        Catch ex As Exception
            job.MarkFailed($"Retrieval index refresh failed: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same step numbering and completion messages as RunRetrievalIndexJob, so the status
    ''' reads the same to the caller.
    ''' </summary>
    Private Shared Sub RunValidatedSuccessfulQueryJob(job As KnowledgeSchemaRefreshJob,
                                                      userRequest As String,
                                                      successfulQuery As KnowledgeSuccessfulQuery)
        Try
            job.MarkRunning("Recording successful query feedback", 7, 18, "Updating retrieval index with validated successful-query evidence.", 0, 0)
            Dim retrievalProgress As New Progress(Of KnowledgeSchemaRefreshProgress)(Sub(update) job.MarkRunning(update))
            KnowledgeRetrievalIndexService.RecordValidatedSuccessfulQuery(job.ConnectionName, userRequest, successfulQuery, Nothing, retrievalProgress)
            job.MarkRunning("Completing index refresh", 18, 18, "Retrieval index saved; finalizing refresh status.", 0, 0)
            job.MarkSucceeded("Retrieval index refresh complete.", 0, 0, 0)
        Catch ex As Exception
            job.MarkFailed($"Retrieval index refresh failed: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Reports progress from step 1 of 18. Every failure path ends in MarkFailed and returns early,
    ''' so a job ends with exactly one of MarkSucceeded or MarkFailed.
    ''' </summary>
    Private Shared Async Function RunJobAsync(job As KnowledgeSchemaRefreshJob) As Task
        Try
            job.MarkRunning("Running Discovery SQL", 1, 18, "", 0, 0)
            ' The cached catalog is invalidated first so BuildCatalogAsync reads fresh schema rows
            ' rather than a cached result.
            ReportBuilderSchemaContextService.InvalidateCatalogCache(job.ConnectionName)
            Dim schemaService As New ReportBuilderSchemaContextService()
            Dim schemaProgress As New Progress(Of KnowledgeSchemaRefreshProgress)(Sub(update) job.MarkRunning(update))
            Dim catalog = Await schemaService.BuildCatalogAsync(job.ConnectionName, CancellationToken.None, True, schemaProgress).ConfigureAwait(False)

            If catalog Is Nothing Then
                job.MarkFailed(BuildSchemaRefreshErrorMessage(job.ConnectionName, "Discovery SQL did not return any schema rows. The query must return at least TableName and ColumnName columns."))
                Return
            End If

            Dim tableCount = If(catalog.Tables?.Count, 0)
            ' Tables or column lists that are null count as zero. For example, tables with 4, null
            ' and 2 columns give columnCount 6, and a null Tables list gives 0.
            Dim columnCount = If(catalog.Tables?.Sum(Function(table) If(table?.Columns?.Count, 0)), 0)

            If tableCount = 0 OrElse columnCount = 0 Then
                job.MarkFailed(BuildSchemaRefreshErrorMessage(job.ConnectionName, "Discovery SQL ran, but no recognizable schema rows were returned. Confirm the result includes TableName and ColumnName values."))
                Return
            End If

            job.MarkRunning("Saving schema catalog", 4, 18, $"{tableCount:N0} tables, {columnCount:N0} fields", tableCount, columnCount)
            Dim store = New ConnectionKnowledgeStore(job.ConnectionName)

            Try
                store.SaveSchemaCatalog(job.DiscoverySql, catalog)
            Catch ex As Exception
                job.MarkFailed($"Schema refresh succeeded, but the schema catalog could not be saved to SQLite: {ex.Message}")
                Return
            End Try

            job.MarkRunning("Verifying saved schema catalog", 5, 18, "", tableCount, columnCount)
            ' The catalog is reloaded from the store to check the save. The counts are compared
            ' rather than the contents.
            Dim savedCatalog = store.LoadSchemaCatalog(job.DiscoverySql)
            Dim verifiedTableCount = If(savedCatalog?.Tables?.Count, 0)
            Dim verifiedColumnCount = If(savedCatalog?.Tables?.Sum(Function(table) If(table?.Columns?.Count, 0)), 0)

            job.MarkRunning("Verifying saved schema catalog", 5, 18, $"{verifiedTableCount:N0} tables, {verifiedColumnCount:N0} fields", verifiedTableCount, verifiedColumnCount)

            ' For example, 3 tables and 6 fields refreshed but 3 tables and 5 fields reloaded
            ' fails the job, even though discovery itself worked.
            If verifiedTableCount <> tableCount OrElse verifiedColumnCount <> columnCount Then
                job.MarkFailed($"Schema refresh succeeded, but the saved SQLite catalog could not be verified. Refreshed {tableCount:N0} tables and {columnCount:N0} fields; saved catalog shows {verifiedTableCount:N0} tables and {verifiedColumnCount:N0} fields.")
                Return
            End If

            Dim vocabularySeedCount As Integer = 0

            ' Vocabulary seeding is best effort: any error is ignored and reported as zero seeded
            ' entries. The profile is saved only when something was added.
            Try
                Dim vocabularyProfile = store.LoadProfile()
                vocabularySeedCount = New KnowledgeAutomationService().SeedSchemaVocabularyFromCatalog(vocabularyProfile, savedCatalog)
                If vocabularySeedCount > 0 Then store.SaveProfile(vocabularyProfile, False)
            Catch
                vocabularySeedCount = 0
            End Try

            job.MarkRunning("Refreshing preferred join rules", 6, 18, "", tableCount, columnCount)
            ' Exceptions from the join refresh are not caught here. They reach the outer Catch and
            ' fail the whole refresh.
            Dim joinRefreshCount = Await RefreshPreferredJoinRulesIfNeededAsync(job.ConnectionName).ConfigureAwait(False)

            ' The profile is loaded again here because the join refresh saved its own copy.
            ' Reusing the earlier vocabularyProfile would overwrite the merged join rules.
            Dim profile = store.LoadProfile()
            Dim maintenance = New ConnectionKnowledgeMaintenanceService().Maintain(profile, savedCatalog, KnowledgeMaintenanceMode.ApplySafeRepairs)
            If maintenance.Changed Then
                store.SaveProfile(profile, False)
            End If

            job.MarkRunning("Loading retrieval index", 7, 18, "Bridgit remains unavailable until the retrieval index refresh completes.", tableCount, columnCount)

            ' A retrieval index failure is ignored, and the schema refresh still reports success.
            ' Index progress goes through the same schemaProgress reporter.
            Try
                KnowledgeRetrievalIndexService.RefreshPersistedIndexEmbeddings(job.ConnectionName, Nothing, schemaProgress)
            Catch
            End Try

            ' Pluralization example: joinRefreshCount 1 gives " Imported 1 preferred join rule.";
            ' 2 gives "... rules."; 0 leaves no text.
            Dim joinSummary = If(joinRefreshCount > 0,
                                 $" Imported {joinRefreshCount} preferred join rule{If(joinRefreshCount = 1, "", "s")}.",
                                 "")
            Dim vocabularySummary = If(vocabularySeedCount > 0,
                                       $" Seeded {vocabularySeedCount} schema vocabulary entr{If(vocabularySeedCount = 1, "y", "ies")} from the refreshed catalog.",
                                       "")
            job.MarkRunning("Completing schema refresh", 18, 18, "Retrieval index saved; finalizing refresh status.", tableCount, columnCount)
            ' For example, 1 table, 12 fields and no joins or seeds gives "Schema catalog
            ' refreshed: 1 table, 12 fields."
            job.MarkSucceeded($"Schema catalog refreshed: {tableCount:N0} table{If(tableCount = 1, "", "s")}, {columnCount:N0} field{If(columnCount = 1, "", "s")}.{joinSummary}{vocabularySummary}", tableCount, columnCount, joinRefreshCount)
        Catch ex As Exception
            job.MarkFailed($"Schema refresh failed: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 without any database work when there is no profile or no join discovery query.
    ''' Otherwise it merges the discovered rules into the profile, marks them refreshed and saves
    ''' it.
    ''' </summary>
    Private Shared Async Function RefreshPreferredJoinRulesIfNeededAsync(connectionName As String) As Task(Of Integer)
        Dim store = New ConnectionKnowledgeStore(connectionName)
        Dim profile = store.LoadProfile()
        If profile Is Nothing Then Return 0

        Dim joinDiscoverySql = If(profile.PreferredJoinDiscoveryQuery, "").Trim()
        If String.IsNullOrWhiteSpace(joinDiscoverySql) Then Return 0

        Dim automationService As New KnowledgeAutomationService()
        Dim preferredRules = Await automationService.DiscoverJoinRulesAsync(connectionName, joinDiscoverySql, CancellationToken.None).ConfigureAwait(False)

        ' The merge writes into profile.JoinRules, so a missing list is created first.
        If profile.JoinRules Is Nothing Then
            profile.JoinRules = New List(Of KnowledgeJoinRule)()
        End If

        Dim importCount = automationService.MergeDiscoveredJoinRules(profile.JoinRules, preferredRules)
        ConnectionKnowledgeStore.MarkPreferredJoinRulesRefreshed(profile)
        store.SaveProfile(profile, True)
        ' A negative merge result is reported as zero imports.
        Return Math.Max(0, importCount)
    End Function

    ''' <summary>
    ''' Adds the last catalog diagnostic after a blank line when there is one; otherwise the message
    ''' is returned unchanged.
    ''' </summary>
    Private Shared Function BuildSchemaRefreshErrorMessage(connectionName As String, message As String) As String
        Dim diagnostic = ReportBuilderSchemaContextService.GetLastCatalogDiagnostic(connectionName)
        If String.IsNullOrWhiteSpace(diagnostic) Then Return message
        Return $"{message}{Environment.NewLine}{Environment.NewLine}Diagnostic: {diagnostic}"
    End Function

    ''' <summary>
    ''' Nothing becomes an empty string, which every caller treats as "no connection".
    ''' </summary>
    Private Shared Function NormalizeConnectionName(connectionName As String) As String
        Return If(connectionName, "").Trim()
    End Function
End Class
