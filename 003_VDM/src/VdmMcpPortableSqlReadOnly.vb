' Decides whether a SQL string may run as a read, and throws through Reject for anything it cannot
' positively accept. Validate first turns the text into a flat token list with Tokenize. It then
' lets IsProcedureCall accept a single named procedure call whose arguments are literals. Anything
' else must be one SELECT or WITH query, scanned token by token for blocked words, batches,
' unbalanced parentheses and risky function calls. Option Compare Text makes the plain = and <>
' string comparisons here case-insensitive, including the provider-name matches.
Option Compare Text

Imports System.Text

''' <summary>Fail-closed read-only SQL gate.</summary>
Friend NotInheritable Class VdmMcpPortableSqlReadOnly

    ''' <summary>
    ''' One lexical unit from Tokenize. Kind is "w" for a bare word or number, "p" for one
    ''' punctuation character, "s" for a single-quoted literal or bound parameter, and "q" for a
    ''' double-quoted or backtick identifier.
    ''' </summary>
    Private NotInheritable Class SqlToken
        Friend Kind As Char
        ''' <summary>
        ''' For "s" and "q" tokens this holds the text between the quotes with doubled quotes
        ''' collapsed, so 'it''s' becomes it's; every bound parameter shares the text "bound
        ''' parameter".
        ''' </summary>
        Friend Value As String
    End Class

    ''' <summary>
    ''' Bare words that make a read query fail wherever they appear, and that may not be the first
    ''' part of a procedure name; quoted identifiers with the same text are not checked against this
    ''' set.
    ''' </summary>
    Private Shared ReadOnly blocked As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "INSERT", "UPDATE", "DELETE", "MERGE", "UPSERT", "CREATE", "ALTER", "DROP", "TRUNCATE", "GRANT",
        "REVOKE", "DENY", "EXEC", "EXECUTE", "CALL", "DO", "SET", "USE", "KILL", "INTO", "OUTFILE",
        "DUMPFILE", "ATTACH", "DETACH", "VACUUM", "PRAGMA", "ANALYZE", "REINDEX", "LOAD", "COPY",
        "UNLOAD", "EXPORT", "IMPORT", "BACKUP", "RESTORE", "COMMIT", "ROLLBACK", "SAVEPOINT", "RELEASE",
        "START", "BEGIN", "DECLARE", "OPEN", "FETCH", "CLOSE", "PREPARE", "DEALLOCATE", "PRINT", "RAISERROR",
        "SIGNAL", "RESIGNAL", "HANDLER", "RETURN", "NEXT", "NEXTVAL", "FUNCTION", "PROCEDURE", "TRIGGER",
        "LOCK", "GO", "DBCC", "SHUTDOWN", "CHECKPOINT", "RECONFIGURE", "WRITETEXT", "UPDATETEXT", "SETUSER",
        "REVERT", "WAITFOR", "RECEIVE", "CONVERSATION", "DUMP"
    }
    Private Shared ReadOnly procedureVerbs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"CALL", "EXEC", "EXECUTE"}
    ''' <summary>
    ''' Matched against every part of a procedure name after trimming quote characters, so EXECUTE
    ''' IMMEDIATE 'x' fails because IMMEDIATE is read as the name.
    ''' </summary>
    Friend Shared ReadOnly DynamicSqlProcedures As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "sp_executesql", "sp_execute", "sp_prepexec", "sp_prepare",
        "IMMEDIATE"
    }
    ''' <summary>
    ''' Besides all-digit numbers, these are the only bare words accepted as procedure arguments; N
    ''' lets an N'...' literal through as a word followed by a string.
    ''' </summary>
    Private Shared ReadOnly argumentWords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"NULL", "TRUE", "FALSE", "DEFAULT", "DATE", "TIME", "TIMESTAMP", "N"}
    ''' <summary>
    ''' A name here fails when a word matching it stands directly before an opening parenthesis, so
    ''' SELECT pg_sleep(1) fails while a bare column named pg_sleep passes.
    ''' </summary>
    Friend Shared ReadOnly SideEffectFunctions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SETVAL", "SET_CONFIG", "PG_TERMINATE_BACKEND", "PG_CANCEL_BACKEND",
        "PG_RELOAD_CONF", "PG_ROTATE_LOGFILE", "PG_SLEEP", "PG_SLEEP_FOR", "PG_SLEEP_UNTIL",
        "PG_ADVISORY_LOCK", "PG_ADVISORY_XACT_LOCK", "PG_ADVISORY_LOCK_SHARED", "PG_TRY_ADVISORY_LOCK",
        "PG_TRY_ADVISORY_XACT_LOCK", "PG_ADVISORY_UNLOCK", "PG_ADVISORY_UNLOCK_ALL",
        "LO_IMPORT", "LO_EXPORT", "LO_UNLINK", "LO_CREATE", "LO_CREAT", "LO_FROM_BYTEA", "LO_PUT",
        "DBLINK", "DBLINK_EXEC", "DBLINK_CONNECT", "DBLINK_SEND_QUERY", "PG_READ_FILE",
        "PG_READ_BINARY_FILE", "PG_LS_DIR", "PG_FILE_WRITE", "PG_FILE_UNLINK", "PG_FILE_RENAME",
        "PG_CREATE_RESTORE_POINT", "PG_SWITCH_WAL", "PG_STAT_RESET",
        "SLEEP", "BENCHMARK", "GET_LOCK", "RELEASE_LOCK", "RELEASE_ALL_LOCKS", "LOAD_FILE",
        "SYS_EXEC", "SYS_EVAL", "LOAD_EXTENSION", "WRITEFILE", "READFILE", "EDIT", "$ZF",
        "OPENQUERY", "OPENROWSET", "OPENDATASOURCE"
    }

    Friend Shared Sub Validate(sql As String, provider As String)
        Dim ignored As Boolean
        Validate(sql, provider, ignored)
    End Sub

    ''' <summary>
    ''' Returns normally only when the SQL is accepted. executesProcedure is True only for an
    ''' accepted procedure call, which skips the read-query checks below.
    ''' </summary>
    Friend Shared Sub Validate(sql As String, provider As String, ByRef executesProcedure As Boolean)
        executesProcedure = False
        Dim isAce = provider = VdmMcpAceConnection.ProviderType
        Dim isRevq = provider = VdmMcpRevqConnection.ProviderType
        ' Both report-service providers get stricter rules: no "${", no @ or : parameters, no "$"
        ' inside words and no FOR keyword.
        Dim reportService = isAce OrElse isRevq
        Dim tokens = Tokenize(sql, provider, reportService)
        ' IsProcedureCall returns False when the text does not start as a call, accepts it fully,
        ' or throws, so a partly valid call never falls through to the read checks.
        If IsProcedureCall(tokens) Then
            executesProcedure = True
            Return
        End If
        ' The first token must be the bare word SELECT or WITH, so empty or comment-only input and
        ' a leading parenthesis fail. ToUpperInvariant is needed because Contains on the array
        ' compares ordinally.
        If tokens.Count = 0 OrElse tokens(0).Kind <> "w"c OrElse New String() {"SELECT", "WITH"}.Contains(tokens(0).Value.ToUpperInvariant()) = False Then Reject()
        Dim groupDepth = 0
        Dim readQuery = False
        Dim readSetOperation = False
        For i = 0 To tokens.Count - 1
            Dim token = tokens(i)
            ' Checked for every token kind, so a quoted "nextval" after a dot fails even though
            ' the blocked-word test below covers bare words only.
            If token.Value.Equals("NEXTVAL", StringComparison.OrdinalIgnoreCase) AndAlso i > 0 AndAlso tokens(i - 1).Value = "." Then Reject()
            If token.Kind = "w"c Then
                If blocked.Contains(token.Value) OrElse (reportService AndAlso token.Value.Equals("FOR", StringComparison.OrdinalIgnoreCase)) Then Reject()
                ' REPLACE passes only as a function call such as REPLACE(a, 'x', 'y'); a bare
                ' REPLACE, including one that ends the query, fails.
                If token.Value.Equals("REPLACE", StringComparison.OrdinalIgnoreCase) AndAlso (i + 1 >= tokens.Count OrElse tokens(i + 1).Value <> "(") Then Reject()
                If groupDepth = 0 Then
                    If token.Value.Equals("SELECT", StringComparison.OrdinalIgnoreCase) Then
                        ' For SELECT 1 UNION SELECT 2, the second SELECT finds readSetOperation
                        ' set, passes, and clears it; for SELECT 1 SELECT 2 it finds the flag
                        ' clear and rejects the batch.
                        If readQuery AndAlso Not readSetOperation Then Reject()
                        readQuery = True
                        readSetOperation = False
                    ElseIf New String() {"UNION", "INTERSECT", "EXCEPT"}.Contains(token.Value.ToUpperInvariant()) Then
                        readSetOperation = True
                    End If
                End If
            ElseIf token.Kind = "p"c Then
                ' A semicolon is allowed only as the very last token, so SELECT 1; passes and
                ' SELECT 1; SELECT 2 fails.
                If token.Value = ";" AndAlso i <> tokens.Count - 1 Then Reject()
                If token.Value = "(" Then
                    If isRevq AndAlso i > 0 AndAlso tokens(i - 1).Kind = "w"c AndAlso tokens(i - 1).Value.Equals("WITH", StringComparison.OrdinalIgnoreCase) Then Reject()
                    groupDepth += 1
                    ' A parenthesis after a word or quoted identifier is treated as a call unless
                    ' it opens a CTE column list. Quoted callees, schema-qualified ones such as
                    ' dbo.f(1) and side-effect names fail, while COUNT(*) or IN (1, 2) pass.
                    If i > 0 AndAlso (tokens(i - 1).Kind = "w"c OrElse tokens(i - 1).Kind = "q"c) Then
                        Dim callee = tokens(i - 1)
                        If Not IsCteColumnList(tokens, i, groupDepth) AndAlso
                                (callee.Kind = "q"c OrElse
                                 (i > 1 AndAlso tokens(i - 2).Value = ".") OrElse
                                 SideEffectFunctions.Contains(callee.Value)) Then Reject()
                    End If
                ElseIf token.Value = ")" Then
                    groupDepth -= 1
                    If groupDepth < 0 Then Reject()
                End If
            End If
        Next
        ' A WITH whose CTEs are never followed by a top-level SELECT fails here, as does a query
        ' left with an open parenthesis.
        If Not readQuery OrElse groupDepth <> 0 Then Reject()
    End Sub

    ''' <summary>
    ''' Accepts CALL, EXEC or EXECUTE, optionally wrapped in braces, then a name and a plain
    ''' argument list. Trace for {CALL p(1, 'a')}; : the verb and the name p are consumed, the
    ''' trailing semicolon and then the closing brace are trimmed, and the remaining ( 1 , 'a' ) all
    ''' pass.
    ''' </summary>
    Private Shared Function IsProcedureCall(tokens As List(Of SqlToken)) As Boolean
        Dim index = 0
        Dim escaped = tokens.Count > 0 AndAlso tokens(0).Kind = "p"c AndAlso tokens(0).Value = "{"
        If escaped Then index = 1
        If index >= tokens.Count OrElse tokens(index).Kind <> "w"c OrElse Not procedureVerbs.Contains(tokens(index).Value) Then Return False
        index += 1
        Dim nameParts = 0
        Do
            ' Parts after the first may be blocked words, so s.update passes while a first part
            ' update fails.
            If index >= tokens.Count OrElse Not IsNamePart(tokens(index), nameParts > 0) Then Reject()
            If DynamicSqlProcedures.Contains(tokens(index).Value.Trim(""""c, "["c, "]"c, "`"c)) Then Reject()
            nameParts += 1
            index += 1
            ' The counter rises before this test, so a.b.c passes and a fourth part fails.
            If nameParts > 3 Then Reject()
            If index < tokens.Count AndAlso tokens(index).Kind = "p"c AndAlso tokens(index).Value = "." Then
                index += 1
            Else
                Exit Do
            End If
        Loop
        Dim finish = tokens.Count
        ' The semicolon is trimmed before the brace, so {CALL p}; passes, while {CALL p;} leaves
        ' the semicolon among the arguments and fails.
        If finish > index AndAlso tokens(finish - 1).Kind = "p"c AndAlso tokens(finish - 1).Value = ";" Then finish -= 1
        If escaped Then
            If finish <= index OrElse tokens(finish - 1).Kind <> "p"c OrElse tokens(finish - 1).Value <> "}" Then Reject()
            finish -= 1
        End If
        Dim parentheses = 0
        Dim usedParentheses = False
        For i = index To finish - 1
            Dim token = tokens(i)
            Select Case token.Kind
                Case "s"c
                Case "p"c
                    Select Case token.Value
                        Case "("
                            ' Only one parenthesized list is allowed, and only directly after the
                            ' name, and its close must be the last argument token; so p(1)(2) and
                            ' p 1 (2) both fail.
                            If parentheses <> 0 OrElse usedParentheses OrElse i <> index Then Reject()
                            parentheses = 1
                            usedParentheses = True
                        Case ")"
                            If parentheses <> 1 OrElse i <> finish - 1 Then Reject()
                            parentheses = 0
                        ' Commas, signs, placeholders and dots pass, letting -1.5 through as sign,
                        ' digits, dot, digits.
                        Case ",", "-", "+", "?", "."
                        Case Else
                            Reject()
                    End Select
                Case "w"c
                    ' Bare words pass only when they are all digits or are in argumentWords, so a
                    ' column or function name used as an argument fails.
                    If Not token.Value.All(AddressOf Char.IsDigit) AndAlso Not argumentWords.Contains(token.Value) Then Reject()
                Case Else
                    Reject()
            End Select
        Next
        If parentheses <> 0 Then Reject()
        Return True
    End Function

    ''' <summary>
    ''' Quoted parts must be non-empty and free of control characters. Bare parts must not be all
    ''' digits, and the first part must not be a blocked word.
    ''' </summary>
    Private Shared Function IsNamePart(token As SqlToken, qualified As Boolean) As Boolean
        If token.Kind = "q"c Then Return token.Value.Length > 0 AndAlso Not token.Value.Any(Function(character) Char.IsControl(character))
        Return token.Kind = "w"c AndAlso (qualified OrElse Not blocked.Contains(token.Value)) AndAlso Not token.Value.All(AddressOf Char.IsDigit)
    End Function

    ''' <summary>
    ''' Recognizes WITH name (col, ...) AS ( so that the parenthesis after a CTE name, even a quoted
    ''' one, is not taken as a function call. It needs depth 1, a query starting with WITH, and
    ''' WITH, RECURSIVE or a comma two tokens back. It then skips words, quoted names and commas,
    ''' and requires ), AS and ( in order.
    ''' </summary>
    Private Shared Function IsCteColumnList(tokens As List(Of SqlToken), opening As Integer, depth As Integer) As Boolean
        If depth <> 1 OrElse Not tokens(0).Value.Equals("WITH", StringComparison.OrdinalIgnoreCase) OrElse
                opening < 2 OrElse
                Not New String() {"WITH", "RECURSIVE", ","}.Contains(tokens(opening - 2).Value.ToUpperInvariant()) Then Return False
        Dim index = opening + 1
        While index < tokens.Count AndAlso (tokens(index).Kind = "w"c OrElse tokens(index).Kind = "q"c OrElse tokens(index).Value = ",")
            index += 1
        End While
        Return index + 2 < tokens.Count AndAlso
               tokens(index).Value = ")" AndAlso tokens(index + 1).Value.Equals("AS", StringComparison.OrdinalIgnoreCase) AndAlso
               tokens(index + 2).Value = "("
    End Function

    Private Shared Function Tokenize(sql As String, provider As String, reportService As Boolean) As List(Of SqlToken)
        Dim tokens As New List(Of SqlToken)()
        If reportService AndAlso sql.Contains("${", StringComparison.Ordinal) Then Reject()
        Dim i = 0
        While i < sql.Length
            Dim current = sql(i)
            If Char.IsWhiteSpace(current) Then
                i += 1
            ElseIf current = "-"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "-"c Then
                ' A -- comment must be followed by whitespace or end the text; --x is rejected
                ' rather than skipped.
                If i + 2 < sql.Length AndAlso Not Char.IsWhiteSpace(sql(i + 2)) Then Reject()
                i += 2
                While i < sql.Length AndAlso sql(i) <> ChrW(10) AndAlso sql(i) <> ChrW(13)
                    i += 1
                End While
            ElseIf current = "/"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "*"c Then
                i += 2
                If i < sql.Length Then
                    ' Comments opening with ! or M! are rejected rather than skipped, since
                    ' MySQL-family servers can execute such comment text.
                    If sql(i) = "!"c OrElse ((sql(i) = "M"c OrElse sql(i) = "m"c) AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "!"c) Then Reject()
                End If
                Dim closed = False
                While i + 1 < sql.Length
                    ' A second opener inside a comment fails, as does a comment left unclosed.
                    If sql(i) = "/"c AndAlso sql(i + 1) = "*"c Then Reject()
                    If sql(i) = "*"c AndAlso sql(i + 1) = "/"c Then
                        closed = True
                        i += 2
                        Exit While
                    End If
                    i += 1
                End While
                If Not closed Then Reject()
            ElseIf current = "'"c OrElse current = """"c OrElse current = "`"c Then
                ' A quote directly after a bare Q or NQ word fails, so forms like q'[...]' never
                ' reach the literal reader.
                If tokens.Count > 0 AndAlso tokens(tokens.Count - 1).Kind = "w"c AndAlso
                    New String() {"Q", "NQ"}.Contains(tokens(tokens.Count - 1).Value.ToUpperInvariant()) Then Reject()
                ' Backticks are accepted only for the MySQL connection provider name.
                If current = "`"c AndAlso provider <> "MySql.Data.MySqlClient.MySqlConnection" Then Reject()
                Dim quote = current
                Dim value As New StringBuilder()
                Dim closed = False
                i += 1
                While i < sql.Length
                    current = sql(i)
                    i += 1
                    ' Any backslash inside quotes fails; only a doubled quote counts as an escape,
                    ' so 'a''b' yields a'b.
                    If current = "\"c Then Reject()
                    If current = quote Then
                        If i < sql.Length AndAlso sql(i) = quote Then
                            value.Append(quote)
                            i += 1
                        Else
                            closed = True
                            Exit While
                        End If
                    Else
                        value.Append(current)
                    End If
                End While
                If Not closed Then Reject()
                tokens.Add(New SqlToken() With {.Kind = If(quote = "'"c, "s"c, "q"c), .Value = value.ToString()})
            ElseIf current = "@"c OrElse current = ":"c Then
                If reportService Then Reject()
                Dim start = i
                i += 1
                While i < sql.Length AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c)
                    i += 1
                End While
                Dim parameter = sql.Substring(start + 1, i - start - 1)
                ' A parameter must be named vdm_mcp_ followed by one or more digits. @vdm_mcp_3
                ' passes, while @x, @vdm_mcp_ and @@version fail; a :: cast also fails because it
                ' reads an empty name.
                If Not parameter.StartsWith("vdm_mcp_", StringComparison.Ordinal) OrElse parameter.Length <= 8 OrElse Not parameter.Substring(8).All(AddressOf Char.IsDigit) Then Reject()
                tokens.Add(New SqlToken() With {.Kind = "s"c, .Value = "bound parameter"})
            ElseIf Char.IsLetterOrDigit(current) OrElse current = "_"c OrElse current = "$"c OrElse current = "%"c Then
                Dim start = i
                i += 1
                While i < sql.Length AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c OrElse sql(i) = "$"c)
                    i += 1
                End While
                Dim word = sql.Substring(start, i - start)
                If reportService AndAlso word.Contains("$"c) Then Reject()
                ' A word opening with "$" and holding another "$" may open a dollar-quoted literal.
                If word(0) = "$"c AndAlso word.IndexOf("$"c, 1) > 0 Then Reject()
                tokens.Add(New SqlToken() With {.Kind = "w"c, .Value = word})
            Else
                ' Any other character outside this punctuation set, such as [ or #, fails.
                If "+-*/=<>!|&^~.,(){}?;".IndexOf(current) < 0 Then Reject()
                tokens.Add(New SqlToken() With {.Kind = "p"c, .Value = current.ToString()})
                i += 1
            End If
        End While
        Return tokens
    End Function

    ''' <summary>
    ''' Always throws, so callers write Then Reject() and nothing after it runs. Every rejection
    ''' gives the same message.
    ''' </summary>
    Private Shared Sub Reject()
        Throw New ModelContextProtocol.McpException("Supply one SELECT/CTE read, or one named stored-procedure CALL/EXEC whose arguments are literals or typed parameters. Built-in read functions are allowed. Direct writes, batches, SELECT INTO, sequence updates, schema-qualified or quoted function calls, side-effecting functions (such as locks, sleeps, file access or session changes) and ambiguous syntax are blocked. Use typed parameters for values; the saved access setting has not been changed.")
    End Sub

End Class
