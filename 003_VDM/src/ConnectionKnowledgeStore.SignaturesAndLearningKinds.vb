' Builds the string signatures that identify duplicate knowledge records (repair lessons, learning
' candidates, retrieval outcomes, join rules, vocabulary entries, example reports and successful
' queries), normalizes their kind, state and role strings, merges duplicate records, and turns
' repair lessons into prose guidance. Most signatures are normalized segments joined with "|", so
' two records that normalize to the same text collide on purpose. The merge functions combine a
' stored record with an incoming one: counters add up, timestamps widen, and "last" values come
' from the incoming side. State and kind normalizers feed both the signatures and the merge
' precedence rules.
Option Compare Text

Imports BRATAREX.Core.AI
Imports System.Text.RegularExpressions
Imports BRATAREX.Core.Shared

Partial Public Class ConnectionKnowledgeStore
    ''' <summary>
    ''' Combines a stored outcome record with a newly reported one for the same signature. Text
    ''' fields pass through PreferLongerText with the incoming value offered first, and the Id is
    ''' kept unless the stored one is blank. Every Last*Score field is taken from the incoming
    ''' record without comparison, so the newest observation wins even when it is lower.
    ''' </summary>
    Private Shared Function MergeRetrievalOutcomeRecords(
        current As KnowledgeRetrievalOutcomeRecord,
        incoming As KnowledgeRetrievalOutcomeRecord) As KnowledgeRetrievalOutcomeRecord

        Dim merged = CloneRetrievalOutcomeRecord(current)
        Dim update = CloneRetrievalOutcomeRecord(incoming)
        ' EvidenceCount adds at least 1 from the incoming side, so each merge counts as one
        ' observation even if the incoming count is 0 or negative; for example, stored 3 plus
        ' incoming 0 gives 4. Negative stored counters are clamped to 0, while OutcomeScoreTotal
        ' is summed without clamping. LastResultRowCount keeps the larger value rather than the
        ' latest one, and LastSeenAtUtc is also offered the current UTC time as a candidate.
        Return New KnowledgeRetrievalOutcomeRecord With {
            .Id = If(String.IsNullOrWhiteSpace(merged.Id), update.Id, merged.Id),
            .CandidateKind = NormalizeRetrievalOutcomeCandidateKind(PreferLongerText(update.CandidateKind, merged.CandidateKind)),
            .CandidateId = PreferLongerText(update.CandidateId, merged.CandidateId),
            .RequestSignature = PreferLongerText(update.RequestSignature, merged.RequestSignature),
            .RequestText = PreferLongerText(update.RequestText, merged.RequestText),
            .StageName = PreferLongerText(update.StageName, merged.StageName),
            .ProviderKind = PreferLongerText(update.ProviderKind, merged.ProviderKind),
            .ProviderVersion = PreferLongerText(update.ProviderVersion, merged.ProviderVersion),
            .SchemaFingerprint = PreferLongerText(update.SchemaFingerprint, merged.SchemaFingerprint),
            .SelectionRole = NormalizeRetrievalOutcomeSelectionRole(PreferLongerText(update.SelectionRole, merged.SelectionRole)),
            .SelectionSource = PreferLongerText(update.SelectionSource, merged.SelectionSource),
            .SentSection = PreferLongerText(update.SentSection, merged.SentSection),
            .SelectionReason = PreferLongerText(update.SelectionReason, merged.SelectionReason),
            .EvidenceCount = Math.Max(0, merged.EvidenceCount) + Math.Max(1, update.EvidenceCount),
            .PositiveEvidenceCount = Math.Max(0, merged.PositiveEvidenceCount) + Math.Max(0, update.PositiveEvidenceCount),
            .NegativeEvidenceCount = Math.Max(0, merged.NegativeEvidenceCount) + Math.Max(0, update.NegativeEvidenceCount),
            .AmbiguousEvidenceCount = Math.Max(0, merged.AmbiguousEvidenceCount) + Math.Max(0, update.AmbiguousEvidenceCount),
            .OutcomeScoreTotal = merged.OutcomeScoreTotal + update.OutcomeScoreTotal,
            .LastOutcomeScore = update.LastOutcomeScore,
            .FirstSeenAtUtc = MinNonDefaultDate(merged.FirstSeenAtUtc, update.FirstSeenAtUtc),
            .LastSeenAtUtc = MaxNonDefaultDate(merged.LastSeenAtUtc, update.LastSeenAtUtc, DateTime.UtcNow),
            .LastPositiveAtUtc = MaxNullableDate(merged.LastPositiveAtUtc, update.LastPositiveAtUtc),
            .LastNegativeAtUtc = MaxNullableDate(merged.LastNegativeAtUtc, update.LastNegativeAtUtc),
            .LastAmbiguousAtUtc = MaxNullableDate(merged.LastAmbiguousAtUtc, update.LastAmbiguousAtUtc),
            .LastOutcomeKind = NormalizeRetrievalOutcomeKind(PreferLongerText(update.LastOutcomeKind, merged.LastOutcomeKind)),
            .LastIssueSummary = PreferLongerText(update.LastIssueSummary, merged.LastIssueSummary),
            .LastChatId = PreferLongerText(update.LastChatId, merged.LastChatId),
            .LastConversationInstanceId = PreferLongerText(update.LastConversationInstanceId, merged.LastConversationInstanceId),
            .LastResultRowCount = Math.Max(merged.LastResultRowCount, update.LastResultRowCount),
            .LastScore = update.LastScore,
            .LastRecallScore = update.LastRecallScore,
            .LastSemanticScore = update.LastSemanticScore,
            .LastStructuredScore = update.LastStructuredScore,
            .LastExactScore = update.LastExactScore,
            .LastLexicalScore = update.LastLexicalScore,
            .LastSynonymScore = update.LastSynonymScore,
            .LastLearnedScore = update.LastLearnedScore,
            .LastIdentifierScore = update.LastIdentifierScore,
            .LastOutcomeScoreContribution = update.LastOutcomeScoreContribution,
            .LastOutcomeCreditWeight = update.LastOutcomeCreditWeight
        }
    End Function

    ''' <summary>
    ''' Resolves two states by fixed precedence: promoted, then dismissed, then archived, then
    ''' pending_review, then observed. Both inputs are normalized first, so a blank or unknown state
    ''' becomes pending_review and outranks observed; for example, current "observed" with incoming
    ''' Nothing yields "pending_review". A promoted record therefore can never be demoted by a later
    ''' merge.
    ''' </summary>
    Private Shared Function ChooseLearningCandidateState(currentState As String, incomingState As String) As String
        Dim current = NormalizeLearningCandidateState(currentState)
        Dim incoming = NormalizeLearningCandidateState(incomingState)
        If String.Equals(current, "promoted", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(incoming, "promoted", StringComparison.OrdinalIgnoreCase) Then
            Return "promoted"
        End If

        If String.Equals(current, "dismissed", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(incoming, "dismissed", StringComparison.OrdinalIgnoreCase) Then
            Return "dismissed"
        End If

        If String.Equals(current, "archived", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(incoming, "archived", StringComparison.OrdinalIgnoreCase) Then
            Return "archived"
        End If

        If String.Equals(current, "pending_review", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(incoming, "pending_review", StringComparison.OrdinalIgnoreCase) Then
            Return "pending_review"
        End If

        If String.Equals(current, "observed", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(incoming, "observed", StringComparison.OrdinalIgnoreCase) Then
            Return "observed"
        End If

        Return "pending_review"
    End Function

    ''' <summary>
    ''' Blank segments are filtered out before joining, so a lesson without a column leaves no empty
    ''' slot. The kind segment is always present because unknown kinds normalize to
    ''' output_shape_repair. SQL fragments go through the SQL normalizer, and names go through the
    ''' request normalizer.
    ''' </summary>
    Public Shared Function BuildRepairLessonSignature(lesson As KnowledgeRepairLesson) As String
        If lesson Is Nothing Then Return ""
        Return String.Join("|", {
            NormalizeRepairLessonKind(lesson.LessonKind),
            NormalizeRequestSignature(lesson.AffectedTable),
            NormalizeRequestSignature(lesson.AffectedColumn),
            NormalizeExampleSqlSignature(lesson.FailedSqlFragment),
            NormalizeExampleSqlSignature(lesson.CorrectedSqlFragment),
            NormalizeRequestSignature(lesson.SchemaFingerprint)
        }.Where(Function(segment) Not String.IsNullOrWhiteSpace(segment)))
    End Function

    ''' <summary>
    ''' A non-blank IncidentKey overrides everything else, so candidates that share an incident key
    ''' match regardless of kind, request or SQL.
    ''' </summary>
    Public Shared Function BuildLearningCandidateSignature(candidate As KnowledgeLearningCandidate) As String
        If candidate Is Nothing Then Return ""
        If Not String.IsNullOrWhiteSpace(candidate.IncidentKey) Then
            Return $"incident|{NormalizeRequestSignature(candidate.IncidentKey)}"
        End If

        ' The request prefers EffectiveUserRequest over UserRequest. The SQL prefers the failed
        ' SQL, then the plain SQL, then the corrected SQL, so a failure and its later correction
        ' tend to share a signature.
        Dim requestText = FirstNonEmpty(candidate.EffectiveUserRequest, candidate.UserRequest)
        Dim sqlText = FirstNonEmpty(candidate.FailedSql, candidate.Sql, candidate.CorrectedSql)
        Return String.Join("|", {
            NormalizeLearningCandidateKind(candidate.CandidateKind),
            NormalizeRequestSignature(requestText),
            NormalizeExampleSqlSignature(sqlText),
            NormalizeRequestSignature(candidate.SchemaFingerprint)
        }.Where(Function(segment) Not String.IsNullOrWhiteSpace(segment)))
    End Function

    ''' <summary>
    ''' Identity is kind, lowercased candidate id, request, provider and schema. The stored
    ''' RequestSignature is used when present; otherwise one is derived from RequestText. Blank
    ''' segments are dropped before joining.
    ''' </summary>
    Public Shared Function BuildRetrievalOutcomeSignature(outcomeRecord As KnowledgeRetrievalOutcomeRecord) As String
        If outcomeRecord Is Nothing Then Return ""
        Dim requestSignature = NormalizeRequestSignature(FirstNonEmpty(
            outcomeRecord.RequestSignature,
            BuildRequestSignature(outcomeRecord.RequestText)))

        Return String.Join("|", {
            NormalizeRetrievalOutcomeCandidateKind(outcomeRecord.CandidateKind),
            If(outcomeRecord.CandidateId, "").Trim().ToLowerInvariant(),
            requestSignature,
            NormalizeRequestSignature(outcomeRecord.ProviderKind),
            NormalizeRequestSignature(outcomeRecord.SchemaFingerprint)
        }.Where(Function(segment) Not String.IsNullOrWhiteSpace(segment)))
    End Function

    ''' <summary>
    ''' Both branches return the same value, so any input, listed or not, comes back trimmed and
    ''' lowercased, and blank stays blank. The listed cases show the kinds this store produces.
    ''' </summary>
    Public Shared Function NormalizeRetrievalOutcomeCandidateKind(kind As String) As String
        Dim normalized = If(kind, "").Trim().ToLowerInvariant()
        Select Case normalized
            Case "join_rule", "example_report", "successful_query", "repair_lesson", "memory", "join_skeleton", "successful_query_summary"
                Return normalized
            Case Else
                Return normalized
        End Select
    End Function

    ''' <summary>
    ''' Unknown non-blank kinds pass through unchanged, and only a blank or Nothing kind becomes
    ''' "ambiguous"; for example, "  Zero_Result " gives "zero_result" and "" gives "ambiguous".
    ''' </summary>
    Public Shared Function NormalizeRetrievalOutcomeKind(kind As String) As String
        Dim normalized = If(kind, "").Trim().ToLowerInvariant()
        Select Case normalized
            Case "approved_success", "repair_success", "validated_execution", "user_rejected", "zero_result", "validation_failed", "execution_failed", "ambiguous"
                Return normalized
            Case Else
                Return If(String.IsNullOrWhiteSpace(normalized), "ambiguous", normalized)
        End Select
    End Function

    ''' <summary>
    ''' As with outcome kinds, unknown roles are preserved and only a blank role defaults, here to
    ''' "selected".
    ''' </summary>
    Public Shared Function NormalizeRetrievalOutcomeSelectionRole(role As String) As String
        Dim normalized = If(role, "").Trim().ToLowerInvariant()
        Select Case normalized
            Case "selected", "omitted", "summary", "support"
                Return normalized
            Case Else
                Return If(String.IsNullOrWhiteSpace(normalized), "selected", normalized)
        End Select
    End Function

    ''' <summary>
    ''' Unlike the retrieval normalizers, any unlisted or blank kind is replaced with
    ''' "repair_lesson" rather than kept, so unknown kinds all share one signature segment.
    ''' </summary>
    Public Shared Function NormalizeLearningCandidateKind(kind As String) As String
        Dim normalized = If(kind, "").Trim().ToLowerInvariant()
        Select Case normalized
            Case "successful_query", "repair_lesson", "rejected_query", "eval_fixture", "retrieval_outcome"
                Return normalized
            Case Else
                Return "repair_lesson"
        End Select
    End Function

    ''' <summary>
    ''' Any unlisted or blank state collapses to "pending_review", which gives
    ''' ChooseLearningCandidateState exactly five possible inputs.
    ''' </summary>
    Public Shared Function NormalizeLearningCandidateState(state As String) As String
        Dim normalized = If(state, "").Trim().ToLowerInvariant()
        Select Case normalized
            Case "pending_review", "observed", "promoted", "dismissed", "archived"
                Return normalized
            Case Else
                Return "pending_review"
        End Select
    End Function

    ''' <summary>
    ''' Classifies by case-insensitive substring tests on the reason code and issue summary joined
    ''' together. The checks run in a fixed order, so the first rule that matches wins: "column type
    ''' mismatch" gives literal_type_mismatch because "type" is tested before "column". A Nothing
    ''' candidate gives an empty signal and therefore output_shape_repair.
    ''' </summary>
    Private Shared Function InferRepairLessonKindFromLearningCandidate(candidate As KnowledgeLearningCandidate) As String
        Dim signal = $"{If(candidate?.ReasonCode, "")} {If(candidate?.IssueSummary, "")}".Trim()
        If signal.IndexOf("COMPARE", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           signal.IndexOf("literal", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           signal.IndexOf("type", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return "literal_type_mismatch"
        End If

        If signal.IndexOf("COLUMN", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           signal.IndexOf("field", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return "invalid_column"
        End If

        If signal.IndexOf("OBJECT", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           signal.IndexOf("TABLE", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return "invalid_table"
        End If

        If signal.IndexOf("join", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return "join_repair"
        End If

        Return "output_shape_repair"
    End Function

    ''' <summary>
    ''' Assembles a two-sentence instruction, substituting stock wording for each blank input. For
    ''' example, blank request, issue "bad column" and blank fragment produce "When building SQL for
    ''' similar requests, avoid the captured failing pattern because validation reported: bad
    ''' column. use the curated correction captured with this lesson."
    ''' </summary>
    Private Shared Function BuildLearningCandidateRepairGuidance(requestText As String, issueSummary As String, correctedFragment As String) As String
        Dim requestPart = If(String.IsNullOrWhiteSpace(requestText), "for similar requests", $"for requests like ""{requestText.Trim()}""")
        Dim issuePart = If(String.IsNullOrWhiteSpace(issueSummary), "the captured SQL failed validation", $"validation reported: {issueSummary.Trim()}")
        Dim correctionPart = If(String.IsNullOrWhiteSpace(correctedFragment), "use the curated correction captured with this lesson", $"use the curated correction pattern: {correctedFragment.Trim()}")
        Return $"When building SQL {requestPart}, avoid the captured failing pattern because {issuePart}. {correctionPart}.".Trim()
    End Function

    ''' <summary>
    ''' Collapses every whitespace run, including newlines, to one space, then caps the text at 800
    ''' characters. TrimEnd drops a space left at the cut, so a 1000-character fragment whose 800th
    ''' character is a space comes back with 799 characters.
    ''' </summary>
    Private Shared Function TrimLearningSqlFragment(sql As String) As String
        Dim normalized = Regex.Replace(If(sql, "").Trim(), "\s+", " ")
        Const maxLength As Integer = 800
        If normalized.Length <= maxLength Then Return normalized
        Return normalized.Substring(0, maxLength).TrimEnd()
    End Function

    ''' <summary>
    ''' The fallback matches the last branch of InferRepairLessonKindFromLearningCandidate, so an
    ''' inferred or defaulted kind survives normalization unchanged.
    ''' </summary>
    Public Shared Function NormalizeRepairLessonKind(kind As String) As String
        Dim normalized = If(kind, "").Trim().ToLowerInvariant()
        Select Case normalized
            Case "literal_type_mismatch", "invalid_column", "invalid_table", "join_repair", "output_shape_repair"
                Return normalized
            Case Else
                Return "output_shape_repair"
        End Select
    End Function

    Public Shared Function BuildRepairLessonGuidance(lesson As KnowledgeRepairLesson) As String
        If lesson Is Nothing Then Return ""
        ' Target is "Table.Column", or just whichever part is non-blank, or empty; for example,
        ' table "Orders" with a blank column gives "Orders".
        Dim target = String.Join(".", {lesson.AffectedTable, lesson.AffectedColumn}.Where(Function(item) Not String.IsNullOrWhiteSpace(item)))
        ' The literal-type message needs a target; without one this case falls through to the
        ' generic message at the end.
        If String.Equals(NormalizeRepairLessonKind(lesson.LessonKind), "literal_type_mismatch", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.IsNullOrWhiteSpace(target) Then
            Return $"{target} must be compared using SQL literals compatible with its live schema type. Prior failing fragment: {lesson.FailedSqlFragment}. Validated correction: {lesson.CorrectedSqlFragment}.".Trim()
        End If

        If String.Equals(NormalizeRepairLessonKind(lesson.LessonKind), "invalid_column", StringComparison.OrdinalIgnoreCase) Then
            ' Looks for where the corrected SQL actually qualifies the column. A location that
            ' differs from the failed target produces the relocation message; otherwise the
            ' generic invalid-column message is used.
            Dim correctedLocation = InferCorrectedColumnLocation(lesson.CorrectedSql, lesson.AffectedColumn)
            If Not String.IsNullOrWhiteSpace(correctedLocation) AndAlso
               Not String.Equals(correctedLocation, target, StringComparison.OrdinalIgnoreCase) Then
                Return $"Do not ground {lesson.AffectedColumn} on {lesson.AffectedTable} when live validation rejects that qualified column. The validated repair grounded it as {correctedLocation}; use the live schema to ground related output fields on the table that actually exposes those columns.".Trim()
            End If

            Return $"Do not reuse invalid qualified columns from {lesson.AffectedTable}. Live validation rejected {target}; choose a column/table pair present in the live schema for this request's output shape.".Trim()
        End If

        Return $"Avoid the prior failing SQL pattern for {target}. Validation issue: {lesson.ValidatorIssueSummary}. Validated correction: {lesson.CorrectedSqlFragment}.".Trim()
    End Function

    ''' <summary>
    ''' Returns the first qualified reference to the column in the SQL, with all whitespace removed,
    ''' or "" when the SQL or column is blank or no qualified reference exists.
    ''' </summary>
    Private Shared Function InferCorrectedColumnLocation(sql As String, columnName As String) As String
        Dim normalizedSql = If(sql, "").Trim()
        Dim normalizedColumn = If(columnName, "").Trim()
        If String.IsNullOrWhiteSpace(normalizedSql) OrElse String.IsNullOrWhiteSpace(normalizedColumn) Then Return ""

        ' At least one qualifier followed by a dot is required, either bracketed or a plain
        ' identifier, and several may chain, as in schema.table.column. The column may be
        ' bracketed or a whole word, and the match is case-insensitive. Regex.Escape makes
        ' characters in the column name match literally. "SELECT c . Name FROM Customers c" with
        ' column "Name" yields "c.Name", the alias rather than the table.
        Dim pattern = $"(?i)(?:\b|(?=\[))(?<table>(?:\[[^\]]+\]|[A-Za-z_][A-Za-z0-9_$#]*)\s*\.\s*)+(?:\[{Regex.Escape(normalizedColumn)}\]|\b{Regex.Escape(normalizedColumn)}\b)"
        Dim match = Regex.Match(normalizedSql, pattern)
        If Not match.Success Then Return ""

        Return Regex.Replace(match.Value, "\s+", "").Trim()
    End Function

    ''' <summary>
    ''' Pools both histories, drops Nothing entries and sorts newest first. It then keeps one event
    ''' per case-insensitive key of source, provider, version, schema, outcome, issue and row count.
    ''' Because First is taken after the sort, each key keeps its newest event, and GroupBy keeps
    ''' groups in order of first appearance, so Take(25) keeps the 25 most recent distinct events.
    ''' </summary>
    Private Shared Function MergeSuccessfulQueryValidationHistory(
    current As IEnumerable(Of KnowledgeSuccessfulQueryValidationEvent),
    incoming As IEnumerable(Of KnowledgeSuccessfulQueryValidationEvent)) As List(Of KnowledgeSuccessfulQueryValidationEvent)

        Dim merged = CloneSuccessfulQueryValidationHistory(current)
        merged.AddRange(CloneSuccessfulQueryValidationHistory(incoming))
        Return merged _
            .Where(Function(item) item IsNot Nothing) _
            .OrderByDescending(Function(item) item.ValidatedAtUtc) _
            .GroupBy(Function(item) $"{item.ValidationSource}|{item.ProviderKind}|{item.ProviderVersion}|{item.SchemaFingerprint}|{item.Outcome}|{item.IssueSummary}|{item.ResultRowCount}", StringComparer.OrdinalIgnoreCase) _
            .Select(Function(group) group.First()) _
            .Take(25) _
            .ToList()
    End Function

    ''' <summary>
    ''' All five segments are kept even when blank, so each position always means the same field and
    ''' a missing column leaves an empty slot instead of shifting the others. The join type is
    ''' normalized before the request normalizer runs.
    ''' </summary>
    Public Shared Function BuildJoinRuleSignature(rule As KnowledgeJoinRule) As String
        Dim parts = {
            NormalizeRequestSignature(rule.FromTable),
            NormalizeRequestSignature(rule.FromColumn),
            NormalizeRequestSignature(rule.ToTable),
            NormalizeRequestSignature(rule.ToColumn),
            NormalizeRequestSignature(NormalizeJoinType(rule.JoinType))
        }
        Return String.Join("|", parts)
    End Function

    ''' <summary>
    ''' Term, scope and target stay positional: blank segments are not filtered, matching the
    ''' join-rule layout.
    ''' </summary>
    Private Shared Function BuildSchemaVocabularySignature(entry As KnowledgeSchemaVocabularyEntry) As String
        If entry Is Nothing Then Return ""
        Return String.Join("|", {
            NormalizeRequestSignature(entry.Term),
            NormalizeSchemaVocabularyScope(entry.Scope),
            NormalizeRequestSignature(entry.AppliesTo)
        })
    End Function

    ''' <summary>
    ''' Picks one identity by priority: the source view for VDM reports, then the normalized SQL
    ''' template, then the user request, then the name. The prefixes keep, for example, a request
    ''' signature from colliding with an identical name signature.
    ''' </summary>
    Private Shared Function BuildExampleReportSignature(query As KnowledgeExampleReport) As String
        If IsVdmExampleReport(query) AndAlso Not String.IsNullOrWhiteSpace(query.SourceViewName) Then
            Return $"vdm:{NormalizeRequestSignature(query.SourceViewName)}"
        End If

        Dim normalizedSql = NormalizeExampleSqlSignature(query.SqlTemplate)
        If Not String.IsNullOrWhiteSpace(normalizedSql) Then
            Return $"sql:{normalizedSql}"
        End If

        Dim requestSignature = NormalizeRequestSignature(query.UserRequest)
        If String.IsNullOrWhiteSpace(requestSignature) Then
            Return $"name:{NormalizeRequestSignature(query.Name)}"
        End If

        Return $"request:{requestSignature}"
    End Function

    ''' <summary>
    ''' Thin public entry point over the shared core builder.
    ''' </summary>
    Public Shared Function BuildSuccessfulQueryShapeSignature(query As KnowledgeSuccessfulQuery) As String
        Return BuildSuccessfulQueryShapeSignatureCore(query)
    End Function

    ''' <summary>
    ''' Equal to the normalized text, so request signatures and NormalizeRequestSignature output can
    ''' be compared directly.
    ''' </summary>
    Public Shared Function BuildRequestSignature(requestText As String) As String
        Return NormalizeRequestSignature(requestText)
    End Function

    ''' <summary>
    ''' Identifies a query by its tables and join conditions only. Empty SQL or no recognizable
    ''' table sequence yields "", which callers can treat as having no skeleton.
    ''' </summary>
    Public Shared Function BuildSuccessfulQueryJoinSkeletonSignature(sql As String) As String
        Dim normalizedSql = NormalizeExampleSqlSignature(sql)
        If String.IsNullOrWhiteSpace(normalizedSql) Then Return ""

        Dim tableSequence = ExtractSqlTableSequence(normalizedSql)
        If String.IsNullOrWhiteSpace(tableSequence) Then Return ""

        ' Captures each ON predicate lazily, up to the next JOIN keyword, WHERE, GROUP BY, ORDER
        ' BY, HAVING or the end; Singleline lets a predicate span lines. Predicates are
        ' space-collapsed and uppercased, and at most 12 are kept. "FROM A JOIN B ON A.id = B.aid
        ' WHERE x" contributes "A.ID = B.AID".
        Dim joinPredicates = Regex.Matches(
            normalizedSql,
            "\bON\s+(.+?)(?=\b(?:INNER|LEFT|RIGHT|FULL|CROSS)?\s*JOIN\b|\bWHERE\b|\bGROUP\s+BY\b|\bORDER\s+BY\b|\bHAVING\b|$)",
            RegexOptions.IgnoreCase Or RegexOptions.Singleline
        ).Cast(Of Match)() _
         .Select(Function(match) Regex.Replace(match.Groups(1).Value, "\s+", " ").Trim().ToUpperInvariant()) _
         .Where(Function(fragment) Not String.IsNullOrWhiteSpace(fragment)) _
         .Take(12) _
         .ToList()

        ' Queries without ON clauses, such as single-table selects, are identified by the table
        ' sequence alone.
        If joinPredicates.Count = 0 Then Return $"tables:{tableSequence}"
        Return $"tables:{tableSequence}|joins:{String.Join(";", joinPredicates)}"
    End Function

    ''' <summary>
    ''' Describes a query's shape so that structurally identical queries with different literals can
    ''' match. Optional parts are appended in a fixed order and skipped when blank.
    ''' </summary>
    Private Shared Function BuildSuccessfulQueryPatternSignature(query As KnowledgeSuccessfulQuery) As String
        If query Is Nothing Then Return ""

        Dim normalizedSql = NormalizeExampleSqlSignature(query.Sql)
        Dim tableSequence = ExtractSqlTableSequence(normalizedSql)
        Dim projectionSignature = BuildProjectionSignature(query)
        Dim groupBySignature = ExtractGroupBySignature(normalizedSql)
        ' Aggregate flags are sorted so that, for example, SUM before COUNT and COUNT before SUM
        ' give the same segment.
        Dim aggregateSignature = String.Join(",", GetAggregateFlags(normalizedSql).OrderBy(Function(flag) flag, StringComparer.OrdinalIgnoreCase))
        ' Filter and sort shapes are read from the raw SQL, while tables, grouping and aggregates
        ' use the normalized SQL.
        Dim filterShape = ExtractFilterShape(query.Sql)
        Dim orderByShape = ExtractOrderByShape(query.Sql)

        Dim signatureParts As New List(Of String)()
        If Not String.IsNullOrWhiteSpace(tableSequence) Then signatureParts.Add($"tables:{tableSequence}")
        If Not String.IsNullOrWhiteSpace(projectionSignature) Then signatureParts.Add($"projection:{projectionSignature}")
        If Not String.IsNullOrWhiteSpace(groupBySignature) Then signatureParts.Add($"group:{groupBySignature}")
        If Not String.IsNullOrWhiteSpace(aggregateSignature) Then signatureParts.Add($"agg:{aggregateSignature}")
        ' The filter segment is always present, with "filters:none" as the fallback, so a filtered
        ' query and an otherwise identical unfiltered one never share a signature.
        If Not String.IsNullOrWhiteSpace(filterShape) Then
            signatureParts.Add($"filters:{filterShape}")
        Else
            signatureParts.Add("filters:none")
        End If
        If Not String.IsNullOrWhiteSpace(orderByShape) Then signatureParts.Add($"sort:{orderByShape}")
        ' DISTINCT is only a trailing flag, so two shapes that differ only by DISTINCT still
        ' differ in the final segment.
        If normalizedSql.Contains("SELECT DISTINCT", StringComparison.OrdinalIgnoreCase) Then signatureParts.Add("distinct")
        Return String.Join("|", signatureParts)
    End Function

End Class
