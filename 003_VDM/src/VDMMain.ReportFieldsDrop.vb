' Handles drops onto the report-field list, which work in one of two modes. When ReportListReorder
' is set, the drop moves an item within the list, and the matching entry in the view's
' ReportFields is moved with it. Otherwise the drop comes from the tvFiles tree. The selected
' node's level, whether several databases are in use and whether the connection prefixes a schema
' together decide what is added: a whole table through AddReportTable, or one ReportField that is
' either appended directly or passed to AddTable. The shared state consists of NodeClicked, the
' selected connection and the AddTableToList flags in GlobalVars.AppConnections, and
' RestoreGridLayout. Option Compare Text makes every string comparison below case-insensitive, so
' a node value such as "@vdmex" matches "@VDMEX".
Option Compare Text

Imports Microsoft.VisualBasic.ApplicationServices
Imports DevExpress.XtraEditors
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports System.Data.SqlClient
Imports System.Security.Cryptography

Partial Public Class VDMMain
    Inherits RibbonForm
    Implements IAdvancedQueryAutocompleteHost


    ''' <summary>
    ''' Any exception raised in either mode is caught and logged. The flag reset and the chat
    ''' refresh after End Try run on every exit path, including the early Exit Try.
    ''' </summary>
    Private Sub LstReportFields_DragDrop(sender As Object, e As DragEventArgs) Handles lstReportFields.DragDrop
        Try

            Dim dropPointBefore As Point
            Dim dropIndex As Integer
            Dim temp As Integer
            Dim selectedfield As String

            ' The view is marked as changed before any work happens, so a drop that later fails
            ' still counts as a change. The reorder path calls this again after the move.
            GlobalVars.ChangesMade()

            ' The text payload is converted implicitly from Object to Integer. In reorder mode it
            ' is the index of the list item being dragged, and non-numeric text raises an
            ' exception that lands in the Catch block.
            temp = e.Data.GetData(DataFormats.Text)
            dropPointBefore.X = e.X
            dropPointBefore.Y = e.Y

            ' DragEventArgs gives screen coordinates, so they are converted to the list's client
            ' space first. IndexFromPoint returns -1 when the point is not over an item, for
            ' example below the last entry.
            dropIndex = lstReportFields.IndexFromPoint(lstReportFields.PointToClient(dropPointBefore))

            If ReportListReorder Then
                '*************** REORDER LIST
                If e.Data.GetDataPresent(DataFormats.Text) Then

                    ' A drop outside any item (-1) leaves the list box order unchanged.
                    If dropIndex <> -1 Then
                        Dim movefield As Object
                        ' dropIndex was measured before the removal, so the item takes the
                        ' position of the item under the cursor. For example, with A,B,C,D,
                        ' dragging A (temp 0) onto C (dropIndex 2) removes A to give B,C,D, then
                        ' inserts at 2 to give B,C,A,D.
                        movefield = lstReportFields.Items(temp)
                        lstReportFields.Items.Remove(movefield)
                        lstReportFields.Items.Insert(dropIndex, movefield)
                        ' The moved item is selected so that SelectedItem on the next line names
                        ' it.
                        lstReportFields.SetSelected(dropIndex, True)
                    End If
                    selectedfield = lstReportFields.SelectedItem.ToString
                    Dim i As Integer
                    ' The loop finds the first ReportField whose Value matches the moved name. It
                    ' then removes the entry at temp rather than at i, so the collection stays in
                    ' step with the list box only while both hold the same order.
                    For i = 0 To GlobalVars.RunInfo.View.ReportFields.Count - 1
                        ' A -1 drop index skips every iteration, so ReportFields is left unchanged
                        ' whenever the list was.
                        If dropIndex <> -1 AndAlso GlobalVars.RunInfo.View.ReportFields.Item(i).Value = selectedfield Then
                            Dim movefield As ReportField
                            movefield = GlobalVars.RunInfo.View.ReportFields(i)
                            GlobalVars.RunInfo.View.ReportFields.RemoveAt(temp)
                            GlobalVars.RunInfo.View.ReportFields.Insert(dropIndex, movefield)
                            Exit For
                        End If
                    Next
                End If
                ' The flag is cleared so the next drop is treated as coming from the tree unless a
                ' new internal drag sets it again.
                ReportListReorder = False
                GlobalVars.ChangesMade()
                ' RestoreGridLayout is cleared after every branch that changes the report fields.
                GlobalVars.RestoreGridLayout = False
            Else
                ' Dropping the command-tables container itself adds nothing. Exit Try jumps past
                ' the Catch block, so the cleanup after End Try still runs.
                If tvFiles.FocusedNode.GetValue(0) = "@CommandTables" Then
                    Exit Try
                End If
                ' The node handled below is the first selected node, while the guard above and the
                ' sync below read the focused node.
                PreviousNodeClicked = NodeClicked
                NodeClicked = tvFiles.Selection(0)
                ' The advanced-query tree is moved to the node whose "Tables" value matches the
                ' dropped node.
                tvAdvQueryFiles.FocusedNode = tvAdvQueryFiles.FindNodeByFieldValue("Tables", tvFiles.FocusedNode.GetValue(0))
                ' The level returned here chooses the branch, and each branch reads the
                ' connection, schema and table from a fixed number of ParentNode steps above the
                ' dropped node.
                Dim clickedLevel As Integer = NodeLevel(tvFiles.Selection(0), 0)
                ' viewWork is the view that tables and fields are added to in the branches below.
                Dim viewWork As ViewInfo = GlobalVars.RunInfo.ReturnView()
                If GlobalVars.VDMSettings.MultipleDatabase Then
                    ' A level-1 node whose parent is "Database Files" is a file table rather than
                    ' a database table.
                    If clickedLevel = 1 AndAlso NodeClicked.ParentNode.GetValue(0) = "Database Files" Then
                        Dim connectionObject As ConnectionSchema
                        ' The connection is switched, and the tree images reset, only when the
                        ' dropped node belongs to a different connection than the selected one.
                        If GlobalVars.AppConnections.SelectedConnection <> ConnectionNode(NodeClicked, 1).GetDisplayText("Tables") Then
                            Dim connNode As DevExpress.XtraTreeList.Nodes.TreeListNode
                            connNode = ConnectionNode(NodeClicked, 1)
                            GlobalVars.AppConnections.SetConnection(connNode.GetDisplayText("Tables"))
                            ResetTVFilesImages()
                        End If
                        ' The "Database Files" connection caches one FileTable. It is loaded when
                        ' empty and reloaded when its Name differs from the dropped node. For
                        ' example, a cached "Orders" with a dropped "Customers" is replaced.
                        connectionObject = GlobalVars.AppConnections.ReturnConnection("Database Files")
                        If (connectionObject.DataFileInfo Is Nothing) Then
                            Dim fileTableInfo As FileTable = GetFileTable(NodeClicked.GetValue(0))
                            connectionObject.DataFileInfo = fileTableInfo
                        ElseIf connectionObject.DataFileInfo.Name <> NodeClicked.GetValue(0) Then
                            Dim fileTableInfo As FileTable = GetFileTable(NodeClicked.GetValue(0))
                            connectionObject.DataFileInfo = fileTableInfo
                        End If

                        ' Child nodes mean the table's columns are already in the tree, so the
                        ' table can be added at once.
                        If NodeClicked.Nodes.Count > 0 Then
                            GlobalVars.AppConnections.AddTableToList = True
                            GlobalVars.AppConnections.AddTableToListName = NodeClicked.GetValue(0)
                            AddReportTable(NodeClicked.GetValue(0))
                            GlobalVars.RestoreGridLayout = False
                        Else
                            ' When the table has no columns yet, they are loaded into the node
                            ' first. The table is then added with the extra arguments True and
                            ' viewWork.
                            PopulateTables.PopulateTableColumns(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), NodeClicked, "", NodeClicked.GetValue(0))
                            AddReportTable(NodeClicked.GetValue(0), True, viewWork)
                            GlobalVars.RestoreGridLayout = False
                        End If

                    ElseIf clickedLevel = 1 AndAlso Not GlobalVars.AppConnections.PrefixSchema(ConnectionNode(NodeClicked, 1).GetDisplayText("Tables")) Then
                        If GlobalVars.AppConnections.SelectedConnection <> ConnectionNode(NodeClicked, 1).GetDisplayText("Tables") Then
                            Dim connNode As DevExpress.XtraTreeList.Nodes.TreeListNode
                            connNode = ConnectionNode(NodeClicked, 1)
                            GlobalVars.AppConnections.SetConnection(connNode.GetDisplayText("Tables"))
                            ResetTVFilesImages()
                        End If
                        If NodeClicked.Nodes.Count > 0 Then
                            GlobalVars.AppConnections.AddTableToList = True
                            GlobalVars.AppConnections.AddTableToListName = NodeClicked.GetValue(0)
                            AddReportTable(NodeClicked.GetValue(0))
                            GlobalVars.RestoreGridLayout = False
                        Else
                            PopulateTables.PopulateTableColumns(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), NodeClicked, "", NodeClicked.GetValue(0))
                            AddReportTable(NodeClicked.GetValue(0), True, viewWork)
                            GlobalVars.RestoreGridLayout = False
                        End If
                    ElseIf clickedLevel = 2 AndAlso Not GlobalVars.AppConnections.PrefixSchema(ConnectionNode(NodeClicked, 2).GetDisplayText("Tables")) Then
                        If GlobalVars.AppConnections.Closed(ConnectionNode(NodeClicked, 2).GetDisplayText("Tables")) Then
                            GlobalVars.AppConnections.ReOpenConnection(ConnectionNode(NodeClicked, 2).GetDisplayText("Tables"))
                        End If
                        GlobalVars.AppConnections.SetConnection(ConnectionNode(NodeClicked, 2).GetDisplayText("Tables"))
                        ' A command table's columns are loaded only if the node has none yet. The
                        ' whole command table is then added.
                        If NodeClicked.ParentNode.GetValue(0) = "@CommandTables" Then
                            If NodeClicked.Nodes.Count = 0 Then
                                PopulateTables.PopulateCommandTableColumns(tvFiles, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), NodeClicked, NodeClicked.ParentNode.GetValue(0), NodeClicked.GetValue(0))
                            End If
                            GlobalVars.AppConnections.AddTableToList = True
                            GlobalVars.AppConnections.AddTableToListName = NodeClicked.GetValue(0)
                            AddReportTable(NodeClicked.GetValue(0), True)
                            GlobalVars.RestoreGridLayout = False
                        Else
                            Dim newField As ReportField = New ReportField
                            ' The parent node's value marks three special groups: expressions,
                            ' formulas and database functions. Any other parent is an ordinary
                            ' table.
                            Select Case NodeClicked.ParentNode.GetValue(0)
                                ' An expression keeps its group name as Table and is appended to
                                ' viewWork and inserted into the list directly, without AddTable.
                                Case "@VDMEX"
                                    newField.Field = NodeClicked.GetValue(0)
                                    newField.Table = NodeClicked.ParentNode.GetValue(0)
                                    newField.Connection = NodeClicked.ParentNode.ParentNode.GetValue(0)
                                    newField.Type = "Expression"
                                    viewWork.ReportFields.Add(newField)
                                    newField.InsertToList(True, viewWork)
                                    GlobalVars.RestoreGridLayout = False
                                ' A formula gets no Table value, only a Field, Connection and
                                ' Type.
                                Case "@VDM"
                                    newField.Field = NodeClicked.GetValue(0)
                                    newField.Connection = NodeClicked.ParentNode.ParentNode.GetValue(0)
                                    newField.Type = "Formula"
                                    viewWork.ReportFields.Add(newField)
                                    newField.InsertToList(True, viewWork)
                                    GlobalVars.RestoreGridLayout = False
                                Case "@DBF"
                                    newField.Field = NodeClicked.GetValue(0)
                                    newField.Table = "@DBF"
                                    newField.Connection = NodeClicked.ParentNode.ParentNode.GetValue(0)
                                    ' The database function's body comes from a per-database file,
                                    ' built as DefaultFormulasDirectory, then ReturnDBName(), then
                                    ' "\", then the field name, then ".VDMDBF". A missing or empty
                                    ' file raises an exception that is logged by the Catch block.
                                    Dim arr() As String = System.IO.File.ReadAllLines(GlobalVars.VDMSettings.DefaultFormulasDirectory & ReturnDBName() & "\" & newField.Field & ".VDMDBF")
                                    ' Only the first line is read, and the "<br/>" markers in it
                                    ' become real line breaks.
                                    newField.CustomFunction = arr(0).Replace("<br/>", vbCrLf)
                                    newField.Type = "Database Function"
                                    viewWork.ReportFields.Add(newField)
                                    newField.InsertToList(True, viewWork)
                                    GlobalVars.RestoreGridLayout = False
                                Case Else
                                    ' This is an ordinary column, whose grandparent node is the
                                    ' connection. The field is not appended to viewWork here; it
                                    ' is passed to AddTable with the AddTableToList flags set, so
                                    ' its table is added by name.
                                    If GlobalVars.AppConnections.Exists(NodeClicked.ParentNode.ParentNode.GetValue(0)) Then
                                        ' For file tables, the cached FileTable is refreshed the
                                        ' same way as at level 1, using the parent table's name.
                                        If NodeClicked.ParentNode.ParentNode.GetValue(0) = "Database Files" Then
                                            Dim connectionObject As ConnectionSchema
                                            connectionObject = GlobalVars.AppConnections.ReturnConnection("Database Files")
                                            If (connectionObject.DataFileInfo Is Nothing) Then
                                                Dim fileTableInfo As FileTable = GetFileTable(NodeClicked.ParentNode.GetValue(0))
                                                connectionObject.DataFileInfo = fileTableInfo
                                            ElseIf connectionObject.DataFileInfo.Name <> NodeClicked.ParentNode.GetValue(0) Then
                                                Dim fileTableInfo As FileTable = GetFileTable(NodeClicked.ParentNode.GetValue(0))
                                                connectionObject.DataFileInfo = fileTableInfo
                                            End If
                                        End If
                                        newField.Field = NodeClicked.GetValue(0)
                                        newField.Table = NodeClicked.ParentNode.GetValue(0)
                                        newField.Connection = NodeClicked.ParentNode.ParentNode.GetValue(0)
                                        newField.Type = "Data Field"
                                        GlobalVars.AppConnections.AddTableToList = True
                                        GlobalVars.AppConnections.AddTableToListName = newField.Table
                                        newField.AddTable(newField.Field)
                                        GlobalVars.RestoreGridLayout = False
                                    ElseIf NodeClicked.ParentNode.ParentNode.GetValue(0) = "Database Files" Then
                                        newField.Field = NodeClicked.GetValue(0)
                                        newField.Table = NodeClicked.ParentNode.GetValue(0)
                                        newField.Connection = NodeClicked.ParentNode.ParentNode.GetValue(0)
                                        newField.Type = "Data Field"
                                        GlobalVars.AppConnections.AddTableToList = True
                                        GlobalVars.AppConnections.AddTableToListName = newField.Table
                                        newField.AddTable(newField.Field)
                                        GlobalVars.RestoreGridLayout = False
                                    End If
                            End Select
                        End If
                    ElseIf clickedLevel = 2 AndAlso GlobalVars.AppConnections.PrefixSchema(ConnectionNode(NodeClicked, 2).GetDisplayText("Tables")) Then
                        'prefix schema at connection level
                        If GlobalVars.AppConnections.SelectedConnection <> ConnectionNode(NodeClicked, 2).GetDisplayText("Tables") Then
                            Dim connNode As DevExpress.XtraTreeList.Nodes.TreeListNode
                            connNode = ConnectionNode(NodeClicked, 2)
                            GlobalVars.AppConnections.SetConnection(connNode.GetDisplayText("Tables"))
                            ResetTVFilesImages()
                        End If
                        If NodeClicked.Nodes.Count > 0 Then
                            GlobalVars.AppConnections.AddTableToList = True
                            ' Command tables are added under their bare name. Other tables are
                            ' named schema.table; for example, schema "dbo" and table "Orders"
                            ' give "dbo.Orders".
                            If NodeClicked.ParentNode.GetValue(0) = "@CommandTables" Then
                                GlobalVars.AppConnections.AddTableToListName = NodeClicked.GetValue(0)
                                AddReportTable(NodeClicked.GetValue(0), True)
                                GlobalVars.RestoreGridLayout = False
                            Else
                                GlobalVars.AppConnections.AddTableToListName = NodeClicked.ParentNode.GetValue(0) & "." & NodeClicked.GetValue(0)
                                AddReportTable(NodeClicked.ParentNode.GetValue(0) & "." & NodeClicked.GetValue(0))
                                GlobalVars.RestoreGridLayout = False
                            End If
                        Else
                            ' The node has no children yet, so it is either a command table or a
                            ' special group entry, or a table whose columns must be loaded before
                            ' it is added.
                            If NodeClicked.ParentNode.GetValue(0) = "@CommandTables" Then
                                If NodeClicked.Nodes.Count = 0 Then
                                    PopulateTables.PopulateCommandTableColumns(tvFiles, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), NodeClicked, NodeClicked.ParentNode.GetValue(0), NodeClicked.GetValue(0))
                                End If
                                GlobalVars.AppConnections.AddTableToList = True
                                GlobalVars.AppConnections.AddTableToListName = NodeClicked.GetValue(0)
                                AddReportTable(NodeClicked.GetValue(0), True)
                                GlobalVars.RestoreGridLayout = False
                            Else
                                Dim newField As ReportField = New ReportField
                                Select Case NodeClicked.ParentNode.GetValue(0)
                                    Case "@VDMEX"
                                        newField.Field = NodeClicked.GetValue(0)
                                        newField.Table = NodeClicked.ParentNode.GetValue(0)
                                        newField.Connection = NodeClicked.ParentNode.ParentNode.GetValue(0)
                                        newField.Type = "Expression"
                                        viewWork.ReportFields.Add(newField)
                                        newField.InsertToList(True, viewWork)
                                        GlobalVars.RestoreGridLayout = False
                                    Case "@VDM"
                                        newField.Field = NodeClicked.GetValue(0)
                                        newField.Connection = NodeClicked.ParentNode.ParentNode.GetValue(0)
                                        newField.Type = "Formula"
                                        viewWork.ReportFields.Add(newField)
                                        newField.InsertToList(True, viewWork)
                                        GlobalVars.RestoreGridLayout = False
                                    Case "@DBF"
                                        newField.Field = NodeClicked.GetValue(0)
                                        newField.Table = "@DBF"
                                        newField.Connection = NodeClicked.ParentNode.ParentNode.GetValue(0)
                                        Dim arr() As String = System.IO.File.ReadAllLines(GlobalVars.VDMSettings.DefaultFormulasDirectory & ReturnDBName() & "\" & newField.Field & ".VDMDBF")
                                        newField.CustomFunction = arr(0).Replace("<br/>", vbCrLf)

                                        newField.Type = "Database Function"
                                        viewWork.ReportFields.Add(newField)
                                        newField.InsertToList(True, viewWork)
                                        GlobalVars.RestoreGridLayout = False
                                    Case Else
                                        ' The columns are loaded with the schema node's value as
                                        ' the schema argument, unlike the empty schema passed for
                                        ' unprefixed tables.
                                        PopulateTables.PopulateTableColumns(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), NodeClicked, NodeClicked.ParentNode.GetValue(0), NodeClicked.GetValue(0))
                                        AddReportTable(NodeClicked.ParentNode.GetValue(0) & "." & NodeClicked.GetValue(0), True, viewWork)
                                        GlobalVars.RestoreGridLayout = False
                                End Select
                            End If
                        End If

                    ElseIf clickedLevel = 3 AndAlso GlobalVars.AppConnections.PrefixSchema(ConnectionNode(NodeClicked, 3).GetDisplayText("Tables")) Then
                        If GlobalVars.AppConnections.Closed(ConnectionNode(NodeClicked, 3).GetDisplayText("Tables")) Then
                            GlobalVars.AppConnections.ReOpenConnection(ConnectionNode(NodeClicked, 3).GetDisplayText("Tables"))
                        End If
                        GlobalVars.AppConnections.SetConnection(ConnectionNode(NodeClicked, 3).GetDisplayText("Tables"))
                        ' The column is added only if the node three levels up is a known
                        ' connection, or, failing that, if the node two levels up is "Database
                        ' Files". Otherwise nothing is added.
                        If GlobalVars.AppConnections.Exists(NodeClicked.ParentNode.ParentNode.ParentNode.GetValue(0)) Then
                            Dim newField As ReportField = New ReportField
                            If NodeClicked.ParentNode.ParentNode.GetValue(0) = "@CommandTables" Then
                                newField.Field = NodeClicked.GetValue(0)
                                newField.Table = NodeClicked.ParentNode.GetValue(0)
                                ' Command-table columns use "@CommandTable" as their schema marker
                                ' and pass True to AddTable.
                                newField.Schema = "@CommandTable"
                                newField.Connection = NodeClicked.ParentNode.ParentNode.ParentNode.GetValue(0)
                                newField.Type = "Data Field"
                                GlobalVars.AppConnections.AddTableToList = True
                                GlobalVars.AppConnections.AddTableToListName = newField.Table
                                newField.AddTable(newField.Field, True)
                                GlobalVars.RestoreGridLayout = False
                            Else
                                newField.Field = NodeClicked.GetValue(0)
                                newField.Schema = NodeClicked.ParentNode.ParentNode.GetValue(0)
                                newField.Table = NodeClicked.ParentNode.GetValue(0)
                                newField.Connection = NodeClicked.ParentNode.ParentNode.ParentNode.GetValue(0)
                                newField.Type = "Data Field"
                                GlobalVars.AppConnections.AddTableToList = True
                                GlobalVars.AppConnections.AddTableToListName = newField.Table
                                newField.AddTable(newField.Field)
                                GlobalVars.RestoreGridLayout = False
                            End If
                        ElseIf NodeClicked.ParentNode.ParentNode.GetValue(0) = "Database Files" Then
                            Dim newField As ReportField = New ReportField
                            newField.Field = NodeClicked.GetValue(0)
                            newField.Table = NodeClicked.ParentNode.GetValue(0)
                            newField.Connection = NodeClicked.ParentNode.ParentNode.GetValue(0)
                            newField.Type = "Data Field"
                            GlobalVars.AppConnections.AddTableToList = True
                            GlobalVars.AppConnections.AddTableToListName = newField.Table
                            newField.AddTable(newField.Field)
                            GlobalVars.RestoreGridLayout = False
                        End If
                    ElseIf clickedLevel = 3 AndAlso Not GlobalVars.AppConnections.PrefixSchema(ConnectionNode(NodeClicked, 3).GetDisplayText("Tables")) Then
                        If GlobalVars.AppConnections.Closed(ConnectionNode(NodeClicked, 3).GetDisplayText("Tables")) Then
                            GlobalVars.AppConnections.ReOpenConnection(ConnectionNode(NodeClicked, 3).GetDisplayText("Tables"))
                        End If
                        GlobalVars.AppConnections.SetConnection(ConnectionNode(NodeClicked, 3).GetDisplayText("Tables"))
                        If GlobalVars.AppConnections.Exists(NodeClicked.ParentNode.ParentNode.ParentNode.GetValue(0)) Then
                            Dim newField As ReportField = New ReportField
                            If NodeClicked.ParentNode.ParentNode.GetValue(0) = "@CommandTables" Then
                                newField.Field = NodeClicked.GetValue(0)
                                newField.Table = NodeClicked.ParentNode.GetValue(0)
                                newField.Schema = "@CommandTable"
                                newField.Connection = NodeClicked.ParentNode.ParentNode.ParentNode.GetValue(0)
                                newField.Type = "Data Field"
                                GlobalVars.AppConnections.AddTableToList = True
                                GlobalVars.AppConnections.AddTableToListName = newField.Table
                                newField.AddTable(newField.Field, True)
                                GlobalVars.RestoreGridLayout = False
                            Else
                                newField.Field = NodeClicked.GetValue(0)
                                newField.Schema = NodeClicked.ParentNode.ParentNode.GetValue(0)
                                newField.Table = NodeClicked.ParentNode.GetValue(0)
                                newField.Connection = NodeClicked.ParentNode.ParentNode.ParentNode.GetValue(0)
                                newField.Type = "Data Field"
                                GlobalVars.AppConnections.AddTableToList = True
                                GlobalVars.AppConnections.AddTableToListName = newField.Table
                                newField.AddTable(newField.Field)
                                GlobalVars.RestoreGridLayout = False
                            End If
                        ElseIf NodeClicked.ParentNode.ParentNode.GetValue(0) = "Database Files" Then
                            Dim newField As ReportField = New ReportField
                            newField.Field = NodeClicked.GetValue(0)
                            newField.Table = NodeClicked.ParentNode.GetValue(0)
                            newField.Connection = NodeClicked.ParentNode.ParentNode.GetValue(0)
                            newField.Type = "Data Field"
                            GlobalVars.AppConnections.AddTableToList = True
                            GlobalVars.AppConnections.AddTableToListName = newField.Table
                            newField.AddTable(newField.Field)
                            GlobalVars.RestoreGridLayout = False
                        End If
                    End If

                Else
                    'Single Connection
                    If GlobalVars.AppConnections.PrefixSchema() Then
                        ' Level 1 here is a table under a schema node. The schema.table name is
                        ' used for both the list flag and AddReportTable.
                        If clickedLevel = 1 Then

                            If NodeClicked.Nodes.Count > 0 Then
                                GlobalVars.AppConnections.AddTableToList = True
                                GlobalVars.AppConnections.AddTableToListName = NodeClicked.ParentNode.GetValue(0) & "." & NodeClicked.GetValue(0)
                                AddReportTable(NodeClicked.ParentNode.GetValue(0) & "." & NodeClicked.GetValue(0))
                                GlobalVars.RestoreGridLayout = False
                            Else
                                PopulateTables.PopulateTableColumns(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), NodeClicked, NodeClicked.ParentNode.GetValue(0), NodeClicked.GetValue(0))
                                AddReportTable(NodeClicked.ParentNode.GetValue(0) & "." & NodeClicked.GetValue(0), True, viewWork)
                                GlobalVars.RestoreGridLayout = False
                            End If
                        ElseIf clickedLevel = 2 Then

                            If NodeClicked.ParentNode.GetValue(0) <> "@VDMEX" Then
                                AddReportTable(NodeClicked.ParentNode.ParentNode.GetValue(0) & "." & NodeClicked.ParentNode.GetValue(0))
                            End If
                            Dim newField As ReportField = New ReportField
                            newField.Field = NodeClicked.GetValue(0)
                            newField.Table = NodeClicked.ParentNode.GetValue(0)
                            newField.Schema = NodeClicked.ParentNode.ParentNode.GetValue(0)
                            newField.Type = "Data Field"
                            newField.Connection = GlobalVars.AppConnections.SelectedConnection
                            viewWork.ReportFields.Add(newField)
                            newField.InsertToList(True, viewWork)
                        End If
                    Else
                        ' Without schema prefixing, tables sit at level 0. Their columns are
                        ' loaded before the add only when the node has no children yet.
                        If clickedLevel = 0 Then
                            If NodeClicked.Nodes.Count > 0 Then
                                AddReportTable(NodeClicked.GetValue(0), True, viewWork)
                            Else
                                PopulateTables.PopulateTableColumns(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), NodeClicked, "", NodeClicked.GetValue(0))
                                AddReportTable(NodeClicked.GetValue(0), True, viewWork)
                                GlobalVars.RestoreGridLayout = False
                            End If
                        ElseIf clickedLevel = 1 Then

                            If NodeClicked.ParentNode.GetValue(0) <> "@VDMEX" Then
                                AddReportTable(NodeClicked.ParentNode.GetValue(0))
                            End If
                            Dim newField As ReportField = New ReportField
                            newField.Field = NodeClicked.GetValue(0)
                            newField.Table = NodeClicked.ParentNode.GetValue(0)
                            newField.Schema = ""
                            newField.Type = "Data Field"
                            newField.Connection = GlobalVars.AppConnections.SelectedConnection
                            viewWork.ReportFields.Add(newField)
                            newField.InsertToList(True, viewWork)
                        ElseIf clickedLevel = 2 Then
                            PopulateTables.PopulateTableColumns(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), NodeClicked, "", NodeClicked.GetValue(0))
                        End If
                    End If
                End If

            End If
        Catch ex As Exception
            ' Errors are logged with code 401 against the current view and the selected
            ' connection, so a failed drop leaves no message other than this log entry.
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error dropping report field. " + ex.Message, False, "ReportFieldsDragDrop", "Error", 401, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
        ' DoMouseDouble is cleared after every drop, whether it succeeded, failed or exited early.
        DoMouseDouble = False
        ' The builder chat is refreshed after every drop, including ones that changed nothing or
        ' failed.
        RefreshBuilderChatAfterReportDefinitionChange()
    End Sub

End Class
