' Builds the knowledge editor's context limits from its spin editors, and runs the form's save,
' delete, promote, toggle and refresh actions for join rules, example reports, successful
' feedback, repair lessons, learning candidates and memories. Most actions first check
' `_suppressKnowledgeSelectionOperations` or the connection fields, then read the selection or
' editor text. They then pass a delegate taking a cancellation token, plus success and progress
' messages, to `RunPersistenceOperationAsync`, which calls into `ConnectionKnowledgeStore`. The
' schema refresh and file import manage their own progress and reload paths instead. The Render
' methods rebuild a `DataTable` for each grid from the in-memory lists, keyed by "Id", and restore
' the row focused before the rebind.
Partial Public Class KnowledgeEditorForm
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Gathers every spin editor into one `KnowledgeContextLimits` value, so each limit shown on
    ''' screen maps to exactly one property; adding a limit means adding both an editor and a line
    ''' here.
    ''' </summary>
    Private Function ReadContextLimitsFromEditors() As KnowledgeContextLimits
        Return New KnowledgeContextLimits With {
            .MaxSchemaTables = ReadLimitValue(_limitSchemaTablesSpinEdit),
            .MaxFieldsPerTable = ReadLimitValue(_limitFieldsPerTableSpinEdit),
            .MaxTotalSchemaFields = ReadLimitValue(_limitTotalSchemaFieldsSpinEdit),
            .MaxSchemaPromptCharacters = ReadLimitValue(_limitSchemaPromptCharactersSpinEdit),
            .MaxJoinRules = ReadLimitValue(_limitJoinRulesSpinEdit),
            .MaxExampleReports = ReadLimitValue(_limitExampleReportsSpinEdit),
            .MaxSuccessfulQueries = ReadLimitValue(_limitSuccessfulQueriesSpinEdit),
            .MaxSuccessfulQuerySummaries = ReadLimitValue(_limitSuccessfulQuerySummariesSpinEdit),
            .MaxJoinEvidence = ReadLimitValue(_limitJoinEvidenceSpinEdit),
            .MaxMemories = ReadLimitValue(_limitMemoriesSpinEdit),
            .MaxRepairLessons = ReadLimitValue(_limitRepairLessonsSpinEdit)
        }
    End Function

    ''' <summary>
    ''' A missing editor yields 0 rather than throwing. Otherwise the editor's Decimal value goes
    ''' through `Convert.ToInt32`, which rounds to the nearest integer with ties to even, so 2.5
    ''' becomes 2 and 3.5 becomes 4.
    ''' </summary>
    Private Shared Function ReadLimitValue(editor As DevExpress.XtraEditors.SpinEdit) As Integer
        If editor Is Nothing Then
            Return 0
        End If
        Return Convert.ToInt32(editor.Value)
    End Function

    ''' <summary>
    ''' Loads the store's default limits into the editors, then calls the change handler directly.
    ''' This makes the reset always count as an unsaved scalar change and refresh dependent editors,
    ''' whether or not the editors raised their own change events.
    ''' </summary>
    Private Sub ResetLimitsToDefaults()
        ApplyContextLimitsToEditors(ConnectionKnowledgeStore.CreateDefaultContextLimits())
        ScalarEditor_EditValueChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Shared handler for scalar editors: it flags unsaved scalar state first, so the agent
    ''' instruction editors and control enabling refresh against the dirty state.
    ''' </summary>
    Private Sub ScalarEditor_EditValueChanged(sender As Object, e As EventArgs)
        _scalarDirty = True
        RefreshAgentInstructionEditors()
        UpdateKnowledgeControls()
    End Sub

#Region "Join Rules"

    ''' <summary>
    ''' Saves the join rule typed into the four path editors. The rule is built by
    ''' `ConnectionKnowledgeStore` from the connection, the path, the join type text and the
    ''' preferred flag, then upserted.
    ''' </summary>
    Private Async Function SaveJoinRuleAsync() As Task
        If _suppressKnowledgeSelectionOperations Then
            Return
        End If

        ' `TryCast` gives Nothing for a non-string `EditValue`, which becomes "" before trimming,
        ' so an empty editor and one holding another type both fail the check below.
        Dim fromTable = If(TryCast(_joinRuleFromTableTextEdit.EditValue, String), "").Trim()
        Dim fromColumn = If(TryCast(_joinRuleFromColumnTextEdit.EditValue, String), "").Trim()
        Dim toTable = If(TryCast(_joinRuleToTableTextEdit.EditValue, String), "").Trim()
        Dim toColumn = If(TryCast(_joinRuleToColumnTextEdit.EditValue, String), "").Trim()

        ' All four names are required. A path with any blank part stops here with a message, and
        ' nothing is persisted.
        If String.IsNullOrWhiteSpace(fromTable) OrElse String.IsNullOrWhiteSpace(fromColumn) OrElse
           String.IsNullOrWhiteSpace(toTable) OrElse String.IsNullOrWhiteSpace(toColumn) Then
            ShowError("Enter table and column names.")
            Return
        End If

        ' Join type and preferred flag are taken as shown. Only the four path names are validated.
        Dim joinRule = ConnectionKnowledgeStore.CreateJoinRuleForPaths(_connectionName, fromTable, fromColumn, toTable, toColumn, _joinRuleTypeCombo.Text, _joinRulePreferredCheckEdit.Checked)
        Await RunPersistenceOperationAsync(Async Function(cancellationToken)
                                               Await ConnectionKnowledgeStore.UpsertJoinRuleAsync(_connectionName, joinRule, cancellationToken).ConfigureAwait(False)
                                           End Function, $"Join rule saved for {_connectionName}.", "Saving join rule...")
    End Function

    ''' <summary>
    ''' Deletes the selected rule by its four path names rather than its Id, so any stored rule with
    ''' the same from/to table and column pair is targeted.
    ''' </summary>
    Private Async Function DeleteSelectedJoinRuleAsync() As Task
        If _suppressKnowledgeSelectionOperations Then
            Return
        End If

        Dim rule = GetSelectedJoinRule()
        If rule Is Nothing Then
            ShowError("Select a join rule to delete.")
            Return
        End If

        Await RunPersistenceOperationAsync(Function(cancellationToken) ConnectionKnowledgeStore.DeleteJoinRuleForPathsAsync(_connectionName, rule.FromTable, rule.FromColumn, rule.ToTable, rule.ToColumn, cancellationToken), "Join rule deleted.", "Deleting join rule...")
    End Function

    ''' <summary>
    ''' Needs both a connection name and an open connection, because the preferred rule refresh that
    ''' follows reads `_connection`.
    ''' </summary>
    Private Async Function RefreshDiscoveredJoinRulesAsync() As Task
        If String.IsNullOrWhiteSpace(_connectionName) OrElse _connection Is Nothing Then
            ShowError("Open the editor for a selected SQL connection first.")
            Return
        End If

        Await RunPersistenceOperationAsync(Async Function(cancellationToken)
                                                ' Evidence and inferred rules are cleared before
                                                ' preferred rules are recomputed, so the refresh
                                                ' starts from recorded evidence only. The count
                                                ' returned by the refresh is not used here.
                                                Await ConnectionKnowledgeStore.DeleteJoinEvidenceAndInferredJoinRulesAsync(_connectionName, cancellationToken).ConfigureAwait(False)
                                                Await RefreshPreferredJoinRulesIfNeededAsync().ConfigureAwait(False)
                                            End Function, "Discovered join data refreshed from recorded evidence.", "Refreshing discovered join data...")
    End Function

    ''' <summary>
    ''' Returns 0 without touching the store when no connection is open. Otherwise it returns the
    ''' store's count of learned rules, which `RefreshSchemaCatalogAsync` shows in its status text.
    ''' </summary>
    Private Async Function RefreshPreferredJoinRulesIfNeededAsync() As Task(Of Integer)
        If String.IsNullOrWhiteSpace(_connectionName) OrElse _connection Is Nothing Then
            Return 0
        End If

        Dim learnedRuleCount = Await ConnectionKnowledgeStore.RefreshPreferredJoinRulesIfNeededAsync(_connectionName, _connection).ConfigureAwait(True)
        Return learnedRuleCount
    End Function

    ''' <summary>
    ''' Reloads the schema catalog, seeds inferred joins, reapplies preferred join rules and reports
    ''' counts. It then starts a background vocabulary profile build for the new schema fingerprint.
    ''' Unlike the other actions, it drives its own progress scope so schema prewarm steps can
    ''' report weighted progress.
    ''' </summary>
    Private Async Function RefreshSchemaCatalogAsync() As Task
        If String.IsNullOrWhiteSpace(_connectionName) OrElse _connection Is Nothing Then
            ShowError("Open the editor for a selected SQL connection first.")
            Return
        End If

        ' Declared outside the Try so that Catch and Finally can see whether the scope is still
        ' owned by this method.
        Dim persistenceScope As PersistenceProgressScope = Nothing
        Try
            persistenceScope = BeginPersistenceOperation("Refreshing schema and discovering joins...")
            ' The progress callback captures this copy rather than `persistenceScope`, so late
            ' progress reports still reach the original scope after `persistenceScope` is cleared
            ' below.
            Dim activeScope = persistenceScope

            ' `UpdateKnowledgeControls` reflects the busy state, and `DoEvents` lets the form
            ' repaint before the long await begins.
            UpdateKnowledgeControls()
            Application.DoEvents()

            ' The `Progress(Of T)` is created on the UI thread, so its callbacks are posted back
            ' there. Weighted statuses carry a fraction; the others are shown as indeterminate
            ' progress.
            Dim inferredRuleCount = Await ReportBuilderSchemaContextService.SeedInferredJoinsAsync(_connectionName, _connection, New Progress(Of SchemaPrewarmStatus)(
                Sub(status)
                    QueuePersistenceProgressUpdate(activeScope, status.Message, If(status.IsWeighted, PersistenceProgressKind.Weighted, PersistenceProgressKind.Unknown), status.Progress)
                End Sub)).ConfigureAwait(True)
            Dim preferredRuleCount = Await RefreshPreferredJoinRulesIfNeededAsync().ConfigureAwait(True)
            Dim catalog = ReportBuilderSchemaContextService.CatalogForSearch(_connectionName)
            ' A missing catalog or table list counts as zero tables.
            Dim tableCount = If(catalog?.Tables?.Count, 0)
            ' Sums column counts across tables, with a missing table list treated as empty and a
            ' missing column list as 0. For example, tables with 4, 5 and no columns give 9.
            Dim columnCount = If(catalog?.Tables, New List(Of ReportBuilderSchemaTableMetadata)()).Sum(Function(table) If(table.Columns?.Count, 0))
            Dim statusText = $"Schema refreshed. {tableCount} tables, {columnCount} columns, {inferredRuleCount} inferred joins, {preferredRuleCount} reusable join rules applied."
            ' The fingerprint is computed while the catalog is in hand, and the background task
            ' below captures it, so the vocabulary profile matches this refresh.
            Dim schemaFingerprint = ConnectionKnowledgeStore.ComputeSchemaFingerprint(catalog)
            QueuePersistenceProgressUpdate(persistenceScope, statusText, PersistenceProgressKind.Complete, 1.0R)
            CompletePersistenceOperationAfterProgress(persistenceScope, statusText)
            ' Clearing the local scope hands ownership back. The Finally block then passes Nothing
            ' to `EndPersistenceOperation`, and a later exception falls back to the form-level
            ' scope.
            persistenceScope = Nothing
            ' Runs after the visible operation has completed, so a vocabulary failure shows only
            ' the supplied message and does not undo the refresh.
            RunBackgroundPostSaveTask("schema-vocabulary-profile",
                                      Async Function(cancellationToken)
                                          Await ConnectionKnowledgeStore.EnsureSchemaVocabularyProfileAsync(_connectionName, schemaFingerprint, cancellationToken).ConfigureAwait(False)
                                      End Function, "This schema refreshed, but I could not bake its vocabulary right now.")

        Catch ex As Exception
            Dim errorMessage = $"This schema refresh did not finish. The report builder may not know the latest schema yet. {ex.Message}"
            ' Uses the local scope if this method still owns it, otherwise the form's schema
            ' refresh scope; with neither, the error is shown directly.
            Dim scopeToFail = If(persistenceScope, _refreshSchemaCatalogPersistenceScope)
            If scopeToFail IsNot Nothing Then
                FailPersistenceOperation(scopeToFail, BuildSchemaRefreshErrorMessage(errorMessage))
            Else
                ShowError(BuildSchemaRefreshErrorMessage(errorMessage))
            End If
        Finally
            ' Runs on success and failure alike, so controls leave the busy state in both cases.
            UpdateKnowledgeControls()
            EndPersistenceOperation(persistenceScope)
        End Try
    End Function

    ''' <summary>
    ''' Adds the catalog service's last diagnostic for this connection, after a blank line, when one
    ''' exists; otherwise the message is returned unchanged.
    ''' </summary>
    Private Function BuildSchemaRefreshErrorMessage(message As String) As String
        Dim diagnostic = ReportBuilderSchemaContextService.GetLastCatalogDiagnostic(_connectionName)
        If String.IsNullOrWhiteSpace(diagnostic) Then
            Return message
        End If
        Return $"{message}{Environment.NewLine}{Environment.NewLine}Diagnostic: {diagnostic}"
    End Function

