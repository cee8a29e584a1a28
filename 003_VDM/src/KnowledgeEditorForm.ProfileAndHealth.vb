' Wires the knowledge grids to right-click menus, loads the connection's knowledge profile into
' the editors and working lists, and drives the Health tab, including its report grids, splitter
' sizing and maintenance actions. Loading follows a fixed order: load and seed the profile, fill
' the editors, render and bind every list, then clear `_scalarDirty`. Each Health action creates a
' `ReportBuilderKnowledgeHealthService` and a short-lived `HttpClient`, lets the service work on
' `_store` and `_profile`, re-renders the affected grids, rebuilds the health report, and always
' ends with a status message. `_lastKnowledgeHealthReport` holds the report behind the issue grid,
' so focused-row lookups resolve against the same data that is on screen. `Option Compare Text`
' makes string `Select Case` matching case-insensitive, which the area switch in
' `OpenKnowledgeHealthItem` relies on.
Option Compare Text

Imports System.ComponentModel
Imports System.Net.Http
Imports System.Text.Json
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DevExpress.XtraTab
Imports DevExpress.XtraVerticalGrid.Rows
Imports Newtonsoft.Json

Partial Public Class KnowledgeEditorForm
    Inherits RibbonForm

#Region "Context menus"

    ''' <summary>
    ''' Buttons are passed in the order they should appear in each menu. Each call attaches one more
    ''' MouseUp handler per grid, so handlers build up across calls while the menu items do not,
    ''' because `ConfigurePopupMenu` clears them first.
    ''' </summary>
    Private Sub ConfigureKnowledgeGridContextMenus()
        ConfigurePopupMenu(_exampleReportsContextMenu, _saveExampleReportBarButton, _deleteExampleReportBarButton)
        ConfigureGridContextMenu(_exampleReportsGrid, _exampleReportsView, _exampleReportsContextMenu)

        ConfigurePopupMenu(_successfulQueriesContextMenu, _refreshSuccessfulQueriesBarButton, _deleteSuccessfulQueryBarButton, _promoteSuccessfulQueryBarButton, _toggleSuccessfulQueryDisabledBarButton)
        ConfigureGridContextMenu(_successfulQueriesGrid, _successfulQueriesView, _successfulQueriesContextMenu)

        ConfigurePopupMenu(_repairLessonsContextMenu, _refreshRepairLessonsBarButton, _deleteRepairLessonBarButton, _toggleRepairLessonDisabledBarButton)
        ConfigureGridContextMenu(_repairLessonsGrid, _repairLessonsView, _repairLessonsContextMenu)

        ConfigurePopupMenu(_learningCandidatesContextMenu, _refreshLearningCandidatesBarButton, _promoteLearningCandidateBarButton, _dismissLearningCandidateBarButton, _deleteLearningCandidateBarButton, _copyLearningCandidateFixtureBarButton)
        ConfigureGridContextMenu(_learningCandidatesGrid, _learningCandidatesView, _learningCandidatesContextMenu)

        ConfigurePopupMenu(_memoriesContextMenu, _newMemoryBarButton, _saveMemoryBarButton, _deleteMemoryBarButton, _refreshMemoriesBarButton)
        ConfigureGridContextMenu(_memoriesGrid, _memoriesView, _memoriesContextMenu)

        ConfigurePopupMenu(_schemaVocabularyContextMenu, _newSchemaVocabularyBarButton, _saveSchemaVocabularyBarButton, _deleteSchemaVocabularyBarButton, _refreshSchemaVocabularyBarButton)
        ConfigureGridContextMenu(_schemaVocabularyGrid, _schemaVocabularyView, _schemaVocabularyContextMenu)

        ConfigurePopupMenu(_joinRulesContextMenu, _newJoinRuleBarButton, _deleteJoinRuleBarButton)
        ConfigureGridContextMenu(_joinRulesGrid, _joinRulesView, _joinRulesContextMenu)
    End Sub

    ''' <summary>
    ''' Clearing `ItemLinks` first means the menu holds exactly the buttons passed in this call.
    ''' `Nothing` entries are skipped, so a button that was never created does not break the menu.
    ''' The glyph size is set on the shared `BarButtonItem`, so it applies wherever that item is
    ''' linked.
    ''' </summary>
    Private Sub ConfigurePopupMenu(ByVal menu As PopupMenu, ByVal ParamArray items() As BarButtonItem)
        menu.Ribbon = _ribbonControl
        menu.ItemLinks.Clear()

        For Each item As BarButtonItem In items
            If item Is Nothing Then Continue For

            item.ImageOptions.SvgImageSize = New Size(ContextMenuGlyphSize, ContextMenuGlyphSize)
            menu.ItemLinks.Add(item).UserPaintStyle = BarItemPaintStyle.CaptionGlyph
        Next
    End Sub

    ''' <summary>
    ''' The lambda captures this grid's own view and menu, so one shared handler body serves every
    ''' grid.
    ''' </summary>
    Private Sub ConfigureGridContextMenu(ByVal grid As GridControl, ByVal view As GridView, ByVal menu As PopupMenu)
        AddHandler grid.MouseUp, Sub(sender As Object, e As MouseEventArgs)
                                     ShowGridContextMenu(view, menu, e)
                                 End Sub
    End Sub

    ''' <summary>
    ''' Only right-clicks open the menu. A click on a row makes that row the single focused and
    ''' selected row, so menu commands act on the clicked row. A click on empty space keeps the
    ''' current selection. Controls are refreshed before the popup so the enabled state of each
    ''' button matches the new selection. `e.Location` is in grid-client coordinates and is
    ''' converted to screen coordinates for `ShowPopup`.
    ''' </summary>
    Private Sub ShowGridContextMenu(ByVal view As GridView, ByVal menu As PopupMenu, ByVal e As MouseEventArgs)
        If e.Button <> MouseButtons.Right Then Return

        Dim hitInfo As GridHitInfo = view.CalcHitInfo(e.Location)
        If hitInfo IsNot Nothing AndAlso (hitInfo.InRow OrElse hitInfo.InRowCell) Then
            view.FocusedRowHandle = hitInfo.RowHandle
            view.ClearSelection()
            view.SelectRow(hitInfo.RowHandle)
        End If

        UpdateKnowledgeControls()

        Dim screenPoint As Point = view.GridControl.PointToScreen(e.Location)
        menu.ShowPopup(screenPoint, view.GridControl)
    End Sub

