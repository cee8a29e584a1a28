' Builds computed expression columns for query results and fills result tables from connections.
' Each expression field is looked up either in the running view or in a .vdmex file, and a
' placeholder cell in the first result row marks where its column belongs. InsertExpressions first
' places unbound grid columns, with view parameter values substituted for each "?", then calls the
' detail or summary table pass. That pass hands typed DataColumns to AddColumnToTable and defers
' expressions that name other expression fields until AddSubExpressions has added those first. The
' fill methods log the query, run it with SearchQueryActive set and check for an abort before and
' after, then set TableFilled and bind bs. Option Compare Text makes the = and Select Case string
' comparisons here case-insensitive.
Option Compare Text

Imports DevExpress.ClipboardSource.SpreadsheetML
Imports DevExpress.ClipboardSource.SpreadsheetML.Interop
Imports DevExpress.Utils
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Docking
Imports DevExpress.XtraBars.Localization
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraExport.Helpers
Imports DevExpress.XtraExport.Xls
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.BandedGrid
Imports DevExpress.XtraGrid.Views.BandedGrid.ViewInfo
Imports DevExpress.XtraGrid.Views.Card
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DevExpress.XtraVerticalGrid.Rows
Imports System.Data.Common
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Text.RegularExpressions
Imports DevExpress.XtraEditors
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraEditors.Repository

