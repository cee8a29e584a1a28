' Prepares each connection's data for a view search on the main form and adds calculated columns
' to multi-sheet report results. FillData waits for the connection to be free, registers it in
' ConnectionsInSearch, may test and reopen it, and then hands it to ResolveView. ResolveView
' fetches defined-field values and substitutes them into parameters and queries; on the reload
' path it loads file tables into SQL Server, prepares the query and sets up the progress bar.
' ResolveMultiSheetExpression adds formula columns in two passes, first those that use no other
' variable and then those that do. Option Compare Text makes every "=" string comparison here
' case-insensitive, but not String.Contains or String.Replace.
Option Compare Text

Imports DevExpress.Data
Imports DevExpress.Utils
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraEditors
Imports System.ComponentModel
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraNavBar
Imports System.Xml
Imports System.Data.SqlClient


Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Read by ResolveView: when False, or during an external search, only placeholder substitution
    ''' runs; only when True does ResolveView take the WinView/PrepareQuery path.
    ''' </summary>
    Private reloadReports As Boolean

    ''' <summary>
    ''' For ExternalDB2828 connections, replaces every occurrence of each defined field's QueryValue
    ''' in the view's parameter values. Parameters with no value are skipped, and any exception is
    ''' passed on to the caller.
    ''' </summary>
    Private Sub ResolveExpression(ByVal Con As ConnectionSchema)
        Try
            Dim view As ViewInfo = SearchDefinitions.Sheet.View

            If Con.DConnection.Type = "ExternalDB2828" Then
                Dim DBFs As List(Of VDMDefinedField) = DefinedFields.GetDefinedExternalFields(Con)

                For Each DBF As VDMDefinedField In DBFs
                    For i As Integer = 0 To view.Parameters.Count - 1
                        ' String.Contains and Replace compare ordinally, so placeholders must
                        ' match case exactly, unlike the Type check above. Example: a value "id =
                        ' {X}" with QueryValue "{X}" and Value "5" becomes "id = 5".
                        If view.Parameters(i).Value IsNot Nothing AndAlso view.Parameters(i).Value.Contains(DBF.QueryValue) Then view.Parameters(i).Value = view.Parameters(i).Value.Replace(DBF.QueryValue, DBF.Value)
                    Next
                Next
            End If
        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Resolves one connection's view: values are fetched first so ResolveExpression substitutes
    ''' current values, and CheckCodeBeforeSearch sees parameters that are already substituted.
    ''' </summary>
    Private Sub ResolveView(ByVal Con As ConnectionSchema)
        GetVDMDefinedFieldValues(Con)
        ResolveExpression(Con)
        CheckCodeBeforeSearch(Con)
        ' Or does not short-circuit; either condition alone limits this call to text substitution
        ' in the query and the shared validation query, with no PrepareQuery or progress bar.
        If (SearchDefinitions.ExternalSearch = True) Or (reloadReports = False) Then
            If Con.DConnection.Type = "ExternalDB2828" Then
                Dim DBFs As List(Of VDMDefinedField) = DefinedFields.GetDefinedExternalFields(Con)
                For Each DBF As VDMDefinedField In DBFs
                    If Con.Query.Contains(DBF.QueryValue) Then Con.Query = Con.Query.Replace(DBF.QueryValue, DBF.Value)
                    If SearchDefinitions.ValidationQuery.Contains(DBF.QueryValue) Then
                        SearchDefinitions.ValidationQuery = SearchDefinitions.ValidationQuery.Replace(DBF.QueryValue, DBF.Value)
                    End If
                Next
            End If
        Else
            If Con.ConnectionName = "WinView" Then
                Dim view As ViewInfo = SearchDefinitions.Sheet.View
                For i As Integer = 0 To view.ReportTables.Count - 1
                    If view.ReportTables(i).Connection = "WinView" Then
                        ' Each WinView report table counts once toward DBF usage.
                        SearchDefinitions.UsageInfo.DBFUsed += 1

                        Dim table As FileTable = GetFileTable(view.ReportTables(i).TableName)
                        ' Con.DataFileInfo is reassigned for each WinView table, so with several
                        ' tables the connection ends up holding the last one.
                        Con.DataFileInfo = table

                        ' Only parameters of Type "DBF" apply, and DialogType picks the field: a
                        ' single file, a newline-separated list, or a directory.
                        For Each par As ViewParameter In view.Parameters
                            If par.Type = "DBF" Then
                                Select Case par.DialogType
                                    Case "DBF"
                                        Con.DataFileInfo.Location = par.Value
                                    Case "GRID"
                                        ' Example: "a.dbf" & vbNewLine & "b.dbf" gives two
                                        ' locations.
                                        Con.DataFileInfo.Locations = Split(par.Value, vbNewLine, -1, CompareMethod.Text)
                                    Case "DIR"
                                        Con.DataFileInfo.Directory = par.Value
                                End Select
                            End If
                        Next


                        ' The SQL table is rebuilt only when the table asks for a refresh and a
                        ' SQL database name is configured; otherwise the existing table is queried
                        ' as it is.
                        If table.RefreshOnViewSearch Then
                            If (SearchDefinitions.dsSearch.SQLDatabase <> "") Then
                                SearchDefinitions.UpdateTaskStatus(SearchDefinitions.gSearchTaskNum, "", "Refreshing table " & view.ReportTables(i).TableName & "...", False, "", "INFO", 50016, Con)
                                ' Steps run in this order: the table is recreated empty, its
                                ' templates are recorded, the file is imported, and then indexes
                                ' are built over the loaded rows.
                                SearchDefinitions.CreateTable(CType(Con.DConnection.Connection, SqlConnection), view.ReportTables(i).TableName)
                                If Not table.Templates = "" Then
                                    SearchDefinitions.TemplateList.Add(table.Templates)
                                End If
                                table.ImportFileToTable()
                                CreateTableIndexes(table.Name, table, CType(Con.DConnection.Connection, SqlConnection))
                            End If
                        End If
                    End If
                Next
            End If
            ' Runs for every connection that reaches this branch, whether or not it is WinView.
            PrepareQuery(Con)
            ' Multi-sheet searches get no progress bar here; a summary-only view keeps the marquee
            ' style.
            If SearchDefinitions.MultiSheetSearch = False Then
                Dialogs.InitializeProgressBar("Searching...", Con.Result)
                If Not SearchDefinitions.Sheet.View.SummaryOnlyView Then
                    Dialogs.SetProgressBarMarquee(False)
                End If
            End If


            ' For multi-sheet searches, saved entries of the form "name%~%value" are copied onto
            ' the current view's parameters. For example, "Region%~%North" sets Region to North,
            ' and the first matching entry wins.
            Try
                Dim currentView As ViewInfo = SearchDefinitions.Sheet.ReturnView()
                If SearchDefinitions.MultiSheetSearch Then
                    For i As Integer = 0 To currentView.Parameters.Count - 1
                        Dim par As ViewParameter = currentView.Parameters(i)
                        For j As Integer = 0 To SearchDefinitions.Sheet.View.SavedParameters.Count - 1
                            Dim test() As String = Split(SearchDefinitions.Sheet.View.SavedParameters(j), "%~%", -1, CompareMethod.Text)
                            ' An entry without "%~%" makes test(1) throw; the empty Catch swallows
                            ' it and stops the remaining copying.
                            If test(0) = par.Name Then
                                par.Value = test(1)
                                Exit For
                            End If
                        Next
                    Next
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Entry point for one connection, called before its results are read.
    ''' </summary>
    Public Sub FillData(ByVal Con As ConnectionSchema)
        Dim tries As Integer = 0
        Dim connectionTimedOut As Boolean = False
        ' Polls at most 30 times with 2-second sleeps (about 60 seconds) while another search
        ' holds the connection.
        While SearchDefinitions.SearchFunctions.ConnectionInUse(Con)
            If tries = 30 Then
                connectionTimedOut = True
                Exit While
            End If
            SearchDefinitions.UpdateTaskStatus(SearchDefinitions.gSearchTaskNum, SearchDefinitions.Sheet.View.ViewName, "Connection in use, trying again...", False, "", "INFO", 90, Con)
            tries = tries + 1
            Threading.Thread.Sleep(2000)
        End While
        ' On timeout the connection is never added to ConnectionsInSearch; only an error status is
        ' posted.
        If connectionTimedOut Then
            SearchDefinitions.UpdateTaskStatus(SearchDefinitions.gSearchTaskNum, SearchDefinitions.Sheet.View.ViewName, "Connection " & Con.ConnectionName & " timed out, moving on...", False, "", "ERROR", 11257, Con)
            Exit Sub
        Else
            ' The connection is registered as in use before any resolution, so other searches
            ' calling ConnectionInUse will wait on it.
            SearchDefinitions.SearchFunctions.ConnectionsInSearch.Add(Con)

            ' Multi-sheet searches skip the connection test entirely.
            If SearchDefinitions.MultiSheetSearch Then
                ResolveView(Con)
            Else
                ' A WinView connection with an empty Type reads files, so it is resolved without
                ' any connection test.
                If Con.DConnection.Type = "" Then
                    If Con.ConnectionName = "WinView" Then
                        ResolveView(Con)
                        Exit Sub
                    End If
                End If
                ' A True result from TestConnection leads to the retry path: the connection is
                ' unregistered and the code waits 3 seconds before reopening it.
                If SearchDefinitions.SearchFunctions.TestConnection(Con.ConnectionName) Then
                    Dim removed As Boolean = SearchDefinitions.SearchFunctions.ConnectionsInSearch.Remove(Con)
                    SearchDefinitions.UpdateTaskStatus(SearchDefinitions.gSearchTaskNum, SearchDefinitions.Sheet.View.ViewName, "Connection " & Con.ConnectionName, False, "", "INFO", 27892, Con)
                    SearchDefinitions.UpdateTaskStatus(SearchDefinitions.gSearchTaskNum, SearchDefinitions.Sheet.View.ViewName, "Connection is no longer in use, Retrying connection... ", False, "", "WARNING", 91, Con)
                    System.Threading.Thread.Sleep(3000)
                    Dim completed As Boolean = SearchDefinitions.SearchFunctions.ReOpenConnection(Con.ConnectionName)
                    ' If the reopen fails, the method returns with the connection left out of
                    ' ConnectionsInSearch and ResolveView is not called.
                    If Not completed Then
                        SearchDefinitions.UpdateTaskStatus(SearchDefinitions.gSearchTaskNum, SearchDefinitions.Sheet.View.ViewName, "Connection ", False, "", "ERROR", 92, Con)
                        SearchDefinitions.UpdateTaskStatus(SearchDefinitions.gSearchTaskNum, SearchDefinitions.Sheet.View.ViewName, "Connection failed.", False, "", "WARNING", 11259, Con)
                        Exit Sub
                    Else
                        'Try to redo that connection
                        SearchDefinitions.SearchFunctions.ConnectionsInSearch.Add(Con)
                        ResolveView(Con)
                    End If
                Else
                    ResolveView(Con)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Off the UI thread, only the Add is marshalled, through the asynchronous BeginInvoke, and the
    ''' index settings are not applied. On the UI thread the new column gets AbsoluteIndex = order,
    ''' and the column at position order becomes visible at that index.
    ''' </summary>
    Private Sub AddGridColumn(ByVal cv As ColumnView, ByVal column As GridColumn, ByVal order As Integer)
        'Adds a column to the report 
        If dvgReportResults.InvokeRequired Then
            Dim result As IAsyncResult = dvgReportResults.BeginInvoke(New MethodInvoker(Sub() CType(dvgReportResults.MainView, ColumnView).Columns.Add(column)))
        Else
            Dim columnIndex As Integer = cv.Columns.Add(column)
            cv.Columns(cv.Columns.Count - 1).AbsoluteIndex = order
            cv.Columns(order).VisibleIndex = order

        End If
    End Sub

    ''' <summary>
    ''' Pass one puts each formula variable into summaryCols (it uses no other variable) or
    ''' detailCols; pass two fills the detail ones through FillMultiSheetFormReports.
    ''' </summary>
    Private Function ResolveMultiSheetExpression(ByVal dt As DataTable, ByVal cv As ColumnView) As DataTable

        'Description: Adds calculated columns to the report based on excel style formulas


        Dim detailCols As New List(Of String)
        Dim summaryCols As New List(Of String)
        For c As Integer = 0 To SearchDefinitions.Variables.Count - 1
            ' Element 1 of each "%%"-separated variable entry is the formula name used to load its
            ' expression.
            Dim columnInfo As String() = Split(SearchDefinitions.Variables(c), "%%", -1, CompareMethod.Text)
            Dim expr As New VDMExpression
            If SearchDefinitions.Sheet.View.EmbedExpressions Then
                expr = SearchDefinitions.BuildExpressionFromXmlView(SearchDefinitions.Sheet.View, columnInfo(1))
            Else
                ' The external formula file path is DefaultFormulasDirectory, then the database
                ' for the formula's version, then "\", the name and ".XML".
                expr = SearchDefinitions.BuildExpressionFromXml(SearchDefinitions.dsSearch.DefaultFormulasDirectory & SearchDefinitions.SearchFunctions.ReturnDatabase(SearchDefinitions.ReturnVersionNumber(SearchDefinitions.Sheet.View, columnInfo(1))) & "\" & columnInfo(1) & ".XML", columnInfo(1))
            End If


            ' Each variable string is used as a regex pattern, case-insensitive, against the
            ' expression to find which variables it references.
            Dim varList As New List(Of String)
            ' Expressions not flagged DetailExpression are skipped in both passes.
            If expr.DetailExpression Then
                Dim expression As String = expr.Expression
                For i As Integer = 0 To SearchDefinitions.Variables.Count - 1
                    Dim match As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(expression, SearchDefinitions.Variables(i), Text.RegularExpressions.RegexOptions.IgnoreCase)
                    If match.Success Then
                        If Not varList.Contains(SearchDefinitions.Variables(i)) Then
                            varList.Add(SearchDefinitions.Variables(i))
                        End If
                    End If
                Next
                ' A summary column is created only when the expression references no variable and
                ' dt has rows. With no rows, nothing is added and the variable is not recorded in
                ' either list.
                If varList.Count = 0 Then
                    Dim colIndex As Integer = 0
                    If dt.Rows.Count > 0 Then
                        Dim row As DataRow = dt.Rows(0)
                        For i As Integer = 0 To row.ItemArray.Count - 1
                            ' The placeholder column is the first cell in row 0 whose text, after
                            ' turning "]" into "[", equals "[" & name, for example "]Total" for
                            ' the name Total. With no match, colIndex stays 0 and column 0 is
                            ' replaced.
                            If row(i).ToString.Replace("]", "[") = "[" & expr.Name Then
                                colIndex = i
                                Exit For
                            End If
                        Next
                        Try
                            ' A failed removal, such as on a table with no columns, is ignored and
                            ' the new column is still added.
                            dt.Columns.RemoveAt(colIndex)
                        Catch ex As Exception

                        End Try
                        Dim newCol As New DataColumn With {
                       .ColumnName = SearchDefinitions.Variables(c),
                       .DataType = Type.GetType(expr.DataType)
                   }
                        ' AddColumn returns the table that is used from here on.
                        dt = AddColumn(dt, cv, colIndex, newCol)

                        summaryCols.Add(SearchDefinitions.Variables(c))

                    End If
                Else
                    ' Variables that reference other variables are deferred to the second pass.
                    detailCols.Add(SearchDefinitions.Variables(c))
                End If
            End If
        Next

        For c As Integer = 0 To detailCols.Count - 1
            Dim columnInfo As String() = Split(detailCols(c), "%%", -1, CompareMethod.Text)
            Dim expr As New VDMExpression
            If SearchDefinitions.Sheet.View.EmbedExpressions Then
                expr = SearchDefinitions.BuildExpressionFromXmlView(SearchDefinitions.Sheet.View, columnInfo(1))
            Else
                expr = SearchDefinitions.BuildExpressionFromXml(SearchDefinitions.dsSearch.DefaultFormulasDirectory & SearchDefinitions.SearchFunctions.ReturnDatabase(SearchDefinitions.ReturnVersionNumber(SearchDefinitions.Sheet.View, columnInfo(1))) & "\" & columnInfo(1) & ".XML", columnInfo(1))
            End If

            Dim detailColList As New List(Of String)
            If expr.DetailExpression Then
                Dim expression As String = expr.Expression

                ' Only detail variables are matched here; the summary columns are passed alongside
                ' them.
                For i As Integer = 0 To detailCols.Count - 1
                    Dim match As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(expression, detailCols(i), Text.RegularExpressions.RegexOptions.IgnoreCase)

                    If match.Success Then
                        If Not detailColList.Contains(detailCols(i)) Then
                            detailColList.Add(detailCols(i))
                        End If
                    End If
                Next

                ' summaryCols grows during this loop, so later formulas can use columns that
                ' earlier iterations added.
                Call FillMultiSheetFormReports(detailColList, summaryCols, dt, cv)
                Dim colIndex As Integer = 0
                ' And evaluates both sides; a variable already in summaryCols keeps its existing
                ' column and is not replaced again.
                If dt.Rows.Count > 0 And Not summaryCols.Contains(detailCols(c)) Then
                    Dim row As DataRow = dt.Rows(0)
                    For i As Integer = 0 To row.ItemArray.Count - 1
                        If row(i).ToString.Replace("]", "[") = "[" & expr.Name Then
                            colIndex = i
                            Exit For
                        End If
                    Next
                    Try
                        dt.Columns.RemoveAt(colIndex)
                    Catch ex As Exception

                    End Try
                    Dim newCol As New DataColumn With {
    .ColumnName = detailCols(c),
    .DataType = Type.GetType(expr.DataType)
}
                    dt = AddColumn(dt, cv, colIndex, newCol)
                    ' Recording the column as a summary prevents it from being added twice and
                    ' makes it available to later formulas.
                    summaryCols.Add(detailCols(c))

                End If
            End If
        Next

        ' The returned table may be a different instance from the dt passed in, because of the
        ' AddColumn reassignments.
        Return dt
    End Function

End Class
End Namespace
