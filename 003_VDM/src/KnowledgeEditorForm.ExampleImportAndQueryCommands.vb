' Commands for the knowledge editor that import example reports from VDM view files, act on the
' selected successful query (delete, promote to example report, disable or enable), and reload
' successful queries, repair lessons and learning candidates from the store. Each editing command
' changes the form's working lists or profile, saves through SaveScalarKnowledge, then replaces
' the working list with clones of the profile's collection, re-renders it and rebinds the
' selection. Imports and deletions also start a background refresh of the retrieval index. Apart
' from the import, these Async functions finish synchronously.
Imports DevExpress.XtraEditors
Imports System.ComponentModel

Partial Public Class KnowledgeEditorForm
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private Async Function ImportVdmExampleReports() As Task
        ' Both the report service and the connection name are required, because every extraction
        ' and report build below is keyed by the connection name.
        If _knowledgeExampleReportService Is Nothing OrElse String.IsNullOrWhiteSpace(_connectionName) Then
            ShowError("Open Knowledge from an active VDM chat session before importing VDM example reports.")
            Return
        End If
        Using dialog As New OpenFileDialog
            dialog.CheckFileExists = True
            dialog.CheckPathExists = True
            dialog.Multiselect = True
            dialog.Filter = "VDM views|*.vdm"
            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If
            ' Blank paths are dropped and duplicates are removed case-insensitively, so each file
            ' is imported at most once; "A.vdm" and "a.vdm" count as one path.
            Dim selectedPaths = dialog.FileNames.
                Where(Function(path) Not String.IsNullOrWhiteSpace(path)).
                Distinct(StringComparer.OrdinalIgnoreCase).
                ToList()
            If selectedPaths.Count = 0 Then
                ShowError("Select at least one VDM view file.")
                Return
            End If
            Dim importedCount As Integer = 0
            Dim importedJoinRuleCount As Integer = 0
            ' This runs once, before any report is added. The loop then works against the lists as
            ' they stood, and later steps rebuild the working lists from _profile.
            PersistListsIntoProfile()
            For Each selectedPath In selectedPaths
                Dim importResult = Await VdmKnowledgeViewHelper.ExtractExampleReportImportAsync(selectedPath, _connectionName).ConfigureAwait(True)
                ' A file with no result or a blank SqlTemplate is skipped without a message.
                ' importedCount counts only files that produced a built report.
                If importResult Is Nothing OrElse String.IsNullOrWhiteSpace(importResult.SqlTemplate) Then
                    Continue For
                End If
                Dim report = Await _knowledgeExampleReportService.BuildExampleReportAsync(_connectionName, importResult, Threading.CancellationToken.None).ConfigureAwait(True)
                ' The upsert goes into the working list. The join rules go straight into _profile,
                ' and the call returns how many were recorded.
                ConnectionKnowledgeStore.UpsertExampleReport(_exampleReports, report)
                importedJoinRuleCount += ConnectionKnowledgeStore.RecordLearnedJoinsFromExampleReport(_profile, report)
                importedCount += 1
            Next
            ' If every file was skipped, nothing is saved and the index is not refreshed.
            If importedCount = 0 Then
                ShowError("No generated or advanced query text could be extracted from the selected VDM views.")
                Return
            End If
            ' The join-rule view is rebuilt only when at least one rule was recorded. Three files
            ' that each add zero rules leave the current join-rule list and selection untouched.
            If importedJoinRuleCount > 0 Then
                _joinRules = _profile.JoinRules.Select(Function(item) ConnectionKnowledgeStore.CloneJoinRule(item)).ToList()
                RenderJoinRules()
                BindSelectedJoinRule()
            End If
            SaveScalarKnowledge(False, False, True)
            StartBackgroundRetrievalIndexRefresh("Refreshing retrieval index after importing VDM example reports.")
            ' The reports are reloaded as clones after saving, so later edits in the grid do not
            ' change the profile's objects directly.
            _exampleReports = _profile.ExampleReports.Select(Function(query) ConnectionKnowledgeStore.CloneExampleReport(query)).ToList()
            RenderExampleReports()
            BindSelectedExampleReport()
            ' With importedCount = 1 the message reads "1 example report"; with 2 it reads "2
            ' example reports". Updates of existing reports are counted too.
            ShowBusySafeMessage($"Imported or updated {importedCount} example report{If(importedCount = 1, "", "s")}.")
        End Using
    End Function

    Private Async Function DeleteSelectedSuccessfulQuery() As Task
        Dim query = GetSelectedSuccessfulQuery()
        If query Is Nothing Then
            ShowError("Select a successful query to delete.")
            Return
        End If
        ' Removal is by reference, so another entry with identical contents stays in the list.
        _successfulQueries.RemoveAll(Function(item) ReferenceEquals(item, query))
        SaveScalarKnowledge(False, False, True)
        StartBackgroundRetrievalIndexRefresh("Refreshing retrieval index after removing successful query knowledge.")
        _successfulQueries = _profile.SuccessfulQueries.Select(Function(item) ConnectionKnowledgeStore.CloneSuccessfulQuery(item)).ToList()
        RenderSuccessfulQueries()
        BindSelectedSuccessfulQuery()
        ' Awaiting a completed task only satisfies the Async signature; no work is deferred.
        Await System.Threading.Tasks.Task.CompletedTask
    End Function

    Private Async Function PromoteSelectedSuccessfulQueryToExampleReport() As Task
        Dim query = GetSelectedSuccessfulQuery()
        If query Is Nothing Then
            ShowError("Select a successful query to promote.")
            Return
        End If

        Dim report = ConnectionKnowledgeStore.PromoteSuccessfulQueryToExampleReport(query)
        ' The reassignment takes the entry returned by the upsert, so the Id and Name recorded on
        ' the query below match what the list holds.
        report = ConnectionKnowledgeStore.UpsertExampleReport(_exampleReports, report)
        query.IsPromotedToExampleReport = True
        query.PromotedExampleReportId = report.Id
        query.PromotedExampleReportName = report.Name
        SaveScalarKnowledge(False, True, True)
        _exampleReports = _profile.ExampleReports.Select(Function(item) ConnectionKnowledgeStore.CloneExampleReport(item)).ToList()
        _successfulQueries = _profile.SuccessfulQueries.Select(Function(item) ConnectionKnowledgeStore.CloneSuccessfulQuery(item)).ToList()
        RenderExampleReports()
        RenderSuccessfulQueries()
        BindSelectedSuccessfulQuery()
        Await System.Threading.Tasks.Task.CompletedTask
    End Function

    Private Async Function DisableOrEnableSelectedSuccessfulQuery() As Task
        Dim query = GetSelectedSuccessfulQuery()
        If query Is Nothing Then
            ShowError("Select a successful query to disable or enable.")
            Return
        End If
        ' This toggles the query. An existing disabled timestamp means re-enable and clear the
        ' reason; otherwise the query is stamped with the current UTC time.
        If query.DisabledAtUtc.HasValue Then
            query.DisabledAtUtc = Nothing
            query.DisabledReason = ""
        Else
            query.DisabledAtUtc = Date.UtcNow
            query.DisabledReason = "Disabled from Knowledge editor."
        End If
        SaveScalarKnowledge(False, False, True)
        _successfulQueries = _profile.SuccessfulQueries.Select(Function(item) ConnectionKnowledgeStore.CloneSuccessfulQuery(item)).ToList()
        RenderSuccessfulQueries()
        BindSelectedSuccessfulQuery()
        Await System.Threading.Tasks.Task.CompletedTask
    End Function

    Private Async Function RefreshSuccessfulQueries() As Task
        Dim freshProfile As ConnectionKnowledgeProfile = _store.LoadProfile()
        ' Only the SuccessfulQueries field name is passed, so this refresh is scoped to that one
        ' collection. The working list is then cloned from freshProfile rather than _profile.
        ConnectionKnowledgeProfilePersistence.AcceptRefreshedFields(_profile, freshProfile, {"SuccessfulQueries"})
        _successfulQueries = freshProfile.SuccessfulQueries.Select(Function(item) ConnectionKnowledgeStore.CloneSuccessfulQuery(item)).ToList()
        RenderSuccessfulQueries()
        BindSelectedSuccessfulQuery()
        Await System.Threading.Tasks.Task.CompletedTask
    End Function

    Private Async Function RefreshRepairLessons() As Task
        Dim freshProfile As ConnectionKnowledgeProfile = _store.LoadProfile()
        ConnectionKnowledgeProfilePersistence.AcceptRefreshedFields(_profile, freshProfile, {"RepairLessons"})
        ' This follows the same pattern with "RepairLessons". The lessons are cloned from the
        ' freshly loaded profile, so the grid shows what the store currently holds.
        _repairLessons = freshProfile.RepairLessons.Select(Function(item) ConnectionKnowledgeStore.CloneRepairLesson(item)).ToList()
        RenderRepairLessons()
        BindSelectedRepairLesson()
        Await System.Threading.Tasks.Task.CompletedTask
    End Function

    Private Async Function RefreshLearningCandidates() As Task
        Dim freshProfile As ConnectionKnowledgeProfile = _store.LoadProfile()
        ConnectionKnowledgeProfilePersistence.AcceptRefreshedFields(_profile, freshProfile, {"LearningCandidates"})
        ' This follows the same pattern with "LearningCandidates". The candidates list is replaced
        ' by clones of the freshly loaded entries before rendering.
        _learningCandidates = freshProfile.LearningCandidates.Select(Function(item) ConnectionKnowledgeStore.CloneLearningCandidate(item)).ToList()
        RenderLearningCandidates(Nothing)
        BindSelectedLearningCandidate()
        Await System.Threading.Tasks.Task.CompletedTask
    End Function

End Class
