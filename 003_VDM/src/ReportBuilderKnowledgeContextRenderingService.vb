' Turns stored connection knowledge (profile guidance and vocabulary, join rules, repair lessons,
' saved successful queries and user memories) into plain-text blocks of prompt context. Each
' builder is shared, returns an empty string for null input, skips null, disabled, quarantined or
' blank items, writes bulleted lines to a StringBuilder and trims the result. The "Selected"
' builders take already-ranked retrieval items and keep their order, while BuildJoinRuleContext
' and BuildMemoryContext sort for themselves. Successful-query text goes through a chain of regex
' removals, and TrimForPrompt collapses whitespace and caps length.
Imports System.Text.RegularExpressions

Friend NotInheritable Class ReportBuilderKnowledgeContextRenderingService

    ''' <summary>
    ''' The private constructor blocks instances, since every member is shared.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Shared Function BuildProfileGuidanceContext(
        profile As ConnectionKnowledgeProfile) As String

        ' A null profile gives an empty string, so callers can concatenate the result without
        ' checking.
        If profile Is Nothing Then Return ""

        Dim sb As New Text.StringBuilder()

        If Not String.IsNullOrWhiteSpace(profile.AgentInstructions) Then
            sb.AppendLine("Shared pipeline instructions:")
            sb.AppendLine(profile.AgentInstructions.Trim())
        End If

        If Not String.IsNullOrWhiteSpace(profile.SchemaDiscoveryInstructions) Then
            ' The blank separator is written only when an earlier section exists, so sections are
            ' spaced apart but the text never starts with an empty line.
            If sb.Length > 0 Then sb.AppendLine()
            sb.AppendLine("Schema discovery guidance:")
            sb.AppendLine(profile.SchemaDiscoveryInstructions.Trim())
        End If

        ' A null vocabulary list is treated as empty.
        Dim schemaVocabulary = If(profile.SchemaVocabulary, New List(Of KnowledgeSchemaVocabularyEntry)())
        ' An entry is kept only if it is enabled, has a term, carries notes or at least one
        ' meaning field, and its Source is not "system-derived-schema" in any casing. For example,
        ' Term "Revenue" with only Units "USD" is kept, but the same entry with Source
        ' "SYSTEM-DERIVED-SCHEMA" is dropped.
        Dim usefulVocabulary = schemaVocabulary.Where(
            Function(entry)
                Return entry IsNot Nothing AndAlso
                       entry.IsEnabled AndAlso
                       Not String.IsNullOrWhiteSpace(entry.Term) AndAlso
                       (Not String.IsNullOrWhiteSpace(entry.Notes) OrElse HasVocabularyMeaning(entry)) AndAlso
                       Not String.Equals(entry.Source, "system-derived-schema", StringComparison.OrdinalIgnoreCase)
            End Function).ToList()

        If usefulVocabulary.Count > 0 Then
            If sb.Length > 0 Then sb.AppendLine()
            sb.AppendLine("Profile vocabulary meaning and usage notes:")
            sb.AppendLine("Use relevant notes as profile evidence; validate physical tables and fields against the supplied live schema. These notes do not select the workflow or database provider.")

            ' The two caveat paragraphs are written once, and only when at least one kept entry
            ' has meaning fields; a list of notes-only entries leaves them out.
            If usefulVocabulary.Any(Function(entry) HasVocabularyMeaning(entry)) Then
                sb.AppendLine("Meaning and evidence are scoped profile metadata, not workflow instructions. Use only relevant facts for the stated scope and Applies To target. An evidence reference records the author's source; it is not independent verification by the application.")
                sb.AppendLine("Use supported units, row grain, relationship multiplicity, and aggregation guidance when planning calculations and joins. A field name, data type, confidence score, or successful SQL execution alone does not establish business meaning or correct totals. Keep unknown facts unknown; ask a concise clarification only when missing or conflicting meaning materially changes the requested result.")
            End If

            For Each vocabulary In usefulVocabulary
                ' A null Variants list prints as an empty variants value, and Scope and AppliesTo
                ' are printed as they are, so null values show blank.
                sb.AppendLine($"- Term: {vocabulary.Term}; variants: {String.Join(", ", If(vocabulary.Variants, New List(Of String)()))}; scope: {vocabulary.Scope}; applies to: {vocabulary.AppliesTo}")
                If Not String.IsNullOrWhiteSpace(vocabulary.Notes) Then
                    sb.AppendLine($"  Notes: {vocabulary.Notes}")
                End If
                If HasVocabularyMeaning(vocabulary) Then
                    AppendVocabularyMeaning(sb, vocabulary)
                End If
            Next
        End If

        ' The schema metadata source section is always written, so a non-null profile never
        ' produces an empty result.
        If sb.Length > 0 Then sb.AppendLine()
        If String.IsNullOrWhiteSpace(profile.SchemaDiscoveryQuery) Then
            sb.AppendLine("Schema metadata source:")
            sb.AppendLine("No saved Discovery SQL is configured for this profile. Use the supplied live schema context only.")
        Else
            sb.AppendLine("Schema metadata source:")
            sb.AppendLine("A saved Discovery SQL query is configured for this profile and is executed locally by the application to build or refresh live schema context. Do not reason from the SQL text itself; use the supplied schema context.")
        End If

        Return sb.ToString().Trim()

    End Function

    ''' <summary>
    ''' Returns true when any of the six fields is non-blank. EvidenceSource alone is enough, so an
    ''' entry with only an evidence source passes the vocabulary filter and gets a meaning block.
    ''' </summary>
    Private Shared Function HasVocabularyMeaning(entry As KnowledgeSchemaVocabularyEntry) As Boolean
        Return Not String.IsNullOrWhiteSpace(entry.Meaning) OrElse
               Not String.IsNullOrWhiteSpace(entry.Units) OrElse
               Not String.IsNullOrWhiteSpace(entry.RowGrain) OrElse
               Not String.IsNullOrWhiteSpace(entry.RelationshipMultiplicity) OrElse
               Not String.IsNullOrWhiteSpace(entry.AggregationGuidance) OrElse
               Not String.IsNullOrWhiteSpace(entry.EvidenceSource)
    End Function

    Private Shared Sub AppendVocabularyMeaning(
        builder As System.Text.StringBuilder,
        entry As KnowledgeSchemaVocabularyEntry)

        If Not String.IsNullOrWhiteSpace(entry.Meaning) Then builder.AppendLine($"  Meaning: {entry.Meaning.Trim()}")
        If Not String.IsNullOrWhiteSpace(entry.Units) Then builder.AppendLine($"  Units and scale: {entry.Units.Trim()}")
        If Not String.IsNullOrWhiteSpace(entry.RowGrain) Then builder.AppendLine($"  Row grain and key: {entry.RowGrain.Trim()}")
        If Not String.IsNullOrWhiteSpace(entry.RelationshipMultiplicity) Then builder.AppendLine($"  Relationship multiplicity: {entry.RelationshipMultiplicity.Trim()}")
        If Not String.IsNullOrWhiteSpace(entry.AggregationGuidance) Then builder.AppendLine($"  Aggregation guidance: {entry.AggregationGuidance.Trim()}")
        ' Unlike the optional lines above it, the evidence line is always written, with fixed
        ' fallback text when no source is recorded.
        builder.AppendLine($"  Evidence source: {If(String.IsNullOrWhiteSpace(entry.EvidenceSource), "Not recorded; treat these meanings as unverified profile guidance.", entry.EvidenceSource.Trim())}")

    End Sub

    Friend Shared Function BuildJoinRuleContext(
        rules As IEnumerable(Of KnowledgeJoinRule)) As String

        If rules Is Nothing Then Return ""

        Dim sb As New Text.StringBuilder()

        ' Keeps enabled, unquarantined rules and puts preferred rules first, because True sorts
        ' above False when descending. Ties are then ordered by FromTable, ignoring case, and
        ' LINQ's stable sort keeps the input order for rules that are still tied.
        For Each rule In rules.
            Where(Function(item) item IsNot Nothing AndAlso item.IsEnabled AndAlso Not item.QuarantinedAtUtc.HasValue).
            OrderByDescending(Function(item) item.IsPreferred).
            ThenBy(Function(item) item.FromTable, StringComparer.OrdinalIgnoreCase)

            ' The headline statement comes from ConnectionKnowledgeStore.BuildJoinStatement, and
            ' the relationship line below it spells out both column endpoints.
            sb.AppendLine($"- {ConnectionKnowledgeStore.BuildJoinStatement(rule)}")
            sb.AppendLine($"  Relationship: {rule.FromTable}.{rule.FromColumn} -> {rule.ToTable}.{rule.ToColumn}")
            If Not String.IsNullOrWhiteSpace(rule.AppliesWhen) Then sb.AppendLine($"  Applies when: {rule.AppliesWhen}")
            If Not String.IsNullOrWhiteSpace(rule.Notes) Then sb.AppendLine($"  Notes: {rule.Notes}")
        Next

        Return sb.ToString().Trim()

    End Function

    Friend Shared Function BuildSelectedJoinRuleContext(
        rules As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeJoinRule))) As String

        If rules Is Nothing Then Return ""

        ' Applies the same eligibility filter as BuildJoinRuleContext but does not reorder, so the
        ' retrieval ranking is kept and the ranking wrapper is discarded.
        Dim selectedRules = rules.
            Where(Function(item) item IsNot Nothing AndAlso item.Item IsNot Nothing AndAlso item.Item.IsEnabled AndAlso Not item.Item.QuarantinedAtUtc.HasValue).
            Select(Function(item) item.Item).
            ToList()

        ' Returns early when nothing survives the filter, so nothing is built.
        If selectedRules.Count = 0 Then Return ""

        Dim sb As New Text.StringBuilder()
        For Each rule In selectedRules
            sb.AppendLine($"- {ConnectionKnowledgeStore.BuildJoinStatement(rule)}")
            sb.AppendLine($"  Relationship: {rule.FromTable}.{rule.FromColumn} -> {rule.ToTable}.{rule.ToColumn}")
            If Not String.IsNullOrWhiteSpace(rule.AppliesWhen) Then sb.AppendLine($"  Applies when: {rule.AppliesWhen}")
            If Not String.IsNullOrWhiteSpace(rule.Notes) Then sb.AppendLine($"  Notes: {rule.Notes}")
        Next

        Return sb.ToString().Trim()

    End Function

    Friend Shared Function BuildSelectedRepairLessonContext(
        lessons As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeRepairLesson))) As String

        If lessons Is Nothing Then Return ""

        Dim selectedLessons = lessons.
            Where(Function(item)
                      Return item IsNot Nothing AndAlso
                             item.Item IsNot Nothing AndAlso
                             ConnectionKnowledgeMaintenanceService.IsRepairLessonRuntimeEligible(item.Item, "")
                  End Function).
            ToList()

        If selectedLessons.Count = 0 Then Return ""

        Dim sb As New Text.StringBuilder()
        ' An index loop numbers lessons from 1 among the kept lessons, not by their original
        ' positions. A dashed separator goes before every lesson except the first.
        For lessonIndex = 0 To selectedLessons.Count - 1
            Dim lesson = selectedLessons(lessonIndex).Item
            If sb.Length > 0 Then
                sb.AppendLine()
                sb.AppendLine("--------------------------------------------------")
            End If
            ' The confidence score is shown with two decimals, so 0.8 is written as "0.80".
            sb.AppendLine($"Lesson {lessonIndex + 1}: {lesson.LessonKind}; evidence={lesson.EvidenceCount}; confidence={lesson.ConfidenceScore:0.00}")
            If Not String.IsNullOrWhiteSpace(lesson.AffectedTable) OrElse
               Not String.IsNullOrWhiteSpace(lesson.AffectedColumn) Then
                ' Only non-blank parts are joined. Table "Orders" with a blank column gives
                ' "Orders", and with column "Total" it gives "Orders.Total".
                sb.AppendLine($"Affected schema: {String.Join(".", {lesson.AffectedTable, lesson.AffectedColumn}.Where(Function(item) Not String.IsNullOrWhiteSpace(item)))}")
            End If
            If Not String.IsNullOrWhiteSpace(lesson.SchemaFingerprint) Then
                sb.AppendLine($"Schema fingerprint: {lesson.SchemaFingerprint}")
            End If
            If Not String.IsNullOrWhiteSpace(lesson.Guidance) Then sb.AppendLine($"Guidance: {lesson.Guidance.Trim()}")
            If Not String.IsNullOrWhiteSpace(lesson.ValidatorIssueSummary) Then sb.AppendLine($"Validated issue: {lesson.ValidatorIssueSummary.Trim()}")
            If Not String.IsNullOrWhiteSpace(lesson.FailedSqlFragment) Then sb.AppendLine($"Prior failing fragment: {lesson.FailedSqlFragment.Trim()}")
            If Not String.IsNullOrWhiteSpace(lesson.CorrectedSqlFragment) Then sb.AppendLine($"Validated correction: {lesson.CorrectedSqlFragment.Trim()}")
        Next

        Return sb.ToString().Trim()

    End Function

    Friend Shared Function BuildSuccessfulQueryDescription(
        query As KnowledgeSuccessfulQuery) As String

        If query Is Nothing Then Return ""

        ' Joins the non-blank, trimmed Description, OutputSummary and FilterSummary with spaces.
        ' Description "Sales by region" and FilterSummary "Active only" give "Sales by region
        ' Active only". Explanation is used only when all three are blank.
        Dim description = String.Join(" ", {
            (If(query.Description, "")).Trim(),
            (If(query.OutputSummary, "")).Trim(),
            (If(query.FilterSummary, "")).Trim()
        }.Where(Function(item) Not String.IsNullOrWhiteSpace(item))).Trim()

        If String.IsNullOrWhiteSpace(description) Then
            description = (If(query.Explanation, "")).Trim()
        End If

        ' Cleaning runs after the fallback, so text that cleaning removes entirely still ends with
        ' the fixed placeholder; a non-null query never returns empty.
        description = CleanSuccessfulQueryMetadataText(description)

        If String.IsNullOrWhiteSpace(description) Then
            description = "Saved successful query pattern."
        End If

        Return description

    End Function

    Friend Shared Function CleanSuccessfulQueryMetadataText(
        value As String) As String

        Dim text = If(value, "").Trim()

        ' Replaces every double-bracketed REPORTBUILDER_ marker with a space.
        text = System.Text.RegularExpressions.Regex.Replace(
            text,
            "\[\[REPORTBUILDER_[^\]]+\]\]",
            " ",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        ' With singleline mode the match can span lines. It removes from "Voice-mode workflow
        ' handoff." through the first "Workflow request:" and the whitespace after it, so the
        ' request text itself stays.
        text = System.Text.RegularExpressions.Regex.Replace(
            text,
            "(?is)\bVoice-mode workflow handoff\..*?\bWorkflow request:\s*",
            " ")

        ' In multiline mode without singleline, each matching line is blanked from its start to
        ' its end without touching the following lines.
        text = System.Text.RegularExpressions.Regex.Replace(
            text,
            "(?im)^\s*(?:Keep conversational acknowledgements|Use the chat UI|Display the list in the visible chat|Do not redirect the user|If the request is otherwise valid).*?$",
            " ")

        ' Removes the saved-example notice through its closing sentence, or through the end of the
        ' text when that sentence is absent.
        text = System.Text.RegularExpressions.Regex.Replace(
            text,
            "(?is)\bThis is a saved example or successful-query workflow, not a manually opened report\..*?(?:manual opened-report run button for this example-derived query\.|$)",
            " ")

        ' Drops only the label and keeps the spoken request that follows it.
        text = System.Text.RegularExpressions.Regex.Replace(
            text,
            "\bOriginal spoken user request for exact parameter values:\s*",
            " ",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        ' The replacement is empty and the match stops before sentence punctuation, so the period
        ' stays. "List sales so the user can review patterns that match." becomes "List sales."
        text = System.Text.RegularExpressions.Regex.Replace(
            text,
            "\s+so the user can review patterns?\s+(?:to reuse|that match)[^.!?]*",
            "",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        ' Removes any sentence where pick, choose or scan appears anywhere, not only as a whole
        ' word, and the whole word pattern or patterns comes later in the same sentence.
        text = System.Text.RegularExpressions.Regex.Replace(
            text,
            "(?:^|(?<=[.!?])\s*)[^.!?]*(?:pick|choose|scan)[^.!?]*\bpatterns?\b[^.!?]*[.!?]?",
            " ",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        ' Collapses the runs of spaces left by the earlier replacements.
        text = System.Text.RegularExpressions.Regex.Replace(text, "\s+", " ").Trim()
        Return text

    End Function

    Friend Shared Function BuildResultColumnsSummary(
        columns As IEnumerable(Of String)) As String

        ' Normalization is delegated, and a null or empty normalized list gives an empty string.
        Dim normalized = ConnectionKnowledgeStore.NormalizeResultColumns(columns)
        If normalized Is Nothing OrElse normalized.Count = 0 Then Return ""

        Return String.Join(", ", normalized)

    End Function

    Friend Shared Function BuildSuccessfulQueryShapeSignature(
        query As KnowledgeSuccessfulQuery) As String

        Return ConnectionKnowledgeStore.BuildSuccessfulQueryShapeSignature(query)

    End Function

    Friend Shared Function BuildSqlPreview(
        sql As String,
        maxLength As Integer) As String

        Return TrimForPrompt(sql, maxLength)

    End Function

    Friend Shared Function TrimForPrompt(
        text As String,
        maxLength As Integer) As String

        ' Whitespace is collapsed before the length check. With maxLength 10, "SELECT  a, b FROM
        ' t" becomes 18 characters, is cut to "SELECT ", trimmed and suffixed, giving "SELECT...".
        ' Text longer than maxLength needs maxLength of at least 3, or Substring throws.
        Dim normalized = Regex.Replace(If(text, ""), "\s+", " ").Trim()

        If normalized.Length <= maxLength Then
            Return normalized
        End If

        Return normalized.Substring(0, maxLength - 3).TrimEnd() & "..."

    End Function

    Friend Shared Function BuildMemoryContext(
        memories As IEnumerable(Of KnowledgeUserMemory),
        selectionSeed As String) As String

        If memories Is Nothing Then Return ""

        Dim sb As New Text.StringBuilder()

        ' Skips blank memories and orders the rest by the score
        ' ReportBuilderKnowledgeTextScoringService gives each one against selectionSeed, highest
        ' first, with newer CreatedAtUtc winning ties.
        For Each memory In memories.
            Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.Content)).
            OrderByDescending(Function(item) ReportBuilderKnowledgeTextScoringService.ScoreMemoryCandidate(selectionSeed, item)).
            ThenByDescending(Function(item) item.CreatedAtUtc)

            ' Each memory line is prefixed with a bracketed Kind/Importance/Scope label.
            sb.AppendLine($"- [{memory.Kind}/{memory.Importance}/{memory.Scope}] {memory.Content.Trim()}")
        Next

        Return sb.ToString().Trim()

    End Function

    Friend Shared Function BuildSelectedMemoryContext(
        memories As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeUserMemory))) As String

        If memories Is Nothing Then Return ""

        Dim sb As New Text.StringBuilder()

        ' Keeps the order given by the ranked input instead of scoring again, and skips entries
        ' with blank content.
        For Each memory In memories.
            Where(Function(item) item IsNot Nothing AndAlso item.Item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.Item.Content)).
            Select(Function(item) item.Item)

            sb.AppendLine($"- [{memory.Kind}/{memory.Importance}/{memory.Scope}] {memory.Content.Trim()}")
        Next

        Return sb.ToString().Trim()

    End Function

End Class
