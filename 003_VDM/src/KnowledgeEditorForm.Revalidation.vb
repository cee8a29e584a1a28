' Runs two knowledge-maintenance actions that work from the last knowledge health report:
' revalidating stale Successful Queries and quarantining invalid Join Rules. Each action filters
' the report's applicable issues by Area and ActionKind, building the report first if none exists,
' and asks for confirmation. It then reloads the profile from _store, changes it, saves it with
' SaveProfile(profile, True) and refreshes health. Revalidation keeps
' _knowledgeRevalidationCancellation set for the whole batch, and a Finally block disposes and
' clears it before any results are shown.
Option Compare Text

Imports System.Threading
Imports DevExpress.XtraEditors
Imports PELLANIA.Infrastructure

Partial Public Class KnowledgeEditorForm
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private Async Function RevalidateStaleSuccessfulQueriesAsync(selectedOnly As Boolean) As Task
        ' A non-null token source means a batch is already running. Returning here stops a second
        ' batch from starting, since DoEvents in the progress callback lets UI events run in the
        ' middle of a batch.
        If _knowledgeRevalidationCancellation IsNot Nothing Then Return
        If _lastKnowledgeHealthReport Is Nothing Then
            RefreshKnowledgeHealth()
        End If
        Dim staleIssues = If(_lastKnowledgeHealthReport?.Issues, New List(Of ReportBuilderKnowledgeHealthIssue)()).
            Where(Function(issue) issue IsNot Nothing AndAlso issue.CanApply AndAlso
                      String.Equals(issue.Area, "Successful Queries", StringComparison.OrdinalIgnoreCase) AndAlso
                      String.Equals(issue.ActionKind, "revalidate", StringComparison.OrdinalIgnoreCase)).
            ToList()
        If selectedOnly Then
            ' With selectedOnly, the list narrows to the issue whose ItemId matches the focused
            ' grid row, compared case-insensitively.
            Dim selectedItemId = Convert.ToString(_knowledgeHealthIssueView.GetFocusedRowCellValue("ItemId"))
            staleIssues = staleIssues.Where(Function(issue) String.Equals(issue.ItemId, selectedItemId, StringComparison.OrdinalIgnoreCase)).ToList()
        End If
        If staleIssues.Count = 0 Then
            ShowBusySafeMessage(If(selectedOnly, "Select a stale Successful Query issue first.", "There are no stale Successful Queries to revalidate."))
            Return
        End If
        If XtraMessageBox.Show(Me,
                               String.Format("Revalidate {0:N0} stale Successful Quer{1}?", staleIssues.Count, If(staleIssues.Count = 1, "y", "ies")) &
                               Environment.NewLine & Environment.NewLine &
                               "This performs provider-aware SQL safety and result-shape validation only. It does not load full report results or change historical use and row counts.",
                               "Revalidate Knowledge", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return
        End If

        ' The token source is created before UpdateKnowledgeControls so the controls can reflect a
        ' running batch.
        _knowledgeRevalidationCancellation = New CancellationTokenSource()
        UpdateKnowledgeControls()
        Dim messages As New List(Of String)()
        Try
            Dim profile = _store.LoadProfile()
            Dim catalog = _store.LoadSchemaCatalog(profile.SchemaDiscoveryQuery)
            Dim schemaFingerprint = If(catalog?.SchemaFingerprint, "").Trim()
            ' A blank fingerprint aborts the batch. Return inside Try still runs Finally, so the
            ' token is released and health is refreshed, and messages stays empty so no results
            ' box appears.
            If String.IsNullOrWhiteSpace(schemaFingerprint) Then
                ShowError("Refresh Schema before revalidating saved queries.")
                Return
            End If
            ' The set removes duplicate ItemIds and matches them case-insensitively, like the
            ' issue filters above.
            Dim itemIds = New HashSet(Of String)(staleIssues.Select(Function(issue) issue.ItemId), StringComparer.OrdinalIgnoreCase)
            ' Yield hands control back to the caller before the synchronous Revalidate call. On
            ' the UI thread the continuation resumes there, so progress repaints only through
            ' DoEvents.
            Await Task.Yield()
            Dim result = New ConnectionKnowledgeRevalidationService().Revalidate(
                profile, itemIds, _connectionName, schemaFingerprint, New ReportBuilderKnowledgeCompatibilityValidator(),
                _knowledgeRevalidationCancellation.Token,
                Sub(current, total, query)
                    Dim displayText = FirstLearningCandidateText({query.Description, query.UserRequest, query.Id})
                    _knowledgeHealthStatusLabel.Text = String.Format("Revalidating {0:N0} of {1:N0}: {2}", current, total, displayText)
                    Application.DoEvents()
                End Sub)
            For Each item In result.Items
                ' Any Disposition other than "passed" or "quarantined" is reported as UNCHANGED,
                ' together with its explanation.
                Select Case item.Disposition
                    Case "passed"
                        messages.Add(String.Format("PASS: {0}", item.DisplayName))
                    Case "quarantined"
                        messages.Add(String.Format("QUARANTINED: {0} - {1}", item.DisplayName, item.Explanation))
                    Case Else
                        messages.Add(String.Format("UNCHANGED: {0} - {1}", item.DisplayName, item.Explanation))
                End Select
            Next
            If result.Cancelled Then
                messages.Add("Batch cancelled; unprocessed queries were left unchanged.")
            End If
            ' The profile is saved only when the service reports a change. It is then reloaded
            ' from the store, so _profile and the list copied from it reflect what was persisted.
            If result.Changed Then
                _store.SaveProfile(profile, True)
                _profile = _store.LoadProfile()
                _successfulQueries = _profile.SuccessfulQueries.Select(Function(query) query).ToList()
                RenderSuccessfulQueries()
            End If
        Finally
            ' These steps also run after an exception or an early return. The results box appears
            ' only after the controls have been updated.
            _knowledgeRevalidationCancellation.Dispose()
            _knowledgeRevalidationCancellation = Nothing
            RefreshKnowledgeHealth()
            UpdateKnowledgeControls()
        End Try
        If messages.Count > 0 Then
            XtraMessageBox.Show(Me, String.Join(Environment.NewLine, messages), "Knowledge Revalidation Results", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Function

    ''' <summary>
    ''' Marks join rules named by applicable "quarantine" issues as quarantined, in place on a
    ''' freshly loaded profile.
    ''' </summary>
    Private Async Function QuarantineInvalidJoinRulesAsync() As Task
        If _lastKnowledgeHealthReport Is Nothing Then
            RefreshKnowledgeHealth()
        End If
        Dim invalidIssues = If(_lastKnowledgeHealthReport?.Issues, New List(Of ReportBuilderKnowledgeHealthIssue)()).
            Where(Function(issue) issue IsNot Nothing AndAlso issue.CanApply AndAlso
                      String.Equals(issue.Area, "Join Rules", StringComparison.OrdinalIgnoreCase) AndAlso
                      String.Equals(issue.ActionKind, "quarantine", StringComparison.OrdinalIgnoreCase)).
            ToList()
        If invalidIssues.Count = 0 Then
            ShowBusySafeMessage("There are no active invalid join rules to quarantine.")
            Return
        End If
        If XtraMessageBox.Show(Me,
                               String.Format("Quarantine {0:N0} invalid join rule{1}?", invalidIssues.Count, If(invalidIssues.Count = 1, "", "s")) &
                               Environment.NewLine & Environment.NewLine &
                               "The rules will be disabled and excluded from retrieval. They will remain stored with the reason, timestamp, and current schema fingerprint.",
                               "Quarantine Invalid Join Rules", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then
            Return
        End If

        Dim profile = _store.LoadProfile()
        Dim catalog = _store.LoadSchemaCatalog(profile.SchemaDiscoveryQuery)
        ' Unlike revalidation, a blank fingerprint does not stop quarantine; whatever value is
        ' found is recorded as it stands.
        Dim schemaFingerprint = If(catalog?.SchemaFingerprint, "")
        ' Grouping before ToDictionary keeps one issue per ItemId, so duplicate issues for the
        ' same rule do not throw. The first issue's ActionText becomes the rule's reason.
        Dim issuesById = invalidIssues.
            GroupBy(Function(issue) issue.ItemId, StringComparer.OrdinalIgnoreCase).
            ToDictionary(Function(issueGroup) issueGroup.Key, Function(issueGroup) issueGroup.First(), StringComparer.OrdinalIgnoreCase)
        Dim quarantinedCount = 0
        For Each rule In profile.JoinRules
            ' Rules with a null or blank Id cannot be matched to an issue and are skipped.
            If rule IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(rule.Id) Then
                Dim issue As ReportBuilderKnowledgeHealthIssue = Nothing
                If issuesById.TryGetValue(rule.Id, issue) Then
                    ' Clearing both flags takes the rule out of active and preferred use, while
                    ' the rule itself stays stored.
                    rule.IsEnabled = False
                    rule.IsPreferred = False
                    rule.QuarantinedAtUtc = DateTime.UtcNow
                    rule.QuarantineReason = If(issue.ActionText, "").Trim()
                    rule.QuarantineSchemaFingerprint = schemaFingerprint
                    quarantinedCount += 1
                End If
            End If
        Next
        ' No matches means the report no longer matches the stored profile, so health is rebuilt
        ' and nothing is saved.
        If quarantinedCount = 0 Then
            ShowBusySafeMessage("The invalid join rules are no longer present in the knowledge profile.")
            RefreshKnowledgeHealth()
            Return
        End If
        _store.SaveProfile(profile, True)
        ' The form reloads its knowledge state from the saved profile before health is recomputed,
        ' so the cleared warnings show up.
        LoadKnowledgeProfile()
        RefreshKnowledgeHealth()
        ShowBusySafeMessage(String.Format("Quarantined {0:N0} invalid join rule{1}. The active Health warnings were cleared.", quarantinedCount, If(quarantinedCount = 1, "", "s")))
        ' The method has no other awaits; this line keeps the Task-returning signature without a
        ' compiler warning.
        Await Task.CompletedTask
    End Function

End Class