#End Region

#Region "Knowledge editor"

#Region "Load / scalar fields"

    ''' <summary>
    ''' Seeding runs before the editors are filled so that any seeded content appears immediately.
    ''' Lists are rendered before the `Bind` calls, so each detail editor binds against the
    ''' populated grid. `_scalarDirty` is cleared only after everything is filled, so the freshly
    ''' loaded state counts as unchanged. `RenderLearningCandidates`, `RenderMemories` and
    ''' `RenderSchemaVocabulary` receive `Nothing` here, whereas `OpenKnowledgeHealthItem` passes an
    ''' item id to `RenderLearningCandidates`.
    ''' </summary>
    Private Sub LoadKnowledgeProfile()
        _profile = _store.LoadProfile()
        EnsureSeededKnowledgeProfile()
        ApplyKnowledgeProfileToEditors()
        RenderJoinRules()
        RenderExampleReports()
        RenderSuccessfulQueries()
        RenderRepairLessons()
        RenderLearningCandidates(Nothing)
        RenderMemories(Nothing)
        RenderSchemaVocabulary(Nothing)
        RefreshKnowledgeHealth()
        RefreshAgentInstructionEditors()
        BindSelectedJoinRule()
        BindSelectedExampleReport()
        BindSelectedSuccessfulQuery()
        BindSelectedRepairLesson()
        BindSelectedLearningCandidate()
        BindSelectedMemory()
        BindSelectedSchemaVocabulary()
        RefreshStoredSchemaCatalogStatus()
        SyncSchemaRefreshStatusFromBackgroundJob()
        _scalarDirty = False
        EnsureJoinRuleSchemaCatalogCurrent()
        UpdateGuidanceText()
        UpdateKnowledgeControls()
    End Sub

    ''' <summary>
    ''' Null text fields are shown as empty strings. Each collection is rebuilt through the store's
    ''' `Clone` helpers into new form-owned lists rather than referencing the profile's own lists.
    ''' Memories are the exception and come from `LoadAllMemories`.
    ''' </summary>
    Private Sub ApplyKnowledgeProfileToEditors()
        _agentInstructionsTextEdit.Text = If(_profile.AgentInstructions, "")
        _schemaDiscoveryInstructionsTextEdit.Text = If(_profile.SchemaDiscoveryInstructions, "")
        _schemaDiscoveryQueryTextEdit.Text = If(_profile.SchemaDiscoveryQuery, "")
        _preferredJoinDiscoveryQueryTextEdit.Text = If(_profile.PreferredJoinDiscoveryQuery, "")
        ApplyContextLimitsToEditors(_profile.ContextLimits)
        _joinRules = _profile.JoinRules.Select(Function(rule) ConnectionKnowledgeStore.CloneJoinRule(rule)).ToList()
        _exampleReports = _profile.ExampleReports.Select(Function(query) ConnectionKnowledgeStore.CloneExampleReport(query)).ToList()
        _successfulQueries = _profile.SuccessfulQueries.Select(Function(query) ConnectionKnowledgeStore.CloneSuccessfulQuery(query)).ToList()
        _repairLessons = _profile.RepairLessons.Select(Function(lesson) ConnectionKnowledgeStore.CloneRepairLesson(lesson)).ToList()
        _userMemories = LoadAllMemories(_profile)
        _schemaVocabulary = _profile.SchemaVocabulary.Select(Function(entry) ConnectionKnowledgeStore.CloneSchemaVocabularyEntry(entry)).ToList()
        _learningCandidates = _profile.LearningCandidates.Select(Function(candidate) ConnectionKnowledgeStore.CloneLearningCandidate(candidate)).ToList()
    End Sub

    ''' <summary>
    ''' With no profile loaded this does nothing. The profile is saved only when the automation
    ''' service reports that seeding changed it, so a plain load causes no write.
    ''' </summary>
    Private Sub EnsureSeededKnowledgeProfile()
        If _profile Is Nothing Then Return

        Dim reportBuilderPrompt As String = GetInitialReportBuilderPrompt()
        If _knowledgeAutomationService.EnsureSeededProfile(_profile, _connectionName, reportBuilderPrompt) Then
            _store.SaveProfile(_profile, True)
        End If
    End Sub

    ''' <summary>
    ''' A missing factory, a `Nothing` result, or an exception from the factory all yield "", so a
    ''' failing prompt source never stops the profile from loading. Any other result is trimmed.
    ''' </summary>
    Private Function GetInitialReportBuilderPrompt() As String
        If _initialReportBuilderPromptFactory Is Nothing Then Return ""

        Try
            Return If(_initialReportBuilderPromptFactory.Invoke(), "").Trim()
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Any exception from saving is shown to the user instead of escaping the click handler.
    ''' </summary>
    Private Sub SaveKnowledgeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            SaveScalarKnowledge(True, True, True)
        Catch ex As Exception
            ShowError(ex.Message)
        End Try
    End Sub

    Private Sub SaveKnowledgeBarButton_ItemClick(sender As Object, e As ItemClickEventArgs)
        SaveKnowledgeButton_Click(sender, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Matches the tab caption case-insensitively. If no tab matches, the current tab stays
    ''' selected.
    ''' </summary>
    Private Sub SelectKnowledgeTab(pageCaption As String)
        Dim tabPage As XtraTabPage = _knowledgeTabs.TabPages.Cast(Of XtraTabPage)().FirstOrDefault(Function(page) String.Equals(page.Text, pageCaption, StringComparison.OrdinalIgnoreCase))
        If tabPage IsNot Nothing Then _knowledgeTabs.SelectedTabPage = tabPage
    End Sub

#End Region

#Region "Maintenance health"

    Private Sub KnowledgeHealthSplit_SizeChanged(sender As Object, e As EventArgs)
        QueueKnowledgeHealthSplitterInitialization()
    End Sub

    ''' <summary>
    ''' Runs at most once, and only while the Health tab is visible, because a hidden tab reports a
    ''' size that is not final. `BeginInvoke` defers the positioning until pending layout has run,
    ''' so `ClientSize` is current. `BeginInvoke` requires a window handle, so without one the
    ''' position is applied directly.
    ''' </summary>
    Private Sub QueueKnowledgeHealthSplitterInitialization()
        If _knowledgeHealthSplitterInitialized OrElse _knowledgeHealthSplit Is Nothing Then Return
        If Not String.Equals(_knowledgeTabs.SelectedTabPage?.Text, "Health", StringComparison.OrdinalIgnoreCase) Then Return

        If IsHandleCreated AndAlso Not IsDisposed Then
            BeginInvoke(New MethodInvoker(AddressOf ApplyKnowledgeHealthInitialSplitterPosition))
        Else
            ApplyKnowledgeHealthInitialSplitterPosition()
        End If
    End Sub

    ''' <summary>
    ''' `_knowledgeHealthSplitterInitialized` is set only when a position is actually applied, so a
    ''' zero width or an out-of-range result leaves it unset and a later SizeChanged tries again.
    ''' The ratio target is first clamped between the scaled minimum and maximum. It is then reduced
    ''' to leave the issue area its minimum width, but only when both panes fit. Finally it is held
    ''' between the summary fallback width and width−1. For example, with a ratio of 0.5, min 200,
    ''' max 600, issue minimum 300, fallback 250 and width 1000, the steps give 500, then
    ''' min(500,700)=500, then max(250,min(999,500))=500.
    ''' </summary>
    Private Sub ApplyKnowledgeHealthInitialSplitterPosition()
        If _knowledgeHealthSplitterInitialized OrElse _knowledgeHealthSplit Is Nothing OrElse _knowledgeHealthSplit.IsDisposed Then Return

        Dim splitWidth As Integer = _knowledgeHealthSplit.ClientSize.Width
        If splitWidth <= 0 Then Return

        Dim splitterMinimumWidth As Integer = ScaleLogicalPixels(KnowledgeHealthSplitterMinimumLogicalWidth)
        Dim splitterMaximumWidth As Integer = ScaleLogicalPixels(KnowledgeHealthSplitterMaximumLogicalWidth)
        Dim issueMinimumWidth As Integer = ScaleLogicalPixels(KnowledgeHealthIssueMinimumLogicalWidth)
        Dim fallbackSummaryWidth As Integer = ScaleLogicalPixels(KnowledgeHealthSummaryFallbackLogicalWidth)
        Dim targetSplitterPosition As Integer = CInt(splitWidth * KnowledgeHealthSplitterTargetRatio)
        targetSplitterPosition = Math.Max(splitterMinimumWidth, Math.Min(splitterMaximumWidth, targetSplitterPosition))

        If splitWidth > issueMinimumWidth + fallbackSummaryWidth Then
            targetSplitterPosition = Math.Min(targetSplitterPosition, splitWidth - issueMinimumWidth)
        End If

        targetSplitterPosition = Math.Max(fallbackSummaryWidth, Math.Min(splitWidth - 1, targetSplitterPosition))
        If targetSplitterPosition <= 0 OrElse targetSplitterPosition >= splitWidth Then Return

        _knowledgeHealthSplit.SplitterPosition = targetSplitterPosition
        _knowledgeHealthSplitterInitialized = True
    End Sub

    ''' <summary>
    ''' Converts 96-DPI logical pixels to device pixels. For example, 100 logical pixels at 144 DPI
    ''' gives 150. Before the handle exists, 96 DPI is assumed. The result is never below 1.
    ''' </summary>
    Private Function ScaleLogicalPixels(ByVal logicalPixels As Integer) As Integer
        Dim deviceDpi As Single = 96.0F
        If IsHandleCreated Then
            Using graphics As Graphics = CreateGraphics()
                deviceDpi = graphics.DpiX
            End Using
        End If

        Return Math.Max(1, CInt(logicalPixels * deviceDpi / 96.0F))
    End Function

    ''' <summary>
    ''' Summary rows are anonymous objects with `Area`, `Item` and `Value` properties that the grid
    ''' binds as columns. Each warning message adds one extra "Warning" row after the fixed rows. On
    ''' any failure, both grids and `_lastKnowledgeHealthReport` are cleared, so
    ''' `GetSelectedKnowledgeHealthIssue` returns `Nothing` until a later successful refresh.
    ''' </summary>
    Private Sub RefreshKnowledgeHealth()
        Dim report As ReportBuilderKnowledgeHealthReport
        Dim rows As List(Of Object)
        Dim warningCount As Integer

        Try
            Dim service As New ReportBuilderKnowledgeHealthService()
            report = service.BuildReport(_connectionName)
            rows = New List(Of Object) From {
                New With {.Area = "Schema", .Item = "Discovery SQL", .Value = If(report.HasDiscoverySql, "Present", "Missing")},
                New With {.Area = "Schema", .Item = "Stored schema catalog", .Value = If(report.HasStoredSchemaCatalog, "Present", "Missing or empty")},
                New With {.Area = "Retrieval", .Item = "Retrieval index", .Value = If(report.HasRetrievalIndex, "Present", "Missing or empty")},
                New With {.Area = "Retrieval", .Item = "Retrieval entries", .Value = report.RetrievalEntryCount.ToString("N0")},
                New With {.Area = "Retrieval", .Item = "Missing embeddings", .Value = report.MissingEmbeddingCount.ToString("N0")},
                New With {.Area = "Retrieval", .Item = "Stale embeddings", .Value = report.StaleEmbeddingCount.ToString("N0")},
                New With {.Area = "Knowledge", .Item = "Example Reports", .Value = report.ExampleReportCount.ToString("N0")},
                New With {.Area = "Knowledge", .Item = "Successful Queries", .Value = report.SuccessfulQueryCount.ToString("N0")},
                New With {.Area = "Knowledge", .Item = "Disabled Successful Queries", .Value = report.DisabledSuccessfulQueryCount.ToString("N0")},
                New With {.Area = "Knowledge", .Item = "Stale Successful Queries", .Value = report.StaleSuccessfulQueryCount.ToString("N0")},
                New With {.Area = "Knowledge", .Item = "Join Rules", .Value = report.JoinRuleCount.ToString("N0")},
                New With {.Area = "Knowledge", .Item = "Repair Lessons", .Value = report.RepairLessonCount.ToString("N0")},
                New With {.Area = "Knowledge", .Item = "Disabled Repair Lessons", .Value = report.DisabledRepairLessonCount.ToString("N0")},
                New With {.Area = "Knowledge", .Item = "Memories", .Value = report.MemoryCount.ToString("N0")},
                New With {.Area = "Knowledge", .Item = "Schema Vocabulary", .Value = report.SchemaVocabularyCount.ToString("N0")}
            }

            For Each warning As String In report.WarningMessages
                rows.Add(New With {.Area = "Warning", .Item = "Action needed", .Value = warning})
            Next

            _lastKnowledgeHealthReport = report
            _knowledgeHealthGrid.DataSource = rows
            _knowledgeHealthView.BestFitColumns()
            ' Issues are flattened for display. `LastValidatedUtc` is formatted with the "u"
            ' universal sortable pattern, and an empty string is used when it has no value.
            _knowledgeHealthIssueGrid.DataSource = report.Issues.Select(Function(issue) New With {issue.ItemId, issue.Severity, issue.Area, issue.ItemName, issue.ReasonCode, issue.ActionKind, issue.ActionText, .LastValidatedUtc = If(issue.LastValidatedUtc.HasValue, issue.LastValidatedUtc.Value.ToString("u"), ""), issue.SchemaFingerprint}).ToList()
            ' `ItemId` stays in the data source even though the column is hidden, because
            ' `GetSelectedKnowledgeHealthIssue` reads it from the focused row.
            If _knowledgeHealthIssueView.Columns("ItemId") IsNot Nothing Then
                _knowledgeHealthIssueView.Columns("ItemId").Visible = False
            End If
            _knowledgeHealthIssueView.BestFitColumns()

            ' Every issue whose severity is not "info", ignoring case, counts as a warning,
            ' including issues with a `Nothing` severity.
            warningCount = report.Issues.Where(Function(issue) Not String.Equals(issue.Severity, "info", StringComparison.OrdinalIgnoreCase)).Count()
            _knowledgeHealthStatusLabel.Text = If(warningCount = 0,
                "Knowledge health audit passed. Refresh Health is read-only; Refresh Retrieval Index only rebuilds retrieval data and embeddings.",
                $"{warningCount:N0} health warning(s) found. Refresh Health is read-only; Refresh Retrieval Index does not validate or repair SQL.")
        Catch ex As Exception
            _lastKnowledgeHealthReport = Nothing
            _knowledgeHealthGrid.DataSource = Nothing
            _knowledgeHealthIssueGrid.DataSource = Nothing
            _knowledgeHealthStatusLabel.Text = $"Could not build knowledge health report: {ex.Message}"
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing without a store, a profile and a connection name. The `HttpClient` lives only
    ''' for the service call. `Context?.SendUser` passes `Nothing` when there is no context. After
    ''' the call, the Successful Queries grid and the health report are rebuilt so they show any
    ''' changes the service made. The status message is shown whether the call succeeded or failed.
    ''' </summary>
    Private Async Function RevalidateKnowledgeQueriesAsync(selectedOnly As Boolean) As Task
        If _store Is Nothing OrElse _profile Is Nothing OrElse String.IsNullOrWhiteSpace(_connectionName) Then Return

        Dim status As String

        Try
            Dim service As New ReportBuilderKnowledgeHealthService()
            Dim summary As ReportBuilderKnowledgeHealthRevalidationSummary
            Using client As New HttpClient()
                summary = Await service.RevalidateSuccessfulQueriesAsync(_store, _profile, _connectionName, selectedOnly, client, Context?.SendUser)
            End Using

            RenderSuccessfulQueries()
            RefreshKnowledgeHealth()
            UpdateKnowledgeControls()

            status = $"Revalidated {summary.CheckedQueryCount:N0} Successful Queries: {summary.ValidCount:N0} valid, {summary.DisabledModelInvalidCount:N0} disabled model-invalid, {summary.SkippedDisabledCount:N0} skipped disabled. {summary.DisabledModelStaleCount:N0} already disabled schema-stale."
        Catch ex As Exception
            status = $"Could not revalidate Successful Queries: {ex.Message}"
        End Try

        ShowBusySafeMessage(status)
    End Function

#Region "Problems tab editor"

    ''' <summary>
    ''' Uses the same guard and `HttpClient` lifetime as revalidation. Both the Successful Queries
    ''' and Join Rules grids are re-rendered, because the summary counts quarantines in both.
    ''' </summary>
    Private Async Function QuarantineAllInvalidKnowledgeAsync() As Task
        If _store Is Nothing OrElse _profile Is Nothing OrElse String.IsNullOrWhiteSpace(_connectionName) Then Return

        Dim status As String

        Try
            Dim service As New ReportBuilderKnowledgeHealthService()
            Dim summary As ReportBuilderKnowledgeQuarantineSummary
            Using client As New HttpClient()
                summary = Await service.QuarantineAllInvalidAsync(_store, _profile, _connectionName, client, Context?.SendUser)
            End Using

            RenderSuccessfulQueries()
            RenderJoinRules()
            RefreshKnowledgeHealth()
            UpdateKnowledgeControls()

            status = $"Quarantined {summary.QuarantinedCount:N0} Successful Queries and {summary.JoinRuleQuarantinedCount:N0} Join Rules immediately. {summary.MovedToReviewCount:N0} items moved to Review; {summary.AlreadyReviewCount:N0} were already in Review."
        Catch ex As Exception
            status = $"Could not Quarantine all invalid Knowledge: {ex.Message}"
        End Try

        ShowBusySafeMessage(status)
    End Function

    ''' <summary>
    ''' The issue may be `Nothing` when no issue row is focused, and it is passed to the service as
    ''' is. When the result asks to open the item, the form navigates to it using a fresh lookup of
    ''' the focused row. Otherwise, both affected grids and the health report are rebuilt.
    ''' </summary>
    Private Async Function ApplySelectedKnowledgeHealthActionAsync() As Task
        If _store Is Nothing OrElse _profile Is Nothing OrElse String.IsNullOrWhiteSpace(_connectionName) Then Return

        Dim status As String

        Try
            Dim service As New ReportBuilderKnowledgeHealthService()
            Dim issue As ReportBuilderKnowledgeHealthIssue = GetSelectedKnowledgeHealthIssue()
            Dim result As ReportBuilderKnowledgeSelectionResult
            Using client As New HttpClient()
                result = Await service.ApplySelectedActionAsync(_store, _profile, _connectionName, issue, client, Context?.SendUser)
            End Using

            status = result.Message

            If result.ShouldOpenItem Then
                OpenKnowledgeHealthItem(GetSelectedKnowledgeHealthIssue())
                UpdateKnowledgeControls()
            Else
                RenderSuccessfulQueries()
                RenderJoinRules()
                RefreshKnowledgeHealth()
                UpdateKnowledgeControls()
            End If
        Catch ex As Exception
            status = $"Could not run the selected action: {ex.Message}"
        End Try

        ShowBusySafeMessage(status)
    End Function

    ''' <summary>
    ''' An issue must match both the focused `ItemId` and `ActionKind`, so rows that share an item
    ''' id but offer different actions resolve to the right issue. `Convert.ToString` turns a
    ''' missing cell value into "", and a `Nothing` `ActionKind` on an issue is compared as "", so
    ''' those two cases match each other.
    ''' </summary>
    Private Function GetSelectedKnowledgeHealthIssue() As ReportBuilderKnowledgeHealthIssue
        Dim selectedItemId As String = Convert.ToString(_knowledgeHealthIssueView.GetFocusedRowCellValue("ItemId"))
        Dim selectedActionKind As String = Convert.ToString(_knowledgeHealthIssueView.GetFocusedRowCellValue("ActionKind"))

        If String.IsNullOrWhiteSpace(selectedItemId) OrElse _lastKnowledgeHealthReport?.Issues Is Nothing Then Return Nothing

        Return _lastKnowledgeHealthReport.Issues.FirstOrDefault(Function(candidate) String.Equals(candidate.ItemId, selectedItemId, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(If(candidate.ActionKind, ""), selectedActionKind, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' With no issue, the button shows a neutral prompt. The action kind is trimmed and lower-cased
    ''' before matching. Any unrecognised or empty kind falls back to "Open Selected Item".
    ''' </summary>
    Private Sub ConfigureSelectedKnowledgeHealthActionButton(ByVal issue As ReportBuilderKnowledgeHealthIssue)
        Dim caption As String = "Select Health Item"
        Dim hint As String = "Select a Health issue to see its available action."
        Dim glyph As String = "custom/open_health_item.svg"

        If issue IsNot Nothing Then
            Select Case If(issue.ActionKind, "").Trim().ToLowerInvariant()
                Case "revalidate"
                    caption = "Revalidate Selected"
                    hint = "Safely validate the selected stale Successful Query without loading report rows."
                    glyph = "custom/revalidate_selected.svg"
                Case "restore"
                    caption = "Restore Selected"
                    hint = "Restore the selected quarantined or disabled knowledge item after compatibility checks."
                    glyph = "custom/restore_health_item.svg"
                Case "quarantine"
                    caption = "Quarantine Selected"
                    hint = "Reversibly quarantine the selected invalid knowledge item."
                    glyph = "custom/quarantine_health_item.svg"
                Case Else
                    caption = "Open Selected Item"
                    hint = "Open the selected Health item in its knowledge editor."
                    glyph = "custom/open_health_item.svg"
            End Select
        End If

        _applySelectedKnowledgeHealthActionBarButton.Caption = caption
        _applySelectedKnowledgeHealthActionBarButton.Hint = hint
        _applySelectedKnowledgeHealthActionBarButton.ImageOptions.SvgImage = TryLoadRibbonSvgImage(glyph)
    End Sub

    ''' <summary>
    ''' Areas are matched case-insensitively under `Option Compare Text`. Join Rules live on a
    ''' nested tab under Schema Discovery, so both tab controls are switched. Each known area
    ''' re-renders its grid before selecting the item by id. Learning Review instead passes the id
    ''' to `RenderLearningCandidates`. Any other area just shows the issue's `ActionText`.
    ''' </summary>
    Private Sub OpenKnowledgeHealthItem(ByVal issue As ReportBuilderKnowledgeHealthIssue)
        If issue Is Nothing Then Return

        Select Case issue.Area
            Case "Join Rules"
                SelectKnowledgeTab("Schema Discovery")
                Dim joinPage As XtraTabPage = _schemaTabs.TabPages.Cast(Of XtraTabPage)().FirstOrDefault(Function(page) String.Equals(page.Text, "Join Rules", StringComparison.OrdinalIgnoreCase))
                If joinPage IsNot Nothing Then _schemaTabs.SelectedTabPage = joinPage
                RenderJoinRules()
                RestoreGridSelection(_joinRulesView, issue.ItemId)
            Case "Successful Queries"
                SelectKnowledgeTab("Successful Queries")
                RenderSuccessfulQueries()
                RestoreGridSelection(_successfulQueriesView, issue.ItemId)
            Case "Repair Lessons"
                SelectKnowledgeTab("Repair Lessons")
                RenderRepairLessons()
                RestoreGridSelection(_repairLessonsView, issue.ItemId)
            Case "Learning Review"
                SelectKnowledgeTab("Learning Review")
                RenderLearningCandidates(issue.ItemId)
            Case Else
                ShowBusySafeMessage(issue.ActionText)
        End Select
    End Sub

#End Region

#End Region

#End Region

End Class
