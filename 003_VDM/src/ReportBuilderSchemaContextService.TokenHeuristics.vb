' Classifies the words of a report request and matches them against schema tables and columns for
' ranking and selection. The token classifiers, the fixed word sets and the scoring routine all
' share NormalizeIdentifier, IdentifierTokenPattern and CommonSchemaStopWords. ExtractSearchTokens
' feeds ScoreCandidate, and ExtractExplicitRequestIdentifierCandidates builds the identifier set
' that IsStrictExplicitTableMatch checks. Option Compare Text makes every Select Case string
' comparison in this file case-insensitive, while Regex, HashSet and String.Contains calls keep
' their own comparison rules.
Option Compare Text

Imports System.Text.RegularExpressions

Partial Friend NotInheritable Class ReportBuilderSchemaContextService

    ''' <summary>
    ''' Words naming common field parts or list modifiers, such as address pieces, name parts, dates
    ''' and sorting. Some words, such as filter, sort, order and full, also appear in the workflow
    ''' list.
    ''' </summary>
    Private Shared Function IsLikelyFieldOrModifierToken(token As String) As Boolean
        Select Case NormalizeIdentifier(token)
            Case "first", "last", "name", "names", "full", "address", "addresses", "street", "city", "state", "zip", "postal", "line",
                 "balance", "balances", "initial", "filter", "filtered", "sort", "order", "number", "num", "date", "dates", "listed",
                 "service", "field", "fields", "column", "columns"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' A subject token is any non-blank word that neither word list claims. For example, "customer"
    ''' qualifies, while "city" and "show" do not.
    ''' </summary>
    Private Shared Function IsLikelySubjectToken(token As String) As Boolean
        Dim normalized = NormalizeIdentifier(token)
        If String.IsNullOrWhiteSpace(normalized) Then Return False
        Return Not IsLikelyFieldOrModifierToken(normalized) AndAlso Not IsWorkflowOnlyToken(normalized)
    End Function

    Private Shared Function IsWorkflowOnlyToken(token As String) As Boolean
        Dim normalized = NormalizeIdentifier(token)
        ' A token made only of digits, such as the 10 in "top 10 rows", is treated as request
        ' wording rather than a schema term.
        If Regex.IsMatch(normalized, "^\d+$") Then Return True

        Select Case normalized
            Case "please", "pull", "show", "give", "get", "add", "adds", "added", "adding", "include", "including", "keep", "own",
                 "between", "from", "through", "after", "before", "since", "where", "and", "or", "but", "their",
                 "filter", "filtered", "sort", "sorted", "order", "ordered", "full", "start", "over", "create", "simple",
                 "actually", "instead", "year", "positive", "negative", "nonzero", "read", "readonly", "server", "sqlserver",
                 "top", "row", "rows", "limit", "limited", "return", "returns", "using", "use"
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Shared Function GetWeakSchemaMatchTokens() As HashSet(Of String)
        ' Static locals are initialized once, so every call returns the same set instance; a
        ' caller that changes it changes it for all later calls.
        Static tokens As New HashSet(Of String)(
            {"id", "num", "number", "name", "names", "first", "last", "date", "dates", "state", "status"},
            StringComparer.OrdinalIgnoreCase)
        Return tokens
    End Function

    Private Shared Function GetBroadEntitySubjectTokens() As HashSet(Of String)
        Static tokens As New HashSet(Of String)(
            {"number", "num", "date", "dates", "state", "name", "names"},
            StringComparer.OrdinalIgnoreCase)
        Return tokens
    End Function

    Private Shared Function GetGenericFieldCoverageTokens() As HashSet(Of String)
        Static tokens As New HashSet(Of String)(
            {"address", "addresses", "street", "city", "state", "zip", "postal", "line", "name", "names", "first", "last", "full",
             "number", "num", "date", "dates", "field", "fields", "column", "columns", "filter", "filtered"},
            StringComparer.OrdinalIgnoreCase)
        Return tokens
    End Function

    Private Shared Function ExtractExplicitRequestIdentifierCandidates(value As String) As HashSet(Of String)
        Dim tokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each identifierMatch As Match In IdentifierTokenPattern.Matches(If(value, "")).Cast(Of Match)()
            ' Value cannot be Nothing here, because a match exists only when the input text is
            ' non-empty.
            If identifierMatch.Index >= 3 AndAlso String.Equals(value.Substring(identifierMatch.Index - 3, 3), "@EX", StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If
            If Not IsLikelyExplicitSchemaIdentifier(identifierMatch.Value) Then
                Continue For
            End If

            Dim normalized = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(identifierMatch.Value)
            If normalized.Length < 3 OrElse CommonSchemaStopWords.Contains(normalized) Then
                Continue For
            End If

            tokens.Add(normalized)
        Next

        ' A second pass keeps dotted names such as schema.table or table.column as single
        ' composite tokens, alongside their separate parts from the first pass.
        For Each compoundMatch As Match In Regex.Matches(If(value, ""), "[A-Za-z][A-Za-z0-9_]*(?:\.[A-Za-z][A-Za-z0-9_]*)+").Cast(Of Match)()
            Dim compoundName = ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier(compoundMatch.Value)
            If Not String.IsNullOrWhiteSpace(compoundName) Then
                tokens.Add(compoundName)
            End If
        Next

        Return tokens
    End Function

    ''' <summary>
    ''' This accepts text that is at least four characters long and looks like a code-style name.
    ''' Examples are "CUST_ID" (underscore), "Addr2" (letters mixed with digits) and "ZIPCode" (two
    ''' capitals in a row). A plain camel-case word such as "CustomerName" is rejected.
    ''' </summary>
    Private Shared Function IsLikelyExplicitSchemaIdentifier(value As String) As Boolean
        Dim text = If(value, "").Trim()
        If text.Length < 4 Then Return False

        Dim normalized = NormalizeIdentifier(text)
        If String.IsNullOrWhiteSpace(normalized) OrElse CommonSchemaStopWords.Contains(normalized) Then Return False
        If Regex.IsMatch(text, "^\d+$") Then Return False

        Dim hasLetters = text.Any(Function(ch) Char.IsLetter(ch))
        Dim hasDigits = text.Any(Function(ch) Char.IsDigit(ch))

        If Not text.Contains("_"c) AndAlso Not (hasLetters AndAlso hasDigits) AndAlso
           Not Regex.IsMatch(text, "[A-Z]{2,}") Then
            Return hasLetters AndAlso Regex.IsMatch(text, "^[A-Z0-9_]+$")
        End If

        Return True
    End Function

    Private Shared Function IsStrictExplicitTableMatch(table As ReportBuilderSchemaTableMetadata,
                                                       requestIdentifiers As HashSet(Of String)) As Boolean
        ' An empty or missing identifier set never matches, so a request with no explicit names
        ' cannot force a strict table match.
        If table Is Nothing OrElse requestIdentifiers Is Nothing OrElse requestIdentifiers.Count = 0 Then Return False
        ' Lookups use the set's own comparer; sets from ExtractExplicitRequestIdentifierCandidates
        ' ignore case.
        If requestIdentifiers.Contains(table.NormalizedKey) OrElse requestIdentifiers.Contains(table.NormalizedTailKey) Then Return True
        If table.Aliases IsNot Nothing Then
            For Each alias_ In table.Aliases
                If Not String.IsNullOrWhiteSpace(alias_) AndAlso requestIdentifiers.Contains(alias_) Then Return True
            Next
        End If
        Return False
    End Function

    Private Shared Function ContainsTemporalSchemaCue(value As String) As Boolean
        Return Regex.IsMatch(If(value, ""), "\b(?:date|dates|datetime|datetimes|time|times|timestamp|timestamps)\b", RegexOptions.IgnoreCase)
    End Function

    Private Shared Function IsTemporalColumn(column As ReportBuilderSchemaColumnMetadata) As Boolean
        If column Is Nothing Then Return False
        ' The declared logical type decides first. Otherwise a substring check on the raw data
        ' type also catches compound type names containing date or time.
        Select Case column.LogicalType
            Case ReportBuilderLogicalTypeKind.Date, ReportBuilderLogicalTypeKind.DateTime, ReportBuilderLogicalTypeKind.Time
                Return True
            Case Else
                Dim dataType = NormalizeIdentifier(column.DataType)
                Return dataType.Contains("date") OrElse dataType.Contains("time")
        End Select
    End Function

    ''' <summary>
    ''' A column is supported when its whole normalized name or any identifier piece within it
    ''' appears in the knowledge set.
    ''' </summary>
    Private Shared Function IsSupportedByKnowledge(column As ReportBuilderSchemaColumnMetadata,
                                                   supportIdentifiers As HashSet(Of String)) As Boolean
        If column Is Nothing OrElse supportIdentifiers Is Nothing OrElse supportIdentifiers.Count = 0 Then Return False

        Dim exactName = NormalizeIdentifier(column.Name)
        If Not String.IsNullOrWhiteSpace(exactName) AndAlso supportIdentifiers.Contains(exactName) Then Return True

        For Each identifier In IdentifierTokenPattern.Matches(If(column.Name, "")).Cast(Of Match)().
            Select(Function(match) NormalizeIdentifier(match.Value)).
            Where(Function(identifierValue) Not String.IsNullOrWhiteSpace(identifierValue))
            If supportIdentifiers.Contains(identifier) Then Return True
        Next

        Return False
    End Function

    Private Shared Function ShouldUseBroadSchemaCatalog(latestRequest As String) As Boolean
        Dim request = If(latestRequest, "").Trim()
        If String.IsNullOrWhiteSpace(request) Then Return False

        ' A request to build, write or fix a query, SQL statement or report is excluded even if it
        ' mentions the schema. For example, "create a report from the schema" returns False here.
        ' The 80-character window does not cross line breaks, because the dot does not match
        ' newlines.
        If Regex.IsMatch(request, "\b(?:build|create|generate|write|make|repair|fix|apply)\b.{0,80}\b(?:query|sql|select|report)\b|\b(?:query|sql|select|report)\b.{0,80}\b(?:build|create|generate|write|make|repair|fix|apply)\b", RegexOptions.IgnoreCase) Then
            Return False
        End If

        ' Only schema-discovery wording switches to the broad catalog, for example "which tables
        ' hold orders".
        Return Regex.IsMatch(request, "\b(?:what tables|which tables|schema|metadata|available columns|available fields|what can i query|what data is available|show the schema|field descriptions|column descriptions)\b", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Each seed token, widened by GetSemanticVariants, scores 7 when a variant equals a candidate
    ''' word and 4 when it only appears as a substring. Tokens of eight or more characters add 2
    ''' more, and two or more matched tokens add 3 per match. Worked example: an exact eight-letter
    ''' token plus one partial token gives 7 + 2 + 4 + 2 × 3 = 19.
    ''' </summary>
    Private Shared Function ScoreCandidate(seedText As String,
                                           candidateText As String,
                                           Optional vocabulary As Dictionary(Of String, HashSet(Of String)) = Nothing) As Integer
        Dim tokens = ExtractSearchTokens(seedText)
        If tokens.Count = 0 Then Return 0

        ' The candidate is lowercased for the ordinal substring test in the partial check.
        Dim candidate = If(candidateText, "").ToLowerInvariant()
        Dim candidateNormalized = NormalizeIdentifier(candidate)
        Dim candidateWords As New HashSet(Of String)(
            IdentifierTokenPattern.Matches(candidate).Cast(Of Match)().Select(Function(match) NormalizeIdentifier(match.Value)).Where(Function(token) Not String.IsNullOrWhiteSpace(token)),
            StringComparer.OrdinalIgnoreCase)

        Dim score As Integer = 0
        Dim matchedTokenCount As Integer = 0

        For Each token In tokens
            Dim variants = GetSemanticVariants(token, vocabulary)
            Dim isExact = variants.Any(Function(semanticVariant) candidateWords.Contains(semanticVariant))
            Dim isPartial = variants.Any(Function(semanticVariant) candidate.Contains(semanticVariant))
            If Not isExact AndAlso Not isPartial Then Continue For

            matchedTokenCount += 1
            score += If(isExact, 7, 4)
            If token.Length >= 8 Then score += 2
        Next

        If matchedTokenCount > 1 Then
            score += (matchedTokenCount * 3)
        End If

        Return score
    End Function

    ''' <summary>
    ''' Tokens shorter than three characters and stop words are dropped, and duplicates are removed
    ''' regardless of case, keeping the first occurrence.
    ''' </summary>
    Friend Shared Function ExtractSearchTokens(seedText As String) As List(Of String)
        Return IdentifierTokenPattern.Matches(If(seedText, "")).
            Cast(Of Match)().
            SelectMany(Function(match) ExpandIdentifierSearchTokens(match.Value)).
            Where(Function(token) token.Length >= 3 AndAlso Not CommonSchemaStopWords.Contains(token)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
    End Function

    ''' <summary>
    ''' The whole value is returned first, then its underscore-separated parts, then its camel-case
    ''' parts. For example, "OrderDate" also yields "Order" and "Date". Repeated pieces are left for
    ''' ExtractSearchTokens to remove.
    ''' </summary>
    Private Shared Function ExpandIdentifierSearchTokens(value As String) As IEnumerable(Of String)
        Dim tokens As New List(Of String)()
        Dim normalizedValue = NormalizeIdentifier(value)
        If String.IsNullOrWhiteSpace(normalizedValue) Then Return tokens

        tokens.Add(normalizedValue)
        For Each part In Regex.Split(normalizedValue, "_+")
            Dim normalizedPart = NormalizeIdentifier(part)
            If String.IsNullOrWhiteSpace(normalizedPart) Then Continue For
            tokens.Add(normalizedPart)
        Next

        ' The camel-case split runs on the raw value, inserting a space before each capital that
        ' follows a lowercase letter or digit, and then splitting on non-alphanumeric runs.
        For Each part In Regex.Split(Regex.Replace(If(value, ""), "([a-z0-9])([A-Z])", "$1 $2"), "[^A-Za-z0-9]+")
            Dim normalizedPart = NormalizeIdentifier(part)
            If String.IsNullOrWhiteSpace(normalizedPart) Then Continue For
            tokens.Add(normalizedPart)
        Next

        Return tokens
    End Function

End Class
