' Scans SQL text at top level to split FROM lists and SELECT items and find keywords, for ACE
' datatype detection. It also turns an ACE JSON "rows" array into a DataTable of text columns.
' TopLevelIndexes is the shared scanner. FindTopLevelKeyword and SplitTopLevel only see the
' characters it yields, so text in quotes, brackets or parentheses never matches a keyword or
' separator. SplitTopLevelFromSources and RemoveTopLevelJoinCondition reduce FROM text to table
' references. ParseAceAdvancedSelectColumn gives a select item its output name, and
' ResolveAceAdvancedExpressionDType gives its type, recursing through SUM, MIN and MAX.
Partial Public Class ConnectionSchema

    ' Top-level SQL text helpers for the ACE datatype detection: "top level" means outside
    ' parentheses, 'strings', "quoted" and [bracketed] names.

    ''' <summary>The indexes of Text from StartIndex that stand at top level and are no quote or parenthesis.</summary>
    Private Iterator Function TopLevelIndexes(ByVal Text As String, ByVal StartIndex As Integer) As IEnumerable(Of Integer)
        ' Depth counts open parentheses. A stray ")" is clamped at 0, so after unbalanced text
        ' such as "a)b" the scanner still yields b at index 2.
        Dim Depth As Integer = 0
        Dim Quote As Char = Nothing
        For Index As Integer = Math.Max(0, StartIndex) To Text.Length - 1
            Dim Ch As Char = Text(Index)
            ' Inside a quote, every character is skipped until the closing character, which is "]"
            ' for "[". Parentheses inside 'strings' therefore never change Depth. A doubled ''
            ' closes and reopens at once, so escaped quotes stay inside.
            If Quote <> Nothing Then
                If Ch = Quote Then Quote = Nothing
                Continue For
            End If
            Select Case Ch
                Case "'"c, """"c : Quote = Ch
                Case "["c : Quote = "]"c
                Case "("c : Depth += 1
                Case ")"c : Depth = Math.Max(0, Depth - 1)
                Case Else
                    ' Quote and parenthesis characters themselves are never yielded, nor is
                    ' anything at depth above 0. For "a(b)c" the yielded indexes are 0 and 4.
                    If Depth = 0 Then Yield Index
            End Select
        Next
    End Function

    ''' <summary>Index of Keyword as a whole word at top level from StartIndex, or -1.</summary>
    Private Function FindTopLevelKeyword(ByVal Text As String, ByVal Keyword As String, ByVal StartIndex As Integer) As Integer
        For Each Index In TopLevelIndexes(Text, StartIndex)
            ' The keyword must fit in the text, match case-insensitively, and have no
            ' IsAceIdentifierChar neighbour on either side. The match is therefore rejected when
            ' it is only part of a longer identifier.
            If Index + Keyword.Length <= Text.Length AndAlso
               String.Compare(Text, Index, Keyword, 0, Keyword.Length, StringComparison.OrdinalIgnoreCase) = 0 AndAlso
               (Index = 0 OrElse Not IsAceIdentifierChar(Text(Index - 1))) AndAlso
               (Index + Keyword.Length = Text.Length OrElse Not IsAceIdentifierChar(Text(Index + Keyword.Length))) Then
                Return Index
            End If
        Next
        Return -1
    End Function

    ''' <summary>Splits Text at top-level characters for which IsSeparator is true; empty pieces dropped.</summary>
    Private Function SplitTopLevel(ByVal Text As String, ByVal IsSeparator As Func(Of Char, Boolean)) As List(Of String)
        Dim Parts As New List(Of String)
        Dim Start As Integer = 0
        ' Nothing is treated as empty and yields an empty list.
        Text = If(Text, "")
        For Each Index In TopLevelIndexes(Text, 0)
            If IsSeparator(Text(Index)) Then
                ' Pieces are trimmed and empty ones are removed afterwards, so "a,,b" gives a and
                ' b, and runs of whitespace produce no empty words.
                Parts.Add(Text.Substring(Start, Index - Start).Trim())
                Start = Index + 1
            End If
        Next
        Parts.Add(Text.Substring(Start).Trim())
        Parts.RemoveAll(Function(Part) Part = "")
        Return Parts
    End Function

    Private Function SplitTopLevelList(ByVal Text As String) As List(Of String)
        Return SplitTopLevel(Text, Function(Ch) Ch = ","c)
    End Function

    Private Function SplitTopLevelWhitespace(ByVal Text As String) As List(Of String)
        Return SplitTopLevel(Text, Function(Ch) Char.IsWhiteSpace(Ch))
    End Function

    Private Function IsAceJoinKeyword(ByVal Word As String) As Boolean
        Select Case UCase(If(Word, ""))
            Case "JOIN", "INNER", "LEFT", "RIGHT", "FULL", "OUTER", "CROSS", "ON", "NATURAL", "LATERAL"
                Return True
        End Select
        Return False
    End Function

    ''' <summary>The sources of a FROM list: split at top-level commas, then before each top-level JOIN (with its modifiers).</summary>
    Private Function SplitTopLevelFromSources(ByVal FromList As String) As List(Of String)
        Dim Sources As New List(Of String)
        For Each Item In SplitTopLevelList(FromList)
            Dim Rest As String = Item
            Do
                ' For "A a INNER JOIN B b ON a.x=b.x", the words before JOIN are A, a, INNER.
                ' INNER is dropped, giving the source "A a". Rest becomes "B b ON a.x=b.x", which
                ' has no JOIN and is added as it stands.
                Dim JoinIndex = FindTopLevelKeyword(Rest, "JOIN", 0)
                If JoinIndex < 0 Then Exit Do
                Dim Words = SplitTopLevelWhitespace(Rest.Substring(0, JoinIndex))
                ' Only trailing join words are stripped. An earlier ON condition stays in the
                ' source, for example "B ON x=y" before a LEFT JOIN, and is left for
                ' RemoveTopLevelJoinCondition to cut.
                Do While Words.Count > 0 AndAlso IsAceJoinKeyword(Words(Words.Count - 1))
                    Words.RemoveAt(Words.Count - 1)
                Loop
                If Words.Count > 0 Then Sources.Add(String.Join(" ", Words))
                Rest = Rest.Substring(JoinIndex + "JOIN".Length).Trim()
            Loop
            If Rest <> "" Then Sources.Add(Rest)
        Next
        Return Sources
    End Function

    ''' <summary>The source without its top-level ON / USING condition.</summary>
    Private Function RemoveTopLevelJoinCondition(ByVal Source As String) As String
        ' The text is cut at ON first, then at USING on the shortened text, so "B b ON a.x = b.x"
        ' becomes "B b".
        For Each Keyword In {"ON", "USING"}
            Dim Index = FindTopLevelKeyword(Source, Keyword, 0)
            If Index >= 0 Then Source = Source.Substring(0, Index)
        Next
        Return Source.Trim()
    End Function

    ''' <summary>One SELECT item: its expression and output name ("AS x", a trailing name, or the column itself).</summary>
    Private Function ParseAceAdvancedSelectColumn(ByVal SelectExpression As String) As AceAdvancedSelectColumn
        Dim Text As String = If(SelectExpression, "").Trim()
        If Text = "" Then Return Nothing
        Dim Expression As String = Text
        Dim OutputIdentifier As String = ""
        ' The loop keeps the last top-level AS. An AS inside parentheses, as in CAST(x AS INT), is
        ' never found.
        Dim AsIndex = -1, Search = 0
        Do
            Dim Found = FindTopLevelKeyword(Text, "AS", Search)
            If Found < 0 Then Exit Do
            AsIndex = Found : Search = Found + 2
        Loop
        ' An AS at position 0 is not taken as an alias, because there would be no expression
        ' before it.
        If AsIndex > 0 Then
            Expression = Text.Substring(0, AsIndex).Trim()
            OutputIdentifier = Text.Substring(AsIndex + 2).Trim()
        Else
            Dim Words = SplitTopLevelWhitespace(Text)
            ' A trailing simple identifier counts as an alias unless the text ends with ")". For
            ' "t.Price Total", the output is Total and the expression is "t.Price".
            If Words.Count >= 2 AndAlso IsAceSimpleIdentifier(Words(Words.Count - 1)) AndAlso Not Text.TrimEnd().EndsWith(")") Then
                OutputIdentifier = Words(Words.Count - 1)
                Expression = Text.Substring(0, Text.LastIndexOf(OutputIdentifier, StringComparison.Ordinal)).Trim()
            ElseIf IsAceDirectColumnReference(Text) Then
                OutputIdentifier = SplitAceQualifiedIdentifier(Text).Last()
            End If
        End If
        If Expression = "" Then Return Nothing
        Return New AceAdvancedSelectColumn With {.Expression = Expression, .OutputIdentifier = OutputIdentifier, .OutputName = CleanAceIdentifier(OutputIdentifier)}
    End Function

    ''' <summary>
    ''' Type of a SELECT expression from the view's tables: a column reference (alias.field or
    ''' field) takes its field's type; COUNT gives Integer, AVG Decimal, SUM/MIN/MAX their argument's.
    ''' Nothing when it cannot be told.
    ''' </summary>
    Private Function ResolveAceAdvancedExpressionDType(ByVal Expression As String, ByVal CurrentReport As ViewInfo, ByVal Query As String, ByRef ResolutionDetail As String) As Type
        Dim Text As String = If(Expression, "").Trim()
        ' The pattern captures a leading word directly followed by "(", so "SUM (t.Qty)" captures
        ' SUM.
        Dim FunctionMatch = System.Text.RegularExpressions.Regex.Match(Text, "^(\w+)\s*\(")
        If FunctionMatch.Success Then
            Select Case UCase(FunctionMatch.Groups(1).Value)
                Case "COUNT"
                    ResolutionDetail = "COUNT gives Integer."
                    Return GetType(Integer)
                Case "AVG"
                    ResolutionDetail = "AVG gives Decimal."
                    Return GetType(Decimal)
                Case "SUM", "MIN", "MAX"
                    Dim Argument = ExtractSingleFunctionArgument(Text)
                    ' An empty argument leaves the Select and gets the unknown-function message.
                    ' Otherwise the argument is resolved recursively, so SUM(MAX(t.Qty)) takes the
                    ' type of t.Qty.
                    If Argument = "" Then Exit Select
                    Return ResolveAceAdvancedExpressionDType(Argument, CurrentReport, Query, ResolutionDetail)
            End Select
            ResolutionDetail = "The function '" & FunctionMatch.Groups(1).Value & "' has no known result type."
            Return Nothing
        End If

        Dim Reference = TryGetAceDirectColumnReference(Text)
        If Reference = "" OrElse CurrentReport Is Nothing Then
            ResolutionDetail = "The expression is not a column reference."
            Return Nothing
        End If
        Dim Parts = SplitAceQualifiedIdentifier(Reference)
        Dim FieldName = CleanAceIdentifier(Parts.Last())
        Dim Aliases = ParseAceAdvancedTableAliases(Query)
        Dim TableNames As New List(Of String)
        ' A qualifier is mapped through the alias map when it is an alias and used as a table name
        ' otherwise. An unqualified field searches every aliased table in turn, and the first
        ' match wins.
        If Parts.Count >= 2 Then
            Dim Qualifier = CleanAceIdentifier(Parts(Parts.Count - 2))
            TableNames.Add(If(Aliases.ContainsKey(Qualifier), Aliases(Qualifier), Qualifier))
        Else
            TableNames.AddRange(Aliases.Values)
        End If
        For Each TableName In TableNames
            ' Each table is tried as written and then by its last identifier part.
            For Each Candidate In {TableName, LastAceIdentifierPart(TableName)}
                Dim Field = GlobalVars.ReturnPELLANIAField(GlobalVars.ReturnPELLANIATable(Candidate, CurrentReport), FieldName)
                If Field IsNot Nothing Then
                    ResolutionDetail = "Resolved from view field " & Candidate & "." & FieldName & "."
                    Return ReturnAceFieldDType(Field)
                End If
            Next
        Next
        ResolutionDetail = "No view field matched '" & Reference & "'."
        Return Nothing
    End Function

    ''' <summary>The "rows" of an ACE response (an array of objects) as a table of text columns.</summary>
    Private Function AceRowsToDataTable(ByVal Rows As Object) As DataTable
        Dim Table As New DataTable
        ' Nothing gives a table with no columns and no rows.
        If Rows Is Nothing Then Return Table
        ' Columns are added in the order they are first seen across rows, all as String. Rows
        ' missing a property, or holding JSON null, keep DBNull there.
        For Each Row As Newtonsoft.Json.Linq.JObject In CType(Rows, Newtonsoft.Json.Linq.JArray)
            Dim NewRow = Table.NewRow()
            For Each Item In Row.Properties()
                If Not Table.Columns.Contains(Item.Name) Then
                    Table.Columns.Add(Item.Name, GetType(String))
                    ' The row being filled was created before the new column existed. It is
                    ' replaced by a row from the widened table, carrying over the values already
                    ' set.
                    NewRow = CopyRowToWiderTable(NewRow, Table)
                End If
                If Item.Value.Type <> Newtonsoft.Json.Linq.JTokenType.Null Then NewRow(Item.Name) = Item.Value.ToString()
            Next
            Table.Rows.Add(NewRow)
        Next
        Return Table
    End Function

    Private Function CopyRowToWiderTable(ByVal Row As DataRow, ByVal Table As DataTable) As DataRow
        Dim NewRow = Table.NewRow()
        ' Values are copied by position up to the smaller of the two widths.
        For i As Integer = 0 To Math.Min(Row.ItemArray.Length, Table.Columns.Count) - 1
            NewRow(i) = Row(i)
        Next
        Return NewRow
    End Function

End Class
