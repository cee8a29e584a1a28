' Runs the knowledge editor's Health actions, its per-tab refresh command, and join-rule deletion
' and discovery. A Health action is chosen by the issue's action kind: revalidate and open_item
' hand off at once, while restore and quarantine edit a profile freshly loaded from the store,
' then save it and reload the editor and Health view. Join-rule commands work on the form's
' _joinRules list; after SaveScalarKnowledge they rebuild that list from _profile so the grid
' shows what was saved. The refresh command picks its work from the active tab and does nothing
' while a busy operation is running.
Option Compare Text

Imports System.Security.Cryptography
Imports System.Threading
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Grid

Partial Public Class KnowledgeEditorForm
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private Async Function RunKnowledgeHealthActionItem() As Task
        Dim issue = GetSelectedKnowledgeHealthIssue()
        If issue Is Nothing Then
            ShowBusySafeMessage("Select a Health issue with an action first.")
            Return
        End If

        ' A null ActionKind becomes an empty string, so it matches no kind and falls through to
        ' the area checks below.
        Dim actionKind = If(issue.ActionKind, "").Trim()
        If String.Equals(actionKind, "revalidate", StringComparison.OrdinalIgnoreCase) Then
            Await RevalidateKnowledgeQueriesAsync(True)
            Return
        End If

        If String.Equals(actionKind, "open_item", StringComparison.OrdinalIgnoreCase) Then
            OpenKnowledgeHealthItem(issue)
            Return
        End If

        ' Edits go to a profile read from the store, not to the form's _profile;
        ' LoadKnowledgeProfile after the save brings the form back in line.
        Dim profile = _store.LoadProfile()
        Dim changed = False
        If String.Equals(issue.Area, "Join Rules", StringComparison.OrdinalIgnoreCase) Then
            ' A rule matches by Id, or by its from/to table pair, and the first match in list
            ' order wins, so an issue without an Id can still find its rule.
            Dim rule = profile.JoinRules.FirstOrDefault(Function(candidate) _
                String.Equals(candidate.Id, issue.ItemId, StringComparison.OrdinalIgnoreCase) OrElse
                (String.Equals(candidate.FromTable, issue.FromTable, StringComparison.OrdinalIgnoreCase) AndAlso
                 String.Equals(candidate.ToTable, issue.ToTable, StringComparison.OrdinalIgnoreCase)))
            ' With no matching rule the command ends quietly, with no message and no save.
            If rule Is Nothing Then Return

            ' The catalog is used both to check a restore and to stamp a quarantine with the
            ' current schema fingerprint.
            Dim catalog = _store.LoadSchemaCatalog(profile.SchemaDiscoveryQuery)
            If String.Equals(actionKind, "restore", StringComparison.OrdinalIgnoreCase) Then
                Dim revivalFailure As String = Nothing
                ' A restore goes ahead only if the rule can be canonicalized against the current
                ' catalog; on failure the error is shown and nothing is saved.
                If Not ConnectionKnowledgeMaintenanceService.TryCanonicalizeJoinRule(rule, catalog, revivalFailure) Then
                    ShowError($"This join rule cannot be restored: {revivalFailure}")
                    Return
                End If

                ' Clearing all three quarantine fields and re-enabling undoes a quarantine, but
                ' IsPreferred stays False.
                rule.QuarantinedAtUtc = Nothing
                rule.QuarantineReason = ""
                rule.QuarantineSchemaFingerprint = ""
                rule.IsEnabled = True
                changed = True
            ElseIf String.Equals(actionKind, "quarantine", StringComparison.OrdinalIgnoreCase) Then
                rule.IsEnabled = False
                rule.IsPreferred = False
                rule.QuarantinedAtUtc = DateTime.UtcNow
                rule.QuarantineReason = issue.ActionText
                ' A missing catalog stores an empty fingerprint instead of failing.
                rule.QuarantineSchemaFingerprint = If(catalog?.SchemaFingerprint, "")
                changed = True
            End If
        ElseIf String.Equals(issue.Area, "Successful Queries", StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(actionKind, "restore", StringComparison.OrdinalIgnoreCase) Then
            Dim query = profile.SuccessfulQueries.FirstOrDefault(Function(candidate) _
                String.Equals(candidate.Id, issue.ItemId, StringComparison.OrdinalIgnoreCase))
            If query Is Nothing Then Return
            query.DisabledAtUtc = Nothing
            query.DisabledReason = ""
            changed = True
        End If

        ' Any area and kind pair not handled above, such as an unknown kind, falls back to opening
        ' the issue's item.
        If Not changed Then
            OpenKnowledgeHealthItem(issue)
            Return
        End If

        ' The order matters: save first, then reload the editor from the store, then recompute
        ' Health from the reloaded state.
        _store.SaveProfile(profile, True)
        LoadKnowledgeProfile()
        RefreshKnowledgeHealth()
        Await Task.CompletedTask
    End Function

    Private Async Function RefreshCurrentKnowledgeSectionAsync() As Task
        ' An empty caption means the active tab has no refresh; a busy count above zero blocks
        ' starting a second operation.
        If String.IsNullOrWhiteSpace(GetRefreshCurrentSectionCaption()) OrElse _busyOperationCount > 0 Then Return

        ' Under Option Compare Text, these Case labels match tab names regardless of case.
        Select Case GetActiveTopLevelTabName()
            Case "Schema Discovery"
                ' On Schema Discovery, only the Join Rules sub-tab runs join discovery; other
                ' sub-tabs start a background catalog refresh without the busy wrapper.
                If String.Equals(_schemaTabs.SelectedTabPage?.Text, "Join Rules", StringComparison.OrdinalIgnoreCase) Then
                    Await RunKnowledgeOperationAsync("Refreshing discovered join rules...", AddressOf RefreshDiscoveredJoinsAsync)
                Else
                    StartBackgroundSchemaCatalogRefresh()
                End If
            Case "Schema Vocabulary"
                Await RunKnowledgeOperationAsync("Refreshing schema vocabulary...", AddressOf RefreshSchemaVocabularyAsync)
            Case "Example Reports"
                Await RunKnowledgeOperationAsync("Refreshing example reports...", AddressOf RefreshExampleReportsAsync)
            Case "Successful Queries"
                Await RunKnowledgeOperationAsync("Refreshing successful query history...", AddressOf RefreshSuccessfulQueriesAsync)
            Case "Repair Lessons"
                Await RunKnowledgeOperationAsync("Refreshing repair lessons...", AddressOf RefreshRepairLessonsAsync)
            Case "Learning Review"
                Await RunKnowledgeOperationAsync("Refreshing learning candidates...", AddressOf RefreshLearningCandidates)
            Case "Memories"
                Await RunKnowledgeOperationAsync("Refreshing memories...", AddressOf RefreshMemoriesAsync)
            Case "Health"
                RefreshKnowledgeHealth()
        End Select
    End Function

    Private Async Function RefreshExampleReportsAsync() As Task
        Dim profile = _store.LoadProfile()
        ConnectionKnowledgeProfilePersistence.AcceptRefreshedFields(_profile, profile, "ExampleReports")
        _exampleReports = profile.ExampleReports.Select(Function(query) ConnectionKnowledgeStore.CloneExampleReport(query)).ToList()
        RenderExampleReports()
        BindSelectedExampleReport()
        Await Task.CompletedTask
    End Function

    Private Async Function DeleteJoinRuleAsync() As Task
        Dim selectedJoinRule = GetSelectedJoinRule()
        If selectedJoinRule Is Nothing Then
            ShowError("Select a join rule to delete.")
            Return
        End If

        ' Removal is by reference, so a different rule with the same values stays in the list.
        _joinRules.RemoveAll(Function(item) ReferenceEquals(item, selectedJoinRule))
        SaveScalarKnowledge(False, False, True)
        StartBackgroundRetrievalIndexRefresh("Refreshing retrieval index after removing join rule knowledge.")
        ' After the save, the list is rebuilt from _profile so the grid matches what was saved.
        _joinRules = _profile.JoinRules.Select(Function(item) ConnectionKnowledgeStore.CloneJoinRule(item)).ToList()
        RenderJoinRules()
        ClearJoinRuleEditor()
        Await Task.CompletedTask
    End Function

    Private Async Function RefreshDiscoveredJoinsAsync() As Task
        Dim discoveryQuery = _preferredJoinDiscoveryQueryTextEdit.Text.Trim()
        If String.IsNullOrWhiteSpace(discoveryQuery) Then
            ShowError("Enter Preferred Join SQL before refreshing discovered joins.")
            Return
        End If

        ' ConfigureAwait(True) resumes on the UI context, which the control updates after this
        ' call require.
        Dim discoveredRules = Await _knowledgeAutomationService _
            .DiscoverJoinRulesAsync(_connectionName, discoveryQuery, CancellationToken.None) _
            .ConfigureAwait(True)
        ' With zero rows the method stops before merging, so the profile and its stored discovery
        ' query stay unchanged.
        If discoveredRules.Count = 0 Then
            ShowError("Preferred Join SQL ran, but no recognizable join rows were returned.")
            Return
        End If

        ' The count in the message comes from the merge, not from the number of discovered rows.
        Dim stagedCount = _knowledgeAutomationService.MergeDiscoveredJoinRules(_joinRules, discoveredRules)
        _profile.PreferredJoinDiscoveryQuery = discoveryQuery
        ConnectionKnowledgeStore.MarkPreferredJoinRulesRefreshed(_profile)
        SaveScalarKnowledge(False, True, True)
        _joinRules = _profile.JoinRules.Select(Function(item) ConnectionKnowledgeStore.CloneJoinRule(item)).ToList()
        RenderJoinRules()
        BindSelectedJoinRule()
        ' A count of 1 reads "rule" and any other count, such as 3, reads "rules".
        ShowBusySafeMessage($"Refreshed {stagedCount} discovered join rule{If(stagedCount = 1, "", "s")}.")
    End Function

End Class
