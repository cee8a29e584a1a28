' Handles two ribbon buttons on the main form that decide which database connection is active and
' fill the tvFiles tree from it. The connect handler takes the first selected tvFiles node and
' finds its depth with GetLevel. It then branches on whether several databases are configured,
' whether the owning connection uses schema prefixes, and whether the node already has children.
' Each branch reopens a closed connection, selects it and asks cModuleFill to fill the node. The
' favourites handler reads the buttonNode field, which only the connect handler sets. Option
' Compare Text makes every "Main_Dictionaries" comparison here case-insensitive.
Option Compare Text

Imports System.Linq
Imports DevExpress.Data.Filtering
Imports DevExpress.Utils
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraEditors
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraSpellChecker
Imports DevExpress.XtraEditors.Filtering
Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraVerticalGrid.Rows
Imports DevExpress.Data
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraBars
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraTreeList
Imports VDMTasks

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Node most recently taken from the selection by BtnConnect. BtnShowFavoriteDBTables reads it,
    ''' and the Catch uses it to show failure image 40.
    ''' </summary>
    Dim buttonNode As TreeListNode
    ''' <summary>
    ''' Holds the previous buttonNode, copied just before buttonNode is overwritten. Nothing else in
    ''' this file reads it.
    ''' </summary>
    Dim oldButtonNode As TreeListNode

    ''' <summary>
    ''' Switches the active connection to the clicked node and loads its children the first time.
    ''' InThread is raised while this runs and is lowered in the Finally.
    ''' </summary>
    Private Sub BtnConnect_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnConnect.ItemClick
        Try
            JaldaNixForms.DBrReturnConnection.InThread = True
            ' Only the first selected node is handled. Any further selected nodes are ignored.
            If (CType(tvFiles.Selection, TreeListMultiSelection))(0) IsNot Nothing Then
                ' The Main_Dictionaries node itself loads nothing. It only makes that connection
                ' current, in the Else branch near the end.
                If tvFiles.FocusedNode.GetValue(0) <> "Main_Dictionaries" Then
                    oldButtonNode = buttonNode
                    buttonNode = CType(tvFiles.Selection, TreeListMultiSelection)(0)
                    ' Keeps tvAdvQueryFiles in step with tvFiles by focusing the node whose ID
                    ' field equals the focused node's first column.
                    tvAdvQueryFiles.FocusedNode = tvAdvQueryFiles.FindNodeByFieldValue("ID", tvFiles.FocusedNode.GetValue(0))
                    ' The branches below act on Pos values 0, 1 and 2. Any other depth falls
                    ' through without loading or switching.
                    Dim Pos = GetLevel(CType(tvFiles.Selection, TreeListMultiSelection)(0), 0)
                    ' With multiple databases, each connection is looked up by a node's ID text.
                    ' Without them, every call uses the already SelectedConnection.
                    If JaldaNixForms.cUtil.MultipleDatabase Then
                        If Pos = 0 Then
                            ' If Main node
                            If JaldaNixForms.DBrReturnConnection.Closed(buttonNode.GetDisplayText("ID")) Then
                                ' The result of the reopen is not checked. Loading below goes
                                ' ahead either way.
                                Dim OK = JaldaNixForms.DBrReturnConnection.ReOpenConnection(buttonNode.GetDisplayText("ID"))
                            End If
                            ' A node with no children has not been loaded yet. Image 41 marks it
                            ' as loading, and the two Refresh calls repaint so the image shows
                            ' before the blocking read. If ReadTreeFiles throws, the image becomes
                            ' 40 and the handler carries on.
                            If buttonNode.Nodes.Count = 0 Then
                                buttonNode.ImageIndex = 41
                                buttonNode.SelectImageIndex = 41
                                tvFiles.Refresh()
                                Me.Refresh()
                                Try
                                    ' UseDatabase is put back to False after a load.
                                    ' BtnShowFavoriteDBTables sets it to True.
                                    cModuleFill.ReadTreeFiles(buttonNode, buttonNode.GetDisplayText("ID"), False)
                                    JaldaNixForms.UseDatabase = False
                                Catch ex As Exception
                                    buttonNode.ImageIndex = 40
                                    buttonNode.SelectImageIndex = 40

                                End Try
                                ' The connection is selected, its settings loaded and the controls
                                ' enabled even when the load above failed. SetConnection is keyed
                                ' by the node's first column, while Closed and ReOpenConnection
                                ' use its ID display text.
                                JaldaNixForms.DBrReturnConnection.SetConnection(buttonNode.GetValue(0))
                                JaldaNixForms.LoadConnectionSettings(buttonNode.GetDisplayText("ID"))
                                EnableForConnections()
                            Else
                                ' A node that already has children is only reselected while its
                                ' connection is still registered. Otherwise its children are
                                ' cleared and reloaded as for a new node, but a failed load here
                                ' leaves image 41 in place.
                                If JaldaNixForms.DBrReturnConnection.Exists(buttonNode.GetDisplayText("ID")) Then
                                    JaldaNixForms.DBrReturnConnection.SetConnection(buttonNode.GetValue(0))
                                Else
                                    buttonNode.Nodes.Clear()
                                    buttonNode.ImageIndex = 41
                                    buttonNode.SelectImageIndex = 41
                                    tvFiles.Refresh()
                                    Me.Refresh()
                                    Try
                                        cModuleFill.ReadTreeFiles(buttonNode, buttonNode.GetDisplayText("ID"), False)
                                        JaldaNixForms.UseDatabase = False
                                    Catch ex As Exception

                                    End Try
                                    JaldaNixForms.DBrReturnConnection.SetConnection(buttonNode.GetValue(0))
                                    JaldaNixForms.LoadConnectionSettings(buttonNode.GetDisplayText("ID"))
                                    EnableForConnections()
                                End If

                                ' Runs after either path for an already loaded node, but not after
                                ' a first load.
                                ResetTVFilesImages()
                            End If
                            ' Whatever happened above, the current connection ends up equal to the
                            ' node's first column value.
                            If JaldaNixForms.DBrReturnConnection.SelectedConnection <> buttonNode.GetValue(0) Then
                                JaldaNixForms.DBrReturnConnection.SetConnection(buttonNode.GetValue(0))
                            End If
                        Else
                            Dim b As Boolean
                            ' b is True only for a childless node at depth 1 whose owning
                            ' connection, found by GetTreeNodeFromConnection at level 1, does not
                            ' prefix schemas.
                            If Pos = 1 AndAlso buttonNode.Nodes.Count = 0 Then
                                b = Not JaldaNixForms.DBrReturnConnection.PrefixSchema(GetTreeNodeFromConnection(buttonNode, 1).GetDisplayText("ID"))
                            Else
                                b = False
                            End If

                            If (b) Then
                                ' Children of Main_Dictionaries read their file table from that
                                ' connection. When SQLDatabase is set, the connection is created
                                ' if absent, reopened if closed and selected before ReadTreeFiles
                                ' runs.
                                If tvFiles.FocusedNode.ParentNode.GetValue(0) = "Main_Dictionaries" Then
                                    Dim fTable = GetFileTable(CStr(buttonNode.GetValue(0)))
                                    If JaldaNixForms.cUtil.SQLDatabase <> "" Then
                                        If Not JaldaNixForms.DBrReturnConnection.Exists("Main_Dictionaries") Then
                                            JaldaNixForms.DBrReturnConnection.SetMDSDBFileConnection()
                                        End If
                                        If JaldaNixForms.DBrReturnConnection.Closed("Main_Dictionaries") Then
                                            Dim ok = JaldaNixForms.DBrReturnConnection.ReOpenConnection("Main_Dictionaries")
                                        End If
                                        JaldaNixForms.DBrReturnConnection.SetConnection("Main_Dictionaries")
                                    End If
                                    cModuleFill.ReadTreeFiles(JaldaNixForms.DBrReturnConnection.ReturnConnection("Main_Dictionaries"), buttonNode, "", buttonNode.GetValue(0), fTable)
                                Else
                                    ' Any other parent: the owning connection is reopened if
                                    ' closed and selected. FillTree then gets an empty string for
                                    ' the parent argument, because there is no schema level above.
                                    If JaldaNixForms.DBrReturnConnection.Closed(GetTreeNodeFromConnection(buttonNode, 1).GetDisplayText("ID")) Then
                                        Dim Ok = JaldaNixForms.DBrReturnConnection.ReOpenConnection(GetTreeNodeFromConnection(buttonNode, 1).GetDisplayText("ID"))
                                    End If
                                    JaldaNixForms.DBrReturnConnection.SetConnection(GetTreeNodeFromConnection(buttonNode, 1).GetDisplayText("ID"))
                                    ResetTVFilesImages()
                                    cModuleFill.FillTree(JaldaNixForms.DBrReturnConnection.ReturnConnection(JaldaNixForms.DBrReturnConnection.SelectedConnection), buttonNode, "", buttonNode.GetValue(0))
                                End If
                            Else
                                Dim fh As Boolean
                                ' fh is the mirror case: a childless depth-2 node whose owning
                                ' connection, found at level 2, does prefix schemas.
                                If Pos = 2 AndAlso buttonNode.Nodes.Count = 0 Then
                                    fh = JaldaNixForms.DBrReturnConnection.PrefixSchema(GetTreeNodeFromConnection(buttonNode, 2).GetDisplayText("ID"))
                                Else
                                    fh = False
                                End If
                                If (fh) Then
                                    If JaldaNixForms.DBrReturnConnection.Closed(GetTreeNodeFromConnection(buttonNode, 2).GetDisplayText("ID")) Then
                                        Dim Ok = JaldaNixForms.DBrReturnConnection.ReOpenConnection(GetTreeNodeFromConnection(buttonNode, 2).GetDisplayText("ID"))
                                    End If
                                    JaldaNixForms.DBrReturnConnection.SetConnection(GetTreeNodeFromConnection(buttonNode, 2).GetDisplayText("ID"))
                                    ResetTVFilesImages()
                                    ' Under Main_Dictionaries the node is filled with available
                                    ' templates. Otherwise FillTree gets the parent node's value
                                    ' as the parent argument.
                                    If buttonNode.ParentNode.GetValue(0) = "Main_Dictionaries" Then
                                        If buttonNode.Nodes.Count = 0 Then
                                            cModuleFill.FillTreeTemplatesAvailable(tvFiles, JaldaNixForms.DBrReturnConnection.ReturnConnection(JaldaNixForms.DBrReturnConnection.SelectedConnection), buttonNode, buttonNode.ParentNode.GetValue(0), buttonNode.GetValue(0))
                                        End If
                                    Else
                                        cModuleFill.FillTree(JaldaNixForms.DBrReturnConnection.ReturnConnection(JaldaNixForms.DBrReturnConnection.SelectedConnection), buttonNode, buttonNode.ParentNode.GetValue(0), buttonNode.GetValue(0))
                                    End If
                                Else
                                    ' Remaining cases are nodes already loaded, or depths that do
                                    ' not match the connection's prefix mode. Only a childless
                                    ' Main_Dictionaries child is filled here. Any other node just
                                    ' switches to its owning connection at depth Pos if that
                                    ' differs from the current one.
                                    If buttonNode.ParentNode.GetValue(0) = "Main_Dictionaries" AndAlso buttonNode.Nodes.Count = 0 Then
                                        cModuleFill.FillTreeTemplatesAvailable(tvFiles, JaldaNixForms.DBrReturnConnection.ReturnConnection(JaldaNixForms.DBrReturnConnection.SelectedConnection), buttonNode, buttonNode.ParentNode.GetValue(0), buttonNode.GetValue(0))
                                    Else
                                        If JaldaNixForms.DBrReturnConnection.SelectedConnection <> GetTreeNodeFromConnection(buttonNode, Pos).GetDisplayText("ID") Then
                                            Dim nodeButton = GetTreeNodeFromConnection(buttonNode, Pos)
                                            JaldaNixForms.DBrReturnConnection.SetConnection(nodeButton.GetDisplayText("ID"))
                                            ResetTVFilesImages()
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' Single-database mode asks PrefixSchema about the current connection
                        ' only. With prefixes, a childless depth-1 node is filled with its
                        ' parent's value as the parent argument, and depths 0 and 2 do nothing.
                        ' Without prefixes, childless depth-0 or depth-2 nodes are filled with an
                        ' empty parent, and depth 1 does nothing.
                        If JaldaNixForms.DBrReturnConnection.PrefixSchema() Then
                            If Pos = 1 Then
                                If buttonNode.Nodes.Count = 0 Then
                                    If JaldaNixForms.DBrReturnConnection.Closed(JaldaNixForms.DBrReturnConnection.SelectedConnection) Then
                                        Dim Ok = JaldaNixForms.DBrReturnConnection.ReOpenConnection(JaldaNixForms.DBrReturnConnection.SelectedConnection)
                                    End If
                                    ResetTVFilesImages()
                                    JaldaNixForms.DBrReturnConnection.SetConnection(JaldaNixForms.DBrReturnConnection.SelectedConnection)
                                    cModuleFill.FillTree(JaldaNixForms.DBrReturnConnection.ReturnConnection(JaldaNixForms.DBrReturnConnection.SelectedConnection), buttonNode, buttonNode.ParentNode.GetValue(0), buttonNode.GetValue(0))
                                End If
                            End If
                        Else
                            If Pos = 0 Then
                                If buttonNode.Nodes.Count = 0 Then
                                    If JaldaNixForms.DBrReturnConnection.Closed(JaldaNixForms.DBrReturnConnection.SelectedConnection) Then
                                        Dim Ok = JaldaNixForms.DBrReturnConnection.ReOpenConnection(JaldaNixForms.DBrReturnConnection.SelectedConnection)
                                    End If
                                    ResetTVFilesImages()
                                    JaldaNixForms.DBrReturnConnection.SetConnection(JaldaNixForms.DBrReturnConnection.SelectedConnection)
                                    cModuleFill.FillTree(JaldaNixForms.DBrReturnConnection.ReturnConnection(JaldaNixForms.DBrReturnConnection.SelectedConnection), buttonNode, "", buttonNode.GetValue(0))
                                End If
                            ElseIf Pos = 2 Then
                                If buttonNode.Nodes.Count = 0 Then
                                    If JaldaNixForms.DBrReturnConnection.Closed(JaldaNixForms.DBrReturnConnection.SelectedConnection) Then
                                        JaldaNixForms.DBrReturnConnection.ReOpenConnection(JaldaNixForms.DBrReturnConnection.SelectedConnection)
                                    End If
                                    ResetTVFilesImages()
                                    JaldaNixForms.DBrReturnConnection.SetConnection(JaldaNixForms.DBrReturnConnection.SelectedConnection)
                                    cModuleFill.FillTree(JaldaNixForms.DBrReturnConnection.ReturnConnection(JaldaNixForms.DBrReturnConnection.SelectedConnection), buttonNode, "", buttonNode.GetValue(0))
                                End If
                            End If
                        End If
                    End If
                Else
                    JaldaNixForms.DBrReturnConnection.SetConnection("Main_Dictionaries")
                End If
            End If
            ' Also lowered in the Finally, so the flag is cleared whether or not an exception
            ' occurs.
            JaldaNixForms.DBrReturnConnection.InThread = False
        Catch ex As Exception
            ' Any exception marks the current node with image 40, the same image used for a failed
            ' load.
            If buttonNode IsNot Nothing Then
                buttonNode.ImageIndex = 40
                buttonNode.SelectImageIndex = 40
            End If
        Finally
            JaldaNixForms.DBrReturnConnection.InThread = False
        End Try
    End Sub

    ''' <summary>
    ''' Sets UseDatabase before filling, and the connect handler's loads reset it. With multiple
    ''' databases, buttonNode supplies both the connection name and the target node, so a connect
    ''' click must have set it. Otherwise the current connection is filled with Nothing as the node.
    ''' </summary>
    Private Sub BtnShowFavoriteDBTables_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnShowFavoriteDBTables.ItemClick
        JaldaNixForms.UseDatabase = True
        If JaldaNixForms.cUtil.MultipleDatabase Then
            cModuleFill.FillTree(CStr(buttonNode.GetValue(0)), buttonNode)
        Else
            cModuleFill.FillTree(JaldaNixForms.DBrReturnConnection.SelectedConnection, Nothing)
        End If
    End Sub
End Class
End Namespace
