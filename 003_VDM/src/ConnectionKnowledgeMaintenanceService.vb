' Audits a connection's stored knowledge profile against the live schema catalog and, when asked,
' repairs it. Maintain runs three passes in a fixed order: join rules, then repair lessons, then
' learning candidates. Each pass adds issues to one shared report. Only in ApplySafeRepairs mode
' does a pass change the profile in place and set report.Changed. The public eligibility checks
' decide whether an item may be used at runtime, and two of them are reused by the passes. Option
' Compare Text makes "=" and Select Case string matches in this file ignore case.
Option Compare Text

''' <summary>
''' Maintain is the only instance member and keeps no fields, so one instance can serve any number
''' of profiles.
''' </summary>
Friend NotInheritable Class ConnectionKnowledgeMaintenanceService
    ''' <summary>
    ''' The catalog may be Nothing, and each pass handles that itself. MaintainRepairLessons runs
    ''' before MaintainLearningCandidates, so RepairLessons is already non-null when the
    ''' durable-target lookups search it.
    ''' </summary>
    Public Function Maintain(profile As ConnectionKnowledgeProfile, catalog As ReportBuilderSchemaCatalog, mode As KnowledgeMaintenanceMode) As KnowledgeMaintenanceReport
        Dim report As New KnowledgeMaintenanceReport()
        ' A missing profile gives an empty report and nothing is touched.
        If profile Is Nothing Then
            Return report
        End If

        MaintainJoinRules(profile, catalog, mode, report)
        MaintainRepairLessons(profile, catalog, mode, report)
        MaintainLearningCandidates(profile, mode, report)
        Return report
    End Function

    ''' <summary>
    ''' A disabled or quarantined rule is never eligible. When there is no usable catalog (Nothing,
    ''' null Tables or zero tables), an enabled rule is accepted unchecked. Otherwise both endpoints
    ''' must each resolve to exactly one table and one column. The resolved spellings are thrown
    ''' away and the rule is not modified.
    ''' </summary>
    Public Shared Function IsJoinRuleRuntimeEligible(rule As KnowledgeJoinRule, catalog As ReportBuilderSchemaCatalog) As Boolean
        If rule Is Nothing OrElse Not rule.IsEnabled OrElse rule.QuarantinedAtUtc.HasValue Then
            Return False
        End If
        If catalog Is Nothing OrElse catalog.Tables Is Nothing OrElse catalog.Tables.Count = 0 Then
            Return True
        End If

        Dim fromTable As String = Nothing
        Dim fromColumn As String = Nothing
        Dim toTable As String = Nothing
        Dim toColumn As String = Nothing
        Dim reason As String = Nothing
        ' AndAlso short-circuits, so the To endpoint is not resolved once the From endpoint fails.
        ' The shared reason variable is ignored.
        Return TryResolveEndpoint(catalog, rule.FromTable, rule.FromColumn, fromTable, fromColumn, reason) AndAlso
            TryResolveEndpoint(catalog, rule.ToTable, rule.ToColumn, toTable, toColumn, reason)
    End Function

    ''' <summary>
    ''' With no current fingerprint there is nothing to compare, so any enabled query with SQL
    ''' passes. Otherwise the query's fingerprint must match after trimming and ignoring case. For
    ''' example, " AB12 " matches "ab12", but a query with a blank fingerprint fails once a current
    ''' fingerprint is known.
    ''' </summary>
    Public Shared Function IsSuccessfulQueryRuntimeEligible(query As KnowledgeSuccessfulQuery, currentSchemaFingerprint As String) As Boolean
        If query Is Nothing OrElse query.DisabledAtUtc.HasValue OrElse String.IsNullOrWhiteSpace(query.Sql) Then
            Return False
        End If
        If String.IsNullOrWhiteSpace(currentSchemaFingerprint) Then
            Return True
        End If
        Return (Not String.IsNullOrWhiteSpace(query.SchemaFingerprint)) AndAlso
            String.Equals(query.SchemaFingerprint.Trim(), currentSchemaFingerprint.Trim(), StringComparison.OrdinalIgnoreCase)
    End Function

    Public Shared Function IsRepairLessonRuntimeEligible(lesson As KnowledgeRepairLesson, currentSchemaFingerprint As String) As Boolean
        If lesson Is Nothing OrElse lesson.DisabledAtUtc.HasValue Then
            Return False
        End If
        ' These are the same conditions IsRepairLessonComplete tests, negated.
        ' MaintainRepairLessons relies on that pairing to tell incomplete lessons from stale ones.
        If String.IsNullOrWhiteSpace(lesson.ProviderKind) OrElse
            String.IsNullOrWhiteSpace(lesson.SchemaFingerprint) OrElse
            String.IsNullOrWhiteSpace(lesson.FailedSql) OrElse
            String.IsNullOrWhiteSpace(lesson.CorrectedSql) OrElse
            String.IsNullOrWhiteSpace(lesson.Guidance) OrElse
            (Not lesson.ValidatedAtUtc.HasValue) OrElse
            String.IsNullOrWhiteSpace(lesson.ValidationSource) OrElse
            (String.IsNullOrWhiteSpace(lesson.AffectedTable) AndAlso
             String.IsNullOrWhiteSpace(lesson.AffectedColumn)) Then
            Return False
        End If
        If String.IsNullOrWhiteSpace(currentSchemaFingerprint) Then
            Return True
        End If
        Return String.Equals(lesson.SchemaFingerprint.Trim(), currentSchemaFingerprint.Trim(), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Only candidates whose normalized state is pending_review can be actionable. State and kind
    ''' are both normalized by the store before matching.
    ''' </summary>
    Public Shared Function IsLearningCandidateActionable(candidate As KnowledgeLearningCandidate) As Boolean
        If candidate Is Nothing OrElse
            Not String.Equals(ConnectionKnowledgeStore.NormalizeLearningCandidateState(candidate.State), "pending_review", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        ' Under Option Compare Text these Case labels match the normalized kind without regard to
        ' case. Unknown kinds fall to Case Else and are never actionable.
        Select Case ConnectionKnowledgeStore.NormalizeLearningCandidateKind(candidate.CandidateKind)
            Case "repair_lesson"
                ' A repair candidate needs an execution-validated correction that returned at
                ' least one row. ValidationSource is compared untrimmed, so surrounding spaces
                ' make it fail.
                Return Not String.IsNullOrWhiteSpace(candidate.FailedSql) AndAlso
                    Not String.IsNullOrWhiteSpace(candidate.CorrectedSql) AndAlso
                    Not String.IsNullOrWhiteSpace(candidate.ProviderKind) AndAlso
                    Not String.IsNullOrWhiteSpace(candidate.SchemaFingerprint) AndAlso
                    String.Equals(candidate.ValidationSource, "validated_execution", StringComparison.OrdinalIgnoreCase) AndAlso
                    candidate.ResultRowCount > 0
            Case "eval_fixture"
                Return Not String.IsNullOrWhiteSpace(candidate.SuggestedFixtureJson)
            ' Query candidates are actionable with either a promotion target id or SQL text; they
            ' need not have both.
            Case "successful_query", "rejected_query"
                Return Not String.IsNullOrWhiteSpace(candidate.PromotionTargetId) OrElse
                    Not String.IsNullOrWhiteSpace(candidate.Sql)
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' On success, the rule's four endpoint fields are rewritten to the catalog's own spelling and
    ''' JoinStatement is cleared, so no statement text built from the old spelling remains. On
    ''' failure the rule is left untouched and reason explains the first endpoint that failed.
    ''' Unlike IsJoinRuleRuntimeEligible, a missing or empty catalog counts as failure here.
    ''' </summary>
    Friend Shared Function TryCanonicalizeJoinRule(rule As KnowledgeJoinRule,
                                                  catalog As ReportBuilderSchemaCatalog,
                                                  ByRef reason As String) As Boolean
        If rule Is Nothing Then
            reason = "The join rule is missing."
            Return False
        End If

        Dim fromTable As String = Nothing
        Dim fromColumn As String = Nothing
        Dim toTable As String = Nothing
        Dim toColumn As String = Nothing
        If Not TryResolveEndpoint(catalog, rule.FromTable, rule.FromColumn, fromTable, fromColumn, reason) Then
            Return False
        End If
        If Not TryResolveEndpoint(catalog, rule.ToTable, rule.ToColumn, toTable, toColumn, reason) Then
            Return False
        End If

        rule.FromTable = fromTable
        rule.FromColumn = fromColumn
        rule.ToTable = toTable
        rule.ToColumn = toColumn
        rule.JoinStatement = ""
        reason = ""
        Return True
    End Function

    ''' <summary>
    ''' Null JoinRules or LearnedJoinEvidence lists are replaced with empty lists in both modes, so
    ''' later code can enumerate them.
    ''' </summary>
    Private Shared Sub MaintainJoinRules(profile As ConnectionKnowledgeProfile,
                                         catalog As ReportBuilderSchemaCatalog,
                                         mode As KnowledgeMaintenanceMode,
                                         report As KnowledgeMaintenanceReport)
        If profile.JoinRules Is Nothing Then
            profile.JoinRules = New List(Of KnowledgeJoinRule)()
        End If
        If profile.LearnedJoinEvidence Is Nothing Then
            profile.LearnedJoinEvidence = New List(Of KnowledgeLearnedJoinEvidence)()
        End If

        ' This fingerprint is stamped onto rules quarantined in this pass. It is empty when there
        ' is no catalog.
        Dim fingerprint = If(catalog?.SchemaFingerprint, "")
        ' Maps each canonical signature to the first enabled, non-quarantined rule that has it.
        ' Keys ignore case, so signatures that differ only in case collide.
        Dim canonicalSignatures = New Dictionary(Of String, KnowledgeJoinRule)(StringComparer.OrdinalIgnoreCase)
        For Each rule In profile.JoinRules.Where(Function(item) item IsNot Nothing)
            Dim canonicalFromTable As String = Nothing
            Dim canonicalFromColumn As String = Nothing
            Dim canonicalToTable As String = Nothing
            Dim canonicalToColumn As String = Nothing
            Dim endpointReason As String = Nothing
            Dim fromValid = TryResolveEndpoint(catalog, rule.FromTable, rule.FromColumn, canonicalFromTable, canonicalFromColumn, endpointReason)
            Dim toReason As String = Nothing
            Dim toValid = TryResolveEndpoint(catalog, rule.ToTable, rule.ToColumn, canonicalToTable, canonicalToColumn, toReason)

            ' With a usable catalog, a rule with an unresolvable endpoint is only reported or
            ' quarantined. It then skips canonicalization and duplicate detection entirely.
            If catalog IsNot Nothing AndAlso catalog.Tables IsNot Nothing AndAlso catalog.Tables.Count > 0 Then
                If Not fromValid OrElse Not toValid Then
                    Dim reason = If(Not fromValid, endpointReason, toReason)
                    ' A rule that is already quarantined is reported as non-definitive and not
                    ' quarantined again. Its stored quarantine reason takes precedence over the
                    ' fresh one.
                    If rule.QuarantinedAtUtc.HasValue Then
                        report.Issues.Add(New KnowledgeMaintenanceIssue() With {
                            .Area = "Join Rules",
                            .ItemId = rule.Id,
                            .ItemName = $"{rule.FromTable}.{rule.FromColumn} -> {rule.ToTable}.{rule.ToColumn}",
                            .ReasonCode = "quarantined_invalid_join_rule",
                            .Detail = FirstNonEmpty(rule.QuarantineReason, reason, "The invalid rule is quarantined and excluded from retrieval."),
                            .SuggestedAction = "open_item",
                            .IsDefinitive = False
                        })
                    Else
                        report.Issues.Add(New KnowledgeMaintenanceIssue() With {
                            .Area = "Join Rules",
                            .ItemId = rule.Id,
                            .ItemName = $"{rule.FromTable}.{rule.FromColumn} -> {rule.ToTable}.{rule.ToColumn}",
                            .ReasonCode = "invalid_catalog_endpoint",
                            .Detail = reason,
                            .SuggestedAction = "quarantine",
                            .IsDefinitive = True
                        })
                        If mode = KnowledgeMaintenanceMode.ApplySafeRepairs Then
                            QuarantineJoinRule(rule, reason, fingerprint)
                            report.Changed = True
                        End If
                    End If
                    Continue For
                End If
            ElseIf Not fromValid OrElse Not toValid Then
                report.Issues.Add(New KnowledgeMaintenanceIssue() With {
                    .Area = "Join Rules",
                    .ItemId = rule.Id,
                    .ItemName = $"{rule.FromTable}.{rule.FromColumn} -> {rule.ToTable}.{rule.ToColumn}",
                    .ReasonCode = "catalog_unavailable",
                    .Detail = "The live catalog is unavailable, so this rule cannot be revalidated.",
                    .SuggestedAction = "open_item",
                    .IsDefinitive = False
                })
                Continue For
            End If

            ' A quarantined rule whose endpoints now resolve is offered for restore. Continuing
            ' here keeps it out of canonicalization and out of canonicalSignatures, so it can
            ' never be a duplicate survivor.
            If rule.QuarantinedAtUtc.HasValue Then
                report.Issues.Add(New KnowledgeMaintenanceIssue() With {
                    .Area = "Join Rules",
                    .ItemId = rule.Id,
                    .ItemName = $"{canonicalFromTable}.{canonicalFromColumn} -> {canonicalToTable}.{canonicalToColumn}",
                    .ReasonCode = "quarantined_join_rule",
                    .Detail = FirstNonEmpty(rule.QuarantineReason, "The rule is quarantined and excluded from retrieval."),
                    .SuggestedAction = "restore",
                    .IsDefinitive = True
                })
                Continue For
            End If

            ' Ordinal comparison means a difference only in case still triggers a rewrite. For
            ' example, "orders.customerid" becomes "Orders.CustomerId" when the catalog spells it
            ' that way. In report-only mode, spelling differences produce no issue at all.
            If mode = KnowledgeMaintenanceMode.ApplySafeRepairs AndAlso
                (Not String.Equals(rule.FromTable, canonicalFromTable, StringComparison.Ordinal) OrElse
                 Not String.Equals(rule.FromColumn, canonicalFromColumn, StringComparison.Ordinal) OrElse
                 Not String.Equals(rule.ToTable, canonicalToTable, StringComparison.Ordinal) OrElse
                 Not String.Equals(rule.ToColumn, canonicalToColumn, StringComparison.Ordinal)) Then
                rule.FromTable = canonicalFromTable
                rule.FromColumn = canonicalFromColumn
                rule.ToTable = canonicalToTable
                rule.ToColumn = canonicalToColumn
                rule.JoinStatement = ""
                report.Changed = True
            End If

            ' The signature is built from the canonical names in both modes, so rules spelled
            ' differently in storage still collide here even when they were not rewritten.
            Dim signature = ConnectionKnowledgeStore.BuildJoinRuleSignature(New KnowledgeJoinRule() With {
                .FromTable = canonicalFromTable,
                .FromColumn = canonicalFromColumn,
                .ToTable = canonicalToTable,
                .ToColumn = canonicalToColumn,
                .JoinType = rule.JoinType
            })
            Dim existingForSignature As KnowledgeJoinRule = Nothing
            ' The first enabled rule in list order with a given signature wins. Later matches
            ' are duplicates of it, and their learned evidence is moved to the survivor's Id.
            If Not String.IsNullOrWhiteSpace(signature) AndAlso canonicalSignatures.TryGetValue(signature, existingForSignature) Then
                report.Issues.Add(New KnowledgeMaintenanceIssue() With {
                    .Area = "Join Rules",
                    .ItemId = rule.Id,
                    .ItemName = signature,
                    .ReasonCode = "duplicate_catalog_identity",
                    .Detail = $"Duplicates join rule {existingForSignature.Id}.",
                    .SuggestedAction = "quarantine",
                    .IsDefinitive = True
                })
                ' The duplicate's reason records the survivor id as "duplicate_of:<id>". Evidence
                ' that was promoted to the duplicate is moved to the survivor so it is not left
                ' pointing at a disabled rule.
                If mode = KnowledgeMaintenanceMode.ApplySafeRepairs AndAlso Not rule.QuarantinedAtUtc.HasValue Then
                    QuarantineJoinRule(rule, $"duplicate_of:{existingForSignature.Id}", fingerprint)
                    RetargetLearnedEvidence(profile.LearnedJoinEvidence, rule.Id, existingForSignature.Id, signature)
                    report.Changed = True
                End If
            ElseIf Not String.IsNullOrWhiteSpace(signature) AndAlso rule.IsEnabled Then
                canonicalSignatures(signature) = rule
            End If
        Next

        ' Evidence is normalized only in repair mode with a catalog. TryCanonicalizeJoinRule also
        ' fails on an empty table list, which leaves all evidence unchanged. Evidence whose
        ' endpoints do not resolve keeps its old fields, signature and link.
        If mode = KnowledgeMaintenanceMode.ApplySafeRepairs AndAlso catalog IsNot Nothing Then
            For Each evidence In profile.LearnedJoinEvidence.Where(Function(item) item IsNot Nothing)
                ' Resolution runs on a scratch rule, so the evidence's own fields are written only
                ' after both endpoints resolve.
                Dim candidate = New KnowledgeJoinRule() With {
                    .FromTable = evidence.FromTable,
                    .FromColumn = evidence.FromColumn,
                    .ToTable = evidence.ToTable,
                    .ToColumn = evidence.ToColumn,
                    .JoinType = evidence.JoinType
                }
                Dim canonicalReason As String = Nothing
                If TryCanonicalizeJoinRule(candidate, catalog, canonicalReason) Then
                    Dim signature = ConnectionKnowledgeStore.BuildJoinRuleSignature(candidate)
                    evidence.FromTable = candidate.FromTable
                    evidence.FromColumn = candidate.FromColumn
                    evidence.ToTable = candidate.ToTable
                    evidence.ToColumn = candidate.ToColumn
                    evidence.JoinType = candidate.JoinType
                    evidence.Signature = signature
                    Dim linkedRule As KnowledgeJoinRule = Nothing
                    ' Evidence is linked only when a surviving rule has the same signature.
                    ' Otherwise any existing PromotedJoinRuleId is kept.
                    If canonicalSignatures.TryGetValue(signature, linkedRule) Then
                        evidence.PromotedJoinRuleId = linkedRule.Id
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Every lesson that fails runtime eligibility is reported. In repair mode it is disabled, with
    ''' the reason code as DisabledReason. An already-disabled lesson also fails eligibility, so it
    ''' is reported on every run, but its original disable time and reason are left alone.
    ''' </summary>
    Private Shared Sub MaintainRepairLessons(profile As ConnectionKnowledgeProfile,
                                             catalog As ReportBuilderSchemaCatalog,
                                             mode As KnowledgeMaintenanceMode,
                                             report As KnowledgeMaintenanceReport)
        If profile.RepairLessons Is Nothing Then
            profile.RepairLessons = New List(Of KnowledgeRepairLesson)()
        End If
        ' With no catalog the fingerprint is empty and the eligibility check skips the fingerprint
        ' comparison, so only incomplete lessons are flagged.
        Dim fingerprint = If(catalog?.SchemaFingerprint, "")
        For Each lesson In profile.RepairLessons.Where(Function(item) item IsNot Nothing)
            If Not IsRepairLessonRuntimeEligible(lesson, fingerprint) Then
                ' A lesson that has every piece of evidence yet still fails eligibility is classed
                ' as stale. Any missing piece makes it incomplete instead.
                Dim reasonCode = If(IsRepairLessonComplete(lesson), "stale_schema_fingerprint", "incomplete_validation_evidence")
                ' "=" ignores case here because of Option Compare Text.
                Dim detail = If(reasonCode = "stale_schema_fingerprint",
                    "The repair was validated against a different schema fingerprint.",
                    "The lesson lacks provider, schema, failed/corrected SQL, affected schema, validated correction, or usable guidance.")
                report.Issues.Add(New KnowledgeMaintenanceIssue() With {
                    .Area = "Repair Lessons",
                    .ItemId = lesson.Id,
                    .ItemName = FirstNonEmpty(lesson.Guidance, lesson.LessonKind, lesson.Id),
                    .ReasonCode = reasonCode,
                    .Detail = detail,
                    .SuggestedAction = "open_item",
                    .IsDefinitive = True
                })
                If mode = KnowledgeMaintenanceMode.ApplySafeRepairs AndAlso
                    Not lesson.DisabledAtUtc.HasValue Then
                    lesson.DisabledAtUtc = DateTime.UtcNow
                    lesson.DisabledReason = reasonCode
                    report.Changed = True
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Learning candidates are checked for two problems: promotions that point at no stored item,
    ''' and pending candidates that offer no curator action.
    ''' </summary>
    Private Shared Sub MaintainLearningCandidates(profile As ConnectionKnowledgeProfile,
                                                  mode As KnowledgeMaintenanceMode,
                                                  report As KnowledgeMaintenanceReport)
        If profile.LearningCandidates Is Nothing Then
            profile.LearningCandidates = New List(Of KnowledgeLearningCandidate)()
        End If

        For Each candidate In profile.LearningCandidates.Where(Function(item) item IsNot Nothing)
            ' A missing incident key is backfilled only in repair mode. Existing keys are never
            ' rebuilt.
            If mode = KnowledgeMaintenanceMode.ApplySafeRepairs AndAlso
                String.IsNullOrWhiteSpace(candidate.IncidentKey) Then
                candidate.IncidentKey = BuildLegacyIncidentKey(candidate)
                report.Changed = True
            End If
            ' The normalized state is written back in both modes and does not set report.Changed.
            ' The comparisons below therefore see the normalized value.
            candidate.State = ConnectionKnowledgeStore.NormalizeLearningCandidateState(candidate.State)
            Dim candidateKind = ConnectionKnowledgeStore.NormalizeLearningCandidateKind(candidate.CandidateKind)
            ' Only these two kinds have durable targets to verify. DurableTargetExists returns
            ' True for every other kind.
            Dim promotable = String.Equals(candidateKind, "successful_query", StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(candidateKind, "repair_lesson", StringComparison.OrdinalIgnoreCase)

            ' A promoted candidate whose target id matches no stored item is orphaned. In repair
            ' mode it is relinked when exactly one stored item matches its SQL; otherwise it is
            ' archived.
            If String.Equals(candidate.State, "promoted", StringComparison.OrdinalIgnoreCase) AndAlso
                promotable AndAlso
                Not DurableTargetExists(profile, candidate) Then
                Dim uniqueTarget = FindUniqueDurableTarget(profile, candidate)
                report.Issues.Add(New KnowledgeMaintenanceIssue() With {
                    .Area = "Learning Review",
                    .ItemId = candidate.Id,
                    .ItemName = FirstNonEmpty(candidate.UserRequest, candidate.IssueSummary, candidate.Id),
                    .ReasonCode = "orphaned_promotion_link",
                    .Detail = If(String.IsNullOrWhiteSpace(uniqueTarget),
                        "No exact durable target exists.",
                        $"The exact durable target is {uniqueTarget}."),
                    .SuggestedAction = "open_item",
                    .IsDefinitive = True
                })
                If mode = KnowledgeMaintenanceMode.ApplySafeRepairs Then
                    If String.IsNullOrWhiteSpace(uniqueTarget) Then
                        candidate.State = "archived"
                        candidate.ArchivedReason = "Orphaned promotion audit record; no exact durable target exists."
                    Else
                        candidate.PromotionTargetId = uniqueTarget
                    End If
                    report.Changed = True
                End If
            ElseIf String.Equals(candidate.State, "pending_review", StringComparison.OrdinalIgnoreCase) AndAlso
                Not IsLearningCandidateActionable(candidate) Then
                report.Issues.Add(New KnowledgeMaintenanceIssue() With {
                    .Area = "Learning Review",
                    .ItemId = candidate.Id,
                    .ItemName = FirstNonEmpty(candidate.UserRequest, candidate.IssueSummary, candidate.Id),
                    .ReasonCode = "non_actionable_pending_candidate",
                    .Detail = "The observation does not yet contain a supported curator action.",
                    .SuggestedAction = "open_item",
                    .IsDefinitive = True
                })
                If mode = KnowledgeMaintenanceMode.ApplySafeRepairs Then
                    candidate.State = "observed"
                    report.Changed = True
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The outputs are cleared first, so a failure always leaves empty strings. Success requires
    ''' exactly one table candidate and exactly one column matching by name without regard to case.
    ''' For example, "customerid" against a column named CustomerId resolves to "CustomerId", while
    ''' columns "Id" and "ID" on one table make "id" ambiguous.
    ''' </summary>
    Private Shared Function TryResolveEndpoint(catalog As ReportBuilderSchemaCatalog,
                                               tableIdentifier As String,
                                               columnIdentifier As String,
                                               ByRef resolvedTable As String,
                                               ByRef resolvedColumn As String,
                                               ByRef reason As String) As Boolean
        resolvedTable = ""
        resolvedColumn = ""
        If catalog Is Nothing OrElse catalog.Tables Is Nothing OrElse catalog.Tables.Count = 0 Then
            reason = "The live schema catalog is unavailable."
            Return False
        End If

        Dim tables = catalog.FindTableCandidates(tableIdentifier)
        If tables.Count <> 1 Then
            reason = If(tables.Count = 0,
                $"Table '{tableIdentifier}' does not exist in the live catalog.",
                $"Table '{tableIdentifier}' is ambiguous in the live catalog.")
            Return False
        End If

        ' Null column entries are skipped rather than causing a failure.
        Dim columns = tables(0).Columns.Where(Function(item) item IsNot Nothing AndAlso
            String.Equals(item.Name, columnIdentifier, StringComparison.OrdinalIgnoreCase)).ToList()
        If columns.Count <> 1 Then
            reason = If(columns.Count = 0,
                $"Column '{columnIdentifier}' does not exist on '{tables(0).Key}'.",
                $"Column '{columnIdentifier}' is ambiguous on '{tables(0).Key}'.")
            Return False
        End If

        ' The catalog's table Key and column Name are returned, not the caller's spelling. This is
        ' what lets callers canonicalize stored identifiers.
        resolvedTable = tables(0).Key
        resolvedColumn = columns(0).Name
        reason = ""
        Return True
    End Function

    ''' <summary>
    ''' Mirrors the evidence checks in IsRepairLessonRuntimeEligible but ignores the disabled flag
    ''' and the fingerprint comparison.
    ''' </summary>
    Private Shared Function IsRepairLessonComplete(lesson As KnowledgeRepairLesson) As Boolean
        Return lesson IsNot Nothing AndAlso
            Not String.IsNullOrWhiteSpace(lesson.ProviderKind) AndAlso
            Not String.IsNullOrWhiteSpace(lesson.SchemaFingerprint) AndAlso
            Not String.IsNullOrWhiteSpace(lesson.FailedSql) AndAlso
            Not String.IsNullOrWhiteSpace(lesson.CorrectedSql) AndAlso
            Not String.IsNullOrWhiteSpace(lesson.Guidance) AndAlso
            lesson.ValidatedAtUtc.HasValue AndAlso
            Not String.IsNullOrWhiteSpace(lesson.ValidationSource) AndAlso
            (Not String.IsNullOrWhiteSpace(lesson.AffectedTable) OrElse
             Not String.IsNullOrWhiteSpace(lesson.AffectedColumn))
    End Function

    ''' <summary>
    ''' Quarantine disables the rule, clears its preferred flag, stamps the current UTC time, and
    ''' stores the reason and fingerprint trimmed, with Nothing becoming empty. Nothing in this file
    ''' reverses a quarantine.
    ''' </summary>
    Friend Shared Sub QuarantineJoinRule(rule As KnowledgeJoinRule, reason As String, fingerprint As String)
        rule.IsEnabled = False
        rule.IsPreferred = False
        rule.QuarantinedAtUtc = DateTime.UtcNow
        rule.QuarantineReason = If(reason, "").Trim()
        rule.QuarantineSchemaFingerprint = If(fingerprint, "").Trim()
    End Sub

    ''' <summary>
    ''' Moves every evidence item linked to duplicateId over to survivorId and gives it the
    ''' survivor's signature. Id matching ignores case. A null list does nothing.
    ''' </summary>
    Private Shared Sub RetargetLearnedEvidence(evidenceItems As IEnumerable(Of KnowledgeLearnedJoinEvidence),
                                               duplicateId As String,
                                               survivorId As String,
                                               signature As String)
        If evidenceItems Is Nothing Then
            Return
        End If
        For Each evidence In evidenceItems.Where(Function(item) item IsNot Nothing)
            If String.Equals(evidence.PromotedJoinRuleId, duplicateId, StringComparison.OrdinalIgnoreCase) Then
                evidence.PromotedJoinRuleId = survivorId
                evidence.Signature = signature
            End If
        Next
    End Sub

    ''' <summary>
    ''' The target id is trimmed before comparison and matched without regard to case. Kinds other
    ''' than the two listed are reported as existing, so they are never treated as orphaned.
    ''' </summary>
    Private Shared Function DurableTargetExists(profile As ConnectionKnowledgeProfile,
                                                candidate As KnowledgeLearningCandidate) As Boolean
        Dim targetId = (If(candidate.PromotionTargetId, "")).Trim()
        Select Case ConnectionKnowledgeStore.NormalizeLearningCandidateKind(candidate.CandidateKind)
            Case "successful_query"
                Return profile.SuccessfulQueries.Any(Function(item) item IsNot Nothing AndAlso
                    String.Equals(item.Id, targetId, StringComparison.OrdinalIgnoreCase))
            Case "repair_lesson"
                Return profile.RepairLessons.Any(Function(item) item IsNot Nothing AndAlso
                    String.Equals(item.Id, targetId, StringComparison.OrdinalIgnoreCase))
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' An id is returned only when exactly one stored item matches; zero or several matches give an
    ''' empty string. Query candidates match on their Sql, falling back to CorrectedSql. Repair
    ''' candidates must match on both failed and corrected SQL. Both sides are compared as
    ''' normalized SQL signatures, ignoring case.
    ''' </summary>
    Private Shared Function FindUniqueDurableTarget(profile As ConnectionKnowledgeProfile,
                                                    candidate As KnowledgeLearningCandidate) As String
        Select Case ConnectionKnowledgeStore.NormalizeLearningCandidateKind(candidate.CandidateKind)
            Case "successful_query"
                Dim signature = ConnectionKnowledgeStore.NormalizeExampleSqlSignature(FirstNonEmpty(candidate.Sql, candidate.CorrectedSql))
                Dim matches = profile.SuccessfulQueries.
                    Where(Function(item) item IsNot Nothing AndAlso
                        String.Equals(ConnectionKnowledgeStore.NormalizeExampleSqlSignature(item.Sql), signature, StringComparison.OrdinalIgnoreCase)).
                    ToList()
                Return If(matches.Count = 1, matches(0).Id, "")
            Case "repair_lesson"
                Dim matches = profile.RepairLessons.
                    Where(Function(item) item IsNot Nothing AndAlso
                        String.Equals(ConnectionKnowledgeStore.NormalizeExampleSqlSignature(item.FailedSql), ConnectionKnowledgeStore.NormalizeExampleSqlSignature(candidate.FailedSql), StringComparison.OrdinalIgnoreCase) AndAlso
                        String.Equals(ConnectionKnowledgeStore.NormalizeExampleSqlSignature(item.CorrectedSql), ConnectionKnowledgeStore.NormalizeExampleSqlSignature(candidate.CorrectedSql), StringComparison.OrdinalIgnoreCase)).
                    ToList()
                Return If(matches.Count = 1, matches(0).Id, "")
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Returns the first value that is not blank, trimmed. When every value is blank the result is
    ''' Nothing rather than an empty string; only a null array gives "".
    ''' </summary>
    Private Shared Function FirstNonEmpty(ParamArray values() As String) As String
        If values Is Nothing Then
            Return ""
        End If
        Return values.
            FirstOrDefault(Function(value) Not String.IsNullOrWhiteSpace(value))?.
            Trim()
    End Function

    ''' <summary>
    ''' Builds a key of the form "legacy:&lt;chat&gt;|&lt;conversation&gt;|&lt;signature&gt;",
    ''' taking the signature from the first non-blank of the failed SQL, SQL, corrected SQL, the two
    ''' request fields, or the id. For example, chat " c1 ", a null conversation and Sql "SELECT 1"
    ''' give "legacy:c1||" followed by the normalized signature of "SELECT 1".
    ''' </summary>
    Private Shared Function BuildLegacyIncidentKey(candidate As KnowledgeLearningCandidate) As String
        Dim failedSql = FirstNonEmpty(candidate.FailedSql, candidate.Sql, candidate.CorrectedSql,
                                      candidate.EffectiveUserRequest, candidate.UserRequest, candidate.Id)
        Return $"legacy:{(If(candidate.SourceChatId, "")).Trim()}|{(If(candidate.ConversationInstanceId, "")).Trim()}|{ConnectionKnowledgeStore.NormalizeExampleSqlSignature(failedSql)}"
    End Function
End Class
