' Turns free-text words into comparable scoring tokens and maps them onto five generic concept
' groups: time, aggregate, detail, visualize and expression. NormalizeScoringToken is the shared
' core. It lowercases a word, strips one simple plural ending and folds synonyms, and every other
' helper passes tokens through it before comparing. The normalized group and stop-word tables are
' built from the raw tables when the module initializes, so lookups compare like with like.
' BuildTokenSignature combines normalization with the learnable-token filter to produce a stable
' key that does not depend on word order.
Option Compare Text

Friend Module KnowledgeRetrievalEnumerableExtensions

    ''' <summary>
    ''' Orders the items by themselves, using a comparer built from the delegate; Enumerable.OrderBy
    ''' is stable, so items the comparison calls equal keep their input order.
    ''' </summary>
    Public Function OrderBy(Of T)(source As IEnumerable(Of T), comparison As Comparison(Of T)) As IOrderedEnumerable(Of T)
        Return Enumerable.OrderBy(source, Function(item As T) item, Comparer(Of T).Create(comparison))
    End Function

End Module

Friend Module KnowledgeRetrievalVocabulary

    ''' <summary>
    ''' Keys are the group names that ExpandGenericConceptTokens returns and IsGenericConceptToken
    ''' tests, and key lookups ignore case.
    ''' </summary>
    Private ReadOnly ConceptGroups As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase) From {
        {"time", New String() {"date", "dates", "day", "days", "week", "weeks", "month", "months", "quarter", "quarters", "year", "years", "period", "periods", "range", "ranges", "daily", "weekly", "monthly", "quarterly", "annual", "annually", "before", "after", "between"}},
        {"aggregate", New String() {"sum", "total", "totals", "count", "avg", "average", "aggregate", "aggregated", "summary", "summaries", "summarize", "summarized", "group", "groups", "grouped", "grouping", "rollup"}},
        {"detail", New String() {"detail", "details", "row", "rows", "record", "records", "line", "lines", "listing", "listings"}},
        {"visualize", New String() {"visual", "visuals", "visualize", "visualized", "visualization", "chart", "charts", "graph", "graphs", "dashboard", "dashboards"}},
        {"expression", New String() {"expression", "expressions", "formula", "formulas", "calculation", "calculations", "computed", "compute"}}
    }

    ''' <summary>
    ''' IsLearnableToken rejects these common words after normalization.
    ''' </summary>
    Private ReadOnly StopTokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "the", "and", "for", "with", "when", "from", "into", "that", "this", "these", "those",
        "saved", "save", "query", "queries", "report", "reports", "example", "examples", "knowledge",
        "connection", "profile", "using", "used", "build", "built", "show", "list", "view", "data",
        "result", "results", "output", "current", "latest", "active", "user", "request"
    }

    ' Group words and stop words are compared in the form NormalizeScoringToken gives, so "dates"
    ' (stored as "dat") finds the time group and "examples" is a stop word.
    Private ReadOnly NormalizedConceptGroups As Dictionary(Of String, String()) = ConceptGroups.ToDictionary(Function(pair) pair.Key, Function(pair) pair.Value.Select(Function(value) NormalizeScoringToken(value)).ToArray(), StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Module fields initialize in declaration order, so these two derived tables must stay below
    ''' ConceptGroups and StopTokens or they would read Nothing at start-up.
    ''' </summary>
    Private ReadOnly NormalizedStopTokens As New HashSet(Of String)(StopTokens.Select(Function(token) NormalizeScoringToken(token)), StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Returns "" for Nothing or blank input; otherwise it lowercases the token, removes at most
    ''' one plural ending and swaps a known synonym for its canonical word. For example, "Graphs"
    ''' becomes "graph" and then "visualize".
    ''' </summary>
    Public Function NormalizeScoringToken(token As String) As String
        Dim normalized As String = (If(token, "")).Trim().ToLowerInvariant()
        If String.IsNullOrWhiteSpace(normalized) Then Return ""

        ' Suffix rules only touch tokens longer than four characters, so "rows" keeps its ending
        ' and still hits the detail case below, while "queries" (seven characters) becomes
        ' "query".
        If normalized.Length > 4 AndAlso normalized.EndsWith("ies", StringComparison.Ordinal) Then
            normalized = normalized.Substring(0, normalized.Length - 3) & "y"
        ElseIf normalized.Length > 4 AndAlso normalized.EndsWith("es", StringComparison.Ordinal) _
            AndAlso Not normalized.EndsWith("ses", StringComparison.Ordinal) _
            AndAlso Not normalized.EndsWith("xes", StringComparison.Ordinal) Then
            normalized = normalized.Substring(0, normalized.Length - 2)
        ElseIf normalized.Length > 4 AndAlso normalized.EndsWith("s", StringComparison.Ordinal) _
            AndAlso Not normalized.EndsWith("ss", StringComparison.Ordinal) _
            AndAlso Not normalized.EndsWith("us", StringComparison.Ordinal) _
            AndAlso Not normalized.EndsWith("is", StringComparison.Ordinal) Then
            ' The "ss", "us" and "is" exclusions keep words such as "class", "status" and
            ' "analysis" whole.
            normalized = normalized.Substring(0, normalized.Length - 1)
        End If

        ' Synonyms are matched after suffix stripping, so "summaries" first becomes "summary"
        ' through the "ies" rule and then matches here.
        Select Case normalized
            Case "avg"
                Return "average"
            Case "summarize", "summarized", "summary", "summaries"
                Return "summary"
            Case "aggregate", "aggregated"
                Return "aggregate"
            Case "grouped", "grouping", "groups"
                Return "group"
            Case "visual", "visuals", "visualize", "visualized", "visualization", "charts", "graph", "graphs", "dashboards"
                Return "visualize"
            Case "formula", "formulas", "calculation", "calculations", "computed", "compute"
                Return "expression"
            Case "rows", "records", "lines", "details", "listings"
                Return "detail"
            Case Else
                Return normalized
        End Select
    End Function

    ''' <summary>
    ''' Adds every group name whose normalized word list contains the normalized token, so one token
    ''' can add several groups and repeats collapse in the set. For example, "Dates" normalizes to
    ''' "dat", which is in the time group, so "time" is added.
    ''' </summary>
    Public Function ExpandGenericConceptTokens(tokens As IEnumerable(Of String)) As HashSet(Of String)
        Dim expanded As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If tokens Is Nothing Then Return expanded

        For Each token In tokens
            Dim normalized As String = NormalizeScoringToken(token)
            If String.IsNullOrWhiteSpace(normalized) Then Continue For

            For Each pair In NormalizedConceptGroups
                If pair.Value.Any(Function(value) String.Equals(value, normalized, StringComparison.OrdinalIgnoreCase)) Then
                    expanded.Add(pair.Key)
                End If
            Next
        Next

        Return expanded
    End Function

    ''' <summary>
    ''' Unlike ExpandGenericConceptTokens, this compares against group names, not their member
    ''' words: "expressions" normalizes to "expression", a group name, while "dates" becomes "dat",
    ''' which is not.
    ''' </summary>
    Public Function IsGenericConceptToken(token As String) As Boolean
        Dim normalized As String = NormalizeScoringToken(token)
        Return Not String.IsNullOrWhiteSpace(normalized) AndAlso ConceptGroups.ContainsKey(normalized)
    End Function

    ''' <summary>
    ''' A token is rejected when it has fewer than three normalized characters, is a normalized stop
    ''' word or is all digits. So "id", "2024" and "queries" (which normalizes to the stop word
    ''' "query") all fail.
    ''' </summary>
    Public Function IsLearnableToken(token As String) As Boolean
        Dim normalized As String = NormalizeScoringToken(token)
        If String.IsNullOrWhiteSpace(normalized) OrElse normalized.Length < 3 Then Return False
        If NormalizedStopTokens.Contains(normalized) Then Return False
        Return Not normalized.All(AddressOf Char.IsDigit)
    End Function

    ''' <summary>
    ''' Normalizes, filters, de-duplicates ignoring case and sorts, so the same words in any order
    ''' or casing give one key. For example, "Totals", "monthly" and "totals" give "monthly|total".
    ''' </summary>
    Public Function BuildTokenSignature(tokens As IEnumerable(Of String)) As String
        If tokens Is Nothing Then Return ""
        Return String.Join("|", tokens _
            .Select(Function(token) NormalizeScoringToken(token)) _
            .Where(Function(token) IsLearnableToken(token)) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .OrderBy(Function(token) token, StringComparer.OrdinalIgnoreCase))
    End Function

End Module
