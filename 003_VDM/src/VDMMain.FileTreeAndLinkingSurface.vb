' Keeps the connection tree (tvFiles) and its two advanced-query mirror trees in step with the
' state of each database connection, and handles clicks in that tree. A click picks the owning
' connection with NodeLevel and ConnectionNode, reopens and selects that connection, has
' PopulateTables fill in tables or columns the first time a node is opened, and then calls
' ResetTVFilesImages to redraw the status icons. All of this shares GlobalVars.AppConnections,
' including its SelectedConnection and InThread flag, plus the form's NodeClicked and
' PreviousNodeClicked fields. The rest of the code manages the linking panels: it turns on double
' buffering, queues or forces repaints, and keeps a nesting counter for bulk loads. Option Compare
' Text makes every string = and <> below case-insensitive, so node values such as "Database Files"
' or "@CommandTables" match in any letter case.
Option Compare Text

Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports DevExpress.AIIntegration.Blazor.Chat
Imports DevExpress.AIIntegration.WinForms.Chat
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraVerticalGrid.Rows
Imports DevExpress.XtraPivotGrid

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Runs only in multiple-database mode. For each root node except "Database Files", it picks an
    ''' icon from the connection state and writes that icon to the same row index in tvFiles,
    ''' tvAdvQueryFiles and tvAdvQueryFields. This assumes the three trees list their roots in the
    ''' same order. If a mirror tree has fewer roots, the indexer throws, the empty Catch ends the
    ''' loop, and the remaining rows keep their old icons. Mapping: Connecting gives
    ''' ParameterLibraryApplyMenuImageIndex, Open gives 38 for the selected connection and 37 for
    ''' any other, Closed or any other state gives 40, and an unregistered name gives 39.
    ''' </summary>
    Public Sub ResetTVFilesImages()
        Try
            If GlobalVars.VDMSettings.MultipleDatabase Then

                For iRow As Integer = 0 To tvFiles.Nodes.Count - 1
                    If tvFiles.Nodes.Item(iRow).GetValue(0) <> "Database Files" Then
                        ' The lookup uses the node's text, so a root whose name has no registered
                        ' connection falls through to icon 39.
                        If GlobalVars.AppConnections.Exists(tvFiles.Nodes.Item(iRow).GetValue(0)) Then
                            If GlobalVars.AppConnections.SelectedConnection = tvFiles.Nodes.Item(iRow).GetValue(0) Then
                                ' Closed is called with True as a second argument, and its result
                                ' is matched against ConnectionState values. The selected
                                ' connection differs from the others only in its Open icon, 38
                                ' here.
                                Select Case GlobalVars.AppConnections.Closed(tvFiles.Nodes.Item(iRow).GetValue(0), True)
                                    Case ConnectionState.Connecting
                                        tvFiles.Nodes.Item(iRow).ImageIndex = ParameterLibraryApplyMenuImageIndex
                                        tvFiles.Nodes.Item(iRow).SelectImageIndex = ParameterLibraryApplyMenuImageIndex
                                        tvAdvQueryFiles.Nodes.Item(iRow).ImageIndex = ParameterLibraryApplyMenuImageIndex
                                        tvAdvQueryFiles.Nodes.Item(iRow).SelectImageIndex = ParameterLibraryApplyMenuImageIndex
                                        tvAdvQueryFields.Nodes.Item(iRow).ImageIndex = ParameterLibraryApplyMenuImageIndex
                                        tvAdvQueryFields.Nodes.Item(iRow).SelectImageIndex = ParameterLibraryApplyMenuImageIndex
                                    Case ConnectionState.Closed
                                        tvFiles.Nodes.Item(iRow).ImageIndex = 40
                                        tvFiles.Nodes.Item(iRow).SelectImageIndex = 40
                                        tvAdvQueryFiles.Nodes.Item(iRow).ImageIndex = 40
                                        tvAdvQueryFiles.Nodes.Item(iRow).SelectImageIndex = 40
                                        tvAdvQueryFields.Nodes.Item(iRow).ImageIndex = 40
                                        tvAdvQueryFields.Nodes.Item(iRow).SelectImageIndex = 40
                                    Case ConnectionState.Open
                                        tvFiles.Nodes.Item(iRow).ImageIndex = 38
                                        tvFiles.Nodes.Item(iRow).SelectImageIndex = 38
                                        tvAdvQueryFiles.Nodes.Item(iRow).ImageIndex = 38
                                        tvAdvQueryFiles.Nodes.Item(iRow).SelectImageIndex = 38
                                        tvAdvQueryFields.Nodes.Item(iRow).ImageIndex = 38
                                        tvAdvQueryFields.Nodes.Item(iRow).SelectImageIndex = 38
                                    Case Else
                                        tvFiles.Nodes.Item(iRow).ImageIndex = 40
                                        tvFiles.Nodes.Item(iRow).SelectImageIndex = 40
                                        tvAdvQueryFiles.Nodes.Item(iRow).ImageIndex = 40
                                        tvAdvQueryFiles.Nodes.Item(iRow).SelectImageIndex = 40
                                        tvAdvQueryFields.Nodes.Item(iRow).ImageIndex = 40
                                        tvAdvQueryFields.Nodes.Item(iRow).SelectImageIndex = 40
                                End Select
                            Else
                                ' Same mapping as the selected-connection branch, except that Open
                                ' uses 37, so an open but unselected connection can be told apart
                                ' from the active one.
                                Select Case GlobalVars.AppConnections.Closed(tvFiles.Nodes.Item(iRow).GetValue(0), True)
                                    Case ConnectionState.Connecting
                                        tvFiles.Nodes.Item(iRow).ImageIndex = ParameterLibraryApplyMenuImageIndex
                                        tvFiles.Nodes.Item(iRow).SelectImageIndex = ParameterLibraryApplyMenuImageIndex
                                        tvAdvQueryFiles.Nodes.Item(iRow).ImageIndex = ParameterLibraryApplyMenuImageIndex
                                        tvAdvQueryFiles.Nodes.Item(iRow).SelectImageIndex = ParameterLibraryApplyMenuImageIndex
                                        tvAdvQueryFields.Nodes.Item(iRow).ImageIndex = ParameterLibraryApplyMenuImageIndex
                                        tvAdvQueryFields.Nodes.Item(iRow).SelectImageIndex = ParameterLibraryApplyMenuImageIndex
                                    Case ConnectionState.Closed
                                        tvFiles.Nodes.Item(iRow).ImageIndex = 40
                                        tvFiles.Nodes.Item(iRow).SelectImageIndex = 40
                                        tvAdvQueryFiles.Nodes.Item(iRow).ImageIndex = 40
                                        tvAdvQueryFiles.Nodes.Item(iRow).SelectImageIndex = 40
                                        tvAdvQueryFields.Nodes.Item(iRow).ImageIndex = 40
                                        tvAdvQueryFields.Nodes.Item(iRow).SelectImageIndex = 40
                                    Case ConnectionState.Open
                                        tvFiles.Nodes.Item(iRow).ImageIndex = 37
                                        tvFiles.Nodes.Item(iRow).SelectImageIndex = 37
                                        tvAdvQueryFiles.Nodes.Item(iRow).ImageIndex = 37
                                        tvAdvQueryFiles.Nodes.Item(iRow).SelectImageIndex = 37
                                        tvAdvQueryFields.Nodes.Item(iRow).ImageIndex = 37
                                        tvAdvQueryFields.Nodes.Item(iRow).SelectImageIndex = 37
                                    Case Else
                                        tvFiles.Nodes.Item(iRow).ImageIndex = 40
                                        tvFiles.Nodes.Item(iRow).SelectImageIndex = 40
                                        tvAdvQueryFiles.Nodes.Item(iRow).ImageIndex = 40
                                        tvAdvQueryFiles.Nodes.Item(iRow).SelectImageIndex = 40
                                        tvAdvQueryFields.Nodes.Item(iRow).ImageIndex = 40
                                        tvAdvQueryFields.Nodes.Item(iRow).SelectImageIndex = 40
                                End Select
                            End If

                        Else
                            ' A root with no registered connection gets icon 39 in all three
                            ' trees, whatever its last known state.
                            tvFiles.Nodes.Item(iRow).ImageIndex = 39
                            tvFiles.Nodes.Item(iRow).SelectImageIndex = 39
                            tvAdvQueryFiles.Nodes.Item(iRow).ImageIndex = 39
                            tvAdvQueryFiles.Nodes.Item(iRow).SelectImageIndex = 39
                            tvAdvQueryFields.Nodes.Item(iRow).ImageIndex = 39
                            tvAdvQueryFields.Nodes.Item(iRow).SelectImageIndex = 39
                        End If
                    End If
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Only ever turns these commands on; nothing here disables them again. It runs after a
    ''' connection root has been loaded or reloaded and selected.
    ''' </summary>
    Public Sub EnableForConnections()
        btnSearch.Enabled = True
        btnViewSqlQuery.Enabled = True
        iOpen.Enabled = True
        RecentToolStripMenuItem.Enabled = True
        ResetToolStripMenuItem.Enabled = True
    End Sub

    ''' <summary>
    ''' Acts only when RetrieveReportConnections returns exactly one entry. It then points every
    ''' report field, MDS linked field and report table at the currently selected connection. With
    ''' zero or several connections, nothing changes. An exception stops the work silently, so some
    ''' items may already be reassigned while others are not.
    ''' </summary>
    Private Sub UpdateReportDatabase()
        Try
            If RetrieveReportConnections.Count = 1 Then

                For Each fldRow As ReportField In GlobalVars.RunInfo.View.ReportFields
                    fldRow.Connection = GlobalVars.AppConnections.SelectedConnection
                Next

                For Each fldRow As ReportField In GlobalVars.RunInfo.View.MDSLinkedFields
                    fldRow.Connection = GlobalVars.AppConnections.SelectedConnection
                Next

                For Each fldRow As VDMTable In GlobalVars.RunInfo.View.ReportTables
                    fldRow.Connection = GlobalVars.AppConnections.SelectedConnection
                Next

            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Handles a click in the connection tree. It records the previous connection, raises InThread
    ''' while it works, hides every connection and table command, and then shows only those that fit
    ''' the level of the clicked node. At the end it refreshes the builder chat if the selected
    ''' connection changed.
    ''' </summary>
    Private Sub TvFiles_NodeMouseClick(sender As Object, e As MouseEventArgs) Handles tvFiles.Click
        Try
            ' Appending "" turns a Nothing connection name into an empty string, so Trim cannot
            ' throw. The value is compared with the connection name again at the end of the
            ' handler.
            Dim prevConn As String = (GlobalVars.AppConnections.SelectedConnection & "").Trim()
            ' InThread stays True for the whole handler. It is set back to False on the normal
            ' path and in the outer Catch.
            GlobalVars.AppConnections.InThread = True

            ' Everything is hidden first, so a click that fails the condition below leaves all of
            ' these commands hidden.
            BtnConnect.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
            BtnLoadAllTables.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
            BtnDisconnect.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
            BtnEditConnection.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
            BtnAddFavorite.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
            BtnRemoveFromFavorites.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
            BtnExpandAllTables.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
            BtnCollapseAllTables.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
            BtnShowFavoriteDBTables.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
            BtnShowAllTables.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
            BtnFindTable.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
            RibbonPageGroupTablesAndFields.Visible = False

            ' Works only for a left click with a selected node, and only when quick logon,
            ' favorite tables or multiple-database mode is on. The three flags are joined with a
            ' non-short-circuit Or. AndAlso keeps Selection.Item(0) from being read when the
            ' earlier part is False.
            If (GlobalVars.QuickLogon Or GlobalVars.UseFavoriteTables Or GlobalVars.VDMSettings.MultipleDatabase) And (e.Button = Windows.Forms.MouseButtons.Left) AndAlso tvFiles.Selection.Item(0) IsNot Nothing Then
                ' A click on the "Database Files" root itself skips all of this and only selects
                ' the "Database Files" connection in the Else branch.
                If tvFiles.FocusedNode.GetValue(0) <> "Database Files" Then
                    ' The earlier click is stored before NodeClicked is replaced, so both the old
                    ' and the new node stay available.
                    PreviousNodeClicked = NodeClicked
                    NodeClicked = tvFiles.Selection.Item(0)
                    ' Moves focus in the advanced-query files tree to the node whose "Tables"
                    ' value equals the clicked node's first value, which keeps the two trees
                    ' aligned.
                    tvAdvQueryFiles.FocusedNode = tvAdvQueryFiles.FindNodeByFieldValue("Tables", tvFiles.FocusedNode.GetValue(0))

                    ' The branches below use this level as follows: 0 is a connection root, 1 is a
                    ' table or schema node, and 2 is a table under a schema when the connection
                    ' uses PrefixSchema.
                    Dim iLevel As Integer = NodeLevel(tvFiles.Selection.Item(0), 0)

                    If GlobalVars.VDMSettings.MultipleDatabase Then
                        ' Connection root in multiple-database mode: shows the connection and
                        ' table commands and makes sure the connection is open before anything is
                        ' loaded from it.
                        If iLevel = 0 Then
                            BtnConnect.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                            BtnLoadAllTables.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                            BtnDisconnect.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                            BtnEditConnection.Visibility = DevExpress.XtraBars.BarItemVisibility.Always

                            BtnExpandAllTables.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                            BtnCollapseAllTables.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                            BtnShowFavoriteDBTables.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                            BtnShowAllTables.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                            BtnFindTable.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                            RibbonPageGroupTablesAndFields.Visible = True

                            If GlobalVars.AppConnections.Closed(NodeClicked.GetDisplayText("Tables")) Then
                                GlobalVars.AppConnections.ReOpenConnection(NodeClicked.GetDisplayText("Tables"))
                            End If

                            ' No children means the table list has never been loaded. The node
                            ' shows the connecting icon, and both refreshes paint it before the
                            ' slow load begins. Any error from PopulateTVTable is swallowed, so
                            ' the connection is still selected and the commands are still enabled.
                            If NodeClicked.Nodes.Count = 0 Then
                                NodeClicked.ImageIndex = ParameterLibraryApplyMenuImageIndex
                                NodeClicked.SelectImageIndex = ParameterLibraryApplyMenuImageIndex
                                tvFiles.Refresh()
                                Me.Refresh()
                                Try
                                    Call PopulateTables.PopulateTVTable(NodeClicked, NodeClicked.GetDisplayText("Tables"), False)
                                    ' Cleared only after a successful load, because the tree now
                                    ' holds the full table list rather than the favorites.
                                    GlobalVars.UseFavoriteTables = False
                                Catch ex As Exception

                                End Try
                                GlobalVars.AppConnections.SetConnection(NodeClicked.GetValue(0))
                                GlobalVars.SetConnectionStatusAndInfo(NodeClicked.GetDisplayText("Tables"))
                                EnableForConnections()
                            Else

                                ' The children are already loaded. If the connection is still
                                ' registered, the code only selects it. Otherwise the old children
                                ' are removed and the node is reloaded, exactly as on a first
                                ' load.
                                If GlobalVars.AppConnections.Exists(NodeClicked.GetDisplayText("Tables")) Then
                                    GlobalVars.AppConnections.SetConnection(NodeClicked.GetValue(0))
                                Else
                                    NodeClicked.Nodes.Clear()
                                    NodeClicked.ImageIndex = ParameterLibraryApplyMenuImageIndex
                                    NodeClicked.SelectImageIndex = ParameterLibraryApplyMenuImageIndex
                                    tvFiles.Refresh()
                                    Me.Refresh()
                                    Try
                                        Call PopulateTables.PopulateTVTable(NodeClicked, NodeClicked.GetDisplayText("Tables"), False)
                                        GlobalVars.UseFavoriteTables = False
                                    Catch ex As Exception

                                    End Try
                                    GlobalVars.AppConnections.SetConnection(NodeClicked.GetValue(0))
                                    GlobalVars.SetConnectionStatusAndInfo(NodeClicked.GetDisplayText("Tables"))
                                    EnableForConnections()
                                End If
                                ' Runs after either path so that the icons show which root is now
                                ' selected.
                                ResetTVFilesImages()
                            End If
                            ' Ensures the selected connection matches the clicked root even if a
                            ' step above failed silently.
                            If GlobalVars.AppConnections.SelectedConnection <> NodeClicked.GetValue(0) Then
                                GlobalVars.AppConnections.SetConnection(NodeClicked.GetValue(0))
                            End If

                        ElseIf iLevel = 1 AndAlso NodeClicked.Nodes.Count = 0 AndAlso Not GlobalVars.AppConnections.PrefixSchema(ConnectionNode(NodeClicked, 1).GetDisplayText("Tables")) Then
                            ' Level 1 table with no columns yet, under a connection that does not
                            ' use a schema prefix. Under the "Database Files" root, columns come
                            ' from the FileTable returned by GetFileTable through the "Database
                            ' Files" connection. That connection is created and reopened only when
                            ' SQLDatabase is non-empty. When it is empty, ReturnConnection gets
                            ' whatever entry already exists.
                            If tvFiles.FocusedNode.ParentNode.GetValue(0) = "Database Files" Then
                                Dim tt As FileTable = GetFileTable(NodeClicked.GetValue(0))

                                If GlobalVars.VDMSettings.SQLDatabase <> "" Then
                                    If Not GlobalVars.AppConnections.Exists("Database Files") Then
                                        GlobalVars.AppConnections.SetMDSDBFileConnection()
                                    End If
                                    If GlobalVars.AppConnections.Closed("Database Files") Then GlobalVars.AppConnections.ReOpenConnection("Database Files")
                                    GlobalVars.AppConnections.SetConnection("Database Files")
                                End If
                                PopulateTables.PopulateDBFileTableColumns(GlobalVars.AppConnections.ReturnConnection("Database Files"), NodeClicked, "", NodeClicked.GetValue(0), tt)
                            Else
                                ' Otherwise ConnectionNode(NodeClicked, 1) finds the owning
                                ' connection root. That connection is reopened if closed, then
                                ' selected, then the icons are refreshed. Columns are loaded with
                                ' an empty schema argument.
                                If GlobalVars.AppConnections.Closed(ConnectionNode(NodeClicked, 1).GetDisplayText("Tables")) Then GlobalVars.AppConnections.ReOpenConnection(ConnectionNode(NodeClicked, 1).GetDisplayText("Tables"))
                                GlobalVars.AppConnections.SetConnection(ConnectionNode(NodeClicked, 1).GetDisplayText("Tables"))
                                ResetTVFilesImages()
                                PopulateTables.PopulateTableColumns(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), NodeClicked, "", NodeClicked.GetValue(0))
                            End If
                        ElseIf iLevel = 2 AndAlso NodeClicked.Nodes.Count = 0 AndAlso GlobalVars.AppConnections.PrefixSchema(ConnectionNode(NodeClicked, 2).GetDisplayText("Tables")) Then
                            ' Level 2 table under a schema-prefixed connection. The owning root is
                            ' two levels up, and the parent node's value is passed as the schema.
                            ' Under an "@CommandTables" parent, columns come from
                            ' PopulateCommandTableColumns, and only when the node has none yet.
                            ' The description column and the tree's column headers are shown as
                            ' well.
                            If GlobalVars.AppConnections.Closed(ConnectionNode(NodeClicked, 2).GetDisplayText("Tables")) Then GlobalVars.AppConnections.ReOpenConnection(ConnectionNode(NodeClicked, 2).GetDisplayText("Tables"))
                            GlobalVars.AppConnections.SetConnection(ConnectionNode(NodeClicked, 2).GetDisplayText("Tables"))
                            ResetTVFilesImages()
                            If NodeClicked.ParentNode.GetValue(0) = "@CommandTables" Then
                                If NodeClicked.Nodes.Count = 0 Then
                                    PopulateTables.PopulateCommandTableColumns(tvFiles, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), NodeClicked, NodeClicked.ParentNode.GetValue(0), NodeClicked.GetValue(0))
                                End If
                                tvColumnDescription.Visible = True
                                tvFiles.OptionsView.ShowColumns = True
                            Else
                                PopulateTables.PopulateTableColumns(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), NodeClicked, NodeClicked.ParentNode.GetValue(0), NodeClicked.GetValue(0))
                            End If
                        ElseIf NodeClicked.ParentNode.GetValue(0) = "@CommandTables" AndAlso NodeClicked.Nodes.Count = 0 Then
                            ' A command table at any other level is loaded with the currently
                            ' selected connection. This path does no reopen or connection switch
                            ' first.
                            PopulateTables.PopulateCommandTableColumns(tvFiles, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), NodeClicked, NodeClicked.ParentNode.GetValue(0), NodeClicked.GetValue(0))
                            tvColumnDescription.Visible = True
                            tvFiles.OptionsView.ShowColumns = True
                        Else
                            ' Any other node, such as an already loaded table or one at a deeper
                            ' level, only switches connection when its owning root differs from
                            ' the current selection.
                            If GlobalVars.AppConnections.SelectedConnection <> ConnectionNode(NodeClicked, iLevel).GetDisplayText("Tables") Then
                                Dim tempNode = ConnectionNode(NodeClicked, iLevel)
                                GlobalVars.AppConnections.SetConnection(tempNode.GetDisplayText("Tables"))
                                ResetTVFilesImages()
                            End If
                            ' The description column is shown for the "@CommandTables" group and
                            ' its direct children. Nothing in this handler hides it again.
                            If NodeClicked.GetValue(0) = "@CommandTables" Or NodeClicked.ParentNode.GetValue(0) = "@CommandTables" Then
                                tvColumnDescription.Visible = True
                                tvFiles.OptionsView.ShowColumns = True
                            End If
                            ' Runs even when no switch happened, so the icons are redrawn on every
                            ' click that reaches this branch.
                            ResetTVFilesImages()
                        End If
                        ' Table-level favorites command: "remove" while the favorites view is
                        ' active, otherwise "add".
                        If iLevel = 1 Then
                            If GlobalVars.UseFavoriteTables Then
                                BtnRemoveFromFavorites.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                            Else
                                BtnAddFavorite.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                            End If

                            RibbonPageGroupTablesAndFields.Visible = True
                        End If
                    ElseIf GlobalVars.AppConnections.PrefixSchema() Then
                        ' Single-connection mode with a schema prefix. Only a level 1 node without
                        ' columns does any work: the parent's value is used as the schema and the
                        ' selected connection is reused. This branch shows no ribbon commands.
                        If iLevel = 1 AndAlso NodeClicked.Nodes.Count = 0 Then
                            ' The connection is reopened if closed and then selected again under
                            ' its own name, so the icons and the connection state are up to date
                            ' before columns are loaded.
                            If GlobalVars.AppConnections.Closed(GlobalVars.AppConnections.SelectedConnection) Then GlobalVars.AppConnections.ReOpenConnection(GlobalVars.AppConnections.SelectedConnection)
                            ResetTVFilesImages()
                            GlobalVars.AppConnections.SetConnection(GlobalVars.AppConnections.SelectedConnection)
                            PopulateTables.PopulateTableColumns(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), NodeClicked, NodeClicked.ParentNode.GetValue(0), NodeClicked.GetValue(0))
                        End If
                    Else
                        ' Single-connection mode without a schema prefix. Levels 0 and 2 behave
                        ' the same way: they show the table commands and, if the node has no
                        ' children, load its columns with an empty schema. Any other level shows
                        ' nothing.
                        Select Case iLevel
                            Case 0
                                If GlobalVars.UseFavoriteTables Then
                                    BtnRemoveFromFavorites.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                                Else
                                    BtnAddFavorite.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                                End If
                                BtnExpandAllTables.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                                BtnCollapseAllTables.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                                BtnShowFavoriteDBTables.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                                BtnShowAllTables.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                                BtnFindTable.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                                RibbonPageGroupTablesAndFields.Visible = True

                                If NodeClicked.Nodes.Count = 0 Then
                                    If GlobalVars.AppConnections.Closed(GlobalVars.AppConnections.SelectedConnection) Then GlobalVars.AppConnections.ReOpenConnection(GlobalVars.AppConnections.SelectedConnection)
                                    ResetTVFilesImages()
                                    GlobalVars.AppConnections.SetConnection(GlobalVars.AppConnections.SelectedConnection)
                                    PopulateTables.PopulateTableColumns(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), NodeClicked, "", NodeClicked.GetValue(0))
                                End If

                            Case 2
                                If GlobalVars.UseFavoriteTables Then
                                    BtnRemoveFromFavorites.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                                Else
                                    BtnAddFavorite.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                                End If
                                BtnExpandAllTables.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                                BtnCollapseAllTables.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                                BtnShowFavoriteDBTables.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                                BtnShowAllTables.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                                BtnFindTable.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                                RibbonPageGroupTablesAndFields.Visible = True

                                If NodeClicked.Nodes.Count = 0 Then
                                    If GlobalVars.AppConnections.Closed(GlobalVars.AppConnections.SelectedConnection) Then GlobalVars.AppConnections.ReOpenConnection(GlobalVars.AppConnections.SelectedConnection)
                                    ResetTVFilesImages()
                                    GlobalVars.AppConnections.SetConnection(GlobalVars.AppConnections.SelectedConnection)
                                    PopulateTables.PopulateTableColumns(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), NodeClicked, "", NodeClicked.GetValue(0))
                                End If

                        End Select
                    End If
                Else
                    ' Clicking the "Database Files" root selects the connection of that name.
                    GlobalVars.AppConnections.SetConnection("Database Files")

                End If
            End If
            ' The filter commands are shown after every click. They have their own Try so that a
            ' failure here cannot skip the chat refresh or the InThread reset.
            Try
                AddEqualSpeedFilterToolStripMenuItem.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                AddNotEqualSpeedFilterToolStripMenuItem.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                BtnUpdateFilterGroupMenu.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
            Catch ex As Exception

            End Try

            ' Example: going from "Sales" to "sales" counts as no change because the comparison
            ' ignores case. Going from "Sales" to "Database Files" calls
            ' RefreshBuilderChatForCurrentContext with the reason "connection_changed".
            Dim currConn As String = (GlobalVars.AppConnections.SelectedConnection & "").Trim()
            If Not String.Equals(prevConn, currConn, StringComparison.OrdinalIgnoreCase) Then
                RefreshBuilderChatForCurrentContext(True, "connection_changed")
            End If

            GlobalVars.AppConnections.InThread = False
        Catch ex As Exception
            ' On any error, InThread is cleared and the icons are redrawn, so the tree does not
            ' keep a stale connecting icon.
            GlobalVars.AppConnections.InThread = False
            ResetTVFilesImages()
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing for Nothing. DoubleBuffered, SetStyle and UpdateStyles are protected members of
    ''' Control, so they are reached through reflection. The styles skip background erasing and
    ''' paint through an off-screen buffer, and ResizeRedraw repaints the whole surface on resize.
    ''' Any reflection failure is ignored, and the control keeps its default painting.
    ''' </summary>
    Private Sub ConfigureLinkingSurfacePaint(ByVal surface As Control)
        If surface Is Nothing Then Return
        Try
            GetType(Control).InvokeMember("DoubleBuffered",
                Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.SetProperty,
                Nothing, surface, New Object() {True})
            GetType(Control).InvokeMember("SetStyle",
                Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.InvokeMethod,
                Nothing, surface, New Object() {ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True})
            GetType(Control).InvokeMember("UpdateStyles",
                Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.InvokeMethod,
                Nothing, surface, Nothing)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Invalidate(True) marks the panel and all its child controls. With immediate set, Update
    ''' paints them synchronously before returning; otherwise the paint waits for the message loop.
    ''' A missing or disposed panel is ignored.
    ''' </summary>
    Public Sub RepaintLinkingSurface(Optional immediate As Boolean = False)
        If PanelLinking IsNot Nothing AndAlso Not PanelLinking.IsDisposed Then
            PanelLinking.Invalidate(True)
            If immediate Then
                PanelLinking.Update()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same as RepaintLinkingSurface, but for the VoV linking panel.
    ''' </summary>
    Public Sub RepaintVoVLinkingSurface(Optional immediate As Boolean = False)
        If PanelVoVs IsNot Nothing AndAlso Not PanelVoVs.IsDisposed Then
            PanelVoVs.Invalidate(True)
            If immediate Then
                PanelVoVs.Update()
            End If
        End If
    End Sub

    ''' <summary>
    ''' True while at least one BeginLinkingTableBulkLoad call is still counted in
    ''' LinkingTableBulkLoadDepth.
    ''' </summary>
    Public ReadOnly Property LinkingTableBulkLoading As Boolean
        Get
            Return LinkingTableBulkLoadDepth > 0
        End Get
    End Property

    ''' <summary>
    ''' Nested calls are counted. Only the outermost call, at depth 0, suspends layout and may show
    ''' the overlay. Example: two nested Begin calls give depth 2, one SuspendLayout and at most one
    ''' overlay. The depth is raised after the check, so the first caller sees 0.
    ''' </summary>
    Public Sub BeginLinkingTableBulkLoad()
        If LinkingTableBulkLoadDepth = 0 Then
            If PanelLinking IsNot Nothing AndAlso Not PanelLinking.IsDisposed Then
                PanelLinking.SuspendLayout()
            End If
            ' The overlay appears for interactive runs, or when WebAPI or WebExport is set, even
            ' inside a service or task process. Example: ServiceProcess True and WebAPI False
            ' gives no overlay. ServiceProcess True and WebAPI True shows one.
            If Not (GlobalVars.RunInfo.ServiceProcess Or GlobalVars.RunInfo.TaskProcess) OrElse GlobalVars.RunInfo.WebAPI OrElse GlobalVars.RunInfo.WebExport Then
                ' The handle is kept in LinkingTableBulkOverlayHandle. If the overlay was not
                ' shown, the field keeps whatever value it had before.
                LinkingTableBulkOverlayHandle = ShowProgressPanel()
            End If
        End If
        LinkingTableBulkLoadDepth += 1
    End Sub
End Class