#End Region

#Region "Example Reports And Feedback"

    ''' <summary>
    ''' Creates an example report from the editors when none is selected, or updates the selected
    ''' one. A request and a SQL template are both required.
    ''' </summary>
    Private Async Function SaveExampleReportAsync() As Task
        If _suppressKnowledgeSelectionOperations Then
            Return
        End If

        Dim userRequest = If(TryCast(_exampleReportRequestTextEdit.EditValue, String), "").Trim()
        Dim sqlTemplate = If(TryCast(_exampleReportSqlTextEdit.EditValue, String), "").Trim()
        ' The selection is read before validation but is only used once both fields are known to
        ' be non-blank.
        Dim existing = GetSelectedExampleReport()

        If String.IsNullOrWhiteSpace(userRequest) OrElse String.IsNullOrWhiteSpace(sqlTemplate) Then
            ShowError("Enter a user request and a sample SQL template.")
            Return
        End If

        Dim report As KnowledgeExampleReport
        If existing Is Nothing Then
            report = ConnectionKnowledgeStore.CreateExampleReport(_connectionName, _exampleReportDescriptionTextEdit.Text, userRequest, sqlTemplate)
        Else
            ' The selected report is cloned and the clone is edited, so the in-memory list item
            ' stays unchanged unless the upsert runs.
            report = ConnectionKnowledgeStore.CloneExampleReport(existing)
            ' Name and Description both come from the description editor, so a report edited here
            ' always has the two equal.
            report.Name = If(_exampleReportDescriptionTextEdit.Text, "").Trim()
            report.Description = If(_exampleReportDescriptionTextEdit.Text, "").Trim()
            report.UserRequest = userRequest
            report.SqlTemplate = sqlTemplate
        End If

        Await RunPersistenceOperationAsync(Async Function(cancellationToken)
                                               Await ConnectionKnowledgeStore.UpsertExampleReportAsync(_connectionName, report, cancellationToken).ConfigureAwait(False)
                                           End Function, "Example report prompt saved.", "Saving example prompt...")
    End Function

    ''' <summary>
    ''' Asks for confirmation before deleting; deletion is by report Id.
    ''' </summary>
    Private Async Function DeleteSelectedExampleReportAsync() As Task
        If _suppressKnowledgeSelectionOperations Then
            Return
        End If

        Dim report = GetSelectedExampleReport()
        If report Is Nothing Then
            ShowError("Select an example report to delete.")
            Return
        End If

        ' Reports without a name are identified by Id in the prompt.
        If MessageBox.Show(Me, $"Delete example report '{If(String.IsNullOrWhiteSpace(report.Name), report.Id, report.Name)}'?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then
            Return
        End If

        Await RunPersistenceOperationAsync(Function(cancellationToken) ConnectionKnowledgeStore.DeleteExampleReportAsync(_connectionName, report.Id, cancellationToken), "Example report deleted.", "Deleting example report...")
    End Function

    ''' <summary>
    ''' Lets the user pick several files; each is parsed and upserted in turn, and the form is
    ''' reloaded once at the end. This path calls the store directly rather than through
    ''' `RunPersistenceOperationAsync`, and passes no cancellation token.
    ''' </summary>
    Private Async Function ImportExampleReportsAsync() As Task
        Using dialog As New OpenFileDialog() With {
            .CheckFileExists = True,
            .Filter = "SQL Files (*.sql)|*.sql|Markdown Files (*.md)|*.md|Text Files (*.txt)|*.txt|All Files (*.*)|*.*",
            .Multiselect = True,
            .Title = "Add Example Reports"
        }
            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            Dim imported = 0
            For Each filePath In dialog.FileNames
                ' Files are processed one at a time. A file the parser returns Nothing for is
                ' skipped and not counted.
                Dim report = Await ExampleReportFileParser.ParseAsync(filePath).ConfigureAwait(True)
                If report Is Nothing Then
                    Continue For
                End If

                ' An exception here or in the parser leaves the loop, with files before it already
                ' stored and no reload performed.
                Await ConnectionKnowledgeStore.UpsertExampleReportAsync(_connectionName, report).ConfigureAwait(True)
                imported += 1
            Next

            ' With nothing imported, the form is neither reloaded nor marked with an OK result.
            If imported <= 0 Then
                ShowError("No example report files could be imported.")
                Return
            End If

            ' The unsaved-scalar flag is reset before LoadKnowledgeProfile reloads the form.
            _scalarDirty = False
            LoadKnowledgeProfile()
            _guidanceLabel.Text = $"{imported} example report file{If(imported = 1, "", "s")} imported."
            ' After at least one import, the form's `DialogResult` is set to OK.
            Me.DialogResult = DialogResult.OK
            UpdateStatusBar()
        End Using
    End Function

    ''' <summary>
    ''' Deletes the selected successful feedback item by its Id.
    ''' </summary>
    Private Async Function DeleteSelectedSuccessfulQueryAsync() As Task
        If _suppressKnowledgeSelectionOperations Then
            Return
        End If

        Dim item = GetSelectedSuccessfulQuery()
        If item Is Nothing Then
            ShowError("Select a successful feedback item to delete.")
            Return
        End If

        Await RunPersistenceOperationAsync(Function(cancellationToken) ConnectionKnowledgeStore.DeleteSuccessfulQueryAsync(_connectionName, item.Id, cancellationToken), "Feedback item deleted.", "Deleting feedback item...")
    End Function

    ''' <summary>
    ''' Hands the selected feedback item's Id to the store's promotion into an example report.
    ''' </summary>
    Private Async Function PromoteSelectedSuccessfulQueryAsync() As Task
        If _suppressKnowledgeSelectionOperations Then
            Return
        End If

        Dim item = GetSelectedSuccessfulQuery()
        If item Is Nothing Then
            ShowError("Select a successful feedback item to promote.")
            Return
        End If

        Await RunPersistenceOperationAsync(Function(cancellationToken) ConnectionKnowledgeStore.PromoteSuccessfulQueryAsync(_connectionName, item.Id, cancellationToken), "Feedback item promoted to an example report.", "Promoting feedback item...")
    End Function

    ''' <summary>
    ''' Flips the disabled state of the selected feedback item.
    ''' </summary>
    Private Async Function ToggleSelectedSuccessfulQueryDisabledAsync() As Task
        If _suppressKnowledgeSelectionOperations Then
            Return
        End If

        Dim item = GetSelectedSuccessfulQuery()
        If item Is Nothing Then
            ShowError("Select feedback to disable or enable.")
            Return
        End If

        ' A set `DisabledAtUtc` means the item is disabled, so this requests enabling. For
        ' example, an item with no timestamp gets `disable` = True. Both the success and progress
        ' messages follow the same flag.
        Dim disable = Not item.DisabledAtUtc.HasValue
        Await RunPersistenceOperationAsync(Function(cancellationToken) ConnectionKnowledgeStore.SetSuccessfulQueryDisabledAsync(_connectionName, item.Id, disable, cancellationToken), If(disable, "Feedback item disabled.", "Feedback item enabled."), If(disable, "Disabling feedback item...", "Enabling feedback item..."))
    End Function

    ''' <summary>
    ''' Asks the store to rebuild memories derived from successful feedback for this connection.
    ''' </summary>
    Private Async Function RefreshSuccessfulQueriesAsync() As Task
        If String.IsNullOrWhiteSpace(_connectionName) OrElse _connection Is Nothing Then
            ShowError("Open the editor for a selected SQL connection first.")
            Return
        End If

        Await RunPersistenceOperationAsync(Async Function(cancellationToken)
                                                Await ConnectionKnowledgeStore.RefreshSuccessfulQueryDerivedMemoriesAsync(_connectionName, _connection, cancellationToken).ConfigureAwait(False)
                                            End Function, "Successful feedback has been refreshed.", "Refreshing successful feedback...")
    End Function

