''' <summary>
''' Filters a knowledge retrieval selection for one report-building turn, optionally re-ranks it,
''' and passes profile loads straight to the repository. For a non-null selection,
''' ApplyFlaggedRanking first drops disabled, quarantined or runtime-ineligible items. It then
''' applies each enabled feature flag in a fixed order: schema fingerprint filter, repair-lesson
''' provider and fingerprint filter, curated example boost, and finally trust-weighted scoring and
''' sorting. Each applied step appends a reason code to the turn trace, and the selection passed in
''' is changed in place and returned.
''' </summary>
Friend NotInheritable Class ReportBuilderKnowledgeSelector
    Private ReadOnly _repository As IReportBuilderKnowledgeRepository
    Private ReadOnly _featureFlags As ReportBuilderFeatureFlags

    Friend Sub New(repository As IReportBuilderKnowledgeRepository,
                   featureFlags As ReportBuilderFeatureFlags)
        ' Passing Nothing for either dependency uses a default instance instead.
        _repository = If(repository, New ConnectionKnowledgeRepository())
        _featureFlags = If(featureFlags, New ReportBuilderFeatureFlags())
    End Sub

    Friend Function LoadProfile(connectionName As String) As ConnectionKnowledgeProfile
        Return _repository.LoadProfile(connectionName)
    End Function

    Friend Function ApplyFlaggedRanking(selection As KnowledgeRetrievalSelection,
                                        currentSchemaFingerprint As String,
                                        currentProviderKind As String,
                                        trace As ReportBuilderTurnTrace) As KnowledgeRetrievalSelection

        ' A null selection yields a new empty selection instead of Nothing.
        If selection Is Nothing Then
            Return New KnowledgeRetrievalSelection()
        End If

        ' Baseline filtering runs whatever the flags are. It removes null wrappers, null items,
        ' disabled join rules and join rules with a quarantine timestamp. Successful queries and
        ' repair lessons leave eligibility to the maintenance service, which also receives the
        ' current schema fingerprint.
        selection.JoinRules = selection.JoinRules _
            .Where(Function(item) item IsNot Nothing AndAlso item.Item IsNot Nothing AndAlso item.Item.IsEnabled AndAlso Not item.Item.QuarantinedAtUtc.HasValue) _
            .ToList()
        selection.SuccessfulQueries = selection.SuccessfulQueries _
            .Where(Function(item) item IsNot Nothing AndAlso ConnectionKnowledgeMaintenanceService.IsSuccessfulQueryRuntimeEligible(item.Item, currentSchemaFingerprint)) _
            .ToList()
        selection.RepairLessons = selection.RepairLessons _
            .Where(Function(item) item IsNot Nothing AndAlso ConnectionKnowledgeMaintenanceService.IsRepairLessonRuntimeEligible(item.Item, currentSchemaFingerprint)) _
            .ToList()

        ' With every flag off, only the baseline filtering above applies and no reason code is
        ' traced.
        If Not _featureFlags.UseTrustWeightedKnowledgeRanking AndAlso
           Not _featureFlags.PreferCuratedExamplesOverRuntimeQueries AndAlso
           Not _featureFlags.EnforceSchemaFingerprintCompatibility AndAlso
           Not _featureFlags.RestrictRepairLessonsByProviderIssueAndFingerprint Then
            Return selection
        End If

        ' Fingerprint enforcement runs before the repair-lesson restriction, so the later filter
        ' only sees lessons that already passed this check.
        If _featureFlags.EnforceSchemaFingerprintCompatibility Then
            selection.SuccessfulQueries = selection.SuccessfulQueries _
                .Where(Function(item) IsSchemaCompatible(GetSuccessfulQuerySchemaFingerprint(item), currentSchemaFingerprint)) _
                .ToList()
            selection.RepairLessons = selection.RepairLessons _
                .Where(Function(item) IsSchemaCompatible(GetRepairLessonSchemaFingerprint(item), currentSchemaFingerprint)) _
                .ToList()
            AppendRetrievalReason(trace, "schema_fingerprint_compatibility_enforced")
        End If

        If _featureFlags.RestrictRepairLessonsByProviderIssueAndFingerprint Then
            ' This repeats the fingerprint rule and adds disabled, kind and provider checks, so
            ' with both flags on a lesson must pass both filters.
            selection.RepairLessons = selection.RepairLessons _
                .Where(Function(item) IsRepairLessonEligible(item, currentSchemaFingerprint, currentProviderKind)) _
                .ToList()
            AppendRetrievalReason(trace, "repair_lesson_compatibility_restricted")
        End If

        If _featureFlags.PreferCuratedExamplesOverRuntimeQueries Then
            For Each item In selection.ExampleReports
                If item Is Nothing Then
                    Continue For
                End If

                ' Curated examples gain a flat 6 points, and the same amount goes into
                ' CurationAdjustment so the boost stays visible apart from the base score.
                item.Score += 6
                item.CurationAdjustment += 6
            Next

            AppendRetrievalReason(trace, "curated_examples_preferred")
        End If

        If _featureFlags.UseTrustWeightedKnowledgeRanking Then
            For Each item In selection.SuccessfulQueries
                If item Is Nothing OrElse item.Item Is Nothing Then
                    Continue For
                End If

                ' Confidence is clamped to 0..1 and scaled by 4, and use count is clamped to 0..8
                ' and scaled by 0.5, so a query gains at most 8 points. For example, confidence
                ' 0.75 with 12 uses gives 3 + 4 = 7.
                item.Score += Math.Min(Math.Max(item.Item.ConfidenceScore, 0R), 1R) * 4
                item.Score += Math.Min(Math.Max(item.Item.UseCount, 0), 8) * 0.5
                item.TrustAdjustment += Math.Min(Math.Max(item.Item.ConfidenceScore, 0R), 1R) * 4
                item.UsageAdjustment += Math.Min(Math.Max(item.Item.UseCount, 0), 8) * 0.5
            Next

            ' The curated boost changes example order only when this ranking flag is also on; null
            ' entries get a Nothing key and sort last in descending order.
            selection.ExampleReports = selection.ExampleReports.OrderByDescending(Function(item) item?.Score).ToList()
            selection.SuccessfulQueries = selection.SuccessfulQueries.OrderByDescending(Function(item) item.Score).ToList()
            AppendRetrievalReason(trace, "trust_weighted_ranking_applied")
        End If

        Return selection
    End Function

    Private Shared Function GetSuccessfulQuerySchemaFingerprint(item As KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery)) As String
        Return If(item?.Item?.SchemaFingerprint, "")
    End Function

    Private Shared Function GetRepairLessonSchemaFingerprint(item As KnowledgeRetrievalRankedItem(Of KnowledgeRepairLesson)) As String
        Return If(item?.Item?.SchemaFingerprint, "")
    End Function

    ''' <summary>
    ''' A blank current fingerprint accepts every candidate. Otherwise the candidate needs a
    ''' non-blank fingerprint equal to the current one, ignoring case and surrounding whitespace;
    ''' for example, current "abc" accepts " ABC " but rejects a blank one.
    ''' </summary>
    Private Shared Function IsSchemaCompatible(itemFingerprint As String, currentFingerprint As String) As Boolean
        Dim candidateFingerprint = If(itemFingerprint, "").Trim()
        Dim currentScopeFingerprint = If(currentFingerprint, "").Trim()

        If String.IsNullOrWhiteSpace(currentScopeFingerprint) Then
            Return True
        End If

        If String.IsNullOrWhiteSpace(candidateFingerprint) Then
            Return False
        End If

        Return String.Equals(candidateFingerprint, currentScopeFingerprint, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function IsRepairLessonEligible(item As KnowledgeRetrievalRankedItem(Of KnowledgeRepairLesson),
                                                   currentSchemaFingerprint As String,
                                                   currentProviderKind As String) As Boolean
        If item?.Item Is Nothing Then
            Return False
        End If

        Dim lesson = item.Item
        If lesson.DisabledAtUtc.HasValue Then
            Return False
        End If

        ' Lessons without a lesson kind or provider kind are excluded outright, even when no
        ' current provider is known.
        If String.IsNullOrWhiteSpace(lesson.LessonKind) OrElse String.IsNullOrWhiteSpace(lesson.ProviderKind) Then
            Return False
        End If

        Dim providerKind = If(currentProviderKind, "").Trim()
        ' A blank current provider skips this check; the lesson's own provider is compared
        ' untrimmed, ignoring case.
        If providerKind.Length > 0 AndAlso Not String.Equals(lesson.ProviderKind, providerKind, StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Dim scopeFingerprint = If(currentSchemaFingerprint, "").Trim()
        ' Same rule as IsSchemaCompatible: when there is a current fingerprint, the lesson must
        ' carry a matching one.
        If scopeFingerprint.Length > 0 Then
            Dim lessonFingerprint = If(lesson.SchemaFingerprint, "").Trim()
            If lessonFingerprint.Length = 0 OrElse Not String.Equals(lessonFingerprint, scopeFingerprint, StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If
        End If

        Return True
    End Function

    Private Shared Sub AppendRetrievalReason(trace As ReportBuilderTurnTrace,
                                             reasonCode As String)
        If trace Is Nothing OrElse String.IsNullOrWhiteSpace(reasonCode) Then
            Return
        End If

        ' Reason codes build up as a semicolon-separated list. A code already present as a
        ' substring, compared ignoring case, is not appended again.
        If String.IsNullOrWhiteSpace(trace.Retrieval.ReasonCode) Then
            trace.Retrieval.ReasonCode = reasonCode
        ElseIf trace.Retrieval.ReasonCode.IndexOf(reasonCode, StringComparison.OrdinalIgnoreCase) < 0 Then
            trace.Retrieval.ReasonCode = $"{trace.Retrieval.ReasonCode};{reasonCode}"
        End If
    End Sub
End Class
