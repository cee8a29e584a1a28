' Static helpers for the knowledge store: a plain-text format for embedded expressions that can be
' written and read back, SQL join clauses built from join rules, merging of learned-join evidence
' (state precedence, confidence score, capped source history, notes), and small SQL-text and
' string utilities. BuildEmbeddedExpressionsText writes blocks separated by dash lines with the
' Expression body last, and ParseEmbeddedExpressionsText reads that layout back, so the two must
' change together. Learned-join helpers normalize kinds and states before comparing them. Option
' Compare Text makes the = and Select Case string comparisons in this file case-insensitive.
Option Compare Text

Imports System.Text.RegularExpressions

Partial Public Class ConnectionKnowledgeStore

    ''' <summary>
    ''' Maps the three recognised source signatures to their display spellings; any other value
    ''' comes back as the trimmed original, and null becomes an empty string.
    ''' </summary>
    Public Shared Function NormalizeEmbeddedExpressionSource(source As String) As String
        Dim signature = NormalizeRequestSignature(source)
        If signature = "vdm" Then
            Return "VDM"
        End If
        If signature = "finishedreport" OrElse signature = "finished_report" Then
            Return "Finished Report"
        End If
        If signature = "visualize" Then
            Return "Visualize"
        End If
        Return If(source, "").Trim()
    End Function

    ''' <summary>
    ''' Each item becomes one labelled block, with a line of 50 dashes between blocks. The
    ''' Expression label is written last and its body follows on later lines, because the parser
    ''' treats everything after that label as expression text.
    ''' </summary>
    Public Shared Function BuildEmbeddedExpressionsText(expressions As IEnumerable(Of KnowledgeEmbeddedExpression)) As String
        Dim normalized = NormalizeEmbeddedExpressions(expressions)
        If normalized.Count = 0 Then
            Return ""
        End If

        Dim builder As New Text.StringBuilder()
        For index = 0 To normalized.Count - 1
            Dim item = normalized(index)
            If builder.Length > 0 Then
                builder.AppendLine()
                builder.AppendLine("--------------------------------------------------")
                builder.AppendLine()
            End If
            ' The Source line is optional; the other labels are always written, even when their
            ' values are empty.
            If Not String.IsNullOrWhiteSpace(item.Source) Then
                builder.AppendLine($"Source: {item.Source}")
            End If
            builder.AppendLine($"Name: {item.Name}")
            builder.AppendLine($"Detail Expression: {item.DetailExpression}")
            builder.AppendLine($"Summary Expression: {item.SummaryExpression}")
            builder.AppendLine($"Data Type: {item.DataType}")
            builder.AppendLine("Expression:")
            builder.AppendLine(If(item.Expression, "").Trim())
        Next

        Return builder.ToString().Trim()
    End Function

    ''' <summary>
    ''' Reverses BuildEmbeddedExpressionsText. Line endings are unified to LF first, so the split
    ''' and the per-line parsing behave the same for CRLF, CR or LF input.
    ''' </summary>
    Public Shared Function ParseEmbeddedExpressionsText(text As String) As List(Of KnowledgeEmbeddedExpression)
        Dim results As New List(Of KnowledgeEmbeddedExpression)()
        Dim normalizedText = If(text, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Trim()
        If String.IsNullOrWhiteSpace(normalizedText) Then
            Return results
        End If

        ' Split on a line containing only "-" characters (accounting for trailing whitespace)
        Dim parts = Regex.Split(normalizedText, "(?m)^\-+\s*$")

        ' Blocks that are blank after trimming, such as the text before a leading separator, are
        ' skipped.
        For Each rawBlock In parts.Select(Function(block) block.Trim()).Where(Function(block) Not String.IsNullOrWhiteSpace(block))
            Dim item As New KnowledgeEmbeddedExpression()
            Dim expressionBuilder As New Text.StringBuilder()
            Dim lines = rawBlock.Split({vbLf}, StringSplitOptions.None)
            Dim inExpression As Boolean = False

            ' Labels before "Expression:" are matched by prefix, case-insensitively, in any order;
            ' unknown lines are ignored. After "Expression:", every line, including ones that look
            ' like labels, is added to the body untrimmed so indentation is kept.
            For Each line In lines
                Dim currentLine = line.TrimEnd()

                If Not inExpression Then
                    If currentLine.StartsWith("Source:", StringComparison.OrdinalIgnoreCase) Then
                        item.Source = NormalizeEmbeddedExpressionSource(currentLine.Substring("Source:".Length).Trim())
                    ElseIf currentLine.StartsWith("Name:", StringComparison.OrdinalIgnoreCase) Then
                        item.Name = currentLine.Substring("Name:".Length).Trim()
                    ElseIf currentLine.StartsWith("Detail Expression:", StringComparison.OrdinalIgnoreCase) Then
                        ' Boolean flags that fail to parse fall back to False rather than failing
                        ' the whole block.
                        item.DetailExpression = ParseBooleanOrDefault(currentLine.Substring("Detail Expression:".Length).Trim(), False)
                    ElseIf currentLine.StartsWith("Summary Expression:", StringComparison.OrdinalIgnoreCase) Then
                        item.SummaryExpression = ParseBooleanOrDefault(currentLine.Substring("Summary Expression:".Length).Trim(), False)
                    ElseIf currentLine.StartsWith("Data Type:", StringComparison.OrdinalIgnoreCase) Then
                        item.DataType = currentLine.Substring("Data Type:".Length).Trim()
                    ElseIf currentLine.StartsWith("Expression:", StringComparison.OrdinalIgnoreCase) Then
                        inExpression = True
                        ' Text on the same line as the label, e.g. "Expression: SUM(x)", starts
                        ' the body.
                        Dim inlineValue = currentLine.Substring("Expression:".Length).Trim()
                        If Not String.IsNullOrWhiteSpace(inlineValue) Then
                            expressionBuilder.AppendLine(inlineValue)
                        End If
                    End If
                Else
                    expressionBuilder.AppendLine(line)
                End If
            Next

            item.Expression = expressionBuilder.ToString().Trim()
            ' A block is kept only if it has a Name, an Expression or a Data Type, so blocks
            ' holding only Source or flag lines are dropped.
            If Not String.IsNullOrWhiteSpace(item.Name) OrElse Not String.IsNullOrWhiteSpace(item.Expression) OrElse Not String.IsNullOrWhiteSpace(item.DataType) Then
                results.Add(item)
            End If
        Next

        Return NormalizeEmbeddedExpressions(results)
    End Function

    ''' <summary>
    ''' An explicit JoinStatement wins over the structured fields. Otherwise all four table and
    ''' column parts are required. For example, Orders.CustomerId to Customers.Id gives "&lt;join
    ''' type&gt; Customers ON Orders.CustomerId = Customers.Id".
    ''' </summary>
    Public Shared Function BuildJoinStatement(rule As KnowledgeJoinRule) As String
        If rule Is Nothing Then
            Return ""
        End If

        If Not String.IsNullOrWhiteSpace(rule.JoinStatement) Then
            Return rule.JoinStatement.Trim()
        End If

        If String.IsNullOrWhiteSpace(rule.FromTable) OrElse
           String.IsNullOrWhiteSpace(rule.FromColumn) OrElse
           String.IsNullOrWhiteSpace(rule.ToTable) OrElse
           String.IsNullOrWhiteSpace(rule.ToColumn) Then
            Return ""
        End If

        Return $"{NormalizeJoinType(rule.JoinType)} {rule.ToTable.Trim()} ON {rule.FromTable.Trim()}.{rule.FromColumn.Trim()} = {rule.ToTable.Trim()}.{rule.ToColumn.Trim()}"
    End Function

    ''' <summary>
    ''' Spaces become underscores. The three known kinds and any other non-empty value pass through
    ''' unchanged; only an empty result becomes "unknown".
    ''' </summary>
    Private Shared Function NormalizeLearnedJoinSourceKind(sourceKind As String) As String
        Dim normalized = NormalizeRequestSignature(sourceKind).Replace(" "c, "_"c)

        Select Case normalized
            Case "imported_vdm", "successful_query", "repair"
                Return normalized
            Case Else
                Return If(String.IsNullOrWhiteSpace(normalized), "unknown", normalized)
        End Select
    End Function

    ''' <summary>
    ''' States outside the four known values are treated as "observed".
    ''' </summary>
    Private Shared Function NormalizeLearnedJoinState(state As String) As String
        Dim normalized = NormalizeRequestSignature(state)

        Select Case normalized
            Case "observed", "suggested", "promoted", "rejected"
                Return NormalizeRequestSignature(state)
            Case Else
                Return "observed"
        End Select
    End Function

    ''' <summary>
    ''' Precedence is rejected &gt; promoted &gt; suggested &gt; observed, so once either side is
    ''' rejected the merged join stays rejected.
    ''' </summary>
    Private Shared Function ChooseLearnedJoinState(left As String, right As String) As String
        Dim states = {NormalizeLearnedJoinState(left), NormalizeLearnedJoinState(right)}
        If states.Contains("rejected", StringComparer.OrdinalIgnoreCase) Then
            Return "rejected"
        End If
        If states.Contains("promoted", StringComparer.OrdinalIgnoreCase) Then
            Return "promoted"
        End If
        If states.Contains("suggested", StringComparer.OrdinalIgnoreCase) Then
            Return "suggested"
        End If
        Return "observed"
    End Function

    ''' <summary>
    ''' Successful queries give 0.75 plus 0.05 for each extra query, capped at +0.15. Imported VDM
    ''' reports add 0.18 each, capped at 0.45, and repairs add 0.05 each, capped at 0.1. The total
    ''' is clamped to 0..1 and rounded to three places. Example: 3 queries, 2 imports and 1 repair
    ''' give 0.85 + 0.36 + 0.05 = 1.26, so the result is 1.0.
    ''' </summary>
    Private Shared Function ComputeLearnedJoinConfidence(evidence As KnowledgeLearnedJoinEvidence) As Double
        If evidence Is Nothing Then
            Return 0.0
        End If

        Dim score As Double = 0.0
        If evidence.SuccessfulQueryEvidenceCount > 0 Then
            score += 0.75 + Math.Min(0.15, (evidence.SuccessfulQueryEvidenceCount - 1) * 0.05)
        End If
        score += Math.Min(0.45, evidence.ImportedVdmEvidenceCount * 0.18)
        score += Math.Min(0.1, evidence.RepairEvidenceCount * 0.05)
        Return Math.Round(Math.Max(0.0, Math.Min(1.0, score)), 3)
    End Function

    Private Shared Function MergeLearnedJoinSources(
        sources As IEnumerable(Of KnowledgeLearnedJoinSource),
        sourceKind As String,
        sourceName As String,
        sourceId As String,
        observedAtUtc As Date) As List(Of KnowledgeLearnedJoinSource)

        Dim list = NormalizeLearnedJoinSources(sources)
        Dim kind = NormalizeLearnedJoinSourceKind(sourceKind)
        Dim name = If(sourceName, "").Trim()
        Dim id = If(sourceId, "").Trim()

        ' The blank check uses the raw sourceKind, not the normalized kind, because the normalized
        ' kind is never blank ("unknown").
        If String.IsNullOrWhiteSpace(sourceKind) AndAlso String.IsNullOrWhiteSpace(name) AndAlso String.IsNullOrWhiteSpace(id) Then
            Return list
        End If

        ' Because of Option Compare Text, this match ignores case in kind, name and id.
        Dim existing = list.FirstOrDefault(Function(item) _
            item.SourceKind = kind AndAlso
            item.SourceName = name AndAlso
            item.SourceId = id)

        If existing IsNot Nothing Then
            ' An existing entry keeps the later of its own and the incoming timestamp; its
            ' position in the list does not change.
            existing.ObservedAtUtc = If(existing.ObservedAtUtc >= observedAtUtc, existing.ObservedAtUtc, observedAtUtc)
        Else
            ' A new source goes to the front, so Take(30) drops the last entry when the list is
            ' already full. A Date.MinValue timestamp is replaced by the current UTC time.
            list.Insert(0, New KnowledgeLearnedJoinSource() With {
                .SourceKind = kind,
                .SourceName = name,
                .SourceId = id,
                .ObservedAtUtc = If(observedAtUtc = Date.MinValue, Date.UtcNow, observedAtUtc)
            })
        End If

        Return list.Take(30).ToList()
    End Function

    ''' <summary>
    ''' Skips null entries, trims fields, and replaces missing timestamps with now. The first entry
    ''' that SourceMatches a later one is kept and the later one is dropped. The result is ordered
    ''' newest first and cut to 30.
    ''' </summary>
    Private Shared Function NormalizeLearnedJoinSources(sources As IEnumerable(Of KnowledgeLearnedJoinSource)) As List(Of KnowledgeLearnedJoinSource)
        Dim results As New List(Of KnowledgeLearnedJoinSource)()
        If sources Is Nothing Then
            Return results
        End If

        For Each item In sources
            If item Is Nothing Then
                Continue For
            End If

            Dim normalized As New KnowledgeLearnedJoinSource() With {
                .SourceKind = NormalizeLearnedJoinSourceKind(item.SourceKind),
                .SourceName = If(item.SourceName, "").Trim(),
                .SourceId = If(item.SourceId, "").Trim(),
                .ObservedAtUtc = If(item.ObservedAtUtc = Date.MinValue, Date.UtcNow, item.ObservedAtUtc)
            }

            If Not results.Any(Function(existing) SourceMatches(existing, normalized)) Then
                results.Add(normalized)
            End If
        Next

        Return results.OrderByDescending(Function(item) item.ObservedAtUtc).Take(30).ToList()
    End Function

    ''' <summary>
    ''' Null evidence returns just the trimmed prefix. Counts are formatted with N0, so large
    ''' numbers get the current culture's group separators.
    ''' </summary>
    Private Shared Function BuildLearnedJoinNotes(evidence As KnowledgeLearnedJoinEvidence, prefix As String) As String
        If evidence Is Nothing Then
            Return If(prefix, "").Trim()
        End If

        Dim parts As New List(Of String)()
        If Not String.IsNullOrWhiteSpace(prefix) Then
            parts.Add(prefix.Trim())
        End If
        parts.Add($"Evidence: {evidence.ImportedVdmEvidenceCount:N0} imported VDM report(s), {evidence.SuccessfulQueryEvidenceCount:N0} approved successful query observation(s), {evidence.RepairEvidenceCount:N0} repaired successful query observation(s).")
        If Not String.IsNullOrWhiteSpace(evidence.LastSourceName) Then
            parts.Add($"Last seen from {evidence.LastSourceKind}: {evidence.LastSourceName}.")
        End If
        Return String.Join(" ", parts).Trim()
    End Function

    ''' <summary>
    ''' Incoming text already contained in the current notes, ignoring case, is not appended again.
    ''' For example, "A. B." merged with "B." stays "A. B.".
    ''' </summary>
    Private Shared Function MergeNotes(current As String, incoming As String) As String
        Dim left = If(current, "").Trim()
        Dim right = If(incoming, "").Trim()
        If String.IsNullOrWhiteSpace(left) Then
            Return right
        End If
        If String.IsNullOrWhiteSpace(right) OrElse left.IndexOf(right, StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return left
        End If
        Return $"{left} {right}".Trim()
    End Function

    ''' <summary>
    ''' Line comments are removed up to the line end, block comments across lines (Singleline), and
    ''' all whitespace runs are then collapsed to single spaces, so the result is one line.
    ''' </summary>
    Private Shared Function StripSqlComments(sql As String) As String
        Dim text = If(sql, "")
        text = Regex.Replace(text, "--.*?(?=\r|\n|$)", " ")
        text = Regex.Replace(text, "/\*.*?\*/", " ", RegexOptions.Singleline)
        text = Regex.Replace(text, "\s+", " ").Trim()
        Return text
    End Function

    ''' <summary>
    ''' Removes one pair of square brackets and then one pair of double quotes, so [x] and "x" both
    ''' give x.
    ''' </summary>
    Private Shared Function CleanSqlIdentifier(value As String) As String
        Dim text = If(value, "").Trim()
        If text.StartsWith("[", StringComparison.Ordinal) AndAlso text.EndsWith("]", StringComparison.Ordinal) Then
            text = text.Substring(1, text.Length - 2)
        End If
        If text.StartsWith("""", StringComparison.Ordinal) AndAlso text.EndsWith("""", StringComparison.Ordinal) Then
            text = text.Substring(1, text.Length - 2)
        End If
        Return text.Trim()
    End Function

    ''' <summary>
    ''' Cleans each dot-separated part and drops empty ones, e.g. "[dbo].[Orders]" gives
    ''' "dbo.Orders" and "a..b" gives "a.b".
    ''' </summary>
    Private Shared Function CleanSqlCompositeIdentifier(value As String) As String
        Dim text = If(value, "").Trim()
        If String.IsNullOrWhiteSpace(text) Then
            Return ""
        End If

        Return String.Join(".", text.Split("."c).Select(Function(part) CleanSqlIdentifier(part)).Where(Function(part) Not String.IsNullOrWhiteSpace(part)))
    End Function

    ''' <summary>
    ''' Returns the last part of a qualified name, e.g. "[dbo].[Orders]" gives "Orders".
    ''' </summary>
    Private Shared Function GetIdentifierTail(value As String) As String
        Dim clean = CleanSqlCompositeIdentifier(value)
        If String.IsNullOrWhiteSpace(clean) Then
            Return ""
        End If
        Dim parts = clean.Split("."c)
        Return CleanSqlIdentifier(parts(parts.Length - 1))
    End Function

    ''' <summary>
    ''' Brackets and quotes are removed before the case-insensitive comparison, so "[on]" also
    ''' counts as a keyword.
    ''' </summary>
    Private Shared Function IsSqlClauseKeyword(value As String) As Boolean
        Select Case CleanSqlIdentifier(value).ToUpperInvariant()
            Case "ON", "WHERE", "INNER", "LEFT", "RIGHT", "FULL", "CROSS", "JOIN", "GROUP", "ORDER", "HAVING"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Yields each aggregate name at most once, in fixed order, however often it appears. A name is
    ''' found only when "(" follows it directly, so "COUNT (" is not detected.
    ''' </summary>
    Private Shared Iterator Function ExtractAggregateFunctions(expression As String) As IEnumerable(Of String)
        If String.IsNullOrWhiteSpace(expression) Then
            Return
        End If

        Dim aggregateNames = {"COUNT(", "SUM(", "AVG(", "MIN(", "MAX("}
        For Each name In aggregateNames
            If expression.Contains(name, StringComparison.OrdinalIgnoreCase) Then
                Yield name.TrimEnd("("c)
            End If
        Next
    End Function

    ''' <summary>
    ''' Returns the first argument that is not blank, trimmed, or "" if there is none.
    ''' </summary>
    Private Shared Function FirstNonEmpty(ParamArray values() As String) As String
        If values Is Nothing Then
            Return ""
        End If

        For Each value In values
            If Not String.IsNullOrWhiteSpace(value) Then
                Return value.Trim()
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Ties in length go to the preferred text.
    ''' </summary>
    Private Shared Function PreferLongerText(preferred As String, fallback As String) As String
        Dim left = If(preferred, "").Trim()
        Dim right = If(fallback, "").Trim()

        If String.IsNullOrWhiteSpace(left) Then
            Return right
        End If
        If String.IsNullOrWhiteSpace(right) Then
            Return left
        End If

        Return If(left.Length >= right.Length, left, right)
    End Function

    ''' <summary>
    ''' Accepts whatever Boolean.TryParse accepts ("true"/"false" in any case, after trimming);
    ''' values such as "yes" or "1" give the default.
    ''' </summary>
    Private Shared Function ParseBooleanOrDefault(value As String, defaultValue As Boolean) As Boolean
        Dim parsed As Boolean
        If Boolean.TryParse(If(value, "").Trim(), parsed) Then
            Return parsed
        End If

        Return defaultValue
    End Function

End Class
