' Reduces saved SQL, result columns and free-text settings to canonical strings so that equivalent
' knowledge entries compare equal. BuildSuccessfulQueryShapeSignatureCore normalizes the SQL once
' through NormalizeExampleSqlSignature and passes that uppercase text to the table, GROUP BY and
' aggregate extractors, then joins the non-empty parts with "|". NormalizeRequestSignature (trim,
' lowercase, collapse whitespace) sits under most other helpers, including the enum-like
' normalizers that map unknown input to a default. The scoring helpers choose which of two
' equivalent queries to keep, and the date helpers merge timestamps while treating Date.MinValue
' as unset. Every member is Shared and keeps no state.
Option Compare Text

Imports System.Text.RegularExpressions

Partial Public Class ConnectionKnowledgeStore
    ''' <summary>
    ''' Builds a key such as "tables:ORDERS&gt;CUSTOMERS|columns:ID,NAME|agg:COUNT" from the query's
    ''' shape rather than its literal values, so reruns with different constants produce the same
    ''' key. Empty sections are left out rather than written as empty labels.
    ''' </summary>
    Private Shared Function BuildSuccessfulQueryShapeSignatureCore(ByVal query As KnowledgeSuccessfulQuery) As String
        If query Is Nothing Then Return ""

        Dim normalizedSql = NormalizeExampleSqlSignature(query.Sql)
        Dim columns = NormalizeResultColumns(query.ResultColumns)
        ' Columns are sorted before being uppercased, so the order in which a result returned them
        ' does not change the signature.
        Dim columnSignature = String.Join(",", columns.OrderBy(Function(columnName) columnName, StringComparer.OrdinalIgnoreCase).Select(Function(columnName) columnName.Trim().ToUpperInvariant()))
        Dim tableSequence = ExtractSqlTableSequence(normalizedSql)
        Dim groupSignature = ExtractGroupBySignature(normalizedSql)
        Dim aggregateSignature = String.Join(",", GetAggregateFlags(normalizedSql).OrderBy(Function(flag) flag, StringComparer.OrdinalIgnoreCase))
        ' This reads the SQL with only comments and trailing semicolons removed, not the normalized
        ' form, so ordinal sort positions such as "ORDER BY 1" are not turned into "?".
        Dim orderBySignature = ExtractOrderByShape(StripSqlComments(query.Sql).TrimEnd(";"c, " "c))

        Dim parts As New List(Of String)()
        If Not String.IsNullOrWhiteSpace(tableSequence) Then parts.Add($"tables:{tableSequence}")
        If Not String.IsNullOrWhiteSpace(columnSignature) Then parts.Add($"columns:{columnSignature}")
        If Not String.IsNullOrWhiteSpace(groupSignature) Then parts.Add($"group:{groupSignature}")
        If Not String.IsNullOrWhiteSpace(aggregateSignature) Then parts.Add($"agg:{aggregateSignature}")
        If Not String.IsNullOrWhiteSpace(orderBySignature) Then parts.Add($"sort:{orderBySignature}")
        If normalizedSql.Contains("SELECT DISTINCT", StringComparison.OrdinalIgnoreCase) Then parts.Add("distinct")

        Return String.Join("|", parts)
    End Function

    ''' <summary>
    ''' Example: "select Id = 5 -- note" becomes "SELECT ID=?".
    ''' </summary>
    Public Shared Function NormalizeExampleSqlSignature(ByVal sql As String) As String
        If String.IsNullOrWhiteSpace(sql) Then Return ""

        ' Line comments are removed before newlines are flattened; after flattening, "--" would
        ' swallow the rest of the statement.
        Dim normalized = Regex.Replace(sql, "--.*?(?=\r|\n|$)", " ")
        normalized = normalized.Replace(ChrW(13), " ").Replace(ChrW(10), " ")
        normalized = Regex.Replace(normalized, "/\*.*?\*/", " ", RegexOptions.Singleline)
        ' Quoted literals become "?", so queries that differ only in values normalize to the same
        ' text.
        normalized = Regex.Replace(normalized, "'[^']*'", "?")
        normalized = Regex.Replace(normalized, """[^""]*""", "?")
        ' The \b anchors leave digits inside identifiers such as T1 alone, because there is no
        ' word boundary between T and 1.
        normalized = Regex.Replace(normalized, "\b\d+(?:\.\d+)?\b", "?")
        ' Drops the spaces around operators and punctuation, so "a = 1" and "a=1" normalize alike.
        normalized = Regex.Replace(normalized, "\s*([(),=<>+\-*/])\s*", "$1")
        normalized = Regex.Replace(normalized, "\s+", " ").Trim()
        Return normalized.TrimEnd(";"c).ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Expects NormalizeExampleSqlSignature output: the regex is case-sensitive and only matches
    ''' uppercase names. Tables are kept in order of first appearance, so "FROM ORDERS O JOIN
    ''' CUSTOMERS C" gives "ORDERS&gt;CUSTOMERS". Aliases are not captured because the name stops at
    ''' the first space.
    ''' </summary>
    Private Shared Function ExtractSqlTableSequence(ByVal normalizedSql As String) As String
        If String.IsNullOrWhiteSpace(normalizedSql) Then Return ""

        Dim tables As IEnumerable(Of Match) = Regex.Matches(normalizedSql, "\b(?:FROM|JOIN)\s+([A-Z0-9_\.\[\]]+)").Cast(Of Match)()
        Dim names = tables.
            Select(Function(match) match.Groups(1).Value.Trim()).
            Where(Function(name) Not String.IsNullOrWhiteSpace(name)).
            Distinct(StringComparer.OrdinalIgnoreCase)
        Return String.Join(">", names)
    End Function

    ''' <summary>
    ''' Captures lazily up to HAVING, ORDER BY or the end of the text, then deletes all whitespace.
    ''' For example, "GROUP BY A.NAME,B.ID ORDER BY ?" yields "A.NAME,B.ID".
    ''' </summary>
    Private Shared Function ExtractGroupBySignature(ByVal normalizedSql As String) As String
        If String.IsNullOrWhiteSpace(normalizedSql) Then Return ""

        Dim match = Regex.Match(normalizedSql, "\bGROUP BY\s+(.+?)(?:\bHAVING\b|\bORDER BY\b|$)")
        If Not match.Success Then Return ""

        Return Regex.Replace(match.Groups(1).Value, "\s+", "").Trim(","c)
    End Function

    ''' <summary>
    ''' Prefers the recorded result columns and parses the SQL between SELECT and the first FROM
    ''' only when none were recorded. Both paths de-duplicate and sort, so the output does not
    ''' depend on column order.
    ''' </summary>
    Private Shared Function BuildProjectionSignature(ByVal query As KnowledgeSuccessfulQuery) As String
        If query Is Nothing Then Return ""

        Dim columns = NormalizeResultColumns(query.ResultColumns)
        If columns.Count > 0 Then
            Return String.Join(",", columns.
                Select(Function(columnName) NormalizeProjectionToken(columnName)).
                Where(Function(columnName) Not String.IsNullOrWhiteSpace(columnName)).
                Distinct(StringComparer.OrdinalIgnoreCase).
                OrderBy(Function(columnName) columnName, StringComparer.OrdinalIgnoreCase))
        End If

        Dim sql = If(query.Sql, "")
        If String.IsNullOrWhiteSpace(sql) Then Return ""

        ' The (?is) flags let the projection span lines and match lowercase keywords, because this
        ' reads raw SQL rather than normalized SQL.
        Dim match = Regex.Match(sql, "(?is)\bSELECT\b\s+(?<projection>.*?)\bFROM\b")
        If Not match.Success Then Return ""

        Dim projectionTokens = match.Groups("projection").Value.Split(","c).
            Select(Function(token) NormalizeProjectionToken(token)).
            Where(Function(token) Not String.IsNullOrWhiteSpace(token)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            OrderBy(Function(token) token, StringComparer.OrdinalIgnoreCase)
        Return String.Join(",", projectionTokens)
    End Function

    ''' <summary>
    ''' Example: "o.Id AS OrderId" becomes "O.ID  ORDERID" after AS is removed, then "ID  ORDERID"
    ''' once the qualifier is stripped, then "ID ORDERID".
    ''' </summary>
    Private Shared Function NormalizeProjectionToken(ByVal token As String) As String
        Dim normalized = NormalizeRequestSignature(token).ToUpperInvariant()
        If String.IsNullOrWhiteSpace(normalized) Then Return ""

        normalized = Regex.Replace(normalized, "\bAS\b\s+", " ")
        ' Bracketed names are replaced by a space, so a token made only of a bracketed name ends
        ' up empty and is filtered out by the caller.
        normalized = Regex.Replace(normalized, "\[[^\]]+\]", " ")
        normalized = Regex.Replace(normalized, "\b[A-Z0-9_]+\.", "")
        normalized = Regex.Replace(normalized, "\s+", " ").Trim()
        Return normalized
    End Function

    ''' <summary>
    ''' Flags are yielded in a fixed order, but the caller sorts them anyway.
    ''' </summary>
    Private Shared Iterator Function GetAggregateFlags(ByVal normalizedSql As String) As IEnumerable(Of String)
        If String.IsNullOrWhiteSpace(normalizedSql) Then Return

        If Regex.IsMatch(normalizedSql, "\bCOUNT\s*\(") Then Yield "COUNT"
        If Regex.IsMatch(normalizedSql, "\bSUM\s*\(") Then Yield "SUM"
        If Regex.IsMatch(normalizedSql, "\bAVG\s*\(") Then Yield "AVG"
        If Regex.IsMatch(normalizedSql, "\bMIN\s*\(") Then Yield "MIN"
        If Regex.IsMatch(normalizedSql, "\bMAX\s*\(") Then Yield "MAX"
        ' Normalization strips the space after "(", so COUNT(DISTINCT X) does not set this flag,
        ' while SELECT DISTINCT X does.
        If normalizedSql.Contains(" DISTINCT ", StringComparison.OrdinalIgnoreCase) Then Yield "DISTINCT"
    End Function

    ''' <summary>
    ''' Reduces each WHERE condition to column:operator, with table prefixes dropped. For example,
    ''' "o.Status = 'X' AND o.Total &gt;= 10" gives "STATUS:=,TOTAL:&gt;=". A BETWEEN condition is
    ''' split at its AND, and the second half matches nothing and is skipped.
    ''' </summary>
    Private Shared Function ExtractFilterShape(ByVal sql As String) As String
        If String.IsNullOrWhiteSpace(sql) Then Return ""

        Dim whereMatch = Regex.Match(sql, "(?is)\bWHERE\b\s+(?<filters>.*?)(?:\bGROUP\s+BY\b|\bORDER\s+BY\b|$)")
        If Not whereMatch.Success Then Return ""

        Dim filtersText = NormalizeRequestSignature(whereMatch.Groups("filters").Value).ToUpperInvariant()
        If String.IsNullOrWhiteSpace(filtersText) Then Return ""

        Dim predicateParts = New List(Of String)()
        For Each rawCondition In Regex.Split(filtersText, "\bAND\b|\bOR\b")
            ' The operator alternation tries "=" first, but on ">=" the "=" branch fails at ">",
            ' so the two-character operators are still captured whole.
            Dim conditionMatch = Regex.Match(rawCondition, "([A-Z0-9_]+\.)?([A-Z0-9_]+)\s*(=|<>|!=|>=|<=|>|<|LIKE|IN|BETWEEN|IS)")
            If Not conditionMatch.Success Then Continue For

            Dim columnName = conditionMatch.Groups(2).Value.Trim()
            Dim operatorName = conditionMatch.Groups(3).Value.Trim()
            If String.IsNullOrWhiteSpace(columnName) OrElse String.IsNullOrWhiteSpace(operatorName) Then Continue For
            predicateParts.Add($"{columnName}:{operatorName}")
        Next

        Return String.Join(",", predicateParts.Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(item) item, StringComparer.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Captures everything after the first ORDER BY to the end of the string, which is why the
    ''' caller trims trailing semicolons first. Keys keep their direction ("o.Date DESC" becomes
    ''' "DATE DESC"), but sorting discards their priority order.
    ''' </summary>
    Private Shared Function ExtractOrderByShape(ByVal sql As String) As String
        If String.IsNullOrWhiteSpace(sql) Then Return ""

        Dim match = Regex.Match(sql, "(?is)\bORDER\s+BY\b\s+(?<sort>.*)$")
        If Not match.Success Then Return ""

        Dim tokens = match.Groups("sort").Value.Split(","c).
            Select(Function(token) Regex.Replace(NormalizeRequestSignature(token).ToUpperInvariant(), "\b[A-Z0-9_]+\.", "")).
            Select(Function(token) Regex.Replace(token, "\s+", " ").Trim()).
            Where(Function(token) Not String.IsNullOrWhiteSpace(token)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            OrderBy(Function(token) token, StringComparer.OrdinalIgnoreCase)
        Return String.Join(",", tokens)
    End Function

    ''' <summary>
    ''' Ties keep current. A Nothing query scores Integer.MinValue, so any real query replaces it.
    ''' </summary>
    Private Shared Function ChooseRepresentativeSuccessfulQuery(ByVal current As KnowledgeSuccessfulQuery, ByVal incoming As KnowledgeSuccessfulQuery) As KnowledgeSuccessfulQuery
        Dim currentScore = ScoreSuccessfulQueryRepresentative(current)
        Dim incomingScore = ScoreSuccessfulQueryRepresentative(incoming)
        Return If(incomingScore > currentScore, incoming, current)
    End Function

    ''' <summary>
    ''' Scores 5 points per distinct column, 1 point per 40 characters of normalized SQL (capped at
    ''' 40), 12 for a non-generic description and 25 when promoted. Example: 3 columns, 200
    ''' normalized characters, a custom description and no promotion give 15 + 5 + 12 = 32.
    ''' </summary>
    Private Shared Function ScoreSuccessfulQueryRepresentative(ByVal query As KnowledgeSuccessfulQuery) As Integer
        If query Is Nothing Then Return Integer.MinValue

        Dim score = 0
        score += NormalizeResultColumns(query.ResultColumns).Count * 5
        score += Math.Min(40, NormalizeExampleSqlSignature(query.Sql).Length \ 40)
        If Not IsGenericSuccessfulQueryDescription(If(query.Description, "").Trim()) Then score += 12
        If query.IsPromotedToExampleReport Then score += 25
        Return score
    End Function

    ''' <summary>
    ''' An empty description counts as generic. The ordinal Contains check works here because
    ''' NormalizeRequestSignature has already lowercased the text.
    ''' </summary>
    Private Shared Function IsGenericSuccessfulQueryDescription(ByVal description As String) As Boolean
        Dim normalized As String = NormalizeRequestSignature(description)
        If String.IsNullOrWhiteSpace(normalized) Then Return True
        Return normalized.Contains("used the read only sql that was supplied directly")
    End Function

    ''' <summary>
    ''' Date.MinValue means unset. When both sides are unset, the result is the current UTC time
    ''' rather than MinValue.
    ''' </summary>
    Private Shared Function MinNonDefaultDate(ByVal left As DateTime, ByVal right As DateTime) As DateTime
        If left = Date.MinValue Then Return If(right = Date.MinValue, DateTime.UtcNow, right)
        If right = Date.MinValue Then Return left
        Return If(left <= right, left, right)
    End Function

    ''' <summary>
    ''' When both sides are unset, the caller's fallback is returned. Otherwise an unset side is
    ''' ignored.
    ''' </summary>
    Private Shared Function MaxNonDefaultDate(ByVal left As DateTime, ByVal right As DateTime, ByVal fallback As DateTime) As DateTime
        If left = Date.MinValue AndAlso right = Date.MinValue Then Return fallback
        If left = Date.MinValue Then Return right
        If right = Date.MinValue Then Return left
        Return If(left >= right, left, right)
    End Function

    ''' <summary>
    ''' A missing value yields the other value, and ties return left.
    ''' </summary>
    Private Shared Function MaxNullableDate(ByVal left As Date?, ByVal right As Date?) As Date?
        If Not left.HasValue Then Return right
        If Not right.HasValue Then Return left
        Return If(left.Value >= right.Value, left, right)
    End Function

    ''' <summary>
    ''' Carriage returns and line feeds become spaces before the whitespace collapse, so "A\r\nB"
    ''' gives "a b". Later Select Case checks compare against this lowercase form.
    ''' </summary>
    Public Shared Function NormalizeRequestSignature(ByVal text As String) As String
        If String.IsNullOrWhiteSpace(text) Then Return ""
        Return Regex.Replace(text.Replace(ChrW(13), " ").Replace(ChrW(10), " ").Trim().ToLowerInvariant(), "\s+", " ")
    End Function

    ''' <summary>
    ''' Keeps the first-seen casing and order while dropping blanks and case-insensitive duplicates.
    ''' Callers that need an order-independent result sort it themselves.
    ''' </summary>
    Public Shared Function NormalizeResultColumns(ByVal columns As IEnumerable(Of String)) As List(Of String)
        If columns Is Nothing Then Return New List(Of String)()

        Return columns.
            Select(Function(columnName) If(columnName, "").Trim()).
            Where(Function(columnName) Not String.IsNullOrWhiteSpace(columnName)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
    End Function

    ''' <summary>
    ''' Take(12) runs after de-duplication, so up to twelve distinct phrases are kept, in input
    ''' order.
    ''' </summary>
    Public Shared Function NormalizeKnowledgeSearchPhrases(ByVal phrases As IEnumerable(Of String)) As List(Of String)
        If phrases Is Nothing Then Return New List(Of String)()

        Return phrases.
            Select(Function(phrase) Regex.Replace(If(phrase, "").Trim(), "\s+", " ")).
            Where(Function(phrase) Not String.IsNullOrWhiteSpace(phrase)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            Take(12).
            ToList()
    End Function

    ''' <summary>
    ''' LEFT is checked before RIGHT and FULL, and anything unrecognised, including blank input,
    ''' becomes INNER JOIN. For example, "left outer" gives "LEFT JOIN".
    ''' </summary>
    Public Shared Function NormalizeJoinType(ByVal joinType As String) As String
        Dim normalized = NormalizeRequestSignature(joinType).ToUpperInvariant()
        If String.IsNullOrWhiteSpace(normalized) Then Return "INNER JOIN"
        If normalized.Contains("LEFT") Then Return "LEFT JOIN"
        If normalized.Contains("RIGHT") Then Return "RIGHT JOIN"
        If normalized.Contains("FULL") Then Return "FULL JOIN"
        Return "INNER JOIN"
    End Function

    ''' <summary>
    ''' Returns the lowercased, whitespace-collapsed text, so "  VDM " gives "vdm".
    ''' </summary>
    Public Shared Function NormalizeExampleSourceKind(ByVal sourceKind As String) As String
        Dim normalized = NormalizeRequestSignature(sourceKind)
        If String.Equals(normalized, "vdm", StringComparison.OrdinalIgnoreCase) Then Return "vdm"
        Return normalized
    End Function

    Public Shared Function IsVdmExampleReport(ByVal query As KnowledgeExampleReport) As Boolean
        If query Is Nothing Then Return False
        Return String.Equals(NormalizeExampleSourceKind(query.SourceKind), "vdm", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Blank input defaults to "manual". Any other text is kept in its normalized form.
    ''' </summary>
    Public Shared Function NormalizeRuleSource(ByVal source As String) As String
        Dim normalized = NormalizeRequestSignature(source)
        Return If(String.IsNullOrWhiteSpace(normalized), "manual", normalized)
    End Function

    ''' <summary>
    ''' Unknown kinds fall back to "instruction". Option Compare Text makes Select Case compare
    ''' without case, although the input is already lowercased.
    ''' </summary>
    Public Shared Function NormalizeMemoryKind(ByVal kind As String) As String
        Dim normalized = NormalizeRequestSignature(kind)
        Select Case normalized
            Case "identity", "output", "instruction", "preference", "schema_hint", "term_mapping", "note"
                Return normalized
            Case Else
                Return "instruction"
        End Select
    End Function

    ''' <summary>
    ''' Values outside high, normal and low become "normal".
    ''' </summary>
    Public Shared Function NormalizeMemoryImportance(ByVal importance As String) As String
        Dim normalized = NormalizeRequestSignature(importance)
        Select Case normalized
            Case "high", "normal", "low"
                Return normalized
            Case Else
                Return "normal"
        End Select
    End Function

    ''' <summary>
    ''' Unrecognised scopes default to "profile".
    ''' </summary>
    Public Shared Function NormalizeMemoryScope(ByVal scope As String) As String
        Dim normalized = NormalizeRequestSignature(scope)
        Select Case normalized
            Case "profile", "session", "user"
                Return normalized
            Case Else
                Return "profile"
        End Select
    End Function

    ''' <summary>
    ''' Unrecognised scopes default to "any".
    ''' </summary>
    Public Shared Function NormalizeSchemaVocabularyScope(ByVal scope As String) As String
        Dim normalized = NormalizeRequestSignature(scope)
        Select Case normalized
            Case "any", "table", "column", "field", "relationship"
                Return normalized
            Case Else
                Return "any"
        End Select
    End Function

    ''' <summary>
    ''' Underscored and hyphenated spellings both come out hyphenated, so "system_seeded" and
    ''' "system-seeded" store as "system-seeded". Anything else becomes "manual".
    ''' </summary>
    Public Shared Function NormalizeSchemaVocabularySource(ByVal source As String) As String
        Dim normalized = NormalizeRequestSignature(source)
        Select Case normalized
            Case "manual",
                 "learned",
                 "imported",
                 "system_seeded",
                 "system_derived_schema"
                Return normalized.Replace("_"c, "-"c)
            Case "system-seeded",
                 "system-derived-schema"
                Return normalized
            Case Else
                Return "manual"
        End Select
    End Function

    ''' <summary>
    ''' Trims each term and drops blanks and case-insensitive duplicates, keeping the first spelling
    ''' seen.
    ''' </summary>
    Public Shared Function NormalizeSchemaVocabularyTerms(ByVal terms As IEnumerable(Of String)) As List(Of String)
        If terms Is Nothing Then Return New List(Of String)()

        Return terms.
            Select(Function(term) If(term, "").Trim()).
            Where(Function(term) Not String.IsNullOrWhiteSpace(term)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
    End Function

    Private Shared Function NormalizeSchemaVocabularyNotes(ByVal notes As String) As String
        Return If(notes, "").Trim()
    End Function

    ''' <summary>
    ''' Nothing entries and entries whose name, expression and data type are all blank are skipped.
    ''' A later entry is dropped if it repeats an earlier Id, or repeats both its name and
    ''' expression ignoring case, so the first occurrence wins.
    ''' </summary>
    Public Shared Function NormalizeEmbeddedExpressions(ByVal expressions As IEnumerable(Of KnowledgeEmbeddedExpression)) As List(Of KnowledgeEmbeddedExpression)
        Dim normalized As New List(Of KnowledgeEmbeddedExpression)()
        If expressions Is Nothing Then Return normalized

        For Each expression In expressions
            If expression Is Nothing Then Continue For
            ' The value returned by CloneEmbeddedExpression, not the input item, is what gets
            ' checked and added.
            Dim copy = CloneEmbeddedExpression(expression)
            If String.IsNullOrWhiteSpace(copy.Name) AndAlso String.IsNullOrWhiteSpace(copy.Expression) AndAlso String.IsNullOrWhiteSpace(copy.DataType) Then Continue For
            If normalized.Any(Function(item) item.Id = copy.Id OrElse
                                          (String.Equals(item.Name, copy.Name, StringComparison.OrdinalIgnoreCase) AndAlso
                                           String.Equals(item.Expression, copy.Expression, StringComparison.OrdinalIgnoreCase))) Then
                Continue For
            End If
            normalized.Add(copy)
        Next

        Return normalized
    End Function

End Class
