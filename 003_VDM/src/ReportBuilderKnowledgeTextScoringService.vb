' Ranks stored knowledge items (example reports, successful queries and user memories) against a
' selection seed text by adding up integer relevance points. Each per-type scorer joins the
' candidate's text fields into one blob scored by ScoreKnowledgeCandidate. It then adds weighted
' counts from CountTokenOverlap, which matches words of a minimum length, and
' CountIdentifierOverlap, which matches identifier-like words after three stop lists are removed,
' plus bonuses for that type. All matching works on text where runs of characters other than
' letters, digits and underscore become spaces, compared without case. The stop lists are built
' once in Static locals and shared by every call.
Imports System.Text.RegularExpressions

Friend NotInheritable Class ReportBuilderKnowledgeTextScoringService

    ''' <summary>
    ''' Private so the class cannot be created; every member is Shared.
    ''' </summary>
    Private Sub New()

    End Sub

    Friend Shared Function ScoreExampleCandidate(selectionSeed As String, candidate As KnowledgeExampleReport) As Integer

        If candidate Is Nothing Then
            Return 0
        End If

        Dim embeddedExpressionsText = ConnectionKnowledgeStore.BuildEmbeddedExpressionsText(candidate.EmbeddedExpressions)
        ' The blob score counts each field once, and the lines below count chosen fields again, so
        ' a word in UserRequest can earn points from the blob and then double points from the
        ' direct overlap.
        Dim score = ScoreKnowledgeCandidate(selectionSeed, $"{candidate.Name} {candidate.Description} {candidate.UserRequest} {candidate.SqlTemplate} {candidate.FinishedReportDescription} {candidate.VisualizeDescription} {embeddedExpressionsText}")
        score += CountTokenOverlap(selectionSeed, candidate.UserRequest, 4) * 2
        score += CountTokenOverlap(selectionSeed, candidate.Description, 4)
        score += CountTokenOverlap(selectionSeed, candidate.FinishedReportDescription, 4)
        score += CountTokenOverlap(selectionSeed, candidate.VisualizeDescription, 4)
        score += CountTokenOverlap(selectionSeed, embeddedExpressionsText, 4)
        ' Identifier matches against the SQL weigh three times because they come from table and
        ' column names rather than prose.
        score += CountIdentifierOverlap(selectionSeed, candidate.SqlTemplate) * 3
        ' Case-insensitive substring test of the trimmed name inside the seed: a name "Sales By
        ' Region" inside the seed "show sales by region" adds 8.
        If Not String.IsNullOrWhiteSpace(candidate.Name) AndAlso selectionSeed.IndexOf(candidate.Name.Trim(), StringComparison.OrdinalIgnoreCase) >= 0 Then
            score += 8
        End If

        Return score

    End Function

    Friend Shared Function ScoreSuccessfulQueryCandidate(selectionSeed As String, candidate As KnowledgeSuccessfulQuery) As Integer

        If candidate Is Nothing Then
            Return 0
        End If

        Dim resultColumnsText = String.Join(" ", If(candidate.ResultColumns, New List(Of String)()))
        Dim score = ScoreKnowledgeCandidate(selectionSeed, $"{candidate.Description} {candidate.Explanation} {candidate.Sql} {resultColumnsText}")
        score += CountTokenOverlap(selectionSeed, candidate.Description, 4) * 2
        score += CountIdentifierOverlap(selectionSeed, candidate.Sql) * 3
        score += CountTokenOverlap(selectionSeed, resultColumnsText, 4) * 3
        ' Use count is clamped to 0..5, so 12 uses add 5 and a negative count adds 0.
        score += Math.Min(Math.Max(candidate.UseCount, 0), 5)
        ' Age in whole or fractional days from now in UTC: 2 days adds 4, 10 days adds 2, 20 days
        ' adds nothing, and a future timestamp gives a negative age and adds 4.
        Dim lastUsed = (DateTime.UtcNow - candidate.LastUsedAtUtc).TotalDays
        If lastUsed <= 3 Then
            score += 4
        ElseIf lastUsed <= 14 Then
            score += 2
        End If

        Return score

    End Function

    Friend Shared Function ScoreMemoryCandidate(selectionSeed As String, candidate As KnowledgeUserMemory) As Integer

        If candidate Is Nothing Then
            Return 0
        End If

        Dim score = ScoreKnowledgeCandidate(selectionSeed, candidate.Content)
        score += CountTokenOverlap(selectionSeed, candidate.Content, 4)
        ' Both flag checks ignore case, so "HIGH" and "Query_Template" also earn their bonus.
        If String.Equals(candidate.Importance, "high", StringComparison.OrdinalIgnoreCase) Then
            score += 3
        End If
        If String.Equals(candidate.Scope, "query_template", StringComparison.OrdinalIgnoreCase) Then
            score += 2
        End If

        Return score

    End Function

    ''' <summary>
    ''' Returns 0 for empty candidate text. Returns 1 when the seed has no tokens of 3 or more
    ''' characters, so any non-empty candidate still beats an empty one. Example: seed "customer
    ''' balances" against "customer balances by branch" gives 10 for the whole phrase, plus 3 each
    ''' for the two 8-letter tokens, plus 2 for the one shared identifier "customer" ("balances" is
    ''' a weak anchor), which makes 18.
    ''' </summary>
    Friend Shared Function ScoreKnowledgeCandidate(selectionSeed As String, candidateText As String) As Integer

        Dim safeSeed = Regex.Replace(If(selectionSeed, ""), "[^A-Za-z0-9_]+", " ").Trim()
        Dim safeCandidate = Regex.Replace(If(candidateText, ""), "[^A-Za-z0-9_]+", " ").Trim()
        If String.IsNullOrWhiteSpace(safeCandidate) Then
            Return 0
        End If

        If String.IsNullOrWhiteSpace(safeSeed) Then
            Return 1
        End If

        Dim seedTokens = safeSeed.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).
            Where(Function(token) token.Length >= 3).
            Select(Function(token) token.ToLowerInvariant()).
            Distinct().
            ToList()

        If seedTokens.Count = 0 Then
            Return 1
        End If

        Dim candidateLower = safeCandidate.ToLowerInvariant()
        Dim score = 0
        ' Contains is a substring test, not a whole-word one, so the token "order" also matches
        ' "orders" and "border".
        If candidateLower.Contains(safeSeed.ToLowerInvariant()) Then
            score += 10
        End If

        For Each token In seedTokens
            If candidateLower.Contains(token) Then
                score += If(token.Length >= 8, 3, 2)
            End If
        Next

        score += (CountIdentifierOverlap(safeSeed, safeCandidate) * 2)
        Return score

    End Function

    ''' <summary>
    ''' Counts distinct shared words regardless of case; "total sales" against "sales totals" shares
    ''' only "sales", so the result is 1.
    ''' </summary>
    Friend Shared Function CountTokenOverlap(leftText As String, rightText As String, minimumLength As Integer) As Integer

        Dim leftTokens = ExtractScoringTokens(leftText, minimumLength)
        Dim rightTokens = ExtractScoringTokens(rightText, minimumLength)
        If leftTokens.Count = 0 OrElse rightTokens.Count = 0 Then
            Return 0
        End If

        Return leftTokens.Intersect(rightTokens, StringComparer.OrdinalIgnoreCase).Count()

    End Function

    ''' <summary>
    ''' Unlike the blob's substring tests, this compares whole identifiers, so "customer_id" matches
    ''' only "customer_id".
    ''' </summary>
    Friend Shared Function CountIdentifierOverlap(leftText As String, rightText As String) As Integer

        Dim leftTokens = ExtractIdentifierTokens(leftText)
        Dim rightTokens = ExtractIdentifierTokens(rightText)
        If leftTokens.Count = 0 OrElse rightTokens.Count = 0 Then
            Return 0
        End If

        Return leftTokens.Intersect(rightTokens, StringComparer.OrdinalIgnoreCase).Count()

    End Function

    Friend Shared Function ExtractScoringTokens(text As String, minimumLength As Integer) As HashSet(Of String)

        Return New HashSet(Of String)(
            Regex.Replace(If(text, ""), "[^A-Za-z0-9_]+", " ").
                Split({" "c}, StringSplitOptions.RemoveEmptyEntries).
                Where(Function(token) token.Length >= minimumLength).
                Select(Function(token) token.ToLowerInvariant()),
            StringComparer.OrdinalIgnoreCase)

    End Function

    ''' <summary>
    ''' An identifier must start with a letter and have at least 3 characters. Underscores stay
    ''' inside the match, so "dbo.Customers" yields "dbo", which the workflow list then drops, and
    ''' "customers".
    ''' </summary>
    Friend Shared Function ExtractIdentifierTokens(text As String) As HashSet(Of String)

        Return New HashSet(Of String)(
            Regex.Matches(If(text, ""), "\b[A-Za-z][A-Za-z0-9_]{2,}\b").
                Cast(Of Match).
                Select(Function(match) match.Value.ToLowerInvariant()).
                Where(Function(token) Not GetKnowledgeWorkflowStopTokens().Contains(token) AndAlso
                                      Not GetWeakKnowledgeAnchorTokens().Contains(token) AndAlso
                                      Not GetSchemaKnowledgeStopTokens().Contains(token)),
            StringComparer.OrdinalIgnoreCase)

    End Function

    ''' <summary>
    ''' Example: "Top-10 Sales!" becomes "top 10 sales".
    ''' </summary>
    Friend Shared Function NormalizeSearchText(text As String) As String

        Return Regex.Replace(If(text, ""), "[^A-Za-z0-9_]+", " ").
            Trim().
            ToLowerInvariant()

    End Function

    ''' <summary>
    ''' Same extraction with a 3-character minimum, one less than the scorers' 4.
    ''' </summary>
    Friend Shared Function GetDirectReuseTokens(text As String) As HashSet(Of String)

        Return ExtractScoringTokens(text, 3)

    End Function

    Friend Shared Function GetSchemaKnowledgeStopTokens() As HashSet(Of String)

        ' A Static local is set up once and the same set instance is returned on every call, so a
        ' caller that changes it changes the filtering for every later call.
        Static schemaKnowledgeStopTokens As New HashSet(Of String)(
            {"schema", "metadata", "description", "descriptions", "describe", "contains", "contain", "word", "called",
             "looking", "inside", "find", "search", "available", "meaning", "definition", "named", "like", "think",
             "know", "what", "whose", "default"},
            StringComparer.OrdinalIgnoreCase)
        Return schemaKnowledgeStopTokens

    End Function

    Friend Shared Function GetWeakKnowledgeAnchorTokens() As HashSet(Of String)

        Static weakKnowledgeAnchorTokens As New HashSet(Of String)(
            {"first", "last", "name", "names", "full", "address", "addresses", "balance", "balances", "initial",
             "filter", "filtered", "sort", "order", "number", "num", "row", "rows", "field", "fields", "column",
             "columns", "report", "query", "sql", "select", "show", "pull", "include", "including", "with", "without",
             "from", "for", "please"},
            StringComparer.OrdinalIgnoreCase)
        Return weakKnowledgeAnchorTokens

    End Function

    Friend Shared Function GetKnowledgeWorkflowStopTokens() As HashSet(Of String)

        ' Overlaps the weak-anchor list on purpose-neutral words such as "report" and "select"; a
        ' token in any of the three lists is dropped.
        Static knowledgeWorkflowStopTokens As New HashSet(Of String)(
            {"please", "pull", "show", "give", "get", "include", "including", "filter", "filtered", "sort", "order",
             "report", "query", "sql", "select", "field", "fields", "column", "columns", "record", "records", "row",
             "rows", "table", "tables", "current", "latest", "request", "result", "results", "dbo"},
            StringComparer.OrdinalIgnoreCase)
        Return knowledgeWorkflowStopTokens

    End Function

End Class
