' Builds computed columns for a grid view and its data table from the view's stored expressions.
' Each ViewExpressions entry is split on Chr(8), and the part after it names an expression. The
' definition is read either from the view itself or from a .SQL file in the formulas directory.
' Detail expressions become unbound grid columns with view parameter values substituted into them.
' Summary expressions get unbound grid columns and also data columns, which preCalc and
' InsertPreCalcExpressions add so that every referenced expression gets its column before the
' expression that uses it.
Option Compare Text

Imports System.Drawing.Printing
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Data.OleDb
Imports System.Security
Imports DevExpress.Utils
Imports DevExpress.Dashboard
Imports DevExpress.Dashboard.Win
Imports VDM.CustomDashboardItemFilters
Imports DevExpress.LookAndFeel
Imports DevExpress.XtraGrid.Views.Base
Imports Oracle.ManagedDataAccess.Client
Imports System.ServiceProcess
Imports System.Management
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports NAudio.Wave
Imports NAudio.CoreAudioApi

Namespace VDM
Partial Public Class VDMMain

    ''' <summary>
    ''' Works in two passes over the summary expressions. The first pass adds a column at index
    ''' Columns.Count - 1 for each expression that names no other view expression. The second pass
    ''' handles the rest, inserting their dependencies first. It returns the table that the last
    ''' InsertColumn call returned.
    ''' </summary>
    Private Function preCalc(ByVal summaryTable As DataTable, ByVal view As ColumnView) As DataTable
        Dim predCalcIf As New List(Of String)
        Dim predCalcNoIf As New List(Of String)
        For y As Integer = 0 To Functions.VDMFunctions.ViewExpressions.Count - 1
            ' item(1) is the text after the first Chr(8). An entry without Chr(8) throws here.
            Dim item As String() = Split(Functions.VDMFunctions.ViewExpressions(y), Chr(8), , CompareMethod.Text)
            Dim EX As New VDMExpression
            If Functions.VDMFunctions.DataSource.View.EmbedExpressions Then
                EX = Functions.VDMFunctions.ReturnEmbeddedExpression(Functions.VDMFunctions.DataSource.View, item(1))
            Else
                ' The file path is the formulas directory, then the database name, then "NULL",
                ' then the expression name and ".SQL". For a name Margin, the path ends in
                ' NULLMargin.SQL.
                EX = Functions.VDMFunctions.ReturnSQLExpression(Functions.VDMFunctions.Data.DefaultFormulasDirectory & Functions.VDMFunctions.Database.ReturnDatabase(Functions.VDMFunctions.TrimViewName(Functions.VDMFunctions.DataSource.View, item(1))) & "NULL" & item(1) & ".SQL", item(1))
            End If
            Dim par As New List(Of String)
            If EX.SummaryExpression Then
                Dim expression As String = EX.Expression
                ' Every entry is scanned, the current one included. par only records whether an
                ' entry is referenced, once each, not how many times.
                For i As Integer = 0 To Functions.VDMFunctions.ViewExpressions.Count - 1
                    ' The whole entry, Chr(8) included, is matched case-insensitively as literal
                    ' text, and a match inside a longer name also counts as a reference.
                    Dim m As System.Text.RegularExpressions.Match = Regex.Match(expression, Regex.Escape(Functions.VDMFunctions.ViewExpressions(i)), RegexOptions.IgnoreCase)
                    If m.Success Then
                        If par.Contains(Functions.VDMFunctions.ViewExpressions(i)) Then
                        Else
                            par.Add(Functions.VDMFunctions.ViewExpressions(i))
                        End If
                    End If
                Next
                ' An expression with no references gets its column only when the table has rows.
                ' With an empty table it is neither added nor recorded.
                If par.Count = 0 Then
                    Dim cnt As Integer = 0
                    If summaryTable.Rows.Count > 0 Then
                        Dim dc As New DataColumn With {.ColumnName = Functions.VDMFunctions.ViewExpressions(y), .DataType = System.Type.GetType(EX.DataType)}
                        summaryTable = InsertColumn(summaryTable, view, summaryTable.Columns.Count - 1, dc)
                        predCalcNoIf.Add(Functions.VDMFunctions.ViewExpressions(y))
                    End If
                Else
                    ' Expressions that reference others are held back for the second pass, so that
                    ' their dependencies can be placed first.
                    predCalcIf.Add(Functions.VDMFunctions.ViewExpressions(y))
                End If
            End If
        Next

        For xx As Integer = 0 To predCalcIf.Count - 1
            Dim item As String() = Split(predCalcIf(xx), Chr(8), , CompareMethod.Text)
            Dim EX As New VDMExpression
            If Functions.VDMFunctions.DataSource.View.EmbedExpressions Then
                EX = Functions.VDMFunctions.ReturnEmbeddedExpression(Functions.VDMFunctions.DataSource.View, item(1))
            Else
                EX = Functions.VDMFunctions.ReturnSQLExpression(Functions.VDMFunctions.Data.DefaultFormulasDirectory & Functions.VDMFunctions.Database.ReturnDatabase(Functions.VDMFunctions.TrimViewName(Functions.VDMFunctions.DataSource.View, item(1))) & "NULL" & item(1) & ".SQL", item(1))
            End If
            Dim par As New List(Of String)
            If EX.SummaryExpression Then
                Dim expression As String = EX.Expression
                ' Only the held-back expressions are searched here, because those with no
                ' references already got their columns in the first pass.
                For i As Integer = 0 To predCalcIf.Count - 1
                    Dim m As System.Text.RegularExpressions.Match = Regex.Match(expression, Regex.Escape(predCalcIf(i)), RegexOptions.IgnoreCase)
                    If m.Success Then
                        If par.Contains(predCalcIf(i)) Then
                        Else
                            par.Add(predCalcIf(i))
                        End If
                    End If
                Next
                ' The recursive call inserts the referenced expressions first. predCalcNoIf is the
                ' shared record of names already inserted, so an expression reached through
                ' several dependents is added once.
                InsertPreCalcExpressions(par, predCalcNoIf, summaryTable, view)
                Dim cnt As Integer = 0
                ' This skips a name that was already inserted, for example by the recursion of an
                ' earlier item in this loop.
                If summaryTable.Rows.Count > 0 And Not predCalcNoIf.Contains(predCalcIf(xx)) Then
                    Dim col As DataColumn = New DataColumn With {.ColumnName = predCalcIf(xx), .DataType = System.Type.GetType(EX.DataType)}
                    summaryTable = InsertColumn(summaryTable, view, summaryTable.Columns.Count - 1, col)
                    predCalcNoIf.Add(predCalcIf(xx))
                End If
            End If
        Next
        Return summaryTable
    End Function

    ''' <summary>
    ''' Inserts the columns for pred depth-first, so that each expression's own references come
    ''' before it. predName is shared by every level of recursion and records what is already
    ''' inserted. Unlike preCalc, this does not check SummaryExpression.
    ''' </summary>
    Private Sub InsertPreCalcExpressions(ByVal pred As List(Of String), ByVal predName As List(Of String), summaryTable As DataTable, view As ColumnView)
        For xx As Integer = 0 To pred.Count - 1
            Dim item As String() = Split(pred(xx), Chr(8), , CompareMethod.Text)
            Dim EX As New VDMExpression
            If Functions.VDMFunctions.DataSource.View.EmbedExpressions Then
                EX = Functions.VDMFunctions.ReturnEmbeddedExpression(Functions.VDMFunctions.DataSource.View, item(1))
            Else
                EX = Functions.VDMFunctions.ReturnSQLExpression(Functions.VDMFunctions.Data.DefaultFormulasDirectory & Functions.VDMFunctions.Database.ReturnDatabase(Functions.VDMFunctions.TrimViewName(Functions.VDMFunctions.DataSource.View, item(1))) & "NULL" & item(1) & ".SQL", item(1))
            End If
            Dim par As New List(Of String)
            Dim expression As String = EX.Expression
            ' The reference search covers only the names passed in, so each recursive call works
            ' on a subset of its caller's list.
            For i As Integer = 0 To pred.Count - 1
                Dim m As System.Text.RegularExpressions.Match = Regex.Match(expression, Regex.Escape(pred(i)), RegexOptions.IgnoreCase)
                If m.Success Then
                    If par.Contains(pred(i)) Then
                    Else
                        par.Add(pred(i))
                    End If
                End If
            Next
            ' Dependencies are inserted before the column for pred(xx) is placed.
            InsertPreCalcExpressions(par, predName, summaryTable, view)
            Dim cnt As Integer = 0
            If summaryTable.Rows.Count > 0 And Not predName.Contains(pred(xx)) Then
                ' The first row's cells hold expression names marked with "[". A cell "[Margin"
                ' matches Name Margin, without regard to case because of Option Compare Text. Its
                ' index gives the position of the column to replace.
                Dim dr As DataRow = summaryTable.Rows(0)
                For y As Integer = 0 To dr.ItemArray.Count - 1
                    If dr(y).ToString().Replace("[", "") = "" & EX.Name Then
                        cnt = y
                        Exit For
                    End If
                Next
                Try
                    ' If no cell in the first row matched, nothing is removed and the column is
                    ' added at the index preCalc uses. A failed removal is ignored and the insert
                    ' still runs.
                    If dr(cnt).ToString().Replace("[", "") = "" & EX.Name Then
                        summaryTable.Columns.RemoveAt(cnt)
                    Else
                        cnt = summaryTable.Columns.Count - 1
                    End If
                Catch exc As Exception
                End Try
                Dim col As DataColumn = New DataColumn With {.ColumnName = pred(xx), .DataType = System.Type.GetType(EX.DataType)}
                summaryTable = InsertColumn(summaryTable, view, cnt, col)
                predName.Add(pred(xx))
            End If

        Next
    End Sub


    ''' <summary>
    ''' Adds computed grid columns for Type "Detail" or "Summary" and then calls the matching
    ''' pre-calculation routine. Any other Type only renames columns. Any exception in the body is
    ''' caught and ignored, which silently ends processing of the remaining expressions.
    ''' </summary>
    Public Sub InsertExpressions(Type As String, View As ColumnView, Table As DataTable)
        Try
            For Each column As DataColumn In Table.Columns
                ' A name such as "[Total[" becomes "Total". A name that is just "[" gives
                ' Substring a length of -1 and throws, and the outer catch then ends the whole
                ' run.
                If column.ColumnName.StartsWith("[") And column.ColumnName.EndsWith("[") Then column.ColumnName = column.ColumnName.Substring(1, column.ColumnName.Length - 2)
            Next
            Select Case Type
                Case "Detail"
                    For xx As Integer = 0 To Functions.VDMFunctions.ViewExpressions.Count - 1
                        Dim item As String() = Split(Functions.VDMFunctions.ViewExpressions(xx), Chr(8), , CompareMethod.Text)
                        Dim EX As New VDMExpression
                        If Functions.VDMFunctions.DataSource.View.EmbedExpressions Then
                            EX = Functions.VDMFunctions.ReturnEmbeddedExpression(Functions.VDMFunctions.DataSource.View, item(1))
                        Else
                            EX = Functions.VDMFunctions.ReturnSQLExpression(Functions.VDMFunctions.Data.DefaultFormulasDirectory & Functions.VDMFunctions.Database.ReturnDatabase(Functions.VDMFunctions.TrimViewName(Functions.VDMFunctions.DataSource.View, item(1))) & "NULL" & item(1) & ".SQL", item(1))
                        End If
                        If EX.DetailExpression Then
                            Dim expression As String = EX.Expression
                            ' The field name carries the same "[" mark as the first-row cells, so
                            ' a later call can find this column's position again.
                            Dim col As New DevExpress.XtraGrid.Columns.GridColumn With {.FieldName = "[" & EX.Name, .UnboundType = DevExpress.Data.UnboundColumnType.Object, .Visible = True}
                            col.Caption = col.FieldName.ToString
                            ' The 50-unit base width is scaled. If ReturnScalingFactor returns
                            ' 1.5, the width is 75.
                            col.Width = 50 * Functions.VDMFunctions.ReturnScalingFactor
                            If expression.Contains("##?") Then
                                Dim textCopy As String = expression
                                ' Placeholders are taken in order: y = 0 fills placeholder 1, y =
                                ' 1 fills placeholder 2, and so on.
                                Dim noParams As Integer = GetExpressionParameterCount(expression, "?"c)
                                For y As Integer = 0 To noParams - 1
                                    For i As Integer = 0 To Functions.VDMFunctions.DataSource.View.Parameters.Count - 1
                                        Dim param As ViewParameter = Functions.VDMFunctions.DataSource.View.Parameters(i)
                                        ' The lookarounds require the expression name as a whole
                                        ' word in the parameter name. "Net Margin ##?1" matches
                                        ' Margin, but "Net Margins ##?1" does not.
                                        If Regex.IsMatch(param.Name, "(?<!\w)" & Regex.Escape(EX.Name) & "(?!\w)") Then
                                            Dim paramname As String() = param.Name.Split(" ")
                                            ' The third space-separated word, stripped of "##?",
                                            ' is compared as a number with y + 1. For "Net Margin
                                            ' ##?1" that word is 1. A matching name with fewer
                                            ' than three words, or with non-numeric text there,
                                            ' throws into the outer catch.
                                            If y + 1 = paramname(2).Replace("##?", "") Then
                                                ' ChangeCharacter always gets the position of the
                                                ' first remaining "##?". If no parameter matches a
                                                ' given number, that slot stays first, and the next
                                                ' number's value goes into it.
                                                Dim indx As Integer = expression.IndexOf("##?")
                                                expression = ChangeCharacter(expression, param.Value, indx)
                                                Exit For
                                            End If
                                        End If
                                    Next
                                Next
                            End If

                            col.UnboundExpression = expression
                            Dim cnt As Integer = 0
                            ' Columns are placed only when the table has rows, because the
                            ' position comes from the first row.
                            If Table.Rows.Count > 0 Then
                                Dim dr As DataRow = Table.Rows(0)
                                For y As Integer = 0 To dr.ItemArray.Count - 1
                                    If dr(y).ToString().Replace("[", "") = "" & EX.Name Then
                                        cnt = y
                                        Exit For
                                    End If
                                Next
                                Try
                                    ' If no cell matched, cnt is still 0 and this check fails, so
                                    ' the column is added at Table.Columns.Count - 1. On a match,
                                    ' only the grid column is removed and the data column stays.
                                    If dr(cnt).ToString().Replace("[", "") = "" & EX.Name Then
                                        View.Columns.RemoveAt(cnt)
                                    Else
                                        cnt = Table.Columns.Count - 1
                                    End If
                                Catch exc As Exception
                                End Try

                                Dim dc As New DataColumn With {.ColumnName = Functions.VDMFunctions.ViewExpressions(xx), .DataType = System.Type.GetType(EX.DataType)}
                                InsertViewColumn(View, col, cnt)
                            End If
                        Else
                            ' An expression that is not a detail expression has any existing
                            ' column removed from both the table and the view at the index of the
                            ' matched cell.
                            Dim cnt As Integer = 0
                            If Table.Rows.Count > 0 Then
                                Dim dr As DataRow = Table.Rows(0)
                                For y As Integer = 0 To dr.ItemArray.Count - 1
                                    If dr(y).ToString().Replace("[", "") = "" & EX.Name Then
                                        cnt = y
                                        Exit For
                                    End If
                                Next
                                Try
                                    ' Exit Try skips both removals when the cell at cnt does not
                                    ' hold this expression's name, including the case where no
                                    ' cell matched and cnt stayed 0.
                                    If dr(cnt).ToString().Replace("[", "") <> "" & EX.Name Then Exit Try
                                    Table.Columns.RemoveAt(cnt)
                                    View.Columns.RemoveAt(cnt)
                                Catch exc As Exception
                                End Try
                            End If
                        End If
                    Next
                    ' preCalcDetail runs only after every detail grid column has been placed or
                    ' removed.
                    Dim xtable As DataTable = preCalcDetail(Table, View)

                Case "Summary"
                    For xx As Integer = 0 To Functions.VDMFunctions.ViewExpressions.Count - 1
                        Dim item As String() = Split(Functions.VDMFunctions.ViewExpressions(xx), Chr(8), , CompareMethod.Text)
                        Dim EX As New VDMExpression
                        If Functions.VDMFunctions.DataSource.View.EmbedExpressions Then
                            EX = Functions.VDMFunctions.ReturnEmbeddedExpression(Functions.VDMFunctions.DataSource.View, item(1))
                        Else
                            EX = Functions.VDMFunctions.ReturnSQLExpression(Functions.VDMFunctions.Data.DefaultFormulasDirectory & Functions.VDMFunctions.Database.ReturnDatabase(Functions.VDMFunctions.TrimViewName(Functions.VDMFunctions.DataSource.View, item(1))) & "NULL" & item(1) & ".SQL", item(1))
                        End If
                        ' Summary columns are built and have their parameters substituted in the
                        ' same way as detail columns. They are inserted at Table.Columns.Count -
                        ' 1, and no existing column is removed.
                        If EX.SummaryExpression Then
                            Dim expression As String = EX.Expression
                            Dim col As New DevExpress.XtraGrid.Columns.GridColumn With {.FieldName = "[" & EX.Name, .UnboundType = DevExpress.Data.UnboundColumnType.Object, .Visible = True}
                            col.Caption = col.FieldName.ToString
                            col.Width = 50 * Functions.VDMFunctions.ReturnScalingFactor
                            If expression.Contains("##?") Then
                                Dim textCopy As String = expression
                                Dim noParams As Integer = GetExpressionParameterCount(expression, "?"c)
                                For y As Integer = 0 To noParams - 1
                                    For i As Integer = 0 To Functions.VDMFunctions.DataSource.View.Parameters.Count - 1
                                        Dim param As ViewParameter = Functions.VDMFunctions.DataSource.View.Parameters(i)
                                        If Regex.IsMatch(param.Name, "(?<!\w)" & Regex.Escape(EX.Name) & "(?!\w)") Then
                                            Dim paramname As String() = param.Name.Split(" ")
                                            If y + 1 = paramname(2).Replace("##?", "") Then
                                                Dim indx As Integer = expression.IndexOf("##?")
                                                expression = ChangeCharacter(expression, param.Value, indx)
                                                Exit For
                                            End If
                                        End If
                                    Next
                                Next
                            End If

                            col.UnboundExpression = expression
                            Dim cnt As Integer = 0
                            If Table.Rows.Count > 0 Then
                                Dim dc As New DataColumn With {.ColumnName = Functions.VDMFunctions.ViewExpressions(xx), .DataType = System.Type.GetType(EX.DataType)}
                                InsertViewColumn(View, col, Table.Columns.Count - 1)
                            End If
                        End If
                    Next
                    ' Data columns for summary expressions are added only after all the grid
                    ' columns, with dependencies ordered by preCalc.
                    Dim xtable As DataTable = preCalc(Table, View)

            End Select
        Catch ex As Exception
        End Try

    End Sub

End Class
End Namespace
