' Lets the Knowledge editor revalidate saved successful queries, bulk-quarantine what the
' maintenance audit flags, and run one health issue's action on its item. RevalidateQuery is the
' shared step: it runs the type validation service on a query's SQL and writes the result back
' onto that query. FindJoinRule and FindSuccessfulQuery resolve an issue's ItemId against the
' profile's lists. The schema catalog's fingerprint, loaded fresh per call, is the yardstick for
' staleness. Each action changes the profile in memory and persists it with store.SaveProfile.
Imports System.Net.Http

''' <summary>
''' The Knowledge editor's health actions. Saved SQL is checked against the stored schema catalog
''' by the type validation service, so no model call is made: the HTTP client and user are taken
''' for the editor's calling convention only. Every change is saved to the store at the end.
''' </summary>
Partial Friend NotInheritable Class ReportBuilderKnowledgeHealthService

    ''' <summary>
    ''' selectedOnly limits the run to the queries the health report flags for revalidation (a
    ''' missing or different schema fingerprint); otherwise every query is taken. Disabled queries
    ''' are skipped. A query that passes gets the current fingerprint; one that fails is disabled.
    ''' </summary>
    Friend Async Function RevalidateSuccessfulQueriesAsync(store As ConnectionKnowledgeStore,
                                                           profile As ConnectionKnowledgeProfile,
                                                           connectionName As String,
                                                           selectedOnly As Boolean,
                                                           client As HttpClient,
                                                           sendUser As Object) As Task(Of ReportBuilderKnowledgeHealthRevalidationSummary)
        Dim summary As New ReportBuilderKnowledgeHealthRevalidationSummary()
        ' A null store or missing query list returns an all-zero summary before the catalog is
        ' loaded.
        If store Is Nothing OrElse profile?.SuccessfulQueries Is Nothing Then Return summary
        ' Empty when there is no discovery query or no catalog fingerprint; IsStale is then false
        ' for every query, so selectedOnly keeps only the disabled ones.
        Dim fingerprint = CurrentSchemaFingerprint(store, profile)
        Dim queries = profile.SuccessfulQueries.Where(Function(query) query IsNot Nothing).ToList()
        ' The filter keeps disabled queries as well, and the loop counts them as skipped. Example:
        ' one disabled, one stale and one current query leave two in the list, giving one skipped
        ' and one checked.
        If selectedOnly Then queries = queries.Where(Function(query) query.DisabledAtUtc.HasValue OrElse IsStale(query.SchemaFingerprint, fingerprint)).ToList()

        ' Tracks whether RevalidateQuery wrote to any query; a Skipped outcome writes nothing, so
        ' a run of only skips saves nothing.
        Dim changed = False
        For Each query In queries
            ' Disabled queries are only counted, never validated, so this run never re-enables
            ' one.
            If query.DisabledAtUtc.HasValue Then
                summary.SkippedDisabledCount += 1
                If IsStale(query.SchemaFingerprint, fingerprint) Then summary.DisabledModelStaleCount += 1
                Continue For
            End If
            summary.CheckedQueryCount += 1
            ' Task.Run moves the synchronous validation off the caller's thread;
            ' ConfigureAwait(False) lets the loop and the save continue on a pool thread.
            Dim outcome = Await Task.Run(Function() RevalidateQuery(query, connectionName, fingerprint)).ConfigureAwait(False)
            If outcome = ReportBuilderTypeValidationOutcome.Passed Then summary.ValidCount += 1
            If outcome = ReportBuilderTypeValidationOutcome.Failed Then summary.DisabledModelInvalidCount += 1
            changed = changed OrElse outcome <> ReportBuilderTypeValidationOutcome.Skipped
        Next
        ' One save after the loop covers every query that was stamped or disabled.
        If changed Then store.SaveProfile(profile, True)
        Return summary
    End Function

    ''' <summary>
    ''' Applies the maintenance audit's quarantine suggestions: definitive ones are quarantined at
    ''' once (a join rule is disabled and loses preferred status, a query is disabled), the others
    ''' stay in Review as health issues. Items already disabled count as already in Review.
    ''' </summary>
    Friend Function QuarantineAllInvalidAsync(store As ConnectionKnowledgeStore,
                                              profile As ConnectionKnowledgeProfile,
                                              connectionName As String,
                                              client As HttpClient,
                                              sendUser As Object) As Task(Of ReportBuilderKnowledgeQuarantineSummary)
        Dim summary As New ReportBuilderKnowledgeQuarantineSummary()
        ' The function is not Async: everything runs synchronously on the caller's thread and a
        ' completed task is returned.
        If store Is Nothing OrElse profile Is Nothing Then Return Task.FromResult(summary)
        Dim catalog = If(String.IsNullOrWhiteSpace(profile.SchemaDiscoveryQuery), Nothing, store.LoadSchemaCatalog(profile.SchemaDiscoveryQuery))
        Dim audit = New ConnectionKnowledgeMaintenanceService().Maintain(profile, catalog, KnowledgeMaintenanceMode.AuditOnly)
        ' Empty when no catalog is loaded; the quarantined join rule then records an empty
        ' fingerprint.
        Dim fingerprint = If(catalog?.SchemaFingerprint, "")

        ' Only issues whose SuggestedAction is quarantine, in any letter case, are considered.
        For Each issue In audit.Issues.Where(Function(item) item IsNot Nothing AndAlso String.Equals(item.SuggestedAction, "quarantine", StringComparison.OrdinalIgnoreCase))
            ' The same ItemId is looked up in both lists; if both match, the join rule branch
            ' below wins.
            Dim joinRule = FindJoinRule(profile, issue.ItemId)
            Dim query = FindSuccessfulQuery(profile, issue.ItemId)
            Dim alreadyOut = (joinRule IsNot Nothing AndAlso (Not joinRule.IsEnabled OrElse joinRule.QuarantinedAtUtc.HasValue)) OrElse
                             (query IsNot Nothing AndAlso query.DisabledAtUtc.HasValue)
            If alreadyOut Then
                summary.AlreadyReviewCount += 1
            ElseIf Not issue.IsDefinitive Then
                summary.MovedToReviewCount += 1
            ElseIf joinRule IsNot Nothing Then
                ConnectionKnowledgeMaintenanceService.QuarantineJoinRule(joinRule, issue.Detail, fingerprint)
                summary.JoinRuleQuarantinedCount += 1
            ElseIf query IsNot Nothing Then
                query.DisabledAtUtc = Date.UtcNow
                query.DisabledReason = If(issue.Detail, "").Trim()
                summary.QuarantinedCount += 1
            End If
        Next
        ' Only actual quarantines change the profile; the Review counts alone do not trigger a
        ' save.
        If summary.QuarantinedCount + summary.JoinRuleQuarantinedCount > 0 Then store.SaveProfile(profile, True)
        Return Task.FromResult(summary)
    End Function

    ''' <summary>
    ''' Runs the issue's action (quarantine, restore or revalidate) on its item. Any other action,
    ''' or an issue that cannot be applied, asks the editor to open the item instead.
    ''' </summary>
    Friend Async Function ApplySelectedActionAsync(store As ConnectionKnowledgeStore,
                                                   profile As ConnectionKnowledgeProfile,
                                                   connectionName As String,
                                                   issue As ReportBuilderKnowledgeHealthIssue,
                                                   client As HttpClient,
                                                   sendUser As Object) As Task(Of ReportBuilderKnowledgeSelectionResult)
        If issue Is Nothing Then Return New ReportBuilderKnowledgeSelectionResult With {.Message = "Select a Knowledge Health issue first."}
        ' A null action becomes empty, and trimming plus lower-casing lets " Restore " match
        ' "restore".
        Dim action = If(issue.ActionKind, "").Trim().ToLowerInvariant()
        If store Is Nothing OrElse profile Is Nothing OrElse Not issue.CanApply OrElse
           (action <> "quarantine" AndAlso action <> "restore" AndAlso action <> "revalidate") Then
            Return New ReportBuilderKnowledgeSelectionResult With {.ShouldOpenItem = True, .Message = $"Opened {issue.ItemName}."}
        End If

        ' The catalog is needed here, not just its fingerprint, because restoring a join rule
        ' checks it against the catalog.
        Dim catalog = If(String.IsNullOrWhiteSpace(profile.SchemaDiscoveryQuery), Nothing, store.LoadSchemaCatalog(profile.SchemaDiscoveryQuery))
        Dim fingerprint = If(catalog?.SchemaFingerprint, "").Trim()
        Dim joinRule = FindJoinRule(profile, issue.ItemId)
        Dim query = FindSuccessfulQuery(profile, issue.ItemId)
        ' The item was removed from the profile after the health report was built.
        If joinRule Is Nothing AndAlso query Is Nothing Then
            Return New ReportBuilderKnowledgeSelectionResult With {.Message = $"{issue.ItemName} is no longer in the knowledge profile."}
        End If

        Dim message As String
        Select Case action
            Case "quarantine"
                If joinRule IsNot Nothing Then
                    ' The quarantine reason comes from ActionText here, whereas the bulk path uses
                    ' the audit issue's Detail.
                    ConnectionKnowledgeMaintenanceService.QuarantineJoinRule(joinRule, issue.ActionText, fingerprint)
                Else
                    query.DisabledAtUtc = Date.UtcNow
                    query.DisabledReason = If(issue.ActionText, "").Trim()
                End If
                message = $"Quarantined {issue.ItemName}."
            Case "restore"
                If joinRule IsNot Nothing Then
                    Dim reason As String = Nothing
                    ' The rule must canonicalize against the current catalog before it is
                    ' re-enabled; on failure the reason is returned and nothing is saved.
                    If Not ConnectionKnowledgeMaintenanceService.TryCanonicalizeJoinRule(joinRule, catalog, reason) Then
                        Return New ReportBuilderKnowledgeSelectionResult With {.Message = $"The current catalog does not support restoring {issue.ItemName}: {reason}"}
                    End If
                    ' Re-enabling alone is not enough: FindJoinRule-based checks also treat a set
                    ' QuarantinedAtUtc as out, so every quarantine field is cleared.
                    joinRule.IsEnabled = True
                    joinRule.QuarantinedAtUtc = Nothing
                    joinRule.QuarantineReason = ""
                    joinRule.QuarantineSchemaFingerprint = ""
                Else
                    query.DisabledAtUtc = Nothing
                    query.DisabledReason = ""
                End If
                message = $"Restored {issue.ItemName}."
            ' Only "revalidate" can reach here, since every other action returned earlier.
            Case Else
                ' Revalidation applies only to successful queries, so a join rule issue asks the
                ' editor to open it.
                If query Is Nothing Then Return New ReportBuilderKnowledgeSelectionResult With {.ShouldOpenItem = True, .Message = $"Opened {issue.ItemName}."}
                Dim outcome = Await Task.Run(Function() RevalidateQuery(query, connectionName, fingerprint)).ConfigureAwait(False)
                ' On Failed, DisabledReason has just been set by RevalidateQuery, so the message
                ' shows the fresh validation summary.
                message = If(outcome = ReportBuilderTypeValidationOutcome.Passed, $"{issue.ItemName} is valid for the current schema.",
                          If(outcome = ReportBuilderTypeValidationOutcome.Failed, $"{issue.ItemName} failed validation and was disabled: {query.DisabledReason}",
                             $"{issue.ItemName} could not be validated now; nothing was changed."))
        End Select
        ' Saved on every path reaching this point, including a skipped revalidation that changed
        ' nothing.
        store.SaveProfile(profile, True)
        Return New ReportBuilderKnowledgeSelectionResult With {.Message = message}
    End Function

    ''' <summary>
    ''' Validates one query's SQL and records the check: a pass stamps the current fingerprint, a
    ''' failure disables the query with the validation summary. Skipped changes nothing.
    ''' </summary>
    Private Shared Function RevalidateQuery(query As KnowledgeSuccessfulQuery, connectionName As String, fingerprint As String) As ReportBuilderTypeValidationOutcome
        Dim validation = New ReportBuilderTypeValidationService().Validate(connectionName, query.Sql)
        ' A missing validation result counts as Skipped and returns before validation is
        ' dereferenced.
        Dim outcome = If(validation Is Nothing, ReportBuilderTypeValidationOutcome.Skipped, validation.Outcome)
        If outcome = ReportBuilderTypeValidationOutcome.Skipped Then Return outcome
        ' The history list is created on first use so older queries without one can still record
        ' events.
        query.ValidationHistory = If(query.ValidationHistory, New List(Of KnowledgeSuccessfulQueryValidationEvent)())
        query.ValidationHistory.Add(New KnowledgeSuccessfulQueryValidationEvent With {
            .ValidationSource = "knowledge_health_revalidation",
            .ProviderKind = If(validation.ProviderKind, ""),
            .SchemaFingerprint = If(fingerprint, ""),
            .Outcome = If(outcome = ReportBuilderTypeValidationOutcome.Passed, "passed", "failed"),
            .IssueSummary = If(validation.Summary, "")})
        If outcome = ReportBuilderTypeValidationOutcome.Passed Then
            ' Stamping the current fingerprint makes IsStale false for this query until the
            ' catalog changes. A pass does not clear an existing DisabledAtUtc.
            query.SchemaFingerprint = If(fingerprint, "")
            query.ValidationSource = "knowledge_health_revalidation"
        Else
            query.DisabledAtUtc = Date.UtcNow
            ' Example: a summary of "Unknown column" gives "Model-invalid: Unknown column"; a null
            ' summary gives "Model-invalid: validation failed".
            query.DisabledReason = "Model-invalid: " & If(validation.Summary, "validation failed").Trim()
        End If
        Return outcome
    End Function

    ''' <summary>
    ''' A blank id finds nothing; a missing list is treated as empty, ids compare
    ''' case-insensitively, and the first match wins when ids repeat.
    ''' </summary>
    Private Shared Function FindJoinRule(profile As ConnectionKnowledgeProfile, id As String) As KnowledgeJoinRule
        If String.IsNullOrWhiteSpace(id) Then Return Nothing
        Return If(profile.JoinRules, New List(Of KnowledgeJoinRule)()).FirstOrDefault(Function(rule) rule IsNot Nothing AndAlso String.Equals(rule.Id, id, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Same lookup rules as FindJoinRule, over the successful queries.
    ''' </summary>
    Private Shared Function FindSuccessfulQuery(profile As ConnectionKnowledgeProfile, id As String) As KnowledgeSuccessfulQuery
        If String.IsNullOrWhiteSpace(id) Then Return Nothing
        Return If(profile.SuccessfulQueries, New List(Of KnowledgeSuccessfulQuery)()).FirstOrDefault(Function(query) query IsNot Nothing AndAlso String.Equals(query.Id, id, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' The catalog is reloaded on each call. The result is empty when there is no discovery query,
    ''' no catalog or no fingerprint, and it is trimmed for IsStale.
    ''' </summary>
    Private Shared Function CurrentSchemaFingerprint(store As ConnectionKnowledgeStore, profile As ConnectionKnowledgeProfile) As String
        If String.IsNullOrWhiteSpace(profile?.SchemaDiscoveryQuery) Then Return ""
        Return If(store.LoadSchemaCatalog(profile.SchemaDiscoveryQuery)?.SchemaFingerprint, "").Trim()
    End Function

    ''' <summary>Stale means a known current fingerprint that the item's own does not match.</summary>
    Private Shared Function IsStale(itemFingerprint As String, currentFingerprint As String) As Boolean
        ' Example: current "ABC" against item " abc " is not stale after trimming and case
        ' folding; a null item fingerprint against "ABC" is stale; an empty current fingerprint is
        ' never stale.
        Return Not String.IsNullOrWhiteSpace(currentFingerprint) AndAlso
               Not String.Equals(If(itemFingerprint, "").Trim(), currentFingerprint, StringComparison.OrdinalIgnoreCase)
    End Function

End Class
