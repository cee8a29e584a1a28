' Converts learning candidates into successful-query records and repair lessons, keeps
' example-report, user-memory and schema-vocabulary lists current by replacing or adding entries
' in lists the caller passes in, and copies knowledge objects field by field. The Build methods
' return Nothing when the candidate kind or the required SQL does not fit. They clamp counts and
' confidence scores into range and fill unset timestamps with the current UTC time. The upsert and
' sync methods find a match by Id (and, for memories, also by scope, kind and content), write a
' new object into that list slot, and return a copy; the exception is a newly created user memory,
' which is returned as the stored instance. The public clone helpers return an empty object or
' list rather than Nothing for a null input, drop null list elements, and deduplicate parameters
' and variable filters by name.
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports Business


Partial Public Class ConnectionKnowledgeStore

    ''' <summary>
    ''' Builds a successful-query record only from a candidate whose normalized kind is
    ''' "successful_query". A null candidate, any other kind, or a candidate lacking either SQL or
    ''' request text yields Nothing, so callers get Nothing rather than an exception.
    ''' </summary>
    Public Shared Function BuildSuccessfulQueryFromLearningCandidate(candidate As KnowledgeLearningCandidate) As KnowledgeSuccessfulQuery
        If candidate Is Nothing Then Return Nothing
        If Not String.Equals(NormalizeLearningCandidateKind(candidate.CandidateKind), "successful_query", StringComparison.OrdinalIgnoreCase) Then Return Nothing

        ' Sql is consulted before CorrectedSql here. This is the reverse of the repair-lesson
        ' path, which treats CorrectedSql as the fixed statement and FailedSql or Sql as the
        ' broken one.
        Dim trustedSql = FirstNonEmpty(candidate.Sql, candidate.CorrectedSql)
        Dim effectiveRequest = FirstNonEmpty(candidate.EffectiveUserRequest, candidate.UserRequest)
        ' Both SQL and request text are required, because the request signature and the fallback
        ' description are derived from the request.
        If String.IsNullOrWhiteSpace(trustedSql) OrElse String.IsNullOrWhiteSpace(effectiveRequest) Then
            Return Nothing
        End If

        ' Falls back to "curator_review" when the candidate records neither a validation source
        ' nor a source event type. The same value goes onto the record and onto its first history
        ' event.
        Dim validationSource = FirstNonEmpty(candidate.ValidationSource, candidate.SourceEventType, "curator_review")
        ' Counts and scores are forced into range. EvidenceCount 0 gives UseCount 1, and a
        ' negative row count becomes 0. A confidence of 0 or below takes the default 0.85, while
        ' 1.4 is capped at 1.0. A DateTime.MinValue timestamp counts as unset and is replaced by
        ' the current UTC time.
        Dim query As New KnowledgeSuccessfulQuery With {
            .CreatedAtUtc = If(candidate.CreatedAtUtc = DateTime.MinValue, DateTime.UtcNow, candidate.CreatedAtUtc),
            .LastUsedAtUtc = If(candidate.LastObservedAtUtc = DateTime.MinValue, DateTime.UtcNow, candidate.LastObservedAtUtc),
            .UseCount = Math.Max(1, candidate.EvidenceCount),
            .VariantCount = 1,
            .UserRequest = effectiveRequest,
            .RequestSignature = BuildRequestSignature(effectiveRequest),
            .ProviderKind = If(candidate.ProviderKind, "").Trim(),
            .ProviderVersion = If(candidate.ProviderVersion, "").Trim(),
            .SchemaFingerprint = If(candidate.SchemaFingerprint, "").Trim(),
            .ValidationSource = validationSource,
            .ResultRowCount = Math.Max(0, candidate.ResultRowCount),
            .ConfidenceScore = Math.Max(0.0R, Math.Min(1.0R, If(candidate.ConfidenceScore > 0, candidate.ConfidenceScore, 0.85R))),
            .Description = FirstNonEmpty(candidate.AssistantExplanation, candidate.Notes, effectiveRequest),
            .Explanation = FirstNonEmpty(candidate.AssistantExplanation, candidate.Notes),
            .Sql = trustedSql
        }
        ' The signatures are computed after the initializer because they read the finished object.
        ' PatternSignature is built last, after the shape and join-skeleton signatures are already
        ' assigned, and the filter summary comes from the same SQL.
        query.OutputShapeSignature = BuildSuccessfulQueryShapeSignature(query)
        query.JoinSkeletonSignature = BuildSuccessfulQueryJoinSkeletonSignature(query.Sql)
        query.PatternSignature = BuildSuccessfulQueryPatternSignature(query)
        query.LastSeenFilterSummary = ExtractFilterShape(query.Sql)
        ' Starts the history with exactly one "success" event. It is stamped with the current
        ' time, not the candidate's creation time, and carries the same provider, schema
        ' fingerprint and row count as the record.
        query.ValidationHistory = New List(Of KnowledgeSuccessfulQueryValidationEvent) From {
            New KnowledgeSuccessfulQueryValidationEvent With {
                .ValidatedAtUtc = DateTime.UtcNow,
                .ValidationSource = validationSource,
                .ProviderKind = query.ProviderKind,
                .ProviderVersion = query.ProviderVersion,
                .SchemaFingerprint = query.SchemaFingerprint,
                .Outcome = "success",
                .IssueSummary = FirstNonEmpty(candidate.IssueSummary, candidate.Notes),
                .ResultRowCount = query.ResultRowCount
            }
        }

        Return query
    End Function

    ''' <summary>
    ''' Builds a repair lesson only for a candidate whose normalized kind is "repair_lesson" and
    ''' which has both a failing and a corrected statement; otherwise returns Nothing. Unlike the
    ''' successful-query path, request text is optional here.
    ''' </summary>
    Public Shared Function BuildRepairLessonFromLearningCandidate(candidate As KnowledgeLearningCandidate, connectionName As String, profileName As String) As KnowledgeRepairLesson
        If candidate Is Nothing Then Return Nothing
        If Not String.Equals(NormalizeLearningCandidateKind(candidate.CandidateKind), "repair_lesson", StringComparison.OrdinalIgnoreCase) Then Return Nothing

        ' FailedSql wins over Sql, and CorrectedSql is the only source of the fixed statement. A
        ' candidate with just Sql set therefore yields no lesson.
        Dim failedSql = FirstNonEmpty(candidate.FailedSql, candidate.Sql)
        Dim correctedSql = FirstNonEmpty(candidate.CorrectedSql)
        If String.IsNullOrWhiteSpace(failedSql) OrElse String.IsNullOrWhiteSpace(correctedSql) Then
            Return Nothing
        End If

        Dim validationSource = FirstNonEmpty(candidate.ValidationSource, candidate.SourceEventType, "curator_review")
        ' A "validated_execution" source is kept only if the run returned at least one row. With a
        ' row count of 0 or below it is downgraded to "curator_review".
        If String.Equals(validationSource, "validated_execution", StringComparison.OrdinalIgnoreCase) AndAlso candidate.ResultRowCount <= 0 Then
            validationSource = "curator_review"
        End If

        ' The request may be empty here; it still feeds the guidance text and the source request
        ' signature.
        Dim effectiveRequest = FirstNonEmpty(candidate.EffectiveUserRequest, candidate.UserRequest)
        Dim failedSqlFragment = TrimLearningSqlFragment(failedSql)
        Dim correctedSqlFragment = TrimLearningSqlFragment(correctedSql)
        ' IssueSummary, then ReasonCode, then Notes supply the summary, which is both stored on
        ' the lesson and passed into the guidance text.
        Dim issueSummary = FirstNonEmpty(candidate.IssueSummary, candidate.ReasonCode, candidate.Notes)

        ' ProfileName falls back to the connection name when no profile is given. Confidence
        ' defaults to 0.75 here, below the 0.85 used for successful queries, with the same
        ' clamping to the range 0 to 1.
        Return New KnowledgeRepairLesson With {
            .ConnectionName = If(connectionName, "").Trim(),
            .ProfileName = FirstNonEmpty(profileName, connectionName),
            .CreatedAtUtc = If(candidate.CreatedAtUtc = DateTime.MinValue, DateTime.UtcNow, candidate.CreatedAtUtc),
            .LastUsedAtUtc = If(candidate.LastObservedAtUtc = DateTime.MinValue, DateTime.UtcNow, candidate.LastObservedAtUtc),
            .EvidenceCount = Math.Max(1, candidate.EvidenceCount),
            .LessonKind = InferRepairLessonKindFromLearningCandidate(candidate),
            .Guidance = BuildLearningCandidateRepairGuidance(effectiveRequest, issueSummary, correctedSqlFragment),
            .FailedSql = failedSql,
            .FailedSqlFragment = failedSqlFragment,
            .CorrectedSql = correctedSql,
            .CorrectedSqlFragment = correctedSqlFragment,
            .ValidatorIssueSummary = issueSummary,
            .ProviderKind = If(candidate.ProviderKind, "").Trim(),
            .ProviderVersion = If(candidate.ProviderVersion, "").Trim(),
            .SchemaFingerprint = If(candidate.SchemaFingerprint, "").Trim(),
            .SourceRequestSignature = BuildRequestSignature(effectiveRequest),
            .ValidationSource = validationSource,
            .ValidatedAtUtc = DateTime.UtcNow,
            .ValidationResultRowCount = Math.Max(0, candidate.ResultRowCount),
            .ConfidenceScore = Math.Max(0.0R, Math.Min(1.0R, If(candidate.ConfidenceScore > 0, candidate.ConfidenceScore, 0.75R)))
        }
    End Function

    ''' <summary>
    ''' Pushes a promoted query's current SQL, parameters and filters back into its example report,
    ''' matched by PromotedExampleReportId without regard to case. Null arguments throw. An
    ''' unpromoted query or a missing report returns Nothing and leaves the list unchanged.
    ''' </summary>
    Public Shared Function SyncPromotedExampleReport(existingReports As List(Of KnowledgeExampleReport), successfulQuery As KnowledgeSuccessfulQuery) As KnowledgeExampleReport
        If existingReports Is Nothing Then Throw New ArgumentNullException(NameOf(existingReports))
        If successfulQuery Is Nothing Then Throw New ArgumentNullException(NameOf(successfulQuery))
        If Not successfulQuery.IsPromotedToExampleReport Then Return Nothing

        Dim index = existingReports.FindIndex(Function(report) report IsNot Nothing AndAlso
            String.Equals(report.Id, successfulQuery.PromotedExampleReportId, StringComparison.OrdinalIgnoreCase))
        If index < 0 Then
            Return Nothing
        End If

        ' Works from a copy and writes a new object into the list slot, so other references to the
        ' old report object are not changed.
        Dim existing = CloneExampleReport(existingReports(index))
        ' SqlTemplate always takes the query's trimmed SQL, and Name and Description go through
        ' PreferLongerText. Parameters and filters come from the query when it has any usable
        ' ones, and otherwise stay as they were. Every other field, including UserRequest and the
        ' source and visualization data, is kept from the existing report.
        Dim updated As New KnowledgeExampleReport With {
            .Id = existing.Id,
            .Name = PreferLongerText(existing.Name, successfulQuery.PromotedExampleReportName),
            .Description = PreferLongerText(existing.Description, successfulQuery.Description),
            .UserRequest = existing.UserRequest,
            .SqlTemplate = If(successfulQuery.Sql, "").Trim(),
            .SourceSqlTemplate = existing.SourceSqlTemplate,
            .SourceSqlSha256 = existing.SourceSqlSha256,
            .SourceKind = existing.SourceKind,
            .SourceViewName = existing.SourceViewName,
            .SourceFilePath = existing.SourceFilePath,
            .FinishedReportDescription = existing.FinishedReportDescription,
            .FinishedReportXml = existing.FinishedReportXml,
            .VisualizeDescription = existing.VisualizeDescription,
            .VisualizeXml = existing.VisualizeXml,
            .EmbeddedExpressions = CloneEmbeddedExpressions(existing.EmbeddedExpressions),
            .Parameters = ChooseKnowledgeParameters(successfulQuery.Parameters, existing.Parameters),
            .VariableFilters = ChooseKnowledgeVariableFilters(successfulQuery.VariableFilters, existing.VariableFilters)
        }

        existingReports(index) = updated
        ' Returns a further copy, so the caller's result and the stored list entry can be changed
        ' independently.
        Return CloneExampleReport(updated)
    End Function

    ''' <summary>
    ''' Adds or merges a user memory in three steps: an Id match (case-insensitive) overwrites the
    ''' stored text fields, a same-meaning match merges them, and anything else is inserted as new.
    ''' Null arguments throw.
    ''' </summary>
    Public Shared Function UpsertUserMemory(existingMemories As List(Of KnowledgeUserMemory), memory As KnowledgeUserMemory) As KnowledgeUserMemory
        If existingMemories Is Nothing Then Throw New ArgumentNullException(NameOf(existingMemories))
        If memory Is Nothing Then Throw New ArgumentNullException(NameOf(memory))

        Dim index = existingMemories.FindIndex(Function(item) item IsNot Nothing AndAlso
            String.Equals(item.Id, memory.Id, StringComparison.OrdinalIgnoreCase))
        ' On an Id match, the incoming trimmed Content, Kind, Importance and Scope replace the
        ' stored values outright, even when blank. All other fields come from the stored copy.
        If index >= 0 Then
            Dim existing = CloneUserMemory(existingMemories(index))
            existing.Content = If(memory.Content, "").Trim()
            existing.Kind = If(memory.Kind, "").Trim()
            existing.Importance = If(memory.Importance, "").Trim()
            existing.Scope = If(memory.Scope, "").Trim()
            existingMemories(index) = existing
            Return CloneUserMemory(existing)
        End If

        ' A same-meaning match has the same scope, kind and trimmed content, ignoring case. A null
        ' scope counts as "user" and a null kind as empty, so a memory with no scope matches one
        ' scoped "user".
        Dim semanticIndex = existingMemories.FindIndex(Function(item) item IsNot Nothing AndAlso
            String.Equals(If(item.Scope, "user"), If(memory.Scope, "user"), StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(If(item.Kind, ""), If(memory.Kind, ""), StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(If(item.Content, "").Trim(), If(memory.Content, "").Trim(), StringComparison.OrdinalIgnoreCase))
        If semanticIndex >= 0 Then
            Dim existing = CloneUserMemory(existingMemories(semanticIndex))
            ' Here the incoming and stored values are both passed to PreferLongerText, incoming
            ' first, instead of being overwritten.
            existing.Content = PreferLongerText(memory.Content, existing.Content)
            existing.Kind = PreferLongerText(memory.Kind, existing.Kind)
            existing.Importance = PreferLongerText(memory.Importance, existing.Importance)
            existing.Scope = PreferLongerText(memory.Scope, existing.Scope)
            existingMemories(semanticIndex) = existing
            Return CloneUserMemory(existing)
        End If

        ' A new memory gets a 32-hex-digit Guid Id if its own is blank, and the current time if
        ' CreatedAtUtc is unset, and goes to the front of the list. The stored instance itself is
        ' returned, unlike in the other branches, so changes made to the result show up in the
        ' list.
        Dim created = CloneUserMemory(memory)
        created.Id = If(String.IsNullOrWhiteSpace(created.Id), Guid.NewGuid().ToString("N"), created.Id)
        created.CreatedAtUtc = If(created.CreatedAtUtc = DateTime.MinValue, DateTime.UtcNow, created.CreatedAtUtc)
        existingMemories.Insert(0, created)
        Return created
    End Function

    ''' <summary>
    ''' Replaces a vocabulary entry matched by Id without regard to case, or appends a new one. Null
    ''' arguments throw.
    ''' </summary>
    Public Shared Function UpsertSchemaVocabularyEntry(existingEntries As List(Of KnowledgeSchemaVocabularyEntry), entry As KnowledgeSchemaVocabularyEntry) As KnowledgeSchemaVocabularyEntry
        If existingEntries Is Nothing Then Throw New ArgumentNullException(NameOf(existingEntries))
        If entry Is Nothing Then Throw New ArgumentNullException(NameOf(entry))

        Dim index = existingEntries.FindIndex(Function(item) item IsNot Nothing AndAlso
            String.Equals(item.Id, entry.Id, StringComparison.OrdinalIgnoreCase))
        If index >= 0 Then
            ' Every editable field comes from the incoming entry, either trimmed or passed through
            ' a Normalize helper. Id and CreatedAtUtc are kept from the stored copy.
            Dim updated = CloneSchemaVocabularyEntry(existingEntries(index))
            updated.Term = If(entry.Term, "").Trim()
            updated.Variants = NormalizeSchemaVocabularyTerms(entry.Variants)
            updated.Scope = NormalizeSchemaVocabularyScope(entry.Scope)
            updated.AppliesTo = If(entry.AppliesTo, "").Trim()
            updated.Notes = NormalizeSchemaVocabularyNotes(entry.Notes)
            updated.Meaning = If(entry.Meaning, "").Trim()
            updated.Units = If(entry.Units, "").Trim()
            updated.RowGrain = If(entry.RowGrain, "").Trim()
            updated.RelationshipMultiplicity = If(entry.RelationshipMultiplicity, "").Trim()
            updated.AggregationGuidance = If(entry.AggregationGuidance, "").Trim()
            updated.EvidenceSource = If(entry.EvidenceSource, "").Trim()
            ' IsEnabled and LastUsedAtUtc are copied as given, with no fallback to the stored
            ' values. An incoming entry must therefore carry them even when they are unchanged.
            updated.IsEnabled = entry.IsEnabled
            updated.Source = NormalizeSchemaVocabularySource(entry.Source)
            ' Clamps confidence into the range 0 to 1, so 1.3 becomes 1.0 and -0.2 becomes 0.0.
            ' Unlike in the candidate builders, 0 is kept rather than replaced by a default.
            updated.ConfidenceScore = Math.Max(0.0R, Math.Min(1.0R, entry.ConfidenceScore))
            updated.LastUsedAtUtc = entry.LastUsedAtUtc
            existingEntries(index) = updated
            Return CloneSchemaVocabularyEntry(updated)
        End If

        ' A new entry is appended at the end, whereas new user memories go to the front. A copy is
        ' returned, not the stored instance.
        Dim created = CloneSchemaVocabularyEntry(entry)
        created.Id = If(String.IsNullOrWhiteSpace(created.Id), Guid.NewGuid().ToString("N"), created.Id)
        created.CreatedAtUtc = If(created.CreatedAtUtc = DateTime.MinValue, DateTime.UtcNow, created.CreatedAtUtc)
        created.Variants = NormalizeSchemaVocabularyTerms(created.Variants)
        existingEntries.Add(created)
        Return CloneSchemaVocabularyEntry(created)
    End Function

    ''' <summary>
    ''' Creates a new example report with a fresh Id from a successful query. The query itself is
    ''' not changed, so its promotion fields stay as they were. Sql must not be Nothing, because
    ''' Trim is called on it directly.
    ''' </summary>
    Public Shared Function PromoteSuccessfulQueryToExampleReport(successfulQuery As KnowledgeSuccessfulQuery) As KnowledgeExampleReport
        If successfulQuery Is Nothing Then Throw New ArgumentNullException(NameOf(successfulQuery))

        ' The name comes from Title, then from Description, then from a fixed label when both are
        ' blank.
        Dim reportName = If(Not String.IsNullOrWhiteSpace(successfulQuery.Title), successfulQuery.Title, successfulQuery.Description)
        If String.IsNullOrWhiteSpace(reportName) Then
            reportName = "Promoted Successful Query"
        End If

        ' UserRequest is left empty. Parameters and variable filters are copied and deduplicated
        ' by name.
        Return New KnowledgeExampleReport With {
            .Id = Guid.NewGuid().ToString("N"),
            .Name = reportName.Trim(),
            .Description = FirstNonEmpty(successfulQuery.Description, "Promoted from a successful ReportBuilder query."),
            .UserRequest = "",
            .SqlTemplate = successfulQuery.Sql.Trim(),
            .Parameters = CloneKnowledgeParameters(successfulQuery.Parameters),
            .VariableFilters = CloneKnowledgeVariableFilters(successfulQuery.VariableFilters)
        }
    End Function

    ''' <summary>
    ''' Copies every join-rule field into a new object. A null rule yields an empty rule, so callers
    ''' never receive Nothing.
    ''' </summary>
    Public Shared Function CloneJoinRule(rule As KnowledgeJoinRule) As KnowledgeJoinRule
        If rule Is Nothing Then Return New KnowledgeJoinRule()
        Return New KnowledgeJoinRule With {
            .Id = rule.Id,
            .Source = rule.Source,
            .FromTable = rule.FromTable,
            .FromColumn = rule.FromColumn,
            .JoinType = rule.JoinType,
            .ToTable = rule.ToTable,
            .ToColumn = rule.ToColumn,
            .AppliesWhen = rule.AppliesWhen,
            .Notes = rule.Notes,
            .JoinStatement = rule.JoinStatement,
            .IsEnabled = rule.IsEnabled,
            .IsPreferred = rule.IsPreferred,
            .DiscoveredAtUtc = rule.DiscoveredAtUtc,
            .QuarantinedAtUtc = rule.QuarantinedAtUtc,
            .QuarantineReason = rule.QuarantineReason,
            .QuarantineSchemaFingerprint = rule.QuarantineSchemaFingerprint
        }
    End Function

    ''' <summary>
    ''' Copies join evidence, including a new list of its sources, so the copy's source list can be
    ''' edited without touching the original.
    ''' </summary>
    Public Shared Function CloneLearnedJoinEvidence(evidence As KnowledgeLearnedJoinEvidence) As KnowledgeLearnedJoinEvidence
        If evidence Is Nothing Then Return New KnowledgeLearnedJoinEvidence()
        Return New KnowledgeLearnedJoinEvidence With {
            .Id = evidence.Id,
            .Signature = evidence.Signature,
            .FromTable = evidence.FromTable,
            .FromColumn = evidence.FromColumn,
            .JoinType = evidence.JoinType,
            .ToTable = evidence.ToTable,
            .ToColumn = evidence.ToColumn,
            .FirstSeenAtUtc = evidence.FirstSeenAtUtc,
            .LastSeenAtUtc = evidence.LastSeenAtUtc,
            .ImportedVdmEvidenceCount = evidence.ImportedVdmEvidenceCount,
            .SuccessfulQueryEvidenceCount = evidence.SuccessfulQueryEvidenceCount,
            .RepairEvidenceCount = evidence.RepairEvidenceCount,
            .ConfidenceScore = evidence.ConfidenceScore,
            .State = evidence.State,
            .PromotedJoinRuleId = evidence.PromotedJoinRuleId,
            .LastSourceKind = evidence.LastSourceKind,
            .LastSourceName = evidence.LastSourceName,
            .Sources = CloneLearnedJoinSources(evidence.Sources)
        }
    End Function

    ''' <summary>
    ''' Null sources are dropped, and an unset ObservedAtUtc becomes the current UTC time, so a copy
    ''' can differ from the original in those two ways.
    ''' </summary>
    Private Shared Function CloneLearnedJoinSources(sources As IEnumerable(Of KnowledgeLearnedJoinSource)) As List(Of KnowledgeLearnedJoinSource)
        Dim cloned As New List(Of KnowledgeLearnedJoinSource)()
        If sources Is Nothing Then Return cloned
        For Each source In sources
            If source Is Nothing Then Continue For
            cloned.Add(New KnowledgeLearnedJoinSource() With {
                .SourceKind = source.SourceKind,
                .SourceName = source.SourceName,
                .SourceId = source.SourceId,
                .ObservedAtUtc = If(source.ObservedAtUtc = DateTime.MinValue, DateTime.UtcNow, source.ObservedAtUtc)
            })
        Next
        Return cloned
    End Function

    ''' <summary>
    ''' Copies an example report with new lists for embedded expressions, parameters and variable
    ''' filters. Parameters and filters are also deduplicated by name along the way.
    ''' </summary>
    Public Shared Function CloneExampleReport(query As KnowledgeExampleReport) As KnowledgeExampleReport
        If query Is Nothing Then Return New KnowledgeExampleReport()
        Return New KnowledgeExampleReport With {
            .Id = query.Id,
            .Name = query.Name,
            .Description = query.Description,
            .UserRequest = query.UserRequest,
            .SqlTemplate = query.SqlTemplate,
            .SourceSqlTemplate = query.SourceSqlTemplate,
            .SourceSqlSha256 = query.SourceSqlSha256,
            .SourceKind = query.SourceKind,
            .SourceViewName = query.SourceViewName,
            .SourceFilePath = query.SourceFilePath,
            .FinishedReportDescription = query.FinishedReportDescription,
            .FinishedReportXml = query.FinishedReportXml,
            .VisualizeDescription = query.VisualizeDescription,
            .VisualizeXml = query.VisualizeXml,
            .EmbeddedExpressions = CloneEmbeddedExpressions(query.EmbeddedExpressions),
            .Parameters = CloneKnowledgeParameters(query.Parameters),
            .VariableFilters = CloneKnowledgeVariableFilters(query.VariableFilters)
        }
    End Function

    ''' <summary>
    ''' Normalizes Source and trims Name, Expression and DataType while copying. DetailExpression
    ''' and SummaryExpression are copied untouched.
    ''' </summary>
    Public Shared Function CloneEmbeddedExpression(expression As KnowledgeEmbeddedExpression) As KnowledgeEmbeddedExpression
        If expression Is Nothing Then Return New KnowledgeEmbeddedExpression()
        Return New KnowledgeEmbeddedExpression With {
            .Source = NormalizeEmbeddedExpressionSource(expression.Source),
            .Name = If(expression.Name, "").Trim(),
            .DetailExpression = expression.DetailExpression,
            .SummaryExpression = expression.SummaryExpression,
            .Expression = If(expression.Expression, "").Trim(),
            .DataType = If(expression.DataType, "").Trim()
        }
    End Function

    ''' <summary>
    ''' Drops null items before copying, so the result may be shorter than the input.
    ''' </summary>
    Public Shared Function CloneEmbeddedExpressions(expressions As IEnumerable(Of KnowledgeEmbeddedExpression)) As List(Of KnowledgeEmbeddedExpression)
        If expressions Is Nothing Then Return New List(Of KnowledgeEmbeddedExpression)()
        Return expressions.
            Where(Function(item) item IsNot Nothing).
            Select(Function(item) CloneEmbeddedExpression(item)).
            ToList()
    End Function

    ''' <summary>
    ''' Drops nulls and copies each parameter. It then hands the list to
    ''' DeduplicateKnowledgeParameters, which removes nameless entries and collapses duplicate
    ''' names.
    ''' </summary>
    Public Shared Function CloneKnowledgeParameters(parameters As IEnumerable(Of ViewParameter)) As List(Of ViewParameter)
        Dim cloned As New List(Of ViewParameter)()
        If parameters Is Nothing Then
            Return cloned
        End If

        For Each parameter As ViewParameter In parameters
            If parameter IsNot Nothing Then
                cloned.Add(CloneKnowledgeParameter(parameter))
            End If
        Next

        Return DeduplicateKnowledgeParameters(cloned)
    End Function

    Private Shared Function CloneKnowledgeParameter(parameter As ViewParameter) As ViewParameter
        If parameter Is Nothing Then Return Nothing
        ' After Clone, ValueList and INTempList are replaced with new lists built from the source
        ' parameter, so the copy does not share these lists with the original. A null list becomes
        ' an empty one, and null values are dropped.
        Dim cloned = parameter.Clone()
        cloned.ValueList = If(parameter.ValueList IsNot Nothing,
            parameter.ValueList.
                Where(Function(value) value IsNot Nothing).
                Select(Function(value) value.Clone()).
                ToList(),
            New List(Of ParameterValue)())
        cloned.INTempList = If(parameter.INTempList Is Nothing,
            New List(Of String)(),
            parameter.INTempList.ToList())
        Return cloned
    End Function

    Private Shared Function DeduplicateKnowledgeParameters(parameters As IEnumerable(Of ViewParameter)) As List(Of ViewParameter)
        Dim cloned As New List(Of ViewParameter)()
        If parameters Is Nothing Then Return cloned

        ' Names are compared after trimming spaces and surrounding question marks, ignoring case.
        ' A later duplicate replaces the earlier one in its original slot, so "?Start", "End", "
        ' start" yields the " start" parameter followed by "End". Blank names are skipped.
        For Each parameter In parameters
            If parameter Is Nothing Then Continue For
            Dim name = NormalizeKnowledgeParameterName(parameter.Name)
            If String.IsNullOrWhiteSpace(name) Then Continue For

            Dim existingIndex = cloned.FindIndex(Function(item) String.Equals(NormalizeKnowledgeParameterName(item.Name), name, StringComparison.OrdinalIgnoreCase))
            If existingIndex >= 0 Then
                cloned(existingIndex) = CloneKnowledgeParameter(parameter)
            Else
                cloned.Add(CloneKnowledgeParameter(parameter))
            End If
        Next

        Return cloned
    End Function

    Private Shared Function NormalizeKnowledgeParameterName(value As String) As String
        ' Trims whitespace first and then '?' from both ends, so " ?Region? " becomes "Region". A
        ' space left inside after removing the question marks stays, so "? Region" becomes "
        ' Region".
        Return (If(value, "")).Trim().Trim("?"c)
    End Function

    Public Shared Function CloneKnowledgeVariableFilters(filters As IEnumerable(Of VDMVariableFilter)) As List(Of VDMVariableFilter)
        Dim cloned As New List(Of VDMVariableFilter)()
        If filters Is Nothing Then Return cloned

        ' Matches filters by trimmed name, ignoring case. A later duplicate replaces the earlier
        ' one in place, and blank names are dropped. The stored Name keeps its original spacing;
        ' only the comparison uses the trimmed form.
        For Each filter In filters
            If filter Is Nothing Then Continue For
            Dim name = If(filter.Name, "").Trim()
            If String.IsNullOrWhiteSpace(name) Then Continue For
            Dim item As New VDMVariableFilter() With {
                .Name = filter.Name,
                .Statement = filter.Statement
            }
            Dim existingIndex = cloned.FindIndex(Function(value) String.Equals(If(value.Name, "").Trim(), name, StringComparison.OrdinalIgnoreCase))
            If existingIndex >= 0 Then
                cloned(existingIndex) = item
            Else
                cloned.Add(item)
            End If
        Next

        Return cloned
    End Function

    ''' <summary>
    ''' Uses the primary list if at least one named parameter survives cleaning. A primary list
    ''' holding only null or nameless parameters counts as empty, so the fallback is used.
    ''' </summary>
    Private Shared Function ChooseKnowledgeParameters(primary As IEnumerable(Of ViewParameter), fallback As IEnumerable(Of ViewParameter)) As List(Of ViewParameter)
        Dim chosen = CloneKnowledgeParameters(primary)
        If chosen.Count > 0 Then Return chosen
        Return CloneKnowledgeParameters(fallback)
    End Function

    ''' <summary>
    ''' Follows the same rule for variable filters: the fallback is used only when the primary list
    ''' yields no named filter.
    ''' </summary>
    Private Shared Function ChooseKnowledgeVariableFilters(primary As IEnumerable(Of VDMVariableFilter), fallback As IEnumerable(Of VDMVariableFilter)) As List(Of VDMVariableFilter)
        Dim chosen = CloneKnowledgeVariableFilters(primary)
        If chosen.Count > 0 Then Return chosen
        Return CloneKnowledgeVariableFilters(fallback)
    End Function

    ''' <summary>
    ''' Copies a successful query with VariantCount raised to at least 1. Search phrases and result
    ''' columns pass through their Normalize helpers, and history, parameters and filters are
    ''' rebuilt as new lists.
    ''' </summary>
    Public Shared Function CloneSuccessfulQuery(query As KnowledgeSuccessfulQuery) As KnowledgeSuccessfulQuery
        If query Is Nothing Then Return New KnowledgeSuccessfulQuery()
        Return New KnowledgeSuccessfulQuery With {
            .Id = query.Id,
            .CreatedAtUtc = query.CreatedAtUtc,
            .LastUsedAtUtc = query.LastUsedAtUtc,
            .UseCount = query.UseCount,
            .VariantCount = Math.Max(1, query.VariantCount),
            .UserRequest = query.UserRequest,
            .RequestSignature = query.RequestSignature,
            .ProviderKind = query.ProviderKind,
            .ProviderVersion = query.ProviderVersion,
            .SchemaFingerprint = query.SchemaFingerprint,
            .OutputShapeSignature = query.OutputShapeSignature,
            .JoinSkeletonSignature = query.JoinSkeletonSignature,
            .ValidationSource = query.ValidationSource,
            .ResultRowCount = query.ResultRowCount,
            .ValidationHistory = CloneSuccessfulQueryValidationHistory(query.ValidationHistory),
            .ConfidenceScore = query.ConfidenceScore,
            .RepairLineage = query.RepairLineage,
            .DisabledAtUtc = query.DisabledAtUtc,
            .DisabledReason = query.DisabledReason,
            .Title = query.Title,
            .Description = query.Description,
            .SearchPhrases = NormalizeKnowledgeSearchPhrases(query.SearchPhrases),
            .OutputSummary = query.OutputSummary,
            .FilterSummary = query.FilterSummary,
            .Explanation = query.Explanation,
            .Sql = query.Sql,
            .ResultColumns = NormalizeResultColumns(query.ResultColumns),
            .PatternSignature = query.PatternSignature,
            .LastSeenFilterSummary = query.LastSeenFilterSummary,
            .Parameters = CloneKnowledgeParameters(query.Parameters),
            .VariableFilters = CloneKnowledgeVariableFilters(query.VariableFilters),
            .IsPromotedToExampleReport = query.IsPromotedToExampleReport,
            .PromotedExampleReportId = query.PromotedExampleReportId,
            .PromotedExampleReportName = query.PromotedExampleReportName,
            .ExamplePromotionPromptedAtUtc = query.ExamplePromotionPromptedAtUtc,
            .ExamplePromotionDeclinedAtUtc = query.ExamplePromotionDeclinedAtUtc
        }
    End Function

    ''' <summary>
    ''' Copies every repair-lesson field as is, with no clamping or normalizing. A null lesson
    ''' yields an empty one.
    ''' </summary>
    Public Shared Function CloneRepairLesson(lesson As KnowledgeRepairLesson) As KnowledgeRepairLesson
        If lesson Is Nothing Then Return New KnowledgeRepairLesson()
        Return New KnowledgeRepairLesson With {
            .Id = lesson.Id,
            .ConnectionName = lesson.ConnectionName,
            .ProfileName = lesson.ProfileName,
            .CreatedAtUtc = lesson.CreatedAtUtc,
            .LastUsedAtUtc = lesson.LastUsedAtUtc,
            .EvidenceCount = lesson.EvidenceCount,
            .LessonKind = lesson.LessonKind,
            .Guidance = lesson.Guidance,
            .FailedSql = lesson.FailedSql,
            .FailedSqlFragment = lesson.FailedSqlFragment,
            .CorrectedSql = lesson.CorrectedSql,
            .CorrectedSqlFragment = lesson.CorrectedSqlFragment,
            .ValidatorIssueSummary = lesson.ValidatorIssueSummary,
            .AffectedTable = lesson.AffectedTable,
            .AffectedColumn = lesson.AffectedColumn,
            .ProviderKind = lesson.ProviderKind,
            .ProviderVersion = lesson.ProviderVersion,
            .SchemaFingerprint = lesson.SchemaFingerprint,
            .SourceRequestSignature = lesson.SourceRequestSignature,
            .ValidationSource = lesson.ValidationSource,
            .ValidatedAtUtc = lesson.ValidatedAtUtc,
            .ValidationResultRowCount = lesson.ValidationResultRowCount,
            .ConfidenceScore = lesson.ConfidenceScore,
            .DisabledAtUtc = lesson.DisabledAtUtc,
            .DisabledReason = lesson.DisabledReason
        }
    End Function

End Class
