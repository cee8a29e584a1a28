' Colors a rich-edit document by building a complete list of syntax-highlight tokens and applying
' it through the editor's ISyntaxHighlightService hooks. Both services follow the same path. First
' they find paired occurrences of a marker phrase (and, in the filter variant, of "End Select")
' and color the span from each first to each second occurrence. Next they color whole-word matches
' from a word list, unless a match lies inside a token already added. Last they sort by start,
' drop tokens nested in their predecessor, and fill every uncolored gap with a black background
' token; the comparer supplies the ordering for that sort. Each Execute call rebuilds the token
' list from the current text, so nothing carries over between calls.
Option Compare Text
Imports DevExpress.XtraRichEdit.Services
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraRichEdit.API.Native.Implementation
Imports DevExpress.XtraSpellChecker
Imports DevExpress.Utils
Imports System.Drawing
Imports DevExpress.XtraRichEdit

Namespace PELLANIA
    Public Class CustomSyntaxHighlightService
        Implements ISyntaxHighlightService

        ''' <summary>
        ''' The document that is searched and receives the highlight; every position used below is a
        ''' character offset into it.
        ''' </summary>
        Private ReadOnly document As Document
        Private background As SyntaxHighlightProperties = New SyntaxHighlightProperties()
        Private symbol As SyntaxHighlightProperties = New SyntaxHighlightProperties()
        Private sql As SyntaxHighlightProperties = New SyntaxHighlightProperties()
        Private comment As SyntaxHighlightProperties = New SyntaxHighlightProperties()
        ''' <summary>
        ''' Searched in order with one whole-document FindAll per entry on every Execute, so a
        ''' longer list costs more on each pass.
        ''' </summary>
        Public keywords() As String
        ''' <summary>
        ''' A non-empty word replaces the whole default list, so only that word, plus the marker
        ''' sections, is highlighted.
        ''' </summary>
        Public Sub New(document As Document, Optional word As String = "")
            ' The first entry equals the default marker phrase. When that phrase is the one
            ' searched, occurrences inside a marker section are skipped as already covered, while
            ' an unpaired one gets the keyword color.
            keywords = {"Các trường thông tin", "SELECT", "FROM", "WHERE", "AND", "NOT", "IN", "VALUES",
                 "CREATE", "TABLE", "NVARCHAR2", "VARCHAR2", "NUMBER", "DATE", "TIMESTAMP", "DEFAULT", "ALTER", "ADD",
                 "CONSTRAINT", "PRIMARY", "KEY", "UNSIGNED", "NULL", "INTEGER", "AUTO_INCREMENT", "DOUBLE", "INDEX",
                 "INSERT", "INTO", "UPDATE", "SET", "OUTPUT", "OUT", "IS", "AS", "OPEN", "DECLARE", "SEGMENT",
                 "FETCH", "BULK", "COLLECT", "ROWTYPE", "TYPE", "CURSOR", "OF", "LIKE", "RETURN",
                 "BEGIN", "END", "CLOSE", "EXCEPTION", "WHEN", "OTHERS", "THEN", "ELSIF", "EXIT", "DBMS_OUTPUT",
                 "PUT_LINE", "COMMIT", "RAISE", "ROLLBACK", "LIMIT", "TRUE", "FALSE", "LOOP", "REPLACE", "FUNCTION", "INSTR",
                 "PROCEDURE", "RECORD", "PACKAGE", "BODY", "EXECUTE", "IMMEDIATE", "COUNT", "ROWCOUNT", "NOTFOUND",
                 "FOUND", "IF", "NO_DATA_FOUND", "TOO_MANY_ROWS", "CONSTANT", "DENSE_RANK", "DEREF", "OVER", "PARTITION",
                 "MAX", "MIN", "ORDER", "BY", "DESC", "ASC", "LIMIT", "TRIGGER"
            }
            Me.document = document
            background.ForeColor = Color.Black
            symbol.ForeColor = Color.Blue
            sql.ForeColor = Color.Red
            If word <> "" Then keywords = {word}
        End Sub
        ''' <summary>
        ''' Builds the ordered, gap-free token list; an exception anywhere in the search or sort
        ''' steps yields an empty list instead.
        ''' </summary>
        Private Function GetSyntaxHighlightTokens() As List(Of SyntaxHighlightToken)
            Try
                Dim tokens As List(Of SyntaxHighlightToken) = New List(Of SyntaxHighlightToken)()
                Dim items() As DocumentRange = Nothing
                Dim strSearch As String = "Các trường thông tin"
                ' When Utility.cls.IsAccess is true, a different marker phrase delimits the
                ' sections.
                If Utility.cls.IsAccess Then strSearch = "Các trường dữ liệu"
                items = document.FindAll(strSearch, SearchOptions.None)
                ' Markers pair in order, first with second, third with fourth. With an odd count
                ' the last one gets no partner: for 5 hits CInt(2.5) rounds to 2 pairs; for 3 hits
                ' CInt(1.5) also rounds to 2, and the missing fourth index throws, which the inner
                ' Try swallows.
                For i As Integer = 0 To CInt(items.Length / 2) - 1
                    Try
                        ' A section runs from the first marker up to and including the whole
                        ' second marker. For example, 20-character markers at 10 and 40 give
                        ' start 10 and length 50.
                        tokens.Add(New SyntaxHighlightToken(items(i * 2).Start.ToInt, items(i * 2 + 1).End.ToInt - items(i * 2).Start.ToInt, sql)) 'sql
                    Catch ex As Exception
                    End Try
                Next

                ' Each containment check sees the tokens added by earlier keywords as well as the
                ' sections.
                For i As Integer = 0 To keywords.Length - 1
                    items = document.FindAll(keywords(i), SearchOptions.WholeWord)
                    For j As Integer = 0 To items.Length - 1
                        ' A hit is dropped only when it lies entirely within an existing token;
                        ' one that merely overlaps is still added and left to VerifyTokenList.
                        If Not IsBetweenRanges(items(j), tokens) Then tokens.Add(New SyntaxHighlightToken(items(j).Start.ToInt, items(j).Length, symbol))
                    Next
                Next

                ' Both following steps compare each token only with its neighbour, so they rely on
                ' this start order.
                tokens.Sort(New SyntaxHighlightTokenComparer())
                ' Each call removes at most one token, so the loop repeats until a full pass finds
                ' nothing to remove.
                While VerifyTokenList(tokens)
                End While
                CompletingTokenList(tokens)
                Return tokens
            Catch ex As Exception
                Return New List(Of SyntaxHighlightToken)()
            End Try
        End Function


        ''' <summary>
        ''' Removes the first token that ends before its predecessor ends, meaning it is nested
        ''' strictly inside it, and reports whether it removed one. A token ending exactly where its
        ''' predecessor ends is kept.
        ''' </summary>
        Private Function VerifyTokenList(ByVal tokens As List(Of SyntaxHighlightToken)) As Boolean
            For i As Integer = 0 To tokens.Count - 1
                If (i > 0) Then
                    If (tokens(i).[End] < tokens(i - 1).[End]) Then
                        tokens.RemoveAt(i)
                        Return True
                    End If
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Interleaves background tokens so the list spans offset 0 to the document end: n colored
        ''' tokens become 2n+1 entries, alternating gap and token. For tokens at 5-10 and 20-25 in a
        ''' 40-character document, the gaps are 0-5, 10-20 and 25-40. A token starting at 0 gives a
        ''' zero-length leading gap. An exception stops the filling and leaves the list as far as it
        ''' got.
        ''' </summary>
        Private Sub CompletingTokenList(ByVal tokens As List(Of SyntaxHighlightToken))
            Try
                Dim cntToken As Integer = tokens.Count
                If cntToken = 0 Then
                    tokens.Add(New SyntaxHighlightToken(0, document.Range.[End].ToInt(), background))
                    Return
                End If

                tokens.Insert(0, New SyntaxHighlightToken(0, tokens(0).Start, background))
                For i As Integer = 1 To cntToken - 1
                    ' Before step i the list already holds i gaps, so the previous colored token
                    ' sits at i*2-1 and the next at i*2; the new gap goes between them.
                    tokens.Insert(i * 2, New SyntaxHighlightToken(tokens(i * 2 - 1).[End], tokens(i * 2).Start - tokens(i * 2 - 1).[End], background))
                Next

                ' After the loop the last colored token is at cntToken*2-1, and the final gap runs
                ' from its end to the document end.
                tokens.Add(New SyntaxHighlightToken(tokens(cntToken * 2 - 1).[End], document.Range.[End].ToInt() - tokens(cntToken * 2 - 1).[End], background))
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' True when the range starts at or after a token's start and ends at or before that
        ''' token's end; the first covering token found decides.
        ''' </summary>
        Private Function IsBetweenRanges(ByVal checkRange As DocumentRange, ByVal tokens As List(Of SyntaxHighlightToken)) As Boolean
            For i As Integer = 0 To tokens.Count - 1
                If (checkRange.Start.ToInt() >= tokens(i).Start) AndAlso (Not checkRange.[End].ToInt() > tokens(i).[End]) Then Return True
            Next

            Return False
        End Function

        ''' <summary>
        ''' Does the same work as Execute, since no cached state needs discarding.
        ''' </summary>
        Public Sub ForceExecute() Implements ISyntaxHighlightService.ForceExecute
            Execute()
        End Sub

        ''' <summary>
        ''' Errors raised while applying the tokens are swallowed.
        ''' </summary>
        Public Sub Execute() Implements ISyntaxHighlightService.Execute
            Try
                document.ApplySyntaxHighlight(GetSyntaxHighlightTokens())
            Catch ex As Exception
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Same pipeline as CustomSyntaxHighlightService with different layers: orange spans between
    ''' paired "End Select" occurrences, red marker sections, blue loop words and green reserved
    ''' words.
    ''' </summary>
    Public Class CustomSyntaxHighlightServiceFilter
        Implements ISyntaxHighlightService

        Private ReadOnly document As Document
        Private background As SyntaxHighlightProperties = New SyntaxHighlightProperties()
        Private symbol As SyntaxHighlightProperties = New SyntaxHighlightProperties()
        Private comment As SyntaxHighlightProperties = New SyntaxHighlightProperties()
        Private sql As SyntaxHighlightProperties = New SyntaxHighlightProperties()
        Private colorVariable As SyntaxHighlightProperties = New SyntaxHighlightProperties()
        Dim strGetBalues As String() = {"loop", "end loop"}
        ''' <summary>
        ''' Multi-word entries such as "end if" contain single entries such as "if"; both match, and
        ''' VerifyTokenList later drops the shorter one that shares the same end.
        ''' </summary>
        Dim keyWordReservers As String() = {"var", "sub", "if", "else", "end if", "function", "end sub", "end function",
                                                "select", "then", "do", "end do", "catch", "case", "end select", "with", "end with",
                                                "const", "on error goto", "continue for", "exit for",
                                                "imports", "end try", "while", "end while", "exit while", "class", "end class",
                                                "cls", "return", "charts", "except", "try"}
        Public Sub New(document As Document)
            Me.document = document
            background.ForeColor = Color.Black
            symbol.ForeColor = Color.Blue
            comment.ForeColor = Color.Green
            sql.ForeColor = Color.Red
            colorVariable.ForeColor = Color.Orange
        End Sub
        Private Function GetSyntaxHighlightTokens() As List(Of SyntaxHighlightToken)
            Try
                Dim tokens As List(Of SyntaxHighlightToken) = New List(Of SyntaxHighlightToken)()
                tokens.Sort(New SyntaxHighlightTokenComparer())
                Dim items() As DocumentRange = Nothing
                Dim itemsVariable() As DocumentRange = Nothing
                Dim strSearch As String = "Các trường thông tin"
                If Utility.cls.IsAccess Then strSearch = "Các trường dữ liệu"
                items = document.FindAll(strSearch, SearchOptions.None)
                itemsVariable = document.FindAll("End Select", SearchOptions.None)
                ' Paired the same way as the marker phrase: the first and second occurrence bound
                ' one orange span, the third and fourth the next.
                For i As Integer = 0 To CInt(itemsVariable.Length / 2) - 1
                    Try
                        tokens.Add(New SyntaxHighlightToken(itemsVariable(i * 2).Start.ToInt, itemsVariable(i * 2 + 1).End.ToInt - itemsVariable(i * 2).Start.ToInt, colorVariable)) 'End Select
                    Catch ex As Exception
                    End Try
                Next
                ' Marker sections are added without a containment check. One nested inside an "End
                ' Select" span is removed later by VerifyTokenList.
                For i As Integer = 0 To CInt(items.Length / 2) - 1
                    Try
                        tokens.Add(New SyntaxHighlightToken(items(i * 2).Start.ToInt, items(i * 2 + 1).End.ToInt - items(i * 2).Start.ToInt, sql)) 'sql
                    Catch ex As Exception
                    End Try
                Next

                For i As Integer = 0 To strGetBalues.Length - 1
                    items = document.FindAll(strGetBalues(i), SearchOptions.WholeWord)
                    For j As Integer = 0 To items.Length - 1
                        If Not IsBetweenRanges(items(j), tokens) Then tokens.Add(New SyntaxHighlightToken(items(j).Start.ToInt, items(j).Length, symbol))
                    Next
                Next

                For i As Integer = 0 To keyWordReservers.Length - 1
                    items = document.FindAll(keyWordReservers(i), SearchOptions.WholeWord)
                    For j As Integer = 0 To items.Length - 1
                        ' Reserved words take the green properties.
                        If Not IsBetweenRanges(items(j), tokens) Then tokens.Add(New SyntaxHighlightToken(items(j).Start.ToInt, items(j).Length, comment))
                    Next
                Next

                tokens.Sort(New SyntaxHighlightTokenComparer())
                While VerifyTokenList(tokens)
                End While
                CompletingTokenList(tokens)
                Return tokens
            Catch ex As Exception
                Return New List(Of SyntaxHighlightToken)()
            End Try
        End Function


        ''' <summary>
        ''' Also removes a token ending exactly where its predecessor ends. For "end loop" at
        ''' 100-108 and "loop" at 104-108, the sorted pair has equal ends, so "loop" is removed and
        ''' the whole phrase stays blue.
        ''' </summary>
        Private Function VerifyTokenList(ByVal tokens As List(Of SyntaxHighlightToken)) As Boolean
            For i As Integer = 0 To tokens.Count - 1
                If (i > 0) Then
                    If (tokens(i).[End] <= tokens(i - 1).[End]) Then
                        tokens.RemoveAt(i)
                        Return True
                    End If
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Fills the gaps exactly as the other service does, turning n colored tokens into 2n+1
        ''' alternating entries.
        ''' </summary>
        Private Sub CompletingTokenList(ByVal tokens As List(Of SyntaxHighlightToken))
            Try
                Dim cntToken As Integer = tokens.Count
                If cntToken = 0 Then
                    tokens.Add(New SyntaxHighlightToken(0, document.Range.[End].ToInt(), background))
                    Return
                End If

                tokens.Insert(0, New SyntaxHighlightToken(0, tokens(0).Start, background))
                For i As Integer = 1 To cntToken - 1
                    tokens.Insert(i * 2, New SyntaxHighlightToken(tokens(i * 2 - 1).[End], tokens(i * 2).Start - tokens(i * 2 - 1).[End], background))
                Next

                tokens.Add(New SyntaxHighlightToken(tokens(cntToken * 2 - 1).[End], document.Range.[End].ToInt() - tokens(cntToken * 2 - 1).[End], background))
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Besides full containment, a range with negative length counts as covered whenever the
        ''' list holds at least one token, so it is not added.
        ''' </summary>
        Private Function IsBetweenRanges(ByVal checkRange As DocumentRange, ByVal tokens As List(Of SyntaxHighlightToken)) As Boolean
            For i As Integer = 0 To tokens.Count - 1
                If (checkRange.Start.ToInt() >= tokens(i).Start) AndAlso (Not checkRange.[End].ToInt() > tokens(i).[End]) Then Return True
                If checkRange.Length < 0 Then Return True
            Next

            Return False
        End Function

        Public Sub ForceExecute() Implements ISyntaxHighlightService.ForceExecute
            Execute()
        End Sub

        Public Sub Execute() Implements ISyntaxHighlightService.Execute
            Try
                document.ApplySyntaxHighlight(GetSyntaxHighlightTokens())
            Catch ex As Exception
            End Try
        End Sub

    End Class
    ''' <summary>
    ''' Orders tokens by start offset only. Tokens with the same start compare equal, and List.Sort
    ''' may leave them in either order.
    ''' </summary>
    Public Class SyntaxHighlightTokenComparer
        Implements IComparer(Of SyntaxHighlightToken)

        Public Function Compare(x As SyntaxHighlightToken, y As SyntaxHighlightToken) As Integer Implements IComparer(Of SyntaxHighlightToken).Compare
            Return x.Start - y.Start
        End Function

    End Class
End Namespace
