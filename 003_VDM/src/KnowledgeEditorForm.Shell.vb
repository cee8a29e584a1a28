' Option Compare Text makes every Select Case on tab names below match regardless of letter case,
' the same as the explicit OrdinalIgnoreCase comparisons. This part of the knowledge editor form
' links the selected top-level tab, and for some sections the selected sub-tab, to a section
' title, a refresh caption, the visible contextual ribbon pages and the status bar text. A
' mouse-down on a tab records a pending tab name, and ActivatePendingOrActiveRibbonPage later
' checks it against the actual selection before it picks a ribbon page. The status texts use three
' sources: cached stored-schema counts, the refresh job snapshot shared per connection name, and
' the busy counter and dirty flag. The dirty flag also controls the save prompt shown when the
' form closes.
Option Compare Text

Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraEditors
Imports DevExpress.XtraTab

Partial Public Class KnowledgeEditorForm
    Inherits RibbonForm

    ''' <summary>
    ''' Any value above zero makes the status state read "Busy", unless an active refresh job takes
    ''' precedence.
    ''' </summary>
    Private _busyOperationCount As Integer
    ''' <summary>
    ''' Drives the "Unsaved Changes" status state and the save prompt in OnFormClosing.
    ''' </summary>
    Private _scalarDirty As Boolean
    ''' <summary>
    ''' Holds the tab name hit by the last mouse-down until ActivatePendingOrActiveRibbonPage
    ''' consumes it. An empty string means nothing is pending.
    ''' </summary>
    Private _pendingTopLevelRibbonTabName As String
    ''' <summary>
    ''' Cached catalog statistics that BuildStoredSchemaCatalogStatusText reads.
    ''' RefreshStoredSchemaCatalogStatus sets them back to zero and Nothing when there is no
    ''' Discovery SQL, no catalog, or a load error.
    ''' </summary>
    Private _storedSchemaCatalogTableCount As Integer
    Private _storedSchemaCatalogFieldCount As Integer
    Private _storedSchemaCatalogLastRefreshedAtUtc As Date?

    ''' <summary>
    ''' Uses the top tab's caption, plus the selected sub-tab for Schema Discovery, Agents and
    ''' Example Reports, for example "Agents / &lt;sub-tab text&gt;". If no sub-tab is selected,
    ''' only the top caption is returned. If no top tab is selected, the result is "Knowledge".
    ''' </summary>
    Private Function BuildActiveSectionTitle() As String
        Dim topPage As XtraTabPage = _knowledgeTabs.SelectedTabPage
        If topPage Is Nothing Then Return "Knowledge"

        Dim title = topPage.Text
        If String.Equals(title, "Schema Discovery", StringComparison.OrdinalIgnoreCase) Then
            Dim schemaPage As XtraTabPage = _schemaTabs.SelectedTabPage
            If schemaPage IsNot Nothing Then Return $"{title} / {schemaPage.Text}"
        ElseIf String.Equals(title, "Agents", StringComparison.OrdinalIgnoreCase) Then
            Dim agentPage As XtraTabPage = _agentTabs.SelectedTabPage
            If agentPage IsNot Nothing Then Return $"{title} / {agentPage.Text}"
        ElseIf String.Equals(title, "Example Reports", StringComparison.OrdinalIgnoreCase) Then
            Dim reportPage As XtraTabPage = _exampleReportDetailTabs.SelectedTabPage
            If reportPage IsNot Nothing Then Return $"{title} / {reportPage.Text}"
        End If

        Return title
    End Function

    ''' <summary>
    ''' Returns an empty string when no tab is selected, so callers can compare and Select Case
    ''' without a null check.
    ''' </summary>
    Private Function GetActiveTopLevelTabName() As String
        Return If(_knowledgeTabs.SelectedTabPage?.Text, "")
    End Function

    ''' <summary>
    ''' Only Schema Discovery depends on a sub-tab: with Join Rules selected the caption is "Refresh
    ''' Discovered Joins", otherwise "Refresh Schema". Sections without a case here, such as Agents
    ''' or Limits, get "Refresh Section".
    ''' </summary>
    Private Function GetRefreshCurrentSectionCaption() As String
        Select Case GetActiveTopLevelTabName()
            Case "Schema Discovery"
                Return If(String.Equals(If(_schemaTabs.SelectedTabPage?.Text, ""), "Join Rules", StringComparison.OrdinalIgnoreCase),
                          "Refresh Discovered Joins",
                          "Refresh Schema")
            Case "Schema Vocabulary"
                Return "Refresh Terms"
            Case "Example Reports"
                Return "Refresh Example Reports"
            Case "Successful Queries"
                Return "Refresh History"
            Case "Repair Lessons"
                Return "Refresh Lessons"
            Case "Learning Review"
                Return "Refresh Candidates"
            Case "Memories"
                Return "Refresh Memories"
            Case "Health"
                Return "Refresh Health"
            Case Else
                Return "Refresh Section"
        End Select
    End Function

    ''' <summary>
    ''' On Schema Discovery, a refresh is allowed on the Join Rules sub-tab at any time, but on
    ''' other sub-tabs only while no schema refresh is running. A null sub-tab text does not equal
    ''' "Join Rules", so that case falls to the running check. Any tab not listed here cannot be
    ''' refreshed.
    ''' </summary>
    Private Function CanRefreshCurrentSection() As Boolean
        Select Case GetActiveTopLevelTabName()
            Case "Schema Discovery"
                Return String.Equals(_schemaTabs.SelectedTabPage?.Text, "Join Rules", StringComparison.OrdinalIgnoreCase) OrElse Not IsSchemaRefreshRunning()
            Case "Schema Vocabulary",
                 "Example Reports",
                 "Successful Queries",
                 "Repair Lessons",
                 "Learning Review",
                 "Memories",
                 "Health"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Sets visibility for the active tab but does not change the selection to that tab's page. It
    ''' only moves the ribbon to Home when the currently selected page has just been hidden.
    ''' </summary>
    Private Sub UpdateRibbonContext()
        SetRibbonContextVisibility(GetActiveTopLevelTabName())

        If _ribbonControl.SelectedPage IsNot Nothing AndAlso Not IsRibbonPageVisible(_ribbonControl.SelectedPage) Then
            _ribbonControl.SelectedPage = _homeRibbonPage
        End If
    End Sub

    Private Sub SelectRibbonPageForActiveTab()
        ActivateRibbonForTopLevelTab(GetActiveTopLevelTabName())
    End Sub

    Private Function GetRibbonPageForActiveTopLevelTab() As RibbonPage
        Return GetRibbonPageForTabName(GetActiveTopLevelTabName())
    End Function

    ''' <summary>
    ''' Schema Discovery gets its own contextual page only while its Join Rules sub-tab is active;
    ''' on other sub-tabs it uses Home. Unknown names and the empty string also map to Home.
    ''' </summary>
    Private Function GetRibbonPageForTabName(tabName As String) As RibbonPage
        Select Case tabName
            Case "Schema Discovery"
                Return If(IsJoinRulesTabActive(), _joinRulesRibbonPage, _homeRibbonPage)
            Case "Schema Vocabulary"
                Return _schemaVocabularyRibbonPage
            Case "Example Reports"
                Return _exampleReportsRibbonPage
            Case "Successful Queries"
                Return _successfulQueriesRibbonPage
            Case "Repair Lessons"
                Return _repairLessonsRibbonPage
            Case "Learning Review"
                Return _learningReviewRibbonPage
            Case "Memories"
                Return _memoriesRibbonPage
            Case "Limits"
                Return _limitsRibbonPage
            Case "Health"
                Return _healthRibbonPage
            Case Else
                Return _homeRibbonPage
        End Select
    End Function

    ''' <summary>
    ''' A null or hidden target falls back to Home. The page is assigned only when it differs, so
    ''' selecting the page already shown sets nothing.
    ''' </summary>
    Private Sub SelectRibbonPage(targetPage As RibbonPage)
        If targetPage Is Nothing OrElse Not IsRibbonPageVisible(targetPage) Then
            targetPage = _homeRibbonPage
        End If

        If _ribbonControl.SelectedPage IsNot targetPage Then
            _ribbonControl.SelectedPage = targetPage
        End If
    End Sub

    ''' <summary>
    ''' Runs before the tab control changes its selection, so the hit page may differ from the
    ''' active one. Clicking the tab that is already active re-applies its ribbon page at once and
    ''' clears any pending name. Clicking another tab, for example Memories while Health is active,
    ''' only stores "Memories" for ActivatePendingOrActiveRibbonPage to handle once the selection
    ''' has moved.
    ''' </summary>
    Private Sub KnowledgeTabs_MouseDown(sender As Object, e As MouseEventArgs)
        Dim hitInfo = _knowledgeTabs.CalcHitInfo(e.Location)
        If hitInfo Is Nothing OrElse hitInfo.Page Is Nothing Then Return

        Dim tabName = hitInfo.Page.Text
        If String.Equals(tabName, GetActiveTopLevelTabName(), StringComparison.OrdinalIgnoreCase) Then
            ActivateRibbonForTopLevelTab(tabName)
            _pendingTopLevelRibbonTabName = ""
            Return
        End If

        _pendingTopLevelRibbonTabName = tabName
    End Sub

    ''' <summary>
    ''' The pending name is used only when it matches the current selection, ignoring case.
    ''' Otherwise the active tab's name replaces it, so the name passed on always matches the
    ''' current selection. The pending name is cleared in every case so a stale click cannot affect
    ''' a later activation.
    ''' </summary>
    Private Sub ActivatePendingOrActiveRibbonPage()
        Dim tabName = _pendingTopLevelRibbonTabName
        If Not String.Equals(tabName, GetActiveTopLevelTabName(), StringComparison.OrdinalIgnoreCase) Then
            tabName = GetActiveTopLevelTabName()
        End If

        _pendingTopLevelRibbonTabName = ""
        ActivateRibbonForTopLevelTab(tabName)
    End Sub

    ''' <summary>
    ''' Visibility must be set first. SelectRibbonPage falls back to Home for hidden pages, so a
    ''' page that is about to be shown would otherwise be rejected.
    ''' </summary>
    Private Sub ActivateRibbonForTopLevelTab(tabName As String)
        SetRibbonContextVisibility(tabName)
        SelectRibbonPage(GetRibbonPageForTabName(tabName))
    End Sub

    ''' <summary>
    ''' The nine contextual pages are compared against different literals, so at most one becomes
    ''' visible for a given name. The Join Rules page also needs the Join Rules sub-tab. The Home
    ''' page is not changed here.
    ''' </summary>
    Private Sub SetRibbonContextVisibility(tabName As String)
        _joinRulesRibbonPage.Visible = String.Equals(tabName, "Schema Discovery", StringComparison.OrdinalIgnoreCase) AndAlso IsJoinRulesTabActive()
        _exampleReportsRibbonPage.Visible = String.Equals(tabName, "Example Reports", StringComparison.OrdinalIgnoreCase)
        _successfulQueriesRibbonPage.Visible = String.Equals(tabName, "Successful Queries", StringComparison.OrdinalIgnoreCase)
        _repairLessonsRibbonPage.Visible = String.Equals(tabName, "Repair Lessons", StringComparison.OrdinalIgnoreCase)
        _learningReviewRibbonPage.Visible = String.Equals(tabName, "Learning Review", StringComparison.OrdinalIgnoreCase)
        _memoriesRibbonPage.Visible = String.Equals(tabName, "Memories", StringComparison.OrdinalIgnoreCase)
        _schemaVocabularyRibbonPage.Visible = String.Equals(tabName, "Schema Vocabulary", StringComparison.OrdinalIgnoreCase)
        _limitsRibbonPage.Visible = String.Equals(tabName, "Limits", StringComparison.OrdinalIgnoreCase)
        _healthRibbonPage.Visible = String.Equals(tabName, "Health", StringComparison.OrdinalIgnoreCase)
    End Sub

    ''' <summary>
    ''' False when no schema sub-tab is selected, because a null text never equals "Join Rules".
    ''' </summary>
    Private Function IsJoinRulesTabActive() As Boolean
        Return String.Equals(_schemaTabs.SelectedTabPage?.Text, "Join Rules", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Home counts as always visible whatever its Visible property says, so it can serve as the
    ''' fallback target. A null page counts as not visible.
    ''' </summary>
    Private Function IsRibbonPageVisible(page As RibbonPage) As Boolean
        If page Is _homeRibbonPage Then Return True
        Return page IsNot Nothing AndAlso page.Visible
    End Function

    Private Sub UpdateStatusBar()
        _statusConnectionItem.Caption = BuildConnectionHeaderText()
        _statusSummaryItem.Caption = BuildStatusSummary()
        _statusStateItem.Caption = BuildStatusStateText()
        _schemaRefreshStatusBarButton.Caption = BuildSchemaRefreshStatusButtonText()
    End Sub

    ''' <summary>
    ''' The counters are cleared first, so each early return leaves zeros and no timestamp. The
    ''' catalog is looked up by the trimmed Discovery SQL text. A table that is null, or has null
    ''' Columns, adds 0 to the field sum: tables with 3, Nothing and 5 columns give 3 tables and 8
    ''' fields. Any exception from the store is caught and the counters are cleared again.
    ''' </summary>
    Private Sub RefreshStoredSchemaCatalogStatus()
        _storedSchemaCatalogTableCount = 0
        _storedSchemaCatalogFieldCount = 0
        _storedSchemaCatalogLastRefreshedAtUtc = Nothing

        Dim discoverySql = (If(_schemaDiscoveryQueryTextEdit.Text, "")).Trim()
        If String.IsNullOrWhiteSpace(discoverySql) Then Return

        Try
            Dim catalog = _store.LoadSchemaCatalog(discoverySql)
            If catalog Is Nothing OrElse catalog.Tables Is Nothing Then Return

            _storedSchemaCatalogTableCount = catalog.Tables.Count
            _storedSchemaCatalogFieldCount = catalog.Tables.Sum(Function(table) (table?.Columns?.Count).GetValueOrDefault())
            _storedSchemaCatalogLastRefreshedAtUtc = catalog.LastRefreshedAtUtc
        Catch
            _storedSchemaCatalogTableCount = 0
            _storedSchemaCatalogFieldCount = 0
            _storedSchemaCatalogLastRefreshedAtUtc = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Reads only the cached values and never queries the store, so the text reflects the last
    ''' RefreshStoredSchemaCatalogStatus call. Counts use N0 grouping in the current culture. The
    ''' UTC timestamp is converted to local time and shown in the short "g" date/time pattern.
    ''' </summary>
    Private Function BuildStoredSchemaCatalogStatusText() As String
        If String.IsNullOrWhiteSpace(_schemaDiscoveryQueryTextEdit.Text) Then
            Return "Stored schema: no Discovery SQL"
        End If

        Dim refreshedText = If(_storedSchemaCatalogLastRefreshedAtUtc.HasValue,
                               $" | Last refreshed: {_storedSchemaCatalogLastRefreshedAtUtc.Value.ToLocalTime():g}",
                               "")
        Return $"Stored schema: {_storedSchemaCatalogTableCount:N0} tables, {_storedSchemaCatalogFieldCount:N0} fields{refreshedText}"
    End Function

    ''' <summary>
    ''' Each known section reports its item count and a short description of the selected item.
    ''' Free-text fields are passed through CompactStatusText with an 80-character limit. Tabs not
    ''' listed here show "Knowledge workspace".
    ''' </summary>
    Private Function BuildStatusSummary() As String
        Select Case GetActiveTopLevelTabName()
            Case "Schema Discovery"
                Dim schemaStatus = BuildStoredSchemaCatalogStatusText()
                If String.Equals(_schemaTabs.SelectedTabPage?.Text, "Join Rules", StringComparison.OrdinalIgnoreCase) Then
                    Dim selectedRule = GetSelectedJoinRule()
                    Dim selectedText = If(selectedRule Is Nothing,
                                          "No rule selected",
                                          $"{selectedRule.FromTable}.{selectedRule.FromColumn} -> {selectedRule.ToTable}.{selectedRule.ToColumn}")
                    Return $"Join Rules: {_joinRules.Count:N0} total | {schemaStatus} | Selected: {selectedText}"
                End If

                Return $"Schema Discovery | {_schemaTabs.SelectedTabPage?.Text} | {schemaStatus}"
            Case "Example Reports"
                Dim selectedReport = GetSelectedExampleReport()
                Dim selectedText = If(selectedReport Is Nothing,
                                      "No report selected",
                                      If(String.IsNullOrWhiteSpace(selectedReport.Name), "(unnamed)", selectedReport.Name))
                Return $"Example Reports: {_exampleReports.Count:N0} total | Selected: {selectedText}"
            Case "Successful Queries"
                Dim selectedQuery = GetSelectedSuccessfulQuery()
                Dim selectedText = If(selectedQuery Is Nothing,
                                      "No query selected",
                                      CompactStatusText(selectedQuery.Description, 80))
                Return $"Successful Queries: {_successfulQueries.Count:N0} total | Selected: {selectedText}"
            Case "Repair Lessons"
                Dim selectedLesson = GetSelectedRepairLesson()
                Dim selectedText = If(selectedLesson Is Nothing,
                                      "No lesson selected",
                                      CompactStatusText(selectedLesson.Guidance, 80))
                Return $"Repair Lessons: {_repairLessons.Count:N0} total | Selected: {selectedText}"
            Case "Learning Review"
                Dim selectedCandidate = GetSelectedLearningCandidate()
                ' Candidates the maintenance service marks as actionable count as "action needed"
                ' and the rest count as history. With 10 candidates of which 3 are actionable, the
                ' text reads "3 action needed / 7 history".
                Dim actionableCount = _learningCandidates.Where(Function(candidate) ConnectionKnowledgeMaintenanceService.IsLearningCandidateActionable(candidate)).Count()
                Dim selectedText = If(selectedCandidate Is Nothing,
                                      "No candidate selected",
                                      CompactStatusText(FirstLearningCandidateText(selectedCandidate.EffectiveUserRequest,
                                                                            selectedCandidate.UserRequest,
                                                                            selectedCandidate.IssueSummary), 80))
                Return $"Learning Review: {actionableCount:N0} action needed / {_learningCandidates.Count - actionableCount:N0} history | Selected: {selectedText}"
            Case "Memories"
                Dim selectedMemory = GetSelectedMemory()
                Dim selectedText = If(selectedMemory Is Nothing,
                                      "No memory selected",
                                      CompactStatusText(selectedMemory.Content, 80))
                Return $"Memories: {_userMemories.Count:N0} total | Selected: {selectedText}"
            Case "Schema Vocabulary"
                Dim selectedTerm = GetSelectedSchemaVocabulary()
                Dim selectedText = If(selectedTerm Is Nothing,
                                      "No term selected",
                                      selectedTerm.Term)
                Return $"Schema Vocabulary: {_schemaVocabulary.Count:N0} total | Selected: {selectedText}"
            Case "Agents"
                Return $"Agents | {_agentTabs.SelectedTabPage?.Text}"
            Case "Health"
                ' Uses the health label's own text and falls back to the fixed phrase only when
                ' that text is null.
                Return If(_knowledgeHealthStatusLabel.Text, "Knowledge health")
            Case "Pipeline Instructions"
                Return "Pipeline Instructions"
            Case Else
                Return "Knowledge workspace"
        End Select
    End Function

    ''' <summary>
    ''' Order of precedence: an active refresh job for this connection, then a positive busy count,
    ''' then the dirty flag, then "Ready". While a refresh job runs, unsaved changes are not shown
    ''' here.
    ''' </summary>
    Private Function BuildStatusStateText() As String
        Dim snapshot = KnowledgeSchemaRefreshJobManager.TryGetSnapshot(_connectionName)
        If snapshot IsNot Nothing AndAlso snapshot.IsActive Then
            Return $"{BuildRefreshOperationLabel(snapshot)}: {BuildSchemaRefreshProgressText(snapshot)} | {BuildElapsedText(snapshot.StartedAtUtc, DateTime.UtcNow)}"
        End If
        If _busyOperationCount > 0 Then Return "Busy"
        If _scalarDirty Then Return "Unsaved Changes"
        Return "Ready"
    End Function

    ''' <summary>
    ''' A missing snapshot and any status other than the four handled ones both read "Knowledge
    ''' Refresh: Ready". Pending and Running show live progress with elapsed time, Succeeded shows
    ''' the local completion time, and Failed shows no detail.
    ''' </summary>
    Private Function BuildSchemaRefreshStatusButtonText() As String
        Dim snapshot = KnowledgeSchemaRefreshJobManager.TryGetSnapshot(_connectionName)
        If snapshot Is Nothing Then
            Return "Knowledge Refresh: Ready"
        End If

        Select Case snapshot.Status
            Case KnowledgeSchemaRefreshStatus.Pending, KnowledgeSchemaRefreshStatus.Running
                Return $"{BuildRefreshOperationLabel(snapshot)}: {BuildSchemaRefreshProgressText(snapshot)} | {BuildElapsedText(snapshot.StartedAtUtc, DateTime.UtcNow)}"
            Case KnowledgeSchemaRefreshStatus.Succeeded
                Return $"{BuildRefreshOperationLabel(snapshot)}: Complete {snapshot.CompletedAtUtc.Value.ToLocalTime():g}"
            Case KnowledgeSchemaRefreshStatus.Failed
                Return $"{BuildRefreshOperationLabel(snapshot)}: Failed"
            Case Else
                Return "Knowledge Refresh: Ready"
        End Select
    End Function

    ''' <summary>
    ''' Step numbers appear only when both the step number and the step count are positive, for
    ''' example "Schema Refresh Step 2/5". Otherwise a fixed running caption is used.
    ''' </summary>
    Private Function BuildSchemaRefreshRibbonCaption() As String
        Dim snapshot = KnowledgeSchemaRefreshJobManager.TryGetSnapshot(_connectionName)
        If snapshot IsNot Nothing AndAlso snapshot.StepNumber > 0 AndAlso snapshot.StepCount > 0 Then
            Return $"{BuildRefreshOperationLabel(snapshot)} Step {snapshot.StepNumber:N0}/{snapshot.StepCount:N0}"
        End If

        Return "Knowledge Refresh Running"
    End Function

    ''' <summary>
    ''' When the form regains focus while this connection's refresh job is active, the status timer
    ''' is started and the controls are updated so progress keeps showing.
    ''' </summary>
    Protected Overrides Sub OnActivated(e As EventArgs)
        MyBase.OnActivated(e)

        Dim snapshot = KnowledgeSchemaRefreshJobManager.TryGetSnapshot(_connectionName)
        If snapshot IsNot Nothing AndAlso snapshot.IsActive Then
            _schemaRefreshStatusTimer.Start()
            UpdateKnowledgeControls()
        End If
    End Sub

    ''' <summary>
    ''' Uses the snapshot's status text, or the status label when that text is blank. The "Step n of
    ''' m: " prefix is added only when both values are positive and the status text does not already
    ''' start with "Step ". Detail text, if present, goes in parentheses. For example, step 2 of 5
    ''' with status "Loading columns" and detail "orders" gives "Step 2 of 5: Loading columns
    ''' (orders)".
    ''' </summary>
    Private Shared Function BuildSchemaRefreshProgressText(snapshot As KnowledgeSchemaRefreshJobSnapshot) As String
        If snapshot Is Nothing Then Return "Knowledge refresh"

        Dim statusText = (If(snapshot.StatusText, "")).Trim()
        If String.IsNullOrWhiteSpace(statusText) Then statusText = BuildSchemaRefreshStatusLabel(snapshot)
        Dim stepPrefix = If(Not statusText.StartsWith("Step ", StringComparison.OrdinalIgnoreCase) AndAlso snapshot.StepNumber > 0 AndAlso snapshot.StepCount > 0,
                            $"Step {snapshot.StepNumber:N0} of {snapshot.StepCount:N0}: ",
                            "")
        Dim detailText = (If(snapshot.DetailText, "")).Trim()
        If String.IsNullOrWhiteSpace(detailText) Then Return $"{stepPrefix}{statusText}"

        Return $"{stepPrefix}{statusText} ({detailText})"
    End Function

    ''' <summary>
    ''' A null snapshot is labelled as a schema refresh.
    ''' </summary>
    Private Shared Function BuildRefreshOperationLabel(snapshot As KnowledgeSchemaRefreshJobSnapshot) As String
        Return If(snapshot IsNot Nothing AndAlso snapshot.IsRetrievalIndexRefresh, "Index Refresh", "Schema Refresh")
    End Function

    Private Shared Function BuildSchemaRefreshStatusLabel(snapshot As KnowledgeSchemaRefreshJobSnapshot) As String
        If snapshot Is Nothing Then Return "Ready"

        Select Case snapshot.Status
            Case KnowledgeSchemaRefreshStatus.Pending
                Return "Queued"
            Case KnowledgeSchemaRefreshStatus.Running
                Return If(String.IsNullOrWhiteSpace(snapshot.StatusText), "Running", snapshot.StatusText)
            Case KnowledgeSchemaRefreshStatus.Succeeded
                Return "Complete"
            Case KnowledgeSchemaRefreshStatus.Failed
                Return "Failed"
            Case Else
                Return "Ready"
        End Select
    End Function

    ''' <summary>
    ''' A negative span, where the start is after the end time, is clamped to zero. Under one hour
    ''' the format is mm:ss, for example 59m 59s gives "59:59". From one hour on, hours are floored
    ''' from TotalHours so they do not wrap at 24, for example 26h 5m 9s gives "26:05:09".
    ''' </summary>
    Private Shared Function BuildElapsedText(startedAtUtc As DateTime, throughUtc As DateTime) As String
        Dim elapsed = throughUtc - startedAtUtc
        If elapsed < TimeSpan.Zero Then elapsed = TimeSpan.Zero

        If elapsed.TotalHours >= 1 Then
            Return $"{CInt(Math.Floor(elapsed.TotalHours)):00}:{elapsed.Minutes:00}:{elapsed.Seconds:00}"
        End If

        Return $"{elapsed.Minutes:00}:{elapsed.Seconds:00}"
    End Function

    ''' <summary>
    ''' CR and LF are each replaced by a space, so a CRLF pair becomes two spaces. Empty or
    ''' whitespace text becomes "(blank)". Longer text keeps maxLength - 3 characters, has trailing
    ''' spaces trimmed and gets "...": with a limit of 80, a 100-character string keeps its first 77
    ''' characters. Math.Max stops a negative Substring length when the limit is below 3.
    ''' </summary>
    Private Shared Function CompactStatusText(text As String, maxLength As Integer) As String
        Dim normalized = (If(text, "")).Trim().Replace(vbCr, " ").Replace(vbLf, " ")
        If String.IsNullOrWhiteSpace(normalized) Then Return "(blank)"
        If normalized.Length <= maxLength Then Return normalized

        Return normalized.Substring(0, Math.Max(0, maxLength - 3)).TrimEnd() & "..."
    End Function

    ''' <summary>
    ''' The prompt appears only for user-initiated closes while changes are unsaved. Closes with
    ''' other reasons, such as application or Windows shutdown, skip it and go straight to the base
    ''' handler.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If e.CloseReason = CloseReason.UserClosing AndAlso _scalarDirty Then
            Select Case XtraMessageBox.Show(Me,
                                            "You have unsaved knowledge changes. Save before closing?",
                                            "Knowledge",
                                            MessageBoxButtons.YesNoCancel,
                                            MessageBoxIcon.Question)
                ' No closes without saving.
                Case DialogResult.No
                ' If the save throws, the error is shown and the close is cancelled so the changes
                ' are not lost.
                Case DialogResult.Yes
                    Try
                        SaveScalarKnowledge(False, True, True)
                    Catch ex As Exception
                        ShowError(ex.Message)
                        e.Cancel = True
                        Return
                    End Try
                ' Cancel, or any other result, keeps the form open. The early Return also skips
                ' the base handler, so the FormClosing event is not raised for a cancelled close.
                Case Else
                    e.Cancel = True
                    Return
            End Select
        End If

        MyBase.OnFormClosing(e)
    End Sub

End Class
