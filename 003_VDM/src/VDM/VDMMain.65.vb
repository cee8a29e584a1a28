' Lets the user edit the formula behind the selected summary grid column from a ribbon button,
' then rebuilds the grid around the edited column. The click handler saves the active filter and
' sort order first. For template formula columns it then loads the stored expression, opens the
' unbound expression editor and swaps the backing data column. It saves the edited text to the
' view's embedded expressions and/or a formula file, then restores filter and sorting on the
' rebound grid. Expressions must name a column of the summary view, and Option Compare Text makes
' the = string comparisons here case-insensitive, including the embedded-name match and the "Yes"
' response check.
Option Compare Text
Imports System.Xml.Serialization
Imports DevExpress.XtraBars.Helpers
Imports DevExpress.XtraEditors
Imports DevExpress.XtraPivotGrid
Imports DevExpress.DashboardCommon
Imports DevExpress.DashboardWin
Imports DevExpress.XtraBars
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.UI
Imports System.IO
Imports DevExpress.Data
Imports System.Data.Odbc
Imports DevExpress.Utils
Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "Expressions"

    ''' <summary>
    ''' Every branch indexes DvgSummaryView.Columns with Expressions, so it must hold the field name
    ''' of an existing summary column when the button is clicked.
    ''' </summary>
    Private Sub btnEditExpressionSummary_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnEditExpressionSummary.ItemClick
        ' The view is cast again on each click so the steps below act on the grid's current main
        ' view.
        DvgSummaryView = DirectCast(dvgSummary.MainView, ColumnView)
        Try
            ' The counter goes up before any check, so attempts that end in the not-allowed
            ' message or in an error are counted too.
            CurrentUsage.ExpressionsEdited += 1
            ' Filter and sort state is kept by field name because PopulateColumns and ClearSorting
            ' below rebuild the grid columns and drop their sorting, so references to the old
            ' GridColumn objects could not be reused.
            Dim CurrentFilterText As String = DvgSummaryView.ActiveFilterString
            Dim Sorting As New List(Of ColumnSorting_Class)
            For t As Integer = 0 To DvgSummaryView.SortInfo.Count - 1
                ' A merged sort entry sorts several columns as one group. Its lead column and
                ' order go in the outer record and each of its Columns goes in a member record, so
                ' the restore loop can rebuild it as a single GridMergedColumnSortInfo.
                If TypeOf DvgSummaryView.SortInfo(t) Is GridMergedColumnSortInfo Then
                    Dim GridMergedInfo As GridMergedColumnSortInfo = DvgSummaryView.SortInfo(t)
                    Dim NewSortingItem As New ColumnSorting_Class With {.Column = DvgSummaryView.SortInfo(t).Column.FieldName, .SortOrder = DvgSummaryView.SortInfo(t).SortOrder}
                    For c As Integer = 0 To GridMergedInfo.Columns.Count - 1
                        Dim NewColumn As New MergedColumnSorting_Class With {.Column = GridMergedInfo.Columns(c).FieldName, .SortOrder = GridMergedInfo.Columns(c).SortOrder}
                        NewSortingItem.Columns.Add(NewColumn)
                    Next
                    Sorting.Add(NewSortingItem)
                Else
                    ' A plain sort leaves the record's Columns empty, which is how the restore
                    ' loop tells it apart from a merged one.
                    Dim NewSortingItem As New ColumnSorting_Class With {.Column = DvgSummaryView.SortInfo(t).Column.FieldName, .SortOrder = DvgSummaryView.SortInfo(t).SortOrder}
                    Sorting.Add(NewSortingItem)
                End If
            Next
            ' The "<#[" marker picks out template formula columns. Only they go through the load,
            ' rebind and save path, while other unbound columns just get the editor further down.
            If Expressions.Contains("<#[") Then
                Dim CaptionName As String = DvgSummaryView.Columns(Expressions).Caption
                ' Columns are regenerated from the current data source and sorting is cleared. The
                ' Sorting list saved above is reapplied after the grid is rebound.
                dvgSummary.MainView.PopulateColumns()
                DvgSummaryView.ClearSorting()
                ' The text after the first "<#<#" is used as the formula name. For example, the
                ' field name "<#[X<#<#Y" gives SplitString(1) = "Y". A name with no "<#<#" has no
                ' element 1, so the lookup throws and ends in the Catch.
                Dim SplitString() As String = Split(Expressions, "<#<#")
                Dim TemplateExpression As VDMExpression
                ' With embedding on and at least one embedded expression, Decrypt is given the
                ' view and the formula name. Otherwise it is given a file path made from the
                ' default formulas directory, the database returned for the view and name, a
                ' backslash, and the field name without "<#[" followed by "]>#>". For example,
                ' "<#[X<#<#Y" maps to the file name "X<#<#Y]>#>".
                If ViewManager.View.EmbedExpressions Then
                    If ViewManager.View.EmbededExpressions.Count > 0 Then
                        TemplateExpression = Decrypt(ViewManager.View, SplitString(1))
                    Else
                        TemplateExpression = Decrypt(AppSettings.DefaultFormulasDirectory & g_DevConnections.ReturnDatabase(SelectedDatabase(ViewManager.View, SplitString(1))) & "\" & Expressions.ToString.Replace("<#[", "") & "]>#>", Expressions.ToString.Replace("<#[", ""))
                    End If
                Else
                    TemplateExpression = Decrypt(AppSettings.DefaultFormulasDirectory & g_DevConnections.ReturnDatabase(SelectedDatabase(ViewManager.View, SplitString(1))) & "\" & Expressions.ToString.Replace("<#[", "") & "]>#>", Expressions.ToString.Replace("<#[", ""))
                End If
                ' The column becomes an Object unbound column holding the template text, so the
                ' editor opens prefilled. After the editor returns, its UnboundExpression is read
                ' as the user's edited formula in every save below.
                Dim SummaryColumnToEdit As GridColumn = DvgSummaryView.Columns(Expressions)
                SummaryColumnToEdit.UnboundType = DevExpress.Data.UnboundColumnType.Object
                SummaryColumnToEdit.UnboundExpression = TemplateExpression.Expression
                DvgSummaryView.ShowUnboundExpressionEditor(SummaryColumnToEdit)
                ' Only DataTable and DataView sources are rebuilt. Any other source keeps the
                ' change on the grid column alone.
                If TypeOf dvgSummary.DataSource Is DataTable Then
                    '<Fix Case - D125> -- Automatically refresh in summary for new formula and editing expression
                    Dim newCol As DataColumn = New DataColumn
                    newCol.ColumnName = Expressions
                    ' The replacement column keeps the same name and takes the type named by the
                    ' template's DataType string, resolved through Type.GetType, so that string
                    ' must be a type name the method can resolve.
                    newCol.DataType = System.Type.GetType(TemplateExpression.DataType)
                    Dim BindingTable As DataTable = DirectCast(dvgSummary.DataSource, DataTable)
                    ' Removing the old column drops its values. ReOrder is given the grid column's
                    ' AbsoluteIndex so the new column lands in the same position, and the table it
                    ' returns becomes the binding table.
                    BindingTable.Columns.Remove(Expressions)
                    BindingTable = ReOrder(BindingTable, DvgSummaryView, DvgSummaryView.Columns(Expressions).AbsoluteIndex, newCol)
                    ' FieldName is set again so the grid column binds to the replacement data
                    ' column.
                    SummaryColumnToEdit.FieldName = Expressions
                    ' When the view holds embedded expressions, only the one whose Name equals the
                    ' formula name is updated, and the user chooses whether to also write the
                    ' file. With embedding on but nothing stored, or with embedding off, the file
                    ' is written without asking.
                    If ViewManager.View.EmbedExpressions Then
                        If ViewManager.View.EmbededExpressions.Count > 0 Then
                            ' Exit For stops at the first matching name, so a later entry with the
                            ' same name is left as it was. If no name matches, nothing is saved.
                            For i As Integer = 0 To ViewManager.View.EmbededExpressions.Count - 1
                                Dim EmbededExpression As VDMExpression = DirectCast(ViewManager.View.EmbededExpressions(i), VDMExpression)
                                SplitString = Split(Expressions, "<#<#")
                                If SplitString(1) = EmbededExpression.Name Then
                                    EmbededExpression.Expression = SummaryColumnToEdit.UnboundExpression
                                    EmbededExpression.DataType = TemplateExpression.DataType
                                    Dim Msg As New VDMYesNoMessageBox
                                    Msg.LabelControl1.Text = ("Save this formula to the default directory?")
                                    Msg.YesNoType = "Save"
                                    Msg.ShowDialog()
                                    Dim Response As String = Msg.Response
                                    'if response is Yes save the formula to the template directory
                                    If Response = "Yes" Then
                                        ' The per-database folder under the default formulas
                                        ' directory is created on first save, because StreamWriter
                                        ' cannot open a file in a folder that does not exist.
                                        If Not (Directory.Exists(AppSettings.DefaultFormulasDirectory & g_DevConnections.ReturnDatabase(SelectedDatabase(ViewManager.View, SplitString(1))))) Then
                                            Directory.CreateDirectory(AppSettings.DefaultFormulasDirectory & g_DevConnections.ReturnDatabase(SelectedDatabase(ViewManager.View, SplitString(1))))
                                        End If
                                        ' Create a new stream writer for the template expression
                                        Dim NewExpressionName As String = Expressions.Replace("<#[", "")
                                        'dont add <> to the report expressions file
                                        Dim sw As New IO.StreamWriter(AppSettings.DefaultFormulasDirectory & g_DevConnections.ReturnDatabase(SelectedDatabase(ViewManager.View, SplitString(1))) & "\" & NewExpressionName & "]>#>")
                                        ' The file has the same path the template is read from in
                                        ' the file case, and it is overwritten with the edited
                                        ' expression text and the template's data type.
                                        sw.Write("<VDMExpression Name =""" + SummaryColumnToEdit.UnboundExpression + """ Type=""" & TemplateExpression.DataType & """ Type=""")
                                        sw.Close()
                                    End If
                                    Exit For
                                End If
                            Next
                        Else
                            If Not (Directory.Exists(AppSettings.DefaultFormulasDirectory & g_DevConnections.ReturnDatabase(SelectedDatabase(ViewManager.View, SplitString(1))))) Then
                                Directory.CreateDirectory(AppSettings.DefaultFormulasDirectory & g_DevConnections.ReturnDatabase(SelectedDatabase(ViewManager.View, SplitString(1))))
                            End If
                            Dim NewExpressionName As String = Expressions.Replace("<#[", "")
                            'dont add <> to the report expressions file
                            Dim sw As New IO.StreamWriter(AppSettings.DefaultFormulasDirectory & g_DevConnections.ReturnDatabase(SelectedDatabase(ViewManager.View, SplitString(1))) & "\" & NewExpressionName & "]>#>")
                            sw.Write("<VDMExpression Name =""" + SummaryColumnToEdit.UnboundExpression + """ Type=""" & TemplateExpression.DataType & """ Type=""")
                            sw.Close()
                        End If
                    Else
                        If Not (Directory.Exists(AppSettings.DefaultFormulasDirectory & g_DevConnections.ReturnDatabase(SelectedDatabase(ViewManager.View, SplitString(1))))) Then
                            Dim Newdir As DirectoryInfo = Directory.CreateDirectory(AppSettings.DefaultFormulasDirectory & g_DevConnections.ReturnDatabase(SelectedDatabase(ViewManager.View, SplitString(1))))
                        End If
                        Dim NewExpressionName As String = Expressions.Replace("<#[", "")
                        'dont add <> to the report expressions file
                        Dim sw As New IO.StreamWriter(AppSettings.DefaultFormulasDirectory & g_DevConnections.ReturnDatabase(SelectedDatabase(ViewManager.View, SplitString(1))) & "\" & NewExpressionName & "]>#>")
                        sw.Write("<VDMExpression Name =""" + SummaryColumnToEdit.UnboundExpression + """ Type=""" & TemplateExpression.DataType & """ Type=""")
                        sw.Close()
                    End If
                    ' The rebuilt table is set on both the global and the form-level reference, so
                    ' code reading either one sees the new column.
                    g_SummaryBindingTable = BindingTable
                    SummaryBindingTable = Nothing
                    SummaryBindingTable = g_SummaryBindingTable
                    ' The saved filter is reapplied as text. It refers to columns by field name,
                    ' and those names are unchanged by the swap.
                    DvgSummaryView.ActiveFilterString = CurrentFilterText
                    ' Sorts are added back in their saved order, which keeps their priority. Field
                    ' names are looked up among the regenerated columns, and a record with member
                    ' columns becomes a merged sort again.
                    For g As Integer = 0 To Sorting.Count - 1
                        If Sorting.Item(g).Columns.Count > 0 Then
                            Dim newColumns As New List(Of GridColumn)
                            Dim NewColumnsSortOrder As New List(Of ColumnSortOrder)
                            For k As Integer = 0 To Sorting.Item(g).Columns.Count - 1
                                newColumns.Add(DvgSummaryView.Columns(Sorting.Item(g).Columns.Item(k).Column))
                                NewColumnsSortOrder.Add(Sorting.Item(g).Columns.Item(k).SortOrder)
                            Next
                            Dim newinfo As New GridMergedColumnSortInfo(newColumns.ToArray(), NewColumnsSortOrder.ToArray())
                            DvgSummaryView.SortInfo.Add(newinfo)
                        Else
                            DvgSummaryView.SortInfo.Add(DvgSummaryView.Columns(Sorting.Item(g).Column), Sorting.Item(g).SortOrder)
                        End If
                    Next
                    ' Unbound column types are set from the view and grid styles are reapplied
                    ' before the grid is rebound to the new table and SetUpColumns configures the
                    ' columns.
                    cExpression.SetUnboundColumnTypesSummary(ViewManager.View)
                    ApplyGridStylesReport()
                    ' The view is cast again because the styling and rebinding steps act on the
                    ' grid's main view.
                    DvgSummaryView = DirectCast(dvgSummary.MainView, ColumnView)
                    dvgSummary.DataSource = SummaryBindingTable
                    SetUpColumns()
                ElseIf TypeOf dvgSummary.DataSource Is DataView Then
                    '<Fix Case - D125> -- Automatically refresh in summary for new formula and editing expression
                    Dim newCol As DataColumn = New DataColumn
                    newCol.ColumnName = Expressions
                    newCol.DataType = System.Type.GetType(TemplateExpression.DataType)
                    ' DataSource is typed Object, so .Table is resolved late-bound to the
                    ' DataView's underlying table. The column swap happens on that table, and the
                    ' grid is later rebound to the table itself rather than to the view.
                    Dim BindingTable As DataTable = dvgSummary.DataSource.Table
                    BindingTable.Columns.Remove(Expressions)
                    BindingTable = ReOrder(BindingTable, DvgSummaryView, DvgSummaryView.Columns(Expressions).AbsoluteIndex, newCol)
                    SummaryColumnToEdit.FieldName = Expressions
                    ' Saving follows the same rules as in the DataTable branch: prompt only for a
                    ' matched embedded expression, otherwise write the file directly.
                    If ViewManager.View.EmbedExpressions Then
                        If ViewManager.View.EmbededExpressions.Count > 0 Then
                            For i As Integer = 0 To ViewManager.View.EmbededExpressions.Count - 1
                                Dim EmbededExpression As VDMExpression = DirectCast(ViewManager.View.EmbededExpressions(i), VDMExpression)
                                SplitString = Split(Expressions, "<#<#")
                                If SplitString(1) = EmbededExpression.Name Then
                                    EmbededExpression.Expression = SummaryColumnToEdit.UnboundExpression
                                    EmbededExpression.DataType = TemplateExpression.DataType
                                    Dim Msg As New VDMYesNoMessageBox
                                    Msg.LabelControl1.Text = ("Save this formula to the default directory?")
                                    Msg.YesNoType = "Save"
                                    Msg.ShowDialog()
                                    Dim Response As String = Msg.Response
                                    'if response is Yes save the formula to the default directory
                                    If Response = "Yes" Then
                                        ' As above, the folder for the view's database is created
                                        ' before the formula file is opened for writing.
                                        If Not (Directory.Exists(AppSettings.DefaultFormulasDirectory & g_DevConnections.ReturnDatabase(SelectedDatabase(ViewManager.View, SplitString(1))))) Then
                                            Dim Newdir As DirectoryInfo = Directory.CreateDirectory(AppSettings.DefaultFormulasDirectory & g_DevConnections.ReturnDatabase(SelectedDatabase(ViewManager.View, SplitString(1))))
                                        End If
                                        Dim NewExpressionName As String = Expressions.Replace("<#[", "")
                                        'dont add <> to the report expressions file
                                        Dim sw As New IO.StreamWriter(AppSettings.DefaultFormulasDirectory & g_DevConnections.ReturnDatabase(SelectedDatabase(ViewManager.View, SplitString(1))) & "\" & NewExpressionName & "]>#>")
                                        sw.Write("<VDMExpression Name =""" + SummaryColumnToEdit.UnboundExpression + """ Type=""" & TemplateExpression.DataType & """ Type=""")
                                        sw.Close()
                                    End If
                                    Exit For
                                End If
                            Next
                        Else
                            If Not (Directory.Exists(AppSettings.DefaultFormulasDirectory & g_DevConnections.ReturnDatabase(SelectedDatabase(ViewManager.View, SplitString(1))))) Then
                                Directory.CreateDirectory(AppSettings.DefaultFormulasDirectory & g_DevConnections.ReturnDatabase(SelectedDatabase(ViewManager.View, SplitString(1))))
                            End If
                            Dim NewExpressionName As String = Expressions.Replace("<#[", "")
                            'dont add <> to the report expressions file
                            Dim sw As New IO.StreamWriter(AppSettings.DefaultFormulasDirectory & g_DevConnections.ReturnDatabase(SelectedDatabase(ViewManager.View, SplitString(1))) & "\" & NewExpressionName & "]>#>")
                            sw.Write("<VDMExpression Name =""" + SummaryColumnToEdit.UnboundExpression + """ Type=""" & TemplateExpression.DataType & """ Type=""")
                            sw.Close()
                        End If
                    Else
                        If Not (Directory.Exists(AppSettings.DefaultFormulasDirectory & g_DevConnections.ReturnDatabase(SelectedDatabase(ViewManager.View, SplitString(1))))) Then
                            Directory.CreateDirectory(AppSettings.DefaultFormulasDirectory & g_DevConnections.ReturnDatabase(SelectedDatabase(ViewManager.View, SplitString(1))))
                        End If
                        Dim NewExpressionName As String = Expressions.Replace("<#[", "")
                        'dont add <> to the report expressions file
                        Dim sw As New IO.StreamWriter(AppSettings.DefaultFormulasDirectory & g_DevConnections.ReturnDatabase(SelectedDatabase(ViewManager.View, SplitString(1))) & "\" & NewExpressionName & "]>#>")
                        sw.Write("<VDMExpression Name =""" + SummaryColumnToEdit.UnboundExpression + """ Type=""" & TemplateExpression.DataType & """ Type=""")
                        sw.Close()
                    End If
                    g_SummaryBindingTable = BindingTable
                    SummaryBindingTable = Nothing
                    SummaryBindingTable = g_SummaryBindingTable
                    DvgSummaryView.ActiveFilterString = CurrentFilterText
                    ' Sort restore matches the DataTable branch, so sort priority and merged
                    ' groups survive the rebind here too.
                    For g As Integer = 0 To Sorting.Count - 1
                        If Sorting.Item(g).Columns.Count > 0 Then
                            Dim newColumns As New List(Of GridColumn)
                            Dim NewColumnsSortOrder As New List(Of ColumnSortOrder)
                            For k As Integer = 0 To Sorting.Item(g).Columns.Count - 1
                                newColumns.Add(DvgSummaryView.Columns(Sorting.Item(g).Columns.Item(k).Column))
                                NewColumnsSortOrder.Add(Sorting.Item(g).Columns.Item(k).SortOrder)
                            Next
                            Dim newinfo As New GridMergedColumnSortInfo(newColumns.ToArray(), NewColumnsSortOrder.ToArray())
                            Dim si As GridColumnSortInfo = DvgSummaryView.SortInfo.Add(newinfo)
                        Else
                            Dim si As GridColumnSortInfo = DvgSummaryView.SortInfo.Add(DvgSummaryView.Columns(Sorting.Item(g).Column), Sorting.Item(g).SortOrder)
                        End If
                    Next
                    ' The same finishing order as the DataTable branch applies: unbound types,
                    ' styles, a fresh cast, rebinding, then column setup.
                    cExpression.SetUnboundColumnTypesSummary(ViewManager.View)
                    ApplyGridStylesReport()
                    DvgSummaryView = DirectCast(dvgSummary.MainView, ColumnView)
                    dvgSummary.DataSource = SummaryBindingTable
                    SetUpColumns()
                End If
                ' This runs for every template column whatever the data source type. It refreshes
                ' the data type images from the current binding table and the expression and
                ' formula parameter lists from the view.
                ApplySummaryDataTypeImages(SummaryBindingTable)
                PopulateExpressionAndFormulaParameters(ViewManager.View)
            ElseIf DvgSummaryView.Columns(Expressions).UnboundType <> DevExpress.Data.UnboundColumnType.Bound Then
                DvgSummaryView.ShowUnboundExpressionEditor(DvgSummaryView.Columns(Expressions))
            Else
                ' Bound columns come straight from the underlying query, so only a refusal message
                ' is shown.
                Dim Response As DialogResult
                Response = XtraMessageBox.Show("You are not not allowed to edit the underlying query expression")
            End If
        Catch ex As Exception
            ' Any failure is logged and shown to the user, and the grid is still refreshed below.
            LogEvents(MessageLogLocation, ViewManager.View.ViewName, "D110 - Error on edit expression" & ex.Message, False, , , 3131, g_DevConnections.ReturnConnection(g_DevConnections.SelectedConnection))
            ' The user sees only the exception text, while the log entry also records the view
            ' name and the current connection.
            XtraMessageBox.Show("The expression could not be edited: " & ex.Message)
        End Try
        ' This runs on every path and uses whichever view reference is current, either the one
        ' cast on entry or the one cast again after a rebind.
        DvgSummaryView.RefreshData()
    End Sub

#End Region

End Class
End Namespace
