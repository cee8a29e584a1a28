' Option Compare Text makes every string comparison here case-insensitive, including the
' "Measures", "Dimensions" and "Database Files" checks. The code covers three areas. It edits and
' appends file-backed database tables: it rewrites the .vdmdbf definition file as "!!Key!!value"
' lines around an XML column structure, then rebuilds the SQL table and reloads its records. It
' also handles dragging cube measures and dimensions into the MDX tree lists, keeping each view
' tied to one cube through ViewInfo.MDXCube. Finally, it sizes splitters and collapses the
' auto-hide tables/fields panel when the user clicks outside it.
Option Compare Text
Option Explicit On

Imports Microsoft.Data.SqlClient
Imports System.IO
Imports System.Net.Mail
Imports System.Reflection
Imports System.Security.Principal
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Columns
Imports DevExpress.XtraTreeList.Nodes


Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    'UI Controls
    Private tablesFieldsBrowserHost As DevExpress.XtraEditors.PanelControl
    ''' <summary>
    ''' Set True once a collapse has been posted with BeginInvoke, and cleared when that callback
    ''' runs or posting fails. While it is True, further mouse-down messages are ignored, so at most
    ''' one hide is queued.
    ''' </summary>
    Private tablesFieldsOutsideClickCollapsePending As Boolean

    'UI Logic

    Friend WithEvents SplitContainerColumnsAndRows As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents SplitContainerMeasuresAndFilters As DevExpress.XtraEditors.SplitContainerControl

#Region "File Functions"


    ''' <summary>
    ''' Unsaved view changes are settled first: Cancel, or a cancelled save, aborts. Otherwise the
    ''' form is reset and AddDatabaseFile opens in edit mode on the clicked table. Failures
    ''' anywhere, including import errors raised below, are only logged under 50005.
    ''' </summary>
    Private Sub BtnEditDatabaseFile_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnEditDatabaseFile.ItemClick

        Try
            ' This flag turns True only on paths that have already reset the form, so the edit
            ' dialog never opens over unresolved view changes.
            Dim ShouldOpenEditDialog As Boolean = False

            If GlobalVars.ViewChangesMade Then
                Select Case ShowSaveChangesPrompt(False)
                    Case DialogResult.Cancel
                        Exit Try
                    Case DialogResult.Yes
                        ' PerformClick runs the save handler before the next line, so
                        ' SaveFileDialogCanceled already shows whether the user backed out of
                        ' saving.
                        iSave.PerformClick()
                        If GlobalVars.SaveFileDialogCanceled Then Exit Try
                        ResetFormAll("report_form_reset")
                        ShouldOpenEditDialog = True
                    Case DialogResult.No
                        ResetFormAll("report_form_reset")
                        ShouldOpenEditDialog = True
                End Select
            Else
                ResetFormAll("report_form_reset")
                ShouldOpenEditDialog = True
            End If

            If ShouldOpenEditDialog Then
                ' The node text is the table's name before editing. The old file and the old SQL
                ' table are removed under this name, while the new file and table use U.Name after
                ' the dialog.
                Dim TableClicked As String = NodeClicked.GetDisplayText(0)
                GlobalVars.WriteLog(GlobalVars.ProcessID, "", "User initiated edit table: " & TableClicked, False,
                                    "EditDatabaseFile", "Info", 50006, GlobalVars.AppConnections.
                                    ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                Dim U As FileTable = GetFileTable(TableClicked)

                Dim A As New AddDatabaseFile
                With A
                    .Edit = True
                    .DBFile = U
                End With
                A.ShowDialog()

                ' When the dialog was closed early, nothing on disk or in SQL is touched.
                If Not A.ClosedEarly Then
                    ' The old definition is deleted first. If the name is unchanged, the
                    ' StreamWriter below recreates the same path.
                    FileSystem.Kill(GlobalVars.VDMSettings.ProfilesDirectory & "Database Files\" & TableClicked & ".vdmdbf")
                    Dim s As New StreamWriter(GlobalVars.VDMSettings.ProfilesDirectory & "Database Files\" & U.Name & ".vdmdbf")
                    s.Write("!!Location!!" & U.Location & vbCrLf)
                    s.Write("!!Name!!" & U.Name & vbCrLf)
                    s.Write("!!Delimeter!!" & U.Delimiter & vbCrLf)
                    s.Write("!!Headers!!" & U.IncludeHeaders & vbCrLf)
                    s.Write("!!Type!!" & U.Type & vbCrLf)
                    s.Write("!!RefreshOnViewSearch!!" & U.RefreshOnViewSearch & vbCrLf)
                    s.Write("!!AddFileName!!" & U.AddFileName & vbCrLf)
                    s.Write("!!AddImportDate!!" & U.AddImportDate & vbCrLf)
                    s.Write("!!FieldsEnclosedInQuotes!!" & U.FieldsEnclosedInQuotes & vbCrLf)
                    s.Write("!!Delimited!!" & U.Delimited & vbCrLf)
                    s.Write("!!Template!!" & U.Templates & vbCrLf)
                    s.Write("!!FileSelection!!" & U.FileSelection & vbCrLf)
                    s.Write("!!TemplateType!!" & U.TemplateType & vbCrLf)
                    ' Locations are joined with "|": for example ["a.csv", "b.csv"] becomes
                    ' "a.csv|b.csv", and an empty list writes an empty value.
                    Dim tpp As String = ""
                    For [iS] As Integer = 0 To U.Locations.Count - 1
                        If [iS] = 0 Then
                            tpp = U.Locations([iS])
                        Else
                            tpp &= "|" & U.Locations([iS])
                        End If
                    Next
                    s.Write("!!Locations!!" & tpp & vbCrLf)
                    s.Write("!!Directory!!" & U.Directory & vbCrLf)
                    s.Write("!!JSONFile!!" & U.JSONFile & vbCrLf)
                    s.Write("!!JSONType!!" & U.JSONType & vbCrLf)
                    s.Write("!!JSONAWSCommand!!" & U.JSONAWSCommand & vbCrLf)
                    s.Write("!!JSONSelection!!" & U.JSONSelection & vbCrLf)
                    ' This marker, with the closing marker written after the XML, brackets the
                    ' column structure in the file.
                    s.Write("!!StartColumnInfo!!" & vbCrLf)
                    ' The writer is closed before the same path is reopened for appending, because
                    ' both handles target one file.
                    s.Close()
                    Using fs As New FileStream(GlobalVars.VDMSettings.ProfilesDirectory & "Database Files\" & U.Name & _
                                             ".vdmdbf", FileMode.Append)
                        ' DataTable.WriteXml refuses a table without a TableName, so a fixed name
                        ' is assigned before serializing, with the schema included.
                        U.StructuredTable.TableName = "ColumnStructure"
                        U.StructuredTable.WriteXml(fs, XmlWriteMode.WriteSchema)
                    End Using
                    ' The file is opened a third time in append mode. The leading CRLF puts the
                    ' end marker on its own line after the XML.
                    s = New StreamWriter(GlobalVars.VDMSettings.ProfilesDirectory & "Database Files\" & U.Name & _
                                             ".vdmdbf", True)
                    s.Write(vbCrLf & "!!EndColumnInfo!!" & vbCrLf)
                    s.Close()

                    ' With no SQL database configured, only the file tree is refreshed.
                    If GlobalVars.VDMSettings.SQLDatabase <> "" Then
                        Dim connect As SqlConnection = GlobalVars.AppConnections.ReturnConnection("Database Files") _
                            .DConnection.Connection
                        ' For template tables, the column structure is snapshotted before the
                        ' import and put back afterwards. The SQL table is therefore created from
                        ' the structure saved in the file, whatever the import left in
                        ' StructuredTable.
                        If U.Template Then
                            Dim Structured As DataTable = U.StructuredTable.Copy
                            ' The shared error text is cleared before the import, so only a
                            ' failure from this import raises the exception that the Catch block
                            ' logs.
                            GlobalVars.DataFileToTableError = ""
                            U.ImportFileToTable()
                            If GlobalVars.DataFileToTableError <> "" Then Throw New InvalidDataException(GlobalVars.DataFileToTableError)
                            U.StructuredTable = Structured.Copy
                        Else
                            GlobalVars.DataFileToTableError = ""
                            U.ImportFileToTable()
                            If GlobalVars.DataFileToTableError <> "" Then Throw New InvalidDataException(GlobalVars.DataFileToTableError)
                        End If
                        ' The table under the old name is cleared and dropped, recreated under the
                        ' new name from the structure, the tree is refreshed, and then the records
                        ' are inserted.
                        GlobalVars.ClearDBFileTable(connect, TableClicked)
                        GlobalVars.DeleteDBFileTable(connect, TableClicked)
                        GlobalVars.CreateMDBSQLTableDBFiles(U.StructuredTable, connect, U.Name)
                        UpdateTVDatabaseFiles()
                        InsertRecords(U.Name, U, connect)
                    Else
                        UpdateTVDatabaseFiles()
                    End If
                End If
            End If
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Error editing file database. " & ex.Message, False,
                                "EditDatabaseFile", "Error", 50005, GlobalVars.AppConnections.
                                ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' The chosen file becomes U.Location, is imported for append, and its rows are inserted into
    ''' the existing SQL table without dropping it. Unlike the edit path, this neither checks view
    ''' changes nor the SQL database setting. Errors are logged under 50019.
    ''' </summary>
    Private Sub BtnAppend_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnAppend.ItemClick

        Try
            Dim TableClicked As String = NodeClicked.GetDisplayText(0)
            GlobalVars.WriteLog(GlobalVars.ProcessID, "", "User initiated append file to table: " & TableClicked, False,
                                "Append", "Info", 50018, GlobalVars.AppConnections.
                                ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            Dim U As FileTable = GetFileTable(TableClicked)

            Dim RunDialog As New Microsoft.Win32.OpenFileDialog
            RunDialog.ShowDialog()
            ' Cancelling the dialog leaves FileName empty, so nothing is imported.
            If RunDialog.FileName <> "" Then
                U.Location = RunDialog.FileName

                ' Only non-JSON, non-template tables get structural validation. A failure throws
                ' the validation's error text into the logging Catch.
                If Not U.JSONFile AndAlso (Not U.Template AndAlso U.ValidateStructuredImport() = False) Then _
                    Throw New InvalidDataException(GlobalVars.DataFileToTableError)

                U.ImportFileToTableForAppend()
                Dim connect As SqlConnection = GlobalVars.AppConnections.ReturnConnection("Database Files").DConnection _
                    .Connection
                InsertRecords(U.Name, U, connect)
            End If
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Error appending file to database.  " & ex.Message, False,
                                "Append", "Error", 50019, GlobalVars.AppConnections.
                                ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

#End Region

#Region "MDX Fields"

    ''' <summary>
    ''' The method climbs ParentNode recursively to the root and returns the root's first column.
    ''' For example, a measure under "Measures" under a root "Sales" yields "Sales"; a Nothing node
    ''' yields "".
    ''' </summary>
    Private Function GetCubeName(ByVal Node As TreeListNode) As String
        If Node Is Nothing Then Return ""
        If Node.ParentNode Is Nothing Then Return Node.GetValue(0) Else Return GetCubeName(Node.ParentNode)
    End Function

    ''' <summary>
    ''' The method finds schema rows whose column 0 equals Name and returns column 4 of the first
    ''' match. No match, or any exception, returns "".
    ''' </summary>
    Private Function GetMDXMeasureType(ByVal Con As ConnectionSchema, ByVal Name As String) As String
        Try
            Dim foundRows As EnumerableRowCollection(Of DataRow) = From Desc As DataRow In Con.SchemaTable
                                                                   Where Name = Desc.Item(0).ToString
                                                                   Select Desc
            If foundRows.Any Then _
                Return foundRows.CopyToDataTable.Rows(0).Item(4).ToString Else Return ""
        Catch
        End Try
        Return ""
    End Function

    Private Sub ResetDrillDown()
        GridControlDeepSeeDrillDown.Visible = False
        ' Placing the splitter 100 pixels past the container height leaves the hidden drill-down
        ' pane no visible space.
        SplitContainerDrillDown.SplitterPosition = SplitContainerDrillDown.Height + 100
    End Sub

#Region "Drag and Drop Within MDX"

    ''' <summary>
    ''' VI.MDXCube is overwritten with the dragged node's cube before any check. The paths that
    ''' reject a non-measure node, or a different cube, put the previous value back.
    ''' </summary>
    Private Sub TLMeasures_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) _
        Handles TLMeasures.DragDrop

        Try
            Dim dragNode As TreeListNode = GetDragNode(e.Data)
            If dragNode Is Nothing Then Exit Sub
            Dim VI As ViewInfo = GlobalVars.RunInfo.ReturnView()
            Dim CurrentCube As String = VI.MDXCube
            VI.MDXCube = GetCubeName(dragNode)
            ' The first drop into a view with no cube adopts the dragged node's cube, unless it
            ' adds nothing.
            If CurrentCube = "" Then
                Dim List As TreeList = DirectCast(sender, TreeList)
                If List Is dragNode.TreeList Then
                    Return
                End If
                Dim info As TreeListHitInfo = List.CalcHitInfo(List.PointToClient(New Point(e.X, e.Y)))
                ' A node counts as a measure when its direct parent's first value is "Measures".
                ' It is recorded in VI.Measures with its ImageIndex as the data type and copied
                ' into the list as a root branch.
                If dragNode.ParentNode IsNot Nothing AndAlso dragNode.ParentNode IsNot Nothing AndAlso _
                    dragNode.ParentNode.GetValue(0) = "Measures" Then
                    Dim viewMeasure As ViewMeasures = New ViewMeasures
                    viewMeasure.Name = dragNode.GetValue(0)
                    viewMeasure.Datatype = dragNode.ImageIndex
                    VI.Measures.Add(viewMeasure)
                    InsertBranch(List, dragNode, -1)
                Else
                    VI.MDXCube = CurrentCube
                End If
                GlobalVars.RestoreGridLayout = False
                List.ExpandAll()
                ' The search re-runs only when RunMDXQueryOnRemove returns True.
                If RunMDXQueryOnRemove() Then VDMInitiateSearch()
            Else
                ' For example, if the view queries "Sales" and the node comes from "Inventory",
                ' the user is warned and "Sales" is restored.
                If CurrentCube <> VI.MDXCube Then
                    XtraMessageBox.Show("Cannot mix cubes.  Please reset the view " &
                                        "if you'd like to query the cube: " & VI.MDXCube & ".")
                    VI.MDXCube = CurrentCube
                    Exit Sub
                End If
                Dim List As TreeList = DirectCast(sender, TreeList)
                If List Is dragNode.TreeList Then
                    Return
                End If
                Dim info As TreeListHitInfo = List.CalcHitInfo(List.PointToClient(New Point(e.X, e.Y)))
                If dragNode.ParentNode IsNot Nothing AndAlso dragNode.ParentNode IsNot Nothing AndAlso _
                    dragNode.ParentNode.GetValue(0) = "Measures" Then
                    Dim viewMeasure As ViewMeasures = New ViewMeasures
                    viewMeasure.Name = dragNode.GetValue(0)
                    viewMeasure.Datatype = dragNode.ImageIndex
                    VI.Measures.Add(viewMeasure)
                    InsertBranch(List, dragNode, -1)
                End If
                GlobalVars.RestoreGridLayout = False
                List.ExpandAll()
                If RunMDXQueryOnRemove() Then VDMInitiateSearch()
            End If
        Catch ex As Exception
            XtraMessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' One handler serves the column-group, row-group and cube-filter lists. Only nodes whose
    ''' grandparent's first value is "Dimensions" are accepted. Exceptions are swallowed silently.
    ''' </summary>
    Private Sub TLColumnsRows_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) _
        Handles TLColumnGroups.DragDrop, TLRowGroups.DragDrop, TLCubeFilter.DragDrop

        Try
            Dim dragNode As TreeListNode = GetDragNode(e.Data)
            If dragNode Is Nothing Then Exit Sub
            Dim VI As ViewInfo = GlobalVars.RunInfo.ReturnView()
            Dim CurrentCube As String = VI.MDXCube
            VI.MDXCube = GetCubeName(dragNode)
            If CurrentCube = "" Then
                Dim List As TreeList = DirectCast(sender, TreeList)
                If List Is dragNode.TreeList Then
                    Return
                End If
                Dim info As TreeListHitInfo = List.CalcHitInfo(List.PointToClient(New Point(e.X, e.Y)))
                If dragNode.ParentNode IsNot Nothing AndAlso dragNode.ParentNode.ParentNode IsNot Nothing AndAlso _
                    dragNode.ParentNode.ParentNode.GetValue(0) = "Dimensions" Then
                    ' On the first drop, the dimension becomes a child of the node under the
                    ' cursor, or a root when dropped on empty space.
                    If info.Node Is Nothing Then
                        InsertBranch(List, dragNode, -1)
                    Else
                        InsertBranch(List, dragNode, info.Node.Id)
                    End If
                Else
                    VI.MDXCube = CurrentCube
                End If
                GlobalVars.RestoreGridLayout = False
                List.ExpandAll()
                If RunMDXQueryOnRemove() Then VDMInitiateSearch()
            Else
                If CurrentCube <> VI.MDXCube Then
                    XtraMessageBox.Show("Cannot mix cubes.  Please reset the view if " & _
                                        "you'd like to query the cube: " & VI.MDXCube & ".")
                    VI.MDXCube = CurrentCube
                    Exit Sub
                End If
                Dim List As TreeList = DirectCast(sender, TreeList)
                If List Is dragNode.TreeList Then
                    Return
                End If
                Dim info As TreeListHitInfo = List.CalcHitInfo(List.PointToClient(New Point(e.X, e.Y)))
                If dragNode.ParentNode IsNot Nothing AndAlso dragNode.ParentNode.ParentNode IsNot Nothing AndAlso _
                    dragNode.ParentNode.ParentNode.GetValue(0) = "Dimensions" Then
                    ' On later drops over empty space, the dimension nests under the deepest
                    ' first-child chain. For example, with Year > Quarter already present,
                    ' dropping Month attaches it under Quarter; an empty list takes it as a root.
                    If info.Node Is Nothing Then
                        If List.Nodes.Count = 0 Then
                            InsertBranch(List, dragNode, -1)
                        Else
                            Dim TN As TreeListNode = GetLowestNode(List.Nodes.Item(0))
                            InsertBranch(List, dragNode, TN.Id)
                        End If
                    Else
                        InsertBranch(List, dragNode, info.Node.Id)
                    End If
                End If
                GlobalVars.RestoreGridLayout = False
                List.ExpandAll()
                If RunMDXQueryOnRemove() Then VDMInitiateSearch()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The method follows the first child down until it reaches a leaf. The node passed in must not
    ''' be Nothing.
    ''' </summary>
    Private Function GetLowestNode(ByVal Node As TreeListNode) As TreeListNode
        If Node.Nodes.Count = 0 Then Return Node Else Return GetLowestNode(Node.Nodes(0))
    End Function

    ''' <summary>
    ''' Each column value of the source node, in the source list's column order, goes into a new
    ''' node under the given parent id (-1 for root), and the image indexes are copied. Children
    ''' recurse with the new node's id, so the whole subtree keeps its shape. ChangesMade is called
    ''' once per copied node.
    ''' </summary>
    Private Sub InsertBranch(ByVal list As TreeList, ByVal node As TreeListNode, ByVal parent As Integer)
        Dim Values As New ArrayList
        For Each A As TreeListColumn In node.TreeList.Columns
            Values.Add(node.Item(A))
        Next
        Dim nNode As TreeListNode = list.AppendNode(Values.ToArray, parent)
        parent = nNode.Id
        nNode.ImageIndex = node.ImageIndex
        nNode.StateImageIndex = node.StateImageIndex
        nNode.SelectImageIndex = node.SelectImageIndex
        If node.HasChildren Then
            For Each childNode As TreeListNode In node.Nodes
                InsertBranch(list, childNode, parent)
            Next
        End If
        GlobalVars.ChangesMade()
    End Sub

    ''' <summary>
    ''' Copy is allowed only when the data carries a TreeListNode from a different tree list. This
    ''' matches the drop handlers, which return when the node comes from the target list itself.
    ''' </summary>
    Private Sub TLMeasures_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) _
        Handles TLMeasures.DragEnter, TLColumnGroups.DragEnter, TLRowGroups.DragEnter, TLCubeFilter.DragEnter

        Try
            Dim List As TreeList = DirectCast(sender, TreeList)
            Dim node As TreeListNode = GetDragNode(e.Data)
            If node IsNot Nothing AndAlso node.TreeList IsNot List Then e.Effect = DragDropEffects.Copy
        Catch
        End Try
    End Sub

    Private Function GetDragNode(ByVal data As IDataObject) As TreeListNode
        ' GetData yields Nothing when no TreeListNode is present, so callers test for Nothing
        ' instead of catching a cast error.
        Return DirectCast(data.GetData(GetType(TreeListNode)), TreeListNode)
    End Function

