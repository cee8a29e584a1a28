' Lets the report-designer form turn a double-clicked tree node into a report field, and keeps the
' form's report-table bookkeeping. TvFiles_DoubleClick works out the node's depth and parent
' names, fills a ReportField, and either adds it to the current view's ReportFields (expressions,
' formulas, database functions) or passes it to AddTable through the AppConnections flags (data
' fields). CheckIfTableExists and SetVDMTablePrefix keep table names, prefixes and aliases in step
' with RunInfo.View.ReportTables. AddColumnToTable and UpdateColumnToTable evaluate a grid
' column's unbound expression into a DataTable, and FilterExpressions builds BindingTableFiltered.
' StartDetailProcess posts EndDetailProcess to the form's thread. Option Compare Text makes the
' "=" and "<>" string tests below case-insensitive, while String.Contains stays case-sensitive.
Option Compare Text

Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.Data.Filtering

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''Private variables for this partial class
    Private DetailProcessingFinish As New MethodInvoker(AddressOf EndDetailProcess)

    ''' <summary>
    ''' Builds a ReportField from the path from the clicked node up to its connection node, then
    ''' registers it by one of two routes. Expression, formula and database-function fields go
    ''' straight into CurrentView.ReportFields and InsertToList. Data fields set AddTableToList and
    ''' AddTableToListName and then call AddTable. Which depth and which parent name lead to a field
    ''' depends on MultipleDatabase and on the connection's PrefixSchema setting; any other
    ''' combination adds nothing.
    ''' </summary>
    Private Sub TvFiles_DoubleClick(sender As Object, e As EventArgs) Handles tvFiles.DoubleClick
        ''Add fields to ReportFields

        Try

            ' InThread stays True for the whole handler and is put back to False both on normal
            ' exit and in the Catch, so an error cannot leave it set.
            GlobalVars.AppConnections.InThread = True

            ' Only the first selected node is used; with nothing selected the handler only toggles
            ' InThread.
            If tvFiles.Selection(0) IsNot Nothing Then
                Dim CurrentView As ViewInfo = GlobalVars.RunInfo.ReturnView

                ' NodeClicked and PreviousNodeClicked are form-level state, so other handlers can
                ' see the last two nodes double-clicked.
                PreviousNodeClicked = NodeClicked
                NodeClicked = tvFiles.Selection(0)
                ' The depth decides how many ParentNode steps lead to the connection name: two at
                ' depth 2 and three at depth 3 in multi-database mode.
                Dim Level As Integer = NodeLevel(tvFiles.Selection(0), 0)
                ' ChangesMade runs before any branch is checked, so the document counts as changed
                ' even when the clicked node matches no case and no field is added.
                GlobalVars.ChangesMade()

                Dim CurrentReportField As New ReportField

                ' In multi-database mode the connection name comes from an ancestor node; in
                ' single-database mode it is always SelectedConnection.
                If GlobalVars.VDMSettings.MultipleDatabase Then

                    Select Case Level
                        Case 2 ''Schema
                            ' At depth 2 the grandparent holds the connection name and the parent
                            ' holds a table name or one of the special groups "@VDMEX", "@VDM" and
                            ' "@DBF".
                            If GlobalVars.AppConnections.Exists(NodeClicked.ParentNode.ParentNode.GetValue(0)) Then
                                If GlobalVars.AppConnections.PrefixSchema(NodeClicked.ParentNode.ParentNode.GetValue(0)) Then ''If schema is prefixed to fields

                                    ' Both the prefixed and the unprefixed branch handle the three
                                    ' special groups in the same way; only the unprefixed branch
                                    ' adds plain data fields at this depth.
                                    Select Case NodeClicked.ParentNode.GetValue(0)
                                        ' Expression fields keep "@VDMEX" as their Table, so later
                                        ' code can tell them apart by table name.
                                        Case Is = "@VDMEX"
                                            CurrentReportField.Field = NodeClicked.GetValue(0)
                                            CurrentReportField.Table = NodeClicked.ParentNode.GetValue(0)
                                            CurrentReportField.Connection = NodeClicked.ParentNode.ParentNode.GetValue(0)
                                            CurrentReportField.Type = "Expression"
                                            CurrentView.ReportFields.Add(CurrentReportField)
                                            CurrentReportField.InsertToList(True, CurrentView)

                                            GlobalVars.RestoreGridLayout = False

                                        ' Formula fields set no Table, only Field, Connection and
                                        ' Type.
                                        Case Is = "@VDM"
                                            CurrentReportField.Field = NodeClicked.GetValue(0)
                                            CurrentReportField.Connection = NodeClicked.ParentNode.ParentNode.GetValue(0)
                                            CurrentReportField.Type = "Formula"
                                            CurrentView.ReportFields.Add(CurrentReportField)
                                            CurrentReportField.InsertToList(True, CurrentView)

                                            GlobalVars.RestoreGridLayout = False
                                        ' Database-function fields take their body from a file
                                        ' named after the field in the database's folder under
                                        ' DefaultFormulasDirectory.
                                        Case Is = "@DBF"
                                            CurrentReportField.Field = NodeClicked.GetValue(0)
                                            CurrentReportField.Table = "@DBF"
                                            CurrentReportField.Connection = NodeClicked.ParentNode.ParentNode.GetValue(0)
                                            ' Only the first line of the file is read; an empty or
                                            ' missing file throws here, and the outer Catch logs
                                            ' it as error 403 without adding the field.
                                            Dim CustomFunctionText = System.IO.File.ReadAllLines(GlobalVars.VDMSettings.DefaultFormulasDirectory + ReturnDBName() + "\" + CurrentReportField.Field + ".VDMDBF")
                                            ' The file stores line breaks as "<br/>", so the
                                            ' function body is kept on one line; they are turned
                                            ' back into real newlines here.
                                            CurrentReportField.CustomFunction = CustomFunctionText(0).Replace("<br/>", vbNewLine)
                                            CurrentReportField.Type = "Database Function"
                                            CurrentView.ReportFields.Add(CurrentReportField)
                                            CurrentReportField.InsertToList(True, CurrentView)
                                            GlobalVars.RestoreGridLayout = False
                                    End Select
                                Else ''Don't prefix the schema, this is required for Polybase external tables defined through Query Expert

                                    Select Case NodeClicked.ParentNode.GetValue(0)
                                        Case Is = "@VDMEX"
                                            CurrentReportField.Field = NodeClicked.GetValue(0)
                                            CurrentReportField.Table = NodeClicked.ParentNode.GetValue(0)
                                            CurrentReportField.Connection = NodeClicked.ParentNode.ParentNode.GetValue(0)
                                            CurrentReportField.Type = "Expression"
                                            CurrentView.ReportFields.Add(CurrentReportField)
                                            CurrentReportField.InsertToList(True, CurrentView)

                                            GlobalVars.RestoreGridLayout = False

                                        Case Is = "@VDM"
                                            CurrentReportField.Field = NodeClicked.GetValue(0)
                                            CurrentReportField.Connection = NodeClicked.ParentNode.ParentNode.GetValue(0)
                                            CurrentReportField.Type = "Formula"
                                            CurrentView.ReportFields.Add(CurrentReportField)
                                            CurrentReportField.InsertToList(True, CurrentView)

                                            GlobalVars.RestoreGridLayout = False

                                        Case Is = "@DBF"
                                            CurrentReportField.Field = NodeClicked.GetValue(0)
                                            CurrentReportField.Table = "@DBF"
                                            CurrentReportField.Connection = NodeClicked.ParentNode.ParentNode.GetValue(0)
                                            Dim CustomFunctionText = System.IO.File.ReadAllLines(GlobalVars.VDMSettings.DefaultFormulasDirectory + ReturnDBName() + "\" + CurrentReportField.Field + ".VDMDBF")
                                            CurrentReportField.CustomFunction = CustomFunctionText(0).Replace("<br/>", vbNewLine)
                                            CurrentReportField.Type = "Database Function"
                                            CurrentView.ReportFields.Add(CurrentReportField)
                                            CurrentReportField.InsertToList(True, CurrentView)

                                            GlobalVars.RestoreGridLayout = False
                                        Case Else
                                            ' For the "Database Files" connection, the table's
                                            ' file metadata is cached on the connection in
                                            ' DataFileInfo.
                                            If NodeClicked.ParentNode.ParentNode.GetValue(0) = "Database Files" Then
                                                Dim Database As ConnectionSchema = GlobalVars.AppConnections.ReturnConnection("Database Files")
                                                ' GetFileTable runs only when nothing is cached or
                                                ' the cached table has another name (compared
                                                ' without case), so double-clicking fields of one
                                                ' table reads the file once.
                                                If Database.DataFileInfo Is Nothing Then
                                                    Dim CurrentTable = GetFileTable(NodeClicked.ParentNode.GetValue(0))
                                                    Database.DataFileInfo = CurrentTable
                                                ElseIf Database.DataFileInfo.Name <> NodeClicked.ParentNode.GetValue(0) Then
                                                    Dim CurrentTable = GetFileTable(NodeClicked.ParentNode.GetValue(0))
                                                    Database.DataFileInfo = CurrentTable
                                                End If
                                            End If
                                            CurrentReportField.Field = NodeClicked.GetValue(0)
                                            CurrentReportField.Table = NodeClicked.ParentNode.GetValue(0)
                                            CurrentReportField.Connection = NodeClicked.ParentNode.ParentNode.GetValue(0)
                                            CurrentReportField.Type = "Data Field"
                                            ''Add table to list
                                            GlobalVars.AppConnections.AddTableToList = True
                                            ' AddTableToListName must be set before AddTable,
                                            ' which relies on these two connection flags rather
                                            ' than on parameters.
                                            GlobalVars.AppConnections.AddTableToListName = CurrentReportField.Table
                                            ' Data fields are not added to
                                            ' CurrentView.ReportFields here; that is left to
                                            ' AddTable.
                                            CurrentReportField.AddTable(CurrentReportField.Field)
                                            GlobalVars.RestoreGridLayout = False

                                    End Select
                                End If
                            Else
                                ' An unknown connection name is accepted only for "Database Files"
                                ' nodes, which are added as data fields without a schema and
                                ' without refreshing DataFileInfo.
                                If NodeClicked.ParentNode.ParentNode.GetValue(0) = "Database Files" Then ''If the table is a database table
                                    CurrentReportField.Field = NodeClicked.GetValue(0)
                                    CurrentReportField.Table = NodeClicked.ParentNode.GetValue(0)
                                    CurrentReportField.Connection = NodeClicked.ParentNode.ParentNode.GetValue(0)
                                    CurrentReportField.Type = "Data Field"
                                    ''Add table to list
                                    GlobalVars.AppConnections.AddTableToList = True
                                    GlobalVars.AppConnections.AddTableToListName = CurrentReportField.Table
                                    CurrentReportField.AddTable(CurrentReportField.Field)
                                    GlobalVars.RestoreGridLayout = False
                                End If
                            End If
                        ' At depth 3 the path is field, table, schema and then connection, three
                        ' levels up.
                        Case 3 ''Table
                            If GlobalVars.AppConnections.Exists(NodeClicked.ParentNode.ParentNode.ParentNode.GetValue(0)) Then
                                ' Tables from command queries sit under an "@CommandTables" schema
                                ' node; their Schema is stored as "@CommandTable", and AddTable
                                ' gets True as its second argument.
                                If NodeClicked.ParentNode.ParentNode.GetValue(0) = "@CommandTables" Then
                                    CurrentReportField.Field = NodeClicked.GetValue(0)
                                    CurrentReportField.Table = NodeClicked.ParentNode.GetValue(0)
                                    CurrentReportField.Schema = "@CommandTable"
                                    CurrentReportField.Connection = NodeClicked.ParentNode.ParentNode.ParentNode.GetValue(0)
                                    CurrentReportField.Type = "Data Field"
                                    ''Add table to list
                                    GlobalVars.AppConnections.AddTableToList = True
                                    GlobalVars.AppConnections.AddTableToListName = CurrentReportField.Table
                                    CurrentReportField.AddTable(CurrentReportField.Field, True)
                                    GlobalVars.RestoreGridLayout = False

                                ElseIf GlobalVars.AppConnections.PrefixSchema(NodeClicked.ParentNode.ParentNode.ParentNode.GetValue(0)) Then ''If schema is prefixed to fields
                                    ' Here the real schema name from the grandparent node is
                                    ' stored, so AddTable can qualify the table with it.
                                    CurrentReportField.Field = NodeClicked.GetValue(0)
                                    CurrentReportField.Table = NodeClicked.ParentNode.GetValue(0)
                                    CurrentReportField.Schema = NodeClicked.ParentNode.ParentNode.GetValue(0)
                                    CurrentReportField.Connection = NodeClicked.ParentNode.ParentNode.ParentNode.GetValue(0)
                                    CurrentReportField.Type = "Data Field"
                                    ''Add table to list
                                    GlobalVars.AppConnections.AddTableToList = True
                                    GlobalVars.AppConnections.AddTableToListName = CurrentReportField.Table
                                    CurrentReportField.AddTable(CurrentReportField.Field)
                                    GlobalVars.RestoreGridLayout = False

                                End If
                            End If
                    End Select
                Else ''Single DB

                    ' With a single database the tree has no connection level, so the depths shift
                    ' up by one compared with the multi-database layout.
                    Select Case Level
                        Case 1 ''TableName
                            ' At depth 1 the parent is either a special group or, when schemas are
                            ' not prefixed, the table itself.
                            Select Case NodeClicked.ParentNode.GetValue(0)
                                Case Is = "@VDMEX"
                                    CurrentReportField.Field = NodeClicked.GetValue(0)
                                    CurrentReportField.Table = NodeClicked.ParentNode.GetValue(0)
                                    CurrentReportField.Connection = GlobalVars.AppConnections.SelectedConnection
                                    CurrentReportField.Type = "Expression"
                                    CurrentView.ReportFields.Add(CurrentReportField)
                                    CurrentReportField.InsertToList(True, CurrentView)

                                    GlobalVars.RestoreGridLayout = False

                                Case Is = "@VDM"
                                    CurrentReportField.Field = NodeClicked.GetValue(0)
                                    CurrentReportField.Connection = GlobalVars.AppConnections.SelectedConnection
                                    CurrentReportField.Type = "Formula"
                                    CurrentView.ReportFields.Add(CurrentReportField)
                                    CurrentReportField.InsertToList(True, CurrentView)
                                    GlobalVars.RestoreGridLayout = False
                                Case Is = "@DBF"
                                    CurrentReportField.Field = NodeClicked.GetValue(0)
                                    CurrentReportField.Table = "@DBF"
                                    CurrentReportField.Connection = GlobalVars.AppConnections.SelectedConnection
                                    Dim CustomFunctionText = System.IO.File.ReadAllLines(GlobalVars.VDMSettings.DefaultFormulasDirectory + ReturnDBName() + "\" + CurrentReportField.Field + ".VDMDBF")
                                    CurrentReportField.CustomFunction = CustomFunctionText(0).Replace("<br/>", vbNewLine)
                                    CurrentReportField.Type = "Database Function"
                                    CurrentView.ReportFields.Add(CurrentReportField)
                                    CurrentReportField.InsertToList(True, CurrentView)

                                    GlobalVars.RestoreGridLayout = False
                                Case Else

                                    ' A plain table at depth 1 only yields a field when schemas
                                    ' are not prefixed; with prefixing, fields sit one level
                                    ' deeper and are handled in Case 2.
                                    If Not GlobalVars.AppConnections.PrefixSchema Then ''Schema not prefixed, this is required for Polybase external tables defined through Query Expert
                                        CurrentReportField.Field = NodeClicked.GetValue(0)
                                        CurrentReportField.Table = NodeClicked.ParentNode.GetValue(0)
                                        CurrentReportField.Connection = GlobalVars.AppConnections.SelectedConnection
                                        CurrentReportField.Type = "Data Field"
                                        ''Add table to list
                                        GlobalVars.AppConnections.AddTableToList = True
                                        GlobalVars.AppConnections.AddTableToListName = CurrentReportField.Table
                                        CurrentReportField.AddTable(CurrentReportField.Field)
                                        GlobalVars.RestoreGridLayout = False

                                    End If
                            End Select
                        ' At depth 2 with prefixing the path is field, table and schema; without
                        ' prefixing nothing is added at this depth.
                        Case 2 ''Table Field
                            If GlobalVars.AppConnections.PrefixSchema Then
                                CurrentReportField.Field = NodeClicked.GetValue(0)
                                CurrentReportField.Table = NodeClicked.ParentNode.GetValue(0)
                                CurrentReportField.Schema = NodeClicked.ParentNode.ParentNode.GetValue(0)
                                CurrentReportField.Connection = GlobalVars.AppConnections.SelectedConnection
                                CurrentReportField.Type = "Data Field"
                                ''Add table to list
                                GlobalVars.AppConnections.AddTableToList = True
                                GlobalVars.AppConnections.AddTableToListName = CurrentReportField.Table
                                CurrentReportField.AddTable(CurrentReportField.Field)
                                GlobalVars.RestoreGridLayout = False

                            End If

                    End Select

                End If
            End If

            GlobalVars.AppConnections.InThread = False
        Catch ex As Exception
            GlobalVars.AppConnections.InThread = False
            ' The log entry names the current view and the selected connection, even when the
            ' failing node belonged to another connection.
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error adding report field. " & ex.Message, False, "DoubleClick", "Error", 403, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))

        End Try

    End Sub

    ''' <summary>
    ''' Returns True when the table is already among the view's ReportTables and False otherwise,
    ''' starting from False. Before checking, it updates the report connections: with exactly one
    ''' connection in use that one is applied, with none the selected connection is applied, and
    ''' with two or more nothing is changed.
    ''' </summary>
    Private Function CheckIfTableExists(ByVal Table As VDMTable) As Boolean
        CheckIfTableExists = False
        Dim Connections As List(Of String) = RetrieveReportConnections()
        If Connections.Count = 1 Then
            UpdateReportConnections(Connections.Item(0))
        ElseIf Connections.Count = 0 Then
            UpdateReportConnections(GlobalVars.AppConnections.SelectedConnection)
        End If

        ' In multi-database mode a match must agree on both TableName and Connection, because
        ' equal names from different connections are different tables.
        If GlobalVars.VDMSettings.MultipleDatabase Then

            Dim ExternalDataTables As New List(Of VDMTable)
            ' First pass: the same table name from the same connection means the table is already
            ' present.
            For x = 0 To GlobalVars.RunInfo.View.ReportTables.Count - 1

                If GlobalVars.RunInfo.View.ReportTables(x).TableName = Table.TableName AndAlso GlobalVars.RunInfo.View.ReportTables(x).Connection = Table.Connection Then
                    Return True
                End If
            Next
            ' Second pass: an equal alias from the same connection also counts as present. An
            ' equal alias from another connection means the new table needs a different alias.
            For x = 0 To (GlobalVars.RunInfo.View.ReportTables.Count - 1)
                If GlobalVars.RunInfo.View.ReportTables(x).TableAlias = Table.TableAlias Then

                    If GlobalVars.RunInfo.View.ReportTables(x).Connection <> Table.Connection Then
                        ''Table alias is the same as another table, but from a different connection.
                        ''Must recursively through all tables, setting the alias to a higher number until this table does not match another table's alias
                        Dim ConnectionIterator As Integer = 0
                        ' Calls the two-argument CheckIfTableExists with 0, 1, 2, and so on until
                        ' it returns True. The scan then goes on without returning, so the result
                        ' stays False unless a later row matches. Example: "Orders" from
                        ' connection A is already listed and "Orders" from B arrives; the first
                        ' pass fails on Connection, and the alias clash starts this loop.
                        While CheckIfTableExists(Table, ConnectionIterator) = False
                            ConnectionIterator = ConnectionIterator + 1
                        End While
                    Else
                        Return True
                    End If
                End If
            Next

        Else ''Single database, standard process

            ' With a single database the alias alone identifies a table, because every table comes
            ' from the same connection.
            For x = 0 To (GlobalVars.RunInfo.View.ReportTables.Count - 1)
                If GlobalVars.RunInfo.View.ReportTables(x).TableAlias = Table.TableAlias Then
                    Return True
                End If

            Next
        End If


    End Function

    ''' <summary>
    ''' Splits a table name into TablePrefix and TableAlias, with each part passed through
    ''' IdentifierLookupName. For example, "sales.dbo.Orders" gives prefix "sales.dbo" and alias
    ''' "Orders", "dbo.Orders" gives prefix "dbo" and alias "Orders", and "Orders" gives an empty
    ''' prefix and alias "Orders".
    ''' </summary>
    Private Sub SetVDMTablePrefix(ByVal Table As VDMTable)
        ''Sets the prefix and alias table for the table name / connection
        Table.TableName = IdentifierLookupName(Table.TableName)
        ' A name with four or more dot-separated parts matches neither the two-part nor the
        ' three-part case, so TablePrefix and TableAlias keep whatever values they had.
        If Table.TableName.Contains(".") Then ''If table has a prefix
            Dim TableParts() As String = Split(Table.TableName, ".", , CompareMethod.Text)
            If TableParts.Count = 2 Then
                Table.TablePrefix = IdentifierLookupName(TableParts(0))
                Table.TableAlias = IdentifierLookupName(TableParts(1))
            ElseIf TableParts.Count = 3 Then
                Table.TablePrefix = IdentifierLookupName(TableParts(0)) & "." & IdentifierLookupName(TableParts(1))
                Table.TableAlias = IdentifierLookupName(TableParts(2))
            End If
        Else
            Table.TablePrefix = ""
            Table.TableAlias = IdentifierLookupName(Table.TableName)
        End If
    End Sub

    ''' <summary>
    ''' Adds NewDataColumn to DataSource at ColumnLocation and fills it row by row by evaluating the
    ''' grid column's UnboundExpression. It returns the same DataSource instance it was given, now
    ''' changed.
    ''' </summary>
    Private Function AddColumnToTable(DataSource As DataTable, ByVal CurrentView As ColumnView, ByVal ColumnLocation As Integer, NewDataColumn As DataColumn) As DataTable

        DataSource.Columns.Add(NewDataColumn)
        ' After SetOrdinal, DataSource.Columns(ColumnLocation) is NewDataColumn, so the loop finds
        ' the grid column by NewDataColumn's name; the grid must already have a column with that
        ' name.
        NewDataColumn.SetOrdinal(ColumnLocation)
        Dim iErrorCount As Integer = 0
        Dim CurrentFilter As New DevExpress.XtraGrid.Views.Base.ViewFilter
        ' The filter is saved as a clone, so clearing ActiveFilter below does not also wipe the
        ' saved criteria.
        Dim PreviousFilter As ViewFilter = CurrentView.ActiveFilter.Clone
        ' The sort columns are copied into an array, so they survive ClearSorting and can be put
        ' back in their original order.
        Dim PreviousSorting As DevExpress.XtraGrid.Columns.GridColumnSortInfo() = CurrentView.SortInfo.Cast(Of DevExpress.XtraGrid.Columns.GridColumnSortInfo)().ToArray()
        ' Row handle ctr is written to DataSource.Rows(ctr), so the filter and sorting are cleared
        ' first and put back at the end. With either active, handles follow the filtered or sorted
        ' order rather than the table's row order.
        CurrentView.ActiveFilter.Clear()
        CurrentView.ClearSorting()

        Try

            ' RowCount is read after the filter is cleared, so every row in the view is visited.
            For ctr As Integer = 0 To CurrentView.RowCount - 1
                Try
                    ' Rows whose grid cell is Nothing are skipped and keep the new column's
                    ' default value.
                    If CurrentView.GetRowCellValue(ctr, CurrentView.Columns(DataSource.Columns(ColumnLocation).ColumnName)) IsNot Nothing Then
                        Dim ColumnExpression As String = CurrentView.Columns(DataSource.Columns(ColumnLocation).ColumnName).UnboundExpression
                        ' The evaluator is built from the DataController of the grid's MainView,
                        ' which must be a GridView, so the expression sees the same column names
                        ' and row handles as the grid.
                        Dim DataController As DevExpress.Data.BaseGridController = (CType(DirectCast(CurrentView, DevExpress.XtraGrid.Views.Base.BaseView).GridControl.MainView, DevExpress.XtraGrid.Views.Grid.GridView)).DataController
                        Dim operator1 As CriteriaOperator = DevExpress.Data.Filtering.CriteriaOperator.Parse(ColumnExpression)
                        Dim ex As New System.Exception
                        ' The evaluator is created with the expression parsed again on every row;
                        ' a parse or evaluation error goes to the per-row Catch, not the outer
                        ' one.
                        Dim evaluator = DataController.CreateExpressionEvaluator(operator1, True, ex)
                        Dim Result As Object = evaluator.Evaluate(ctr)

                        ' Writing by row index assumes row handle ctr and DataSource.Rows(ctr) are
                        ' the same row, which holds only while filter and sort are cleared.
                        DataSource.Rows(ctr)(ColumnLocation) = Result
                    End If
                Catch ex3 As Exception
                    ' Each of the first 100 failing rows is logged with its row number, as warning
                    ' 500. The 101st failure logs warning 501 and stops the loop, so the remaining
                    ' rows keep their default value.
                    If iErrorCount < 100 Then
                        GlobalVars.AddViewError(ex3.Message, "AddColumnToTable", "Error adding row value, row: " & ctr)
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error adding row value, row: " & ctr & ". " & ex3.Message, False, "AddColumnToTable", "Warning", 500, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                    Else
                        GlobalVars.AddViewError(ex3.Message, "AddColumnToTable", "Max error count reached for this expression.  Please review this expression: " & DataSource.Columns(ColumnLocation).ColumnName & ctr)
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Max error count reached for this expression.  Please review this expression: " & DataSource.Columns(ColumnLocation).ColumnName & ctr, False, "AddColumnToTable", "Warning", 501, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Exit For
                    End If
                    iErrorCount += 1
                End Try
            Next
        Catch ex As Exception
            ' This outer Catch covers failures outside the per-row handling; the column stays
            ' added, with whatever rows were filled before the failure.
            GlobalVars.AddViewError(ex.Message, "AddColumnToTable", "Error applying column data")
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error applying column data. " & ex.Message, False, "AddColumnToTable", "Error", 502, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
        End Try
        ' Sorting and filtering are put back after the Try, so the grid returns to its earlier
        ' state even when evaluation failed.
        CurrentView.SortInfo.ClearAndAddRange(PreviousSorting)
        ' The filter is restored from the clone's criteria as a filter string, not by assigning
        ' the ViewFilter object back.
        CurrentView.ActiveFilterString = CriteriaOperator.ToString(PreviousFilter.Criteria)
        Return DataSource
    End Function

    ''' <summary>
    ''' Follows the same steps as AddColumnToTable: add and place the column, clear filter and sort,
    ''' evaluate the unbound expression per row, then restore. Only its log codes differ: 506 and
    ''' 505 for row errors and 504 for the outer error.
    ''' </summary>
    Private Function UpdateColumnToTable(DataSource As DataTable, ByVal CurrentView As ColumnView, ByVal ColumnLocation As Integer, NewDataColumn As DataColumn) As DataTable

        DataSource.Columns.Add(NewDataColumn)
        NewDataColumn.SetOrdinal(ColumnLocation)

        Dim CurrentFilter As New DevExpress.XtraGrid.Views.Base.ViewFilter
        Dim PreviousFilter As ViewFilter = CurrentView.ActiveFilter.Clone
        Dim PreviousSorting As DevExpress.XtraGrid.Columns.GridColumnSortInfo() = CurrentView.SortInfo.Cast(Of DevExpress.XtraGrid.Columns.GridColumnSortInfo)().ToArray()
        CurrentView.ActiveFilter.Clear()
        CurrentView.ClearSorting()
        Dim iErrorCount As Integer = 0
        Try
            For ctr As Integer = 0 To CurrentView.RowCount - 1
                Try
                    ' The same 100-row error cap applies here, and the row messages use the source
                    ' name "AddColumnToTable".
                    If CurrentView.GetRowCellValue(ctr, CurrentView.Columns(DataSource.Columns(ColumnLocation).ColumnName)) IsNot Nothing Then
                        Dim ColumnExpression As String = CurrentView.Columns(DataSource.Columns(ColumnLocation).ColumnName).UnboundExpression
                        Dim DataController As DevExpress.Data.BaseGridController = (CType(DirectCast(CurrentView, DevExpress.XtraGrid.Views.Base.BaseView).GridControl.MainView, DevExpress.XtraGrid.Views.Grid.GridView)).DataController
                        Dim operator1 As CriteriaOperator = DevExpress.Data.Filtering.CriteriaOperator.Parse(ColumnExpression)
                        Dim ex As New System.Exception
                        Dim evaluator = DataController.CreateExpressionEvaluator(operator1, True, ex)
                        Dim Result As Object = evaluator.Evaluate(ctr)

                        DataSource.Rows(ctr)(ColumnLocation) = Result
                    End If
                Catch ex3 As Exception
                    If iErrorCount < 100 Then
                        GlobalVars.AddViewError(ex3.Message, "AddColumnToTable", "Error adding row value, row: " & ctr)
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error adding row value, row: " & ctr & ". " & ex3.Message, False, "AddColumnToTable", "Warning", 506, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                    Else
                        GlobalVars.AddViewError(ex3.Message, "AddColumnToTable", "Max error count reached for this expression.  Please review this expression: " & DataSource.Columns(ColumnLocation).ColumnName & ctr)
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Max error count reached for this expression.  Please review this expression: " & DataSource.Columns(ColumnLocation).ColumnName & ctr, False, "AddColumnToTable", "Warning", 505, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Exit For
                    End If
                    iErrorCount += 1
                End Try
            Next
        Catch ex As Exception
            GlobalVars.AddViewError(ex.Message, "UpdateColumnToTable", "Error updating column data")
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error applying column data. " & ex.Message, False, "UpdateColumnToTable", "Error", 504, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
        End Try
        CurrentView.SortInfo.ClearAndAddRange(PreviousSorting)
        CurrentView.ActiveFilterString = CriteriaOperator.ToString(PreviousFilter.Criteria)
        Return DataSource
    End Function

    '' Replaces the character at the given index


    Public Function ChangeCharacter(ByVal Value As String, ByVal ReplaceChar As String, ByVal Index As Integer) As String
        ' Replaces the single character at Index with ReplaceChar, which may be longer or empty;
        ' for example "abcd", "X", 1 gives "a" & "X" & "cd" = "aXcd". Index must be from 0 to
        ' Value.Length - 1, or Substring throws.
        Dim sFirst, sSecond As String
        sFirst = Value.Substring(0, Index)
        sSecond = Value.Substring(Index + 1)
        Return sFirst & ReplaceChar & sSecond
    End Function

    ''' <summary>
    ''' Builds GlobalVars.AppConnections.BindingTableFiltered from BindingTable in one of two modes.
    ''' In advanced mode it uses the user's text filter. Otherwise it uses
    ''' ExpressionFilterStatement, and sorting is controlled by the CSS setting.
    ''' </summary>
    Private Sub FilterExpressions()
        ''Applies a filter by expressions to the filtered returns table

        If GlobalVars.RunInfo.View.AdvancedFilteringOption Then ''Model default value

            ' The VDM expressions are filtered first; the user's filter text from txtDataSetFilter
            ' is applied afterwards, and only when it is not empty.
            ClientSideFormulas.FilterVDMExpressions()
            If txtDataSetFilter.Text <> "" Then
                Try
                    Dim RawData = GlobalVars.AppConnections.BindingTable
                    ' DataView.RowFilter uses ADO.NET expression syntax, so any syntax error in
                    ' the box throws here and is recorded as a view error; BindingTableFiltered
                    ' and dtDVSummary then keep their earlier values.
                    GlobalVars.DVDetails = New DataView(RawData) With {.RowFilter = txtDataSetFilter.Text, .Sort = ClientSideSortStatement}
                    ' ToTable copies only the rows that pass the filter, in the view's sort order,
                    ' into a new table that no longer depends on BindingTable.
                    GlobalVars.AppConnections.BindingTableFiltered = GlobalVars.DVDetails.ToTable
                    ' dtDVSummary gets its own copy, so the detail and summary tables do not share
                    ' row objects.
                    GlobalVars.dtDVSummary = GlobalVars.DVDetails.ToTable.Copy
                Catch applyFilter As Exception
                    GlobalVars.AddViewError(applyFilter.Message, "FilterExpressions", "Applying Filter")
                End Try
            End If
        Else

            ' Newlines are replaced with spaces, so the filter is logged on one line.
            WriteLog(ProcessID, RunInfo.View.ViewName, "Expression Filter Detected.  Table filter applied: " & ExpressionFilterStatement.Replace(vbNewLine, " "), False, "EndDetailProcess", "Info", 1988, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))

            Dim RawTable As DataTable = GlobalVars.AppConnections.BindingTable

            ' Case-sensitive test: only a statement that contains "VDMEX" in upper case is used as
            ' a row filter; otherwise only the optional sort runs.
            If ExpressionFilterStatement.Contains("VDMEX") Then
                Try
                    ' If this filter throws, BindingTableFiltered keeps its earlier value, and the
                    ' CSS sort below then works on that earlier table.
                    GlobalVars.DVDetails = New DataView(RawTable) With {.RowFilter = ExpressionFilterStatement, .Sort = ClientSideSortStatement}
                    GlobalVars.AppConnections.BindingTableFiltered = GlobalVars.DVDetails.ToTable
                Catch applyFilter As Exception
                    GlobalVars.AddViewError(applyFilter.Message, "FilterExpressions", "Applying Filter")
                End Try
                ' With CSS on, the sort is applied a second time to the already filtered table, in
                ' its own DataView.
                If GlobalVars.VDMSettings.CSS Then ''Apply sort after table is updated with filtering

                    Try
                        GlobalVars.DVDetails = New DataView(GlobalVars.AppConnections.BindingTableFiltered) With {.Sort = ClientSideSortStatement}
                        GlobalVars.AppConnections.BindingTableFiltered = GlobalVars.DVDetails.ToTable
                    Catch applySort As Exception
                        GlobalVars.AddViewError(applySort.Message, "FilterExpressions", "Applying Sort")
                    End Try
                End If

            Else
                ' Without a "VDMEX" filter, BindingTableFiltered is rebuilt only when CSS is on;
                ' with CSS off it is left as it was.
                If GlobalVars.VDMSettings.CSS Then ''Apply sort after table is updated with filtering

                    Try
                        GlobalVars.DVDetails = New DataView(RawTable) With {.Sort = ClientSideSortStatement}
                        GlobalVars.AppConnections.BindingTableFiltered = GlobalVars.DVDetails.ToTable
                    Catch applySort As Exception
                        GlobalVars.AddViewError(applySort.Message, "FilterExpressions", "Applying Sort")
                    End Try
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' BeginInvoke posts the DetailProcessingFinish delegate, which points to EndDetailProcess, to
    ''' the form's message loop and returns at once. So EndDetailProcess runs later on the form's
    ''' thread, even when StartDetailProcess is called from another thread, and the caller does not
    ''' wait for it.
    ''' </summary>
    Private Sub StartDetailProcess()
        BeginInvoke(DetailProcessingFinish)
    End Sub

End Class
