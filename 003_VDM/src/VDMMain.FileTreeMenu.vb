' Builds the right-click menus for the tvFiles tree and carries out the table-list actions those
' menus offer. TvFiles_MouseUp first hides a shared set of bar items. It then turns some back on
' and shows one popup menu, chosen from the selected node's depth, the text of that node or its
' ancestors, and whether several databases are configured. The other methods act on the node the
' menu was opened for: favourite edits rewrite the connection's favourites file and redraw the
' tree, search prompts set GlobalVars filter strings before PopulateTables reloads, and schema
' viewing first settles unsaved view changes. Option Compare Text makes every string comparison
' with = here case-insensitive, including the node-text tests and the favourites duplicate check.
Option Compare Text

Imports System.IO
Imports DevExpress.Utils.Html.Internal
Imports DevExpress.XtraBars
Imports DevExpress.XtraRichEdit.Import.OpenXml
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraVerticalGrid.Events

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Shown only for a database-file node, and only when an SQL database is configured; it is
    ''' hidden again on every right-click.
    ''' </summary>
    Friend WithEvents BtnAppend As DevExpress.XtraBars.BarButtonItem

    ''' <summary>
    ''' Optional item: every use is guarded by a Nothing check, so the menus still work when it was
    ''' never assigned.
    ''' </summary>
    Private editKnowledgeBarItem As BarButtonItem
    ''' <summary>
    ''' Holds a connection name only while the open menu was raised on a connection node; each
    ''' right-click resets it to an empty string first.
    ''' </summary>
    Private knowledgeEditorConnectionName As String

    ''' <summary>
    ''' Public so other code can set the formula node that EditVDMFormula loads.
    ''' </summary>
    Public SelectedVDMFormulaNode As String

    ''' <summary>
    ''' Only the right button does anything. Every branch first hides the shared items, so an item
    ''' shown for one kind of node never carries over into the next menu.
    ''' </summary>
    Private Sub TvFiles_MouseUp(sender As Object, e As MouseEventArgs) Handles tvFiles.MouseUp
        Try
            If e.Button = Windows.Forms.MouseButtons.Right Then
                'Display your menu so long as the right-clicked area is not empty 
                Dim tl As TreeList = CType(sender, TreeList)

                ' ShowPopup takes screen coordinates, so the mouse position, which is relative to
                ' the tree, is converted once here and reused by every branch.
                Dim screenPoint As Point = tl.PointToScreen(e.Location)

                ' Depth of the first selected node, with 0 for a top-level node, picks the branch.
                ' The branches themselves read NodeClicked and its ancestors.
                Dim NodeLevel As Integer = Me.NodeLevel(tvFiles.Selection(0), 0)

                ' Cleared along with the items below, so a stale connection name can't survive a
                ' click on a node that is not a connection.
                knowledgeEditorConnectionName = ""
                BtnEditConnection.Visibility = BarItemVisibility.Never
                BtnExpandAllTables.Visibility = BarItemVisibility.Never
                BtnCollapseAllTables.Visibility = BarItemVisibility.Never
                BtnShowFavoriteDBTables.Visibility = BarItemVisibility.Never
                BtnRemoveFromFavorites.Visibility = BarItemVisibility.Never
                BtnAddFavorite.Visibility = BarItemVisibility.Never
                BtnShowAllTables.Visibility = BarItemVisibility.Never
                BtnFindTable.Visibility = BarItemVisibility.Never


                RibbonPageGroupTablesAndFields.Visible = False
                AddDBFileTextSubMenu.Visibility = BarItemVisibility.Never

                BtnEditDatabaseFile.Visibility = BarItemVisibility.Never
                BtnRefreshDatabaseFile.Visibility = BarItemVisibility.Never
                BtnDeleteDatabaseFile.Visibility = BarItemVisibility.Never
                BtnAppend.Visibility = BarItemVisibility.Never
                If editKnowledgeBarItem IsNot Nothing Then editKnowledgeBarItem.Visibility = BarItemVisibility.Never

                ' With several databases, each top-level node is a connection or the "Database
                ' Files" root. With a single database, the top level already holds the
                ' connection's contents.
                If GlobalVars.VDMSettings.MultipleDatabase Then
                    If NodeLevel = 0 Then
                        'Database click
                        If NodeClicked.GetValue(0) = "Database Files" Then
                            AddDBFileTextSubMenu.Visibility = BarItemVisibility.Always
                            Me.PMDatabaseFiles.ShowPopup(screenPoint, sender)
                        Else
                            'Connection
                            BtnEditConnection.Visibility = BarItemVisibility.Always

                            If editKnowledgeBarItem IsNot Nothing Then editKnowledgeBarItem.Visibility = BarItemVisibility.Always
                            ' The connection name is the clicked node's own text, for example
                            ' "Sales" for a top-level node labelled Sales.
                            knowledgeEditorConnectionName = Convert.ToString(NodeClicked.GetValue(0))

                            BtnConnect.Visibility = BarItemVisibility.Always
                            BtnDisconnect.Visibility = BarItemVisibility.Always
                            BtnLoadAllTables.Visibility = BarItemVisibility.Always
                            BtnExpandAllTables.Visibility = BarItemVisibility.Always
                            BtnCollapseAllTables.Visibility = BarItemVisibility.Always
                            BtnShowFavoriteDBTables.Visibility = BarItemVisibility.Always
                            BtnShowAllTables.Visibility = BarItemVisibility.Always
                            BtnFindTable.Visibility = BarItemVisibility.Always
                            RibbonPageGroupTablesAndFields.Visible = True
                            Me.PMDatabase.ShowPopup(screenPoint, sender)
                        End If


                    ElseIf NodeLevel = 1 Then
                        'Tables and DBF click
                        If NodeClicked.ParentNode.GetValue(0) = "Database Files" Then

                            ' Before offering actions on a database file, the "Database Files"
                            ' connection is set up and opened if it doesn't exist yet.
                            ' NodeClicked.ParentNode.GetValue(0) is "Database Files" in this
                            ' branch.
                            If GlobalVars.VDMSettings.SQLDatabase <> "" Then
                                If Not GlobalVars.AppConnections.Exists(NodeClicked.ParentNode.GetValue(0)) Then
                                    GlobalVars.AppConnections.SetMDSDBFileConnection()
                                    GlobalVars.AppConnections.OpenConnection("Database Files")
                                End If
                            End If
                            ' Append and Refresh need the SQL database, so they are offered only
                            ' when one is configured.
                            If GlobalVars.VDMSettings.SQLDatabase = "" Then
                                BtnAppend.Visibility = BarItemVisibility.Never
                                BtnRefreshDatabaseFile.Visibility = BarItemVisibility.Never
                            Else
                                BtnAppend.Visibility = BarItemVisibility.Always
                                BtnRefreshDatabaseFile.Visibility = BarItemVisibility.Always
                            End If
                            ' While the favourites view is shown the table can only be removed
                            ' from it; otherwise it can only be added.
                            If GlobalVars.UseFavoriteTables Then
                                BtnRemoveFromFavorites.Visibility = BarItemVisibility.Always
                            Else
                                BtnAddFavorite.Visibility = BarItemVisibility.Always
                            End If
                            RibbonPageGroupTablesAndFields.Visible = True
                            BtnEditDatabaseFile.Visibility = BarItemVisibility.Always
                            BtnDeleteDatabaseFile.Visibility = BarItemVisibility.Always
                            BtnRenameCommandTable.Visibility = BarItemVisibility.Always
                            Me.PMDatabaseFiles.ShowPopup(screenPoint, sender)

                        ElseIf NodeClicked.GetValue(0) = "@CommandTables" Then
                            BtnDeleteCommandTable.Visibility = BarItemVisibility.Never
                            BtnRenameCommandTable.Visibility = BarItemVisibility.Never
                            BtnEditCommandTable.Visibility = BarItemVisibility.Never
                            BtnEditCommandTableDescription.Visibility = BarItemVisibility.Never
                            BtnAddCommandTable.Visibility = BarItemVisibility.Always
                            BtnImportCommandTable.Visibility = BarItemVisibility.Always
                            Me.PMCommandTables.ShowPopup(screenPoint, sender)

                        ElseIf NodeClicked.ParentNode.GetValue(0) = "@VDMEX" Then
                            Me.PMExpressions.ShowPopup(screenPoint, sender)
                        ElseIf NodeClicked.ParentNode.GetValue(0) = "@DBF" Then
                            Me.PMDBFs.ShowPopup(screenPoint, sender)
                        Else
                            ' Table node clicked
                            If GlobalVars.AppConnections.Exists(NodeClicked.ParentNode.GetValue(0)) Then
                                If Not GlobalVars.AppConnections.PrefixSchema(NodeClicked.ParentNode.GetValue(0)) Then
                                    If GlobalVars.UseFavoriteTables Then
                                        BtnRemoveFromFavorites.Visibility = BarItemVisibility.Always
                                    Else
                                        BtnAddFavorite.Visibility = BarItemVisibility.Always
                                    End If

                                    RibbonPageGroupTablesAndFields.Visible = True
                                    Me.PMTable.ShowPopup(screenPoint, sender)
                                End If
                            End If
                        End If

                    ElseIf NodeLevel = 2 Then
                        ' Level 2 under "Database Files" only sets the favourite and group
                        ' visibility; no popup is opened in this branch.
                        If NodeClicked.ParentNode.ParentNode.GetValue(0) = "Database Files" Then
                            If GlobalVars.UseFavoriteTables Then
                                BtnRemoveFromFavorites.Visibility = BarItemVisibility.Always
                            Else
                                BtnAddFavorite.Visibility = BarItemVisibility.Always
                            End If

                            RibbonPageGroupTablesAndFields.Visible = True
                        ElseIf NodeClicked.ParentNode.GetValue(0) = "@CommandTables" Then
                            BtnDeleteCommandTable.Visibility = BarItemVisibility.Always
                            BtnEditCommandTable.Visibility = BarItemVisibility.Always
                            BtnEditCommandTableDescription.Visibility = BarItemVisibility.Always
                            BtnAddCommandTable.Visibility = BarItemVisibility.Never
                            BtnImportCommandTable.Visibility = BarItemVisibility.Never
                            BtnRenameCommandTable.Visibility = BarItemVisibility.Always
                            Me.PMCommandTables.ShowPopup(screenPoint, sender)
                        ElseIf NodeClicked.ParentNode.GetValue(0) = "@VDMEX" Then
                            Me.PMExpressions.ShowPopup(screenPoint, sender)
                        ElseIf NodeClicked.ParentNode.GetValue(0) = "@DBF" Then
                            Me.PMDBFs.ShowPopup(screenPoint, sender)
                        Else
                            ' Table node clicked
                            If GlobalVars.UseFavoriteTables Then
                                BtnRemoveFromFavorites.Visibility = BarItemVisibility.Always
                            Else
                                BtnAddFavorite.Visibility = BarItemVisibility.Always
                            End If

                            RibbonPageGroupTablesAndFields.Visible = True
                            Me.PMTable.ShowPopup(screenPoint, sender)
                        End If
                    End If
                Else
                    ' In single-database mode the connection is always
                    ' AppConnections.SelectedConnection, not a node's text.
                    If NodeLevel = 0 Then
                        'Connection click
                        If GlobalVars.AppConnections.PrefixSchema(GlobalVars.AppConnections.SelectedConnection) Then

                            If editKnowledgeBarItem IsNot Nothing Then editKnowledgeBarItem.Visibility = BarItemVisibility.Always
                            knowledgeEditorConnectionName = GlobalVars.AppConnections.SelectedConnection

                            BtnLoadAllTables.Visibility = BarItemVisibility.Always
                            BtnExpandAllTables.Visibility = BarItemVisibility.Always
                            BtnCollapseAllTables.Visibility = BarItemVisibility.Always
                            BtnShowFavoriteDBTables.Visibility = BarItemVisibility.Always
                            BtnShowAllTables.Visibility = BarItemVisibility.Always
                            BtnFindTable.Visibility = BarItemVisibility.Always
                            RibbonPageGroupTablesAndFields.Visible = True
                            Me.PMTable.ShowPopup(screenPoint, sender)
                        Else
                            If GlobalVars.UseFavoriteTables Then
                                BtnRemoveFromFavorites.Visibility = BarItemVisibility.Always
                            Else
                                BtnAddFavorite.Visibility = BarItemVisibility.Always
                            End If

                            If editKnowledgeBarItem IsNot Nothing Then editKnowledgeBarItem.Visibility = BarItemVisibility.Always
                            knowledgeEditorConnectionName = GlobalVars.AppConnections.SelectedConnection

                            BtnLoadAllTables.Visibility = BarItemVisibility.Always
                            BtnExpandAllTables.Visibility = BarItemVisibility.Always
                            BtnCollapseAllTables.Visibility = BarItemVisibility.Always
                            BtnShowFavoriteDBTables.Visibility = BarItemVisibility.Always
                            BtnShowAllTables.Visibility = BarItemVisibility.Always
                            BtnFindTable.Visibility = BarItemVisibility.Always
                            RibbonPageGroupTablesAndFields.Visible = True
                            Me.PMTable.ShowPopup(screenPoint, sender)
                        End If


                    ElseIf NodeLevel = 1 Then
                        ' At level 1 a menu appears only when schemas are prefixed; otherwise
                        ' level-1 nodes get no menu in this mode.
                        If GlobalVars.AppConnections.PrefixSchema(GlobalVars.AppConnections.SelectedConnection) Then
                            If GlobalVars.UseFavoriteTables Then
                                BtnRemoveFromFavorites.Visibility = BarItemVisibility.Always
                            Else
                                BtnAddFavorite.Visibility = BarItemVisibility.Always
                            End If

                            BtnLoadAllTables.Visibility = BarItemVisibility.Always
                            BtnExpandAllTables.Visibility = BarItemVisibility.Always
                            BtnCollapseAllTables.Visibility = BarItemVisibility.Always
                            BtnShowFavoriteDBTables.Visibility = BarItemVisibility.Always
                            BtnShowAllTables.Visibility = BarItemVisibility.Always
                            BtnFindTable.Visibility = BarItemVisibility.Always

                            RibbonPageGroupTablesAndFields.Visible = True
                            Me.PMTable.ShowPopup(screenPoint, sender)
                        End If
                    End If
                End If

            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' With several databases, only the subtree of the selected node is expanded; otherwise the
    ''' whole tree is expanded.
    ''' </summary>
    Public Sub ExpandAllNodes()
        Try
            If GlobalVars.VDMSettings.MultipleDatabase Then
                tvFiles.Selection(0).ExpandAll()
            Else
                tvFiles.ExpandAll()
            End If
        Catch ex As Exception

        End Try
    End Sub
    Public Sub CollapseAllNodes()
        Try
            If GlobalVars.VDMSettings.MultipleDatabase Then
                ' With several databases the top-level nodes stay open, so their direct children
                ' remain visible while everything deeper folds up.
                tvFiles.CollapseToLevel(1)
            Else
                tvFiles.CollapseAll()
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' The favourites file stores qualified names when the connection prefixes schemas. The name is
    ''' qualified the same way as in AddToFavorites, so the entry to remove is found.
    ''' </summary>
    Private Sub RemoveFromFavorites()
        Try
            Dim NodeLevel As Integer = Me.NodeLevel(NodeClicked, 0)
            Dim TName As String = tvFiles.Selection(0).GetValue(0).ToString()
            ' The parent node's text becomes a prefix. For example, table node "Orders" under node
            ' "dbo" becomes "dbo.Orders". In multi-database mode this applies at level 2, because
            ' level 0 there is the connection.
            If GlobalVars.AppConnections.PrefixSchema(GlobalVars.AppConnections.SelectedConnection) And NodeLevel = 1 Then
                TName = NodeClicked.ParentNode.GetValue(0).ToString() & "." & TName
            ElseIf GlobalVars.AppConnections.PrefixSchema(GlobalVars.AppConnections.SelectedConnection) And NodeLevel = 2 And GlobalVars.VDMSettings.MultipleDatabase Then
                TName = NodeClicked.ParentNode.GetValue(0).ToString() & "." & TName
            End If

            ' The list is reloaded from storage before the removal, so the file written below
            ' starts from the current stored list and not a stale copy.
            GlobalVars.FavoriteTables = GlobalVars.GetFavorites(GlobalVars.AppConnections.SelectedConnection)
            GlobalVars.FavoriteTables.Remove(TName)
            GlobalVars.FavoriteTables.Sort()
            ' Opened with append False, so the whole file is replaced by the sorted list, one name
            ' per line.
            Dim sw As New StreamWriter(GlobalVars.VDMSettings.FavoriteTablesDirectory & GlobalVars.AppConnections.SelectedConnection & "_FAVORITES", False)
            For n As Integer = 0 To GlobalVars.FavoriteTables.Count - 1
                sw.WriteLine(GlobalVars.FavoriteTables.Item(n))
            Next
            sw.Close()

            If GlobalVars.VDMSettings.MultipleDatabase Then
                ' The table's node goes when the list is rebuilt; its connection's node is the one clicked from here on,
                ' as ShowAllTables reads it when no favourite is left.
                NodeClicked = NodeClicked.ParentNode
                PopulateTables.ShowFavorites(GlobalVars.AppConnections.SelectedConnection, NodeClicked)
            Else
                PopulateTables.ShowFavorites(GlobalVars.AppConnections.SelectedConnection, Nothing)
            End If

        Catch ex As Exception
            ' A failure at any step is logged as a warning with code 6155 and the tree is left as
            ' it was.
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error removing table from favorites. " & ex.Message, False, "RemoveFromFavorites", "Warning", 6155, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the same qualified name as RemoveFromFavorites, merges it into the freshly read list
    ''' without duplicating it, and rewrites the connection's favourites file.
    ''' </summary>
    Private Sub AddToFavorites()
        Try
            Dim NodeLevel As Integer = Me.NodeLevel(NodeClicked, 0)
            Dim TName As String = tvFiles.Selection(0).GetValue(0).ToString()
            If GlobalVars.AppConnections.PrefixSchema(GlobalVars.AppConnections.SelectedConnection) And NodeLevel = 1 Then
                TName = NodeClicked.ParentNode.GetValue(0).ToString() & "." & TName
            ElseIf GlobalVars.AppConnections.PrefixSchema(GlobalVars.AppConnections.SelectedConnection) And NodeLevel = 2 And GlobalVars.VDMSettings.MultipleDatabase Then
                TName = NodeClicked.ParentNode.GetValue(0).ToString() & "." & TName
            End If

            Dim TableExists As Boolean = False

            'refresh array just in case other users have updated their favorite lists.
            GlobalVars.FavoriteTables = GlobalVars.GetFavorites(GlobalVars.AppConnections.SelectedConnection)
            ' Under Option Compare Text this match ignores case. An existing "DBO.Orders"
            ' therefore counts as already present for "dbo.Orders", and no second entry is added.
            For n As Integer = 0 To GlobalVars.FavoriteTables.Count - 1
                If TName = GlobalVars.FavoriteTables(n) Then
                    TableExists = True
                    Exit For
                End If
            Next

            If Not TableExists Then
                GlobalVars.FavoriteTables.Add(TName)
            End If

            ' Sorted before writing, so the file stays in order however names were added.
            GlobalVars.FavoriteTables.Sort()

            Dim sw As New StreamWriter(GlobalVars.VDMSettings.FavoriteTablesDirectory & GlobalVars.AppConnections.SelectedConnection & "_FAVORITES", False)
            For n As Integer = 0 To GlobalVars.FavoriteTables.Count - 1
                sw.WriteLine(GlobalVars.FavoriteTables.Item(n))
            Next
            sw.Close()
            ' The tree is redrawn only while the favourites view is active; otherwise the file
            ' change shows up the next time favourites are displayed.
            If GlobalVars.UseFavoriteTables Then
                If GlobalVars.VDMSettings.MultipleDatabase Then
                    ' In multi-database mode the clicked table's parent is its connection node, so
                    ' that connection is the one redrawn.
                    PopulateTables.ShowFavorites(GlobalVars.AppConnections.SelectedConnection, NodeClicked.ParentNode)
                Else
                    PopulateTables.ShowFavorites(GlobalVars.AppConnections.SelectedConnection, Nothing)
                End If
            End If

        Catch ex As Exception
            ' Errors are logged as a warning with code 6154.
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error adding table to favorites. " & ex.Message, False, "AddToFavorites", "Warning", 6154, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' A full reload of every table and its fields runs only after the user answers Yes; any other
    ''' answer leaves the tree untouched.
    ''' </summary>
    Private Sub ShowAllTablesAndFields()
        Dim YesNoForm As New VDMYesNoMessageBox()
        YesNoForm.LabelControl1.Text = "Getting all the available fields for each table may take several minutes to complete.  Would you like to Continue?"
        YesNoForm.YesNoType = "Tables and Fields"
        YesNoForm.ShowDialog()
        'if yes then
        If YesNoForm.Response = "Yes" Then
            Try
                ' All three filters are emptied so that PopulateTVTables lists every table without
                ' narrowing.
                GlobalVars.QuickLogon = False
                'blank filter so searching for all table names
                GlobalVars.TableFilterLocate = ""
                GlobalVars.TableFilterHide = ""
                GlobalVars.FieldsFilterLocate = ""
                Dim SplashHandle As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing
                ' The progress panel is closed in Finally, so it does not stay on screen if
                ' populating throws. The outer Catch then swallows the error.
                Try
                    SplashHandle = ShowProgressPanel()
                    PopulateTables.PopulateTVTables()
                Finally
                    CloseProgressPanel(SplashHandle)
                End Try
            Catch ex As Exception
            End Try

        End If
    End Sub
    ''' <summary>
    ''' Narrows the table list to names containing the entered text, and clears the hide and field
    ''' filters.
    ''' </summary>
    Private Sub FindTables()
        Try
            Dim frmInputBox As New VDMInputBox
            frmInputBox.InputQuestion = "Please enter your search string.  This will search for all table names that contain your entry."
            frmInputBox.InputType = "Enter Table Search String"
            frmInputBox.ShowDialog()
            GlobalVars.TableFilterLocate = frmInputBox.InputValue
            GlobalVars.TableFilterHide = ""
            GlobalVars.FieldsFilterLocate = ""
            ' An empty entry skips the reload. The filters have still been overwritten, so the
            ' next full population uses the cleared values.
            If GlobalVars.TableFilterLocate.Length > 0 Then
                If GlobalVars.VDMSettings.MultipleDatabase Then
                    ' In multi-database mode only the clicked connection's children are cleared
                    ' and refilled; the other connections keep their nodes.
                    NodeClicked.Nodes.Clear()
                    PopulateTables.PopulateTVTable(NodeClicked, GlobalVars.AppConnections.SelectedConnection, False)
                Else
                    PopulateTables.PopulateTVTable(Nothing, GlobalVars.AppConnections.SelectedConnection, True)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Searches by field name. The table filters are cleared so that the field filter alone decides
    ''' what PopulateTVTables shows.
    ''' </summary>
    Private Sub FindFields()
        ' InputBox returns an empty string when cancelled, so cancelling stores the empty filter
        ' but skips the reload.
        Dim str As String = InputBox(Prompt:="Please enter your search string.  This will search for all fields names that contain your entry.", Title:="Enter Field Search String")

        GlobalVars.FieldsFilterLocate = str
        GlobalVars.TableFilterHide = ""
        GlobalVars.TableFilterLocate = ""
        If GlobalVars.FieldsFilterLocate.Length > 0 Then
            Dim SplashHandle As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing
            Try
                SplashHandle = ShowProgressPanel()
                PopulateTables.PopulateTVTables()
            Finally
                CloseProgressPanel(SplashHandle)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Sets only the hide filter. TableFilterLocate and FieldsFilterLocate keep whatever an earlier
    ''' search left, and the reload uses them together.
    ''' </summary>
    Private Sub HideTables()
        Dim str As String = InputBox(Prompt:="Please enter your hide table string.  This will hide all table names that contain your entry.", Title:="Enter Hide Table String")

        GlobalVars.TableFilterHide = str
        If GlobalVars.TableFilterHide.Length > 0 Then
            Dim SplashHandle As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing
            Try
                SplashHandle = ShowProgressPanel()
                PopulateTables.PopulateTVTables()
            Finally
                CloseProgressPanel(SplashHandle)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' The formulas page is made current before GetFormulas fills it for the node held in
    ''' SelectedVDMFormulaNode.
    ''' </summary>
    Private Sub EditVDMFormula()
        NavigationFrameMain.SelectedPage = NavPageFormulas
        ClientSideFormulas.GetFormulas(SelectedVDMFormulaNode, "PopulateFormulaForm")
    End Sub

    Private Sub ViewTableSchema()
        Dim MResult As DialogResult
        ' Unsaved view changes are settled before the schema is shown. Cancel aborts and No
        ' continues without saving.
        If GlobalVars.ViewChangesMade Then
            MResult = ShowSaveChangesPrompt(False)
            Select Case MResult
                Case Windows.Forms.DialogResult.Cancel
                Case Windows.Forms.DialogResult.Yes
                    ' After Yes the save runs through the Save button's click. If the user then
                    ' cancels the save dialog, the schema is not shown.
                    iSave.PerformClick()
                    If Not GlobalVars.SaveFileDialogCanceled Then ViewSchema()
                Case Windows.Forms.DialogResult.No
                    ViewSchema()
            End Select
        Else
            ViewSchema()
        End If
    End Sub

End Class
