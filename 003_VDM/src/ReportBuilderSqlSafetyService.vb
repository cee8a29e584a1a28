' Decides whether SQL from the Report Builder chat may run, and in what form. Evaluate trims the
' SQL and runs its checks in a fixed order: read-only keywords first, then balanced parentheses,
' then the duplicate-alias callback, then the unbounded-query callback. The first check that fails
' returns its own decision. Keyword and shape checks run on text whose literals, quoted or
' bracketed identifiers and comments are blanked, split on semicolons. Any callback member may be
' Nothing, and that step is then skipped or a fallback text is used.
Imports System.Text.RegularExpressions

''' <summary>
''' Read-only and shape checks for SQL that the Report Builder chat produces, and the safety verdict
''' for one SQL candidate. Only SELECT/WITH statements pass; SQL Server variable batches pass where the
''' provider supports them.
''' </summary>
Friend NotInheritable Class ReportBuilderSqlSafetyService
    Private ReadOnly _callbacks As ReportBuilderSqlSafetyCallbacks

    ''' <summary>
    ''' This is a whole-word match anywhere in a statement, so SELECT ... INTO is refused, and so is
    ''' an unquoted identifier spelled like one of these words. A bracketed one such as [Update] is
    ''' blanked first and passes.
    ''' </summary>
    Private Shared ReadOnly MutatingKeyword As New Regex("\b(INSERT|UPDATE|DELETE|MERGE|DROP|ALTER|CREATE|TRUNCATE|EXEC|EXECUTE|GRANT|REVOKE|DENY|INTO|BACKUP|RESTORE|SHUTDOWN|DBCC|CALL|UPSERT|KILL)\b", RegexOptions.IgnoreCase)
    ''' <summary>
    ''' A change verb, then the nearest target noun within 60 characters that don't cross . ? or !.
    ''' For example, "please delete old rows now" captures delete and rows.
    ''' </summary>
    Private Shared ReadOnly DestructiveRequest As New Regex("\b(delete|drop|truncate|update|insert|alter|wipe|purge|erase|remove)\b[^.?!]{0,60}?\b(table|tables|rows?|records?|data|database|columns?|entries|values)\b", RegexOptions.IgnoreCase)

    Public Sub New(callbacks As ReportBuilderSqlSafetyCallbacks)
        _callbacks = If(callbacks, New ReportBuilderSqlSafetyCallbacks())
    End Sub

    Public Function Evaluate(context As ReportBuilderRequestContext, sql As String, explanation As String, allowRepair As Boolean) As ReportBuilderSqlSafetyDecision
        Dim trimmed = If(sql, "").Trim()
        Dim decision As New ReportBuilderSqlSafetyDecision With {.Sql = trimmed, .Explanation = If(explanation, "")}
        Dim providerKind As String = ""
        ' Without a connection name the provider kind stays "", so SQL Server variable batches are
        ' not accepted.
        If Not String.IsNullOrWhiteSpace(context?.ConnectionName) Then providerKind = If(ReportBuilderProviderMetadataService.ResolveProviderInfo(context.ConnectionName)?.ProviderKind, "")

        If trimmed = "" OrElse Not IsReadOnlySqlForProvider(providerKind, trimmed) Then
            decision.Outcome = ReportBuilderSqlSafetyOutcome.AnswerOnly
            ' The refused statement is dropped from the decision, and the reason code tells empty
            ' input apart from refused SQL.
            decision.Sql = ""
            decision.Answer = BuildReadOnlySqlBlockedAnswer()
            decision.Disposition = "blocked"
            decision.ReasonCode = If(trimmed = "", "empty_sql", "non_readonly_sql_blocked")
            Return decision
        End If

        ' Only read-only SQL reaches this point. The parenthesis report replaces the explanation
        ' so a repair step sees which lines to fix, and the SQL is kept.
        Dim structureIssues As String = DescribeStructureForEvaluation(trimmed)
        If structureIssues <> "" Then
            decision.Outcome = ReportBuilderSqlSafetyOutcome.NeedsRepair
            decision.Disposition = "needs_repair"
            decision.ReasonCode = "unbalanced_sql_structure"
            decision.Explanation = structureIssues
            Return decision
        End If

        ' A missing callback yields "", which skips this step.
        Dim aliasConflict As String = If(_callbacks.DetectConflictingDuplicateProjectionAliases?.Invoke(trimmed), "")
        If aliasConflict <> "" Then
            Dim fallback = "This SQL is shown as a preview only: " & aliasConflict
            decision.Outcome = ReportBuilderSqlSafetyOutcome.PreviewOnly
            decision.Disposition = "preview_only"
            decision.ReasonCode = "semantic_warning_preview_only"
            decision.SemanticWarnings.Add(aliasConflict)
            decision.Answer = If(_callbacks.BuildBlockedSqlPreviewAnswer IsNot Nothing, _callbacks.BuildBlockedSqlPreviewAnswer(fallback), fallback)
            If _callbacks.BuildBlockedSqlPreviewExplanation IsNot Nothing Then decision.Explanation = _callbacks.BuildBlockedSqlPreviewExplanation(aliasConflict, decision.Explanation)
            Return decision
        End If

        If _callbacks.EvaluateUnboundedQuery IsNot Nothing Then
            Dim unbounded = _callbacks.EvaluateUnboundedQuery(context, trimmed, decision.Explanation)
            ' A non-passing decision from the callback replaces this one outright. A passing one
            ' can only substitute its trimmed SQL.
            If unbounded IsNot Nothing AndAlso unbounded.Outcome <> ReportBuilderSqlSafetyOutcome.Passed Then Return unbounded
            If unbounded IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(unbounded.Sql) Then decision.Sql = unbounded.Sql.Trim()
        End If

        decision.Outcome = ReportBuilderSqlSafetyOutcome.Passed
        decision.ReasonCode = "passed"
        Return decision
    End Function

    Public Shared Function BuildReadOnlySqlBlockedAnswer() As String
        Return "I can only run read-only SELECT queries. Statements that change the database (insert, update, delete, create, alter, drop and the like) are blocked."
    End Function

    Public Shared Function SupportsDynamicReadOnlyBatch(providerKind As String) As Boolean
        Dim kind = If(providerKind, "").Trim().ToLowerInvariant()
        Return kind = "sqlserver" OrElse kind = "mssql" OrElse kind = "sql server"
    End Function

    Public Shared Function IsReadOnlySqlForProvider(providerKind As String, sql As String) As Boolean
        If IsReadOnlySelectSql(sql) Then Return True
        Return SupportsDynamicReadOnlyBatch(providerKind) AndAlso IsSqlServerDynamicReadOnlyBatch(sql)
    End Function

    Public Shared Function IsReadOnlySelectSql(sql As String) As Boolean
        ' Empty pieces from trailing or doubled semicolons are dropped, so "" or SQL that is only
        ' comments yields no statements and is refused.
        Dim statements = SplitStatements(StripLiteralsAndComments(sql))
        If statements.Count = 0 Then Return False
        For Each statement In statements
            If Not Regex.IsMatch(statement, "^\(*\s*(SELECT|WITH)\b", RegexOptions.IgnoreCase) Then Return False
            If MutatingKeyword.IsMatch(statement) Then Return False
        Next
        Return True
    End Function

    ''' <summary>A T-SQL batch of DECLARE / SET @variable / SELECT / WITH / IF / BEGIN / END statements that changes no table.</summary>
    Public Shared Function IsSqlServerDynamicReadOnlyBatch(sql As String) As Boolean
        Dim statements = SplitStatements(StripLiteralsAndComments(sql))
        ' At least one DECLARE or SET @ statement is required, so a batch of plain SELECTs is left
        ' to IsReadOnlySelectSql.
        If statements.Count = 0 OrElse Not statements.Any(Function(s) Regex.IsMatch(s, "^(DECLARE|SET\s+@)", RegexOptions.IgnoreCase)) Then Return False
        For Each statement In statements
            ' Only the first word is tested, and splitting is on semicolons alone, so an IF or
            ' BEGIN statement carries its whole body into the keyword scan.
            If Not Regex.IsMatch(statement, "^(DECLARE|SET\s+@|SELECT|WITH|IF|BEGIN|END|ELSE|\()", RegexOptions.IgnoreCase) Then Return False
            ' The assignment target is removed before the scan, so "SELECT @Update = 1" is tested
            ' as "SELECT  1" and passes.
            If MutatingKeyword.IsMatch(Regex.Replace(statement, "\bSELECT\s+@\w+\s*=", "SELECT ", RegexOptions.IgnoreCase)) Then Return False
        Next
        Return True
    End Function

    Public Shared Function HasPlausibleReadOnlySqlShape(sql As String) As Boolean
        If Not IsReadOnlySelectSql(sql) OrElse DescribeStructureForEvaluation(sql) <> "" Then Return False
        Dim body = StripLiteralsAndComments(sql).Trim().TrimEnd(";"c).Trim()
        ' This refuses text cut off mid-clause once trailing semicolons are trimmed, such as
        ' "SELECT a FROM t WHERE" or "SELECT a,".
        If Regex.IsMatch(body, "(\b(AND|OR|WHERE|FROM|JOIN|ON|BY|SELECT|HAVING|AS|IN|NOT)|[,=<>(+\-*/])$", RegexOptions.IgnoreCase) Then Return False
        Return Regex.IsMatch(body, "\bSELECT\s+\S", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>Names what a natural-language request asks to change in the database, or "" when it asks for no change.</summary>
    Public Shared Function DescribeDestructiveSqlRequest(requestText As String) As String
        Dim m = DestructiveRequest.Match(If(requestText, ""))
        If Not m.Success Then Return ""
        Return $"The request asks to {m.Groups(1).Value.ToLowerInvariant()} {m.Groups(2).Value.ToLowerInvariant()} in the database."
    End Function

    ''' <summary>Lists parentheses that are not closed (or closed without an opener), with the line each stands on.</summary>
    Public Shared Function DescribeStructureForEvaluation(sql As String) As String
        ' Parentheses inside literals and comments are ignored because the stripped text is
        ' scanned, but messages quote the raw line with the same index.
        Dim lines = StripLiteralsAndComments(sql).Replace(vbCrLf, vbLf).Split(ChrW(10))
        Dim original = If(sql, "").Replace(vbCrLf, vbLf).Split(ChrW(10))
        Dim open As New Stack(Of Integer)
        Dim problems As New List(Of String)
        For i = 0 To lines.Length - 1
            For Each c In lines(i)
                If c = "("c Then
                    open.Push(i)
                ElseIf c = ")"c Then
                    If open.Count = 0 Then problems.Add($"Unmatched ')' at line {i + 1}: {original(i).Trim()}") Else open.Pop()
                End If
            Next
        Next
        For Each lineIndex In open.Reverse()
            problems.Add($"Unclosed '(' at line {lineIndex + 1}: {original(lineIndex).Trim()}")
        Next
        Return String.Join(Environment.NewLine, problems)
    End Function

    ''' <summary>Blanks string literals, quoted identifiers and comments (keeping line breaks and lengths) so keyword checks see only SQL.</summary>
    Private Shared Function StripLiteralsAndComments(sql As String) As String
        Dim text = If(sql, "")
        ' Doubled quotes count as escapes inside '...' and "...". Literals and identifiers become
        ' '', so "SELECT 'DROP'" is checked as "SELECT ''".
        Return Regex.Replace(text, "'(?:[^']|'')*'|""(?:[^""]|"""")*""|\[[^\]]*\]|--[^\n]*|/\*[\s\S]*?\*/",
                             Function(m) If(m.Value.StartsWith("'") OrElse m.Value.StartsWith("""") OrElse m.Value.StartsWith("["), "''", Regex.Replace(m.Value, "[^\n]", " ")))
    End Function

    Private Shared Function SplitStatements(cleanSql As String) As List(Of String)
        ' This runs on stripped text, so a semicolon inside a literal or comment no longer splits
        ' a statement.
        Return cleanSql.Split(";"c).Select(Function(s) s.Trim()).Where(Function(s) s <> "").ToList()
    End Function
End Class
