' These shared helpers turn stored knowledge lists into capped lists without duplicates, and they
' merge two records already judged to describe the same item. Each Deduplicate function starts an
' empty result list and gives every input item, passed through its Clone helper, to the matching
' Upsert helper together with that list. All of them except the example-report one then sort the
' result and cut it to a fixed size. The Merge functions build one record from a current and an
' incoming record by fixed rules: most text fields go through PreferLongerText with the incoming
' value first, while disable and quarantine markers put the current value first. Counts are added
' after a floor is applied, first-seen dates use MinNonDefaultDate and last-seen dates use
' MaxNonDefaultDate, and flags are ORed, so a flag set on either side stays set.
Partial Public Class ConnectionKnowledgeStore
    ''' <summary>
    ''' The result keeps whatever order the upserts leave, because this is the only Deduplicate
    ''' function here with no sort and no cap.
    ''' </summary>
    Private Shared Function DeduplicateExampleReports(queries As IEnumerable(Of KnowledgeExampleReport)) As List(Of KnowledgeExampleReport)
        Dim normalized As New List(Of KnowledgeExampleReport)()

        ' A Nothing input gives an empty list, not Nothing, so callers can enumerate the result
        ' without a null check.
        If queries Is Nothing Then
            Return normalized
        End If

        For Each query In queries
            ' Unlike the candidate and vocabulary versions, nothing filters out null or blank
            ' items here. Every item goes through CloneExampleReport before it is upserted.
            UpsertExampleReport(normalized, CloneExampleReport(query))
        Next

        Return normalized
    End Function

    Private Shared Function DeduplicateSuccessfulQueries(queries As IEnumerable(Of KnowledgeSuccessfulQuery)) As List(Of KnowledgeSuccessfulQuery)
        Dim normalized As New List(Of KnowledgeSuccessfulQuery)()

        If queries Is Nothing Then
            Return normalized
        End If

        For Each query In queries
            ' Upserting happens before the cap, so duplicates collapse first and do not use up any
            ' of the 200 slots.
            UpsertSuccessfulQuery(normalized, CloneSuccessfulQuery(query))
        Next

        ' Orders by LastUsedAtUtc, newest first, and breaks ties by CreatedAtUtc, newest first,
        ' then keeps the first 200. For example, if 250 distinct queries remain after upserting,
        ' the 50 used least recently are dropped.
        Return normalized _
            .OrderByDescending(Function(query) query.LastUsedAtUtc) _
            .ThenByDescending(Function(query) query.CreatedAtUtc) _
            .Take(200) _
            .ToList()
    End Function

    Private Shared Function DeduplicateLearningCandidates(candidates As IEnumerable(Of KnowledgeLearningCandidate)) As List(Of KnowledgeLearningCandidate)
        Dim normalized As New List(Of KnowledgeLearningCandidate)()

        If candidates Is Nothing Then
            Return normalized
        End If

        For Each candidate In candidates
            ' A candidate is dropped when it is Nothing, or when FailedSql, Sql, UserRequest and
            ' EffectiveUserRequest are all blank or whitespace. A candidate whose only filled
            ' field is Notes, for example, is discarded before upserting.
            If candidate Is Nothing Then Continue For
            If String.IsNullOrWhiteSpace(candidate.FailedSql) AndAlso
               String.IsNullOrWhiteSpace(candidate.Sql) AndAlso
               String.IsNullOrWhiteSpace(candidate.UserRequest) AndAlso
               String.IsNullOrWhiteSpace(candidate.EffectiveUserRequest) Then
                Continue For
            End If
            UpsertLearningCandidate(normalized, CloneLearningCandidate(candidate))
        Next

        ' The first sort key is 0 for the state "pending_review" (compared case-insensitively) and
        ' 1 for any other state, so pending candidates come first. Within each group, the newest
        ' LastObservedAtUtc comes first, then the newest CreatedAtUtc. Because the 500 cap is
        ' applied after this ordering, 600 pending candidates would push out every non-pending
        ' one.
        Return normalized _
            .OrderBy(Function(candidate) If(String.Equals(candidate.State, "pending_review", StringComparison.OrdinalIgnoreCase), 0, 1)) _
            .ThenByDescending(Function(candidate) candidate.LastObservedAtUtc) _
            .ThenByDescending(Function(candidate) candidate.CreatedAtUtc) _
            .Take(500) _
            .ToList()
    End Function

    Private Shared Function DeduplicateUserMemories(memories As IEnumerable(Of KnowledgeUserMemory)) As List(Of KnowledgeUserMemory)
        Dim normalized As New List(Of KnowledgeUserMemory)()

        If memories Is Nothing Then
            Return normalized
        End If

        For Each memory In memories
            ' No null filter is applied to memories before CloneUserMemory and the upsert.
            UpsertUserMemory(normalized, CloneUserMemory(memory))
        Next

        ' Only CreatedAtUtc decides which 200 memories stay: the newest are kept and older ones
        ' are dropped.
        Return normalized _
            .OrderByDescending(Function(memory) memory.CreatedAtUtc) _
            .Take(200) _
            .ToList()
    End Function


    Private Shared Function DeduplicateSchemaVocabulary(entries As IEnumerable(Of KnowledgeSchemaVocabularyEntry)) As List(Of KnowledgeSchemaVocabularyEntry)
        Dim normalized As New List(Of KnowledgeSchemaVocabularyEntry)()

        If entries Is Nothing Then
            Return normalized
        End If

        For Each entry In entries
            ' An entry with no Term is skipped, because Term is the sort key below.
            If entry Is Nothing OrElse String.IsNullOrWhiteSpace(entry.Term) Then Continue For
            UpsertSchemaVocabularyEntry(normalized, CloneSchemaVocabularyEntry(entry))
        Next

        ' Entries are sorted alphabetically by Term, ignoring case, so the 500 cap drops the terms
        ' that sort last, not the oldest ones. With 501 entries, the one whose Term sorts last is
        ' lost.
        Return normalized _
            .OrderBy(Function(entry) entry.Term, StringComparer.OrdinalIgnoreCase) _
            .Take(500) _
            .ToList()
    End Function


    Private Shared Function MergeJoinRules(current As KnowledgeJoinRule, incoming As KnowledgeJoinRule) As KnowledgeJoinRule
        ' The Id always comes from current, so the merged rule keeps its existing identity. All
        ' text fields pass incoming first to PreferLongerText. JoinType is normalized after that
        ' choice is made.
        Dim merged As New KnowledgeJoinRule() With {
            .Id = current.Id,
            .Source = PreferLongerText(incoming.Source, current.Source),
            .FromTable = PreferLongerText(incoming.FromTable, current.FromTable),
            .FromColumn = PreferLongerText(incoming.FromColumn, current.FromColumn),
            .JoinType = NormalizeJoinType(PreferLongerText(incoming.JoinType, current.JoinType)),
            .ToTable = PreferLongerText(incoming.ToTable, current.ToTable),
            .ToColumn = PreferLongerText(incoming.ToColumn, current.ToColumn),
            .AppliesWhen = PreferLongerText(incoming.AppliesWhen, current.AppliesWhen),
            .Notes = PreferLongerText(incoming.Notes, current.Notes),
            .JoinStatement = PreferLongerText(incoming.JoinStatement, current.JoinStatement)
        }

        ' Enabled and preferred are ORed, so merging can set these flags but never clear them.
        merged.IsEnabled = incoming.IsEnabled OrElse current.IsEnabled
        merged.IsPreferred = incoming.IsPreferred OrElse current.IsPreferred
        ' The incoming discovery time wins whenever it has a value; current's is used only when
        ' incoming's is Nothing.
        merged.DiscoveredAtUtc = If(incoming.DiscoveredAtUtc, current.DiscoveredAtUtc)
        ' The argument order is reversed for quarantine data: current's timestamp, reason and
        ' fingerprint come first. An existing quarantine therefore stays in place, and incoming
        ' fills it in only where current has none.
        merged.QuarantinedAtUtc = If(current.QuarantinedAtUtc, incoming.QuarantinedAtUtc)
        merged.QuarantineReason = PreferLongerText(current.QuarantineReason, incoming.QuarantineReason)
        merged.QuarantineSchemaFingerprint = PreferLongerText(current.QuarantineSchemaFingerprint, incoming.QuarantineSchemaFingerprint)

        Return merged
    End Function

    Private Shared Function MergeLearnedJoinEvidence(current As KnowledgeLearnedJoinEvidence, incoming As KnowledgeLearnedJoinEvidence) As KnowledgeLearnedJoinEvidence
        ' The merge starts from a clone of current, so any field not reassigned below keeps
        ' current's value.
        Dim merged = CloneLearnedJoinEvidence(current)

        ' Each side's count is floored at 0 before the two are added. For example, current 3 plus
        ' incoming -1 gives 3 + 0 = 3, so a negative stored value cannot reduce the total.
        merged.ImportedVdmEvidenceCount = Math.Max(0, current.ImportedVdmEvidenceCount) +
                                          Math.Max(0, incoming.ImportedVdmEvidenceCount)
        merged.SuccessfulQueryEvidenceCount = Math.Max(0, current.SuccessfulQueryEvidenceCount) +
                                              Math.Max(0, incoming.SuccessfulQueryEvidenceCount)
        merged.RepairEvidenceCount = Math.Max(0, current.RepairEvidenceCount) +
                                     Math.Max(0, incoming.RepairEvidenceCount)
        merged.FirstSeenAtUtc = MinNonDefaultDate(current.FirstSeenAtUtc, incoming.FirstSeenAtUtc)
        ' The two last-seen times and DateTime.UtcNow are all passed to MaxNonDefaultDate.
        ' First-seen, on the other hand, takes the earlier non-default time of the two records.
        merged.LastSeenAtUtc = MaxNonDefaultDate(current.LastSeenAtUtc, incoming.LastSeenAtUtc, DateTime.UtcNow)
        merged.State = ChooseLearnedJoinState(current.State, incoming.State)
        ' The promoted rule id puts current first, while the last-source fields put incoming
        ' first, so they describe the most recent observation.
        merged.PromotedJoinRuleId = PreferLongerText(current.PromotedJoinRuleId, incoming.PromotedJoinRuleId)
        merged.LastSourceKind = PreferLongerText(incoming.LastSourceKind, current.LastSourceKind)
        merged.LastSourceName = PreferLongerText(incoming.LastSourceName, current.LastSourceName)
        ' The sources are cloned from both sides, joined with current's first, and normalized into
        ' one collection.
        merged.Sources = NormalizeLearnedJoinSources(CloneLearnedJoinSources(current.Sources).Concat(CloneLearnedJoinSources(incoming.Sources)))
        ' The confidence score is computed from the merged record itself, so it must stay after
        ' every assignment above. Moving it earlier would score counts, dates and sources that
        ' have not been merged yet.
        merged.ConfidenceScore = ComputeLearnedJoinConfidence(merged)

        Return merged
    End Function

    Private Shared Function MergeExampleReports(current As KnowledgeExampleReport, incoming As KnowledgeExampleReport) As KnowledgeExampleReport
        ' When incoming is a VDM example report, its source-derived fields replace current's
        ' outright. They are trimmed, and even blank values are taken, so a blank incoming
        ' FinishedReportXml clears current's value. EmbeddedExpressions likewise come only from
        ' incoming.
        If IsVdmExampleReport(incoming) Then
            Return New KnowledgeExampleReport() With {
                .Id = current.Id,
                .Name = PreferLongerText(incoming.Name, current.Name),
                .Description = PreferLongerText(incoming.Description, current.Description),
                .UserRequest = PreferLongerText(incoming.UserRequest, current.UserRequest),
                .SqlTemplate = If(String.IsNullOrWhiteSpace(incoming.SourceSqlTemplate),
                    PreferLongerText(incoming.SqlTemplate, current.SqlTemplate),
                    incoming.SqlTemplate),
                .SourceSqlTemplate = If(String.IsNullOrWhiteSpace(incoming.SourceSqlTemplate), current.SourceSqlTemplate, incoming.SourceSqlTemplate),
                .SourceSqlSha256 = If(String.IsNullOrWhiteSpace(incoming.SourceSqlTemplate), current.SourceSqlSha256, incoming.SourceSqlSha256),
                .SourceKind = NormalizeExampleSourceKind(incoming.SourceKind),
                .SourceViewName = (If(incoming.SourceViewName, "")).Trim(),
                .SourceFilePath = (If(incoming.SourceFilePath, "")).Trim(),
                .FinishedReportDescription = (If(incoming.FinishedReportDescription, "")).Trim(),
                .FinishedReportXml = (If(incoming.FinishedReportXml, "")).Trim(),
                .VisualizeDescription = (If(incoming.VisualizeDescription, "")).Trim(),
                .VisualizeXml = (If(incoming.VisualizeXml, "")).Trim(),
                .EmbeddedExpressions = CloneEmbeddedExpressions(incoming.EmbeddedExpressions),
                .Parameters = ChooseKnowledgeParameters(incoming.Parameters, current.Parameters),
                .VariableFilters = ChooseKnowledgeVariableFilters(incoming.VariableFilters, current.VariableFilters)
            }
        End If

        ' This non-VDM path merges field by field, passing incoming first to PreferLongerText.
        ' SourceKind is normalized on both sides before that comparison.
        Return New KnowledgeExampleReport() With {
            .Id = current.Id,
            .Name = PreferLongerText(incoming.Name, current.Name),
            .Description = PreferLongerText(incoming.Description, current.Description),
            .UserRequest = PreferLongerText(incoming.UserRequest, current.UserRequest),
            .SqlTemplate = PreferLongerText(incoming.SqlTemplate, current.SqlTemplate),
            .SourceSqlTemplate = If(String.IsNullOrWhiteSpace(incoming.SourceSqlTemplate), current.SourceSqlTemplate, incoming.SourceSqlTemplate),
            .SourceSqlSha256 = If(String.IsNullOrWhiteSpace(incoming.SourceSqlTemplate), current.SourceSqlSha256, incoming.SourceSqlSha256),
            .SourceKind = PreferLongerText(NormalizeExampleSourceKind(incoming.SourceKind), NormalizeExampleSourceKind(current.SourceKind)),
            .SourceViewName = PreferLongerText(incoming.SourceViewName, current.SourceViewName),
            .SourceFilePath = PreferLongerText(incoming.SourceFilePath, current.SourceFilePath),
            .FinishedReportDescription = PreferLongerText(incoming.FinishedReportDescription, current.FinishedReportDescription),
            .FinishedReportXml = PreferLongerText(incoming.FinishedReportXml, current.FinishedReportXml),
            .VisualizeDescription = PreferLongerText(incoming.VisualizeDescription, current.VisualizeDescription),
            .VisualizeXml = PreferLongerText(incoming.VisualizeXml, current.VisualizeXml),
            .EmbeddedExpressions = If(NormalizeEmbeddedExpressions(incoming.EmbeddedExpressions).Count > 0,
                                     CloneEmbeddedExpressions(incoming.EmbeddedExpressions),
                                     CloneEmbeddedExpressions(current.EmbeddedExpressions)),
            .Parameters = ChooseKnowledgeParameters(incoming.Parameters, current.Parameters),
            .VariableFilters = ChooseKnowledgeVariableFilters(incoming.VariableFilters, current.VariableFilters)
        }
    End Function


    Private Shared Function MergeSuccessfulQueries(current As KnowledgeSuccessfulQuery, incoming As KnowledgeSuccessfulQuery, Optional preferIncomingRepresentative As Boolean = False) As KnowledgeSuccessfulQuery
        Dim merged = CloneSuccessfulQuery(current)
        Dim incomingClone = CloneSuccessfulQuery(incoming)
        ' The representative supplies Description, Sql, ResultColumns and PatternSignature, and it
        ' takes first place when choosing parameters. This keeps those values from a single query
        ' instead of mixing parts of two. With preferIncomingRepresentative set, incoming is used
        ' without asking ChooseRepresentativeSuccessfulQuery.
        Dim representative = If(preferIncomingRepresentative, incomingClone, ChooseRepresentativeSuccessfulQuery(merged, incomingClone))

        Dim mergedQuery As New KnowledgeSuccessfulQuery() With {
            .Id = merged.Id,
            .CreatedAtUtc = MinNonDefaultDate(merged.CreatedAtUtc, incomingClone.CreatedAtUtc),
            .LastUsedAtUtc = MaxNonDefaultDate(merged.LastUsedAtUtc, incomingClone.LastUsedAtUtc, DateTime.UtcNow),
            .UseCount = Math.Max(1, merged.UseCount) + Math.Max(1, incomingClone.UseCount),
            .VariantCount = Math.Max(1, merged.VariantCount) + 1,
            .UserRequest = PreferLongerText(incomingClone.UserRequest, merged.UserRequest),
            .RequestSignature = PreferLongerText(incomingClone.RequestSignature, merged.RequestSignature),
            .ProviderKind = PreferLongerText(incomingClone.ProviderKind, merged.ProviderKind),
            .ProviderVersion = PreferLongerText(incomingClone.ProviderVersion, merged.ProviderVersion),
            .SchemaFingerprint = PreferLongerText(incomingClone.SchemaFingerprint, merged.SchemaFingerprint),
            .OutputShapeSignature = PreferLongerText(incomingClone.OutputShapeSignature, merged.OutputShapeSignature),
            .JoinSkeletonSignature = PreferLongerText(incomingClone.JoinSkeletonSignature, merged.JoinSkeletonSignature),
            .ValidationSource = PreferLongerText(incomingClone.ValidationSource, merged.ValidationSource),
            .ResultRowCount = Math.Max(merged.ResultRowCount, incomingClone.ResultRowCount),
            .ValidationHistory = MergeSuccessfulQueryValidationHistory(merged.ValidationHistory, incomingClone.ValidationHistory),
            .ConfidenceScore = Math.Max(merged.ConfidenceScore, incomingClone.ConfidenceScore),
            .RepairLineage = PreferLongerText(incomingClone.RepairLineage, merged.RepairLineage)
        }

        ' Current's disable timestamp and reason take priority, so an already disabled query stays
        ' disabled after a merge.
        mergedQuery.DisabledAtUtc = If(merged.DisabledAtUtc, incomingClone.DisabledAtUtc)
        mergedQuery.DisabledReason = PreferLongerText(merged.DisabledReason, incomingClone.DisabledReason)
        mergedQuery.Title = PreferLongerText(incomingClone.Title, merged.Title)
        mergedQuery.Description = representative.Description.Trim()
        ' Search phrases from both sides are joined, current's first, and normalized into one set.
        mergedQuery.SearchPhrases = NormalizeKnowledgeSearchPhrases(merged.SearchPhrases.Concat(incomingClone.SearchPhrases))
        mergedQuery.OutputSummary = PreferLongerText(incomingClone.OutputSummary, merged.OutputSummary)
        mergedQuery.FilterSummary = PreferLongerText(incomingClone.FilterSummary, merged.FilterSummary)
        mergedQuery.Explanation = PreferLongerText(incomingClone.Explanation, merged.Explanation)
        mergedQuery.Sql = representative.Sql.Trim()
        mergedQuery.ResultColumns = NormalizeResultColumns(representative.ResultColumns)
        mergedQuery.PatternSignature = BuildSuccessfulQueryPatternSignature(representative)
        ' The filter shape is extracted from each input's Sql, not from the representative's. A
        ' representative taken from current can therefore still get incoming's filter shape.
        mergedQuery.LastSeenFilterSummary = PreferLongerText(ExtractFilterShape(incomingClone.Sql), ExtractFilterShape(merged.Sql))
        ' Parameters are chosen in a nested order: the representative's first, then incoming's,
        ' then current's. Variable filters follow the same order.
        mergedQuery.Parameters = ChooseKnowledgeParameters(representative.Parameters, ChooseKnowledgeParameters(incomingClone.Parameters, merged.Parameters))
        mergedQuery.VariableFilters = ChooseKnowledgeVariableFilters(representative.VariableFilters, ChooseKnowledgeVariableFilters(incomingClone.VariableFilters, merged.VariableFilters))
        ' The promotion flag is ORed, and the promoted id and name put current first, so an
        ' existing promotion link is kept.
        mergedQuery.IsPromotedToExampleReport = merged.IsPromotedToExampleReport OrElse incomingClone.IsPromotedToExampleReport
        mergedQuery.PromotedExampleReportId = PreferLongerText(merged.PromotedExampleReportId, incomingClone.PromotedExampleReportId)
        mergedQuery.PromotedExampleReportName = PreferLongerText(merged.PromotedExampleReportName, incomingClone.PromotedExampleReportName)
        ' MaxNullableDate keeps the later of the two prompt times and the later of the two decline
        ' times.
        mergedQuery.ExamplePromotionPromptedAtUtc = MaxNullableDate(merged.ExamplePromotionPromptedAtUtc, incomingClone.ExamplePromotionPromptedAtUtc)
        mergedQuery.ExamplePromotionDeclinedAtUtc = MaxNullableDate(merged.ExamplePromotionDeclinedAtUtc, incomingClone.ExamplePromotionDeclinedAtUtc)

        Return mergedQuery
    End Function


    Private Shared Function MergeRepairLessons(current As KnowledgeRepairLesson, incoming As KnowledgeRepairLesson) As KnowledgeRepairLesson
        ' Both lessons are cloned first, and every field below reads only from the clones.
        Dim currentClone = CloneRepairLesson(current)
        Dim incomingClone = CloneRepairLesson(incoming)
        ' Each EvidenceCount is floored at 1 before adding, so two lessons that both record 0
        ' merge to 2, which counts each side as at least one observation.
        Dim mergedEvidenceCount = Math.Max(1, currentClone.EvidenceCount) + Math.Max(1, incomingClone.EvidenceCount)
        Return New KnowledgeRepairLesson() With {
            .Id = If(String.IsNullOrWhiteSpace(currentClone.Id), incomingClone.Id, currentClone.Id),
            .ConnectionName = PreferLongerText(incomingClone.ConnectionName, currentClone.ConnectionName),
            .ProfileName = PreferLongerText(incomingClone.ProfileName, currentClone.ProfileName),
            .CreatedAtUtc = MinNonDefaultDate(currentClone.CreatedAtUtc, incomingClone.CreatedAtUtc),
            .LastUsedAtUtc = MaxNonDefaultDate(currentClone.LastUsedAtUtc, incomingClone.LastUsedAtUtc, DateTime.UtcNow),
            .EvidenceCount = mergedEvidenceCount,
            .LessonKind = NormalizeRepairLessonKind(PreferLongerText(incomingClone.LessonKind, currentClone.LessonKind)),
            .Guidance = PreferLongerText(incomingClone.Guidance, currentClone.Guidance),
            .FailedSql = PreferLongerText(incomingClone.FailedSql, currentClone.FailedSql),
            .FailedSqlFragment = PreferLongerText(incomingClone.FailedSqlFragment, currentClone.FailedSqlFragment),
            .CorrectedSql = PreferLongerText(incomingClone.CorrectedSql, currentClone.CorrectedSql),
            .CorrectedSqlFragment = PreferLongerText(incomingClone.CorrectedSqlFragment, currentClone.CorrectedSqlFragment),
            .ValidatorIssueSummary = PreferLongerText(incomingClone.ValidatorIssueSummary, currentClone.ValidatorIssueSummary),
            .AffectedTable = PreferLongerText(incomingClone.AffectedTable, currentClone.AffectedTable),
            .AffectedColumn = PreferLongerText(incomingClone.AffectedColumn, currentClone.AffectedColumn),
            .ProviderKind = PreferLongerText(incomingClone.ProviderKind, currentClone.ProviderKind),
            .ProviderVersion = PreferLongerText(incomingClone.ProviderVersion, currentClone.ProviderVersion),
            .SchemaFingerprint = PreferLongerText(incomingClone.SchemaFingerprint, currentClone.SchemaFingerprint),
            .SourceRequestSignature = PreferLongerText(incomingClone.SourceRequestSignature, currentClone.SourceRequestSignature),
            .ValidationSource = PreferLongerText(incomingClone.ValidationSource, currentClone.ValidationSource),
            .ValidatedAtUtc = MaxNullableDate(currentClone.ValidatedAtUtc, incomingClone.ValidatedAtUtc),
            .ValidationResultRowCount = Math.Max(currentClone.ValidationResultRowCount, incomingClone.ValidationResultRowCount),
            .DisabledAtUtc = If(currentClone.DisabledAtUtc, incomingClone.DisabledAtUtc),
            .DisabledReason = PreferLongerText(currentClone.DisabledReason, incomingClone.DisabledReason),
            .ConfidenceScore = Math.Max(currentClone.ConfidenceScore, incomingClone.ConfidenceScore)
        }
    End Function

    Private Shared Function MergeLearningCandidates(current As KnowledgeLearningCandidate, incoming As KnowledgeLearningCandidate) As KnowledgeLearningCandidate
        Dim currentClone = CloneLearningCandidate(current)
        Dim incomingClone = CloneLearningCandidate(incoming)
        Dim mergedEvidenceCount = Math.Max(1, currentClone.EvidenceCount) + Math.Max(1, incomingClone.EvidenceCount)
        ' The state is settled by ChooseLearningCandidateState before the record is built. The
        ' field rules then follow the lesson merge: the Id falls back from current to incoming,
        ' evidence is floored at 1 and added, and text fields put incoming first.
        Dim mergedState = ChooseLearningCandidateState(currentClone.State, incomingClone.State)
        Return New KnowledgeLearningCandidate() With {
            .Id = If(String.IsNullOrWhiteSpace(currentClone.Id), incomingClone.Id, currentClone.Id),
            .CreatedAtUtc = MinNonDefaultDate(currentClone.CreatedAtUtc, incomingClone.CreatedAtUtc),
            .LastObservedAtUtc = MaxNonDefaultDate(currentClone.LastObservedAtUtc, incomingClone.LastObservedAtUtc, DateTime.UtcNow),
            .EvidenceCount = mergedEvidenceCount,
            .CandidateKind = NormalizeLearningCandidateKind(PreferLongerText(incomingClone.CandidateKind, currentClone.CandidateKind)),
            .State = mergedState,
            .IncidentKey = PreferLongerText(incomingClone.IncidentKey, currentClone.IncidentKey),
            .ArchivedReason = PreferLongerText(incomingClone.ArchivedReason, currentClone.ArchivedReason),
            .SourceEventType = PreferLongerText(incomingClone.SourceEventType, currentClone.SourceEventType),
            .SourceChatId = PreferLongerText(incomingClone.SourceChatId, currentClone.SourceChatId),
            .ConversationInstanceId = PreferLongerText(incomingClone.ConversationInstanceId, currentClone.ConversationInstanceId),
            .UserRequest = PreferLongerText(incomingClone.UserRequest, currentClone.UserRequest),
            .EffectiveUserRequest = PreferLongerText(incomingClone.EffectiveUserRequest, currentClone.EffectiveUserRequest),
            .QueryAction = PreferLongerText(incomingClone.QueryAction, currentClone.QueryAction),
            .ReasonCode = PreferLongerText(incomingClone.ReasonCode, currentClone.ReasonCode),
            .ValidationSource = PreferLongerText(incomingClone.ValidationSource, currentClone.ValidationSource),
            .IssueSummary = PreferLongerText(incomingClone.IssueSummary, currentClone.IssueSummary),
            .FailedSql = PreferLongerText(incomingClone.FailedSql, currentClone.FailedSql),
            .CorrectedSql = PreferLongerText(incomingClone.CorrectedSql, currentClone.CorrectedSql),
            .Sql = PreferLongerText(incomingClone.Sql, currentClone.Sql),
            .AssistantExplanation = PreferLongerText(incomingClone.AssistantExplanation, currentClone.AssistantExplanation),
            .ProviderKind = PreferLongerText(incomingClone.ProviderKind, currentClone.ProviderKind),
            .ProviderVersion = PreferLongerText(incomingClone.ProviderVersion, currentClone.ProviderVersion),
            .SchemaFingerprint = PreferLongerText(incomingClone.SchemaFingerprint, currentClone.SchemaFingerprint),
            .ResultRowCount = Math.Max(currentClone.ResultRowCount, incomingClone.ResultRowCount),
            .PromotionTargetKind = PreferLongerText(incomingClone.PromotionTargetKind, currentClone.PromotionTargetKind),
            .PromotionTargetId = PreferLongerText(incomingClone.PromotionTargetId, currentClone.PromotionTargetId),
            .SuggestedFixtureJson = PreferLongerText(incomingClone.SuggestedFixtureJson, currentClone.SuggestedFixtureJson),
            .Notes = PreferLongerText(incomingClone.Notes, currentClone.Notes),
            .ConfidenceScore = Math.Max(currentClone.ConfidenceScore, incomingClone.ConfidenceScore)
        }
    End Function

End Class
