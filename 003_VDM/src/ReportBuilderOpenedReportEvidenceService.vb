' Parses a catalog of marker-delimited report sections, keeps only allowlisted section names, and
' turns them either into a short manifest of section names with character counts or into bounded
' evidence blocks for requested sections. BuildManifest and SelectEvidence each reparse the
' catalog through ParseSections on every call, while NormalizeRequests cleans request payloads on
' its own. Evidence is either a whole section or the lines around case-insensitive reference
' matches. TrimSection enforces both the per-section and the overall character budgets by keeping
' a head and a tail around a truncation note.
Option Strict On

Imports System.Text

''' <summary>
''' Builds a compact model-facing manifest of exact report-builder-owned sections stored in
''' the opened report text. The full internal catalog stays local; selected exact references are
''' included only when the model explicitly asks for that bounded tool result.
''' </summary>
Friend NotInheritable Class ReportBuilderOpenedReportEvidenceService
    Private Const SectionPrefix As String = "[[BRIDGIT_OPENED_REPORT_EVIDENCE:"
    Private Const SectionSuffix As String = "]]"
    Private Const SectionEnd As String = "[[/BRIDGIT_OPENED_REPORT_EVIDENCE]]"
    Private Const MaxSectionCharacters As Integer = 12000
    Private Const MaxSelectedCharacters As Integer = 24000
    Private Const ContextLinesPerMatch As Integer = 4
    ''' <summary>
    ''' Names outside this set are dropped both while parsing the catalog and while handling
    ''' requests, so unknown markers in the text never reach the manifest or the evidence.
    ''' </summary>
    Private Shared ReadOnly AllowedSections As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "report_metadata",
        "current_sql",
        "parameters",
        "selected_fields",
        "mds_linked_fields",
        "embedded_expressions"
    }

    Private Sub New()
    End Sub

    Friend Shared Function BuildManifest(ByVal catalog As String) As String
        Dim sections = ParseSections(catalog)
        If sections.Count = 0 Then Return "Opened report evidence catalog: unavailable"

        Dim lines As New List(Of String) From {
            "Opened report evidence catalog:",
            "- The host can return exact query-builder evidence from these local sections without exposing database result values."
        }

        ' Sorting by key gives a stable listing whatever order the sections had in the catalog.
        For Each item In sections.OrderBy(Function(key) key.Key, StringComparer.OrdinalIgnoreCase)
            lines.Add(String.Format("- section={0}; characters={1:N0}", item.Key, item.Value.Length))
        Next

        Return String.Join(vbCrLf, lines)
    End Function

    Friend Shared Function SelectEvidence(ByVal catalog As String, ByVal requests As IEnumerable(Of OpenedReportEvidenceRequestPayload)) As String
        Dim sections = ParseSections(catalog)
        If sections.Count = 0 OrElse requests Is Nothing Then Return ""

        Dim selected As New List(Of String)
        Dim total = 0

        ' Take(4) runs before the null and allowlist checks, so a skipped request still uses up
        ' one of the four slots.
        For Each request In requests.Take(4)
            If request Is Nothing Then Continue For

            Dim sectionName = (If(request.section, "")).Trim().ToLowerInvariant()
            If Not AllowedSections.Contains(sectionName) Then Continue For

            Dim sectionText As String = Nothing
            If Not sections.TryGetValue(sectionName, sectionText) OrElse String.IsNullOrWhiteSpace(sectionText) Then Continue For

            ' References are trimmed, deduplicated case-insensitively and capped at eight; an
            ' empty list means the whole section is returned, cut to 12000 characters.
            Dim exactReferences = If(request.exactReferences, New List(Of String)) _
                .Where(Function(value) Not String.IsNullOrWhiteSpace(value)) _
                .Select(Function(value) value.Trim()) _
                .Distinct(StringComparer.OrdinalIgnoreCase) _
                .Take(8) _
                .ToList()
            ' When references are given but none of them match, the context comes back empty and
            ' the section is skipped instead of falling back to the whole text.
            Dim evidence = If(exactReferences.Count = 0, TrimSection(sectionText, MaxSectionCharacters), SelectExactReferenceContext(sectionText, exactReferences))
            If String.IsNullOrWhiteSpace(evidence) Then Continue For

            Dim block = String.Join(vbCrLf, New String() {
                String.Format("Opened report evidence provenance: current_report/{0}", sectionName),
                String.Format("Model-requested exact references: {0}", If(exactReferences.Count = 0, "(entire section)", String.Join(", ", exactReferences))),
                evidence
            })
            ' Example: with 20000 characters already selected and a 6000-character block,
            ' remaining is 4000, so the block is cut by TrimSection to its head and tail around
            ' the truncation note.
            If total + block.Length > MaxSelectedCharacters Then
                Dim remaining = MaxSelectedCharacters - total
                If remaining <= 0 Then Exit For
                block = TrimSection(block, remaining)
            End If

            selected.Add(block)
            total += block.Length
            If total >= MaxSelectedCharacters Then Exit For
        Next

        ' Blocks are separated by a blank line.
        Return String.Join(vbCrLf & vbCrLf, selected).Trim()
    End Function

    Friend Shared Function NormalizeRequests(ByVal requests As IEnumerable(Of OpenedReportEvidenceRequestPayload)) As List(Of OpenedReportEvidenceRequestPayload)
        Dim normalized As New List(Of OpenedReportEvidenceRequestPayload)
        If requests Is Nothing Then Return normalized

        For Each request In requests
            ' The null-conditional access turns a null request into an empty name, which fails the
            ' allowlist check.
            Dim sectionName = If(request?.section, "").Trim().ToLowerInvariant()
            ' The first request for a section wins; later ones for the same section are ignored
            ' along with their references.
            If AllowedSections.Contains(sectionName) AndAlso Not normalized.Any(Function(existing) String.Equals(existing.section, sectionName, StringComparison.OrdinalIgnoreCase)) Then
                normalized.Add(New OpenedReportEvidenceRequestPayload With {
                    .section = sectionName,
                    .exactReferences = If(request?.exactReferences, New List(Of String)) _
                        .Where(Function(value) Not String.IsNullOrWhiteSpace(value)) _
                        .Select(Function(value) value.Trim()) _
                        .Distinct(StringComparer.OrdinalIgnoreCase) _
                        .Take(8) _
                        .ToList(),
                    .purpose = TrimSection(If(request?.purpose, ""), 600)
                })
            End If
            ' This counts only accepted requests, unlike SelectEvidence, whose Take(4) counts raw
            ' entries.
            If normalized.Count >= 4 Then Exit For
        Next

        Return normalized
    End Function

    Private Shared Function ParseSections(ByVal catalog As String) As Dictionary(Of String, String)
        Dim sections As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If String.IsNullOrWhiteSpace(catalog) Then Return sections

        ' Line endings are normalized so that CRLF, CR and LF catalogs all split the same way.
        Dim lines = catalog.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ChrW(10))
        Dim currentSection = ""
        Dim buffer As New StringBuilder()

        For Each line In lines
            ' The start marker is tested on the untrimmed line, so it must fill the whole line,
            ' while the end marker below is compared after trimming. A new start marker closes the
            ' previous section, and the name between prefix and suffix is trimmed.
            If line.StartsWith(SectionPrefix, StringComparison.Ordinal) AndAlso line.EndsWith(SectionSuffix, StringComparison.Ordinal) Then
                StoreSection(sections, currentSection, buffer)
                currentSection = line.Substring(SectionPrefix.Length, line.Length - SectionPrefix.Length - SectionSuffix.Length).Trim()
                buffer.Clear()
                Continue For
            End If

            If String.Equals(line.Trim(), SectionEnd, StringComparison.Ordinal) Then
                StoreSection(sections, currentSection, buffer)
                currentSection = ""
                buffer.Clear()
                Continue For
            End If

            ' Lines outside any section are discarded.
            If Not String.IsNullOrWhiteSpace(currentSection) Then
                buffer.AppendLine(line)
            End If
        Next

        ' This flushes a final section that had no end marker.
        StoreSection(sections, currentSection, buffer)
        Return sections
    End Function

    Private Shared Sub StoreSection(ByVal sections As Dictionary(Of String, String), ByVal sectionName As String, ByVal buffer As StringBuilder)
        ' The allowlist is case-insensitive, so a name that is not lowercased still passes.
        If sections Is Nothing OrElse buffer Is Nothing OrElse String.IsNullOrWhiteSpace(sectionName) OrElse Not AllowedSections.Contains(sectionName) Then Return

        Dim value = buffer.ToString().Trim()
        If Not String.IsNullOrWhiteSpace(value) Then
            ' A repeated section name overwrites the earlier content, but an empty body leaves the
            ' earlier value in place.
            sections(sectionName) = value
        End If
    End Sub

    Private Shared Function SelectExactReferenceContext(ByVal sectionText As String, ByVal exactReferences As IReadOnlyList(Of String)) As String
        Dim lines = (If(sectionText, "")).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ChrW(10))
        Dim selectedLineNumbers As New SortedSet(Of Integer)

        For lineIndex = 0 To lines.Length - 1
            ' Matching is a case-insensitive substring test, so a short reference can match many
            ' lines.
            If exactReferences.Any(Function(reference) lines(lineIndex).IndexOf(reference, StringComparison.OrdinalIgnoreCase) >= 0) Then
                ' Each match adds up to four lines on each side, clamped to the array bounds; the
                ' SortedSet merges overlapping windows and keeps them in order.
                For includedIndex = Math.Max(0, lineIndex - ContextLinesPerMatch) To Math.Min(lines.Length - 1, lineIndex + ContextLinesPerMatch)
                    selectedLineNumbers.Add(includedIndex)
                Next
            End If
        Next

        If selectedLineNumbers.Count = 0 Then Return ""

        Dim lastIncludedIndex As Integer = -2
        Dim selectedLines As New List(Of String)
        For Each lineNumber In selectedLineNumbers
            If lastIncludedIndex >= 0 AndAlso lineNumber > lastIncludedIndex + 1 Then
                selectedLines.Add("...")
            End If
            selectedLines.Add(lines(lineNumber))
            lastIncludedIndex = lineNumber
        Next

        Return TrimSection(String.Join(vbCrLf, selectedLines), MaxSectionCharacters)
    End Function

    Private Shared Function TrimSection(ByVal value As String, ByVal maxCharacters As Integer) As String
        Dim text = (If(value, "")).Trim()
        ' A limit of zero or less means no trimming at all.
        If maxCharacters <= 0 OrElse text.Length <= maxCharacters Then Return text
        ' For small limits a plain prefix cut is used, since a head, tail and note would not fit.
        If maxCharacters <= 120 Then Return text.Substring(0, maxCharacters)

        ' Example: a limit of 12000 gives a head of 5960 and a tail of 5960, leaving 80 characters
        ' for the line breaks and the truncation note.
        Dim headCharacters As Integer = (maxCharacters - 80) \ 2
        Dim tailCharacters As Integer = maxCharacters - 80 - headCharacters
        Return text.Substring(0, headCharacters) & vbCrLf &
               String.Format("[evidence truncated; omitted {0:N0} characters]", text.Length - headCharacters - tailCharacters) & vbCrLf &
               text.Substring(text.Length - tailCharacters)
    End Function

End Class