#End Region

#Region "Repair Lessons"

    ''' <summary>
    ''' Rebuilds repair lessons from the store's repaired SQL history for this connection.
    ''' </summary>
    Private Async Function RefreshRepairLessonsAsync() As Task
        If String.IsNullOrWhiteSpace(_connectionName) OrElse _connection Is Nothing Then
            ShowError("Open the editor for a selected SQL connection first.")
            Return
        End If

        Await RunPersistenceOperationAsync(Function(cancellationToken) ConnectionKnowledgeStore.RefreshRepairLessonsAsync(_connectionName, _connection, cancellationToken), "Repair lessons refreshed from successful repaired SQL pairs.", "Refreshing repair lessons...")
    End Function

    ''' <summary>
    ''' Only a connection name is required here; `_connection` is passed on as it is.
    ''' </summary>
    Private Async Function RefreshLearningCandidatesAsync() As Task
        If String.IsNullOrWhiteSpace(_connectionName) Then
            ShowError("Open the editor for a selected SQL connection first.")
            Return
        End If

        Await RunPersistenceOperationAsync(Function(cancellationToken) ConnectionKnowledgeStore.RefreshLearningCandidatesAsync(_connectionName, _connection, cancellationToken), "Learning inbox refreshed.", "Refreshing learning inbox...")
    End Function

    ''' <summary>
    ''' Deletes the selected repair lesson by its Id.
    ''' </summary>
    Private Async Function DeleteSelectedRepairLessonAsync() As Task
        If _suppressKnowledgeSelectionOperations Then
            Return
        End If

        Dim item = GetSelectedRepairLesson()
        If item Is Nothing Then
            ShowError("Select a repair lesson to delete.")
            Return
        End If

        Await RunPersistenceOperationAsync(Function(cancellationToken) ConnectionKnowledgeStore.DeleteRepairLessonAsync(_connectionName, item.Id, cancellationToken), "Repair lesson deleted.", "Deleting repair lesson...")
    End Function

    ''' <summary>
    ''' Flips the selected lesson's disabled state. As with feedback items, a set `DisabledAtUtc`
    ''' leads to an enable request.
    ''' </summary>
    Private Async Function ToggleSelectedRepairLessonDisabledAsync() As Task
        If _suppressKnowledgeSelectionOperations Then
            Return
        End If

        Dim item = GetSelectedRepairLesson()
        If item Is Nothing Then
            ShowError("Select a repair lesson to disable or enable.")
            Return
        End If

        Dim disable = Not item.DisabledAtUtc.HasValue
        Await RunPersistenceOperationAsync(Function(cancellationToken) ConnectionKnowledgeStore.SetRepairLessonDisabledAsync(_connectionName, item.Id, disable, cancellationToken), If(disable, "Repair lesson disabled.", "Repair lesson enabled."), If(disable, "Disabling repair lesson...", "Enabling repair lesson..."))
    End Function

    ''' <summary>
    ''' Promotes a learning candidate into the knowledge it came from, then marks the candidate
    ''' accepted. The whole sequence runs inside one persistence operation.
    ''' </summary>
    Private Async Function PromoteSelectedLearningCandidateAsync() As Task
        If _suppressKnowledgeSelectionOperations Then
            Return
        End If

        Dim candidate = GetSelectedLearningCandidate()
        If candidate Is Nothing Then
            ShowError("Select a learning candidate to promote.")
            Return
        End If

        Await RunPersistenceOperationAsync(Async Function(cancellationToken)
                                               ' The Id is trimmed and later matched
                                               ' case-insensitively against the refreshed
                                               ' candidates.
                                               Dim itemId = If(candidate.Id, "").Trim()

                                               ' Candidate rows are projections, but the backend promotion helpers operate
                                               ' on the historical source rows. Refresh them in the same serialized backend
                                               ' operation so the inbox row identified by the UI is actually findable.
                                               Await ConnectionKnowledgeStore.RefreshSuccessfulQueryDerivedMemoriesAsync(_connectionName, _connection, cancellationToken).ConfigureAwait(False)
                                               Await ConnectionKnowledgeStore.RefreshRepairLessonsAsync(_connectionName, _connection, cancellationToken).ConfigureAwait(False)

                                               ' A Nothing result from the store is handled by the
                                               ' null-conditional call, leaving `refreshedMatch` as
                                               ' Nothing.
                                               Dim refreshed = Await ConnectionKnowledgeStore.GetLearningCandidatesAsync(_connectionName, _connection, cancellationToken).ConfigureAwait(False)
                                               Dim refreshedMatch = refreshed?.FirstOrDefault(Function(item) String.Equals(item.Id, itemId, StringComparison.OrdinalIgnoreCase))
                                               If refreshedMatch Is Nothing Then
                                                   ' Thrown inside the operation delegate, so it ends
                                                   ' the sequence before anything is promoted or
                                                   ' accepted, and reaches
                                                   ' `RunPersistenceOperationAsync` like any other
                                                   ' failure.
                                                   Throw New InvalidOperationException("The learning candidate is no longer available. Refresh the Learning Inbox and try again.")
                                               End If

                                               ' Repair lesson candidates promote through the
                                               ' repair lesson path and all others through the
                                               ' successful feedback path. In both branches the
                                               ' source item is promoted by `SourceItemId` and the
                                               ' candidate is accepted by its own Id, in that
                                               ' order.
                                               If ConnectionKnowledgeMaintenanceService.IsRepairLessonLearningCandidate(refreshedMatch) Then
                                                   Await ConnectionKnowledgeStore.PromoteRepairLessonAsync(_connectionName, refreshedMatch.SourceItemId, cancellationToken).ConfigureAwait(False)
                                                   Await ConnectionKnowledgeStore.AcceptLearningCandidateAsync(_connectionName, refreshedMatch.Id, cancellationToken).ConfigureAwait(False)
                                               Else
                                                   Await ConnectionKnowledgeStore.PromoteSuccessfulQueryAsync(_connectionName, refreshedMatch.SourceItemId, cancellationToken).ConfigureAwait(False)
                                                   Await ConnectionKnowledgeStore.AcceptLearningCandidateAsync(_connectionName, refreshedMatch.Id, cancellationToken).ConfigureAwait(False)
                                               End If
                                           End Function, "Learning candidate promoted.", "Promoting learning candidate...")
    End Function

    ''' <summary>
    ''' Dismisses the selected candidate by its Id, with no source refresh, unlike promotion.
    ''' </summary>
    Private Async Function DismissSelectedLearningCandidateAsync() As Task
        If _suppressKnowledgeSelectionOperations Then
            Return
        End If

        Dim candidate = GetSelectedLearningCandidate()
        If candidate Is Nothing Then
            ShowError("Select a learning candidate to dismiss.")
            Return
        End If

        Await RunPersistenceOperationAsync(Function(cancellationToken) ConnectionKnowledgeStore.DismissLearningCandidateAsync(_connectionName, candidate.Id, cancellationToken), "Learning candidate dismissed.", "Dismissing learning candidate...")
    End Function

    ''' <summary>
    ''' Deletes the selected candidate by its Id.
    ''' </summary>
    Private Async Function DeleteSelectedLearningCandidateAsync() As Task
        If _suppressKnowledgeSelectionOperations Then
            Return
        End If

        Dim candidate = GetSelectedLearningCandidate()
        If candidate Is Nothing Then
            ShowError("Select a learning candidate to delete.")
            Return
        End If

        Await RunPersistenceOperationAsync(Function(cancellationToken) ConnectionKnowledgeStore.DeleteLearningCandidateAsync(_connectionName, candidate.Id, cancellationToken), "Learning candidate deleted.", "Deleting learning candidate...")
    End Function

    ''' <summary>
    ''' Copies the selected candidate's suggested test case JSON to the clipboard. It runs
    ''' synchronously and without the suppression check used by the other candidate actions.
    ''' </summary>
    Private Sub CopySelectedLearningCandidateFixture()
        Dim candidate = GetSelectedLearningCandidate()
        If candidate Is Nothing Then
            ShowError("Select a learning candidate to copy.")
            Return
        End If

        Dim fixtureJson = If(candidate.SuggestedFixtureJson, "").Trim()
        ' `Clipboard.SetText` rejects an empty string, so blank or whitespace-only JSON is stopped
        ' here with a message.
        If String.IsNullOrWhiteSpace(fixtureJson) Then
            ShowError("This learning candidate does not have a suggested test case yet.")
            Return
        End If

        Clipboard.SetText(fixtureJson)
        _guidanceLabel.Text = "Learning candidate test case copied."
        UpdateStatusBar()
    End Sub

#End Region

#Region "Memories"

    ''' <summary>
    ''' Saves the memory text from the editor, either as a new memory or onto the selected one, and
    ''' refocuses the saved row when the operation succeeds.
    ''' </summary>
    Private Async Function SaveMemoryAsync() As Task
        If _suppressKnowledgeSelectionOperations Then
            Return
        End If

        Dim content = If(TryCast(_memoryContentTextEdit.EditValue, String), "").Trim()
        ' The length limit is checked after trimming, so surrounding whitespace does not count
        ' toward `MaxMemoryLength`.
        If String.IsNullOrWhiteSpace(content) OrElse content.Length > ConnectionKnowledgeStore.MaxMemoryLength Then
            ShowError($"Enter a memory up to {ConnectionKnowledgeStore.MaxMemoryLength} characters.")
            Return
        End If

        Dim existing = GetSelectedMemory()
        ' `If(existing, ...)` returns the selected object itself, so the updates below change the
        ' in-memory item before the store is called. A new memory takes the combo texts as typed.
        Dim memory = If(existing, ConnectionKnowledgeStore.CreateMemory(_connectionName, content, _memoryKindCombo.Text, _memoryScopeCombo.Text))
        If existing IsNot Nothing Then
            memory.Content = ConnectionKnowledgeStore.ClampMemoryContent(content)
            ' Blank kind or scope combos fall back to "note" and "general" for an existing memory.
            memory.Kind = If(String.IsNullOrWhiteSpace(_memoryKindCombo.Text), "note", _memoryKindCombo.Text.Trim())
            memory.Scope = If(String.IsNullOrWhiteSpace(_memoryScopeCombo.Text), "general", _memoryScopeCombo.Text.Trim())
        End If

        ' Filled inside the delegate after the upsert returns, and read once the operation has
        ' finished.
        Dim savedMemoryId = String.Empty
        Await RunPersistenceOperationAsync(Async Function(cancellationToken)
                                               Dim savedMemory = Await ConnectionKnowledgeStore.UpsertMemoryAsync(_connectionName, memory, cancellationToken).ConfigureAwait(False)
                                               savedMemoryId = If(savedMemory?.Id, "")
                                           End Function, "Memory saved.", "Saving memory...")

        ' Re-renders only when the form's operation scope reports success. The saved Id is
        ' preferred, with the local memory's Id used when the store returned none.
        If _persistenceOperationScope IsNot Nothing AndAlso _persistenceOperationScope.Succeeded Then
            RenderMemories(If(String.IsNullOrWhiteSpace(savedMemoryId), memory.Id, savedMemoryId))
        End If
    End Function

    ''' <summary>
    ''' Each Render method follows the same steps: read the focused Id, rebuild the table from the
    ''' list, bind with "Id" as key, then refocus that Id. `Convert.ToString` turns a missing focus
    ''' value into "".
    ''' </summary>
    Private Sub RenderJoinRules()
        Dim selectedId = Convert.ToString(_joinRulesView.GetFocusedRowCellValue("Id"))
        Dim table As New DataTable()
        table.Columns.Add("Id", GetType(String))
        table.Columns.Add("From Table", GetType(String))
        table.Columns.Add("From Column", GetType(String))
        table.Columns.Add("Join Type", GetType(String))
        table.Columns.Add("To Table", GetType(String))
        table.Columns.Add("To Column", GetType(String))
        table.Columns.Add("Preferred", GetType(String))

        ' Rows are sorted by from-table name, ignoring case; rules with the same from-table keep
        ' their list order. The Preferred column shows "Yes" or stays blank.
        For Each item In _joinRules.OrderBy(Function(joinItem) joinItem.FromTable, StringComparer.OrdinalIgnoreCase)
            table.Rows.Add(item.Id, item.FromTable, item.FromColumn, item.JoinType, item.ToTable, item.ToColumn, If(item.IsPreferred, "Yes", ""))
        Next

        BindGrid(_joinRulesGrid, _joinRulesView, table, "Id")
        RestoreGridSelection(_joinRulesView, selectedId)
    End Sub

    Private Sub RenderExampleReports()
        Dim selectedId = Convert.ToString(_exampleReportsView.GetFocusedRowCellValue("Id"))
        Dim table As New DataTable()
        table.Columns.Add("Id", GetType(String))
        table.Columns.Add("Name", GetType(String))
        table.Columns.Add("Source File", GetType(String))
        table.Columns.Add("Description", GetType(String))
        table.Columns.Add("Example Prompt", GetType(String))
        table.Columns.Add("SQL Template", GetType(String))

        ' Sorted by name, ignoring case; a blank name is shown as "(unnamed)".
        For Each report In _exampleReports.OrderBy(Function(item) item.Name, StringComparer.OrdinalIgnoreCase)
            table.Rows.Add(report.Id, If(String.IsNullOrWhiteSpace(report.Name), "(unnamed)", report.Name), report.SourceFilePath, report.Description, report.UserRequest, report.SqlTemplate)
        Next

        BindGrid(_exampleReportsGrid, _exampleReportsView, table, "Id")
        RestoreGridSelection(_exampleReportsView, selectedId)
    End Sub

    Private Sub RenderSuccessfulQueries()
        Dim selectedId = Convert.ToString(_successfulQueriesView.GetFocusedRowCellValue("Id"))
        Dim table As New DataTable()
        table.Columns.Add("Id", GetType(String))
        table.Columns.Add("Description", GetType(String))
        table.Columns.Add("Result Columns", GetType(String))
        table.Columns.Add("Rows", GetType(Integer))
        table.Columns.Add("Use Count", GetType(Integer))
        table.Columns.Add("Last Used", GetType(String))
        table.Columns.Add("Provider", GetType(String))
        table.Columns.Add("Confidence", GetType(String))
        table.Columns.Add("Schema", GetType(String))
        table.Columns.Add("Reuse State", GetType(String))
        table.Columns.Add("Promoted", GetType(String))

        ' Newest first by last use. A `LastUsedAtUtc` of `DateTime.MinValue` is shown blank, and
        ' other times use the "u" format.
        For Each item In _successfulQueries.OrderByDescending(Function(queryItem) queryItem.LastUsedAtUtc)
            ' A confidence of 0 or below is blank; others show two decimals, so 0.876 becomes
            ' "0.88". The schema fingerprint is cut to its first 12 characters; an 8-character one
            ' is shown whole.
            table.Rows.Add(item.Id, item.Description, String.Join(", ", If(item.ResultColumns, New List(Of String)())), item.ResultRowCount, item.UseCount, If(item.LastUsedAtUtc = DateTime.MinValue, "", item.LastUsedAtUtc.ToString("u")), item.ProviderKind, If(item.ConfidenceScore <= 0, "", item.ConfidenceScore.ToString("0.00")), If(String.IsNullOrWhiteSpace(item.SchemaFingerprint), "", item.SchemaFingerprint.Substring(0, Math.Min(12, item.SchemaFingerprint.Length))), If(item.DisabledAtUtc.HasValue, "Disabled", "Enabled"), If(item.IsPromotedToExampleReport, "Yes", ""))
        Next

        BindGrid(_successfulQueriesGrid, _successfulQueriesView, table, "Id")
        RestoreGridSelection(_successfulQueriesView, selectedId)
    End Sub

    Private Sub RenderRepairLessons()
        Dim selectedId = Convert.ToString(_repairLessonsView.GetFocusedRowCellValue("Id"))
        Dim table As New DataTable()
        table.Columns.Add("Id", GetType(String))
        table.Columns.Add("Kind", GetType(String))
        table.Columns.Add("Affected Schema", GetType(String))
        table.Columns.Add("Evidence", GetType(Integer))
        table.Columns.Add("Rows", GetType(Integer))
        table.Columns.Add("Last Used", GetType(String))
        table.Columns.Add("Confidence", GetType(String))
        table.Columns.Add("State", GetType(String))
        table.Columns.Add("Guidance", GetType(String))

        For Each item In _repairLessons.OrderByDescending(Function(lessonItem) lessonItem.LastUsedAtUtc)
            ' Joins only the non-blank parts with a dot. Table "Orders" with column "Status" gives
            ' "Orders.Status", table "Orders" with a blank column gives "Orders", and both blank
            ' give "".
            Dim affected = String.Join(".", New String() {item.AffectedTable, item.AffectedColumn}.Where(Function(part) Not String.IsNullOrWhiteSpace(part)))
            table.Rows.Add(item.Id, item.LessonKind, affected, item.EvidenceCount, item.ValidationResultRowCount, If(item.LastUsedAtUtc = DateTime.MinValue, "", item.LastUsedAtUtc.ToString("u")), If(item.ConfidenceScore <= 0, "", item.ConfidenceScore.ToString("0.00")), If(item.DisabledAtUtc.HasValue, "Disabled", "Enabled"), item.Guidance)
        Next

        BindGrid(_repairLessonsGrid, _repairLessonsView, table, "Id")
        RestoreGridSelection(_repairLessonsView, selectedId)
    End Sub

    ''' <summary>
    ''' Splits candidates between the actionable grid and the history grid, and restores focus only
    ''' in whichever grid is active. An explicit `preferredId` overrides the focused row of that
    ''' active view.
    ''' </summary>
    Private Sub RenderLearningCandidates(Optional preferredId As String = Nothing)
        Dim historyActive = IsLearningHistoryViewActive()

        If String.IsNullOrWhiteSpace(preferredId) Then
            preferredId = Convert.ToString(If(historyActive, _learningHistoryView.GetFocusedRowCellValue("Id"), _learningCandidatesView.GetFocusedRowCellValue("Id")))
        End If

        Dim actionableTable = CreateLearningCandidateTable()
        Dim historyTable = CreateLearningCandidateTable()

        ' Newest observations first. Each candidate goes to exactly one table, depending on
        ' whether the maintenance service reports it as actionable.
        For Each item In _learningCandidates.OrderByDescending(Function(candidateItem) candidateItem.LastObservedAtUtc)
            Dim targetTable = If(ConnectionKnowledgeMaintenanceService.IsLearningCandidateActionable(item), actionableTable, historyTable)
            ' Values are added in the column order of `CreateLearningCandidateTable`, and the
            ' effective request is passed ahead of the original request.
            targetTable.Rows.Add(item.Id, item.State, item.CandidateKind, item.EvidenceCount, If(item.LastObservedAtUtc = DateTime.MinValue, "", item.LastObservedAtUtc.ToString("u")), item.SourceEventType, item.ReasonCode, FirstLearningCandidateText(New String() {item.EffectiveUserRequest, item.UserRequest}), BuildLearningCandidateTargetText(item))
        Next

        ' Both grids are rebound on every render, so a candidate whose state changed moves between
        ' them.
        BindGrid(_learningCandidatesGrid, _learningCandidatesView, actionableTable, "Id")
        BindGrid(_learningHistoryGrid, _learningHistoryView, historyTable, "Id")

        If historyActive Then
            RestoreGridSelection(_learningHistoryView, preferredId)
        Else
            RestoreGridSelection(_learningCandidatesView, preferredId)
        End If
    End Sub

    ''' <summary>
    ''' One schema for both learning grids, so they always show the same columns. The order here
    ''' must match the `Rows.Add` arguments in `RenderLearningCandidates`.
    ''' </summary>
    Private Shared Function CreateLearningCandidateTable() As DataTable
        Dim table As New DataTable()
        table.Columns.Add("Id", GetType(String))
        table.Columns.Add("State", GetType(String))
        table.Columns.Add("Kind", GetType(String))
        table.Columns.Add("Evidence", GetType(Integer))
        table.Columns.Add("Observed", GetType(String))
        table.Columns.Add("Source", GetType(String))
        table.Columns.Add("Reason", GetType(String))
        table.Columns.Add("Request", GetType(String))
        table.Columns.Add("Target", GetType(String))
        Return table
    End Function

    ''' <summary>
    ''' An explicit `preferredId`, such as the Id just saved by `SaveMemoryAsync`, takes precedence
    ''' over the currently focused row.
    ''' </summary>
    Private Sub RenderMemories(Optional preferredId As String = Nothing)
        If String.IsNullOrWhiteSpace(preferredId) Then
            preferredId = Convert.ToString(_memoriesView.GetFocusedRowCellValue("Id"))
        End If

        Dim table As New DataTable()
        table.Columns.Add("Id", GetType(String))
        table.Columns.Add("Kind", GetType(String))
        table.Columns.Add("Importance", GetType(String))
        table.Columns.Add("Scope", GetType(String))
        table.Columns.Add("Content", GetType(String))

        ' Memories are listed newest first by creation time.
        For Each item In _userMemories.OrderByDescending(Function(memoryItem) memoryItem.CreatedAtUtc)
            table.Rows.Add(item.Id, item.Kind, item.Importance, item.Scope, item.Content)
        Next

        BindGrid(_memoriesGrid, _memoriesView, table, "Id")
        RestoreGridSelection(_memoriesView, preferredId)
    End Sub

#End Region

End Class