#End Region

    ''' <summary>
    ''' The handler acts only on left clicks in quick-logon, favorite-tables or multiple-database
    ''' mode, and never for the "Database Files" node. InThread stays True for the duration and is
    ''' cleared on both the success and exception paths.
    ''' </summary>
    Private Sub TLMDXFields_Click(sender As Object, e As System.Windows.Forms.MouseEventArgs) _
        Handles TLMDXFields.Click

        Try
            GlobalVars.AppConnections.InThread = True
            If (GlobalVars.QuickLogon Or GlobalVars.UseFavoriteTables Or GlobalVars.VDMSettings.MultipleDatabase) And _
                e.Button = MouseButtons.Left AndAlso TLMDXFields.Selection(0) IsNot Nothing AndAlso _
                TLMDXFields.FocusedNode.GetValue(0) <> "Database Files" Then

                ' The previous node is kept, and tvAdvQueryFiles is focused on the node whose
                ' "Tables" value equals the clicked name, so both trees point at the same table.
                PreviousNodeClicked = NodeClicked
                NodeClicked = TLMDXFields.Selection(0)
                tvAdvQueryFiles.FocusedNode = tvAdvQueryFiles.FindNodeByFieldValue("Tables", TLMDXFields.FocusedNode.GetValue(0))

                Dim Level As Integer = NodeLevel(TLMDXFields.Selection(0), 0)
                If GlobalVars.VDMSettings.MultipleDatabase Then
                    If Level = 0 Then
                        If NodeClicked.Nodes.Count = 0 Then
                        End If
                    ElseIf Level = 1 AndAlso NodeClicked.Nodes.Count = 0 AndAlso Not GlobalVars.AppConnections _
                        .PrefixSchema(ConnectionNode(NodeClicked, 1).GetDisplayText("Tables")) Then
                    ElseIf Level = 2 AndAlso NodeClicked.Nodes.Count = 0 AndAlso GlobalVars.AppConnections _
                        .PrefixSchema(ConnectionNode(NodeClicked, 2).GetDisplayText("Tables")) Then
                    End If
                ElseIf Not GlobalVars.AppConnections.PrefixSchema() Then
                    ' In single-database mode without schema prefixes, a top-level node with no
                    ' children has its columns loaded on first click. Its connection is reopened
                    ' first if it was closed.
                    If Level = 0 Then
                        If NodeClicked.Nodes.Count = 0 Then
                            If GlobalVars.AppConnections.Closed(GlobalVars.AppConnections.SelectedConnection) Then
                                GlobalVars.AppConnections.ReOpenConnection(GlobalVars.AppConnections.SelectedConnection)
                            End If
                            ResetTVFilesImages()
                            GlobalVars.AppConnections.SetConnection(GlobalVars.AppConnections.SelectedConnection)
                            'Table Code
                            PopulateTables.PopulateTableColumns(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), NodeClicked, "", NodeClicked.GetValue(0))
                        End If
                    End If
                End If
            End If
            GlobalVars.AppConnections.InThread = False
        Catch ex As Exception
            GlobalVars.AppConnections.InThread = False
            ResetTVFilesImages()
        End Try
    End Sub

#End Region

#Region "Report Performance"

    ''' <summary>
    ''' The tables/fields split gets 35% of the width: for 800 px the splitter goes to 280. Columns
    ''' and rows split evenly, and measures/filters go to the full width. The drill-down takes half
    ''' the height only while its grid is visible.
    ''' </summary>
    Sub SetCubeSizes()
        Try
            Dim ContainerWidth As Double = splitContainerTablesFields.Width
            Dim LabelSize As Double = ContainerWidth * 0.35

            splitContainerTablesFields.SplitterPosition = LabelSize

            SplitContainerColumnsAndRows.SplitterPosition = _
                SplitContainerColumnsAndRows.Width / 2

            SplitContainerMeasuresAndFilters.SplitterPosition = _
                SplitContainerMeasuresAndFilters.Width

            If GridControlDeepSeeDrillDown.Visible Then
                SplitContainerDrillDown.SplitterPosition = SplitContainerDrillDown.Height / 2
            Else
                SplitContainerDrillDown.SplitterPosition = _
                    SplitContainerDrillDown.Height
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The parameter, linking, FSGS and AS job splitters are recomputed on every resize. Cube sizes
    ''' are recomputed only when the selected connection is an InterSystems DeepSee or IRIS BI type.
    ''' </summary>
    Private Sub VDMMain_Resize(sender As Object, e As EventArgs) _
        Handles Me.Resize

        Try
            SetParameterSplitter()
            SetLinkingSplitter()
            SetFSGSSplitters()
            SetASJobSplitter()
            Dim Con As ConnectionSchema = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection)
            If Con IsNot Nothing AndAlso (Con.DConnection.Type = "InterSystems DeepSee" Or Con.DConnection.Type = "InterSystems IRIS BI") Then
                SetCubeSizes()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The workspace layout is refreshed immediately, and a splitter refresh is queued after it.
    ''' </summary>
    Private Sub TablesFieldsDockPanelLayoutChanged(sender As Object, e As EventArgs)
        RefreshWorkspaceLayoutAfterDockResize()
        QueueWorkspaceSplitterRefresh()
    End Sub

    ''' <summary>
    ''' A mouse-down outside the auto-hide panel, its hosts, the watched controls and the auto-hide
    ''' strip collapses the panel. The hide is posted with BeginInvoke so it runs after the current
    ''' message is processed.
    ''' </summary>
    Private Sub HandleTablesFieldsAutoHideClickMessage(m As Message)
        If Not IsMouseButtonDownMessage(m.Msg) OrElse tablesFieldsOutsideClickCollapsePending Then Exit Sub

        If tablesFieldsDockPanel Is Nothing OrElse tablesFieldsDockPanel.IsDisposed OrElse
            tablesFieldsDockPanel.Visibility <> DevExpress.XtraBars.Docking.DockVisibility.AutoHide Then Exit Sub

        If IsDisposed OrElse Not IsHandleCreated Then Exit Sub

        ' FromHandle returns Nothing for windows that belong to no WinForms control. In that case
        ' only the screen-position checks below decide.
        Dim clickedControl As Control = Control.FromHandle(m.HWnd)
        If IsControlInTablesFieldsPanel(clickedControl) Then Exit Sub

        ' MousePosition is in screen coordinates, the same space as the RectangleToScreen bounds
        ' tested below.
        Dim clickPoint As Point = Control.MousePosition
        If IsPointOnTablesFieldsAutoHideStrip(clickPoint) OrElse
            IsPointInControlBounds(tablesFieldsDockPanel, clickPoint) OrElse
            IsPointInControlBounds(tablesFieldsBrowserHost, clickPoint) Then Exit Sub

        tablesFieldsOutsideClickCollapsePending = True
        Try
            BeginInvoke(CType(Sub()
                                tablesFieldsOutsideClickCollapsePending = False
                                Try
                                    ' Disposal and visibility are checked again because either may
                                    ' change between posting the callback and running it.
                                    If tablesFieldsDockPanel IsNot Nothing AndAlso
                                       Not tablesFieldsDockPanel.IsDisposed AndAlso
                                       tablesFieldsDockPanel.Visibility =
                                       DevExpress.XtraBars.Docking.DockVisibility.AutoHide Then
                                        tablesFieldsDockPanel.HideImmediately()
                                        QueueWorkspaceSplitterRefresh()
                                    End If
                                Catch
                                End Try
                            End Sub, MethodInvoker))
        Catch ex As InvalidOperationException
            ' If BeginInvoke fails, no callback will clear the flag, so it is reset here to keep
            ' later clicks working.
            tablesFieldsOutsideClickCollapsePending = False
        End Try
    End Sub

    ''' <summary>
    ''' These are the Win32 left, right, middle and X button-down messages. Double-click and
    ''' button-up messages do not count.
    ''' </summary>
    Private Shared Function IsMouseButtonDownMessage(messageId As Integer) As Boolean
        Select Case messageId
            Case &H201, &H204, &H207, &H20B
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' The method walks up the Parent chain, so a child control inside any of the listed controls
    ''' counts as being inside the panel.
    ''' </summary>
    Private Function IsControlInTablesFieldsPanel(control As Control) As Boolean
        If control Is Nothing OrElse tablesFieldsDockPanel Is Nothing Then Return False

        Dim current As Control = control
        While current IsNot Nothing
            If current Is tablesFieldsDockPanel OrElse
               current Is tablesFieldsBrowserHost OrElse
               current Is tvFiles OrElse
               current Is TLMDXFields OrElse
               current Is gridFormulas Then
                Return True
            End If
            current = current.Parent
        End While
        Return False
    End Function

    ''' <summary>
    ''' A point counts as on the strip when it lies within the host's client area and no more than
    ''' GetScaledLength(56) from its left edge. A hidden or disposed host, or any exception, gives
    ''' False.
    ''' </summary>
    Private Function IsPointOnTablesFieldsAutoHideStrip(screenPoint As Point) As Boolean
        If tablesFieldsDockHost Is Nothing OrElse tablesFieldsDockHost.IsDisposed OrElse
           Not tablesFieldsDockHost.Visible Then Return False
        Try
            Dim hostBounds As Rectangle = tablesFieldsDockHost.RectangleToScreen(
                tablesFieldsDockHost.ClientRectangle)
            If Not hostBounds.Contains(screenPoint) Then Return False
            Return screenPoint.X <= hostBounds.Left + GetScaledLength(56)
        Catch
            Return False
        End Try
    End Function

    Private Shared Function IsPointInControlBounds(control As Control, screenPoint As Point) As Boolean
        ' A disposed or hidden control never contains the point.
        If control Is Nothing OrElse control.IsDisposed OrElse Not control.Visible Then Return False
        Try
            Return control.RectangleToScreen(control.ClientRectangle).Contains(screenPoint)
        Catch
            Return False
        End Try
    End Function

    Private Sub SplitContainerControl12_SizeChanged(sender As Object, e As EventArgs) _
        Handles SplitContainerControl12.SizeChanged

        ' The linking splitter is recomputed only while the linking page is the one shown.
        If NavigationFrameMain IsNot Nothing AndAlso NavigationFrameMain.SelectedPage Is NavPageLinking Then
            SetLinkingSplitter()
        End If
    End Sub

    Private Sub NavPageViewParameters_SizeChanged(sender As Object, e As EventArgs) _
        Handles NavPageViewParameters.SizeChanged

        ' The splitter refresh is queued only while the parameters page is selected.
        If NavigationFrameMain IsNot Nothing AndAlso NavigationFrameMain.SelectedPage Is NavPageViewParameters Then
            QueueWorkspaceSplitterRefresh()
        End If
    End Sub

#End Region

End Class