Partial Public Class VDMMain
    Inherits RibbonForm

    ''' <summary>
    ''' Set True by the fill methods only after the query or saved data has loaded and no abort was
    ''' requested; nothing in this part sets it back to False.
    ''' </summary>
    Private TableFilled As Boolean
    ''' <summary>
    ''' Each fill method points this at the Results entry stored under the connection's name,
    ''' replacing whatever it was bound to before.
    ''' </summary>
    Dim bs As New BindingSource

    ''' <summary>
    ''' Adds a typed column for each detail expression in two passes and returns the table. Pass one
    ''' adds expressions whose text names no expression field, each in the slot of its placeholder.
    ''' Pass two handles the deferred ones, adding the expressions they reference first. Columns are
    ''' only added when the table has at least one row, because the placeholder search reads row 0.
    ''' </summary>
    Private Function AddDetailExpressionsToTable(ByVal Table As DataTable, ByVal View As ColumnView) As DataTable

        ' Expressions whose text names an expression field; they are handled only after all
        ' independent ones.
        Dim SubExpressionsSkipped As New List(Of String)
        ' Names already turned into columns, shared with AddSubExpressions so that an expression
        ' reached through several references is added only once.
        Dim ExpressionsAdded As New List(Of String)

        'Loop through and add expressions that don't have subexpressions
        For i As Integer = 0 To GlobalVars.ExpressionFields.Count - 1

            ' Only the second dot-separated part is used for the lookup: "VDMEX.Margin" gives
            ' "Margin" and "A.B.C" gives "B". A field with no dot throws IndexOutOfRangeException
            ' here.
            Dim ExpressionName() As String = Split(GlobalVars.ExpressionFields(i), ".")

            Dim VDMEX As VDMExpression

            ' Embedded views carry their own expressions. Otherwise the definition is read from
            ' <name>.vdmex in the folder that ReturnDatabase names for the expression's
            ' connection, under the default formulas directory.
            If GlobalVars.RunInfo.View.EmbedExpressions = True Then
                VDMEX = GlobalVars.ReadExpressionFromView(GlobalVars.RunInfo.View, ExpressionName(1))
            Else
                VDMEX = GlobalVars.ReadExpression(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(GlobalVars.GetExpressionsConnection(GlobalVars.RunInfo.View, ExpressionName(1))) & "\" & ExpressionName(1) & ".vdmex", ExpressionName(1))

            End If

            Dim SubExpressions As New List(Of String)

            ' Expressions not flagged as detail are skipped by this pass; InsertExpressions
            ' removes their placeholders from the detail table.
            If VDMEX.DetailExpression = True Then

                Dim Str = VDMEX.Expression

                For c1 As Integer = 0 To GlobalVars.ExpressionFields.Count - 1

                    ' The field name is matched as literal text, unanchored and case-insensitive,
                    ' so a name inside a longer one also counts as a reference. The list includes
                    ' the expression's own field.
                    Dim tMatch As Match = Regex.Match(Str, Regex.Escape(GlobalVars.ExpressionFields(c1)), RegexOptions.IgnoreCase)

                    If tMatch.Success Then

                        If Not SubExpressions.Contains(GlobalVars.ExpressionFields(c1)) Then

                            SubExpressions.Add(GlobalVars.ExpressionFields(c1))

                        End If

                    End If

                Next

                If SubExpressions.Count = 0 Then

                    'We can add the expression to the search
                    Dim ColOrd As Integer = -1

                    ' With no rows there is no placeholder to find, and the expression is neither
                    ' added nor recorded in ExpressionsAdded.
                    If Table.Rows.Count > 0 Then

                        Dim tRow As DataRow = Table.Rows(0)
                        For y = 0 To tRow.ItemArray.Count - 1
                            ' The first row holds the placeholder text in the column the query
                            ' reserved for this expression; "@VDMEX.Margin" and "@EXMargin" both
                            ' normalise to "@EXMargin". If no cell matches, no column is removed and
                            ' the new one goes at the end.
                            If tRow(y).ToString.Replace("@VDMEX.", "@EX") = "@EX" & VDMEX.Name Then

                                ColOrd = y

                                Exit For

                            End If
                        Next

                        Try
                            ' The placeholder is removed and the new column is inserted at the
                            ' same index, which keeps the order. For example, a first row ("Acme",
                            ' "@VDMEX.Margin", 10) gives ColOrd 1, so column 1 is replaced by the
                            ' typed Margin column. An error from the removal is swallowed and the
                            ' insert still happens.
                            If ColOrd >= 0 Then Table.Columns.RemoveAt(ColOrd) Else ColOrd = Table.Columns.Count
                        Catch ex As Exception
                        End Try

                        Dim col1 As New DataColumn()
                        col1.ColumnName = GlobalVars.ExpressionFields(i)
                        ' Type.GetType resolves a type name such as "System.Decimal" and returns
                        ' Nothing for a name it cannot resolve.
                        col1.DataType = System.Type.GetType(VDMEX.DataType)
                        Table = AddColumnToTable(Table, View, ColOrd, col1)
                        ExpressionsAdded.Add(GlobalVars.ExpressionFields(i))

                    End If

                Else

                    ' Deferred because its text names at least one expression field. The field
                    ' list includes its own name, so mentioning itself also defers it.
                    SubExpressionsSkipped.Add(GlobalVars.ExpressionFields(i))

                End If

            End If


        Next

        'Loop through and add expressions with subexpressions as they are added
        For i As Integer = 0 To SubExpressionsSkipped.Count - 1

            Dim ExpressionName() As String = Split(SubExpressionsSkipped(i), ".")

            Dim VDMEX As VDMExpression

            If GlobalVars.RunInfo.View.EmbedExpressions = True Then
                VDMEX = GlobalVars.ReadExpressionFromView(GlobalVars.RunInfo.View, ExpressionName(1))
            Else
                VDMEX = GlobalVars.ReadExpression(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(GlobalVars.GetExpressionsConnection(GlobalVars.RunInfo.View, ExpressionName(1))) & "\" & ExpressionName(1) & ".vdmex", ExpressionName(1))

            End If

            Dim SubExpressions As New List(Of String)

            If VDMEX.DetailExpression = True Then

                Dim Str = VDMEX.Expression

                ' Only deferred names are searched here. Expressions added in pass one are already
                ' columns and need no recursion.
                For c1 As Integer = 0 To SubExpressionsSkipped.Count - 1

                    Dim tMatch As Match = Regex.Match(Str, Regex.Escape(SubExpressionsSkipped(c1)), RegexOptions.IgnoreCase)

                    If tMatch.Success Then

                        If Not SubExpressions.Contains(SubExpressionsSkipped(c1)) Then

                            SubExpressions.Add(SubExpressionsSkipped(c1))

                        End If

                    End If

                Next

                ' Referenced expressions become columns before this one. An expression that an
                ' earlier iteration already added as someone else's reference fails the
                ' ExpressionsAdded check below and is not added again.
                AddSubExpressions(SubExpressions, ExpressionsAdded, Table, View)

                Dim ColOrd As Integer = -1

                If Table.Rows.Count > 0 And ExpressionsAdded.Contains(SubExpressionsSkipped(i)) = False Then

                    Dim tRow As DataRow = Table.Rows(0)

                    For y = 0 To tRow.ItemArray.Count - 1
                        ' Replace is case-sensitive, but = is not under Option Compare Text. So
                        ' "@exmargin" matches the name Margin, while "@vdmex.Margin" stays
                        ' unreplaced and does not.
                        If tRow(y).ToString.Replace("@VDMEX.", "@EX") = "@EX" & VDMEX.Name Then

                            ColOrd = y

                            Exit For

                        End If
                    Next

                    Try
                        If ColOrd >= 0 Then Table.Columns.RemoveAt(ColOrd) Else ColOrd = Table.Columns.Count
                    Catch ex As Exception
                    End Try

                    Dim col1 As New DataColumn()
                    col1.ColumnName = SubExpressionsSkipped(i)
                    col1.DataType = System.Type.GetType(VDMEX.DataType)
                    Table = AddColumnToTable(Table, View, ColOrd, col1)
                    ExpressionsAdded.Add(SubExpressionsSkipped(i))

                End If

            End If

        Next

        Return Table

    End Function

    ''' <summary>
    ''' Mirrors the detail version for summary expressions, with two differences: no placeholder is
    ''' searched for or removed, and each column is given Table.Columns.Count - 1 as its position.
    ''' Deferred expressions still go through AddSubExpressions, which does use placeholder
    ''' positions.
    ''' </summary>
    Private Function AddSummaryExpressionsToTable(ByVal Table As DataTable, ByVal View As ColumnView) As DataTable

        Dim SubExpressionsSkipped As New List(Of String)
        Dim ExpressionsAdded As New List(Of String)

        'Loop through and add expressions that don't have subexpressions
        For i As Integer = 0 To GlobalVars.ExpressionFields.Count - 1

            Dim ExpressionName() As String = Split(GlobalVars.ExpressionFields(i), ".")

            Dim VDMEX As VDMExpression

            If GlobalVars.RunInfo.View.EmbedExpressions = True Then
                VDMEX = GlobalVars.ReadExpressionFromView(GlobalVars.RunInfo.View, ExpressionName(1))
            Else
                VDMEX = GlobalVars.ReadExpression(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(GlobalVars.GetExpressionsConnection(GlobalVars.RunInfo.View, ExpressionName(1))) & "\" & ExpressionName(1) & ".vdmex", ExpressionName(1))

            End If


            Dim SubExpressions As New List(Of String)

            ' Expressions not flagged as summary are passed over, and nothing in this pass removes
            ' their placeholders.
            If VDMEX.SummaryExpression = True Then

                Dim Str = VDMEX.Expression

                For c1 As Integer = 0 To GlobalVars.ExpressionFields.Count - 1

                    Dim tMatch As Match = Regex.Match(Str, Regex.Escape(GlobalVars.ExpressionFields(c1)), RegexOptions.IgnoreCase)

                    If tMatch.Success Then

                        If Not SubExpressions.Contains(GlobalVars.ExpressionFields(c1)) Then

                            SubExpressions.Add(GlobalVars.ExpressionFields(c1))

                        End If

                    End If

                Next

                If SubExpressions.Count = 0 Then

                    'We can add the expression to the search
                    If Table.Rows.Count > 0 Then

                        Dim col1 As New DataColumn()
                        col1.ColumnName = GlobalVars.ExpressionFields(i)
                        col1.DataType = System.Type.GetType(VDMEX.DataType)
                        ' The position is read from the current column count for each column
                        ' rather than from a placeholder cell.
                        Table = AddColumnToTable(Table, View, Table.Columns.Count - 1, col1)
                        ExpressionsAdded.Add(GlobalVars.ExpressionFields(i))

                    End If

                Else

                    SubExpressionsSkipped.Add(GlobalVars.ExpressionFields(i))

                End If

            End If


        Next

        'Loop through and add expressions with subexpressions as they are added
        For i As Integer = 0 To SubExpressionsSkipped.Count - 1

            Dim ExpressionName() As String = Split(SubExpressionsSkipped(i), ".")

            Dim VDMEX As VDMExpression

            If GlobalVars.RunInfo.View.EmbedExpressions = True Then
                VDMEX = GlobalVars.ReadExpressionFromView(GlobalVars.RunInfo.View, ExpressionName(1))
            Else
                VDMEX = GlobalVars.ReadExpression(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(GlobalVars.GetExpressionsConnection(GlobalVars.RunInfo.View, ExpressionName(1))) & "\" & ExpressionName(1) & ".vdmex", ExpressionName(1))

            End If

            Dim SubExpressions As New List(Of String)

            If VDMEX.SummaryExpression = True Then

                Dim Str = VDMEX.Expression

                ' Only deferred names are searched, as in the detail pass.
                For c1 As Integer = 0 To SubExpressionsSkipped.Count - 1

                    Dim tMatch As Match = Regex.Match(Str, Regex.Escape(SubExpressionsSkipped(c1)), RegexOptions.IgnoreCase)

                    If tMatch.Success Then

                        If Not SubExpressions.Contains(SubExpressionsSkipped(c1)) Then

                            SubExpressions.Add(SubExpressionsSkipped(c1))

                        End If

                    End If

                Next

                AddSubExpressions(SubExpressions, ExpressionsAdded, Table, View)

                ' A deferred expression that AddSubExpressions already added as another
                ' expression's reference is not added twice.
                If Table.Rows.Count > 0 And ExpressionsAdded.Contains(SubExpressionsSkipped(i)) = False Then

                    Dim col1 As New DataColumn()
                    col1.ColumnName = SubExpressionsSkipped(i)
                    col1.DataType = System.Type.GetType(VDMEX.DataType)
                    Table = AddColumnToTable(Table, View, Table.Columns.Count - 1, col1)
                    ExpressionsAdded.Add(SubExpressionsSkipped(i))

                End If

            End If

        Next

        Return Table

    End Function

    ''' <summary>
    ''' Adds the referenced expressions depth first, so each expression's own references become
    ''' columns before it does. References must not form a cycle, an expression naming itself
    ''' included, or the recursion never ends. It does not check DetailExpression or
    ''' SummaryExpression, and it places the column at the placeholder position found in the first
    ''' row (at the end when there is none), even when called from the summary pass.
    ''' </summary>
    Private Sub AddSubExpressions(ByVal SubExpressions As List(Of String), ByVal ExpressionsAdded As List(Of String), ByVal Table As DataTable, ByVal View As ColumnView)

        For i As Integer = 0 To SubExpressions.Count - 1

            Dim ExpressionName() As String = Split(SubExpressions(i), ".")
            Dim VDMEX As VDMExpression

            If GlobalVars.RunInfo.View.EmbedExpressions = True Then
                VDMEX = GlobalVars.ReadExpressionFromView(GlobalVars.RunInfo.View, ExpressionName(1))
            Else
                VDMEX = GlobalVars.ReadExpression(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(GlobalVars.GetExpressionsConnection(GlobalVars.RunInfo.View, ExpressionName(1))) & "\" & ExpressionName(1) & ".vdmex", ExpressionName(1))

            End If

            Dim NewSubExpressions As New List(Of String)

            ' The expression is read again here so that its own references can be found and added
            ' before it.
            Dim Str = VDMEX.Expression

            For c1 As Integer = 0 To SubExpressions.Count - 1

                ' The lookahead rejects a match followed by a letter, digit or underscore. So
                ' "VDMEX.Margin" is not found inside "VDMEX.MarginPct" here, although the callers'
                ' unanchored search would find it.
                Dim tMatch As Match = Regex.Match(Str, Regex.Escape(SubExpressions(c1)) & "(?!\w)", RegexOptions.IgnoreCase)

                If tMatch.Success Then

                    If Not NewSubExpressions.Contains(SubExpressions(c1)) Then

                        NewSubExpressions.Add(SubExpressions(c1))

                    End If

                End If

            Next

            'Call recursively
            AddSubExpressions(NewSubExpressions, ExpressionsAdded, Table, View)

            'These should have been added above...

            Dim ColOrd As Integer = -1

            ' The check covers names added by the recursive call just made, by earlier iterations
            ' and by the caller's passes.
            If Table.Rows.Count > 0 And ExpressionsAdded.Contains(SubExpressions(i)) = False Then

                Dim tRow As DataRow = Table.Rows(0)

                For y = 0 To tRow.ItemArray.Count - 1
                    ' The same placeholder test as the callers use, so a column whose first-row
                    ' cell reads "@EXName" or "@VDMEX.Name" is replaced in place.
                    If tRow(y).ToString.Replace("@VDMEX.", "@EX") = "@EX" & VDMEX.Name Then

                        ColOrd = y

                        Exit For

                    End If
                Next

                Try
                    If ColOrd >= 0 Then Table.Columns.RemoveAt(ColOrd) Else ColOrd = Table.Columns.Count
                Catch ex As Exception
                End Try

                Dim col1 As New DataColumn()
                col1.ColumnName = SubExpressions(i)
                col1.DataType = System.Type.GetType(VDMEX.DataType)
                Table = AddColumnToTable(Table, View, ColOrd, col1)
                ExpressionsAdded.Add(SubExpressions(i))

            End If

        Next

    End Sub

    ''' <summary>
    ''' Prepares expression columns for a detail or summary result. First it places unbound decimal
    ''' grid columns that the grid computes from each expression's text. Then it calls the matching
    ''' table pass to add typed data columns. Select Case on Type ignores case, so "detail" selects
    ''' the detail branch; any other value only has its quoted column names cleaned.
    ''' </summary>
    Public Sub InsertExpressions(ByVal Type As String, ByVal View As ColumnView, ByVal Table As DataTable)

        'Need to remove the quotes if added
        Try
            ' Any exception below is added to the view errors and the remaining expressions are left unprocessed.
            ' A column named just "'" meets both tests, and its Substring(1, -1) throws.
            For Each C As DataColumn In Table.Columns
                ' A name such as "'Total'" becomes "Total". A name quoted on one side only is left
                ' as it is.
                If C.ColumnName.StartsWith("'") And C.ColumnName.EndsWith("'") Then
                    C.ColumnName = C.ColumnName.Substring(1, C.ColumnName.Length - 2)
                End If
            Next

            Select Case Type
                Case "Detail"

                    'Replace all detail query expression fields with the expression

                    For i As Integer = 0 To GlobalVars.ExpressionFields.Count - 1

                        Dim ExpressionName() As String = Split(GlobalVars.ExpressionFields(i), ".")

                        ' The new instance is overwritten by whichever read runs below.
                        Dim VDMEX As VDMExpression = New VDMExpression

                        If GlobalVars.RunInfo.View.EmbedExpressions = True Then
                            VDMEX = GlobalVars.ReadExpressionFromView(GlobalVars.RunInfo.View, ExpressionName(1))
                        Else
                            VDMEX = GlobalVars.ReadExpression(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(GlobalVars.GetExpressionsConnection(GlobalVars.RunInfo.View, ExpressionName(1))) & "\" & ExpressionName(1) & ".vdmex", ExpressionName(1))

                        End If


                        If VDMEX.DetailExpression = True Then

                            Dim expression As String = VDMEX.Expression

                            Dim col As New GridColumn()
                            ' The grid field uses the "@VDMEX." form, which the placeholder test
                            ' also accepts.
                            col.FieldName = "@VDMEX." & VDMEX.Name
                            col.UnboundType = DevExpress.Data.UnboundColumnType.Decimal
                            col.Visible = True
                            col.Caption = col.FieldName.ToString
                            ' The width is 50 scaled by widthscale, for example 75 when widthscale
                            ' is 1.5.
                            col.Width = 50 * widthscale


                            'Check for vars
                            If expression.Contains("?") Then
                                ' One pass per "?" in the expression. Each pass hands
                                ' ChangeCharacter the index of the first "?" still in the text
                                ' together with the parameter value numbered ep + 1, so the
                                ' placeholders are taken left to right in number order.
                                For ep As Integer = 0 To GetExpressionParameterCount(expression, "?") - 1
                                    For y = 0 To GlobalVars.RunInfo.View.Parameters.Count - 1
                                        Dim VP As ViewParameter = GlobalVars.RunInfo.View.Parameters.Item(y)
                                        ' The name is matched with the "?" and "- Exp " around it,
                                        ' so a parameter of a longer expression does not qualify.
                                        If VP.Name.Contains("?" & VDMEX.Name & "- Exp ") Then
                                            ' A parameter belongs to the "?" whose 1-based
                                            ' position equals the third part of its name split on
                                            ' " Exp ", less any "?"; for "A Exp B Exp ?2" that is
                                            ' 2. A name with fewer than two separators, or a third
                                            ' part that is not numeric, throws, and the outer Try
                                            ' then records the error and skips every remaining expression.
                                            Dim tStr() As String = VP.Name.Split(" Exp ")
                                            If ep + 1 = CDbl(tStr(2).Replace("?", "")) Then
                                                Dim C As Integer = expression.IndexOf("?")
                                                expression = ChangeCharacter(expression, VP.Value, C)
                                                Exit For
                                            End If

                                        End If
                                    Next

                                Next
                            End If

                            ' The grid evaluates this text for every row, with the parameter
                            ' values already in place.
                            col.UnboundExpression = expression

                            Dim ColOrd As Integer = -1
                            If Table.Rows.Count > 0 Then
                                Dim tRow As DataRow = Table.Rows(0)
                                For y = 0 To tRow.ItemArray.Count - 1
                                    If tRow(y).ToString.Replace("@VDMEX.", "@EX") = "@EX" & VDMEX.Name Then

                                        ColOrd = y

                                        Exit For

                                    End If
                                Next

                                Try
                                    ' The index found in the table row is applied to View.Columns,
                                    ' which relies on the grid columns lining up with the table's
                                    ' columns. Only the grid column is removed here; the table
                                    ' placeholder stays for AddDetailExpressionsToTable to find
                                    ' later.
                                    If ColOrd >= 0 Then View.Columns.RemoveAt(ColOrd) Else ColOrd = View.Columns.Count
                                Catch ex As Exception
                                End Try

                                Dim col1 As New DataColumn()
                                col1.ColumnName = GlobalVars.ExpressionFields(i)
                                col1.DataType = System.Type.GetType(VDMEX.DataType)

                                ' Receives the slot just vacated, or View.Columns.Count when no
                                ' placeholder was found.
                                AddExpressionColumnDetails(View, col, ColOrd)

                            End If

                        Else

                            ' Expressions not flagged as detail have their placeholder removed
                            ' from both the table and the grid, so it does not appear among detail
                            ' results.
                            Dim ColOrd As Integer = -1
                            If Table.Rows.Count > 0 Then
                                Dim tRow As DataRow = Table.Rows(0)
                                For y = 0 To tRow.ItemArray.Count - 1
                                    If tRow(y).ToString.Replace("@VDMEX.", "@EX") = "@EX" & VDMEX.Name Then

                                        ColOrd = y

                                        Exit For

                                    End If
                                Next

                                Try
                                    ' Exit Try skips both removals when no placeholder exists. If
                                    ' the table removal throws, the grid column at that index
                                    ' stays.
                                    If ColOrd < 0 Then Exit Try
                                    Table.Columns.RemoveAt(ColOrd)
                                    View.Columns.RemoveAt(ColOrd)
                                Catch ex As Exception

                                End Try
                            End If

                        End If

                    Next
                    ' Runs after the grid loop. That loop left the table placeholders of detail
                    ' expressions in place, so they still mark where each typed column goes.
                    AddDetailExpressionsToTable(Table, View)


                Case "Summary"

                    For i As Integer = 0 To GlobalVars.ExpressionFields.Count - 1

                        Dim ExpressionName() As String = Split(GlobalVars.ExpressionFields(i), ".")

                        Dim VDMEX As VDMExpression = New VDMExpression

                        If GlobalVars.RunInfo.View.EmbedExpressions = True Then
                            VDMEX = GlobalVars.ReadExpressionFromView(GlobalVars.RunInfo.View, ExpressionName(1))
                        Else
                            VDMEX = GlobalVars.ReadExpression(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(GlobalVars.GetExpressionsConnection(GlobalVars.RunInfo.View, ExpressionName(1))) & "\" & ExpressionName(1) & ".vdmex", ExpressionName(1))

                        End If

                        If VDMEX.SummaryExpression = True Then

                            Dim expression As String = VDMEX.Expression

                            Dim col As New GridColumn()
                            col.FieldName = "@VDMEX." & VDMEX.Name
                            col.UnboundType = DevExpress.Data.UnboundColumnType.Decimal
                            col.Visible = True
                            col.Caption = col.FieldName.ToString
                            col.Width = 50 * widthscale


                            'Check for vars
                            If expression.Contains("?") Then
                                ' The same "?" substitution as in the detail branch, with
                                ' parameters matched by this expression's name and number.
                                For ep As Integer = 0 To GetExpressionParameterCount(expression, "?") - 1
                                    For y = 0 To GlobalVars.RunInfo.View.Parameters.Count - 1
                                        Dim VP As ViewParameter = GlobalVars.RunInfo.View.Parameters.Item(y)
                                        If VP.Name.Contains("?" & VDMEX.Name & "- Exp ") Then
                                            Dim tStr() As String = VP.Name.Split(" Exp ")
                                            If ep + 1 = CDbl(tStr(2).Replace("?", "")) Then
                                                Dim C As Integer = expression.IndexOf("?")
                                                expression = ChangeCharacter(expression, VP.Value, C)
                                                Exit For
                                            End If

                                        End If
                                    Next

                                Next
                            End If

                            col.UnboundExpression = expression

                            If Table.Rows.Count > 0 Then


                                Dim col1 As New DataColumn()
                                col1.ColumnName = GlobalVars.ExpressionFields(i)
                                col1.DataType = System.Type.GetType(VDMEX.DataType)

                                ' No placeholder is searched for. The data table's
                                ' Table.Columns.Count - 1 is passed as the grid position.
                                AddExpressionColumnDetails(View, col, Table.Columns.Count - 1)

                            End If

                        End If

                    Next
                    ' Adds the typed summary columns once all grid columns are placed.
                    AddSummaryExpressionsToTable(Table, View)

            End Select

        Catch ex As Exception
            ' The error is recorded with the method name and Type and not rethrown, so the caller
            ' carries on with whatever columns were placed before the failure.
            GlobalVars.AddViewError(ex.Message, "InsertExpressions", Type)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the log text. The full query is shown normally and only the type when the view is
    ''' view-only or encrypted. Redacted overrides both with a fixed text. For example, Type
    ''' "Detail" with query "SELECT 1", unredacted and not view-only, gives "Sending query
    ''' Detail:SELECT 1".
    ''' </summary>
    Private Function BuildQuerySendStatement(ByVal Type As String, ByVal Query As String, Optional ByVal Redacted As Boolean = False) As String

        Dim querysendstatement As String = "Sending query " & Type & ":" & Query

        If GlobalVars.ViewOnly = True Or GlobalVars.EncryptedView = True Then
            querysendstatement = "Sending Query " & Type & "."
        End If

        If Redacted = True Then
            querysendstatement = "Query Redacted."
        End If

        Return querysendstatement

    End Function

    ''' <summary>
    ''' Splits one segment of a multi-query into its query text, result table name and optional
    ''' connection profile. Without the view's name splitter, the table is named Results plus the
    ''' segment number, for example "Results3".
    ''' </summary>
    Private Function ParseMultiQuerySegment(ByVal segment As String, ByVal segmentNumber As Integer) As MultiQuerySegmentInfo
        Dim info As New MultiQuerySegmentInfo()
        info.Query = If(segment, "")
        info.TableName = "Results" & segmentNumber.ToString()
        info.HasConnectionProfile = False
        info.ConnectionProfile = ""

        ' The splitter is found without regard to case. Only the text before the first splitter is
        ' kept as the query and the text between the first and second as the name; anything after
        ' a second splitter is dropped.
        If InStr(info.Query, GlobalVars.RunInfo.View.MultiQueryNameSplitter, vbTextCompare) <> 0 Then
            Dim tStr() As String = Split(info.Query, GlobalVars.RunInfo.View.MultiQueryNameSplitter, -1, vbTextCompare)
            info.Query = tStr(0)
            info.TableName = tStr(1).Trim()
            ' A trailing "--" or "//" comment is cut off the name, so " Orders -- monthly" becomes
            ' "Orders".
            If info.TableName.Contains("--") Then
                info.TableName = info.TableName.Substring(0, info.TableName.IndexOf("--")).Trim()
            End If
            If info.TableName.Contains("//") Then
                info.TableName = info.TableName.Substring(0, info.TableName.IndexOf("//")).Trim()
            End If
        End If

        ' The marker is parsed only from the text left before the splitter, so a marker written
        ' after the splitter ends up in the table name instead.
        Dim markerInfo = QueryConnectionMarkerResolver.Parse(info.Query)
        info.HasConnectionProfile = markerInfo.HasConnectionProfile
        info.ConnectionProfile = markerInfo.ConnectionProfile
        info.Query = markerInfo.Query
        ' Trimmed last so that whitespace left around the query by either step is removed.
        info.Query = info.Query.Trim()

        Return info
    End Function

    ''' <summary>
    ''' Rebuilds the marker info from the parsed segment and lets the resolver choose the
    ''' connection, starting from the default one. The "Multi Query n" label is passed along to
    ''' identify the segment.
    ''' </summary>
    Private Function ResolveMultiQueryConnection(ByVal defaultConnection As ConnectionSchema, ByVal segmentInfo As MultiQuerySegmentInfo, ByVal segmentNumber As Integer) As ConnectionSchema
        Return QueryConnectionMarkerResolver.ResolveConnection(
            defaultConnection,
            New QueryConnectionMarkerInfo() With {
                .Query = segmentInfo.Query,
                .HasConnectionProfile = segmentInfo.HasConnectionProfile,
                .ConnectionProfile = segmentInfo.ConnectionProfile
            },
            "Multi Query " & segmentNumber)
    End Function

    'Summary Fill
    Private Sub FillSummaryTable(ByVal Con As ConnectionSchema, ByVal Type As String, ByVal Table As DataTable, Optional ByVal Redacted As Boolean = False)

        ' With saved data no query runs, but the abort check and the binding below still happen.
        If GlobalVars.HasSavedData = False Then
            ' Checked before sending, so an abort prevents the query from starting.
            If GlobalVars.AppConnections.SearchAbortRequested Then
                Throw New OperationCanceledException("Search aborted by user.")
            End If

            Dim querysendstatement As String = BuildQuerySendStatement(Type, Con.CmdFillSummary.CommandText, Redacted)

            WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, querysendstatement, False, "FillSummaryTable", "Info", 82, Con)

            ' Cleared in Finally, so the flag does not stay set when FillSummary throws.
            Con.SearchQueryActive = True
            Try
                Con.FillSummary(Table)
            Finally
                Con.SearchQueryActive = False
            End Try
        End If
        ' Checked again after the fill. An abort that arrived meanwhile throws before TableFilled
        ' and bs change, so the caller sees a cancellation instead of a result.
        If GlobalVars.AppConnections.SearchAbortRequested Then
            Throw New OperationCanceledException("Search aborted by user.")
        End If
        TableFilled = True
        ' Binds the Results entry for this connection; Table, filled above, is not what bs
        ' receives.
        bs.DataSource = GlobalVars.AppConnections.Results(Con.ConnectionName)

    End Sub

    'Detail Fill
    Private Sub FillTable(ByVal Con As ConnectionSchema, ByVal Type As String, Optional ByVal Redacted As Boolean = False)

        ' Saved detail data is passed to UpdateResults under the connection name instead of
        ' running a query.
        If GlobalVars.HasSavedData = True Then
            GlobalVars.AppConnections.UpdateResults(RunInfo.View.SavedDetailData, Con.ConnectionName)
        Else
            If GlobalVars.AppConnections.SearchAbortRequested Then
                Throw New OperationCanceledException("Search aborted by user.")
            End If
            Dim querysendstatement As String = BuildQuerySendStatement(Type, Con.Query, Redacted)

            WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, querysendstatement, False, "FillTable", "Info", 80, Con)
            ' NewResults is called for the connection before FillDetail writes into its Results
            ' entry.
            GlobalVars.AppConnections.NewResults(Con.ConnectionName)

            Con.SearchQueryActive = True
            Try
                Con.FillDetail(GlobalVars.AppConnections.Results(Con.ConnectionName), Con.Query)
            Finally
                Con.SearchQueryActive = False
            End Try
        End If
        ' As in FillSummaryTable, an abort during the fill throws before TableFilled and the
        ' binding are updated.
        If GlobalVars.AppConnections.SearchAbortRequested Then
            Throw New OperationCanceledException("Search aborted by user.")
        End If
        TableFilled = True

        bs.DataSource = GlobalVars.AppConnections.Results(Con.ConnectionName)


    End Sub

    'Detail Fill
    Private Sub FillTable(ByVal Con As ConnectionSchema, ByVal Type As String, ByVal Query As String, ByVal i As Integer, Optional ByVal Redacted As Boolean = False)

        ' Used for one query of several. It takes the query text explicitly and an index i, which
        ' controls the delay below.
        If GlobalVars.HasSavedData = True Then
            GlobalVars.AppConnections.UpdateResults(RunInfo.View.SavedDetailData, Con.ConnectionName)
        Else
            If GlobalVars.AppConnections.SearchAbortRequested Then
                Throw New OperationCanceledException("Search aborted by user.")
            End If
            Dim querysendstatement As String = BuildQuerySendStatement(Type, Query, Redacted)

            WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, querysendstatement, False, "FillTable", "Info", 81, Con)

            ' QueryDelay is in seconds. With QueryDelay 2, each query with i above 0 waits 2000 ms
            ' first, while the query with i = 0 runs at once. Sleep blocks the calling thread.
            If GlobalVars.VDMSettings.QueryDelay > 0 Then
                If i > 0 Then
                    System.Threading.Thread.Sleep(GlobalVars.VDMSettings.QueryDelay * 1000)
                End If
            End If

            Con.SearchQueryActive = True
            Try
                ' Unlike the overload above, NewResults is not called here, so Query's rows go
                ' into the connection's Results entry as it stands.
                Con.FillDetail(GlobalVars.AppConnections.Results(Con.ConnectionName), Query)
            Finally
                Con.SearchQueryActive = False
            End Try
        End If
        ' An abort requested during the delay or the fill throws here, before TableFilled and bs
        ' are updated.
        If GlobalVars.AppConnections.SearchAbortRequested Then
            Throw New OperationCanceledException("Search aborted by user.")
        End If
        TableFilled = True

        bs.DataSource = GlobalVars.AppConnections.Results(Con.ConnectionName)

    End Sub

End Class
