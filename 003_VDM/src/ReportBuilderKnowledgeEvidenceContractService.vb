' Turns ranked knowledge-retrieval results into a text manifest of selectable references, then
' reads the choices back out of the evidence-need arrays. Each candidate is shown as
' knowledge:<lane>:<trace id>. BuildReference writes that form and TryParseReference reads it
' back, so the two must stay in step. Report lanes go through SelectBalancedReportItems both when
' the manifest is built and when references are filtered, which keeps the accepted set equal to
' the displayed set. Directives of the form expand:<lane>:<text> are collected from the same
' arrays and joined into extra search text.
Option Compare Text

''' <summary>
''' Owns the model-facing contract between retrieval candidates and evidence validation.
''' The service only exposes neutral candidates, validates exact selections, and structures an optional broader expansion.
''' </summary>
Friend NotInheritable Class ReportBuilderKnowledgeEvidenceContractService

    ''' <summary>
    ''' Caps only the lanes written by AppendLane. Balanced report lanes are capped at 16 by
    ''' SelectBalancedReportItems instead.
    ''' </summary>
    Private Const MaxManifestItemsPerLane As Integer = 12
    ''' <summary>
    ''' Both prefixes are matched case-insensitively after trimming. Each is followed by a lane, a
    ''' colon and a payload.
    ''' </summary>
    Private Const ReferencePrefix As String = "knowledge:"
    Private Const ExpansionPrefix As String = "expand:"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds the model-visible evidence manifest. The manifest intentionally contains references and neutral summaries,
    ''' never action labels or final ranking instructions.
    ''' </summary>
    Friend Shared Function BuildCandidateManifest(selection As KnowledgeRetrievalSelection) As String
        ' A null selection yields an empty string rather than the header lines alone.
        If selection Is Nothing Then Return ""

        ' The emptiness check below counts these four header lines, so adding or removing one
        ' means changing that threshold too.
        Dim lines As New List(Of String) From {
            "Knowledge retrieval candidate manifest:",
            "- These are candidates, not conclusions. The model owns semantic selection and may request one broader retrieval pass.",
            "- Select an item by copying its exact reference into the matching evidence array.",
            "- Request broader retrieval with expand:<lane>:<plain-language search need>."
        }

        ' Lane order here fixes section order in the manifest. Join rules, repair lessons and
        ' memories show the top 12 by score, while the two report lanes use the balanced
        ' selection.
        AppendLane(lines, "join_rule", selection.JoinRules)
        AppendLane(lines, "repair_lesson", selection.RepairLessons)
        AppendBalancedReportLane(lines, "example_report", selection.ExampleReports)
        AppendBalancedReportLane(lines, "successful_query", selection.SuccessfulQueries)
        AppendLane(lines, "memory", selection.Memories)

        ' A count of four means no lane added a section header, so nothing selectable was shown.
        If lines.Count <= 4 Then Return ""
        Return String.Join(vbCrLf, lines).Trim()
    End Function

    ''' <summary>
    ''' Builds the Report Knowledge manifest for broad report-request behavior retrieval. It discloses only report
    ''' examples and successful reports because filters, fields, joins, and sortability remain decisions for the
    ''' downstream Report Builder workflow.
    ''' </summary>
    Friend Shared Function BuildReportKnowledgeCandidateManifest(selection As KnowledgeRetrievalSelection) As String
        If selection Is Nothing Then Return ""

        Dim lines As New List(Of String) From {
            "Balanced Report Knowledge candidate manifest:",
            "- Candidates include aggregate-score leaders plus exact-title and semantic-purpose leaders.",
            "- Copy only exact references from this manifest."
        }
        ' Successful queries come before example reports here, the reverse of the general
        ' manifest.
        AppendBalancedReportLane(lines, "successful_query", selection.SuccessfulQueries)
        AppendBalancedReportLane(lines, "example_report", selection.ExampleReports)

        ' Three is this manifest's header count, so anything more means at least one report lane
        ' wrote a section.
        If lines.Count <= 3 Then Return ""
        Return String.Join(vbCrLf, lines).Trim()
    End Function

    ''' <summary>
    ''' Accepts only exact references from the Report Knowledge manifest so query-strategy retrieval cannot inject
    ''' source tables or fields into the report workflow.
    ''' </summary>
    Friend Shared Function FilterReportKnowledgeReferences(
        selection As KnowledgeRetrievalSelection,
        references As IEnumerable(Of String)) As List(Of String)

        ' The allowed set is rebuilt from the same balanced selection that
        ' AppendBalancedReportLane displays, so only references the manifest could have shown
        ' pass. Case is ignored, so knowledge:Example_Report:7 matches knowledge:example_report:7.
        Dim allowed As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        AddReportKnowledgeReferences(allowed, "successful_query", SelectBalancedReportItems(selection?.SuccessfulQueries))
        AddReportKnowledgeReferences(allowed, "example_report", SelectBalancedReportItems(selection?.ExampleReports))

        ' Input is trimmed before lookup. Duplicates that differ only in case collapse to the
        ' first one, and at most four references survive, in input order. A null sequence gives an
        ' empty list.
        Return If(references, Enumerable.Empty(Of String)()).
            Where(Function(value) Not String.IsNullOrWhiteSpace(value) AndAlso allowed.Contains(value.Trim())).
            Select(Function(value) value.Trim()).
            Distinct(StringComparer.OrdinalIgnoreCase).
            Take(4).
            ToList()
    End Function

    ''' <summary>
    ''' Resolves one lane from explicit model selections. If the model made no valid selection for the lane, the
    ''' conservative fallback uses the existing ranked candidates as advisory input only.
    ''' </summary>
    Friend Shared Function SelectForLane(Of T)(
        items As IEnumerable(Of KnowledgeRetrievalRankedItem(Of T)),
        evidenceNeeds As ReportBuilderEvidenceNeeds,
        lane As String,
        maxItems As Integer,
        ByRef selectionSource As String) As List(Of KnowledgeRetrievalRankedItem(Of T))

        ' Null entries, and entries with a null payload, are dropped before either path, so score
        ' ordering and trace-id lookups never see them.
        Dim candidates = If(items, Enumerable.Empty(Of KnowledgeRetrievalRankedItem(Of T))()).
            Where(Function(item) item IsNot Nothing AndAlso item.Item IsNot Nothing).
            ToList()

        ' Selected ids come from references in any evidence array. Only the lane written inside
        ' the reference has to match.
        Dim selectedReferences = GetSelectedCandidateIds(evidenceNeeds, lane)
        If selectedReferences.Count > 0 Then
            selectionSource = "model_selected_candidate"
            ' Only candidates whose trace id was selected are kept; if none match, the list is
            ' empty while selectionSource still reports a model selection. Math.Max makes a zero
            ' or negative maxItems return one item.
            Return candidates.
                Where(Function(item) selectedReferences.Contains(ReportBuilderKnowledgeTraceService.GetKnowledgeTraceId(item))).
                OrderByDescending(Function(item) item.Score).
                Take(Math.Max(1, maxItems)).
                ToList()
        End If

        ' With no selection for the lane, the highest combined scores are returned; for example,
        ' maxItems 3 keeps the top three.
        selectionSource = "ranked_advisory_candidate"
        Return candidates.OrderByDescending(Function(item) item.Score).Take(Math.Max(1, maxItems)).ToList()
    End Function

    ''' <summary>
    ''' True when at least one well-formed knowledge: reference for this lane appears in any
    ''' evidence array.
    ''' </summary>
    Friend Shared Function HasModelSelection(
        evidenceNeeds As ReportBuilderEvidenceNeeds,
        lane As String) As Boolean
        Return GetSelectedCandidateIds(evidenceNeeds, lane).Count > 0
    End Function

    ''' <summary>
    ''' Extracts only structured expansion requests. Free-form need text is ignored to avoid conflating model choices
    ''' with opaque semantic queries.
    ''' </summary>
    Friend Shared Function GetExpansionRequests(evidenceNeeds As ReportBuilderEvidenceNeeds) As List(Of ReportBuilderKnowledgeExpansionRequest)
        Dim requests As New List(Of ReportBuilderKnowledgeExpansionRequest)()
        ' Directives are accepted from every evidence array, in the order EnumerateEvidenceValues
        ' yields them.
        For Each value In EnumerateEvidenceValues(evidenceNeeds)
            Dim trimmed = If(value, "").Trim()
            If Not trimmed.StartsWith(ExpansionPrefix, StringComparison.OrdinalIgnoreCase) Then Continue For

            Dim payload = trimmed.Substring(ExpansionPrefix.Length)
            ' Only the first colon splits lane from query, so the query may itself contain colons.
            ' For expand:memory:region: north, the lane is memory and the query is region: north.
            Dim separator = payload.IndexOf(":"c)
            ' A colon at position 0 means an empty lane, and one at the last position means an
            ' empty query. Both cases are skipped.
            If separator <= 0 OrElse separator >= payload.Length - 1 Then Continue For

            ' Unknown lanes normalize to an empty string and are dropped by the next check.
            Dim lane = NormalizeLane(payload.Substring(0, separator))
            Dim query = payload.Substring(separator + 1).Trim()
            If String.IsNullOrWhiteSpace(lane) OrElse String.IsNullOrWhiteSpace(query) Then Continue For
            ' A repeated lane and query pair, compared ignoring case, is kept once, and the first
            ' occurrence wins.
            If requests.Any(Function(item) String.Equals(item.Lane, lane, StringComparison.OrdinalIgnoreCase) AndAlso
                           String.Equals(item.Query, query, StringComparison.OrdinalIgnoreCase)) Then Continue For
            requests.Add(New ReportBuilderKnowledgeExpansionRequest With {
                .Lane = lane,
                .Query = query
            })
        Next
        Return requests
    End Function

    ''' <summary>
    ''' Supplies one optional search-text expansion to the existing retrieval service.
    ''' </summary>
    Friend Shared Function BuildExpansionSearchText(evidenceNeeds As ReportBuilderEvidenceNeeds) As String
        Dim requests = GetExpansionRequests(evidenceNeeds)
        If requests.Count = 0 Then Return ""
        ' Lanes are discarded here. Queries from all lanes are de-duplicated ignoring case and
        ' joined with spaces, so expand:memory:sales plus expand:join_rule:Sales gives just sales.
        Return String.Join(" ", requests.Select(Function(item) item.Query).Distinct(StringComparer.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Produces knowledge:&lt;lane&gt;:&lt;id&gt; with the lane lower-cased and the id trimmed; for
    ''' example, Join_Rule and " 42 " give knowledge:join_rule:42. An unknown lane or a blank id
    ''' gives an empty string, which the append methods skip.
    ''' </summary>
    Friend Shared Function BuildReference(lane As String, itemId As String) As String
        Dim normalizedLane = NormalizeLane(lane)
        Dim normalizedId = If(itemId, "").Trim()
        If String.IsNullOrWhiteSpace(normalizedLane) OrElse String.IsNullOrWhiteSpace(normalizedId) Then Return ""
        Return $"{ReferencePrefix}{normalizedLane}:{normalizedId}"
    End Function

    ''' <summary>
    ''' Tests the prefix only, so even malformed text such as expand: with no lane counts as a
    ''' directive.
    ''' </summary>
    Friend Shared Function IsKnowledgeEvidenceDirective(value As String) As Boolean
        Dim trimmed = If(value, "").Trim()
        Return trimmed.StartsWith(ReferencePrefix, StringComparison.OrdinalIgnoreCase) OrElse
               trimmed.StartsWith(ExpansionPrefix, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Sub AppendLane(Of T)(
        lines As List(Of String),
        lane As String,
        items As IEnumerable(Of KnowledgeRetrievalRankedItem(Of T)))

        Dim candidates = If(items, Enumerable.Empty(Of KnowledgeRetrievalRankedItem(Of T))()).
            Where(Function(item) item IsNot Nothing AndAlso item.Item IsNot Nothing).
            OrderByDescending(Function(item) item.Score).
            Take(MaxManifestItemsPerLane).
            ToList()
        If candidates.Count = 0 Then Return

        ' The header is written before any reference is built, so a lane whose items all lack
        ' trace ids still produces a header line.
        lines.Add($"- {lane} candidates:")
        For Each candidate In candidates
            Dim id = ReportBuilderKnowledgeTraceService.GetKnowledgeTraceId(candidate)
            Dim reference = BuildReference(lane, id)
            ' Items without a usable trace id are left out, because nothing could refer back to
            ' them.
            If String.IsNullOrWhiteSpace(reference) Then Continue For

            Dim summary = BuildSemanticCandidateSummary(candidate.Item)
            ' Each entry is one line with four semicolon-separated fields. The reference field is
            ' the exact text that must be copied back.
            lines.Add($"  - reference={reference}; summary={summary}; provenance={BuildProvenanceSummary(candidate.Item)}; retrievalSignals={BuildSignalSummary(candidate)}")
        Next
    End Sub

    Private Shared Sub AppendBalancedReportLane(Of T)(
        lines As List(Of String),
        lane As String,
        items As IEnumerable(Of KnowledgeRetrievalRankedItem(Of T)))

        ' Uses the same balanced selection as FilterReportKnowledgeReferences, so the displayed
        ' list and the accepted references stay identical.
        Dim candidates = SelectBalancedReportItems(items)
        If candidates.Count = 0 Then Return

        lines.Add($"- {lane} candidates:")
        For Each candidate In candidates
            Dim id = ReportBuilderKnowledgeTraceService.GetKnowledgeTraceId(candidate)
            Dim reference = BuildReference(lane, id)
            If String.IsNullOrWhiteSpace(reference) Then Continue For

            Dim summary = BuildSemanticCandidateSummary(candidate.Item)
            lines.Add($"  - reference={reference}; summary={summary}; provenance={BuildProvenanceSummary(candidate.Item)}; retrievalSignals={BuildSignalSummary(candidate)}")
        Next
    End Sub

    ''' <summary>
    ''' Builds neutral query-planning context so query and knowledge retrieval share the same semantic candidate view.
    ''' </summary>
    Private Shared Function BuildSemanticCandidateSummary(item As Object) As String
        Dim parts As New List(Of String)
        ' Dispatches on the runtime payload type. Each field is compacted to its own limit, and
        ' blank fields are omitted.
        If TypeOf item Is KnowledgeExampleReport Then
            Dim candidate = CType(item, KnowledgeExampleReport)
            AddSemanticSummaryPart(parts, "title", candidate.Name, 90)
            AddSemanticSummaryPart(parts, "purpose", candidate.Description, 150)
            AddSemanticSummaryPart(parts, "originalRequest", candidate.UserRequest, 150)
            ' Expression names are trimmed, de-duplicated ignoring case and limited to eight,
            ' before the whole part is cut to 120 characters.
            AddSemanticSummaryPart(parts, "expressions", String.Join(", ", (If(candidate.EmbeddedExpressions, New List(Of KnowledgeEmbeddedExpression)())).
                Where(Function(expression) expression IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(expression.Name)).
                Select(Function(expression) expression.Name.Trim()).
                Distinct(StringComparer.OrdinalIgnoreCase).
                Take(8)), 120)
        ElseIf TypeOf item Is KnowledgeSuccessfulQuery Then
            Dim candidate = CType(item, KnowledgeSuccessfulQuery)
            AddSemanticSummaryPart(parts, "title", candidate.Title, 90)
            AddSemanticSummaryPart(parts, "purpose", candidate.Description, 150)
            AddSemanticSummaryPart(parts, "originalRequest", candidate.UserRequest, 150)
            ' An explicit output summary wins; otherwise the first ten result column names are
            ' listed.
            AddSemanticSummaryPart(parts, "outputs", FirstNonEmpty(candidate.OutputSummary, String.Join(", ", (If(candidate.ResultColumns, New List(Of String)())).Take(10))), 120)
            AddSemanticSummaryPart(parts, "filters", FirstNonEmpty(candidate.FilterSummary, candidate.LastSeenFilterSummary), 100)
        ElseIf TypeOf item Is KnowledgeJoinRule Then
            Dim candidate = CType(item, KnowledgeJoinRule)
            AddSemanticSummaryPart(parts, "join", $"{candidate.FromTable}.{candidate.FromColumn} {candidate.JoinType} {candidate.ToTable}.{candidate.ToColumn}", 220)
            AddSemanticSummaryPart(parts, "appliesWhen", candidate.AppliesWhen, 100)
            AddSemanticSummaryPart(parts, "notes", candidate.Notes, 100)
        ElseIf TypeOf item Is KnowledgeRepairLesson Then
            Dim candidate = CType(item, KnowledgeRepairLesson)
            AddSemanticSummaryPart(parts, "kind", candidate.LessonKind, 60)
            AddSemanticSummaryPart(parts, "guidance", candidate.Guidance, 220)
            AddSemanticSummaryPart(parts, "validationIssue", candidate.ValidatorIssueSummary, 120)
        ElseIf TypeOf item Is KnowledgeUserMemory Then
            Dim candidate = CType(item, KnowledgeUserMemory)
            AddSemanticSummaryPart(parts, "memory", candidate.Content, 280)
        End If

        ' Unrecognized payload types fall back to ToString, limited to 280 characters. Known types
        ' are cut to 360 characters overall.
        If parts.Count = 0 Then Return Compact(If(item?.ToString(), ""), 280)
        Return Compact(String.Join("; ", parts), 360)
    End Function

    Private Shared Sub AddSemanticSummaryPart(parts As List(Of String), label As String, value As String, maxCharacters As Integer)
        Dim summary = Compact(value, maxCharacters)
        If Not String.IsNullOrWhiteSpace(summary) Then parts.Add($"{label}={summary}")
    End Sub

    ''' <summary>
    ''' Returns the first argument that is not blank, trimmed, or an empty string when all are blank
    ''' or none are given.
    ''' </summary>
    Private Shared Function FirstNonEmpty(ParamArray values As String()) As String
        For Each value In If(values, Array.Empty(Of String)())
            If Not String.IsNullOrWhiteSpace(value) Then Return value.Trim()
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Gives distinct report behaviors lexical, semantic, and outcome visibility before falling back to the raw score.
    ''' </summary>
    Private Shared Function SelectBalancedReportItems(Of T)(
        items As IEnumerable(Of KnowledgeRetrievalRankedItem(Of T))) As List(Of KnowledgeRetrievalRankedItem(Of T))

        Dim candidates = If(items, Enumerable.Empty(Of KnowledgeRetrievalRankedItem(Of T))()).
            Where(Function(item) item IsNot Nothing AndAlso item.Item IsNot Nothing).
            ToList()
        Dim selected As New Dictionary(Of String, KnowledgeRetrievalRankedItem(Of T))(StringComparer.OrdinalIgnoreCase)
        ' The first pass admits the eight highest combined scores.
        For Each item In candidates.OrderByDescending(Function(candidate) candidate.Score).Take(8)
            AddBalancedItem(selected, item)
        Next
        ' The second pass admits the eight best by exact, then semantic, then outcome score. A
        ' strong title or purpose match therefore appears even with a low combined score.
        For Each item In candidates.OrderByDescending(Function(candidate) candidate.ExactScore).
            ThenByDescending(Function(candidate) candidate.SemanticScore).
            ThenByDescending(Function(candidate) candidate.OutcomeScore).
            ThenByDescending(Function(candidate) candidate.Score).
            Take(8)
            ' The first item seen for each trace id is kept, so overlap shrinks the result; if
            ' both passes pick the same eight items, only eight are returned.
            AddBalancedItem(selected, item)
        Next

        ' The union holds at most 16 items. Final order favors exact, then semantic, then combined
        ' score, and outcome score no longer takes part.
        Return selected.Values.
            OrderByDescending(Function(candidate) candidate.ExactScore).
            ThenByDescending(Function(candidate) candidate.SemanticScore).
            ThenByDescending(Function(candidate) candidate.Score).
            Take(16).
            ToList()
    End Function

    Private Shared Sub AddBalancedItem(Of T)(
        selected As Dictionary(Of String, KnowledgeRetrievalRankedItem(Of T)),
        item As KnowledgeRetrievalRankedItem(Of T))

        Dim id = ReportBuilderKnowledgeTraceService.GetKnowledgeTraceId(item)
        ' Items with a blank trace id are never added, so they reach neither the manifest nor the
        ' allowed reference set.
        If Not String.IsNullOrWhiteSpace(id) AndAlso Not selected.ContainsKey(id) Then selected.Add(id, item)
    End Sub

    Private Shared Sub AddReportKnowledgeReferences(Of T)(
        allowed As HashSet(Of String),
        lane As String,
        items As IEnumerable(Of KnowledgeRetrievalRankedItem(Of T)))

        For Each item In If(items, Enumerable.Empty(Of KnowledgeRetrievalRankedItem(Of T))())
            Dim reference = BuildReference(lane, ReportBuilderKnowledgeTraceService.GetKnowledgeTraceId(item))
            If Not String.IsNullOrWhiteSpace(reference) Then allowed.Add(reference)
        Next
    End Sub

    Private Shared Function BuildProvenanceSummary(item As Object) As String
        If TypeOf item Is KnowledgeJoinRule Then
            Dim candidate = CType(item, KnowledgeJoinRule)
            Return Compact($"source={candidate.Source}; join={candidate.FromTable}.{candidate.FromColumn}->{candidate.ToTable}.{candidate.ToColumn}; preferred={candidate.IsPreferred}", 280)
        ElseIf TypeOf item Is KnowledgeRepairLesson Then
            Dim candidate = CType(item, KnowledgeRepairLesson)
            Return Compact($"kind={candidate.LessonKind}; provider={candidate.ProviderKind}; schemaFingerprint={candidate.SchemaFingerprint}; affected={candidate.AffectedTable}.{candidate.AffectedColumn}; validation={candidate.ValidationSource}", 280)
        ElseIf TypeOf item Is KnowledgeSuccessfulQuery Then
            Dim candidate = CType(item, KnowledgeSuccessfulQuery)
            ' Table names come from the stored SQL, limited to the first eight.
            Dim tables = String.Join(",", ReportBuilderSqlShapeService.ExtractSqlTableSequence(candidate.Sql).Take(8))
            Return Compact($"hasReusableSql={Not String.IsNullOrWhiteSpace(candidate.Sql)}; provider={candidate.ProviderKind}; schemaFingerprint={candidate.SchemaFingerprint}; validation={candidate.ValidationSource}; tables={tables}; outputs={String.Join(",", (If(candidate.ResultColumns, New List(Of String)())).Take(8))}", 340)
        ElseIf TypeOf item Is KnowledgeExampleReport Then
            Dim candidate = CType(item, KnowledgeExampleReport)
            Dim tables = String.Join(",", ReportBuilderSqlShapeService.ExtractSqlTableSequence(candidate.SqlTemplate).Take(8))
            Return Compact($"hasReusableSql={Not String.IsNullOrWhiteSpace(candidate.SqlTemplate)}; sourceKind={candidate.SourceKind}; sourceView={candidate.SourceViewName}; tables={tables}", 300)
        ElseIf TypeOf item Is KnowledgeUserMemory Then
            Dim candidate = CType(item, KnowledgeUserMemory)
            Return Compact($"kind={candidate.Kind}; scope={candidate.Scope}; importance={candidate.Importance}", 180)
        End If
        ' Any other payload type is labeled unknown instead of failing.
        Return "unknown"
    End Function

    Private Shared Function GetSelectedCandidateIds(
        evidenceNeeds As ReportBuilderEvidenceNeeds,
        lane As String) As HashSet(Of String)

        Dim normalizedLane = NormalizeLane(lane)
        Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' An unknown lane can never match, so an empty set is returned and SelectForLane falls
        ' back to ranked candidates.
        If String.IsNullOrWhiteSpace(normalizedLane) Then Return result

        For Each value In EnumerateEvidenceValues(evidenceNeeds)
            Dim parsedLane As String = ""
            Dim parsedId As String = ""
            If TryParseReference(value, parsedLane, parsedId) AndAlso
               String.Equals(parsedLane, normalizedLane, StringComparison.OrdinalIgnoreCase) Then
                result.Add(parsedId)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Out values are cleared first, so a failed parse leaves them empty. The lane must be a known
    ''' one and the id must be non-blank; ids may contain colons, because only the first colon
    ''' splits.
    ''' </summary>
    Private Shared Function TryParseReference(value As String, ByRef lane As String, ByRef itemId As String) As Boolean
        lane = ""
        itemId = ""
        Dim trimmed = If(value, "").Trim()
        If Not trimmed.StartsWith(ReferencePrefix, StringComparison.OrdinalIgnoreCase) Then Return False

        Dim payload = trimmed.Substring(ReferencePrefix.Length)
        Dim separator = payload.IndexOf(":"c)
        If separator <= 0 OrElse separator >= payload.Length - 1 Then Return False

        lane = NormalizeLane(payload.Substring(0, separator))
        itemId = payload.Substring(separator + 1).Trim()
        Return Not String.IsNullOrWhiteSpace(lane) AndAlso Not String.IsNullOrWhiteSpace(itemId)
    End Function

    ''' <summary>
    ''' Yields raw values, possibly null or untrimmed, so every consumer trims and null-checks them
    ''' itself.
    ''' </summary>
    Private Shared Iterator Function EnumerateEvidenceValues(needs As ReportBuilderEvidenceNeeds) As IEnumerable(Of String)
        If needs Is Nothing Then
            Return
        End If

        ' Array order is fixed: fields, tables, filters, outputs, joins, current SQL dependencies,
        ' selected examples, then repair needs. Null arrays are skipped.
        For Each source In New IEnumerable(Of String)() {needs.Fields, needs.Tables, needs.Filters, needs.Outputs, needs.Joins, needs.CurrentSqlDependencies, needs.SelectedExamples, needs.RepairNeeds}
            For Each value In If(source, Enumerable.Empty(Of String)())
                Yield value
            Next
        Next
    End Function

    Private Shared Function NormalizeLane(value As String) As String
        ' Null becomes an empty string, which falls to Case Else, so value.Trim() in the matching
        ' branch only runs on non-null input.
        Select Case If(value, "").Trim().ToLowerInvariant()
            Case "join_rule", "repair_lesson", "example_report", "successful_query", "memory"
                Return value.Trim().ToLowerInvariant()
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Lists each component score whose absolute value exceeds 0.001, to two decimals. For example,
    ''' ExactScore 0.8 and SemanticScore 0.456 give exact=0.8,semantic=0.46.
    ''' </summary>
    Private Shared Function BuildSignalSummary(Of T)(item As KnowledgeRetrievalRankedItem(Of T)) As String
        If item Is Nothing Then Return "none"

        Dim signals As New List(Of String)()
        AddSignal(signals, "exact", item.ExactScore)
        AddSignal(signals, "identifier", item.IdentifierScore)
        AddSignal(signals, "lexical", item.LexicalScore)
        AddSignal(signals, "semantic", item.SemanticScore)
        AddSignal(signals, "structured", item.StructuredScore)
        AddSignal(signals, "learned", item.LearnedScore)
        AddSignal(signals, "outcome", item.OutcomeScore)
        ' When every component is near zero, the combined score is shown instead, so the field is
        ' never empty.
        If signals.Count = 0 Then signals.Add($"rank={item.Score:0.##}")
        Return String.Join(",", signals)
    End Function

    Private Shared Sub AddSignal(signals As List(Of String), name As String, score As Double)
        If Math.Abs(score) > 0.001 Then signals.Add($"{name}={score:0.##}")
    End Sub

    Private Shared Function Compact(value As String, maxCharacters As Integer) As String
        ' Line breaks become spaces, and runs of spaces collapse to one before the length is
        ' measured.
        Dim normalized = If(value, "").Replace(vbCr, " ").Replace(vbLf, " ").Trim()
        Do While normalized.Contains("  ")
            normalized = normalized.Replace("  ", " ")
        Loop
        If normalized.Length <= maxCharacters Then Return normalized
        ' Over-long text is cut to maxCharacters minus one, trailing spaces are trimmed and an
        ' ellipsis is added; maxCharacters 5 turns abcdefgh into abcd…. At least one character is
        ' always kept.
        Return normalized.Substring(0, Math.Max(1, maxCharacters - 1)).TrimEnd() & "…"
    End Function

End Class
