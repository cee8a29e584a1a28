' Decides whether a proposed SQL text differs from the current one not at all, only in layout, or
' in content, and can rebuild a content change so that lines with unchanged meaning keep the
' current text's formatting. Classification compares token signatures. These signatures drop
' whitespace and upper-case bare words and punctuation, but keep quoted literals, quoted
' identifiers and comments verbatim. The merge splits both texts into lines and pairs lines with
' equal signatures through a longest-common-subsequence walk. It keeps the current line for each
' pair and fills the gaps with proposed lines re-indented from nearby current lines. A merged
' result is returned only when it classifies as cosmetic-only against the proposal; otherwise the
' proposal is returned as given.
Option Strict On
Option Explicit On

Imports System.Text

Friend NotInheritable Class ReportBuilderSqlPreviewDiffClassifier
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Null inputs count as empty. The first test ignores only line-ending style and outer
    ''' whitespace; the second ignores all whitespace and letter case outside quotes and comments,
    ''' so "select a" against "SELECT  a" gives CosmeticOnly. An empty signature comes only from
    ''' blank text, and two blank texts already meet as None, so a blank side against a non-blank
    ''' one falls through to ContentChanged.
    ''' </summary>
    Friend Shared Function ClassifyChange(currentSql As String, proposedSql As String) As ReportBuilderSqlPreviewChangeKind
        Dim normalizedCurrentSql As String = NormalizeLineEndings(currentSql)
        Dim normalizedProposedSql As String = NormalizeLineEndings(proposedSql)
        If String.Equals(normalizedCurrentSql, normalizedProposedSql, StringComparison.Ordinal) Then
            Return ReportBuilderSqlPreviewChangeKind.None
        End If

        Dim currentSignature As String = BuildCosmeticSignature(currentSql)
        Dim proposedSignature As String = BuildCosmeticSignature(proposedSql)
        If currentSignature.Length > 0 AndAlso proposedSignature.Length > 0 AndAlso String.Equals(currentSignature, proposedSignature, StringComparison.Ordinal) Then
            Return ReportBuilderSqlPreviewChangeKind.CosmeticOnly
        End If

        Return ReportBuilderSqlPreviewChangeKind.ContentChanged
    End Function

    Friend Shared Function IsCosmeticOnlyChange(currentSql As String, proposedSql As String) As Boolean
        Return ClassifyChange(currentSql, proposedSql) = ReportBuilderSqlPreviewChangeKind.CosmeticOnly
    End Function

    ''' <summary>
    ''' Returns a text with the proposal's tokens laid out like the current text where possible;
    ''' every guard that fails returns the proposal as given, or "" for a null proposal.
    ''' </summary>
    Friend Shared Function BuildFormatPreservingProposal(currentSql As String, proposedSql As String) As String
        If String.IsNullOrWhiteSpace(currentSql) OrElse String.IsNullOrWhiteSpace(proposedSql) Then
            Return If(proposedSql, "")
        End If

        Dim changeKind As ReportBuilderSqlPreviewChangeKind = ClassifyChange(currentSql, proposedSql)
        ' None and CosmeticOnly return the proposal itself, so merging is attempted only when the
        ' tokens differ.
        If changeKind <> ReportBuilderSqlPreviewChangeKind.ContentChanged Then
            Return If(proposedSql, "")
        End If

        ' Chosen before splitting, because splitting folds CRLF and lone CR into LF; any CRLF in
        ' the current text makes the merge join with CRLF.
        Dim preferredNewLine As String = ResolvePreferredNewLine(currentSql)
        Dim currentLines As List(Of String) = SplitSqlLines(currentSql)
        Dim proposedLines As List(Of String) = SplitSqlLines(proposedSql)
        If currentLines.Count = 0 OrElse proposedLines.Count = 0 Then
            Return If(proposedSql, "")
        End If

        ' Entries skip lines whose signature is empty, so blank lines neither pair nor count
        ' toward the thresholds below, while Index still points into the full line lists.
        Dim currentEntries As List(Of (Index As Integer, Signature As String)) = BuildLineEntries(currentLines)
        Dim proposedEntries As List(Of (Index As Integer, Signature As String)) = BuildLineEntries(proposedLines)
        If currentEntries.Count = 0 OrElse proposedEntries.Count = 0 Then
            Return If(proposedSql, "")
        End If

        Dim matches As List(Of LineMatch) = BuildLineSignatureMatches(currentEntries, proposedEntries)
        ' At least max(3, ceil(60% of the smaller entry count)) lines must pair; with 10 and 12
        ' entries that is 6 pairs.
        If Not ShouldUseFormatPreservingMerge(currentEntries.Count, proposedEntries.Count, matches.Count) Then
            Return If(proposedSql, "")
        End If

        Dim matchedCurrentIndexes As HashSet(Of Integer) = New HashSet(Of Integer)(matches.[Select](Function(item) item.CurrentIndex))
        Dim matchedProposedIndexes As HashSet(Of Integer) = New HashSet(Of Integer)(matches.[Select](Function(item) item.ProposedIndex))
        Dim unmatchedCurrentCount As Integer = currentEntries.Where(Function(item) Not matchedCurrentIndexes.Contains(item.Index)).Count()
        Dim unmatchedProposedCount As Integer = proposedEntries.Where(Function(item) Not matchedProposedIndexes.Contains(item.Index)).Count()
        ' Each side may leave at most max(12, ceil(20% of the larger entry count)) lines unpaired;
        ' with 40 and 50 entries the limit is 12, with 100 and 90 it is 20.
        Dim allowedUnmatchedCount As Integer = Math.Max(12, CInt(Math.Ceiling(Math.Max(currentEntries.Count, proposedEntries.Count) * 0.2R)))
        If unmatchedCurrentCount > allowedUnmatchedCount OrElse unmatchedProposedCount > allowedUnmatchedCount Then
            Return If(proposedSql, "")
        End If

        Dim merged As List(Of String) = New List(Of String)()
        Dim previousCurrentIndex As Integer = -1
        Dim previousProposedIndex As Integer = -1
        ' Pairs ascend on both sides, so each gap runs from just after the previous pair to just
        ' before this one; the gap is filled from the proposal, then the paired current line is
        ' kept verbatim.
        For Each match As LineMatch In matches
            AppendMergedGap(merged, currentLines, proposedLines, previousCurrentIndex + 1, match.CurrentIndex - 1, previousProposedIndex + 1, match.ProposedIndex - 1, previousCurrentIndex, match.CurrentIndex)
            merged.Add(currentLines(match.CurrentIndex))
            previousCurrentIndex = match.CurrentIndex
            previousProposedIndex = match.ProposedIndex
        Next

        ' The trailing gap runs from after the last pair to the end of both texts and has no
        ' following anchor, hence -1.
        AppendMergedGap(merged, currentLines, proposedLines, previousCurrentIndex + 1, currentLines.Count - 1, previousProposedIndex + 1, proposedLines.Count - 1, previousCurrentIndex, -1)
        Dim mergedSql As String = String.Join(preferredNewLine, merged).Trim()
        If String.IsNullOrWhiteSpace(mergedSql) Then
            Return If(proposedSql, "")
        End If

        ' Current lines inside gaps are discarded and proposed gap lines re-indented, so the
        ' merged text is accepted only if its signature still equals the proposal's; otherwise the
        ' proposal wins.
        If ClassifyChange(mergedSql, proposedSql) <> ReportBuilderSqlPreviewChangeKind.CosmeticOnly Then
            Return If(proposedSql, "")
        End If

        Return mergedSql
    End Function

    ''' <summary>
    ''' Picks the text to keep when no preview is shown: the proposal for a content change, or for a
    ''' cosmetic change when a format was explicitly requested; otherwise the current text, so an
    ''' unrequested reformat is not applied. Nulls become "".
    ''' </summary>
    Friend Shared Function ResolveSqlToApplyWithoutPreview(currentSql As String, proposedSql As String,
                                                           explicitFormatRequest As Boolean) As String
        Dim changeKind As ReportBuilderSqlPreviewChangeKind = ClassifyChange(currentSql, proposedSql)
        If changeKind = ReportBuilderSqlPreviewChangeKind.ContentChanged OrElse
           (explicitFormatRequest AndAlso changeKind = ReportBuilderSqlPreviewChangeKind.CosmeticOnly) Then
            Return If(proposedSql, "")
        End If

        Return If(currentSql, "")
    End Function

    ''' <summary>
    ''' Scans once, consuming each token through a reader that advances index ByRef past it, and
    ''' joins tokens with a separator so "AB" and "A B" stay distinct. Literals, quoted or bracketed
    ''' identifiers and comments keep their case and inner spacing, so editing a comment or a
    ''' string's casing is a content change. Whitespace-only or null text gives "".
    ''' </summary>
    Friend Shared Function BuildCosmeticSignature(sql As String) As String
        Dim text As String = If(sql, "")
        If String.IsNullOrWhiteSpace(text) Then
            Return ""
        End If

        Dim tokens As List(Of String) = New List(Of String)()
        Dim index As Integer = 0
        While index < text.Length
            Dim current As Char = text(index)

            If Char.IsWhiteSpace(current) Then
                index += 1
                Continue While
            End If

            If current = "'"c Then
                tokens.Add(ReadSingleQuotedLiteral(text, index))
                Continue While
            End If

            If current = """"c Then
                tokens.Add(ReadDoubleQuotedIdentifier(text, index))
                Continue While
            End If

            If current = "["c Then
                tokens.Add(ReadBracketIdentifier(text, index))
                Continue While
            End If

            If current = "`"c Then
                tokens.Add(ReadBacktickIdentifier(text, index))
                Continue While
            End If

            If current = "-"c AndAlso index + 1 < text.Length AndAlso text(index + 1) = "-"c Then
                tokens.Add(ReadLineComment(text, index))
                Continue While
            End If

            If current = "/"c AndAlso index + 1 < text.Length AndAlso text(index + 1) = "*"c Then
                tokens.Add(ReadBlockComment(text, index))
                Continue While
            End If

            If IsBareTokenCharacter(current) Then
                Dim token As String = ReadBareToken(text, index)
                tokens.Add(token.ToUpperInvariant())
                Continue While
            End If

            ' Any other character, such as "(", "," or ".", becomes its own token, so "a.b" and "a
            ' . b" share a signature.
            tokens.Add(current.ToString().ToUpperInvariant())
            index += 1
        End While

        Return String.Join(TokenSeparator, tokens)
    End Function

    Private Shared Function ResolvePreferredNewLine(sql As String) As String
        ' One CRLF anywhere is enough to choose CRLF; otherwise LF, including for null.
        Return If((If(sql, "")).IndexOf(vbCrLf, StringComparison.Ordinal) >= 0, vbCrLf, vbLf)
    End Function

    Private Shared Function SplitSqlLines(sql As String) As List(Of String)
        ' Every line-break style becomes one split point, and StringSplitOptions.None keeps empty
        ' lines so list positions equal zero-based line numbers.
        Return (If(sql, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(New String() {vbLf}, StringSplitOptions.None)).ToList()
    End Function

    Private Shared Function BuildLineEntries(lines As IList(Of String)) As List(Of (Index As Integer, Signature As String))
        Dim result As List(Of (Index As Integer, Signature As String)) = New List(Of (Index As Integer, Signature As String))()
        For index As Integer = 0 To lines.Count - 1
            Dim signature As String = BuildCosmeticSignature(lines(index))
            If signature.Length = 0 Then
                Continue For
            End If

            result.Add((index, signature))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Fills a suffix LCS table over entry signatures; its extra last row and column stay zero as
    ''' the base case. It then walks the table forward: equal signatures pair at once, otherwise the
    ''' side whose advance keeps the longer remaining subsequence moves, current on ties. The pairs
    ''' hold line indexes, not entry positions, and rise strictly on both sides. Time and memory
    ''' grow with the product of the two entry counts.
    ''' </summary>
    Private Shared Function BuildLineSignatureMatches(currentEntries As IList(Of (Index As Integer, Signature As String)),
                                                      proposedEntries As IList(Of (Index As Integer, Signature As String))) As List(Of LineMatch)
        Dim currentCount As Integer = currentEntries.Count
        Dim proposedCount As Integer = proposedEntries.Count
        Dim lcs(currentCount, proposedCount) As Integer

        For currentIndex As Integer = currentCount - 1 To 0 Step -1
            For proposedIndex As Integer = proposedCount - 1 To 0 Step -1
                If String.Equals(currentEntries(currentIndex).Signature, proposedEntries(proposedIndex).Signature, StringComparison.Ordinal) Then
                    lcs(currentIndex, proposedIndex) = lcs(currentIndex + 1, proposedIndex + 1) + 1
                Else
                    lcs(currentIndex, proposedIndex) = Math.Max(lcs(currentIndex + 1, proposedIndex), lcs(currentIndex, proposedIndex + 1))
                End If
            Next
        Next

        Dim result As List(Of LineMatch) = New List(Of LineMatch)()
        Dim currentPosition As Integer = 0
        Dim proposedPosition As Integer = 0
        While currentPosition < currentCount AndAlso proposedPosition < proposedCount
            If String.Equals(currentEntries(currentPosition).Signature, proposedEntries(proposedPosition).Signature, StringComparison.Ordinal) Then
                result.Add(New LineMatch() With {
                    .CurrentIndex = currentEntries(currentPosition).Index,
                    .ProposedIndex = proposedEntries(proposedPosition).Index
                })
                currentPosition += 1
                proposedPosition += 1
                Continue While
            End If

            If lcs(currentPosition + 1, proposedPosition) >= lcs(currentPosition, proposedPosition + 1) Then
                currentPosition += 1
            Else
                proposedPosition += 1
            End If
        End While

        Return result
    End Function

    ''' <summary>
    ''' A side with no entries never merges, and since at least 3 pairs are needed, neither does a
    ''' text with fewer than 3 non-blank lines.
    ''' </summary>
    Private Shared Function ShouldUseFormatPreservingMerge(currentCount As Integer, proposedCount As Integer, matchCount As Integer) As Boolean
        Dim comparableLineCount As Integer = Math.Min(currentCount, proposedCount)
        If comparableLineCount = 0 Then
            Return False
        End If

        Return matchCount >= Math.Max(3, CInt(Math.Ceiling(comparableLineCount * 0.6R)))
    End Function

    ''' <summary>
    ''' Only the proposal's side of a gap is written; current lines in the gap serve just as a
    ''' source of indentation and are otherwise dropped, so a gap empty on the proposal's side adds
    ''' nothing.
    ''' </summary>
    Private Shared Sub AppendMergedGap(target As List(Of String),
                                       currentLines As IList(Of String),
                                       proposedLines As IList(Of String),
                                       currentStart As Integer,
                                       currentEnd As Integer,
                                       proposedStart As Integer,
                                       proposedEnd As Integer,
                                       previousCurrentAnchor As Integer,
                                       nextCurrentAnchor As Integer)
        Dim hasCurrentRange As Boolean = currentStart <= currentEnd
        Dim hasProposedRange As Boolean = proposedStart <= proposedEnd
        If Not hasCurrentRange AndAlso Not hasProposedRange Then
            Return
        End If

        If Not hasProposedRange Then
            Return
        End If

        Dim indent As String = ResolveContextIndent(currentLines, currentStart, currentEnd, previousCurrentAnchor, nextCurrentAnchor)
        For proposedIndex As Integer = proposedStart To proposedEnd
            target.Add(ApplyContextIndent(proposedLines(proposedIndex), indent))
        Next
    End Sub

    ''' <summary>
    ''' Indentation comes from the first non-blank current line inside the gap, else the paired line
    ''' before it, else the paired line after it, else none; an anchor of -1 means no neighbour.
    ''' </summary>
    Private Shared Function ResolveContextIndent(currentLines As IList(Of String),
                                                 currentStart As Integer,
                                                 currentEnd As Integer,
                                                 previousCurrentAnchor As Integer,
                                                 nextCurrentAnchor As Integer) As String
        If currentStart <= currentEnd Then
            For index As Integer = currentStart To currentEnd
                If index >= 0 AndAlso index < currentLines.Count AndAlso Not String.IsNullOrWhiteSpace(currentLines(index)) Then
                    Return LeadingWhitespace(currentLines(index))
                End If
            Next
        End If

        If previousCurrentAnchor >= 0 AndAlso previousCurrentAnchor < currentLines.Count Then
            Return LeadingWhitespace(currentLines(previousCurrentAnchor))
        End If

        If nextCurrentAnchor >= 0 AndAlso nextCurrentAnchor < currentLines.Count Then
            Return LeadingWhitespace(currentLines(nextCurrentAnchor))
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Blank proposed lines become empty; others lose their own leading whitespace and take the
    ''' borrowed indent, so "    AND x = 1" with a two-space indent becomes "  AND x = 1".
    ''' </summary>
    Private Shared Function ApplyContextIndent(line As String, indent As String) As String
        If String.IsNullOrWhiteSpace(line) Then
            Return ""
        End If

        Return indent & line.TrimStart()
    End Function

    Private Shared Function LeadingWhitespace(line As String) As String
        Dim text As String = If(line, "")
        Dim index As Integer = 0
        While index < text.Length AndAlso Char.IsWhiteSpace(text(index))
            index += 1
        End While

        Return text.Substring(0, index)
    End Function

    ''' <summary>
    ''' Trimming here means added or removed leading and trailing blank lines alone never count as a
    ''' change.
    ''' </summary>
    Private Shared Function NormalizeLineEndings(sql As String) As String
        Return If(sql, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Trim()
    End Function

    ''' <summary>
    ''' Starts on the opening quote and stops after the closing one; a doubled quote is kept as an
    ''' escaped quote, and an unterminated literal runs to the end of the text.
    ''' </summary>
    Private Shared Function ReadSingleQuotedLiteral(text As String, ByRef index As Integer) As String
        Dim builder As StringBuilder = New StringBuilder()
        builder.Append(text(index))
        index += 1

        While index < text.Length
            Dim value As Char = text(index)
            builder.Append(value)
            index += 1

            If value = "'"c Then
                If index < text.Length AndAlso text(index) = "'"c Then
                    builder.Append("'"c)
                    index += 1
                Else
                    Exit While
                End If
            End If
        End While

        Return builder.ToString()
    End Function

    Private Shared Function ReadDoubleQuotedIdentifier(text As String, ByRef index As Integer) As String
        Dim builder As StringBuilder = New StringBuilder()
        builder.Append(text(index))
        index += 1

        While index < text.Length
            Dim value As Char = text(index)
            builder.Append(value)
            index += 1

            If value = """"c Then
                If index < text.Length AndAlso text(index) = """"c Then
                    builder.Append(""""c)
                    index += 1
                Else
                    Exit While
                End If
            End If
        End While

        Return builder.ToString()
    End Function

    ''' <summary>
    ''' The opening bracket is appended by the loop itself, since only "]" ends the token; "]]"
    ''' inside is an escaped bracket.
    ''' </summary>
    Private Shared Function ReadBracketIdentifier(text As String, ByRef index As Integer) As String
        Dim builder As StringBuilder = New StringBuilder()

        While index < text.Length
            Dim value As Char = text(index)
            builder.Append(value)
            index += 1

            If value = "]"c Then
                If index < text.Length AndAlso text(index) = "]"c Then
                    builder.Append("]"c)
                    index += 1
                Else
                    Exit While
                End If
            End If
        End While

        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Backtick identifiers have no escape: the first following backtick closes them.
    ''' </summary>
    Private Shared Function ReadBacktickIdentifier(text As String, ByRef index As Integer) As String
        Dim builder As StringBuilder = New StringBuilder()
        builder.Append(text(index))
        index += 1

        While index < text.Length
            Dim value As Char = text(index)
            builder.Append(value)
            index += 1

            If value = "`"c Then
                Exit While
            End If
        End While

        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Stops before the line break without consuming it, so the break is left for the whitespace
    ''' branch of the caller.
    ''' </summary>
    Private Shared Function ReadLineComment(text As String, ByRef index As Integer) As String
        Dim builder As StringBuilder = New StringBuilder()

        While index < text.Length
            Dim value As Char = text(index)
            If value = ControlChars.Cr OrElse value = ControlChars.Lf Then
                Exit While
            End If

            builder.Append(value)
            index += 1
        End While

        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Ends on the first "/" that follows a "*"; an unclosed comment runs to the end of the text.
    ''' </summary>
    Private Shared Function ReadBlockComment(text As String, ByRef index As Integer) As String
        Dim builder As StringBuilder = New StringBuilder()

        While index < text.Length
            Dim value As Char = text(index)
            builder.Append(value)
            index += 1

            If value = "/"c AndAlso builder.Length >= 2 AndAlso builder(builder.Length - 2) = "*"c Then
                Exit While
            End If
        End While

        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Callers check the first character beforehand, so the token is never empty.
    ''' </summary>
    Private Shared Function ReadBareToken(text As String, ByRef index As Integer) As String
        Dim builder As StringBuilder = New StringBuilder()

        While index < text.Length AndAlso IsBareTokenCharacter(text(index))
            builder.Append(text(index))
            index += 1
        End While

        Return builder.ToString()
    End Function

    Private Shared Function IsBareTokenCharacter(ch As Char) As Boolean
        Return Char.IsLetterOrDigit(ch) OrElse ch = "_"c OrElse ch = "$"c OrElse ch = "#"c OrElse ch = "@"c
    End Function

    Private Shared ReadOnly TokenSeparator As String = ChrW(30)

    ''' <summary>
    ''' Pairs a current-text line index with the proposed-text line index it matched.
    ''' </summary>
    Private NotInheritable Class LineMatch
        Friend Property CurrentIndex As Integer
        Friend Property ProposedIndex As Integer
    End Class
End Class
