' Cleans up a connection knowledge profile and its child records so that later code can rely on
' non-null lists, trimmed strings, filled-in ids and timestamps, and counts and scores held within
' set ranges. NormalizeProfile works through each collection in place and stamps the profile with
' the store's _connectionName. It hands learned join evidence to DeduplicateLearnedJoinEvidence,
' which returns a new merged and capped list. Context limits are rebuilt through
' NormalizeContextLimits and ClampLimit. DeduplicateJoinRules and DeduplicateRepairLessons build
' new capped lists from the results of their clone helpers, merging entries through the upsert
' helpers.
Partial Public Class ConnectionKnowledgeStore

    ''' <summary>
    ''' Mutates the given profile in place rather than returning a copy. ConnectionName is always
    ''' overwritten with this store's _connectionName, so a profile that names a different
    ''' connection is rebound to this one. Each nullable string is turned into an empty string
    ''' before trimming, so no string field handled here is left Nothing.
    ''' </summary>
    Private Sub NormalizeProfile(profile As ConnectionKnowledgeProfile)
        profile.ConnectionName = _connectionName
        profile.AgentInstructions = If(profile.AgentInstructions, "").Trim()
        profile.SchemaDiscoveryInstructions = If(profile.SchemaDiscoveryInstructions, "").Trim()
        profile.SchemaDiscoveryQuery = If(profile.SchemaDiscoveryQuery, "").Trim()
        profile.PreferredJoinDiscoveryQuery = If(profile.PreferredJoinDiscoveryQuery, "").Trim()
        profile.PreferredJoinRulesSourceQuery = If(profile.PreferredJoinRulesSourceQuery, "").Trim()
        ' Trimming runs first, so a discovery query made only of whitespace also counts as absent
        ' here. Without a discovery query, the rules source query and its last-refresh time are
        ' cleared too.
        If String.IsNullOrWhiteSpace(profile.PreferredJoinDiscoveryQuery) Then
            profile.PreferredJoinRulesSourceQuery = ""
            profile.PreferredJoinRulesLastRefreshedAtUtc = Nothing
        End If
        ' ReportBuilderPrompt is overwritten with the trimmed AgentInstructions on every pass, so
        ' any different value it held is lost and the two always match afterwards.
        profile.ReportBuilderPrompt = profile.AgentInstructions
        ' Null collections become empty lists so that the loops below, and any code that reads the
        ' profile afterwards, can enumerate them without null checks.
        If profile.JoinRules Is Nothing Then profile.JoinRules = New List(Of KnowledgeJoinRule)()
        If profile.LearnedJoinEvidence Is Nothing Then profile.LearnedJoinEvidence = New List(Of KnowledgeLearnedJoinEvidence)()
        If profile.ExampleReports Is Nothing Then profile.ExampleReports = New List(Of KnowledgeExampleReport)()
        If profile.SuccessfulQueries Is Nothing Then profile.SuccessfulQueries = New List(Of KnowledgeSuccessfulQuery)()
        If profile.RepairLessons Is Nothing Then profile.RepairLessons = New List(Of KnowledgeRepairLesson)()
        If profile.UserMemories Is Nothing Then profile.UserMemories = New List(Of KnowledgeUserMemory)()
        If profile.SchemaVocabulary Is Nothing Then profile.SchemaVocabulary = New List(Of KnowledgeSchemaVocabularyEntry)()
        ' Always assigns a fresh limits object, even when the stored one was already valid.
        profile.ContextLimits = NormalizeContextLimits(profile.ContextLimits)
        If profile.PayloadOptimizationRecords Is Nothing Then
            profile.PayloadOptimizationRecords = New List(Of KnowledgePayloadOptimizationRecord)()
        End If
        If profile.RetrievalOutcomeRecords Is Nothing Then
            profile.RetrievalOutcomeRecords = New List(Of KnowledgeRetrievalOutcomeRecord)()
        End If
        If profile.LearningCandidates Is Nothing Then
            profile.LearningCandidates = New List(Of KnowledgeLearningCandidate)()
        End If
        For Each rule In profile.JoinRules
            ' A blank or missing Id gets a new GUID in "N" format, 32 hex digits with no hyphens,
            ' which is the same format used for every other record kind below.
            rule.Id = If(Not String.IsNullOrWhiteSpace(rule.Id), rule.Id, Guid.NewGuid().ToString("N"))
            rule.Source = NormalizeRuleSource(rule.Source)
            rule.FromTable = If(rule.FromTable, "").Trim()
            rule.FromColumn = If(rule.FromColumn, "").Trim()
            rule.JoinType = NormalizeJoinType(rule.JoinType)
            rule.ToTable = If(rule.ToTable, "").Trim()
            rule.ToColumn = If(rule.ToColumn, "").Trim()
            rule.AppliesWhen = If(rule.AppliesWhen, "").Trim()
            rule.Notes = If(rule.Notes, "").Trim()
            ' Built last, so the statement reflects the trimmed table and column names and the
            ' normalized join type, not the raw stored values.
            rule.JoinStatement = BuildJoinStatement(rule)
        Next
        ' Learned join evidence is replaced by a new deduplicated, ranked and capped list. Join
        ' rules, by contrast, are only cleaned in place here and are not deduplicated.
        profile.LearnedJoinEvidence = DeduplicateLearnedJoinEvidence(profile.LearnedJoinEvidence)
        For Each example In profile.ExampleReports
            example.Id = If(Not String.IsNullOrWhiteSpace(example.Id), example.Id, Guid.NewGuid().ToString("N"))
            example.Name = If(example.Name, "").Trim()
            example.Description = If(example.Description, "").Trim()
            example.UserRequest = If(example.UserRequest, "").Trim()
            example.SqlTemplate = If(example.SqlTemplate, "").Trim()
            ' These two source fields are null-coalesced but not trimmed, so their exact stored
            ' characters, including leading and trailing whitespace, are kept.
            example.SourceSqlTemplate = If(example.SourceSqlTemplate, "")
            example.SourceSqlSha256 = If(example.SourceSqlSha256, "")
            example.SourceKind = NormalizeExampleSourceKind(example.SourceKind)
            example.SourceViewName = If(example.SourceViewName, "").Trim()
            example.SourceFilePath = If(example.SourceFilePath, "").Trim()
            example.FinishedReportDescription = If(example.FinishedReportDescription, "").Trim()
            example.FinishedReportXml = If(example.FinishedReportXml, "").Trim()
            example.VisualizeDescription = If(example.VisualizeDescription, "").Trim()
            example.VisualizeXml = If(example.VisualizeXml, "").Trim()
            ' The embedded expressions, parameters and variable filters are reassigned from helper
            ' results instead of being edited field by field.
            example.EmbeddedExpressions = NormalizeEmbeddedExpressions(example.EmbeddedExpressions)
            example.Parameters = CloneKnowledgeParameters(example.Parameters)
            example.VariableFilters = CloneKnowledgeVariableFilters(example.VariableFilters)
        Next
        For Each successfulQuery In profile.SuccessfulQueries
            successfulQuery.Id = If(Not String.IsNullOrWhiteSpace(successfulQuery.Id), successfulQuery.Id, Guid.NewGuid().ToString("N"))
            ' A DateTime compared with Nothing tests for DateTime.MinValue, meaning the value was
            ' never set. CreatedAtUtc must be filled in before LastUsedAtUtc, because the
            ' last-used time falls back to it. When both are unset, both end up with the same
            ' current UTC time.
            successfulQuery.CreatedAtUtc = If(successfulQuery.CreatedAtUtc = Nothing, DateTime.UtcNow, successfulQuery.CreatedAtUtc)
            successfulQuery.LastUsedAtUtc = If(successfulQuery.LastUsedAtUtc = Nothing, successfulQuery.CreatedAtUtc, successfulQuery.LastUsedAtUtc)
            ' A stored query counts as used at least once and as having at least one variant. For
            ' example, 0 or -3 becomes 1, while 7 stays 7.
            successfulQuery.UseCount = Math.Max(1, successfulQuery.UseCount)
            successfulQuery.VariantCount = Math.Max(1, successfulQuery.VariantCount)
            successfulQuery.UserRequest = If(successfulQuery.UserRequest, "").Trim()
            ' The signature is derived only when it is blank, and it uses UserRequest after that
            ' field was trimmed on the line above. A stored signature is kept and only trimmed.
            successfulQuery.RequestSignature = If(String.IsNullOrWhiteSpace(successfulQuery.RequestSignature), BuildRequestSignature(successfulQuery.UserRequest), successfulQuery.RequestSignature.Trim())
            successfulQuery.ProviderKind = If(successfulQuery.ProviderKind, "").Trim()
            successfulQuery.ProviderVersion = If(successfulQuery.ProviderVersion, "").Trim()
            successfulQuery.SchemaFingerprint = If(successfulQuery.SchemaFingerprint, "").Trim()
            successfulQuery.OutputShapeSignature = If(String.IsNullOrWhiteSpace(successfulQuery.OutputShapeSignature), BuildSuccessfulQueryShapeSignature(successfulQuery), successfulQuery.OutputShapeSignature.Trim())
            successfulQuery.JoinSkeletonSignature = If(String.IsNullOrWhiteSpace(successfulQuery.JoinSkeletonSignature), BuildSuccessfulQueryJoinSkeletonSignature(successfulQuery.Sql), successfulQuery.JoinSkeletonSignature.Trim())
            successfulQuery.ValidationSource = If(successfulQuery.ValidationSource, "").Trim()
            ' Row counts are floored at zero, so a negative stored count becomes 0.
            successfulQuery.ResultRowCount = Math.Max(0, successfulQuery.ResultRowCount)
            If successfulQuery.ValidationHistory Is Nothing Then successfulQuery.ValidationHistory = New List(Of KnowledgeSuccessfulQueryValidationEvent)()
            ' Clamped to the range 0 to 1. For example, 1.4 becomes 1.0, -0.2 becomes 0.0 and 0.65
            ' is unchanged.
            successfulQuery.ConfidenceScore = Math.Max(0.0R, Math.Min(1.0R, successfulQuery.ConfidenceScore))
            successfulQuery.RepairLineage = If(successfulQuery.RepairLineage, "").Trim()
            successfulQuery.DisabledReason = If(successfulQuery.DisabledReason, "").Trim()
            successfulQuery.Description = If(successfulQuery.Description, "").Trim()
            successfulQuery.Explanation = If(successfulQuery.Explanation, "").Trim()
            successfulQuery.Sql = If(successfulQuery.Sql, "").Trim()
            successfulQuery.ResultColumns = NormalizeResultColumns(successfulQuery.ResultColumns)
            ' Unlike the other signatures, the pattern signature and filter summary are recomputed
            ' on every pass. Both run after Sql was trimmed and ResultColumns was normalized
            ' above.
            successfulQuery.PatternSignature = BuildSuccessfulQueryPatternSignature(successfulQuery)
            successfulQuery.LastSeenFilterSummary = ExtractFilterShape(successfulQuery.Sql)
            successfulQuery.Parameters = CloneKnowledgeParameters(successfulQuery.Parameters)
            successfulQuery.VariableFilters = CloneKnowledgeVariableFilters(successfulQuery.VariableFilters)
            successfulQuery.PromotedExampleReportId = If(successfulQuery.PromotedExampleReportId, "").Trim()
            successfulQuery.PromotedExampleReportName = If(successfulQuery.PromotedExampleReportName, "").Trim()
        Next
        For Each lesson In profile.RepairLessons
            lesson.Id = If(Not String.IsNullOrWhiteSpace(lesson.Id), lesson.Id, Guid.NewGuid().ToString("N"))
            ' A blank connection or profile name on a lesson falls back to this store's connection
            ' name. A name that is present is kept after trimming, even if it differs from the
            ' store's.
            lesson.ConnectionName = If(String.IsNullOrWhiteSpace(lesson.ConnectionName), _connectionName, lesson.ConnectionName.Trim())
            lesson.ProfileName = If(String.IsNullOrWhiteSpace(lesson.ProfileName), _connectionName, lesson.ProfileName.Trim())
            lesson.CreatedAtUtc = If(lesson.CreatedAtUtc = Nothing, DateTime.UtcNow, lesson.CreatedAtUtc)
            lesson.LastUsedAtUtc = If(lesson.LastUsedAtUtc = Nothing, lesson.CreatedAtUtc, lesson.LastUsedAtUtc)
            ' A lesson always carries at least one piece of evidence, so 0 becomes 1.
            lesson.EvidenceCount = Math.Max(1, lesson.EvidenceCount)
            lesson.LessonKind = NormalizeRepairLessonKind(lesson.LessonKind)
            lesson.FailedSql = If(lesson.FailedSql, "").Trim()
            lesson.FailedSqlFragment = If(lesson.FailedSqlFragment, "").Trim()
            lesson.CorrectedSql = If(lesson.CorrectedSql, "").Trim()
            lesson.CorrectedSqlFragment = If(lesson.CorrectedSqlFragment, "").Trim()
            lesson.ValidatorIssueSummary = If(lesson.ValidatorIssueSummary, "").Trim()
            lesson.AffectedTable = If(lesson.AffectedTable, "").Trim()
            lesson.AffectedColumn = If(lesson.AffectedColumn, "").Trim()
            lesson.ProviderKind = If(lesson.ProviderKind, "").Trim()
            lesson.ProviderVersion = If(lesson.ProviderVersion, "").Trim()
            lesson.SchemaFingerprint = If(lesson.SchemaFingerprint, "").Trim()
            lesson.SourceRequestSignature = If(lesson.SourceRequestSignature, "").Trim()
            lesson.ValidationSource = If(lesson.ValidationSource, "").Trim()
            lesson.ValidationResultRowCount = Math.Max(0, lesson.ValidationResultRowCount)
            ' Guidance is generated only when blank, and only after every other lesson field has
            ' been trimmed and normalized, so the builder sees the cleaned values.
            lesson.Guidance = If(String.IsNullOrWhiteSpace(lesson.Guidance), BuildRepairLessonGuidance(lesson), lesson.Guidance.Trim())
            ' Clamped to the range 0 to 1, the same as every other confidence score in the
            ' profile.
            lesson.ConfidenceScore = Math.Max(0.0R, Math.Min(1.0R, lesson.ConfidenceScore))
            lesson.DisabledReason = If(lesson.DisabledReason, "").Trim()
        Next
        For Each memory In profile.UserMemories
            memory.Id = If(Not String.IsNullOrWhiteSpace(memory.Id), memory.Id, Guid.NewGuid().ToString("N"))
            ' Memories get only a creation time; unlike the other record kinds, there is no
            ' last-used time to back-fill here.
            memory.CreatedAtUtc = If(memory.CreatedAtUtc = Nothing, DateTime.UtcNow, memory.CreatedAtUtc)
            memory.Content = If(memory.Content, "").Trim()
            memory.Kind = NormalizeMemoryKind(memory.Kind)
            memory.Importance = NormalizeMemoryImportance(memory.Importance)
            memory.Scope = NormalizeMemoryScope(memory.Scope)
        Next
        For Each vocabularyEntry In profile.SchemaVocabulary
            vocabularyEntry.Id = If(Not String.IsNullOrWhiteSpace(vocabularyEntry.Id), vocabularyEntry.Id, Guid.NewGuid().ToString("N"))
            vocabularyEntry.CreatedAtUtc = If(vocabularyEntry.CreatedAtUtc = Nothing, DateTime.UtcNow, vocabularyEntry.CreatedAtUtc)
            vocabularyEntry.Term = If(vocabularyEntry.Term, "").Trim()
            ' Variants and Notes go through their own normalizers rather than plain trimming,
            ' because they are passed as whole values to those helpers.
            vocabularyEntry.Variants = NormalizeSchemaVocabularyTerms(vocabularyEntry.Variants)
            vocabularyEntry.Scope = NormalizeSchemaVocabularyScope(vocabularyEntry.Scope)
            vocabularyEntry.AppliesTo = If(vocabularyEntry.AppliesTo, "").Trim()
            vocabularyEntry.Notes = NormalizeSchemaVocabularyNotes(vocabularyEntry.Notes)
            vocabularyEntry.Meaning = If(vocabularyEntry.Meaning, "").Trim()
            vocabularyEntry.Units = If(vocabularyEntry.Units, "").Trim()
            vocabularyEntry.RowGrain = If(vocabularyEntry.RowGrain, "").Trim()
            vocabularyEntry.RelationshipMultiplicity = If(vocabularyEntry.RelationshipMultiplicity, "").Trim()
            vocabularyEntry.AggregationGuidance = If(vocabularyEntry.AggregationGuidance, "").Trim()
            vocabularyEntry.EvidenceSource = If(vocabularyEntry.EvidenceSource, "").Trim()
            vocabularyEntry.Source = NormalizeSchemaVocabularySource(vocabularyEntry.Source)
            ' Vocabulary confidence is clamped to the range 0 to 1, the same as queries and
            ' lessons.
            vocabularyEntry.ConfidenceScore = Math.Max(0.0R, Math.Min(1.0R, vocabularyEntry.ConfidenceScore))
        Next
        For Each retrievalOutcome In profile.RetrievalOutcomeRecords
            retrievalOutcome.Id = If(Not String.IsNullOrWhiteSpace(retrievalOutcome.Id), retrievalOutcome.Id, Guid.NewGuid().ToString("N"))
            retrievalOutcome.CandidateKind = NormalizeRetrievalOutcomeCandidateKind(retrievalOutcome.CandidateKind)
            retrievalOutcome.CandidateId = If(retrievalOutcome.CandidateId, "").Trim()
            retrievalOutcome.RequestText = If(retrievalOutcome.RequestText, "").Trim()
            ' When blank, the request signature is rebuilt from the trimmed RequestText, which
            ' uses the same builder as successful queries.
            retrievalOutcome.RequestSignature = If(String.IsNullOrWhiteSpace(retrievalOutcome.RequestSignature), BuildRequestSignature(retrievalOutcome.RequestText), retrievalOutcome.RequestSignature.Trim())
            retrievalOutcome.StageName = If(retrievalOutcome.StageName, "").Trim()
            retrievalOutcome.ProviderKind = If(retrievalOutcome.ProviderKind, "").Trim()
            retrievalOutcome.ProviderVersion = If(retrievalOutcome.ProviderVersion, "").Trim()
            retrievalOutcome.SchemaFingerprint = If(retrievalOutcome.SchemaFingerprint, "").Trim()
            retrievalOutcome.SelectionRole = NormalizeRetrievalOutcomeSelectionRole(retrievalOutcome.SelectionRole)
            retrievalOutcome.SentSection = If(retrievalOutcome.SentSection, "").Trim()
            retrievalOutcome.SelectionReason = If(retrievalOutcome.SelectionReason, "").Trim()
            ' Retrieval evidence counts are floored at 0, not 1, so a record with no evidence
            ' stays valid. Repair lessons and learning candidates, by contrast, are forced to at
            ' least 1.
            retrievalOutcome.EvidenceCount = Math.Max(0, retrievalOutcome.EvidenceCount)
            retrievalOutcome.PositiveEvidenceCount = Math.Max(0, retrievalOutcome.PositiveEvidenceCount)
            retrievalOutcome.NegativeEvidenceCount = Math.Max(0, retrievalOutcome.NegativeEvidenceCount)
            retrievalOutcome.AmbiguousEvidenceCount = Math.Max(0, retrievalOutcome.AmbiguousEvidenceCount)
            retrievalOutcome.FirstSeenAtUtc = If(retrievalOutcome.FirstSeenAtUtc = Nothing, DateTime.UtcNow, retrievalOutcome.FirstSeenAtUtc)
            ' LastSeenAtUtc falls back to FirstSeenAtUtc, which was filled in on the line before,
            ' so an unset pair collapses to a single current timestamp.
            retrievalOutcome.LastSeenAtUtc = If(retrievalOutcome.LastSeenAtUtc = Nothing, retrievalOutcome.FirstSeenAtUtc, retrievalOutcome.LastSeenAtUtc)
            retrievalOutcome.LastOutcomeKind = NormalizeRetrievalOutcomeKind(retrievalOutcome.LastOutcomeKind)
            retrievalOutcome.LastIssueSummary = If(retrievalOutcome.LastIssueSummary, "").Trim()
            retrievalOutcome.LastChatId = If(retrievalOutcome.LastChatId, "").Trim()
            retrievalOutcome.LastConversationInstanceId = If(retrievalOutcome.LastConversationInstanceId, "").Trim()
            retrievalOutcome.LastResultRowCount = Math.Max(0, retrievalOutcome.LastResultRowCount)
            ' The credit weight of the last outcome is kept within 0 to 1, like the confidence
            ' scores.
            retrievalOutcome.LastOutcomeCreditWeight = Math.Max(0.0R, Math.Min(1.0R, retrievalOutcome.LastOutcomeCreditWeight))
        Next
        For Each candidate In profile.LearningCandidates
            candidate.Id = If(Not String.IsNullOrWhiteSpace(candidate.Id), candidate.Id, Guid.NewGuid().ToString("N"))
            candidate.CreatedAtUtc = If(candidate.CreatedAtUtc = Nothing, DateTime.UtcNow, candidate.CreatedAtUtc)
            ' LastObservedAtUtc falls back to CreatedAtUtc, so that line must come first.
            candidate.LastObservedAtUtc = If(candidate.LastObservedAtUtc = Nothing, candidate.CreatedAtUtc, candidate.LastObservedAtUtc)
            ' A candidate always records at least one observation.
            candidate.EvidenceCount = Math.Max(1, candidate.EvidenceCount)
            candidate.CandidateKind = NormalizeLearningCandidateKind(candidate.CandidateKind)
            candidate.State = NormalizeLearningCandidateState(candidate.State)
            candidate.IncidentKey = If(candidate.IncidentKey, "").Trim()
            candidate.ArchivedReason = If(candidate.ArchivedReason, "").Trim()
            candidate.SourceEventType = If(candidate.SourceEventType, "").Trim()
            candidate.SourceChatId = If(candidate.SourceChatId, "").Trim()
            candidate.ConversationInstanceId = If(candidate.ConversationInstanceId, "").Trim()
            candidate.UserRequest = If(candidate.UserRequest, "").Trim()
            candidate.EffectiveUserRequest = If(candidate.EffectiveUserRequest, "").Trim()
            candidate.QueryAction = If(candidate.QueryAction, "").Trim()
            candidate.ReasonCode = If(candidate.ReasonCode, "").Trim()
            candidate.ValidationSource = If(candidate.ValidationSource, "").Trim()
            candidate.IssueSummary = If(candidate.IssueSummary, "").Trim()
            candidate.FailedSql = If(candidate.FailedSql, "").Trim()
            candidate.CorrectedSql = If(candidate.CorrectedSql, "").Trim()
            candidate.Sql = If(candidate.Sql, "").Trim()
            candidate.AssistantExplanation = If(candidate.AssistantExplanation, "").Trim()
            candidate.ProviderKind = If(candidate.ProviderKind, "").Trim()
            candidate.ProviderVersion = If(candidate.ProviderVersion, "").Trim()
            candidate.SchemaFingerprint = If(candidate.SchemaFingerprint, "").Trim()
            candidate.ResultRowCount = Math.Max(0, candidate.ResultRowCount)
            candidate.PromotionTargetKind = If(candidate.PromotionTargetKind, "").Trim()
            candidate.PromotionTargetId = If(candidate.PromotionTargetId, "").Trim()
            candidate.SuggestedFixtureJson = If(candidate.SuggestedFixtureJson, "").Trim()
            candidate.Notes = If(candidate.Notes, "").Trim()
            candidate.ConfidenceScore = Math.Max(0.0R, Math.Min(1.0R, candidate.ConfidenceScore))
        Next
    End Sub

    ''' <summary>
    ''' A null input is replaced by the defaults, and a new object is always returned. Each limit
    ''' goes through ClampLimit with its own range. Limits whose minimum is 0 can be switched off
    ''' with a zero or negative value, while limits with a positive minimum fall back to their
    ''' default.
    ''' </summary>
    Private Shared Function NormalizeContextLimits(limits As KnowledgeContextLimits) As KnowledgeContextLimits
        Dim defaults = CreateDefaultContextLimits()
        Dim source = If(limits, defaults)
        Return New KnowledgeContextLimits() With {
            .MaxSchemaTables = ClampLimit(source.MaxSchemaTables, defaults.MaxSchemaTables, 1, 250),
            .MaxFieldsPerTable = ClampLimit(source.MaxFieldsPerTable, defaults.MaxFieldsPerTable, 1, 250),
            .MaxTotalSchemaFields = ClampLimit(source.MaxTotalSchemaFields, defaults.MaxTotalSchemaFields, 1, 5000),
            .MaxSchemaPromptCharacters = ClampLimit(source.MaxSchemaPromptCharacters, defaults.MaxSchemaPromptCharacters, 10000, 200000),
            .MaxJoinRules = ClampLimit(source.MaxJoinRules, defaults.MaxJoinRules, 0, 250),
            .MaxExampleReports = ClampLimit(source.MaxExampleReports, defaults.MaxExampleReports, 0, 100),
            .MaxSuccessfulQueries = ClampLimit(source.MaxSuccessfulQueries, defaults.MaxSuccessfulQueries, 0, 100),
            .MaxSuccessfulQuerySummaries = ClampLimit(source.MaxSuccessfulQuerySummaries, defaults.MaxSuccessfulQuerySummaries, 0, 100),
            .MaxJoinEvidence = ClampLimit(source.MaxJoinEvidence, defaults.MaxJoinEvidence, 0, 250),
            .MaxMemories = ClampLimit(source.MaxMemories, defaults.MaxMemories, 0, 100),
            .MaxRepairLessons = ClampLimit(source.MaxRepairLessons, defaults.MaxRepairLessons, 0, 100)
        }
    End Function

    ''' <summary>
    ''' Non-positive values are handled before clamping. For example, (0, 40, 1, 250) returns 40;
    ''' (-5, 40, 0, 250) returns 0; (300, 40, 1, 250) returns 250; and (12, 40, 1, 250) returns 12.
    ''' </summary>
    Private Shared Function ClampLimit(value As Integer, defaultValue As Integer, minimumValue As Integer, maximumValue As Integer) As Integer
        If value <= 0 Then
            ' The default is returned as it is and is not itself clamped to the minimum and
            ' maximum.
            Return If(minimumValue <= 0, 0, defaultValue)
        End If
        Return Math.Max(minimumValue, Math.Min(maximumValue, value))
    End Function

    ''' <summary>
    ''' Returns a new list built from the results of CloneJoinRule. Null input gives an empty list,
    ''' and null elements are skipped.
    ''' </summary>
    Private Shared Function DeduplicateJoinRules(rules As IEnumerable(Of KnowledgeJoinRule)) As List(Of KnowledgeJoinRule)
        Dim unique As New List(Of KnowledgeJoinRule)()
        If rules Is Nothing Then Return unique
        For Each rule In rules
            If rule Is Nothing Then Continue For
            ' A quarantined rule is added only when no rule already collected has the same
            ' effective scope signature, compared without regard to case. Otherwise it is dropped,
            ' so an earlier entry with that scope wins. Rules that are not quarantined go through
            ' UpsertJoinRule instead.
            If rule.QuarantinedAtUtc.HasValue Then
                Dim cloned = CloneJoinRule(rule)
                If Not unique.Any(Function(item) String.Equals(GetEffectiveJoinRuleScopeSignature(item), GetEffectiveJoinRuleScopeSignature(cloned), StringComparison.OrdinalIgnoreCase)) Then
                    unique.Add(cloned)
                End If
                Continue For
            End If
            UpsertJoinRule(unique, CloneJoinRule(rule))
        Next
        Return unique
    End Function

    ''' <summary>
    ''' Each non-null item is cloned and cleaned, keyed by a signature that is compared without
    ''' regard to case, and merged with any earlier item that has the same key. The merged list is
    ''' then ranked and cut down to 500. Null input gives an empty list.
    ''' </summary>
    Private Shared Function DeduplicateLearnedJoinEvidence(evidences As IEnumerable(Of KnowledgeLearnedJoinEvidence)) As List(Of KnowledgeLearnedJoinEvidence)
        Dim unique As New List(Of KnowledgeLearnedJoinEvidence)()
        If evidences Is Nothing Then Return unique

        For Each evidence In evidences
            ' Null elements are skipped, and every step below works on the result of
            ' CloneLearnedJoinEvidence rather than on the input item.
            Dim normalizedEvidence As KnowledgeLearnedJoinEvidence = If(evidence Is Nothing, Nothing, CloneLearnedJoinEvidence(evidence))
            If normalizedEvidence Is Nothing Then Continue For

            normalizedEvidence.FromTable = If(normalizedEvidence.FromTable, "").Trim()
            normalizedEvidence.FromColumn = If(normalizedEvidence.FromColumn, "").Trim()
            normalizedEvidence.JoinType = NormalizeJoinType(normalizedEvidence.JoinType)
            normalizedEvidence.ToTable = If(normalizedEvidence.ToTable, "").Trim()
            normalizedEvidence.ToColumn = If(normalizedEvidence.ToColumn, "").Trim()
            ' The signature is derived only when blank. It is built from a join rule made from
            ' this evidence, after the endpoints and join type have been cleaned above, so stray
            ' whitespace does not produce a different key.
            normalizedEvidence.Signature = If(String.IsNullOrWhiteSpace(normalizedEvidence.Signature),
                                             BuildJoinRuleSignature(BuildJoinRuleFromLearnedEvidence(normalizedEvidence)),
                                             normalizedEvidence.Signature.Trim())
            ' Evidence that still has no signature cannot be merged with anything, so it is
            ' dropped.
            If String.IsNullOrWhiteSpace(normalizedEvidence.Signature) Then Continue For

            normalizedEvidence.Id = If(String.IsNullOrWhiteSpace(normalizedEvidence.Id), Guid.NewGuid().ToString("N"), normalizedEvidence.Id)
            normalizedEvidence.FirstSeenAtUtc = If(normalizedEvidence.FirstSeenAtUtc = Nothing, DateTime.UtcNow, normalizedEvidence.FirstSeenAtUtc)
            normalizedEvidence.LastSeenAtUtc = If(normalizedEvidence.LastSeenAtUtc = Nothing, normalizedEvidence.FirstSeenAtUtc, normalizedEvidence.LastSeenAtUtc)
            normalizedEvidence.ImportedVdmEvidenceCount = Math.Max(0, normalizedEvidence.ImportedVdmEvidenceCount)
            normalizedEvidence.SuccessfulQueryEvidenceCount = Math.Max(0, normalizedEvidence.SuccessfulQueryEvidenceCount)
            normalizedEvidence.RepairEvidenceCount = Math.Max(0, normalizedEvidence.RepairEvidenceCount)
            ' Confidence is always recomputed from the evidence, after its source counts have been
            ' floored at zero, so any stored score is replaced.
            normalizedEvidence.ConfidenceScore = ComputeLearnedJoinConfidence(normalizedEvidence)
            normalizedEvidence.State = NormalizeLearnedJoinState(normalizedEvidence.State)
            normalizedEvidence.PromotedJoinRuleId = If(normalizedEvidence.PromotedJoinRuleId, "").Trim()
            normalizedEvidence.LastSourceKind = NormalizeLearnedJoinSourceKind(normalizedEvidence.LastSourceKind)
            normalizedEvidence.LastSourceName = If(normalizedEvidence.LastSourceName, "").Trim()
            normalizedEvidence.Sources = NormalizeLearnedJoinSources(normalizedEvidence.Sources)

            ' The first item with a given signature keeps its place in the list, and each later
            ' match is folded into it by MergeLearnedJoinEvidence.
            Dim existingIndex = unique.FindIndex(Function(item) String.Equals(item.Signature, normalizedEvidence.Signature, StringComparison.OrdinalIgnoreCase))
            If existingIndex >= 0 Then
                unique(existingIndex) = MergeLearnedJoinEvidence(unique(existingIndex), normalizedEvidence)
            Else
                unique.Add(normalizedEvidence)
            End If
        Next

        ' The 500-item cap applies after merging, so duplicates do not take up slots. Items are
        ' ranked by confidence, with ties broken by the most recent LastSeenAtUtc. For example,
        ' with 600 distinct signatures, the 100 lowest-ranked items are dropped.
        Return unique _
            .OrderByDescending(Function(item) item.ConfidenceScore) _
            .ThenByDescending(Function(item) item.LastSeenAtUtc) _
            .Take(500) _
            .ToList()
    End Function

    ''' <summary>
    ''' Each lesson is cloned and passed to UpsertRepairLesson to be merged into the list. Null
    ''' input gives an empty list.
    ''' </summary>
    Private Shared Function DeduplicateRepairLessons(lessons As IEnumerable(Of KnowledgeRepairLesson)) As List(Of KnowledgeRepairLesson)
        Dim unique As New List(Of KnowledgeRepairLesson)()
        If lessons Is Nothing Then Return unique

        For Each lesson In lessons
            UpsertRepairLesson(unique, CloneRepairLesson(lesson))
        Next

        ' Unlike join evidence, lessons are ranked by recency: most recently used first, then
        ' newest created. Only the first 300 are kept.
        Return unique _
            .OrderByDescending(Function(item) item.LastUsedAtUtc) _
            .ThenByDescending(Function(item) item.CreatedAtUtc) _
            .Take(300) _
            .ToList()
    End Function
End Class
