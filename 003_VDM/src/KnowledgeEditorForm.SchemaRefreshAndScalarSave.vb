' Backs the knowledge editor's refresh and save actions: copying health diagnostics, starting
' schema catalog and retrieval index refreshes as background jobs, and saving the editors' scalar
' fields and lists into the connection profile. A background job is started through
' KnowledgeSchemaRefreshJobManager, and then _schemaRefreshStatusTimer is started and
' _lastObservedSchemaRefreshJobId is reset to Guid.Empty. The timer tick polls the job snapshot,
' so when a job finishes its follow-up work (catalog status, join rule import, health, guidance)
' runs once. SaveScalarKnowledge is also called before a schema job starts, and a failed save
' stops that job from starting.
Imports DevExpress.XtraEditors

Partial Public Class KnowledgeEditorForm
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private Sub CopyKnowledgeHealthDiagnostics()
        ' Uses the cached health report when there is one and builds it only when needed; if no
        ' report exists even after a refresh, the method returns without touching the clipboard.
        Dim report = _lastKnowledgeHealthReport
        If report Is Nothing Then
            RefreshKnowledgeHealth()
            report = _lastKnowledgeHealthReport
        End If

        If report Is Nothing Then
            Return
        End If

        Dim diagnostics = New Text.StringBuilder()
        diagnostics.AppendLine($"Connection: {report.ConnectionName}")
        diagnostics.AppendLine($"Discovery SQL: {If(report.HasDiscoverySql, "present", "missing")}")
        diagnostics.AppendLine($"Schema catalog: {If(report.HasStoredSchemaCatalog, "present", "missing_or_empty")}")
        ' N0 adds group separators and no decimals, so 12345 entries are written as "12,345" in
        ' the current culture.
        diagnostics.AppendLine($"Retrieval index: {If(report.HasRetrievalIndex, "present", "missing_or_empty")}; entries={report.RetrievalEntryCount:N0}; missingEmbeddings={report.MissingEmbeddingCount:N0}; staleEmbeddings={report.StaleEmbeddingCount:N0}")
        diagnostics.AppendLine($"Knowledge counts: examples={report.ExampleReportCount:N0}; successfulQueries={report.SuccessfulQueryCount:N0}; joinRules={report.JoinRuleCount:N0}; repairLessons={report.RepairLessonCount:N0}; memories={report.MemoryCount:N0}; vocabulary={report.SchemaVocabularyCount:N0}")

        ' Each optional section gets a blank line and a heading only when it has entries, so a
        ' healthy report copies just the summary lines.
        If (report.WarningMessages.Count > 0) Then
            diagnostics.AppendLine()
            diagnostics.AppendLine("Warnings:")
            For Each warning In report.WarningMessages
                diagnostics.AppendLine($"- {warning}")
            Next
        End If

        If (report.Issues.Count > 0) Then
            diagnostics.AppendLine()
            diagnostics.AppendLine("Issues:")
            For Each issue In report.Issues
                diagnostics.AppendLine($"- [{issue.Severity}] {issue.Area}: {issue.ReasonCode} - {issue.ItemName} - {issue.ActionText}")
            Next
        End If

        ' Trace text for the same connection is appended only when it is not blank, which avoids
        ' an empty trailing block.
        Dim traceDiagnostics = ReportBuilderTraceDiagnosticsFormatter.FormatLatestForConnection(report.ConnectionName)
        If Not String.IsNullOrWhiteSpace(traceDiagnostics) Then
            diagnostics.AppendLine()
            diagnostics.AppendLine(traceDiagnostics)
        End If

        ' Trim removes the final newline added by AppendLine, so the pasted text ends on its last
        ' line of content.
        Clipboard.SetText(diagnostics.ToString().Trim())
        _knowledgeHealthStatusLabel.Text = "Knowledge health diagnostics copied."
    End Sub

    Private Sub StartHealthRetrievalIndexRefresh()
        ' When the job cannot start, StartBackgroundRetrievalIndexRefresh has already shown the
        ' error, so the status label is left unchanged.
        If Not StartBackgroundRetrievalIndexRefresh("Refreshing retrieval embeddings from Health diagnostics.") Then
            Return
        End If

        _knowledgeHealthStatusLabel.Text = "Retrieval index refresh started. Health will refresh when it completes."
        UpdateStatusBar()
    End Sub

    Private Sub StartBackgroundSchemaCatalogRefresh()
        ' The snapshot check covers any active job for this connection, including a retrieval
        ' index refresh, so one of those also blocks a new schema refresh and only brings up its
        ' status instead.
        If IsSchemaRefreshRunning() Then
            ShowSchemaRefreshStatus()
            Return
        End If

        Dim discoverySql = _schemaDiscoveryQueryTextEdit.Text.Trim()
        If (String.IsNullOrWhiteSpace(discoverySql)) Then
            ShowError("Enter Discovery SQL before refreshing the schema.")
            Return
        End If

        ' The user must confirm with Yes; closing the dialog or choosing No cancels before any
        ' state changes.
        Dim response = XtraMessageBox.Show(Me,
            $"Refresh Schema may take a significant amount of time.{Environment.NewLine}{Environment.NewLine}The refresh will run in the background. You can leave the Edit Knowledge form and check progress from the Schema Refresh status item when you come back.{Environment.NewLine}{Environment.NewLine}While Refresh Schema is running, Bridgit will not be available.{Environment.NewLine}{Environment.NewLine}Do you want to start Refresh Schema?",
            "Refresh Schema",
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Question)
        If response <> DialogResult.Yes Then
            Return
        End If

        ' Provider columns must be available before the job starts; when they cannot be loaded,
        ' the error has already been shown and nothing is saved.
        If Not EnsureProviderSchemaColumnsLoaded(discoverySql) Then
            Return
        End If

        Try
            ' The editors are saved first without a confirmation, a retrieval index job or a
            ' catalog status refresh, so the stored profile matches the screen.
            ' SaveScalarKnowledge rethrows save failures, which end up here and stop the refresh
            ' before any job starts.
            SaveScalarKnowledge(False, False, False)
        Catch ex As Exception
            ShowError(ex.Message)
            Return
        End Try
        ' Nothing means no job could be started for this connection; otherwise the returned job is
        ' treated as started.
        Dim started = KnowledgeSchemaRefreshJobManager.StartOrGet(_connectionName, discoverySql)
        If started Is Nothing Then
            ShowError("Schema refresh could not be started because this connection is not available.")
            Return
        End If

        ' Resetting the observed id to Guid.Empty lets SyncSchemaRefreshStatusFromBackgroundJob
        ' treat the next finished snapshot as new and run its completion steps once.
        _lastObservedSchemaRefreshJobId = Guid.Empty
        _schemaRefreshStatusTimer.Start()
        UpdateKnowledgeControls()
    End Sub

    Private Shared Function LoadAllMemories(profile As ConnectionKnowledgeProfile) As List(Of KnowledgeUserMemory)
        ' A missing profile or memory list becomes an empty list. Null entries and entries with
        ' blank content are dropped before cloning.
        Dim connectionMemories = If(profile?.UserMemories, New List(Of KnowledgeUserMemory)())
        Dim memories = connectionMemories _
            .Where(Function(memory) memory IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(memory.Content)) _
            .Select(Function(memory) ConnectionKnowledgeStore.CloneUserMemory(memory)) _
            .ToList()

        ' Memories from the separate store are appended after the connection's own memories. That
        ' order matters for the de-duplication below.
        memories.AddRange(BridgitUserMemoryStore.LoadMemories())

        ' Duplicates share the key "Scope|Id", compared without case, and null parts count as
        ' empty. The first item of each group is kept, so a connection memory ("Team","A") wins
        ' over a stored ("team","a"). The result is ordered newest first.
        Return memories _
            .GroupBy(Function(memory) $"{If(memory.Scope, "")}|{If(memory.Id, "")}", StringComparer.OrdinalIgnoreCase) _
            .Select(Function(group) group.First()) _
            .OrderByDescending(Function(memory) memory.CreatedAtUtc) _
            .ToList()
    End Function

    Private Function EnsureProviderSchemaColumnsLoaded(discoverySql As String) As Boolean
        ' The column preload is only needed for the provider schema-columns discovery query; any
        ' other SQL passes straight through.
        If Not ReportBuilderSchemaContextService.IsProviderSchemaColumnsDiscovery(discoverySql) Then
            Return True
        End If

        Dim con = GlobalVars.AppConnections.ReturnConnection(_connectionName)
        If (con Is Nothing OrElse con.DConnection Is Nothing) Then
            ShowError("Schema refresh could not be started because this connection is not available.")
            Return False
        End If

        ' Columns already cached on the connection are reused, which avoids reopening it.
        If (con.SchemaColumns IsNot Nothing AndAlso con.SchemaColumns.Rows.Count > 0) Then
            Return True
        End If

        Try
            If (GlobalVars.AppConnections.Closed(_connectionName)) Then
                GlobalVars.AppConnections.ReOpenConnection(_connectionName)
            End If

            ' QuickLogon is switched off only while tables load and is restored in Finally, so an
            ' exception from LoadTables cannot leave the global flag changed.
            Dim previousQuickLogon = GlobalVars.QuickLogon
            Try
                GlobalVars.QuickLogon = False
                GlobalVars.AppConnections.LoadTables(_connectionName)
            Finally
                GlobalVars.QuickLogon = previousQuickLogon
            End Try

            ' The connection is looked up again instead of reusing the earlier reference, so the
            ' check sees what the registry holds after loading.
            con = GlobalVars.AppConnections.ReturnConnection(_connectionName)
            If (con IsNot Nothing AndAlso con.SchemaColumns IsNot Nothing AndAlso con.SchemaColumns.Rows.Count > 0) Then
                Return True
            End If

            ' As a last step, columns are requested straight from the provider; the refresh is
            ' allowed to go ahead after this attempt.
            TryFetchProviderSchemaColumns(con)
            Return True
        Catch ex As Exception
            ShowError($"Rocket U2 provider schema discovery could not load columns: {ex.Message}")
            Return False
        End Try
    End Function

    Private Function TryFetchProviderSchemaColumns(con As ConnectionSchema) As Boolean
        If (con Is Nothing OrElse con.DConnection Is Nothing OrElse con.DConnection.Connection Is Nothing) Then
            Return False
        End If

        ' There are up to three attempts, with a 350 ms pause after the first and second failures,
        ' so at most 700 ms is spent sleeping on the calling thread.
        For attempt = 1 To 3
            Try
                ' New String(2) {} is a three-element array of Nothing restrictions, which asks
                ' the ADO.NET Columns collection for every column without a filter.
                Dim columns = con.DConnection.Connection.GetSchema("Columns", New String(2) {})

                ' An empty or missing table counts as a failed attempt, just as an exception does,
                ' and the loop tries again.
                If (columns IsNot Nothing AndAlso columns.Rows.Count > 0) Then
                    con.SchemaColumns = columns
                    Return True
                End If
            Catch
            End Try

            If attempt < 3 Then
                Threading.Thread.Sleep(350)

            End If
        Next
        Return False
    End Function

    Private Function StartBackgroundRetrievalIndexRefresh(reason As String) As Boolean
        Dim started = KnowledgeSchemaRefreshJobManager.StartOrGetRetrievalIndexRefresh(_connectionName, reason)
        If (started Is Nothing) Then
            ShowError("Retrieval index refresh could not be started for this connection.")
            Return False
        End If

        ' Like the schema path, this resets the observed id and starts polling, so completion is
        ' handled by the timer tick.
        _lastObservedSchemaRefreshJobId = Guid.Empty
        _schemaRefreshStatusTimer.Start()
        UpdateKnowledgeControls()
        Return True
    End Function

    Private Function IsSchemaRefreshRunning() As Boolean
        Dim snapshot = KnowledgeSchemaRefreshJobManager.TryGetSnapshot(_connectionName)
        Return snapshot IsNot Nothing AndAlso snapshot.IsActive
    End Function

    Private Sub SchemaRefreshStatusTimer_Tick(sender As Object, e As EventArgs)
        SyncSchemaRefreshStatusFromBackgroundJob()
    End Sub

    Private Sub SchemaRefreshStatusBarButton_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
        ShowSchemaRefreshStatus()
    End Sub

    Private Sub SyncSchemaRefreshStatusFromBackgroundJob()
        Dim snapshot = KnowledgeSchemaRefreshJobManager.TryGetSnapshot(_connectionName)
        ' With no snapshot there is nothing to poll, so the timer stops and only the status bar is
        ' refreshed.
        If snapshot Is Nothing Then
            _schemaRefreshStatusTimer.Stop()
            UpdateStatusBar()
            Return
        End If

        ' While the job runs, only the controls are refreshed; calling Start on a timer that is
        ' already running keeps it ticking.
        If snapshot.IsActive Then
            _schemaRefreshStatusTimer.Start()
            UpdateKnowledgeControls()
            Return
        End If

        _schemaRefreshStatusTimer.Stop()
        ' A finished job is processed once per id. Later ticks or calls with the same snapshot
        ' only refresh the controls.
        If _lastObservedSchemaRefreshJobId <> snapshot.Id Then
            _lastObservedSchemaRefreshJobId = snapshot.Id

            If Not snapshot.IsRetrievalIndexRefresh Then
                RefreshStoredSchemaCatalogStatus()
            End If

            If snapshot.Status = KnowledgeSchemaRefreshStatus.Succeeded AndAlso Not snapshot.IsRetrievalIndexRefresh Then
                ' Join rules from the refresh are pulled in only when the editor list is empty, so
                ' rules the user already has are never replaced. Separate clones go into _profile
                ' and _joinRules, so edits in the editor list do not change the profile until the
                ' next save.
                If snapshot.ImportedJoinRuleCount > 0 AndAlso _joinRules.Count = 0 Then
                    Dim storedProfile = _store.LoadProfile()
                    If storedProfile IsNot Nothing Then
                        ConnectionKnowledgeProfilePersistence.AcceptRefreshedFields(_profile, storedProfile, "JoinRules")
                        _profile.JoinRules = storedProfile.JoinRules.Select(Function(rule) ConnectionKnowledgeStore.CloneJoinRule(rule)).ToList()
                        _joinRules = _profile.JoinRules.Select(Function(rule) ConnectionKnowledgeStore.CloneJoinRule(rule)).ToList()
                        RenderJoinRules()
                        BindSelectedJoinRule()
                    End If
                End If

                ' This runs after every successful schema refresh, whether or not join rules were
                ' imported, using the current trimmed discovery SQL.
                TryApplyStoredJoinRuleSchemaCatalog(_schemaDiscoveryQueryTextEdit.Text.Trim())
            End If

            ' Health and guidance are rebuilt after either kind of job finishes, including a
            ' failed one.
            RefreshKnowledgeHealth()
            UpdateGuidanceText()
        End If

        UpdateKnowledgeControls()
    End Sub

    Private Sub ShowSchemaRefreshStatus()
        Dim snapshot = KnowledgeSchemaRefreshJobManager.TryGetSnapshot(_connectionName)
        If snapshot Is Nothing Then
            XtraMessageBox.Show(Me, "No schema or index refresh has been started for this connection in this session.", "Knowledge Refresh")
            Return
        End If

        XtraMessageBox.Show(
            Me,
            BuildSchemaRefreshStatusMessage(snapshot),
            BuildRefreshOperationLabel(snapshot))
    End Sub

    Private Function BuildSchemaRefreshStatusMessage(snapshot As KnowledgeSchemaRefreshJobSnapshot) As String
        If snapshot Is Nothing Then
            Return "No schema or index refresh has been started for this connection in this session."
        End If

        ' While the job is running there is no completion time, so the elapsed time is measured to
        ' now; for example, a job started 5 minutes ago shows about 5 minutes and keeps growing.
        Dim endTime = If(snapshot.CompletedAtUtc, Date.UtcNow)
        Dim lines As New List(Of String) From {
            $"Operation: {BuildRefreshOperationLabel(snapshot)}",
            $"Status: {BuildSchemaRefreshStatusLabel(snapshot)}",
            $"Started: {snapshot.StartedAtUtc.ToLocalTime():g}",
            $"Elapsed: {BuildElapsedText(snapshot.StartedAtUtc, endTime)}"
        }

        ' The step line appears only for an active job with positive step values, so a finished
        ' job never shows a stale "Step 3 of 5".
        If snapshot.StepNumber > 0 AndAlso snapshot.StepCount > 0 AndAlso snapshot.IsActive Then
            lines.Add($"Progress: Step {snapshot.StepNumber:N0} of {snapshot.StepCount:N0}")
        End If

        If snapshot.CompletedAtUtc.HasValue Then
            lines.Add($"Completed: {snapshot.CompletedAtUtc.Value.ToLocalTime():g}")
        End If

        If snapshot.TableCount > 0 OrElse snapshot.FieldCount > 0 Then
            lines.Add($"Catalog: {snapshot.TableCount:N0} tables, {snapshot.FieldCount:N0} fields")
        End If

        If snapshot.ImportedJoinRuleCount > 0 Then
            lines.Add($"Imported joins: {snapshot.ImportedJoinRuleCount:N0}")
        End If

        ' An error message takes precedence; progress text is shown only when there is no error.
        If Not String.IsNullOrWhiteSpace(snapshot.ErrorMessage) Then
            lines.Add("")
            lines.Add(snapshot.ErrorMessage)
        ElseIf Not String.IsNullOrWhiteSpace(snapshot.StatusText) Then
            lines.Add("")
            lines.Add(BuildSchemaRefreshProgressText(snapshot))
        End If

        Return String.Join(Environment.NewLine, lines)
    End Function

    Private Sub SaveScalarKnowledge(Optional showConfirmation As Boolean = False,
                                    Optional updateRetrievalIndex As Boolean = True,
                                    Optional refreshStoredCatalogStatus As Boolean = True)
        ' Without a loaded profile the save is a no-op, and the dirty flag keeps its value.
        If _profile Is Nothing Then
            Return
        End If

        _profile.AgentInstructions = _agentInstructionsTextEdit.Text.Trim()
        ' The report builder prompt mirrors the agent instructions and is stamped in UTC at each
        ' save.
        _profile.ReportBuilderPrompt = _profile.AgentInstructions
        _profile.ReportBuilderPromptUpdatedOn = DateTime.UtcNow
        _profile.SchemaDiscoveryInstructions = _schemaDiscoveryInstructionsTextEdit.Text.Trim()
        _profile.SchemaDiscoveryQuery = _schemaDiscoveryQueryTextEdit.Text.Trim()
        _profile.PreferredJoinDiscoveryQuery = _preferredJoinDiscoveryQueryTextEdit.Text.Trim()
        _profile.ContextLimits = ReadContextLimitsFromEditors()
        PersistListsIntoProfile()

        Try
            _store.SaveProfile(_profile, False)
        Catch
            _scalarDirty = True
            Throw
        End Try
        ' When the store merged concurrent changes, the editors are reloaded so they show the
        ' merged values and not the text that was just typed.
        If _profile.ConcurrentChangesMerged Then
            ApplyKnowledgeProfileToEditors()
        End If
        ' The dirty flag is cleared only after a successful save.
        _scalarDirty = False
        _persistedChanges = True
        If refreshStoredCatalogStatus Then
            RefreshStoredSchemaCatalogStatus()
        End If
        RefreshAgentInstructionEditors()
        ' Save returns once the index job has been requested and does not wait for it; any start
        ' failure is reported by StartBackgroundRetrievalIndexRefresh.
        If updateRetrievalIndex Then
            StartBackgroundRetrievalIndexRefresh("Refreshing retrieval index after saving Knowledge.")
        End If
        UpdateKnowledgeControls()

        If showConfirmation Then
            ShowBusySafeMessage("Knowledge was saved for this connection.")
        End If
    End Sub

    Private Sub PersistListsIntoProfile()
        ' Each list is cloned into the profile, so later edits in the editor lists do not change
        ' the saved profile object.
        _profile.JoinRules = _joinRules.Select(Function(rule) ConnectionKnowledgeStore.CloneJoinRule(rule)).ToList()
        _profile.ExampleReports = _exampleReports.Select(Function(query) ConnectionKnowledgeStore.CloneExampleReport(query)).ToList()
        _profile.SuccessfulQueries = _successfulQueries.Select(Function(query) ConnectionKnowledgeStore.CloneSuccessfulQuery(query)).ToList()
        _profile.RepairLessons = _repairLessons.Select(Function(lesson) ConnectionKnowledgeStore.CloneRepairLesson(lesson)).ToList()
        ' Null memories and memories whose Scope is "user" in any case are left out of the
        ' connection profile.
        _profile.UserMemories = _userMemories.
            Where(Function(memory) memory IsNot Nothing AndAlso Not String.Equals(memory.Scope, "user", StringComparison.OrdinalIgnoreCase)).
            Select(Function(memory) ConnectionKnowledgeStore.CloneUserMemory(memory)).
            ToList()
        _profile.SchemaVocabulary = _schemaVocabulary.Select(Function(entry) ConnectionKnowledgeStore.CloneSchemaVocabularyEntry(entry)).ToList()
        _profile.LearningCandidates = _learningCandidates.Select(Function(candidate) ConnectionKnowledgeStore.CloneLearningCandidate(candidate)).ToList()
    End Sub

    Private Sub ApplyContextLimitsToEditors(limits As KnowledgeContextLimits)

        ' When the limits are Nothing, the defaults are used instead, so every spin editor always
        ' gets a value.
        Dim normalized = ConnectionKnowledgeStore.CloneContextLimits(If(limits, ConnectionKnowledgeStore.CreateDefaultContextLimits()))
        _limitSchemaTablesSpinEdit.Value = normalized.MaxSchemaTables
        _limitFieldsPerTableSpinEdit.Value = normalized.MaxFieldsPerTable
        _limitTotalSchemaFieldsSpinEdit.Value = normalized.MaxTotalSchemaFields
        _limitSchemaPromptCharactersSpinEdit.Value = normalized.MaxSchemaPromptCharacters
        _limitJoinRulesSpinEdit.Value = normalized.MaxJoinRules
        _limitExampleReportsSpinEdit.Value = normalized.MaxExampleReports
        _limitSuccessfulQueriesSpinEdit.Value = normalized.MaxSuccessfulQueries
        _limitSuccessfulQuerySummariesSpinEdit.Value = normalized.MaxSuccessfulQuerySummaries
        _limitJoinEvidenceSpinEdit.Value = normalized.MaxJoinEvidence
        _limitMemoriesSpinEdit.Value = normalized.MaxMemories
        _limitRepairLessonsSpinEdit.Value = normalized.MaxRepairLessons
    End Sub
End Class
