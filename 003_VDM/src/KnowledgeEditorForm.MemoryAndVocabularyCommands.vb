' Handles the refresh and delete commands for user memories, the refresh, save and delete commands
' for schema vocabulary, and the background reload of the table and column catalog used by join
' rules. Each edit changes the form's working list and persists it through SaveScalarKnowledge. It
' then rebuilds the working list from _profile, renders the grid and rebinds the editor, so the
' screen shows what was saved. Refresh commands load the profile from _store and pass
' AcceptRefreshedFields only the field name they cover. The Async functions await nothing but a
' completed task.
Imports DevExpress.XtraEditors
Imports System.Threading.Tasks
Imports DevExpress.Data.Filtering
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.BandedGrid
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraVerticalGrid


Partial Public Class KnowledgeEditorForm
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm


    ''' <summary>
    ''' The list is rebuilt from the freshly loaded profile, and RenderMemories gets Nothing, so no
    ''' particular memory is asked to stay selected.
    ''' </summary>
    Private Async Function RefreshMemoriesAsync() As Task
        Dim refreshedProfile As ConnectionKnowledgeProfile = _store.LoadProfile()
        ConnectionKnowledgeProfilePersistence.AcceptRefreshedFields(_profile, refreshedProfile, New String() {"UserMemories"})
        _userMemories = LoadAllMemories(refreshedProfile)
        RenderMemories(Nothing)
        BindSelectedMemory()
        Await Task.CompletedTask
    End Function


    Private Async Function DeleteMemoryAsync() As Task
        Dim selectedMemory As KnowledgeUserMemory = GetSelectedMemory()
        If selectedMemory Is Nothing Then
            ShowError("Select a memory to delete.")
            Return
        End If

        ' Only memories whose scope is "user", in any case, are also removed from
        ' BridgitUserMemoryStore; other scopes leave only the working list.
        If String.Equals(selectedMemory.Scope, "user", StringComparison.OrdinalIgnoreCase) Then
            BridgitUserMemoryStore.RemoveMemory(selectedMemory.Id)
        End If

        ' Matching is by Id ignoring case, so every entry with that Id is removed, not just the
        ' selected object.
        _userMemories.RemoveAll(Function(item As KnowledgeUserMemory) String.Equals(item.Id, selectedMemory.Id, StringComparison.OrdinalIgnoreCase))
        SaveScalarKnowledge(False, True, True)
        ' The list is reloaded from _profile after the save so it reflects the saved state rather
        ' than the edited list.
        _userMemories = LoadAllMemories(_profile)
        RenderMemories(Nothing)
        BindSelectedMemory()
        Await Task.CompletedTask
    End Function


    Private Async Function SaveSchemaVocabularyAsync() As Task
        Dim entry As KnowledgeSchemaVocabularyEntry = ReadSchemaVocabularyFromEditor()
        If String.IsNullOrWhiteSpace(entry.Term) Then
            ShowError("Schema vocabulary term is required.")
            Return
        End If

        ' The entry returned by the upsert supplies the Id used below to reselect the row and bind
        ' the matching entry from the rebuilt list.
        Dim savedEntry As KnowledgeSchemaVocabularyEntry = ConnectionKnowledgeStore.UpsertSchemaVocabularyEntry(_schemaVocabulary, entry)
        SaveScalarKnowledge(False, True, True)
        _schemaVocabulary = _profile.SchemaVocabulary.Select(Function(item) ConnectionKnowledgeStore.CloneSchemaVocabularyEntry(item)).ToList()
        RenderSchemaVocabulary(savedEntry.Id)
        BindSchemaVocabulary(_schemaVocabulary.FirstOrDefault(Function(item) item IsNot Nothing AndAlso String.Equals(item.Id, savedEntry.Id, StringComparison.OrdinalIgnoreCase)))
        Await Task.CompletedTask
    End Function


    Private Async Function RefreshSchemaVocabularyAsync() As Task
        Dim refreshedProfile As ConnectionKnowledgeProfile = _store.LoadProfile()
        ConnectionKnowledgeProfilePersistence.AcceptRefreshedFields(_profile, refreshedProfile, New String() {"SchemaVocabulary"})
        _schemaVocabulary = refreshedProfile.SchemaVocabulary.Select(Function(entry) ConnectionKnowledgeStore.CloneSchemaVocabularyEntry(entry)).ToList()
        RenderSchemaVocabulary(Nothing)
        BindSelectedSchemaVocabulary()
        Await Task.CompletedTask
    End Function


    Private Async Function DeleteSchemaVocabularyAsync() As Task
        Dim selectedEntry As KnowledgeSchemaVocabularyEntry = GetSelectedSchemaVocabulary()
        If selectedEntry Is Nothing Then
            ShowError("Select a schema vocabulary term to delete.")
            Return
        End If

        ' Deletion matches by Term ignoring case rather than by Id, so entries whose terms differ
        ' only in case are all removed.
        _schemaVocabulary.RemoveAll(Function(entry) String.Equals(entry.Term, selectedEntry.Term, StringComparison.OrdinalIgnoreCase))
        SaveScalarKnowledge(False, True, True)
        _schemaVocabulary = _profile.SchemaVocabulary.Select(Function(item) ConnectionKnowledgeStore.CloneSchemaVocabularyEntry(item)).ToList()
        RenderSchemaVocabulary(Nothing)
        BindSelectedSchemaVocabulary()
        Await Task.CompletedTask
    End Function


    ''' <summary>
    ''' This is an Async Sub, so callers cannot await it. The flag is cleared in Finally on every
    ''' path, including the early returns.
    ''' </summary>
    Private Async Sub ReloadJoinRuleSchemaCatalogAsync(ByVal sql As String)
        _isRefreshingJoinRuleSchemaCatalog = True
        Try
            Dim schemaByTable As Dictionary(Of String, List(Of String)) = Await LoadJoinRuleSchemaCatalogAsync(sql).ConfigureAwait(True)
            ' If the trimmed query text changed while loading (case-sensitive comparison), this
            ' result is dropped so it cannot overwrite the catalog for newer text.
            If Not String.Equals(sql, _schemaDiscoveryQueryTextEdit.Text.Trim(), StringComparison.Ordinal) Then Return
            _joinRuleSchemaColumnsByTable.Clear()
            ' Tables are added in case-insensitive name order, and each maps to the column list
            ' from the loaded result.
            For Each tableName As String In schemaByTable.Keys.OrderBy(Function(item) item, StringComparer.OrdinalIgnoreCase)
                _joinRuleSchemaColumnsByTable(tableName) = schemaByTable(tableName)
            Next
            ' Recording the query marks this exact text as the one the current catalog came from.
            _loadedJoinRuleSchemaQuery = sql
            ApplyJoinRuleSchemaCatalog()
        Catch
            ' A failed load for the current query still records this query as loaded and leaves an
            ' empty catalog, rather than keeping columns from an older query.
            If Not String.Equals(sql, _schemaDiscoveryQueryTextEdit.Text.Trim(), StringComparison.Ordinal) Then Return
            _loadedJoinRuleSchemaQuery = sql
            _joinRuleSchemaColumnsByTable.Clear()
            ApplyJoinRuleSchemaCatalog()
        Finally
            _isRefreshingJoinRuleSchemaCatalog = False
        End Try
    End Sub


End Class
