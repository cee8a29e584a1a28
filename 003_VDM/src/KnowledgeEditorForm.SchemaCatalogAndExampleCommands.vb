' Runs the knowledge editor's commands for discovering preferred join rules, refreshing the schema
' catalog, and adding or deleting example reports. Each command edits a working list (_joinRules
' or _exampleReports) and saves through SaveScalarKnowledge. It then rebuilds the working list
' from _profile and re-renders, so the grid shows the saved state rather than the edited copy. A
' schema refresh runs the discovery SQL and rebuilds the per-table column lookup used for
' join-rule editing. It then refreshes preferred join rules, saves the catalog to SQLite, and
' checks the saved counts against the refreshed ones.
Imports System.Threading
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraTreeList.Nodes

Partial Public Class KnowledgeEditorForm
    Inherits RibbonForm

    ''' <summary>
    ''' Returns how many discovered join rules were merged. A blank query returns 0 and skips
    ''' discovery, saving and re-rendering entirely.
    ''' </summary>
    Private Async Function FinalizePreferredJoinDiscoveryAsync() As Task(Of Integer)
        Dim query As String = _preferredJoinDiscoveryQueryTextEdit.Text.Trim()
        If String.IsNullOrWhiteSpace(query) Then
            Return 0
        End If

        ' ConfigureAwait(True) resumes on the UI thread, which the following lines need because
        ' they touch form controls.
        Dim discoveredRules As List(Of KnowledgeJoinRule) = Await _knowledgeAutomationService.DiscoverJoinRulesAsync(_connectionName, query, CancellationToken.None).ConfigureAwait(True)
        Dim importedCount As Integer = _knowledgeAutomationService.MergeDiscoveredJoinRules(_joinRules, discoveredRules)
        ' The query is stored on the profile before saving, so it is persisted together with the
        ' merged rules.
        _profile.PreferredJoinDiscoveryQuery = query
        ConnectionKnowledgeStore.MarkPreferredJoinRulesRefreshed(_profile)
        SaveScalarKnowledge(False, True, True)
        ' The working list is rebuilt from the saved profile instead of keeping the merged list,
        ' so the screen matches what was stored.
        _joinRules = _profile.JoinRules.Select(Function(item) ConnectionKnowledgeStore.CloneJoinRule(item)).ToList()
        RenderJoinRules()
        BindSelectedJoinRule()
        ' Clamps a negative merge result to 0 for callers.
        Return Math.Max(0, importedCount)
    End Function

    Private Async Function BuildSchemaCatalogAsync() As Task
        Dim discoveryQuery As String = _schemaDiscoveryQueryTextEdit.Text.Trim()
        If String.IsNullOrWhiteSpace(discoveryQuery) Then
            ShowError("Enter Discovery SQL before refreshing the schema.")
            Return
        End If

        If Not EnsureProviderSchemaColumnsLoaded(discoveryQuery) Then
            Return
        End If

        ' Knowledge is saved and this connection's cached catalog is dropped before building, so
        ' the build below can't return a catalog cached from earlier.
        SaveScalarKnowledge(False, True, True)
        ReportBuilderSchemaContextService.InvalidateCatalogCache(_connectionName)
        Dim catalog As ReportBuilderSchemaCatalog = Await New ReportBuilderSchemaContextService().BuildCatalogAsync(_connectionName, CancellationToken.None, True, Nothing).ConfigureAwait(True)
        If catalog Is Nothing Then
            ShowError(BuildSchemaRefreshErrorMessage("Discovery SQL did not return any schema rows. The query must return at least TableName and ColumnName columns."))
            Return
        End If

        Dim refreshedTableCount As Integer = If(catalog.Tables?.Count, 0)
        ' Sums columns across tables, counting null tables or column lists as 0; for example,
        ' tables with 3 and 5 columns give 8.
        Dim refreshedFieldCount As Integer = If(catalog.Tables Is Nothing, 0, catalog.Tables.Sum(Function(table) (table?.Columns?.Count).GetValueOrDefault()))
        ' Zero tables or zero fields are both treated as a failed refresh, and nothing below runs.
        If refreshedTableCount = 0 OrElse refreshedFieldCount = 0 Then
            ShowError(BuildSchemaRefreshErrorMessage("Discovery SQL ran, but no recognizable schema rows were returned. Confirm the result includes TableName and ColumnName values."))
            Return
        End If

        ' Each table key maps to its trimmed column names, de-duplicated case-insensitively and
        ' sorted; for example, " Id", "ID", "Name" become Id, Name. A table with no column list
        ' gets an empty list, and a repeated key replaces the earlier entry.
        _joinRuleSchemaColumnsByTable.Clear()
        If catalog IsNot Nothing AndAlso catalog.Tables IsNot Nothing Then
            For Each table As ReportBuilderSchemaTableMetadata In catalog.Tables _
                                                                         .Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.Key)) _
                                                                         .OrderBy(Function(item) item.Key, StringComparer.OrdinalIgnoreCase)
                _joinRuleSchemaColumnsByTable(table.Key) = If(table.Columns? _
                                                      .Where(Function(column) column IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(column.Name)) _
                                                      .Select(Function(column) column.Name.Trim()) _
                                                      .Distinct(StringComparer.OrdinalIgnoreCase) _
                                                      .OrderBy(Function(columnName) columnName, StringComparer.OrdinalIgnoreCase) _
                                                      .ToList(), New List(Of String)())
            Next
        End If
        ' Records which query produced the lookup now applied.
        _loadedJoinRuleSchemaQuery = discoveryQuery
        ApplyJoinRuleSchemaCatalog()

        ' Join rules are refreshed before the catalog is saved; the imported count is only used in
        ' the final success message.
        Dim importedJoinRuleCount As Integer = Await RefreshPreferredJoinRulesIfNeededAsync().ConfigureAwait(True)
        KnowledgeRetrievalIndexService.RefreshPersistedIndexEmbeddings(_connectionName, _profile, Nothing)

        Try
            _store.SaveSchemaCatalog(discoveryQuery, catalog)
        Catch ex As Exception
            ' Surface storage failures instead of leaving the ribbon counts stale.
            _storedSchemaCatalogTableCount = 0
            _storedSchemaCatalogFieldCount = 0
            _storedSchemaCatalogLastRefreshedAtUtc = Nothing
            UpdateKnowledgeControls()
            ShowError($"Schema refresh succeeded, but the schema catalog could not be saved to SQLite: {ex.Message}")
            Return
        End Try

        RefreshStoredSchemaCatalogStatus()
        ' Reads the stored status back and compares it with the refreshed counts; a mismatch is
        ' reported as an error and the success message is not shown.
        If _storedSchemaCatalogTableCount <> refreshedTableCount OrElse
           _storedSchemaCatalogFieldCount <> refreshedFieldCount Then
            ShowError($"Schema refresh succeeded, but the saved SQLite catalog could not be verified. Refreshed {refreshedTableCount:N0} tables and {refreshedFieldCount:N0} fields; saved catalog shows {_storedSchemaCatalogTableCount:N0} tables and {_storedSchemaCatalogFieldCount:N0} fields.")
            Return
        End If

        ' Adds a sentence only when rules were imported: 1 gives "rule", 3 gives "rules".
        Dim importedJoinRuleText As String = If(importedJoinRuleCount > 0,
                                                $" Imported {importedJoinRuleCount} preferred join rule{If(importedJoinRuleCount = 1, "", "s")}.",
                                                "")
        ShowBusySafeMessage($"Schema catalog refreshed: {refreshedTableCount} table{If(refreshedTableCount = 1, "", "s")}, {refreshedFieldCount} column{If(refreshedFieldCount = 1, "", "s")}.{importedJoinRuleText}")
    End Function

    ''' <summary>
    ''' Checks name, prompt and SQL template in that order, reporting only the first one missing.
    ''' </summary>
    Private Async Function AddExampleReportFromEditor() As Task
        Dim exampleReport As KnowledgeExampleReport = ReadExampleReportFromEditor()

        If String.IsNullOrWhiteSpace(exampleReport.Name) Then
            ShowError("An example report name is required.")
            Return
        End If

        If String.IsNullOrWhiteSpace(exampleReport.UserRequest) Then
            ShowError("An example prompt is required.")
            Return
        End If

        If String.IsNullOrWhiteSpace(exampleReport.SqlTemplate) Then
            ShowError("A SQL template is required.")
            Return
        End If

        ' The returned item's Id is kept so the same example can be reselected after the list is
        ' rebuilt from the profile.
        Dim addedExampleReport As KnowledgeExampleReport = ConnectionKnowledgeStore.UpsertExampleReport(_exampleReports, exampleReport)
        SaveScalarKnowledge(False, True, True)
        _exampleReports = _profile.ExampleReports.Select(Function(query) ConnectionKnowledgeStore.CloneExampleReport(query)).ToList()
        RenderExampleReports()
        BindExampleReport(_exampleReports.FirstOrDefault(Function(query) query.Id = addedExampleReport.Id))
        ' Only satisfies the Async signature; the method does its work synchronously.
        Await Task.CompletedTask
    End Function

    Private Async Function DeleteSelectedExampleReport() As Task
        Dim selectedExampleReport As KnowledgeExampleReport = GetSelectedExampleReport()
        If selectedExampleReport Is Nothing Then
            ShowError("Select an example report to delete.")
            Return
        End If

        ' Removes every entry sharing the selected Id, not just the selected instance.
        _exampleReports.RemoveAll(Function(query) query.Id = selectedExampleReport.Id)
        ' Unlike adding, this passes False as the second argument and starts a background
        ' retrieval index refresh afterwards.
        SaveScalarKnowledge(False, False, True)
        StartBackgroundRetrievalIndexRefresh("Refreshing retrieval index after removing example report knowledge.")
        _exampleReports = _profile.ExampleReports.Select(Function(query) ConnectionKnowledgeStore.CloneExampleReport(query)).ToList()
        RenderExampleReports()
        ' Binds whatever the grid now has selected, since the deleted item no longer exists.
        BindSelectedExampleReport()
        Await Task.CompletedTask
    End Function

End Class
