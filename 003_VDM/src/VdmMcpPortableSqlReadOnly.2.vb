' Checks that a SQL text is a single read-only SELECT or WITH query, and throws the same
' McpException through Reject on anything outside a narrow accepted grammar. Tokenize splits the
' text into words ("w"), punctuation ("p"), string literals and bound parameters ("s") and quoted
' identifiers ("q"), and refuses comment, quoting and parameter forms it cannot classify. Validate
' then walks the tokens once, tracking parenthesis depth and the order of top-level SELECTs and
' set operators. It checks every word before "(" against the structural and function sets, with
' IsCteColumnList exempting CTE column lists. Option Compare Text makes the plain = and <> string
' comparisons below case-insensitive.
Option Compare Text

Imports System.Text
Imports ModelContextProtocol

''' <summary>Portable conservative read-only lexical validator for SQL text.</summary>
Friend NotInheritable Class VdmMcpPortableSqlReadOnly
    ''' <summary>
    ''' Kind is 'w', 'p', 's' or 'q' as set by Tokenize; Value holds the word, the punctuation
    ''' character, literal text with doubled quotes collapsed, or a fixed marker for parameters.
    ''' </summary>
    Private NotInheritable Class SqlToken
        Friend Kind As Char, Value As String
    End Class
    ' Control/state words are never function calls.  Another word immediately
    ' before '(' must be a registered value-returning expression function, so
    ' even an unknown provider-owned procedure like vdm.anything() is rejected.
    Private Shared ReadOnly blocked As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"INSERT", "UPDATE",
        "DELETE", "MERGE", "UPSERT", "CREATE", "ALTER", "DROP", "TRUNCATE", "GRANT", "REVOKE", "DENY", "EXEC", "EXECUTE",
        "CALL", "DO", "SET", "USE", "KILL", "INTO", "OUTFILE", "DUMPFILE", "ATTACH", "DETACH", "VACUUM", "PRAGMA",
        "ANALYZE", "REINDEX", "LOAD", "COPY", "UNLOAD", "EXPORT", "IMPORT", "BACKUP", "RESTORE", "COMMIT", "ROLLBACK",
        "SAVEPOINT", "RELEASE", "START", "BEGIN", "DECLARE", "OPEN", "FETCH", "CLOSE", "PREPARE", "DEALLOCATE", "PRINT",
        "RAISERROR", "SIGNAL", "RESIGNAL", "HANDLER", "RETURN", "NEXT", "NEXTVAL", "FUNCTION", "PROCEDURE", "TRIGGER",
        "LOCK", "GO", "DBCC", "SHUTDOWN", "CHECKPOINT", "RECONFIGURE", "WRITETEXT", "UPDATETEXT", "SETUSER", "REVERT",
        "WAITFOR", "RECEIVE", "CONVERSATION", "DUMP"}
    ''' <summary>
    ''' Names that Validate accepts as a call right before "(", filled once by the shared
    ''' constructor.
    ''' </summary>
    Private Shared ReadOnly pureFunctions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Keywords that may precede "(" without being a call, such as IN (, OVER ( or AS ( in a CTE.
    ''' </summary>
    Private Shared ReadOnly structural As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Shared Sub New()
        For Each f In ("ABS,ACOS,ASIN,ATAN,ATAN2,AVG,CEIL,CEILING,CHAR,CHARACTER,COALESCE,CONCAT,CONCAT_WS,CONVERT,COS,COUNT,CAST,DATE,DATETIME,DATEADD,DATEDIFF,DATEPART,DATENAME,DAY,DAYOFMONTH,DAYOFWEEK,DAYOFYEAR,DECIMAL,DECODE,DOUBLE,EXP,EXTRACT,FLOOR,FORMAT,GETDATE,GETUTCDATE,HEX,IFNULL,IIF,INSTR,INT,INTEGER,JULIANDAY,LEFT,LEN,LENGTH,LN,LOG,LOG10,LOWER,LPAD,LTRIM,MAX,MIN,MOD,MONTH,NCHAR,NTILE,NULLIF,NUMERIC,NVARCHAR,NVL,NVL2,POWER,RANK,DENSE_RANK,ROW_NUMBER,LAG,LEAD,ROUND,REPLACE,RIGHT,RPAD,RTRIM,SIGN,SIN,SQRT,STRFTIME,STRING,SUBSTR,SUBSTRING,SUM,TAN,TIME,TIMESTAMP,TO_CHAR,TO_DATE,TO_NUMBER,TRIM,TRUNC,UNICODE,UPPER,VARCHAR,YEAR,%EXACT,%SQLUPPER,%SQLLOWER,%SQLSTRING,$PIECE,$LENGTH,$EXTRACT,$LISTGET,$LISTLENGTH".Split(","c)) : pureFunctions.Add(f) : Next
        For Each s In "AS,IN,EXISTS,OVER,PARTITION,BY,VALUES,ON,USING,WITH,SELECT,FROM,JOIN,WHERE,AND,OR,NOT,WHEN,THEN,ELSE,CASE,HAVING,GROUP,ORDER,FILTER,WITHIN,TOP".Split(","c) : structural.Add(s) : Next
    End Sub

    Friend Shared Sub Validate(ByVal sql As String, ByVal provider As String)
        Dim t = Tokenize(sql, provider)

        ' An empty or comment-only text produces no tokens and is rejected here, as is any text
        ' not starting with the word SELECT or WITH.
        If t.Count = 0 OrElse t(0).Kind <> "w"c OrElse Not {"SELECT", "WITH"}.Contains(t(0).Value.ToUpperInvariant()) Then Reject()
        ' setOperandNeeded stays true from a top-level UNION, INTERSECT or EXCEPT until the next
        ' top-level SELECT.
        Dim depth = 0, hasSelect = False, setOperandNeeded = False
        For i = 0 To t.Count - 1
            Dim x = t(i)
            If x.Value.Equals("NEXTVAL", StringComparison.OrdinalIgnoreCase) AndAlso i > 0 AndAlso t(i - 1).Value = "." Then Reject()
            ' REPLACE is allowed only as the string function; the REPLACE
            ' statement is rejected, as is every other banned word.
            If x.Kind = "w"c AndAlso blocked.Contains(x.Value) Then Reject()
            ' REPLACE passes only when the very next token is "(", so REPLACE(name, 'a', 'b') is
            ' accepted but REPLACE at the end or before INTO is not.
            If x.Kind = "w"c AndAlso x.Value.Equals("REPLACE", StringComparison.OrdinalIgnoreCase) AndAlso (i + 1 >= t.Count OrElse t(i + 1).Value <> "(") Then Reject()
            If x.Kind = "w"c AndAlso depth = 0 Then
                If x.Value.Equals("SELECT", StringComparison.OrdinalIgnoreCase) Then
                    ' A second top-level SELECT with no set operator between, as in SELECT 1
                    ' SELECT 2, counts as a batch; SELECT 1 UNION SELECT 2 passes because UNION
                    ' set the flag. SELECTs inside parentheses are not counted.
                    If hasSelect AndAlso Not setOperandNeeded Then Reject()
                    hasSelect = True : setOperandNeeded = False
                ElseIf {"UNION", "INTERSECT", "EXCEPT"}.Contains(x.Value.ToUpperInvariant()) Then
                    setOperandNeeded = True
                End If
            End If
            If x.Kind = "p"c Then
                ' A semicolon is accepted only as the last token, so SELECT 1; passes and SELECT
                ' 1; SELECT 2 does not.
                If x.Value = ";"c AndAlso i <> t.Count - 1 Then Reject()
                If x.Value = "("c Then
                    depth += 1
                    If i > 0 AndAlso (t(i - 1).Kind = "w"c OrElse t(i - 1).Kind = "q"c) Then
                        Dim fn = t(i - 1)
                        ' The call is rejected when its name is a quoted identifier, when it is
                        ' qualified by a preceding ".", as in dbo.f(, or when it is neither
                        ' structural nor a listed function, so COUNT( passes and foo( fails.
                        If Not IsCteColumnList(t, i, depth) AndAlso (fn.Kind = "q"c OrElse (i > 1 AndAlso t(i - 2).Value = ".") OrElse (Not structural.Contains(fn.Value) AndAlso Not pureFunctions.Contains(fn.Value))) Then Reject()
                    End If
                ElseIf x.Value = ")"c Then
                    ' A closing parenthesis with no opener drives depth below zero and fails at
                    ' once.
                    depth -= 1 : If depth < 0 Then Reject()
                End If
            End If
        Next
        ' Unbalanced text such as SELECT (1 ends with depth 1 and is rejected.
        If Not hasSelect OrElse depth <> 0 Then Reject()
    End Sub

    ''' <summary>
    ''' True when the "(" at opening follows a CTE name introduced by WITH, RECURSIVE or a comma,
    ''' sits at depth 1, holds only names and commas, and is closed by ") AS (". For WITH c(a, b) AS
    ''' (SELECT ...), opening is 2, tokens(0) is WITH, and the scan stops at ")" followed by AS and
    ''' "(".
    ''' </summary>
    Private Shared Function IsCteColumnList(ByVal tokens As List(Of SqlToken), ByVal opening As Integer, ByVal depth As Integer) As Boolean
        If depth <> 1 OrElse Not tokens(0).Value.Equals("WITH", StringComparison.OrdinalIgnoreCase) OrElse opening < 2 OrElse Not {"WITH", "RECURSIVE", ","}.Contains(tokens(opening - 2).Value.ToUpperInvariant()) Then Return False
        Dim index = opening + 1
        While index < tokens.Count AndAlso (tokens(index).Kind = "w"c OrElse tokens(index).Kind = "q"c OrElse tokens(index).Value = ",")
            index += 1
        End While
        ' index + 2 must be in range so that all three lookahead tokens exist.
        Return index + 2 < tokens.Count AndAlso tokens(index).Value = ")"c AndAlso tokens(index + 1).Value.Equals("AS", StringComparison.OrdinalIgnoreCase) AndAlso tokens(index + 2).Value = "("c
    End Function

    Private Shared Function Tokenize(ByVal sql As String, ByVal provider As String) As List(Of SqlToken)
        Dim r As New List(Of SqlToken), i = 0
        While i < sql.Length
            Dim c = sql(i)
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "-"c Then
                ' A line comment opener must be followed by whitespace or the end
                ' of the text; dialect forms such as --& or --{} are rejected.
                If i + 2 < sql.Length AndAlso Not Char.IsWhiteSpace(sql(i + 2)) Then Reject()
                i += 2
                ' The comment runs up to the next CR or LF, which is left for the whitespace
                ' branch.
                While i < sql.Length AndAlso sql(i) <> ChrW(10) AndAlso sql(i) <> ChrW(13) : i += 1 : End While
            ElseIf c = "/"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "*"c Then
                Dim j = i + 2
                If j < sql.Length AndAlso (sql(j) = "!"c OrElse ((sql(j) = "M"c OrElse sql(j) = "m"c) AndAlso j + 1 < sql.Length AndAlso sql(j + 1) = "!"c)) Then Reject()
                Dim closed = False
                While j + 1 < sql.Length
                    If sql(j) = "/"c AndAlso sql(j + 1) = "*"c Then Reject()
                    If sql(j) = "*"c AndAlso sql(j + 1) = "/"c Then
                        closed = True : i = j + 2 : Exit While
                    End If
                    j += 1
                End While
                If Not closed Then Reject()
            ElseIf c = "'"c OrElse c = """"c OrElse c = "`"c Then
                ' A quote directly after the word Q or NQ is refused, because in some dialects
                ' that prefix changes how the literal is delimited.
                If r.Count > 0 AndAlso r(r.Count - 1).Kind = "w"c AndAlso {"Q", "NQ"}.Contains(r(r.Count - 1).Value.ToUpperInvariant()) Then Reject()
                If c = "`"c AndAlso provider <> "MySql.Data.MySqlClient.MySqlConnection" Then Reject() ' backtick is not SQL identifier grammar outside MySQL
                Dim q = c, text As New StringBuilder(), closed = False : i += 1
                While i < sql.Length
                    c = sql(i) : i += 1
                    ' Any backslash inside quotes is rejected, since dialects that treat it as an
                    ' escape would end the literal elsewhere.
                    If c = "\"c Then Reject()
                    If c = q Then
                        ' A doubled quote character is an escaped quote: 'it''s' yields it's and
                        ' the scan continues.
                        If i < sql.Length AndAlso sql(i) = q Then
                            text.Append(q) : i += 1
                        Else
                            closed = True : Exit While
                        End If
                    Else
                        text.Append(c)
                    End If
                End While
                If Not closed Then Reject()
                ' Single quotes give an 's' literal; double quotes and backticks give 'q'
                ' identifiers, which Validate refuses as call names.
                r.Add(New SqlToken With {.Kind = If(q = "'"c, "s"c, "q"c), .Value = text.ToString()})
            ElseIf c = "@"c OrElse c = ":"c Then
                Dim start = i : i += 1
                While i < sql.Length AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c) : i += 1 : End While
                Dim p = sql.Substring(start + 1, i - start - 1)
                ' The name after @ or : must be vdm_mcp_ followed by one or more digits:
                ' @vdm_mcp_0 passes, while @vdm_mcp_, @x and the empty name in :: fail.
                If Not p.StartsWith("vdm_mcp_", StringComparison.Ordinal) OrElse p.Length <= 8 OrElse Not p.Substring(8).All(AddressOf Char.IsDigit) Then Reject()
                ' Every parameter becomes the same 's' token, so its name is never checked as a
                ' word.
                r.Add(New SqlToken With {.Kind = "s"c, .Value = "bound parameter"})
            ElseIf Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "$"c OrElse c = "%"c Then
                Dim start = i : i += 1
                While i < sql.Length AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c OrElse sql(i) = "$"c) : i += 1 : End While
                ' A word such as $$ or $tag$ opens a dollar-quoted literal in some dialects.
                If c = "$"c AndAlso sql.IndexOf("$"c, start + 1, i - start - 1) >= 0 Then Reject()
                r.Add(New SqlToken With {.Kind = "w"c, .Value = sql.Substring(start, i - start)})
            ElseIf "+-*/=<>!|&^~.,(){}?;".IndexOf(c) >= 0 Then
                r.Add(New SqlToken With {.Kind = "p"c, .Value = c.ToString()}) : i += 1
            Else
                Reject()
            End If
        End While
        Return r
    End Function

    ''' <summary>
    ''' Always throws, so every If ... Then Reject() ends validation on failure and no caller
    ''' continues past it.
    ''' </summary>
    Private Shared Sub Reject()
        Throw New McpException("Read-only access permits one SELECT/CTE read using supported native scalar expressions. Writes, batches, SELECT INTO, sequence updates, arbitrary function/procedure calls and ambiguous syntax are blocked. Use typed parameters for values; the saved access setting has not been changed.")
    End Sub
End Class
