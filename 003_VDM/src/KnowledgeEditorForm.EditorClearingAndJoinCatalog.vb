' Resets the knowledge editor's panes to blank or default values and keeps the join-rule table and
' column pickers in step with a schema catalog. Every clear routine blanks its fields and ends
' with UpdateKnowledgeControls, and the editor panes also drop their remembered item and Tag. For
' join rules, EnsureJoinRuleSchemaCatalogCurrent reuses a catalog already loaded for the same
' discovery query, then tries the stored catalog synchronously, then falls back to a background
' load. Every path ends in ApplyJoinRuleSchemaCatalog, which refills the pickers. The paths share
' _joinRuleSchemaColumnsByTable, _loadedJoinRuleSchemaQuery and the
' _isRefreshingJoinRuleSchemaCatalog flag.
Imports System.Net.Http
Imports System.Text.Json
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraEditors.SearchLookUp
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Grid
Imports ReportBuilder.Shared.Models

Partial Public Class KnowledgeEditorForm
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Clears the remembered item and the name box's Tag as well as the text, so the pane no longer
    ''' points at the previously loaded entry; ReadJoinRuleFromEditor shows the same pattern, where
    ''' a Nothing Tag produces a freshly generated id.
    ''' </summary>
    Private Sub ClearExampleReportEditor()
        ConnectionKnowledgeProfilePersistence.RememberEditorItem(_exampleReportNameTextEdit, Nothing, Nothing)
        _exampleReportNameTextEdit.Tag = Nothing
        _exampleReportNameTextEdit.Text = ""
        _exampleReportDescriptionTextEdit.Text = ""
        _exampleReportRequestTextEdit.Text = ""
        _exampleReportSqlTextEdit.Text = ""
        _exampleReportFinishedReportDescriptionTextEdit.Text = ""
        _exampleReportFinishedReportXmlTextEdit.Text = ""
        _exampleReportVisualizeDescriptionTextEdit.Text = ""
        _exampleReportVisualizeXmlTextEdit.Text = ""
        _exampleReportExpressionsTextEdit.Text = ""
        _exampleReportParametersTextEdit.Text = ""
        UpdateKnowledgeControls()
    End Sub

    ''' <summary>
    ''' A viewer, so no Tag or remembered item is reset here; passing Nothing to
    ''' UpdateSuccessfulQueryDisableCaptions resets the disable captions with no query behind them.
    ''' </summary>
    Private Sub ClearSuccessfulQueryViewer()
        _successfulQueryCreatedTextEdit.Text = ""
        _successfulQueryLastUsedTextEdit.Text = ""
        _successfulQueryUseCountTextEdit.Text = ""
        _successfulQueryPromotedTextEdit.Text = ""
        _successfulQueryProviderTextEdit.Text = ""
        _successfulQuerySchemaFingerprintTextEdit.Text = ""
        _successfulQueryRequestSignatureTextEdit.Text = ""
        _successfulQueryOutputShapeTextEdit.Text = ""
        _successfulQueryJoinSkeletonTextEdit.Text = ""
        _successfulQueryConfidenceTextEdit.Text = ""
        _successfulQueryDisabledTextEdit.Text = ""
        _successfulQueryDescriptionTextEdit.Text = ""
        _successfulQueryResultColumnsTextEdit.Text = ""
        _successfulQueryValidationHistoryTextEdit.Text = ""
        _successfulQuerySqlTextEdit.Text = ""
        UpdateSuccessfulQueryDisableCaptions(Nothing)
        UpdateKnowledgeControls()
    End Sub

    ''' <summary>
    ''' Same shape as the successful-query viewer: blank every field, reset the disable captions
    ''' with Nothing, then refresh control state.
    ''' </summary>
    Private Sub ClearRepairLessonViewer()
        _repairLessonKindTextEdit.Text = ""
        _repairLessonAffectedTextEdit.Text = ""
        _repairLessonEvidenceTextEdit.Text = ""
        _repairLessonSchemaFingerprintTextEdit.Text = ""
        _repairLessonStateTextEdit.Text = ""
        _repairLessonGuidanceTextEdit.Text = ""
        _repairLessonIssueTextEdit.Text = ""
        _repairLessonFailedTextEdit.Text = ""
        _repairLessonCorrectedTextEdit.Text = ""
        UpdateRepairLessonDisableCaptions(Nothing)
        UpdateKnowledgeControls()
    End Sub

    Private Sub ClearLearningCandidateViewer()
        _learningCandidateKindTextEdit.Text = ""
        _learningCandidateStateTextEdit.Text = ""
        _learningCandidateEvidenceTextEdit.Text = ""
        _learningCandidateSourceTextEdit.Text = ""
        _learningCandidateTargetTextEdit.Text = ""
        _learningCandidateProviderTextEdit.Text = ""
        _learningCandidateRequestTextEdit.Text = ""
        _learningCandidateIssueTextEdit.Text = ""
        _learningCandidateNotesTextEdit.Text = ""
        _learningCandidateFailedSqlTextEdit.Text = ""
        _learningCandidateCorrectedSqlTextEdit.Text = ""
        _learningCandidateSqlTextEdit.Text = ""
        _learningCandidateFixtureTextEdit.Text = ""
        UpdateKnowledgeControls()
    End Sub

    ''' <summary>
    ''' Restores the combo defaults of instruction, normal and profile rather than blanking them, so
    ''' a new memory starts from those choices.
    ''' </summary>
    Private Sub ClearMemoryEditor()
        ConnectionKnowledgeProfilePersistence.RememberEditorItem(_memoryKindCombo, Nothing, Nothing)
        _memoryKindCombo.Tag = Nothing
        _memoryKindCombo.EditValue = "instruction"
        _memoryImportanceCombo.EditValue = "normal"
        _memoryScopeCombo.EditValue = "profile"
        _memoryContentTextEdit.Text = ""
        UpdateKnowledgeControls()
    End Sub

    ''' <summary>
    ''' Restores defaults rather than empties for scope, source, confidence and the enabled flag, so
    ''' a new vocabulary term starts as a manual, any-scope, enabled entry with confidence 1.00.
    ''' </summary>
    Private Sub ClearSchemaVocabularyEditor()
        ConnectionKnowledgeProfilePersistence.RememberEditorItem(_schemaVocabularyTermTextEdit, Nothing, Nothing)
        _schemaVocabularyTermTextEdit.Tag = Nothing
        _schemaVocabularyTermTextEdit.Text = ""
        _schemaVocabularyVariantsTextEdit.Text = ""
        _schemaVocabularyScopeCombo.EditValue = "any"
        _schemaVocabularyAppliesToTextEdit.Text = ""
        _schemaVocabularySourceCombo.EditValue = "manual"
        _schemaVocabularyConfidenceTextEdit.Text = "1.00"
        _schemaVocabularyNotesTextEdit.Text = ""
        _schemaVocabularyMeaningTextEdit.Text = ""
        _schemaVocabularyUnitsTextEdit.Text = ""
        _schemaVocabularyRowGrainTextEdit.Text = ""
        _schemaVocabularyMultiplicityTextEdit.Text = ""
        _schemaVocabularyAggregationTextEdit.Text = ""
        _schemaVocabularyEvidenceTextEdit.Text = ""
        _schemaVocabularyEnabledCheckEdit.Checked = True
        UpdateKnowledgeControls()
    End Sub

    ''' <summary>
    ''' The id comes from the table box's Tag when an existing rule is loaded, otherwise from a new
    ''' GUID in "N" format (32 hex digits, no hyphens). Text fields are trimmed and the join type
    ''' goes through the store's normalizer before the merge.
    ''' </summary>
    Private Function ReadJoinRuleFromEditor() As KnowledgeJoinRule
        Dim current = TryCast(_joinRuleFromTableTextEdit.Tag, String), item = New KnowledgeJoinRule() With {
            .Id = If(current, Guid.NewGuid().ToString("N")),
            .FromTable = _joinRuleFromTableTextEdit.Text.Trim(),
            .FromColumn = _joinRuleFromColumnTextEdit.Text.Trim(),
            .JoinType = ConnectionKnowledgeStore.NormalizeJoinType(Convert.ToString(_joinRuleTypeCombo.EditValue)),
            .ToTable = _joinRuleToTableTextEdit.Text.Trim(),
            .ToColumn = _joinRuleToColumnTextEdit.Text.Trim(),
            .AppliesWhen = _joinRuleAppliesWhenTextEdit.Text.Trim(),
            .Notes = _joinRuleNotesTextEdit.Text.Trim(),
            .IsEnabled = _joinRuleEnabledCheckEdit.Checked,
            .IsPreferred = _joinRulePreferredCheckEdit.Checked
        }
        ' Matches ids case-insensitively; for a freshly generated id this finds nothing, so
        ' Nothing is passed on as the existing rule.
        Dim existing = _joinRules.FirstOrDefault(Function(rule) String.Equals(rule.Id, item.Id, StringComparison.OrdinalIgnoreCase))
        ' Passes the names of the nine properties this pane edits, together with the new and
        ' existing rule, to MergeEditorItem, whose result is returned as the rule to save.
        Return ConnectionKnowledgeProfilePersistence.MergeEditorItem(_joinRuleFromTableTextEdit, item, existing, _
            New String() {NameOf(KnowledgeJoinRule.FromTable), NameOf(KnowledgeJoinRule.FromColumn), NameOf(KnowledgeJoinRule.JoinType), NameOf(KnowledgeJoinRule.ToTable), NameOf(KnowledgeJoinRule.ToColumn), NameOf(KnowledgeJoinRule.AppliesWhen), NameOf(KnowledgeJoinRule.Notes), NameOf(KnowledgeJoinRule.IsEnabled), NameOf(KnowledgeJoinRule.IsPreferred)})
    End Function

    ''' <summary>
    ''' The checks run in a fixed order: an empty query empties the catalog, a running refresh
    ''' blocks a second one, an unchanged query only re-applies, and only then is a load attempted.
    ''' </summary>
    Private Sub EnsureJoinRuleSchemaCatalogCurrent()
        Dim discoverySql = _schemaDiscoveryQueryTextEdit.Text.Trim()
        If String.IsNullOrWhiteSpace(discoverySql) Then
            ' Resetting the loaded query as well as the map means a later non-empty query cannot
            ' hit the unchanged-query shortcut with stale data.
            _loadedJoinRuleSchemaQuery = ""
            _joinRuleSchemaColumnsByTable.Clear()
            ApplyJoinRuleSchemaCatalog()
            Return
        End If

        ' Returns without starting a second load; the refresh already running applies its own
        ' result when it finishes.
        If _isRefreshingJoinRuleSchemaCatalog Then Return

        If String.Equals(_loadedJoinRuleSchemaQuery, discoverySql, StringComparison.Ordinal) Then
            ApplyJoinRuleSchemaCatalog()
            Return
        End If

        ' The synchronous stored lookup runs first. Only when it yields no tables or throws does
        ' the same query go to a background load.
        If Not TryApplyStoredJoinRuleSchemaCatalog(discoverySql) Then
            RefreshJoinRuleSchemaCatalogAsync(discoverySql)
        End If
    End Sub

    ''' <summary>
    ''' Returns False for a blank query, a missing or empty catalog, or any exception, so the caller
    ''' falls back to RefreshJoinRuleSchemaCatalogAsync.
    ''' </summary>
    Private Function TryApplyStoredJoinRuleSchemaCatalog(discoverySql As String) As Boolean
        Dim normalizedSql = If(discoverySql, "").Trim()
        If String.IsNullOrWhiteSpace(normalizedSql) Then Return False

        Try
            Dim catalog = _store.LoadSchemaCatalog(normalizedSql)
            If catalog Is Nothing OrElse catalog.Tables Is Nothing OrElse catalog.Tables.Count = 0 Then Return False

            ' Refills the existing map in place, whereas the async path replaces the map object. A
            ' later table whose key matches an earlier one overwrites it under the map's comparer.
            _joinRuleSchemaColumnsByTable.Clear()
            For Each tableMetadata In catalog.Tables.
                Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.Key)).
                OrderBy(Function(item) item.Key, StringComparer.OrdinalIgnoreCase)
                ' Column names are trimmed, deduplicated ignoring case with the first spelling
                ' kept, and sorted. For example, " Id", "id" and "Name" become ["Id", "Name"].
                _joinRuleSchemaColumnsByTable(tableMetadata.Key) = tableMetadata.Columns.
                    Where(Function(column) column IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(column.Name)).
                    Select(Function(column) column.Name.Trim()).
                    Distinct(StringComparer.OrdinalIgnoreCase).
                    OrderBy(Function(columnName) columnName, StringComparer.OrdinalIgnoreCase).
                    ToList()
            Next

            ' The query is recorded only after a successful fill, so the unchanged-query shortcut
            ' never reuses a failed attempt.
            _loadedJoinRuleSchemaQuery = normalizedSql
            ApplyJoinRuleSchemaCatalog()
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Async Sub, so callers do not wait for it. Errors are handled inside, and the Finally block
    ''' clears the refresh flag on every exit, including the early Return.
    ''' </summary>
    Private Async Sub RefreshJoinRuleSchemaCatalogAsync(discoverySql As String)
        _isRefreshingJoinRuleSchemaCatalog = True
        Try
            Dim catalog = Await LoadJoinRuleSchemaCatalogAsync(discoverySql)
            ' If the discovery query was edited while loading, the result is discarded and the
            ' current map is left as it was.
            If Not String.Equals(_schemaDiscoveryQueryTextEdit.Text.Trim(), discoverySql, StringComparison.Ordinal) Then Return

            ' Replaces the map with the freshly built case-insensitive dictionary instead of
            ' clearing the old one.
            _joinRuleSchemaColumnsByTable = catalog
            _loadedJoinRuleSchemaQuery = discoverySql
            ApplyJoinRuleSchemaCatalog()
        Catch ex As Exception
            ' On failure the previous catalog stays in place and the user sees the exception
            ' message.
            XtraMessageBox.Show(Me, "Schema tables could not be loaded for join rules. " & ex.Message, "Knowledge Editor", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            _isRefreshingJoinRuleSchemaCatalog = False
        End Try
    End Sub

    Private Async Function LoadJoinRuleSchemaCatalogAsync(discoverySql As String) As Task(Of Dictionary(Of String, List(Of String)))
        ' Task.Run moves the store call off the UI thread; mapping runs after the Await resumes.
        Dim catalog = Await Task.Run(Function() _store.LoadSchemaCatalog(discoverySql))
        Return MapJoinRuleSchemaCatalog(catalog)
    End Function

    ''' <summary>
    ''' A missing or table-less catalog maps to an empty case-insensitive map, and a null Columns
    ''' list counts as no columns. Two table keys that differ only by case make ToDictionary throw,
    ''' and that reaches the caller's Catch.
    ''' </summary>
    Private Shared Function MapJoinRuleSchemaCatalog(catalog As ReportBuilderSchemaCatalog) As Dictionary(Of String, List(Of String))
        If catalog Is Nothing OrElse catalog.Tables Is Nothing OrElse catalog.Tables.Count = 0 Then
            Return New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        End If

        Return catalog.Tables.
            Where(Function(table) table IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(table.Key)).
            ToDictionary(Function(table) table.Key,
                Function(table) If(table.Columns, New List(Of ReportBuilderSchemaColumnMetadata)()).
                    Where(Function(column) column IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(column.Name)).
                    Select(Function(column) column.Name.Trim()).
                    Distinct(StringComparer.OrdinalIgnoreCase).
                    OrderBy(Function(columnName) columnName, StringComparer.OrdinalIgnoreCase).
                    ToList(),
                StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Builds the same table-to-columns map from flat rows, one column per row. For example,
    ''' SchemaName "dbo", TableName "Orders" and ColumnName "Id" add "Id" under "dbo.Orders", and a
    ''' row without a schema keys on "Orders" alone.
    ''' </summary>
    Private Shared Function MapJoinRuleSchemaCatalog(table As DataTable) As Dictionary(Of String, List(Of String))
        Dim tableColumns As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
        If table Is Nothing OrElse table.Rows.Count = 0 Then
            Return New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        End If

        For Each row As DataRow In table.Rows
            Dim schemaName = ReadSchemaCatalogRowValue(row, New String() {"SchemaName", "TableSchema", "TABLE_SCHEMA", "Owner"})
            Dim tableName = ReadSchemaCatalogRowValue(row, New String() {"TableName", "TABLE_NAME", "ObjectName", "Table"})
            Dim columnName = ReadSchemaCatalogRowValue(row, New String() {"ColumnName", "COLUMN_NAME", "FieldName", "Column"})
            ' Rows lacking a table or column name are skipped rather than producing empty keys or
            ' entries.
            If String.IsNullOrWhiteSpace(tableName) OrElse String.IsNullOrWhiteSpace(columnName) Then Continue For

            Dim tableKey = If(String.IsNullOrWhiteSpace(schemaName), tableName.Trim(), $"{schemaName.Trim()}.{tableName.Trim()}")
            Dim columns As HashSet(Of String) = Nothing
            If Not tableColumns.TryGetValue(tableKey, columns) Then
                columns = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                tableColumns(tableKey) = columns
            End If
            ' The HashSet ignores case, so "ID" after "Id" adds nothing.
            columns.Add(columnName.Trim())
        Next

        Return tableColumns.
            ToDictionary(Function(item) item.Key,
                Function(item) item.Value.OrderBy(Function(columnName) columnName, StringComparer.OrdinalIgnoreCase).ToList(),
                StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Each candidate list is tried in order and the first column present with a non-DBNull value
    ''' wins, even if that value trims to empty. The second pass repeats the search with an explicit
    ''' case-insensitive comparison of column names.
    ''' </summary>
    Private Shared Function ReadSchemaCatalogRowValue(row As DataRow, columnNames As IEnumerable(Of String)) As String
        If row Is Nothing OrElse columnNames Is Nothing Then Return ""

        For Each columnName In columnNames
            If row.Table.Columns.Contains(columnName) AndAlso row(columnName) IsNot DBNull.Value Then
                Return Convert.ToString(row(columnName)).Trim()
            End If
        Next

        For Each columnName In columnNames
            Dim column = row.Table.Columns.Cast(Of DataColumn)().FirstOrDefault(Function(item) String.Equals(item.ColumnName, columnName, StringComparison.OrdinalIgnoreCase))
            If column IsNot Nothing AndAlso row(column) IsNot DBNull.Value Then
                Return Convert.ToString(row(column)).Trim()
            End If
        Next

        ' Returning an empty string rather than Nothing lets callers test it with
        ' IsNullOrWhiteSpace without a null check.
        Return ""
    End Function

    Private Sub ApplyJoinRuleSchemaCatalog()
        ' The current texts are captured first because SetComboEditItems clears each combo's items
        ' and value, and these captures are written back afterwards.
        Dim fromTable = _joinRuleFromTableTextEdit.Text.Trim(),
            fromColumn = _joinRuleFromColumnTextEdit.Text.Trim(),
            toTable = _joinRuleToTableTextEdit.Text.Trim(),
            toColumn = _joinRuleToColumnTextEdit.Text.Trim()
        Dim tableNames = _joinRuleSchemaColumnsByTable.Keys.
            OrderBy(Function(item) item, StringComparer.OrdinalIgnoreCase).
            ToList()

        SetComboEditItems(_joinRuleFromTableTextEdit, tableNames, fromTable)
        SetComboEditItems(_joinRuleToTableTextEdit, tableNames, toTable)
        ' Runs after the table combos are restored, because column options are looked up from the
        ' table combo's text.
        UpdateJoinRuleColumnOptions(_joinRuleFromTableTextEdit, _joinRuleFromColumnTextEdit, fromColumn)
        UpdateJoinRuleColumnOptions(_joinRuleToTableTextEdit, _joinRuleToColumnTextEdit, toColumn)
    End Sub

    ''' <summary>
    ''' An unknown table name gives an empty option list, but the typed column text is kept. When
    ''' preferredValue is Nothing the combo's own text is kept, while an empty string clears it.
    ''' </summary>
    Private Sub UpdateJoinRuleColumnOptions(tableCombo As ComboBoxEdit, columnCombo As ComboBoxEdit, Optional preferredValue As String = Nothing)
        Dim tableName = If(tableCombo.Text, "").Trim()
        Dim columnNames As List(Of String) = Nothing
        If Not _joinRuleSchemaColumnsByTable.TryGetValue(tableName, columnNames) Then columnNames = New List(Of String)()
        Dim selectedColumnName = If(If(preferredValue, columnCombo.Text), "").Trim()
        SetComboEditItems(columnCombo, columnNames, selectedColumnName)
    End Sub

    Private Shared Sub SetComboEditItems(combo As ComboBoxEdit, values As IEnumerable(Of String), selectedValue As String)
        ' Blank entries are dropped, duplicates removed ignoring case, and the rest sorted; the
        ' Cast to Object supplies the object array that Items.AddRange takes.
        Dim normalizedValues = If(values, Enumerable.Empty(Of String)()).
            Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            OrderBy(Function(value) value, StringComparer.OrdinalIgnoreCase).
            Cast(Of Object)().
            ToArray()

        combo.Properties.Items.Clear()
        combo.Properties.Items.AddRange(normalizedValues)
        SetComboEditValue(combo, selectedValue)
    End Sub

    ''' <summary>
    ''' Nulling EditValue drops any previous selection before the trimmed text is written, so the
    ''' text may be a value that is not in the item list.
    ''' </summary>
    Private Shared Sub SetComboEditValue(combo As ComboBoxEdit, value As String)
        Dim normalizedValue = If(value, "").Trim()
        combo.EditValue = Nothing
        combo.Text = normalizedValue
    End Sub

End Class
