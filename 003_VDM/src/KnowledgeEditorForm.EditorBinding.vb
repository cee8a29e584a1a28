' Copies the selected knowledge items into the editor form's detail panels and rebuilds the schema
' vocabulary grid. Each BindSelected* wrapper passes the selected item to its Bind* method. That
' method clears its panel when given Nothing; otherwise it writes the item's fields into controls
' and ends with UpdateKnowledgeControls. The join rule, example report, memory and vocabulary
' binders put the item's Id in a control's Tag and register the item with
' ConnectionKnowledgeProfilePersistence.RememberEditorItem, sometimes with values parsed back from
' editor text. The successful-query, repair-lesson and learning-candidate panels receive formatted
' text and toggle captions. A grid refresh runs BindGrid and then RestoreGridSelection, so the
' focused row survives the rebuild.
Imports System.Text.Json
Imports DevExpress.AIIntegration
Imports DevExpress.Data
Imports DevExpress.LookAndFeel
Imports DevExpress.Utils
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraReports.UserDesigner
Imports DevExpress.XtraRichEdit

Partial Public Class KnowledgeEditorForm
    Inherits RibbonForm

    ''' <summary>
    ''' With no preferredId, the Id of the currently focused row is read here, before BindGrid
    ''' replaces the data source. A refresh then refocuses the same entry.
    ''' </summary>
    Private Sub RenderSchemaVocabulary(Optional preferredId As String = Nothing)
        Dim preferredKey As String = If(String.IsNullOrWhiteSpace(preferredId), Convert.ToString(_schemaVocabularyView.GetFocusedRowCellValue("Id")), preferredId)
        Dim table As New DataTable()
        table.Columns.Add("Id", GetType(String))
        table.Columns.Add("Term", GetType(String))
        table.Columns.Add("Variants", GetType(String))
        table.Columns.Add("Scope", GetType(String))
        table.Columns.Add("Applies To", GetType(String))
        table.Columns.Add("Source", GetType(String))
        table.Columns.Add("State", GetType(String))

        ' Rows are ordered by Term, ignoring case, so "apple" and "Apple" sort together. This
        ' order is the grid's initial row order, not the list's stored order.
        For Each entry In _schemaVocabulary.OrderBy(Function(item) item.Term, StringComparer.OrdinalIgnoreCase)
            ' A Nothing Variants list becomes an empty cell rather than an error. Variants {"qty",
            ' "quantity"} appear as "qty, quantity", and IsEnabled becomes the word "Enabled" or
            ' "Disabled".
            table.Rows.Add(entry.Id, entry.Term, String.Join(", ", If(entry.Variants, New List(Of String))), entry.Scope, entry.AppliesTo, entry.Source, If(entry.IsEnabled, "Enabled", "Disabled"))
        Next

        ' The Id column is hidden but stays in the table, because RestoreGridSelection finds rows
        ' by their "Id" value.
        BindGrid(_schemaVocabularyGrid, _schemaVocabularyView, table, "Id")
        RestoreGridSelection(_schemaVocabularyView, preferredKey)
    End Sub

    ''' <summary>
    ''' The data source and columns are cleared before the new table is assigned. Otherwise columns
    ''' from a previous table with a different shape would remain. BeginUpdate/EndUpdate batch the
    ''' repaint, and the hidden column is skipped if the table lacks it.
    ''' </summary>
    Private Shared Sub BindGrid(grid As DevExpress.XtraGrid.GridControl, view As DevExpress.XtraGrid.Views.Grid.GridView, table As DataTable, hiddenColumnName As String)
        view.BeginUpdate()
        grid.DataSource = Nothing
        view.Columns.Clear()
        grid.DataSource = table
        view.PopulateColumns()
        If view.Columns(hiddenColumnName) IsNot Nothing Then view.Columns(hiddenColumnName).Visible = False
        view.BestFitColumns()
        view.EndUpdate()
    End Sub

    ''' <summary>
    ''' An empty grid returns without touching focus. A blank Id, or an Id that LocateByValue cannot
    ''' find (a negative handle), falls back to row handle 0, the first row. For example, if the
    ''' refocused entry was deleted, the first row gains focus.
    ''' </summary>
    Private Shared Sub RestoreGridSelection(view As DevExpress.XtraGrid.Views.Grid.GridView, preferredId As String)
        If view Is Nothing OrElse view.RowCount <= 0 Then Return
        Dim handle As Integer = -1
        If Not String.IsNullOrWhiteSpace(preferredId) Then
            handle = view.LocateByValue("Id", preferredId)
        End If
        If handle < 0 Then handle = 0
        view.FocusedRowHandle = handle
        ' Selection is cleared before SelectRow, so exactly one row ends up selected even if the
        ' view allows multiple selection.
        view.ClearSelection()
        view.SelectRow(handle)
        view.MakeRowVisible(handle)
    End Sub

    ''' <summary>
    ''' Each BindSelected* wrapper feeds the current grid selection to the matching Bind* method. A
    ''' Nothing selection therefore clears that editor.
    ''' </summary>
    Private Sub BindSelectedJoinRule()
        BindJoinRule(GetSelectedJoinRule())
    End Sub

    Private Sub BindSelectedExampleReport()
        BindExampleReport(GetSelectedExampleReport())
    End Sub

    Private Sub BindSelectedSuccessfulQuery()
        BindSuccessfulQuery(GetSelectedSuccessfulQuery())
    End Sub

    Private Sub BindSelectedRepairLesson()
        BindRepairLesson(GetSelectedRepairLesson())
    End Sub

    Private Sub BindSelectedLearningCandidate()
        BindLearningCandidate(GetSelectedLearningCandidate())
    End Sub

    Private Sub BindSelectedMemory()
        BindMemory(GetSelectedMemory())
    End Sub

    Private Sub BindSelectedSchemaVocabulary()
        BindSchemaVocabulary(GetSelectedSchemaVocabulary())
    End Sub

    ''' <summary>
    ''' Changing the From table rebuilds its column choices with no preferred column, so a column
    ''' that belonged to the old table is not kept.
    ''' </summary>
    Private Sub JoinRuleFromTable_EditValueChanged(sender As Object, e As EventArgs)
        UpdateJoinRuleColumnOptions(_joinRuleFromTableTextEdit, _joinRuleFromColumnTextEdit, Nothing)
    End Sub

    Private Sub JoinRuleToTable_EditValueChanged(sender As Object, e As EventArgs)
        UpdateJoinRuleColumnOptions(_joinRuleToTableTextEdit, _joinRuleToColumnTextEdit, Nothing)
    End Sub

    Private Sub BindJoinRule(rule As KnowledgeJoinRule)
        If rule Is Nothing Then
            ClearJoinRuleEditor()
            Return
        End If

        ' The Tag holds the rule's Id while the editor shows it. The item is registered with
        ' RememberEditorItem before any control values change.
        _joinRuleFromTableTextEdit.Tag = rule.Id
        ConnectionKnowledgeProfilePersistence.RememberEditorItem(_joinRuleFromTableTextEdit, rule, Nothing)
        ' The column list depends on the table, so each table is set first. Its column options are
        ' then rebuilt with the rule's own column as the value to select.
        SetComboEditValue(_joinRuleFromTableTextEdit, rule.FromTable)
        UpdateJoinRuleColumnOptions(_joinRuleFromTableTextEdit, _joinRuleFromColumnTextEdit, rule.FromColumn)
        _joinRuleTypeCombo.EditValue = rule.JoinType
        SetComboEditValue(_joinRuleToTableTextEdit, rule.ToTable)
        UpdateJoinRuleColumnOptions(_joinRuleToTableTextEdit, _joinRuleToColumnTextEdit, rule.ToColumn)
        _joinRuleAppliesWhenTextEdit.Text = rule.AppliesWhen
        _joinRuleNotesTextEdit.Text = rule.Notes
        _joinRuleEnabledCheckEdit.Checked = rule.IsEnabled
        _joinRulePreferredCheckEdit.Checked = rule.IsPreferred
        UpdateKnowledgeControls()
    End Sub

    Private Sub BindExampleReport(query As KnowledgeExampleReport)
        If query Is Nothing Then
            ClearExampleReportEditor()
            Return
        End If

        _exampleReportNameTextEdit.Tag = query.Id
        _exampleReportNameTextEdit.Text = query.Name
        _exampleReportDescriptionTextEdit.Text = query.Description
        _exampleReportRequestTextEdit.Text = query.UserRequest
        _exampleReportSqlTextEdit.Text = query.SqlTemplate
        _exampleReportFinishedReportDescriptionTextEdit.Text = query.FinishedReportDescription
        _exampleReportFinishedReportXmlTextEdit.Text = query.FinishedReportXml
        _exampleReportVisualizeDescriptionTextEdit.Text = query.VisualizeDescription
        _exampleReportVisualizeXmlTextEdit.Text = query.VisualizeXml
        ' The expressions are rendered to text. The snapshot passed to RememberEditorItem carries
        ' EmbeddedExpressions parsed back from that text, so it matches what the editor shows
        ' after the round trip, not the item's original list.
        _exampleReportExpressionsTextEdit.Text = ConnectionKnowledgeStore.BuildEmbeddedExpressionsText(query.EmbeddedExpressions)
        ConnectionKnowledgeProfilePersistence.RememberEditorItem(
            _exampleReportNameTextEdit,
            query,
            New Dictionary(Of String, Object) From {{"EmbeddedExpressions", ConnectionKnowledgeStore.ParseEmbeddedExpressionsText(_exampleReportExpressionsTextEdit.Text)}})
        ' Parameters and variable filters are shown together as one read-out block built by
        ' BuildKnowledgeParametersText.
        _exampleReportParametersTextEdit.Text = BuildKnowledgeParametersText(query.Parameters, query.VariableFilters)
        UpdateKnowledgeControls()
    End Sub

    Private Sub BindSuccessfulQuery(query As KnowledgeSuccessfulQuery)
        If query Is Nothing Then
            ClearSuccessfulQueryViewer()
            Return
        End If

        ' The "u" format yields a sortable date-time ending in "Z". It applies no time-zone
        ' conversion, so the values are shown as stored.
        _successfulQueryCreatedTextEdit.Text = query.CreatedAtUtc.ToString("u")
        _successfulQueryLastUsedTextEdit.Text = query.LastUsedAtUtc.ToString("u")
        _successfulQueryUseCountTextEdit.Text = query.UseCount.ToString()
        ' A promoted query shows its example report name, or "Yes" when that name is blank; a
        ' query that is not promoted shows "No".
        _successfulQueryPromotedTextEdit.Text = If(query.IsPromotedToExampleReport, If(String.IsNullOrWhiteSpace(query.PromotedExampleReportName), "Yes", query.PromotedExampleReportName), "No")
        ' Blank parts are dropped before joining, so a provider kind with no version shows the
        ' kind alone with no trailing space.
        _successfulQueryProviderTextEdit.Text = String.Join(" ", {query.ProviderKind, query.ProviderVersion}.Where(Function(item) Not String.IsNullOrWhiteSpace(item)))
        _successfulQuerySchemaFingerprintTextEdit.Text = query.SchemaFingerprint
        _successfulQueryRequestSignatureTextEdit.Text = query.RequestSignature
        _successfulQueryOutputShapeTextEdit.Text = query.OutputShapeSignature
        _successfulQueryJoinSkeletonTextEdit.Text = query.JoinSkeletonSignature
        ' A score of zero or less shows as blank, and 0.8 shows as "0.80".
        _successfulQueryConfidenceTextEdit.Text = If(query.ConfidenceScore <= 0, "", query.ConfidenceScore.ToString("0.00"))
        ' Trim removes the trailing space left when DisabledReason is blank.
        _successfulQueryDisabledTextEdit.Text = If(query.DisabledAtUtc.HasValue, $"Disabled {query.DisabledAtUtc.Value:u} {query.DisabledReason}".Trim(), "Enabled for direct reuse")
        _successfulQueryDescriptionTextEdit.Text = query.Description
        ' ResultColumns must not be Nothing here, because String.Join throws on a null collection.
        _successfulQueryResultColumnsTextEdit.Text = String.Join(", ", query.ResultColumns)
        _successfulQueryValidationHistoryTextEdit.Text = BuildSuccessfulQueryValidationHistoryText(query)
        _successfulQuerySqlTextEdit.Text = query.Sql
        ' The toggle caption is set from the query's own disabled state before
        ' UpdateKnowledgeControls runs.
        UpdateSuccessfulQueryDisableCaptions(query)
        UpdateKnowledgeControls()
    End Sub

    Private Sub BindRepairLesson(lesson As KnowledgeRepairLesson)
        If lesson Is Nothing Then
            ClearRepairLessonViewer()
            Return
        End If

        _repairLessonKindTextEdit.Text = lesson.LessonKind
        ' Table and column are joined with a dot, so "Orders" and "CustomerId" give
        ' "Orders.CustomerId". A blank column leaves just the table name.
        _repairLessonAffectedTextEdit.Text = String.Join(".", {lesson.AffectedTable, lesson.AffectedColumn}.Where(Function(item) Not String.IsNullOrWhiteSpace(item)))
        ' N0 adds group separators to the row count, so 12345 shows as "12,345" under an English
        ' culture, and the confidence gets two decimals.
        _repairLessonEvidenceTextEdit.Text = $"evidence={lesson.EvidenceCount}; confidence={lesson.ConfidenceScore:0.00}; validation={lesson.ValidationSource}; rows={lesson.ValidationResultRowCount:N0}; lastUsed={lesson.LastUsedAtUtc:u}"
        _repairLessonSchemaFingerprintTextEdit.Text = lesson.SchemaFingerprint
        _repairLessonStateTextEdit.Text = If(lesson.DisabledAtUtc.HasValue, $"Disabled {lesson.DisabledAtUtc.Value:u} {lesson.DisabledReason}".Trim(), "Enabled for retrieval")
        _repairLessonGuidanceTextEdit.Text = lesson.Guidance
        _repairLessonIssueTextEdit.Text = lesson.ValidatorIssueSummary
        ' The failing fragment is preferred, and the full failed SQL is shown only when no
        ' fragment was recorded. The corrected text on the next line follows the same rule.
        _repairLessonFailedTextEdit.Text = If(String.IsNullOrWhiteSpace(lesson.FailedSqlFragment), lesson.FailedSql, lesson.FailedSqlFragment)
        _repairLessonCorrectedTextEdit.Text = If(String.IsNullOrWhiteSpace(lesson.CorrectedSqlFragment), lesson.CorrectedSql, lesson.CorrectedSqlFragment)
        UpdateRepairLessonDisableCaptions(lesson)
        UpdateKnowledgeControls()
    End Sub

    Private Sub BindLearningCandidate(candidate As KnowledgeLearningCandidate)
        If candidate Is Nothing Then
            ClearLearningCandidateViewer()
            Return
        End If

        _learningCandidateKindTextEdit.Text = candidate.CandidateKind
        _learningCandidateStateTextEdit.Text = candidate.State
        _learningCandidateEvidenceTextEdit.Text = $"evidence={candidate.EvidenceCount}; confidence={candidate.ConfidenceScore:0.00}; rows={candidate.ResultRowCount:N0}; observed={candidate.LastObservedAtUtc:u}"
        ' Source event, validation source and reason code are joined with " | ", skipping blanks,
        ' so a missing middle value leaves no empty slot.
        _learningCandidateSourceTextEdit.Text = String.Join(" | ", {candidate.SourceEventType, candidate.ValidationSource, candidate.ReasonCode}.Where(Function(item) Not String.IsNullOrWhiteSpace(item)))
        _learningCandidateTargetTextEdit.Text = BuildLearningCandidateTargetText(candidate)
        _learningCandidateProviderTextEdit.Text = String.Join(" ", {candidate.ProviderKind, candidate.ProviderVersion, candidate.SchemaFingerprint}.Where(Function(item) Not String.IsNullOrWhiteSpace(item)))
        ' EffectiveUserRequest is passed ahead of UserRequest to FirstLearningCandidateText.
        _learningCandidateRequestTextEdit.Text = FirstLearningCandidateText(New String() {candidate.EffectiveUserRequest, candidate.UserRequest})
        _learningCandidateIssueTextEdit.Text = candidate.IssueSummary
        _learningCandidateNotesTextEdit.Text = candidate.Notes
        _learningCandidateFailedSqlTextEdit.Text = candidate.FailedSql
        _learningCandidateCorrectedSqlTextEdit.Text = candidate.CorrectedSql
        _learningCandidateSqlTextEdit.Text = candidate.Sql
        _learningCandidateFixtureTextEdit.Text = candidate.SuggestedFixtureJson
        UpdateKnowledgeControls()
    End Sub

    Private Sub BindMemory(memory As KnowledgeUserMemory)
        If memory Is Nothing Then
            ClearMemoryEditor()
            Return
        End If

        ' The Tag holds the memory's Id. The item is registered before the combos are set to its
        ' values.
        _memoryKindCombo.Tag = memory.Id
        ConnectionKnowledgeProfilePersistence.RememberEditorItem(_memoryKindCombo, memory, Nothing)
        _memoryKindCombo.EditValue = memory.Kind
        _memoryImportanceCombo.EditValue = memory.Importance
        _memoryScopeCombo.EditValue = memory.Scope
        _memoryContentTextEdit.Text = memory.Content
        UpdateKnowledgeControls()
    End Sub

    Private Sub BindSchemaVocabulary(entry As KnowledgeSchemaVocabularyEntry)
        If entry Is Nothing Then
            ClearSchemaVocabularyEditor()
            Return
        End If

        _schemaVocabularyTermTextEdit.Tag = entry.Id
        _schemaVocabularyTermTextEdit.Text = entry.Term
        ' The editor lists one variant per line, whereas the grid uses ", ";
        ' ParseSchemaVocabularyVariants reads this line form back.
        _schemaVocabularyVariantsTextEdit.Text = String.Join(vbCrLf, If(entry.Variants, New List(Of String)))
        ' Scope and source go through the store's normalizers before reaching the combos, so
        ' stored values that differ in form map onto the combo's choices.
        _schemaVocabularyScopeCombo.EditValue = ConnectionKnowledgeStore.NormalizeSchemaVocabularyScope(entry.Scope)
        _schemaVocabularyAppliesToTextEdit.Text = entry.AppliesTo
        _schemaVocabularySourceCombo.EditValue = ConnectionKnowledgeStore.NormalizeSchemaVocabularySource(entry.Source)
        ' The score is rounded to two decimals for display and then parsed back. The remembered
        ' ConfidenceScore therefore equals what the editor shows: 0.876 becomes "0.88" and then
        ' 0.88. If parsing fails, confidence stays 0.
        _schemaVocabularyConfidenceTextEdit.Text = entry.ConfidenceScore.ToString("0.00")
        Dim confidence As Double
        Double.TryParse(_schemaVocabularyConfidenceTextEdit.Text, confidence)
        ConnectionKnowledgeProfilePersistence.RememberEditorItem(
            _schemaVocabularyTermTextEdit,
            entry,
            New Dictionary(Of String, Object) From {
                {"ConfidenceScore", confidence},
                {"Variants", ParseSchemaVocabularyVariants(_schemaVocabularyVariantsTextEdit.Text)}})
        ' These fields are set after RememberEditorItem and are not part of the extra values
        ' passed to it.
        _schemaVocabularyNotesTextEdit.Text = entry.Notes
        _schemaVocabularyMeaningTextEdit.Text = entry.Meaning
        _schemaVocabularyUnitsTextEdit.Text = entry.Units
        _schemaVocabularyRowGrainTextEdit.Text = entry.RowGrain
        _schemaVocabularyMultiplicityTextEdit.Text = entry.RelationshipMultiplicity
        _schemaVocabularyAggregationTextEdit.Text = entry.AggregationGuidance
        _schemaVocabularyEvidenceTextEdit.Text = entry.EvidenceSource
        _schemaVocabularyEnabledCheckEdit.Checked = entry.IsEnabled
        UpdateKnowledgeControls()
    End Sub

    ''' <summary>
    ''' Shows at most the 12 newest validation entries, newest first, one per line. A Nothing query,
    ''' or an empty or Nothing history, gives an empty string. Trim removes the trailing space when
    ''' IssueSummary is blank.
    ''' </summary>
    Private Shared Function BuildSuccessfulQueryValidationHistoryText(query As KnowledgeSuccessfulQuery) As String
        If query Is Nothing OrElse query.ValidationHistory Is Nothing OrElse query.ValidationHistory.Count = 0 Then Return ""
        Return String.Join(vbCrLf, query.ValidationHistory _
            .OrderByDescending(Function(item) item.ValidatedAtUtc) _
            .Take(12) _
            .Select(Function(item) $"{item.ValidatedAtUtc:u} | {item.Outcome} | {item.ValidationSource} | rows={item.ResultRowCount:N0} | provider={item.ProviderKind} | schema={item.SchemaFingerprint} | repairs={item.RepairAttemptCount} {item.IssueSummary}".Trim()))
    End Function

    ''' <summary>
    ''' Null entries in either list are ignored, and a Nothing list counts as empty. Filters sort by
    ''' name, ignoring case. Parameters sort by Order, with Order zero or below pushed last via
    ''' Integer.MaxValue, and ties broken by name. Orders 2, 0, 1 come out as 1, 2, 0.
    ''' </summary>
    Private Shared Function BuildKnowledgeParametersText(parameters As IEnumerable(Of ViewParameter), variableFilters As IEnumerable(Of VDMVariableFilter)) As String
        Dim filters = If(variableFilters, Enumerable.Empty(Of VDMVariableFilter)()) _
            .Where(Function(filter) filter IsNot Nothing) _
            .OrderBy(Function(filter) If(filter.Name, ""), StringComparer.OrdinalIgnoreCase) _
            .ToList()
        Dim filteredParameters = If(parameters, Enumerable.Empty(Of ViewParameter)()) _
            .Where(Function(parameter) parameter IsNot Nothing) _
            .OrderBy(Function(parameter) If(parameter.Order <= 0, Integer.MaxValue, parameter.Order)) _
            .ThenBy(Function(parameter) If(parameter.Name, ""), StringComparer.OrdinalIgnoreCase) _
            .ToList()
        ' With nothing to show, the result is an empty string rather than a header.
        If filteredParameters.Count = 0 AndAlso filters.Count = 0 Then Return ""
        Dim builder As New Global.System.Text.StringBuilder()
        For index As Integer = 0 To filteredParameters.Count - 1
            Dim parameter = filteredParameters(index)
            ' A blank line separates consecutive parameter blocks. The heading number is the
            ' position after sorting, not the parameter's Order value.
            If index > 0 Then builder.AppendLine()
            builder.AppendLine($"Parameter {index + 1}: {If(String.IsNullOrWhiteSpace(parameter.Name), "(unnamed)", parameter.Name)}")
            AppendParameterLine(builder, "Description", parameter.Description)
            AppendParameterLine(builder, "Type", parameter.Type)
            AppendParameterLine(builder, "Data Type", parameter.DataType)
            AppendParameterLine(builder, "Dialog Type", parameter.DialogType)
            ' Numeric and Boolean fields always print because ToString is never blank. String
            ' fields are skipped by AppendParameterLine when blank.
            AppendParameterLine(builder, "Order", parameter.Order.ToString())
            AppendParameterLine(builder, "Prompt Page", parameter.PromptPage.ToString())
            AppendParameterLine(builder, "Enabled", parameter.Enabled.ToString())
            AppendParameterLine(builder, "Required", parameter.Required.ToString())
            AppendParameterLine(builder, "Dynamic", parameter.Dynamic.ToString())
            AppendParameterLine(builder, "Variable Filter", parameter.VariableFilter.ToString())
            AppendParameterLine(builder, "Restrict List", parameter.RestrictList.ToString())
            AppendParameterLine(builder, "Reset On Search", parameter.ResetOnSearch.ToString())
            AppendParameterLine(builder, "Allow Value Edit", parameter.AllowValueEdit.ToString())
            ' Passing True lets multi-line values such as queries appear under their label instead
            ' of squeezed onto one line.
            AppendParameterLine(builder, "Default Value", parameter.DefaultValue, True)
            AppendParameterLine(builder, "Default Query Value", parameter.DefaultQueryValue, True)
            AppendParameterLine(builder, "Dynamic Default Value", parameter.DynamicDefaultValue.ToString())
            AppendParameterLine(builder, "Execute Query Default In Scheduler", parameter.UseQueryDefaultValueForScheduling.ToString())
            AppendParameterLine(builder, "Object Identifier", parameter.ObjectIdentifier)
            AppendParameterLine(builder, "Date Time Picker Type", parameter.DateTimePickerType)
            AppendParameterLine(builder, "Date Format", parameter.DateFormat)
            AppendParameterLine(builder, "Time Format", parameter.TimeFormat)
            AppendParameterLine(builder, "Enabled By Parameter", parameter.EnabledByParameter)
            AppendParameterLine(builder, "Enabled Parameter Value", parameter.ParameterValue)
            AppendParameterLine(builder, "Enabled By Query", parameter.EnabledByExpression, True)
            AppendParameterLine(builder, "Dynamic Query", parameter.DynamicQuery, True)
            AppendParameterLine(builder, "Allow Suppress SQL", parameter.AllowSuppressSQL.ToString())
            AppendParameterLine(builder, "Suppress Value", parameter.SuppressValue)
            AppendParameterLine(builder, "Suppress SQL Statement", parameter.SQLStatement, True)
            AppendParameterLine(builder, "Query Override Enabled", parameter.QueryOverride_Enabled.ToString())
            AppendParameterLine(builder, "Query Override Dynamic", parameter.QueryOverride_Dynamic.ToString())
            AppendParameterLine(builder, "Query Override Value", parameter.QueryOverride_Value, True)
            AppendParameterLine(builder, "Query Override Parameter", parameter.QueryOverride_ParameterOverride)
            AppendParameterLine(builder, "Query Override Parameter Value", parameter.QueryOverride_ParameterOverrideValue)
            AppendParameterLine(builder, "Crystal Report Name", parameter.CrystalReportName)
            ' Value list entries that are Nothing, or whose value and description are both blank,
            ' are skipped. Others print as "  - value" or "  - value: description".
            If parameter.ValueList IsNot Nothing AndAlso parameter.ValueList.Count > 0 Then
                builder.AppendLine("Value List:")
                For Each value As ParameterValue In parameter.ValueList
                    If value Is Nothing Then Continue For
                    Dim valueText = If(value.Value, "").Trim()
                    Dim descriptionText = If(value.Description, "").Trim()
                    If String.IsNullOrWhiteSpace(valueText) AndAlso String.IsNullOrWhiteSpace(descriptionText) Then Continue For
                    If String.IsNullOrWhiteSpace(descriptionText) Then
                        builder.AppendLine($"  - {valueText}")
                    Else
                        builder.AppendLine($"  - {valueText}: {descriptionText}")
                    End If
                Next
            End If
        Next
        ' The filter section is headed "Variable Filters:". When parameter text comes before it,
        ' the builder already ends in a newline, so the two AppendLine calls leave two blank lines
        ' between the sections.
        If filters.Count > 0 Then
            If builder.Length > 0 Then
                builder.AppendLine().AppendLine()
            End If
            builder.AppendLine("Variable Filters:")
            For index As Integer = 0 To filters.Count - 1
                Dim filter = filters(index)
                If index > 0 Then builder.AppendLine()
                builder.AppendLine($"Variable Filter {index + 1}: {If(String.IsNullOrWhiteSpace(filter.Name), "(unnamed)", filter.Name)}")
                AppendParameterLine(builder, "Statement", filter.Statement, True)
            Next
        End If
        ' The final Trim drops the newline left by the last AppendLine.
        Return builder.ToString().Trim()
    End Function

    ''' <summary>
    ''' A Nothing builder or a blank value adds nothing. Values are trimmed first. Only when
    ''' allowMultiline is True and the value contains CR or LF does it go on its own lines below the
    ''' label; otherwise it prints as "label: value", even if it contains line breaks.
    ''' </summary>
    Private Shared Sub AppendParameterLine(builder As System.Text.StringBuilder, label As String, value As String, Optional allowMultiline As Boolean = False)
        If builder Is Nothing OrElse String.IsNullOrWhiteSpace(value) Then
            Return
        End If

        Dim normalizedValue = value.Trim()
        If allowMultiline AndAlso (normalizedValue.Contains(vbCr) OrElse normalizedValue.Contains(vbLf)) Then
            builder.AppendLine($"{label}:")
            builder.AppendLine(normalizedValue)
            Return
        End If

        builder.AppendLine($"{label}: {normalizedValue}")
    End Sub

    ''' <summary>
    ''' The caption names the action the toggle would take: a disabled query offers "Enable Query",
    ''' and an enabled query or Nothing offers "Disable Query". The button and the ribbon item are
    ''' kept in step.
    ''' </summary>
    Private Sub UpdateSuccessfulQueryDisableCaptions(query As KnowledgeSuccessfulQuery)
        Dim caption = If(query IsNot Nothing AndAlso query.DisabledAtUtc.HasValue, "Enable Query", "Disable Query")
        _toggleSuccessfulQueryDisabledButton.Text = caption
        _toggleSuccessfulQueryDisabledBarButton.Caption = caption
    End Sub

    ''' <summary>
    ''' Same caption rule as for queries, applied to repair lessons and their two toggle controls.
    ''' </summary>
    Private Sub UpdateRepairLessonDisableCaptions(lesson As KnowledgeRepairLesson)
        Dim caption = If(lesson IsNot Nothing AndAlso lesson.DisabledAtUtc.HasValue, "Enable Lesson", "Disable Lesson")
        _toggleRepairLessonDisabledButton.Text = caption
        _toggleRepairLessonDisabledBarButton.Caption = caption
    End Sub

    ''' <summary>
    ''' The remembered item is cleared first, together with the Id in the Tag. The fields are then
    ''' reset to defaults: blank tables and columns, "INNER JOIN", enabled and not preferred.
    ''' </summary>
    Private Sub ClearJoinRuleEditor()
        ConnectionKnowledgeProfilePersistence.RememberEditorItem(_joinRuleFromTableTextEdit, Nothing, Nothing)
        _joinRuleFromTableTextEdit.Tag = Nothing
        SetComboEditValue(_joinRuleFromTableTextEdit, "")
        UpdateJoinRuleColumnOptions(_joinRuleFromTableTextEdit, _joinRuleFromColumnTextEdit, "")
        _joinRuleTypeCombo.EditValue = "INNER JOIN"
        SetComboEditValue(_joinRuleToTableTextEdit, "")
        UpdateJoinRuleColumnOptions(_joinRuleToTableTextEdit, _joinRuleToColumnTextEdit, "")
        _joinRuleAppliesWhenTextEdit.Text = ""
        _joinRuleNotesTextEdit.Text = ""
        _joinRuleEnabledCheckEdit.Checked = True
        _joinRulePreferredCheckEdit.Checked = False
        UpdateKnowledgeControls()
    End Sub

End Class
