' Handles a mouse release on the tvFiles tree: it picks which connection is current, loads child
' nodes the first time a node is opened, and shows only the ribbon buttons that fit the clicked
' node. Every connection and table button is hidden first, and the left-button branches show some
' of them again. The result of f_WhichNodeLevel for the selected node, compared against 0, 1 and
' 2, chooses the branch, and the MultipleDatabase option splits the logic into two separate trees
' of cases. Shared state lives in VDM5XL and VDM5SystemFile: the selected connection,
' FileGroupView and the InThread flag, which is set for the whole handler and cleared on both exit
' paths. The previous and current nodes are kept in the form fields NodeTo and FileGroupNode.
Option Compare Text
Option Strict Off
Imports DevExpress.XtraBars
Imports DevExpress.XtraTreeList.Nodes

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm


''' <summary>
''' Any button other than the left one still goes through the hide-all step and the final menu step,
''' so a right click leaves only the speed-filter menu items and the filter-group button visible.
''' </summary>
Private Sub tvFiles_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Try
            ' InThread stays True until the end of the handler; both the normal exit and the outer
            ' Catch set it back to False, so any new early return must also clear it.
            VDM5.VDM5XL.VDM5SystemFile.InThread = True
            ' Every connection and table button is hidden first, so each branch below only has to
            ' show the buttons it wants. A path that shows nothing leaves them all hidden.
            Me.BtnConnect.Visibility = BarItemVisibility.Never
            Me.BtnLoadAllTables.Visibility = BarItemVisibility.Never
            Me.BtnDisconnect.Visibility = BarItemVisibility.Never
            Me.BtnEditConnection.Visibility = BarItemVisibility.Never
            Me.BtnAddFavorite.Visibility = BarItemVisibility.Never
            Me.BtnRemoveFromFavorites.Visibility = BarItemVisibility.Never
            Me.BtnExpandAllTables.Visibility = BarItemVisibility.Never
            Me.BtnCollapseAllTables.Visibility = BarItemVisibility.Never
            Me.BtnShowFavoriteDBTables.Visibility = BarItemVisibility.Never
            Me.BtnShowAllTables.Visibility = BarItemVisibility.Never
            Me.BtnFindTable.Visibility = BarItemVisibility.Never
            Me.RibbonPageGroupTablesAndFields.Visible = False
            ' And and Or here do not short-circuit, so all three flags and the button test are
            ' always evaluated. The button test applies to the whole Or group.
            If (VDM5.VDM5XL.MasterFileDBSelected = True Or VDM5.VDM5XL.FileGroupView = True Or VDM5.VDM5XL.VDM5Options.MultipleDatabase = True) _
                            And e.Button = System.Windows.Forms.MouseButtons.Left Then
                If Not tvFiles.Selection(0) Is Nothing Then
                    ' The tree's header row only switches to the header connection in the Else at
                    ' the bottom. Option Compare Text makes this comparison case-insensitive, and
                    ' Option Strict Off allows the Object from GetValue(0) to be compared with a
                    ' string.
                    If tvFiles.FocusedNode.GetValue(0) <> VDM5.VDM5XL.VDMTVHeader Then
                        ' The node clicked before this one is kept in NodeTo before FileGroupNode
                        ' is replaced by the new selection.
                        NodeTo = FileGroupNode
                        FileGroupNode = tvFiles.Selection(0)
                        ' Focuses the node in tvAdvQueryFiles whose display field matches the
                        ' clicked node's first value, so both trees point at the same item.
                        tvAdvQueryFiles.FocusedNode = tvAdvQueryFiles.FindNodeByFieldValue(VDM5.VDM5XL.DisplayFieldName, tvFiles.FocusedNode.GetValue(0))
                        ' The result is compared against 0, 1 and 2 below to pick a branch; any
                        ' other value falls into the generic Else branches.
                        Dim KeepWhichOne As Integer = f_WhichNodeLevel(tvFiles.Selection(0), 0)
                        If VDM5.VDM5XL.VDM5Options.MultipleDatabase = True Then
                            ' With several databases, this level stands for a connection itself,
                            ' so all connection and table buttons are shown again.
                            If KeepWhichOne = 0 Then
                                Me.BtnConnect.Visibility = BarItemVisibility.Always
                                Me.BtnLoadAllTables.Visibility = BarItemVisibility.Always
                                Me.BtnDisconnect.Visibility = BarItemVisibility.Always
                                Me.BtnEditConnection.Visibility = BarItemVisibility.Always
                                Me.BtnExpandAllTables.Visibility = BarItemVisibility.Always
                                Me.BtnCollapseAllTables.Visibility = BarItemVisibility.Always
                                Me.BtnShowFavoriteDBTables.Visibility = BarItemVisibility.Always
                                Me.BtnShowAllTables.Visibility = BarItemVisibility.Always
                                Me.BtnFindTable.Visibility = BarItemVisibility.Always
                                Me.RibbonPageGroupTablesAndFields.Visible = True
                                ' The connection is looked up by the node's display text. A closed
                                ' one is reopened before any loading, and the Boolean result is
                                ' not checked.
                                If VDM5.VDM5XL.VDM5SystemFile.Closed(FileGroupNode.GetDisplayText(VDM5.VDM5XL.DisplayFieldName)) = True Then
                                    Dim ReturnVal As Boolean = VDM5.VDM5XL.VDM5SystemFile.ReOpenConnection(FileGroupNode.GetDisplayText(VDM5.VDM5XL.DisplayFieldName))
                                End If

                                ' A node without children has never been loaded, so its tree is
                                ' built now. Setting the icon and refreshing before the call lets
                                ' the new icon paint while the possibly slow load runs.
                                If FileGroupNode.Nodes.Count = 0 Then
                                    FileGroupNode.ImageIndex = 41
                                    FileGroupNode.SelectImageIndex = 41
                                    Me.tvFiles.Refresh()
                                    Me.Refresh()
                                    Try
                                        ' Errors from the load are swallowed, so FileGroupView is
                                        ' set to False only when the load succeeds. The connection
                                        ' is still selected afterwards either way.
                                        VDM5.VDM5Form.CreateTVFiles(FileGroupNode, FileGroupNode.GetDisplayText(VDM5.VDM5XL.DisplayFieldName), False)
                                        VDM5.VDM5XL.FileGroupView = False
                                    Catch ex As Exception

                                    End Try

                                    ' SetConnection here receives the node's value, not its
                                    ' display text as used for Closed and ReOpenConnection above,
                                    ' so the two must name the same connection for this to work.
                                    VDM5.VDM5XL.VDM5SystemFile.SetConnection(FileGroupNode.GetValue(0))
                                    VDM5.VDM5XL.SetFileIcon(FileGroupNode.GetDisplayText(VDM5.VDM5XL.DisplayFieldName))
                                    EnableForConnections()
                                Else

                                    ' A node that already has children is rebuilt from scratch
                                    ' only when no connection with its display name exists.
                                    ' Otherwise that connection is just selected again.
                                    If Not VDM5.VDM5XL.VDM5SystemFile.Exists(FileGroupNode.GetDisplayText(VDM5.VDM5XL.DisplayFieldName)) Then
                                        FileGroupNode.Nodes.Clear()
                                        FileGroupNode.ImageIndex = 41
                                        FileGroupNode.SelectImageIndex = 41
                                        Me.tvFiles.Refresh()
                                        Me.Refresh()
                                        Try
                                            VDM5.VDM5Form.CreateTVFiles(FileGroupNode, FileGroupNode.GetDisplayText(VDM5.VDM5XL.DisplayFieldName), False)
                                            VDM5.VDM5XL.FileGroupView = False
                                        Catch ex As Exception
                                        End Try

                                        VDM5.VDM5XL.VDM5SystemFile.SetConnection(FileGroupNode.GetValue(0))
                                        VDM5.VDM5XL.SetFileIcon(FileGroupNode.GetDisplayText(VDM5.VDM5XL.DisplayFieldName))
                                        EnableForConnections()
                                    Else
                                        VDM5.VDM5XL.VDM5SystemFile.SetConnection(FileGroupNode.GetValue(0))
                                    End If

                                    ' Runs after both the rebuild and the reselect, so the icons
                                    ' show the newly selected connection.
                                    ResetTVFilesImages()
                                End If

                                ' Makes sure the selected connection matches the clicked node even
                                ' when none of the paths above switched it.
                                If VDM5.VDM5XL.VDM5SystemFile.SelectedConnection <> FileGroupNode.GetValue(0) Then
                                    VDM5.VDM5XL.VDM5SystemFile.SetConnection(FileGroupNode.GetValue(0))
                                End If
                            ElseIf KeepWhichOne = 1 AndAlso FileGroupNode.Nodes.Count = 0 AndAlso Not VDM5.VDM5XL.VDM5SystemFile.PrefixSchema(GetFileNameNode(FileGroupNode, 1).GetDisplayText(VDM5.VDM5XL.DisplayFieldName)) Then
                                ' A child sitting directly under the header row is loaded from the
                                ' header connection, using the FileTable found for the node's
                                ' value.
                                If tvFiles.FocusedNode.ParentNode.GetValue(0) = VDM5.VDM5XL.VDMTVHeader Then

                                    Dim UseFileTable As FileTable = GetFileTable(FileGroupNode.GetValue(0))

                                    ' An empty SQLDatabase option skips this setup, and the header
                                    ' connection is then used as it already is.
                                    If VDM5.VDM5XL.VDM5Options.SQLDatabase <> "" Then
                                        ' The header connection is created when missing and
                                        ' reopened when closed, in that order, before it is
                                        ' selected.
                                        If Not VDM5.VDM5XL.VDM5SystemFile.Exists(VDM5.VDM5XL.VDMTVHeader) Then
                                            VDM5.VDM5XL.VDM5SystemFile.SetMDSDBFileConnection()
                                        End If

                                        If VDM5.VDM5XL.VDM5SystemFile.Closed(VDM5.VDM5XL.VDMTVHeader) Then
                                            VDM5.VDM5XL.VDM5SystemFile.ReOpenConnection(VDM5.VDM5XL.VDMTVHeader)
                                        End If
                                        VDM5.VDM5XL.VDM5SystemFile.SetConnection(VDM5.VDM5XL.VDMTVHeader)
                                    End If

                                    VDM5.VDM5Form.CreateTVFiles(VDM5.VDM5XL.VDM5SystemFile.ReturnConnection(VDM5.VDM5XL.VDMTVHeader), FileGroupNode, "", FileGroupNode.GetValue(0), UseFileTable)
                                Else
                                    ' Otherwise the connection named by GetFileNameNode at level 1
                                    ' is reopened if needed, selected, and then used for the load.
                                    If VDM5.VDM5XL.VDM5SystemFile.Closed(GetFileNameNode(FileGroupNode, 1).GetDisplayText(VDM5.VDM5XL.DisplayFieldName)) Then
                                        VDM5.VDM5XL.VDM5SystemFile.ReOpenConnection(GetFileNameNode(FileGroupNode, 1).GetDisplayText(VDM5.VDM5XL.DisplayFieldName))
                                    End If
                                    VDM5.VDM5XL.VDM5SystemFile.SetConnection(GetFileNameNode(FileGroupNode, 1).GetDisplayText(VDM5.VDM5XL.DisplayFieldName))
                                    ResetTVFilesImages()
                                    VDM5.VDM5Form.CreateTVFiles(VDM5.VDM5XL.VDM5SystemFile.ReturnConnection(VDM5.VDM5XL.VDM5SystemFile.SelectedConnection), FileGroupNode, "", FileGroupNode.GetValue(0))
                                End If
                            ElseIf KeepWhichOne = 2 AndAlso FileGroupNode.Nodes.Count = 0 AndAlso VDM5.VDM5XL.VDM5SystemFile.PrefixSchema(GetFileNameNode(FileGroupNode, 2).GetDisplayText(VDM5.VDM5XL.DisplayFieldName)) Then
                                ' Same reopen-select-load pattern as for level 1, with the
                                ' connection name taken from GetFileNameNode at level 2.
                                If VDM5.VDM5XL.VDM5SystemFile.Closed(GetFileNameNode(FileGroupNode, 2).GetDisplayText(VDM5.VDM5XL.DisplayFieldName)) Then
                                    VDM5.VDM5XL.VDM5SystemFile.ReOpenConnection(GetFileNameNode(FileGroupNode, 2).GetDisplayText(VDM5.VDM5XL.DisplayFieldName))
                                End If
                                VDM5.VDM5XL.VDM5SystemFile.SetConnection(GetFileNameNode(FileGroupNode, 2).GetDisplayText(VDM5.VDM5XL.DisplayFieldName))
                                ResetTVFilesImages()
                                ' Under the VDM5tvFilesTVNames parent, the overload that also
                                ' receives tvFiles is used, and the description column and column
                                ' headers are shown.
                                If FileGroupNode.ParentNode.GetValue(0) = VDM5.VDM5XL.VDM5tvFilesTVNames Then
                                    If FileGroupNode.Nodes.Count = 0 Then
                                        VDM5.VDM5Form.CreateTVFiles(tvFiles, VDM5.VDM5XL.VDM5SystemFile.ReturnConnection(VDM5.VDM5XL.VDM5SystemFile.SelectedConnection), FileGroupNode, FileGroupNode.ParentNode.GetValue(0), FileGroupNode.GetValue(0))
                                    End If
                                    tvColumnDescription.Visible = True
                                    tvFiles.OptionsView.ShowColumns = True
                                Else
                                    ' Other level-2 parents are loaded with the parent's value
                                    ' passed as the third argument.
                                    VDM5.VDM5Form.CreateTVFiles(VDM5.VDM5XL.VDM5SystemFile.ReturnConnection(VDM5.VDM5XL.VDM5SystemFile.SelectedConnection), FileGroupNode, FileGroupNode.ParentNode.GetValue(0), FileGroupNode.GetValue(0))
                                End If
                            Else
                                ' Child nodes under VDM5tvFilesTVNames are loaded the first time
                                ' they are clicked.
                                If FileGroupNode.ParentNode.GetValue(0) = VDM5.VDM5XL.VDM5tvFilesTVNames AndAlso FileGroupNode.Nodes.Count = 0 Then
                                    VDM5.VDM5Form.CreateTVFiles(tvFiles, VDM5.VDM5XL.VDM5SystemFile.ReturnConnection(VDM5.VDM5XL.VDM5SystemFile.SelectedConnection), FileGroupNode, FileGroupNode.ParentNode.GetValue(0), FileGroupNode.GetValue(0))
                                    tvColumnDescription.Visible = True
                                    tvFiles.OptionsView.ShowColumns = True
                                Else
                                    ' Switches connection only when the node's connection differs
                                    ' from the selected one. The display text is compared with
                                    ' SelectedConnection without case sensitivity.
                                    If Not VDM5.VDM5XL.VDM5SystemFile.SelectedConnection = GetFileNameNode(FileGroupNode, KeepWhichOne).GetDisplayText(VDM5.VDM5XL.DisplayFieldName) Then
                                        Dim PassFileGroupNode As TreeListNode
                                        PassFileGroupNode = GetFileNameNode(FileGroupNode, KeepWhichOne)
                                        VDM5.VDM5XL.VDM5SystemFile.SetConnection(PassFileGroupNode.GetDisplayText(VDM5.VDM5XL.DisplayFieldName))
                                        ResetTVFilesImages()
                                    End If
                                    ' Or evaluates both sides, so FileGroupNode.ParentNode is read
                                    ' even when the node itself matches.
                                    If FileGroupNode.GetValue(0) = VDM5.VDM5XL.VDM5tvFilesTVNames Or FileGroupNode.ParentNode.GetValue(0) = VDM5.VDM5XL.VDM5tvFilesTVNames Then
                                        tvColumnDescription.Visible = True
                                        tvFiles.OptionsView.ShowColumns = True
                                    End If
                                    ' Icons are reset again even when no switch happened above.
                                    ResetTVFilesImages()
                                End If
                            End If

                            ' A level-1 node offers either Remove from Favorites or Add Favorite,
                            ' chosen by whether the favorites view is active. Whichever branch ran
                            ' above, the same level-1 button rule applies.
                            If KeepWhichOne = 1 Then
                                If VDM5.VDM5XL.FileGroupView = True Then
                                    Me.BtnRemoveFromFavorites.Visibility = BarItemVisibility.Always
                                Else
                                    Me.BtnAddFavorite.Visibility = BarItemVisibility.Always
                                End If
                                Me.RibbonPageGroupTablesAndFields.Visible = True
                            End If
                        Else
                            ' With a single database, every load uses the connection that is
                            ' already selected. PrefixSchema is called here without a connection
                            ' name.
                            If VDM5.VDM5XL.VDM5SystemFile.PrefixSchema() Then
                                ' When PrefixSchema is True, only a first click on an empty
                                ' level-1 node does anything, and no buttons are shown again on
                                ' this path.
                                If KeepWhichOne = 1 Then
                                    If FileGroupNode.Nodes.Count = 0 Then
                                        ' Reopens the selected connection if needed before the
                                        ' load. Calling SetConnection on the already selected name
                                        ' keeps the same order of steps as the other branches.
                                        If VDM5.VDM5XL.VDM5SystemFile.Closed(VDM5.VDM5XL.VDM5SystemFile.SelectedConnection) Then
                                            Dim ReturnVal As Boolean = VDM5.VDM5XL.VDM5SystemFile.ReOpenConnection(VDM5.VDM5XL.VDM5SystemFile.SelectedConnection)
                                        End If
                                        ResetTVFilesImages()
                                        VDM5.VDM5XL.VDM5SystemFile.SetConnection(VDM5.VDM5XL.VDM5SystemFile.SelectedConnection)
                                        VDM5.VDM5Form.CreateTVFiles(VDM5.VDM5XL.VDM5SystemFile.ReturnConnection(VDM5.VDM5XL.VDM5SystemFile.SelectedConnection), FileGroupNode, FileGroupNode.ParentNode.GetValue(0), FileGroupNode.GetValue(0))
                                    End If
                                End If
                            Else
                                ' When PrefixSchema is False, levels 0 and 2 both show the
                                ' favorite and table buttons and load empty nodes with an empty
                                ' parent argument. Level 1 shows nothing.
                                If KeepWhichOne = 0 Then
                                    If VDM5.VDM5XL.FileGroupView = True Then
                                        Me.BtnRemoveFromFavorites.Visibility = BarItemVisibility.Always
                                    Else
                                        Me.BtnAddFavorite.Visibility = BarItemVisibility.Always
                                    End If
                                    Me.BtnExpandAllTables.Visibility = BarItemVisibility.Always
                                    Me.BtnCollapseAllTables.Visibility = BarItemVisibility.Always
                                    Me.BtnShowFavoriteDBTables.Visibility = BarItemVisibility.Always
                                    Me.BtnShowAllTables.Visibility = BarItemVisibility.Always
                                    Me.BtnFindTable.Visibility = BarItemVisibility.Always
                                    Me.RibbonPageGroupTablesAndFields.Visible = True
                                    If FileGroupNode.Nodes.Count = 0 Then
                                        If VDM5.VDM5XL.VDM5SystemFile.Closed(VDM5.VDM5XL.VDM5SystemFile.SelectedConnection) Then
                                            VDM5.VDM5XL.VDM5SystemFile.ReOpenConnection(VDM5.VDM5XL.VDM5SystemFile.SelectedConnection)
                                        End If
                                        ResetTVFilesImages()
                                        VDM5.VDM5XL.VDM5SystemFile.SetConnection(VDM5.VDM5XL.VDM5SystemFile.SelectedConnection)
                                        VDM5.VDM5Form.CreateTVFiles(VDM5.VDM5XL.VDM5SystemFile.ReturnConnection(VDM5.VDM5XL.VDM5SystemFile.SelectedConnection), FileGroupNode, "", FileGroupNode.GetValue(0))
                                    End If
                                ElseIf KeepWhichOne = 2 Then
                                    If VDM5.VDM5XL.FileGroupView = True Then
                                        Me.BtnRemoveFromFavorites.Visibility = BarItemVisibility.Always
                                    Else
                                        Me.BtnAddFavorite.Visibility = BarItemVisibility.Always
                                    End If
                                    Me.BtnExpandAllTables.Visibility = BarItemVisibility.Always
                                    Me.BtnCollapseAllTables.Visibility = BarItemVisibility.Always
                                    Me.BtnShowFavoriteDBTables.Visibility = BarItemVisibility.Always
                                    Me.BtnShowAllTables.Visibility = BarItemVisibility.Always
                                    Me.BtnFindTable.Visibility = BarItemVisibility.Always
                                    Me.RibbonPageGroupTablesAndFields.Visible = True
                                    If FileGroupNode.Nodes.Count = 0 Then
                                        If VDM5.VDM5XL.VDM5SystemFile.Closed(VDM5.VDM5XL.VDM5SystemFile.SelectedConnection) Then
                                            Dim ReturnVal As Boolean = VDM5.VDM5XL.VDM5SystemFile.ReOpenConnection(VDM5.VDM5XL.VDM5SystemFile.SelectedConnection)
                                        End If
                                        ResetTVFilesImages()
                                        VDM5.VDM5XL.VDM5SystemFile.SetConnection(VDM5.VDM5XL.VDM5SystemFile.SelectedConnection)
                                        VDM5.VDM5Form.CreateTVFiles(VDM5.VDM5XL.VDM5SystemFile.ReturnConnection(VDM5.VDM5XL.VDM5SystemFile.SelectedConnection), FileGroupNode, "", FileGroupNode.GetValue(0))
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' A click on the header row only selects the header connection. No buttons
                        ' are shown again and nothing is loaded.
                        VDM5.VDM5XL.VDM5SystemFile.SetConnection(VDM5.VDM5XL.VDMTVHeader)
                    End If
                End If
            End If

            ' These menu items are shown after every run that reaches this point, whatever branch
            ' ran, and errors in setting them are ignored.
            Try
                Me.AddEqualSpeedFilterToolStripMenuItem.Visibility = BarItemVisibility.Always
                Me.AddNotEqualSpeedFilterToolStripMenuItem.Visibility = BarItemVisibility.Always
                Me.BtnUpdateFilterGroupMenu.Visibility = BarItemVisibility.Always
            Catch ex As Exception
            End Try

            VDM5.VDM5XL.VDM5SystemFile.InThread = False
            Exit Sub
        Catch ex As Exception
            VDM5.VDM5XL.VDM5SystemFile.InThread = False
            ResetTVFilesImages()

        End Try
    End Sub
    End Class
End Namespace
