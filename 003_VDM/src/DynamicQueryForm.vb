' Inspects the SQL text of a dynamic parameter query to decide how its result table is labelled
' and ordered, and provides a dialog for editing that SQL. The metadata class first blanks out
' comments, string literals and quoted identifiers so that keyword and comma searches see only
' code. It then cuts out the top-level SELECT list, splits it on commas outside parentheses, and
' tests each item for an alias. PrepareValues uses those answers to rename unaliased first and
' second columns to Value and Description, and sorts by the first column when no ORDER BY appears.
' The form's Load copies Query into the editor, so Query must be set before the form is shown.
Option Compare Text

Imports System.Text.RegularExpressions

Friend NotInheritable Class DynamicParameterQueryMetadata
    ''' <summary>
    ''' These words can match the trailing-identifier alias pattern while ending a clause rather
    ''' than naming a column, e.g. END in "CASE WHEN a THEN 1 ELSE 0 END".
    ''' </summary>
    Private Shared ReadOnly AliasStopWords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "AND", "AS", "ASC", "BETWEEN", "BY", "COLLATE", "DESC", "ELSE", "END",
        "FROM", "IN", "IS", "LIKE", "NOT", "NULLS", "OR", "OVER", "THEN", "WHEN", "WHERE"
    }

    Private Sub New()
    End Sub

    Friend Shared Function ContainsOrderBy(ByVal query As String) As Boolean
        ' Masking first means "order by" inside a literal or comment is ignored; this search is
        ' not depth-aware, so an ORDER BY inside parentheses also counts.
        Return Regex.IsMatch(MaskQuotedTextAndComments(If(query, "")), "\bORDER\s+BY\b", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' columnIndex is zero-based over the top-level select items; with two items, index 2 returns
    ''' False.
    ''' </summary>
    Friend Shared Function HasExplicitAlias(ByVal query As String, ByVal columnIndex As Integer) As Boolean
        If columnIndex < 0 Then Return False

        Dim selectItems = GetTopLevelSelectItems(query)
        If columnIndex >= selectItems.Count Then Return False

        Return HasExplicitAlias(selectItems(columnIndex))
    End Function

    Friend Shared Function PrepareValues(ByVal values As DataTable, ByVal query As String) As DataTable
        ' A table with no columns is returned unchanged; otherwise the result is a copy of the
        ' default view, so its rows follow any sort set below.
        If values Is Nothing OrElse values.Columns.Count = 0 Then Return values

        If values.Columns.Count > 1 AndAlso Not HasExplicitAlias(query, 1) Then
            TryRenameColumn(values.Columns(1), "Description")
        End If

        If Not HasExplicitAlias(query, 0) Then
            TryRenameColumn(values.Columns(0), "Value")
        End If

        If Not ContainsOrderBy(query) Then
            SortByFirstColumn(values)
        End If

        Return values.DefaultView.ToTable()
    End Function

    Friend Shared Function GetColumnCaption(ByVal query As String, ByVal values As DataTable,
                                            ByVal columnIndex As Integer, ByVal defaultCaption As String) As String
        If values Is Nothing OrElse columnIndex < 0 OrElse columnIndex >= values.Columns.Count Then
            Return defaultCaption
        End If

        Return If(HasExplicitAlias(query, columnIndex), values.Columns(columnIndex).ColumnName, defaultCaption)
    End Function

    ''' <summary>
    ''' Skips renaming when the column already has the target name, compared case-insensitively, or
    ''' when another column holds it, because column names in a DataTable must be unique.
    ''' </summary>
    Private Shared Sub TryRenameColumn(ByVal column As DataColumn, ByVal columnName As String)
        If column Is Nothing Then Return
        If String.Equals(column.ColumnName, columnName, StringComparison.OrdinalIgnoreCase) Then Return
        If Not column.Table.Columns.Contains(columnName) Then
            column.ColumnName = columnName
        End If
    End Sub

    ''' <summary>
    ''' The temporary name contains only letters and underscores, so the Sort expression parses
    ''' whatever the real first column name contains; Finally restores that name even if setting
    ''' Sort throws.
    ''' </summary>
    Private Shared Sub SortByFirstColumn(ByVal values As DataTable)
        Dim firstColumnName = values.Columns(0).ColumnName
        Dim sortColumnName = "__VDM_DYNAMIC_PARAMETER_SORT_VALUE__"
        Dim suffix = 1
        ' Tries the base name, then the _1__ and _2__ suffixes and so on, until the name is
        ' unused.
        Do While values.Columns.Contains(sortColumnName)
            sortColumnName = "__VDM_DYNAMIC_PARAMETER_SORT_VALUE_" & suffix & "__"
            suffix += 1
        Loop

        Try
            values.Columns(0).ColumnName = sortColumnName
            values.DefaultView.Sort = sortColumnName & " ASC"
        Finally
            values.Columns(0).ColumnName = firstColumnName
        End Try
    End Sub

    Private Shared Function GetTopLevelSelectItems(ByVal query As String) As List(Of String)
        Dim result As New List(Of String)
        If String.IsNullOrWhiteSpace(query) Then Return result

        Dim maskedQuery = MaskQuotedTextAndComments(query)
        ' Masking keeps the length, so indices found in maskedQuery also point into query.
        Dim selectIndex = FindTopLevelKeyword(maskedQuery, "SELECT", 0)
        If selectIndex < 0 Then
            Return result
        End If

        Dim selectListStart = selectIndex + "SELECT".Length
        Dim selectListEnd = query.Length
        ' The list ends at the earliest of these keywords at depth 0 after SELECT; for "SELECT a,
        ' b FROM t ORDER BY a" that is FROM.
        For Each keyword In {"FROM", "UNION", "INTERSECT", "EXCEPT", "ORDER", "FETCH", "LIMIT"}
            Dim keywordIndex = FindTopLevelKeyword(maskedQuery, keyword, selectListStart)
            If keywordIndex >= 0 AndAlso keywordIndex < selectListEnd Then
                selectListEnd = keywordIndex
            End If
        Next

        ' For example "SELECT FROM t" leaves an empty list and no items.
        If selectListEnd <= selectListStart Then
            Return result
        End If

        Dim selectList = query.Substring(selectListStart, selectListEnd - selectListStart)
        ' Strips DISTINCT/ALL and TOP prefixes; otherwise "DISTINCT code" would parse as
        ' expression DISTINCT with alias code.
        selectList = Regex.Replace(selectList, "^\s*(?:(?:DISTINCT|DISTINCTROW|ALL)\s+)?",
                                   "", RegexOptions.IgnoreCase)
        selectList = Regex.Replace(selectList, "^\s*TOP\s*(?:\(\s*\d+\s*\)|\d+)(?:\s+PERCENT)?(?:\s+WITH\s+TIES)?\s+",
                                   "", RegexOptions.IgnoreCase)

        ' The list is masked again because its indices differ from maskedQuery; "a, f(b, c),
        ' 'x,y'" yields three items.
        Dim maskedSelectList = MaskQuotedTextAndComments(selectList)
        Dim itemStart = 0
        Dim depth = 0
        For i = 0 To maskedSelectList.Length - 1
            Select Case maskedSelectList(i)
                Case "("c
                    depth += 1
                Case ")"c
                    If depth > 0 Then depth -= 1
                Case ","c
                    If depth = 0 Then
                        result.Add(selectList.Substring(itemStart, i - itemStart).Trim())
                        itemStart = i + 1
                    End If
            End Select
        Next

        ' The last item has no trailing comma, so it is added here, and a trailing semicolon is
        ' removed.
        If itemStart < selectList.Length Then
            result.Add(selectList.Substring(itemStart).Trim().TrimEnd(";"c))
        End If

        Return result
    End Function

    ''' <summary>
    ''' Tries three alias forms in turn: a top-level AS, a leading "name =", and an expression
    ''' followed by a bare trailing identifier.
    ''' </summary>
    Private Shared Function HasExplicitAlias(ByVal selectItem As String) As Boolean
        Dim item = If(selectItem, "").Trim().TrimEnd(";"c)
        If item = "" Then Return False

        Dim maskedItem = MaskQuotedTextAndComments(item)
        ' AS inside parentheses, as in "CAST(x AS int)", is at depth above 0 and is not counted.
        If FindTopLevelKeyword(maskedItem, "AS", 0) >= 0 Then
            Return True
        End If

        Dim equalsIndex = FindTopLevelCharacter(maskedItem, "="c)
        ' Matches "Code = t.Id"; "a.b = 1" fails because IsIdentifier rejects dots.
        If equalsIndex > 0 AndAlso IsIdentifier(item.Substring(0, equalsIndex).Trim()) Then
            Return True
        End If

        ' Runs on the unmasked item: the expression is matched lazily, then whitespace, then a
        ' bracketed, double-quoted, backtick or plain identifier at the end, e.g. "t.Name Label"
        ' gives alias Label.
        Dim aliasMatch = Regex.Match(item,
                                     "^(?<expression>.+?)\s+(?<alias>\[[^\]]+\]|""(?:""""|[^""])+""|`(?:``|[^`])+`|[A-Za-z_@#][A-Za-z0-9_@$#]*)\s*$",
                                     RegexOptions.Singleline)
        If Not aliasMatch.Success Then
            Return False
        End If

        Dim aliasText = aliasMatch.Groups("alias").Value.Trim()
        ' Quoted aliases are never treated as stop words.
        If Not (aliasText.StartsWith("[") OrElse aliasText.StartsWith("""") OrElse aliasText.StartsWith("`")) AndAlso
           AliasStopWords.Contains(aliasText) Then
            Return False
        End If

        ' Rejects a trailing word that is really a right operand: for "a + b" the expression "a +"
        ' ends in an operator, so b is not an alias.
        Return Not ExpressionRequiresAnotherOperand(aliasMatch.Groups("expression").Value.TrimEnd())
    End Function

    Private Shared Function ExpressionRequiresAnotherOperand(ByVal expression As String) As Boolean
        ' An empty expression counts as incomplete, so no alias is reported.
        If String.IsNullOrWhiteSpace(expression) Then Return True

        If Regex.IsMatch(expression, "(?:[+\-*/%<>=|&^~]|::)\s*$") Then
            Return True
        End If

        Return Regex.IsMatch(expression,
                             "\b(?:AND|BETWEEN|COLLATE|IN|IS|LIKE|NOT|OR|THEN|WHEN)\s*$",
                             RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Accepts exactly one bracketed, double-quoted (with doubled quotes), backtick or plain name,
    ''' with no dots.
    ''' </summary>
    Private Shared Function IsIdentifier(ByVal value As String) As Boolean
        Dim item = If(value, "").Trim()
        If item = "" Then Return False
        Return Regex.IsMatch(item, "^(?:\[[^\]]+\]|""(?:""""|[^""])+""|`(?:``|[^`])+`|[A-Za-z_@#][A-Za-z0-9_@$#]*)$")
    End Function

    Private Shared Function FindTopLevelKeyword(ByVal text As String, ByVal keyword As String, ByVal startIndex As Integer) As Integer
        Dim depth = 0
        ' The upper bound keeps Substring inside the text.
        For i = Math.Max(0, startIndex) To text.Length - keyword.Length
            Select Case text(i)
                Case "("c
                    depth += 1
                Case ")"c
                    If depth > 0 Then depth -= 1
                Case Else
                    If depth = 0 AndAlso
                       String.Equals(text.Substring(i, keyword.Length), keyword, StringComparison.OrdinalIgnoreCase) Then
                        Dim beforeIsBoundary = i = 0 OrElse Not IsIdentifierCharacter(text(i - 1))
                        Dim afterIndex = i + keyword.Length
                        Dim afterIsBoundary = afterIndex >= text.Length OrElse Not IsIdentifierCharacter(text(afterIndex))
                        If beforeIsBoundary AndAlso afterIsBoundary Then
                            Return i
                        End If
                    End If
            End Select
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Returns the first occurrence at depth 0, or -1.
    ''' </summary>
    Private Shared Function FindTopLevelCharacter(ByVal text As String, ByVal character As Char) As Integer
        Dim depth = 0
        For i = 0 To text.Length - 1
            Dim current = text(i)
            If current = "("c Then
                depth += 1
            ElseIf current = ")"c Then
                If depth > 0 Then depth -= 1
            ElseIf current = character AndAlso depth = 0 Then
                Return i
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' $, @, # and ? count as identifier characters, so a keyword touching them is not at a
    ''' boundary.
    ''' </summary>
    Private Shared Function IsIdentifierCharacter(ByVal character As Char) As Boolean
        Return Char.IsLetterOrDigit(character) OrElse character = "_"c OrElse character = "$"c OrElse
               character = "@"c OrElse character = "#"c OrElse character = "?"c
    End Function

    ''' <summary>
    ''' Every character inside comments, literals and [ ], " " or ` ` quoting becomes a space except
    ''' line breaks, so the length never changes; an unterminated span is masked to the end.
    ''' </summary>
    Private Shared Function MaskQuotedTextAndComments(ByVal sql As String) As String
        Dim characters = If(sql, "").ToCharArray()
        Dim i = 0
        Do While i < characters.Length
            If characters(i) = "-"c AndAlso i + 1 < characters.Length AndAlso characters(i + 1) = "-"c Then
                ' A line comment is masked up to, but not including, the next CR or LF.
                MaskLineComment(characters, i)
            ElseIf characters(i) = "/"c AndAlso i + 1 < characters.Length AndAlso characters(i + 1) = "*"c Then
                MaskBlockComment(characters, i)
            ElseIf characters(i) = "'"c Then
                MaskDelimitedValue(characters, i, "'"c)
            ElseIf characters(i) = """"c Then
                MaskDelimitedValue(characters, i, """"c)
            ElseIf characters(i) = "["c Then
                MaskDelimitedValue(characters, i, "]"c)
            ElseIf characters(i) = "`"c Then
                MaskDelimitedValue(characters, i, "`"c)
            Else
                i += 1
            End If
        Loop

        Return New String(characters)
    End Function

    ''' <summary>
    ''' The opening delimiter and everything through the closing one is masked; a doubled closing
    ''' character is an escape, so 'it''s' is masked as one literal; index ends just past the
    ''' closer.
    ''' </summary>
    Private Shared Sub MaskDelimitedValue(ByVal characters As Char(), ByRef index As Integer, ByVal closingCharacter As Char)
        MaskCharacter(characters, index)
        index += 1
        Do While index < characters.Length
            Dim current = characters(index)
            MaskCharacter(characters, index)
            If current = closingCharacter Then
                If index + 1 < characters.Length AndAlso characters(index + 1) = closingCharacter Then
                    MaskCharacter(characters, index + 1)
                    index += 2
                Else
                    index += 1
                    Return
                End If
            Else
                index += 1
            End If
        Loop
    End Sub

    Private Shared Sub MaskLineComment(ByVal characters As Char(), ByRef index As Integer)
        Do While index < characters.Length AndAlso characters(index) <> ControlChars.Cr AndAlso characters(index) <> ControlChars.Lf
            MaskCharacter(characters, index)
            index += 1
        Loop
    End Sub

    Private Shared Sub MaskBlockComment(ByVal characters As Char(), ByRef index As Integer)
        MaskCharacter(characters, index)
        If index + 1 < characters.Length Then MaskCharacter(characters, index + 1)
        index += 2

        Do While index < characters.Length
            If characters(index) = "*"c AndAlso index + 1 < characters.Length AndAlso characters(index + 1) = "/"c Then
                MaskCharacter(characters, index)
                MaskCharacter(characters, index + 1)
                index += 2
                Return
            Else
                MaskCharacter(characters, index)
                index += 1
            End If
        Loop
    End Sub

    Private Shared Sub MaskCharacter(ByVal characters As Char(), ByVal index As Integer)
        If characters(index) <> ControlChars.Cr AndAlso characters(index) <> ControlChars.Lf Then
            characters(index) = " "c
        End If
    End Sub
End Class

''' <summary>
''' Dialog for editing a dynamic query's SQL; Query carries the result back after it closes.
''' </summary>
Public Class DynamicQueryForm
    ''' <summary>
    ''' On load it supplies the editor text; after OK it holds the edited text, after Cancel the
    ''' OriginalQuery value.
    ''' </summary>
    Public Query As String = ""
    Public OriginalQuery As String = ""
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' A form caption of "Content", compared case-insensitively under Option Compare Text, passes
    ''' False as the last setting; exceptions are swallowed so a configuration failure does not stop
    ''' loading.
    ''' </summary>
    Public Sub InitializeRichedit()
        Try
            If Text <> "Content" Then
                SqlRichEditEditorConfigurator.ConfigureSqlEditor(TxtDynamicQuery, "", False, True, True)
            Else
                SqlRichEditEditorConfigurator.ConfigureSqlEditor(TxtDynamicQuery, "", False, True, False)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnOkay_Click(sender As Object, e As EventArgs) Handles BtnOkay.Click
        Query = TxtDynamicQuery.Text
        Me.Close()
    End Sub

    ''' <summary>
    ''' Cancel overwrites Query with OriginalQuery; closing the window any other way runs neither
    ''' handler and leaves Query as loaded.
    ''' </summary>
    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        Query = OriginalQuery
        Me.Close()
    End Sub

    Private Sub DynamicQuery_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The editor is configured before Query is copied into it.
        InitializeRichedit()
        TxtDynamicQuery.Text = Query
    End Sub
End Class
