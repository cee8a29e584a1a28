' Pulls clause text, table names and join predicates out of SQL strings, and table and join lists
' out of pipe-delimited signatures, using string scans and regular expressions instead of a full
' SQL parser. The WHERE and ORDER BY extractors use
' ReportBuilderUnboundedQueryGuardService.FindTopLevelKeyword to locate the clause and the nearest
' following terminator keyword, then slice the text between them. The top-level table and join
' extractors share IsTopLevelSqlIndex to ignore matches inside parentheses or quoted literals.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Linq
Imports System.Text.RegularExpressions

Friend NotInheritable Class ReportBuilderSqlShapeService

    Private Sub New()
    End Sub

    ' This service owns small deterministic SQL-shape extraction helpers.
    Friend Shared Function ExtractTopLevelWhereClause(sql As String) As String
        If String.IsNullOrWhiteSpace(sql) Then Return ""

        Dim whereIndex = ReportBuilderUnboundedQueryGuardService.FindTopLevelKeyword(sql, "WHERE", 0)
        If whereIndex < 0 Then Return ""

        ' The clause ends at the earliest terminator found after WHERE, or at the end of the text
        ' if none is found. For example, if the keyword search locates WHERE and ORDER BY in
        ' 'SELECT a FROM t WHERE x = 1 ORDER BY a', the result is 'x = 1'.
        Dim startIndex = whereIndex + "WHERE".Length
        Dim endIndex = sql.Length
        For Each keyword In {"GROUP BY", "HAVING", "ORDER BY", "UNION", "EXCEPT", "INTERSECT", "LIMIT", "FETCH", "OPTION"}
            Dim candidate = ReportBuilderUnboundedQueryGuardService.FindTopLevelKeyword(sql, keyword, startIndex)
            If candidate >= 0 AndAlso candidate < endIndex Then endIndex = candidate
        Next

        If endIndex <= startIndex Then Return ""
        Return sql.Substring(startIndex, endIndex - startIndex).Trim()
    End Function

    Friend Shared Function ExtractJoinSkeletonTables(signature As String) As List(Of String)
        Dim tables As New List(Of String)
        If String.IsNullOrWhiteSpace(signature) Then Return tables

        ' The section must start the signature or follow a '|', and its value runs to the next
        ' '|'. For example, 'tables:Orders>Customers>orders|joins:...' yields Orders and
        ' Customers, because the later 'orders' is a case-insensitive duplicate and the first
        ' spelling is kept.
        Dim tableMatch = Regex.Match(signature, "(?:^|\|)tables:(?<tables>[^|]+)", RegexOptions.IgnoreCase)
        If Not tableMatch.Success Then Return tables

        For Each tableName In tableMatch.Groups("tables").Value.Split(">"c)
            Dim cleaned = tableName.Trim()
            If String.IsNullOrWhiteSpace(cleaned) Then Continue For
            If Not tables.Any(Function(existing) String.Equals(existing, cleaned, StringComparison.OrdinalIgnoreCase)) Then tables.Add(cleaned)
        Next
        Return tables
    End Function

    Friend Shared Function ExtractJoinSkeletonJoins(signature As String) As List(Of String)
        Dim joins As New List(Of String)
        If String.IsNullOrWhiteSpace(signature) Then Return joins

        Dim joinMatch = Regex.Match(signature, "(?:^|\|)joins:(?<joins>[^|]+)", RegexOptions.IgnoreCase)
        If Not joinMatch.Success Then Return joins

        For Each joinText In joinMatch.Groups("joins").Value.Split(";"c)
            Dim cleaned = joinText.Trim()
            ' Pieces without '=' are dropped, so only equality-style conditions such as
            ' 'a.id=b.id' survive, with duplicates compared case-insensitively.
            If String.IsNullOrWhiteSpace(cleaned) OrElse Not cleaned.Contains("=") Then Continue For
            If Not joins.Any(Function(existing) String.Equals(existing, cleaned, StringComparison.OrdinalIgnoreCase)) Then joins.Add(cleaned)
        Next
        Return joins
    End Function

    Friend Shared Function ExtractSqlTableSequence(sql As String) As List(Of String)
        Dim tables As New List(Of String)
        If String.IsNullOrWhiteSpace(sql) Then Return tables

        ' This matches FROM and JOIN at any depth, including inside subqueries. The name is a run
        ' of letters, digits, '_', '.', '[' and ']', so '[dbo].[Orders]' is kept whole and 'FROM
        ' (SELECT' gives no match.
        For Each match As Match In Regex.Matches(sql, "\b(?:FROM|JOIN)\s+([A-Za-z0-9_\.\[\]]+)", RegexOptions.IgnoreCase)
            If match.Groups.Count < 2 Then Continue For
            Dim tableName = match.Groups(1).Value.Trim()
            If Not String.IsNullOrWhiteSpace(tableName) AndAlso Not tables.Contains(tableName, StringComparer.OrdinalIgnoreCase) Then tables.Add(tableName)
        Next
        Return tables
    End Function

    Friend Shared Function ExtractTopLevelSqlTableSequence(sql As String) As List(Of String)
        Dim tables As New List(Of String)
        If String.IsNullOrWhiteSpace(sql) Then Return tables

        ' The '(' alternative lets derived tables match so they can be discarded below. Matches
        ' are kept only at depth zero outside quotes, so 'FROM a JOIN (SELECT * FROM b) x' yields
        ' only 'a'.
        For Each match As Match In Regex.Matches(sql, "\b(?:FROM|JOIN)\s+(?<table>\(|[A-Za-z0-9_\.\[\]]+)", RegexOptions.IgnoreCase)
            If Not IsTopLevelSqlIndex(sql, match.Index) Then Continue For

            Dim tableName = match.Groups("table").Value.Trim()
            If String.IsNullOrWhiteSpace(tableName) OrElse
               String.Equals(tableName, "(", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(tableName, "AS", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(tableName, "SELECT", StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If

            If Not tables.Contains(tableName, StringComparer.OrdinalIgnoreCase) Then tables.Add(tableName)
        Next

        Return tables
    End Function

    Friend Shared Function ExtractTopLevelJoinPredicates(sql As String) As List(Of String)
        Dim joins As New List(Of String)
        If String.IsNullOrWhiteSpace(sql) Then Return joins

        ' After JOIN come the table or '(', an optional alias with optional AS, then ON and a lazy
        ' predicate. The predicate stops before the next JOIN variant, WHERE, GROUP BY, ORDER BY,
        ' HAVING, a set operator or the end of the text.
        Dim pattern = "\bJOIN\s+(?<table>\(|[A-Za-z0-9_\.\[\]]+)(?:\s+(?:AS\s+)?[A-Za-z0-9_\[\]]+)?\s+ON\s+(?<predicate>.*?)(?=\b(?:INNER|LEFT|RIGHT|FULL|CROSS)?\s*(?:OUTER\s+)?JOIN\b|\bWHERE\b|\bGROUP\s+BY\b|\bORDER\s+BY\b|\bHAVING\b|\bUNION\b|\bEXCEPT\b|\bINTERSECT\b|$)"
        ' Singleline lets a predicate span line breaks, which are then collapsed to single spaces.
        ' For example, 'FROM a JOIN b bb ON a.id = bb.id LEFT JOIN c ON c.k = a.k WHERE x' gives
        ' 'b ON a.id = bb.id' and 'c ON c.k = a.k'. Duplicates are kept here.
        For Each match As Match In Regex.Matches(sql, pattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not IsTopLevelSqlIndex(sql, match.Index) Then Continue For
            Dim tableName = match.Groups("table").Value.Trim()
            Dim predicate = Regex.Replace(match.Groups("predicate").Value, "\s+", " ").Trim()
            If Not String.IsNullOrWhiteSpace(tableName) AndAlso Not String.Equals(tableName, "(", StringComparison.OrdinalIgnoreCase) AndAlso
               Not String.IsNullOrWhiteSpace(predicate) Then
                joins.Add($"{tableName} ON {predicate}")
            End If
        Next

        Return joins
    End Function

    ''' <summary>
    ''' This scans only the characters before targetIndex, treating only single quotes as string
    ''' delimiters. A doubled quote inside a string is skipped as an escape, parentheses are counted
    ''' outside strings, and a stray ')' never drives depth below zero. Blank SQL is never top
    ''' level.
    ''' </summary>
    Friend Shared Function IsTopLevelSqlIndex(sql As String, targetIndex As Integer) As Boolean
        If String.IsNullOrWhiteSpace(sql) Then Return False

        Dim depth As Integer = 0
        Dim inString As Boolean = False
        Dim index As Integer = 0
        While index < sql.Length AndAlso index < targetIndex
            Dim current = sql(index)
            If current = "'"c Then
                If inString AndAlso index + 1 < sql.Length AndAlso sql(index + 1) = "'"c Then
                    index += 2
                    Continue While
                End If
                inString = Not inString
            ElseIf Not inString Then
                If current = "("c Then
                    depth += 1
                ElseIf current = ")"c AndAlso depth > 0 Then
                    depth -= 1
                End If
            End If
            index += 1
        End While

        Return Not inString AndAlso depth = 0
    End Function

    Friend Shared Function ExtractTopLevelOrderByClause(sql As String) As String
        If String.IsNullOrWhiteSpace(sql) Then Return ""

        Dim orderIndex = ReportBuilderUnboundedQueryGuardService.FindTopLevelKeyword(sql, "ORDER BY", 0)
        If orderIndex < 0 Then Return ""

        ' This mirrors the WHERE extraction, ending at OFFSET, FETCH, LIMIT, OPTION or a set
        ' operator. It also strips trailing semicolons, so 'ORDER BY a DESC;' gives 'a DESC'.
        Dim startIndex = orderIndex + "ORDER BY".Length
        Dim endIndex = sql.Length
        For Each keyword In {"OFFSET", "FETCH", "LIMIT", "OPTION", "UNION", "EXCEPT", "INTERSECT"}
            Dim candidate = ReportBuilderUnboundedQueryGuardService.FindTopLevelKeyword(sql, keyword, startIndex)
            If candidate >= 0 AndAlso candidate < endIndex Then endIndex = candidate
        Next

        If endIndex <= startIndex Then Return ""
        Return sql.Substring(startIndex, endIndex - startIndex).Trim().TrimEnd(";"c)
    End Function

End Class
