''' <summary>
''' Builds a health report for one connection's knowledge profile: it tallies the profile's
''' contents, records whether schema-catalog and retrieval-index data exist, and adds issues for
''' missing pieces and stale or disabled items. BuildReport loads the profile, catalog and retrieval
''' index itself from a ConnectionKnowledgeStore. BuildReportForProfile takes those facts from the
''' caller and does not run the maintenance audit. Both paths call PopulateReportCounts, then
''' AddCommonHealthIssues, which in turn runs the per-item successful-query and repair-lesson
''' passes. Every issue goes through AddIssue, which trims its fields and fills defaults, so Issues
''' keeps the order in which the passes run.
''' </summary>
Friend NotInheritable Class ReportBuilderKnowledgeHealthService

    Friend Function BuildReportForProfile(connectionName As String,
                                          profile As ConnectionKnowledgeProfile,
                                          hasStoredSchemaCatalog As Boolean,
                                          hasRetrievalIndex As Boolean,
                                          retrievalEntryCount As Integer,
                                          missingEmbeddingCount As Integer,
                                          staleEmbeddingCount As Integer,
                                          currentSchemaFingerprint As String) As ReportBuilderKnowledgeHealthReport
        ' The connection name is trimmed, and a null name becomes an empty string; this happens
        ' before the profile check, so even a failed report carries the name.
        Dim report As New ReportBuilderKnowledgeHealthReport With {
            .ConnectionName = (If(connectionName, "")).Trim()
        }
        ' A null profile leaves every count at its default and records both a warning message and
        ' an error-severity issue before returning.
        If profile Is Nothing Then
            report.WarningMessages.Add("Knowledge profile could not be loaded.")
            AddIssue(report, "error", "Profile", "", "Knowledge profile", "missing_profile", "Create or reload the knowledge profile.", Nothing, "", "open_item", False)
            Return report
        End If

        PopulateReportCounts(report, profile)
        report.HasDiscoverySql = Not String.IsNullOrWhiteSpace(profile.SchemaDiscoveryQuery)
        report.HasStoredSchemaCatalog = hasStoredSchemaCatalog
        report.HasRetrievalIndex = hasRetrievalIndex
        ' Caller-supplied counts are clamped at zero, so a passed -3 is reported as 0.
        report.RetrievalEntryCount = Math.Max(0, retrievalEntryCount)
        report.MissingEmbeddingCount = Math.Max(0, missingEmbeddingCount)
        report.StaleEmbeddingCount = Math.Max(0, staleEmbeddingCount)
        ' The fingerprint is passed untrimmed here because this CountStaleSuccessfulQueries
        ' overload trims it and treats blank as "no catalog", returning 0.
        report.StaleSuccessfulQueryCount = CountStaleSuccessfulQueries(profile, currentSchemaFingerprint)
        ' This path ends after the common issues; AddMaintenanceIssues runs only in BuildReport.
        AddCommonHealthIssues(report, profile, (If(currentSchemaFingerprint, "")).Trim())
        Return report
    End Function

    Public Function BuildReport(connectionName As String) As ReportBuilderKnowledgeHealthReport
        Dim report As New ReportBuilderKnowledgeHealthReport With {
            .ConnectionName = (If(connectionName, "")).Trim()
        }
        ' The store is built from the untrimmed connection name, not from report.ConnectionName.
        Dim store As New ConnectionKnowledgeStore(connectionName)
        Dim profile As ConnectionKnowledgeProfile = store.LoadProfile()
        ' Unlike BuildReportForProfile, a missing profile here adds only the warning message and
        ' no Issues entry.
        If profile Is Nothing Then
            report.WarningMessages.Add("Knowledge profile could not be loaded.")
            Return report
        End If

        PopulateReportCounts(report, profile)
        report.HasDiscoverySql = Not String.IsNullOrWhiteSpace(profile.SchemaDiscoveryQuery)
        Dim catalog As ReportBuilderSchemaCatalog = Nothing
        ' The catalog is loaded only when discovery SQL exists; otherwise HasStoredSchemaCatalog
        ' keeps its default and AddMaintenanceIssues later receives a Nothing catalog.
        If report.HasDiscoverySql Then
            catalog = store.LoadSchemaCatalog(profile.SchemaDiscoveryQuery)
            report.HasStoredSchemaCatalog = catalog IsNot Nothing AndAlso
                                            catalog.Tables IsNot Nothing AndAlso
                                            catalog.Tables.Count > 0
        End If

        Dim index As KnowledgeRetrievalIndex = store.LoadRetrievalIndex(Nothing)
        ' An index counts as present only when it has at least one entry; with an empty index the
        ' three counts keep their defaults.
        report.HasRetrievalIndex = index IsNot Nothing AndAlso index.Entries IsNot Nothing AndAlso index.Entries.Count > 0
        If report.HasRetrievalIndex Then
            report.RetrievalEntryCount = index.Entries.Count
            ' Null entries are skipped; an entry counts as missing when its embedding is null or
            ' has no elements.
            report.MissingEmbeddingCount = index.Entries.AsEnumerable().Count(Function(entry) entry IsNot Nothing AndAlso (entry.Embedding Is Nothing OrElse entry.Embedding.Count = 0))
            ' An entry counts as stale only when it has a non-empty embedding whose
            ' EmbeddingSourceSignature differs ordinally (case-sensitive) from SourceSignature;
            ' null signatures compare as empty strings, so two nulls match. No entry counts as
            ' both missing and stale.
            report.StaleEmbeddingCount = index.Entries.AsEnumerable().Count(Function(entry) entry IsNot Nothing AndAlso
                                                                      entry.Embedding IsNot Nothing AndAlso
                                                                      entry.Embedding.Count > 0 AndAlso
                                                                      Not String.Equals(If(entry.EmbeddingSourceSignature, ""), If(entry.SourceSignature, ""), StringComparison.Ordinal))
        End If

        ' This counter loads the catalog again from the store and returns 0 when
        ' HasStoredSchemaCatalog is False.
        report.StaleSuccessfulQueryCount = CountStaleSuccessfulQueries(profile, report.HasStoredSchemaCatalog, store)
        Dim currentFingerprint As String = ""
        ' A failing catalog load is swallowed and yields an empty fingerprint, which turns off the
        ' fingerprint comparison in AddSuccessfulQueryIssues.
        Try
            currentFingerprint = (If(store.LoadSchemaCatalog(profile.SchemaDiscoveryQuery)?.SchemaFingerprint, "")).Trim()
        Catch
            currentFingerprint = ""
        End Try
        AddCommonHealthIssues(report, profile, currentFingerprint)
        ' Maintenance-audit issues are appended after the common issues, so they come last in
        ' report.Issues.
        AddMaintenanceIssues(report, profile, catalog)
        Return report
    End Function

    Private Shared Sub PopulateReportCounts(report As ReportBuilderKnowledgeHealthReport, profile As ConnectionKnowledgeProfile)
        If report Is Nothing OrElse profile Is Nothing Then Exit Sub

        ' A null list counts as zero, but null items inside a list still count toward these
        ' totals.
        report.ExampleReportCount = (If(profile.ExampleReports, New List(Of KnowledgeExampleReport)())).Count
        report.SuccessfulQueryCount = (If(profile.SuccessfulQueries, New List(Of KnowledgeSuccessfulQuery)())).Count
        ' Only non-null queries with a DisabledAtUtc value count as disabled; the same rule
        ' applies to repair lessons below.
        report.DisabledSuccessfulQueryCount = If(profile.SuccessfulQueries, New List(Of KnowledgeSuccessfulQuery)()).AsEnumerable().Count(
            Function(item) item IsNot Nothing AndAlso item.DisabledAtUtc.HasValue)
        report.JoinRuleCount = (If(profile.JoinRules, New List(Of KnowledgeJoinRule)())).Count
        report.RepairLessonCount = (If(profile.RepairLessons, New List(Of KnowledgeRepairLesson)())).Count
        report.DisabledRepairLessonCount = If(profile.RepairLessons, New List(Of KnowledgeRepairLesson)()).AsEnumerable().Count(
            Function(item) item IsNot Nothing AndAlso item.DisabledAtUtc.HasValue)
        report.MemoryCount = (If(profile.UserMemories, New List(Of KnowledgeUserMemory)())).Count
        report.SchemaVocabularyCount = (If(profile.SchemaVocabulary, New List(Of KnowledgeSchemaVocabularyEntry)())).Count
    End Sub

    Private Shared Sub AddCommonHealthIssues(report As ReportBuilderKnowledgeHealthReport, profile As ConnectionKnowledgeProfile, currentSchemaFingerprint As String)
        If report Is Nothing OrElse profile Is Nothing Then Exit Sub

        ' Missing discovery SQL takes precedence, so the missing-catalog warning appears only when
        ' SQL is present; each branch adds both a WarningMessages line and a matching Issues
        ' entry.
        If Not report.HasDiscoverySql Then
            report.WarningMessages.Add("Discovery SQL is missing.")
            AddIssue(report, "warning", "Schema", "", "Discovery SQL", "missing_discovery_sql", "Enter and save Discovery SQL, then run Refresh Schema.", Nothing, "", "open_item", False)
        ElseIf Not report.HasStoredSchemaCatalog Then
            report.WarningMessages.Add("Stored schema catalog is missing or empty. Refresh Schema before relying on live schema grounding.")
            AddIssue(report, "warning", "Schema", "", "Stored schema catalog", "missing_schema_catalog", "Run Refresh Schema from Edit Knowledge.", Nothing, "", "open_item", False)
        End If

        If Not report.HasRetrievalIndex Then
            report.WarningMessages.Add("Retrieval index is missing or empty. Refresh the relevant knowledge section to improve selection quality.")
            AddIssue(report, "warning", "Retrieval", "", "Retrieval index", "missing_retrieval_index", "Refresh or resave knowledge so embeddings can be rebuilt.", Nothing, "", "open_item", False)
        ElseIf report.MissingEmbeddingCount > 0 OrElse report.StaleEmbeddingCount > 0 Then
            report.WarningMessages.Add($"{report.MissingEmbeddingCount + report.StaleEmbeddingCount:N0} retrieval index embedding(s) are missing or stale.")
            AddIssue(report, "warning", "Retrieval", "", "Embeddings", "missing_or_stale_embeddings", "Refresh retrieval embeddings for the profile.", Nothing, "", "open_item", False)
        End If

        ' Only a summary message is added here; the per-item stale issues come from
        ' AddSuccessfulQueryIssues, which compares against the fingerprint passed to this method.
        If report.StaleSuccessfulQueryCount > 0 Then
            report.WarningMessages.Add($"{report.StaleSuccessfulQueryCount:N0} successful query item(s) may be stale for the current schema catalog.")
        End If

        AddSuccessfulQueryIssues(report, profile, currentSchemaFingerprint)
        AddRepairLessonIssues(report, profile, currentSchemaFingerprint)
    End Sub

    ''' <summary>
    ''' Resolves the current fingerprint from the store's catalog and then delegates to the string
    ''' overload; no discovery SQL, a null catalog or a failed load all give an empty fingerprint.
    ''' </summary>
    Private Shared Sub AddSuccessfulQueryIssues(report As ReportBuilderKnowledgeHealthReport, profile As ConnectionKnowledgeProfile, store As ConnectionKnowledgeStore)
        If report Is Nothing OrElse profile?.SuccessfulQueries Is Nothing Then Exit Sub
        Dim currentFingerprint As String = ""
        Try
            Dim catalog As ReportBuilderSchemaCatalog = If(profile Is Nothing OrElse String.IsNullOrWhiteSpace(profile.SchemaDiscoveryQuery), Nothing, store.LoadSchemaCatalog(profile.SchemaDiscoveryQuery))
            currentFingerprint = (If(catalog?.SchemaFingerprint, "")).Trim()
        Catch
            currentFingerprint = ""
        End Try
        AddSuccessfulQueryIssues(report, profile, currentFingerprint)
    End Sub

    Private Shared Sub AddSuccessfulQueryIssues(report As ReportBuilderKnowledgeHealthReport, profile As ConnectionKnowledgeProfile, currentFingerprint As String)
        If report Is Nothing OrElse profile?.SuccessfulQueries Is Nothing Then Exit Sub

        For Each query As KnowledgeSuccessfulQuery In profile.SuccessfulQueries
            If query Is Nothing Then Continue For
            ' The display name is the first non-blank of Description, UserRequest and Id.
            Dim itemName As String = NormalizeHealthItemName(query.Description, query.UserRequest, query.Id)
            ' Disabled queries are reported as info with a "restore" action that can be applied,
            ' and they skip the staleness check; DisabledReason, when non-blank, replaces the
            ' default action text.
            If query.DisabledAtUtc.HasValue Then
                AddIssue(report,
                         "info",
                         "Successful Queries",
                         query.Id,
                         itemName,
                         "disabled_successful_query",
                         NormalizeHealthAction(query.DisabledReason, "Review or delete this disabled runtime query evidence."),
                         LatestSuccessfulQueryValidationDate(query),
                         query.SchemaFingerprint,
                         "restore",
                         True)
                Continue For
            End If

            Dim querySchemaFingerprint As String = (If(query.SchemaFingerprint, "")).Trim()
            ' The stale check runs only when a current fingerprint is known; a query is then stale
            ' if its fingerprint is blank or differs ignoring case, e.g. current "AB12" vs stored
            ' "ab12" matches, while a blank stored value is stale.
            If Not String.IsNullOrWhiteSpace(currentFingerprint) AndAlso
               (String.IsNullOrWhiteSpace(querySchemaFingerprint) OrElse
                Not String.Equals(querySchemaFingerprint, currentFingerprint, StringComparison.OrdinalIgnoreCase)) Then
                AddIssue(report,
                         "warning",
                         "Successful Queries",
                         query.Id,
                         itemName,
                         "stale_schema_fingerprint",
                         "Revalidate this successful query. Refresh Retrieval Index does not validate SQL.",
                         LatestSuccessfulQueryValidationDate(query),
                         query.SchemaFingerprint,
                         "revalidate",
                         True)
            End If
        Next
    End Sub

    Private Shared Sub AddRepairLessonIssues(report As ReportBuilderKnowledgeHealthReport,
                                             profile As ConnectionKnowledgeProfile,
                                             currentSchemaFingerprint As String)
        If report Is Nothing OrElse profile?.RepairLessons Is Nothing Then Exit Sub

        For Each lesson As KnowledgeRepairLesson In profile.RepairLessons
            ' ConnectionKnowledgeMaintenanceService decides eligibility against the current
            ' fingerprint; eligible lessons produce no issue, and every ineligible lesson produces
            ' exactly one.
            If lesson Is Nothing OrElse ConnectionKnowledgeMaintenanceService.IsRepairLessonRuntimeEligible(lesson, currentSchemaFingerprint) Then Continue For

            ' Disabled lessons become info issues; unlike disabled successful queries they get
            ' "open_item" and cannot be applied.
            If lesson.DisabledAtUtc.HasValue Then
                AddIssue(report,
                         "info",
                         "Repair Lessons",
                         lesson.Id,
                         NormalizeHealthItemName(lesson.LessonKind, lesson.ValidatorIssueSummary, lesson.Id),
                         "disabled_repair_lesson",
                         NormalizeHealthAction(lesson.DisabledReason, "Review or delete this disabled repair lesson."),
                         lesson.ValidatedAtUtc,
                         lesson.SchemaFingerprint,
                         "open_item",
                         False)
                Continue For
            End If

            ' Any other ineligible lesson is a warning whose date is the lesson's own
            ' ValidatedAtUtc.
            AddIssue(report,
                     "warning",
                     "Repair Lessons",
                     lesson.Id,
                     NormalizeHealthItemName(lesson.LessonKind, lesson.ValidatorIssueSummary, lesson.Id),
                     "stale_or_incomplete_repair_lesson",
                     "Repair Lessons regain compatibility only after a subsequently validated repaired execution.",
                     lesson.ValidatedAtUtc,
                     lesson.SchemaFingerprint,
                     "open_item",
                     False)
        Next
    End Sub

    Friend Shared Sub AddMaintenanceIssues(report As ReportBuilderKnowledgeHealthReport,
                                            profile As ConnectionKnowledgeProfile,
                                            catalog As ReportBuilderSchemaCatalog)
        ' AuditOnly mode is used so the maintenance service reports issues for the report to list.
        Dim maintenanceReport As KnowledgeMaintenanceReport = New ConnectionKnowledgeMaintenanceService().Maintain(
            profile, catalog, KnowledgeMaintenanceMode.AuditOnly)
        ' Issues in the "Repair Lessons" area (compared ignoring case) are dropped here; repair
        ' lessons are reported by AddRepairLessonIssues instead.
        For Each issue As KnowledgeMaintenanceIssue In maintenanceReport.Issues.Where(
            Function(item) Not String.Equals(item.Area, "Repair Lessons", StringComparison.OrdinalIgnoreCase))
            ' Definitive findings become warnings and the rest info; only "restore" or
            ' "quarantine" suggestions are marked applicable, and the catalog's fingerprint, or
            ' empty when there is none, is stamped on each issue.
            AddIssue(report,
                     If(issue.IsDefinitive, "warning", "info"),
                     issue.Area,
                     issue.ItemId,
                     issue.ItemName,
                     issue.ReasonCode,
                     issue.Detail,
                     Nothing,
                     If(catalog?.SchemaFingerprint, ""),
                     issue.SuggestedAction,
                     String.Equals(issue.SuggestedAction, "restore", StringComparison.OrdinalIgnoreCase) OrElse
                     String.Equals(issue.SuggestedAction, "quarantine", StringComparison.OrdinalIgnoreCase))
        Next
    End Sub

    Private Shared Sub AddIssue(report As ReportBuilderKnowledgeHealthReport,
                                severity As String,
                                area As String,
                                itemId As String,
                                itemName As String,
                                reasonCode As String,
                                actionText As String,
                                lastValidatedUtc As DateTime?,
                                schemaFingerprint As String,
                                Optional actionKind As String = "open_item",
                                Optional canApply As Boolean = False)
        ' A null report is ignored, so callers need not guard before adding issues.
        If report Is Nothing Then Exit Sub

        ' All text fields are trimmed and nulls replaced, with severity defaulting to "info" and
        ' an explicit Nothing action kind still becoming "open_item".
        report.Issues.Add(New ReportBuilderKnowledgeHealthIssue With {
            .Severity = (If(severity, "info")).Trim(),
            .Area = (If(area, "")).Trim(),
            .ItemId = (If(itemId, "")).Trim(),
            .ItemName = (If(itemName, "")).Trim(),
            .ReasonCode = (If(reasonCode, "")).Trim(),
            .ActionText = (If(actionText, "")).Trim(),
            .ActionKind = (If(actionKind, "open_item")).Trim(),
            .CanApply = canApply,
            .LastValidatedUtc = lastValidatedUtc,
            .SchemaFingerprint = (If(schemaFingerprint, "")).Trim()
        })
    End Sub

    Private Shared Function NormalizeHealthItemName(primary As String,
                                                    secondary As String,
                                                    fallback As String) As String
        ' Candidates are tried in order and the first non-blank one is returned trimmed; if all
        ' three are blank the result is "".
        For Each candidate As String In {primary, secondary, fallback}
            Dim text As String = (If(candidate, "")).Trim()
            If Not String.IsNullOrWhiteSpace(text) Then Return text
        Next
        Return ""
    End Function

    Private Shared Function NormalizeHealthAction(value As String,
                                                  fallback As String) As String
        Dim text As String = (If(value, "")).Trim()
        ' A blank value falls back to the fallback text, and a null fallback gives "".
        Return If(String.IsNullOrWhiteSpace(text), If(fallback, ""), text)
    End Function

    Private Shared Function LatestSuccessfulQueryValidationDate(query As KnowledgeSuccessfulQuery) As DateTime?
        ' Empty or null history returns Nothing; otherwise null records are skipped and the latest
        ' ValidatedAtUtc wins, which is also Nothing when every record is null.
        If query?.ValidationHistory Is Nothing OrElse query.ValidationHistory.Count = 0 Then Return Nothing
        Return query.ValidationHistory _
            .Where(Function(item) item IsNot Nothing) _
            .Select(Function(item) CType(item.ValidatedAtUtc, DateTime?)) _
            .OrderByDescending(Function(value) value) _
            .FirstOrDefault()
    End Function

    Private Shared Function CountStaleSuccessfulQueries(profile As ConnectionKnowledgeProfile,
                                                        hasStoredSchemaCatalog As Boolean,
                                                        store As ConnectionKnowledgeStore) As Integer
        ' Returns 0 when there are no queries or no stored catalog, and otherwise reloads the
        ' catalog to get the current fingerprint.
        If profile Is Nothing OrElse profile.SuccessfulQueries Is Nothing OrElse profile.SuccessfulQueries.Count = 0 Then Return 0
        If Not hasStoredSchemaCatalog Then Return 0

        Dim catalog As ReportBuilderSchemaCatalog = store.LoadSchemaCatalog(profile.SchemaDiscoveryQuery)
        Dim currentFingerprint As String = (If(catalog?.SchemaFingerprint, "")).Trim()
        If String.IsNullOrWhiteSpace(currentFingerprint) Then Return 0

        ' Counts enabled queries whose trimmed fingerprint is blank or differs ignoring case, the
        ' same rule AddSuccessfulQueryIssues uses; e.g. three enabled queries stored under "F1",
        ' "f1" and "" against current "F1" count 1.
        Return profile.SuccessfulQueries.AsEnumerable().Count(
            Function(query)
                If query Is Nothing OrElse query.DisabledAtUtc.HasValue Then Return False
                Dim itemFingerprint As String = (If(query.SchemaFingerprint, "")).Trim()
                Return String.IsNullOrWhiteSpace(itemFingerprint) OrElse
                       Not String.Equals(itemFingerprint, currentFingerprint, StringComparison.OrdinalIgnoreCase)
            End Function)
    End Function

    ''' <summary>
    ''' This variant takes the fingerprint directly and needs no store, so BuildReportForProfile can
    ''' use caller-supplied data; a blank fingerprint yields 0.
    ''' </summary>
    Private Shared Function CountStaleSuccessfulQueries(profile As ConnectionKnowledgeProfile,
                                                        currentFingerprint As String) As Integer
        If profile Is Nothing OrElse profile.SuccessfulQueries Is Nothing OrElse profile.SuccessfulQueries.Count = 0 Then Return 0

        Dim expectedFingerprint As String = (If(currentFingerprint, "")).Trim()
        If String.IsNullOrWhiteSpace(expectedFingerprint) Then Return 0

        Return profile.SuccessfulQueries.AsEnumerable().Count(
            Function(query)
                If query Is Nothing OrElse query.DisabledAtUtc.HasValue Then Return False
                Dim itemFingerprint As String = (If(query.SchemaFingerprint, "")).Trim()
                Return String.IsNullOrWhiteSpace(itemFingerprint) OrElse
                       Not String.Equals(itemFingerprint, expectedFingerprint, StringComparison.OrdinalIgnoreCase)
            End Function)
    End Function
End Class
