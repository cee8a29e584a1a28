' Handles expression-based (unbound) columns on the main form's two report grids. It can remove
' the column named by the UnboundColumn field from the detail view or the summary view, or add a
' new expression column to the summary view. Adding runs in a fixed order: snapshot the summary
' view's filter and sorts, ask for a name, profile and data type, and let the grid's expression
' editor build the formula. It then records the expression on the current view, may save it as a
' .exp file, rebuilds and rebinds the summary DataTable, restores the snapshot and rebuilds the
' tree's Summary Expressions node. Option Compare Text makes each string equality test here ignore
' case, such as the Yes response and the node captions.
Option Compare Text

Imports Oracle.ManagedDataAccess.Client
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.Data
Imports DevExpress.XtraBars
Imports System.IO
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraTreeList.Nodes
Imports System.Linq
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraGrid.Views
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraCharts
Imports System.Net.Http
Imports DevExpress.XtraCharts.Native
Imports DevExpress.Spreadsheet
Imports DevExpress.Office.Utils
Imports DevExpress.XtraRichEdit.Model
Imports System.Data.SqlClient
Imports DevExpress.XtraPrinting

Imports DevExpress.DataAccess.Native
Imports DevExpress.Utils.Design
Imports DevExpress.Utils
Imports DevExpress.XtraScheduler.Native
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.Pdf.Native
Imports DevExpress.Dashboard.Model
Imports DevExpress.XtraVerticalGrid.Rows
Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Field name of the column that both remove handlers act on. Each looks it up by this string
    ''' in its view's Columns collection, so it has to match a GridColumn.FieldName there.
    ''' </summary>
    Private UnboundColumn As String

    Private Sub RemoveUnboundColumn(sender As Object, e As ItemClickEventArgs) Handles btnRemoveUnboundColumn.ItemClick
        ' UnboundType is an UnboundColumnType enum read as a Boolean. Bound (0) is False and every
        ' other type is True, so only expression columns are removed and a bound column just gets
        ' a message.
        If MAIN_DVGREPORTRESULTS.DvgReportResultsColumnView.Columns(UnboundColumn).UnboundType Then
            Dim columnForRemoval As GridColumn = MAIN_DVGREPORTRESULTS.DvgReportResultsColumnView.Columns(UnboundColumn)
            MAIN_DVGREPORTRESULTS.DvgReportResultsColumnView.Columns.Remove(columnForRemoval)
        Else
            Dim exm As DialogResult = XtraMessageBox.Show("Not an Unbound Column.")
        End If
    End Sub
    ''' <summary>
    ''' Same test and removal as RemoveUnboundColumn, applied to the summary view instead of the
    ''' detail view.
    ''' </summary>
    Private Sub RemoveUnboundColumnSummary(sender As Object, e As ItemClickEventArgs) Handles btnSummaryRemoveUnboundColumn.ItemClick
        If MAIN_DVGREPORTRESULTS.DvgSummaryView.Columns(UnboundColumn).UnboundType Then
            Dim columnForRemoval As GridColumn = MAIN_DVGREPORTRESULTS.DvgSummaryView.Columns(UnboundColumn)
            MAIN_DVGREPORTRESULTS.DvgSummaryView.Columns.Remove(columnForRemoval)
        Else
            Dim exm As DialogResult = XtraMessageBox.Show("Not an Unbound Column.")
        End If
    End Sub
    ''' <summary>
    ''' Adds a user-defined expression column to the summary grid. Any exception raised during the
    ''' sequence is logged and shown in a message box rather than passed to the caller.
    ''' </summary>
    Private Sub AddColumnSummary(sender As Object, e As ItemClickEventArgs) Handles btnAddColumnSummary.ItemClick
        Try

            Dim InputBox As New VDMExpressionInputBox With {.HeaderTitle = "Please select your unbound column expression and datatype."}
            Dim Connections As List(Of String) = RetrieveProfiles()
            Dim ExistingFilters As String
            Dim OriginalSorts As New List(Of Sort_Details)

            ' Filter and sort state are captured first because PopulateColumns, ClearSorting and
            ' the later rebinding wipe them. They are put back by field name after the new table
            ' is bound, or after the column is dropped when no expression is given.
            ExistingFilters = MAIN_DVGREPORTRESULTS.DvgSummaryView.ActiveFilterString
            For x As Integer = 0 To MAIN_DVGREPORTRESULTS.DvgSummaryView.SortInfo.Count - 1
                ' A merged sort entry groups several columns under one sort. Its inner columns and
                ' orders are kept in Sort_Details.Columns so the group can be rebuilt as one
                ' GridMergedColumnSortInfo rather than as separate sorts.
                If TypeOf MAIN_DVGREPORTRESULTS.DvgSummaryView.SortInfo.Item(x) Is GridMergedColumnSortInfo Then
                    Dim SortInfo As GridMergedColumnSortInfo = MAIN_DVGREPORTRESULTS.DvgSummaryView.SortInfo.Item(x)
                    Dim Sort_Info As New Sort_Details With {.Column = MAIN_DVGREPORTRESULTS.DvgSummaryView.SortInfo.Item(x).Column.FieldName, .SortOrder = MAIN_DVGREPORTRESULTS.DvgSummaryView.SortInfo.Item(x).SortOrder}
                    For col As Integer = 0 To SortInfo.Columns.Count - 1
                        Dim Inner_Sort_Info As New Inner_Sort_Details With {.Column = SortInfo.Columns(col).FieldName, .SortOrder = SortInfo.Columns(col).SortOrder}
                        Sort_Info.Columns.Add(Inner_Sort_Info)
                    Next
                    OriginalSorts.Add(Sort_Info)
                Else
                    Dim Sort_Info As New Sort_Details With {.Column = MAIN_DVGREPORTRESULTS.DvgSummaryView.SortInfo.Item(x).Column.FieldName, .SortOrder = MAIN_DVGREPORTRESULTS.DvgSummaryView.SortInfo.Item(x).SortOrder}
                    OriginalSorts.Add(Sort_Info)
                End If
            Next

            ' All profiles are offered only when more than one exists and multi-database mode is
            ' on. Otherwise the list holds just the current connection, which is preselected in
            ' both cases.
            If Connections.Count > 1 AndAlso MAIN_REPORTSETTINGS.MultipleDatabase Then
                For x As Integer = 0 To Connections.Count - 1
                    InputBox.cmbProfiles.Properties.Items.Add(Connections.Item(x))
                Next
            Else
                InputBox.cmbProfiles.Properties.Items.Add(MAIN_REPORTCONNECTION.SelectedConnection)
            End If
            InputBox.cmbProfiles.EditValue = MAIN_REPORTCONNECTION.SelectedConnection
            InputBox.ShowDialog()

            ' An empty name skips the whole operation, including the usage counter.
            If InputBox.InputValue <> "" Then
                With MAIN_VDMUSAGE
                    ' Counted once per named attempt, before the expression editor runs, so an
                    ' attempt that ends with no expression still counts.
                    .ExpressionsCreated += 1
                End With


                Dim field As New ReportField
                Dim Connection As String
                Dim column As GridColumn
                Connection = InputBox.cmbProfiles.SelectedItem.ToString
                ' Regenerating the columns and clearing sorts gives a clean column set before the
                ' new column is appended last. GenerateSummaryDataTable relies on that position
                ' through Columns.Count - 1.
                dvgSummary.MainView.PopulateColumns()
                MAIN_DVGREPORTRESULTS.DvgSummaryView.ClearSorting()

                MAIN_DVGREPORTRESULTS.DvgSummaryView = dvgSummary.MainView
                ' The field name is the input name prefixed with "Unbound Column: ". The same key
                ' is later used for MAIN_COLUMNLIST and the new DataColumn, so the grid column and
                ' the table column line up.
                column = New GridColumn() With {.FieldName = "Unbound Column: " & InputBox.InputValue, .UnboundType = UnboundColumnType.Object, .Visible = True}
                column.Caption = column.FieldName.ToString()
                ' Width scales with the zoom level. At MAIN_ZOOMLEVEL 1.5 the column is 75 pixels
                ' wide.
                column.Width = 50 * MAIN_ZOOMLEVEL
                MAIN_DVGREPORTRESULTS.DvgSummaryView.Columns.Add(column)
                dvgSummary.DataSource = MAIN_DVGREPORTRESULTS.DvgSummaryView.DataSource
                ' The grid's own expression editor fills column.UnboundExpression. If it is still
                ' empty afterwards, control goes to the else branch, which removes the column
                ' again.
                MAIN_DVGREPORTRESULTS.DvgSummaryView.ShowUnboundExpressionEditor(column)


                If column.UnboundExpression <> "" Then
                    Dim expression_name As String = InputBox.InputValue
                    Dim viewexpression As New VDMExpression
                    Dim txtarr() As String = Split(UnboundColumn, "~", -1, CompareMethod.Text)
                    viewexpression.Name = expression_name
                    viewexpression.DetailExpression = False
                    viewexpression.SummaryExpression = True
                    viewexpression.DataType = InputBox.DataType
                    viewexpression.Expression = column.UnboundExpression
                    ' With embedded expressions the formula is stored inside the view, and writing
                    ' a file is optional, asked in a Y/N box. Otherwise the .exp file is always
                    ' written.
                    If MAIN_REPORTCONTROL.View.EmbedExpressions = True Then
                        MAIN_REPORTCONTROL.View.EmbededExpressions.Add(viewexpression)
                        Dim yesno As New VDMYesNoMessageBox
                        yesno.LabelControl1.Text = "Would you like to save the unbound column to the queries directory to use in another view?"
                        yesno.YesNoType = "Y/N"
                        yesno.ShowDialog()
                        Dim response As String = yesno.Response
                        ' Under Option Compare Text this match ignores case, so "yes" is accepted
                        ' too.
                        If response = "Yes" Then
                            ' The folder path joins the formulas directory directly to the
                            ' database name from ReturnDatabase, with no separator added. The
                            ' settings path therefore has to end in one for the folder to sit
                            ' inside it.
                            If Directory.Exists(MAIN_REPORTSETTINGS.DefaultFormulasDirectory & MAIN_REPORTCONNECTION.ReturnDatabase(Connection)) Then
                            Else
                                Dim di As DirectoryInfo = Directory.CreateDirectory(MAIN_REPORTSETTINGS.DefaultFormulasDirectory & MAIN_REPORTCONNECTION.ReturnDatabase(Connection))
                            End If
                            Dim sw As StreamWriter = New StreamWriter(MAIN_REPORTSETTINGS.DefaultFormulasDirectory & MAIN_REPORTCONNECTION.ReturnDatabase(Connection) & "\" & expression_name & ".exp")
                            ' The file body is tilde-separated Key=Value pairs:
                            ' Expression=formula~Type=data type~Type=, with the last Type left
                            ' empty. StreamWriter overwrites any existing file of the same name.
                            sw.Write("Expression=" & column.UnboundExpression & "~Type=" & InputBox.DataType & "~Type=")
                            sw.Close()
                        End If
                    Else
                        If Directory.Exists(MAIN_REPORTSETTINGS.DefaultFormulasDirectory & MAIN_REPORTCONNECTION.ReturnDatabase(Connection)) Then
                        Else
                            Dim di As DirectoryInfo = Directory.CreateDirectory(MAIN_REPORTSETTINGS.DefaultFormulasDirectory & MAIN_REPORTCONNECTION.ReturnDatabase(Connection))
                        End If
                        Dim sw As StreamWriter = New StreamWriter(MAIN_REPORTSETTINGS.DefaultFormulasDirectory & MAIN_REPORTCONNECTION.ReturnDatabase(Connection) & "\" & expression_name & ".exp")
                        sw.Write("Expression=" & column.UnboundExpression & "~Type=" & InputBox.DataType & "~Type=")
                        sw.Close()
                    End If
                    ' Added whether or not embedding is on, so the view always lists the new
                    ' expression among its ViewExpressions.
                    MAIN_REPORTCONTROL.View.ViewExpressions.Add(viewexpression)
                    Dim ColumnPosition As Integer = MAIN_COLUMNLIST.Add("Unbound Column: " & expression_name)
                    field.Field = expression_name
                    field.Table = "Summary Expressions"
                    ' The connection is recorded only under the same condition that filled the
                    ' profile list with every profile. Otherwise it is left blank.
                    If Connections.Count > 1 AndAlso MAIN_REPORTSETTINGS.MultipleDatabase Then
                        field.Connection = Connection
                    Else
                        field.Connection = ""
                    End If
                    field.Type = "Unbound Column"
                    MAIN_REPORTCONTROL.View.ReportFields.Add(field)

                    field.InsertToList(True, MAIN_REPORTCONTROL.View)


                    ' InputBox.DataType must be a name that Type.GetType can resolve, such as
                    ' System.Decimal, so the table column gets a real type.
                    Dim ColumnName As DataColumn = New DataColumn() With {.ColumnName = "Unbound Column: " & expression_name, .DataType = Type.GetType(InputBox.DataType)}


                    ' A DataTable source is used as is, while a DataView is copied with ToTable,
                    ' which is late-bound because DataSource is typed Object. Any other source
                    ' leaves SummaryTable unchanged. The index passed is that of the column just
                    ' appended.
                    If TypeOf dvgSummary.DataSource Is System.Data.DataTable Then
                        Dim dt As DataTable = DirectCast(dvgSummary.DataSource, System.Data.DataTable)
                        MAIN_DVGREPORTRESULTS.SummaryTable = GenerateSummaryDataTable(dt, MAIN_DVGREPORTRESULTS.DvgSummaryView, MAIN_DVGREPORTRESULTS.DvgSummaryView.Columns.Count - 1, ColumnName)
                    ElseIf TypeOf dvgSummary.DataSource Is System.Data.DataView Then
                        Dim dt As DataTable = dvgSummary.DataSource.ToTable
                        MAIN_DVGREPORTRESULTS.SummaryTable = GenerateSummaryDataTable(dt, MAIN_DVGREPORTRESULTS.DvgSummaryView, MAIN_DVGREPORTRESULTS.DvgSummaryView.Columns.Count - 1, ColumnName)
                    End If
                    SummaryBindingTable = Nothing
                    SummaryBindingTable = MAIN_DVGREPORTRESULTS.SummaryTable

                    ' The filter is restored before the sorts, and both name their columns by
                    ' field name.
                    MAIN_DVGREPORTRESULTS.DvgSummaryView.ActiveFilterString = ExistingFilters

                    ' Entries with inner columns are rebuilt as one merged sort from parallel
                    ' column and order arrays. Plain entries are added back one at a time in the
                    ' order they were captured.
                    For y As Integer = 0 To OriginalSorts.Count - 1
                        If OriginalSorts.Item(y).Columns.Count > 0 Then
                            Dim Sorts As New List(Of GridColumn)
                            Dim Orders As New List(Of ColumnSortOrder)
                            For z As Integer = 0 To OriginalSorts.Item(y).Columns.Count - 1
                                Sorts.Add(MAIN_DVGREPORTRESULTS.DvgSummaryView.Columns(OriginalSorts.Item(y).Columns.Item(z).Column))
                                Orders.Add(OriginalSorts.Item(y).Columns.Item(z).SortOrder)
                            Next
                            Dim MergedSort As New GridMergedColumnSortInfo(Sorts.ToArray, Orders.ToArray)
                            MAIN_DVGREPORTRESULTS.DvgSummaryView.SortInfo.Add(MergedSort)
                        Else
                            MAIN_DVGREPORTRESULTS.DvgSummaryView.SortInfo.Add(MAIN_DVGREPORTRESULTS.DvgSummaryView.Columns(OriginalSorts.Item(y).Column), OriginalSorts.Item(y).SortOrder)
                        End If
                    Next

                    VDM.ViewGen.ReportHandler.PopulateSchedulerReportFields(MAIN_REPORTCONTROL.View)
                    RefreshReportParameters()

                    ' Rebinding the grid to SummaryBindingTable is what puts the rebuilt table,
                    ' including the new column, on screen.
                    MAIN_DVGREPORTRESULTS.DvgSummaryView = dvgSummary.MainView
                    dvgSummary.DataSource = SummaryBindingTable
                    PrepareFilterFields()

                    ' In multi-database mode, the Summary Expressions node is the child of the
                    ' selected connection's node and is found by display text. In single mode,
                    ' that node is found directly. Either way its children are cleared and rebuilt
                    ' from the connection.
                    Dim treenode As TreeListNode = tvFiles.FindNodeByFieldValue("Column", MAIN_REPORTCONNECTION.SelectedConnection)

                    If MAIN_REPORTSETTINGS.MultipleDatabase = True Then
                        If treenode IsNot Nothing Then
                            For m As Integer = 0 To treenode.Nodes.Count - 1
                                If treenode.Nodes(m).GetDisplayText(0) = "Summary Expressions" Then
                                    Dim othernode As TreeListNode = treenode.Nodes(m)
                                    othernode.Nodes.Clear()
                                    VDMTreeListFunctions.BuildSummaryNode(MAIN_REPORTCONNECTION.ReturnConnection(MAIN_REPORTCONNECTION.SelectedConnection), othernode)
                                    Exit For
                                End If
                            Next
                        End If
                    Else
                        Dim othernode As TreeListNode = tvFiles.FindNodeByFieldValue("Column", "Summary Expressions")
                        othernode.Nodes.Clear()
                        VDMTreeListFunctions.BuildSummaryNode(MAIN_REPORTCONNECTION.ReturnConnection(MAIN_REPORTCONNECTION.SelectedConnection), othernode)
                    End If
                Else
                    ' The editor closed with no expression, so the placeholder column is dropped
                    ' and the captured filter and sorts are put back, since ClearSorting already
                    ' removed them.
                    MAIN_DVGREPORTRESULTS.DvgSummaryView.Columns.Remove(column)
                    MAIN_DVGREPORTRESULTS.DvgSummaryView.ActiveFilterString = ExistingFilters

                    For x As Integer = 0 To OriginalSorts.Count - 1
                        If OriginalSorts.Item(x).Columns.Count > 0 Then
                            Dim Sorts As New List(Of GridColumn)
                            Dim Orders As New List(Of ColumnSortOrder)
                            For y As Integer = 0 To OriginalSorts.Item(x).Columns.Count - 1
                                Sorts.Add(MAIN_DVGREPORTRESULTS.DvgSummaryView.Columns(OriginalSorts.Item(x).Columns(y).Column))
                                Orders.Add(OriginalSorts.Item(x).Columns.Item(y).SortOrder)
                            Next
                            Dim MergedSort As New GridMergedColumnSortInfo(Sorts.ToArray, Orders.ToArray)
                            MAIN_DVGREPORTRESULTS.DvgSummaryView.SortInfo.Add(MergedSort)
                        Else
                            MAIN_DVGREPORTRESULTS.DvgSummaryView.SortInfo.Add(MAIN_DVGREPORTRESULTS.DvgSummaryView.Columns(OriginalSorts.Item(x).Column), OriginalSorts.Item(x).SortOrder)
                        End If
                    Next

                    VDM.ViewGen.ReportHandler.PopulateSchedulerReportFields(MAIN_REPORTCONTROL.View)
                    RefreshReportParameters()
                End If
                ' Runs for both outcomes, so the parameter lists and data-type images match the
                ' current expressions and table.
                PopulateExpressionAndFormulaParameters(MAIN_REPORTCONTROL.View)
                ApplySummaryDataTypeImages(SummaryBindingTable)
            End If

        Catch ex As Exception
            ' The failure is written to the event log with the user, view name and connection,
            ' then reported in a message box.
            WriteToEventLog(MAIN_ACTIVEUSER, MAIN_REPORTCONTROL.View.ViewName, "Creating an unbound column failed because of Exception: " & ex.Message, False, "", "Summary Report" & " ", 3130, MAIN_REPORTCONNECTION.ReturnConnection(MAIN_REPORTCONNECTION.SelectedConnection))
            Dim par As DialogResult = XtraMessageBox.Show("Unable to create new unbound column, contact VDM support with following error: " & ex.Message)
        End Try
    End Sub
End Class
End Namespace
