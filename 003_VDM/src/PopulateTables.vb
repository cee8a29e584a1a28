' Builds the DevExpress tree lists on the main form that list database connections, their tables
' and favourite tables. PopulateTVConnections puts a "Database Files" root in three trees, then
' adds one root per connection profile, skipping any named "SNAPSHOTS". For the default profile,
' or the profile named in the first command-line argument, it loads the tables and makes that
' connection current. It reads and sets shared state on AppConnections, VDMSettings,
' CommandLineArgs, UseFavoriteTables, AvailableSQLConnections and QuickLogon. With Option Compare
' Text, every string "=", "<>" and Select Case test in the module, such as profile names against
' cmd(0), ignores case.
Option Compare Text

Partial Module PopulateTables
    ''' <summary>
    ''' Loads tables for the currently selected connection with no parent node; the meaning of the
    ''' True flag is defined by PopulateTVTable.
    ''' </summary>
    Public Sub PopulateTVTables()
        PopulateTVTable(Nothing, AppConnections.SelectedConnection, True)
    End Sub
    ''' <summary>
    ''' Rebuilds the connection roots and may select a connection and load its tables, depending on
    ''' the licence, the settings and the command-line arguments. Only tvFiles is cleared here, so
    ''' roots for tvAdvQueryFiles and tvAdvQueryFields are appended to whatever those trees already
    ''' hold.
    ''' </summary>
    Public Sub PopulateTVConnections()
        VDMMain.tvFiles.Nodes.Clear()

        ' mnode is never assigned, so every AppendNode call that passes it creates a top-level
        ' node.
        Dim mnode As DevExpress.XtraTreeList.Nodes.TreeListNode = Nothing

        VDMMain.tvColumnDescription.Visible = False

        VDMMain.tvFiles.OptionsView.ShowColumns = True
        VDMMain.tvColumnDescription.Caption = "Description"
        VDMMain.tvColumnDescription.OptionsFilter.AllowFilter = False
        VDMMain.tvFiles.Columns.Item(0).OptionsFilter.AllowFilter = False
        Dim SpecifiedList As ArrayList
        ' The full profile list is kept here because the SQL scan below uses it, even when a saved
        ' selection later narrows the profiles shown in the trees.
        SpecifiedList = GetConnectionProfiles()
        ' Only the "AS" branch with more than three arguments clears this flag, and that stops the
        ' final fallback from selecting "Database Files".
        Dim FromComponents As Boolean = True

        With VDMMain.tvFiles
            .BeginUpdate()

            Dim VNode As DevExpress.XtraTreeList.Nodes.TreeListNode = VDMMain.tvFiles.AppendNode(New Object() {"Database Files"}, mnode)

            VNode.ImageIndex = SetRootNodeImage("Files")
            VNode.SelectImageIndex = SetRootNodeImage("Files")
            ' Only tvFiles gets the "@VDMEX" child under its "Database Files" root; the two
            ' advanced-query trees get a bare root.
            VDMMain.tvFiles.AppendNode(New Object() {"@VDMEX"}, VNode)
            .EndUpdate()
        End With

        With VDMMain.tvAdvQueryFiles
            .BeginUpdate()

            Dim VNode As DevExpress.XtraTreeList.Nodes.TreeListNode = VDMMain.tvAdvQueryFiles.AppendNode(New Object() {"Database Files"}, mnode)

            VNode.ImageIndex = SetRootNodeImage("Files")
            VNode.SelectImageIndex = SetRootNodeImage("Files")
            .EndUpdate()
        End With

        With VDMMain.tvAdvQueryFields
            .BeginUpdate()

            Dim VNode = VDMMain.tvAdvQueryFields.AppendNode(New Object() {"Database Files"}, mnode)

            VNode.ImageIndex = SetRootNodeImage("Files")
            VNode.SelectImageIndex = SetRootNodeImage("Files")
            .EndUpdate()
        End With

        VDMMain.UpdateTVDatabaseFiles()

        ' Registers and selects the built-in "Database Files" connection only when the licence is
        ' not view-only and no SQL database is configured. When command-line arguments are
        ' present, the second argument must not be "AS".
        If VDMSettings.VDMLicense.ViewOnly = False Then
            If VDMSettings.SQLDatabase = "" Then
                If CommandLineArgs.Count > 0 Then
                    If CommandLineArgs(1).ToUpper <> "AS" Then
                        Dim Connection As New ConnectionSchema With {.ConnectionName = "Database Files"}

                        AppConnections.AddConnection(Connection)
                        AppConnections.SetConnection("Database Files")
                    End If
                Else
                    Dim Connection As New ConnectionSchema With {.ConnectionName = "Database Files"}

                    AppConnections.AddConnection(Connection)
                    AppConnections.SetConnection("Database Files")
                End If
            End If
        End If

        Dim SelectedItems As ArrayList
        SelectedItems = SpecifiedList

        FromComponents = True

        ' Rebuilt from scratch on every call. A profile whose connection fails to open is skipped
        ' silently, and only profiles of type "SQL Client" are kept.
        AvailableSQLConnections = New List(Of String)

        For s = 0 To SelectedItems.Count - 1
            Try
                Dim ConType As DatabaseConnection = AppConnections.OpenProfileCon(SelectedItems(s))
                If ConType.Type = "SQL Client" Then
                    AvailableSQLConnections.Add(SelectedItems(s))
                End If
            Catch ex As Exception

            End Try
        Next

        ' A saved selection replaces the list of profiles that get tree roots, but it does not
        ' change AvailableSQLConnections, which was already filled from every profile.
        If AppConnections.LoadSelection = True Then
            SelectedItems = New ArrayList
            For ls = 0 To AppConnections.LoadSelected.Count - 1
                SelectedItems.Add(AppConnections.LoadSelected(ls))
            Next
        End If

        For Each conx In SelectedItems
            ' The upper-cased name is compared, so a profile called "Snapshots" also gets no node
            ' in any of the three trees.
            Select Case conx.ToString.ToUpper
                Case "SNAPSHOTS"
                Case Else
                    With VDMMain.tvFiles
                        .BeginUpdate()
                        Dim VNode As DevExpress.XtraTreeList.Nodes.TreeListNode = VDMMain.tvFiles.AppendNode(New Object() {conx}, mnode)

                        VNode.ImageIndex = SetRootNodeImage("Connections")
                        VNode.SelectImageIndex = SetRootNodeImage("Connections")

                        ' Auto-opens the default profile only on a plain launch with no arguments
                        ' and when AppConnections was not opened by OpenConnection. If loading the
                        ' tables throws, the error is swallowed but the connection is still made
                        ' current.
                        If VDMSettings.DefaultConnection = conx And CommandLineArgs.Count = 0 And AppConnections.OpenedByOpenConnection = False Then
                            Try
                                PopulateTVTable(VNode, conx, False)
                                UseFavoriteTables = False
                            Catch ex As Exception

                            End Try

                            AppConnections.SetConnection(conx)
                            SetConnectionStatusAndInfo(conx)
                        End If

                        If CommandLineArgs.Count > 0 Then
                            ' The first argument is split on "/", and only a profile whose name
                            ' equals cmd(0) reacts. For example, "Sales/x" gives cmd(0) = "Sales".
                            Dim cmd() As String = Split(CommandLineArgs(0), "/")
                            If CommandLineArgs.Count > 0 And conx = cmd(0) Then
                                VDMSettings.MultipleDatabase = True
                                ' The second argument picks the mode. "MS", "RV" and "NL" do the
                                ' same thing: load the matching profile's tables and make it
                                ' current.
                                Select Case CommandLineArgs(1).ToUpper
                                    Case "MS"
                                        Try
                                            PopulateTVTable(VNode, cmd(0), False)
                                            UseFavoriteTables = False
                                            AppConnections.SetConnection(conx)
                                            SetConnectionStatusAndInfo(conx)
                                        Catch ex As Exception
                                        End Try
                                    Case "RV"
                                        Try
                                            PopulateTVTable(VNode, cmd(0), False)
                                            UseFavoriteTables = False
                                            AppConnections.SetConnection(conx)
                                            SetConnectionStatusAndInfo(conx)
                                        Catch ex As Exception
                                        End Try
                                    Case "NL"
                                        Try
                                            PopulateTVTable(VNode, cmd(0), False)
                                            UseFavoriteTables = False
                                            AppConnections.SetConnection(conx)
                                            SetConnectionStatusAndInfo(conx)
                                        Catch ex As Exception
                                        End Try
                                    Case "AS"
                                        Try
                                            ' With more than three arguments, "AS" loads nothing
                                            ' and clears FromComponents, so the end of the method
                                            ' does not select "Database Files".
                                            If CommandLineArgs.Count > 3 Then
                                                FromComponents = False
                                            Else
                                                PopulateTVTable(VNode, cmd(0), False)
                                                UseFavoriteTables = False

                                                AppConnections.SetConnection(conx)
                                                SetConnectionStatusAndInfo(conx)
                                            End If
                                        Catch ex As Exception

                                        End Try
                                    Case "SS"
                                        Try
                                            If cmd.Count > 0 Then
                                                If cmd(0) = "MSSQL" Or cmd(0) = "Cache" Or cmd(0) = "OLEDB" Or cmd(0) = "MS Access" Or cmd(0) = "ODBC" Then
                                                    Select Case cmd(0)
                                                        Case "MSSQL"
                                                            ' MSSQL and Cache pass cmd(3) as the fourth
                                                            ' argument. The OLEDB, MS Access and ODBC cases pass
                                                            ' "" there and move cmd(3) to the ninth argument. In
                                                            ' every case cmd(4) and cmd(5) go through DecodeItem
                                                            ' first.
                                                            AppConnections.AddConnection("Connection1", "SQL Client", cmd(2), cmd(3), VDMMain.DecodeItem(cmd(4), "<decode-key>"), VDMMain.DecodeItem(cmd(5), "<decode-key>"), cmd(6), "", "", False, cmd(7), cmd(1))
                                                            AppConnections.OpenConnection("Connection1")
                                                            AppConnections.SetConnection("Connection1")
                                                        Case "Cache"
                                                            AppConnections.AddConnection("Connection1", "InterSystems Caché", cmd(2), cmd(3), VDMMain.DecodeItem(cmd(4), "<decode-key>"), VDMMain.DecodeItem(cmd(5), "<decode-key>"), cmd(6), "", "", False, cmd(7), cmd(1))
                                                            AppConnections.OpenConnection("Connection1")
                                                            AppConnections.SetConnection("Connection1")
                                                        Case "OLEDB"
                                                            AppConnections.AddConnection("Connection1", "Standard OLEDB", cmd(2), "", VDMMain.DecodeItem(cmd(4), "<decode-key>"), VDMMain.DecodeItem(cmd(5), "<decode-key>"), cmd(6), "", cmd(3), False, cmd(7), cmd(1))
                                                            AppConnections.OpenConnection("Connection1")
                                                            AppConnections.SetConnection("Connection1")
                                                        Case "MS Access"
                                                            AppConnections.AddConnection("Connection1", "MS Access", cmd(2), "", VDMMain.DecodeItem(cmd(4), "<decode-key>"), VDMMain.DecodeItem(cmd(5), "<decode-key>"), cmd(6), "", cmd(3), False, cmd(7), cmd(1))
                                                            AppConnections.OpenConnection("Connection1")
                                                            AppConnections.SetConnection("Connection1")
                                                        Case "ODBC"
                                                            AppConnections.AddConnection("Connection1", "Standard ODBC", cmd(2), "", VDMMain.DecodeItem(cmd(4), "<decode-key>"), VDMMain.DecodeItem(cmd(5), "<decode-key>"), cmd(6), "", cmd(3), False, cmd(7), cmd(1))
                                                            AppConnections.OpenConnection("Connection1")
                                                            AppConnections.SetConnection("Connection1")
                                                        Case Else
                                                            AppConnections.AddConnection("Connection1", "Standard OLEDB", cmd(2), "", VDMMain.DecodeItem(cmd(4), "<decode-key>"), VDMMain.DecodeItem(cmd(5), "<decode-key>"), cmd(6), "", cmd(3), True, cmd(7), cmd(1))
                                                            AppConnections.OpenConnection("Connection1")
                                                            AppConnections.SetConnection("Connection1")
                                                    End Select
                                                Else
                                                    PopulateTVTable(VNode, cmd(0), False)
                                                    UseFavoriteTables = False

                                                    AppConnections.SetConnection(conx)
                                                    SetConnectionStatusAndInfo(conx)
                                                End If
                                            End If

                                        Catch ex As Exception
                                            ' Any failure in the "SS" branch, including too few
                                            ' "/" fields, is logged with code 105 against the
                                            ' connection that is selected at that moment.
                                            WriteLog(ProcessID, "", "Error reading command line arguments " & ex.Message, False, "ProcessCommandLines", "Error", 105, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                                        End Try
                                End Select
                            ElseIf VDMSettings.DefaultConnection = conx And AppConnections.OpenedByOpenConnection = False Then
                                Try
                                    PopulateTVTable(VNode, conx, False)
                                    UseFavoriteTables = False
                                Catch ex As Exception

                                End Try
                                AppConnections.SetConnection(conx)
                                SetConnectionStatusAndInfo(conx)
                            End If
                        End If

                        .EndUpdate()
                    End With

                    ' Every profile that is shown gets a root in both advanced-query trees,
                    ' whether or not its tables were loaded above.
                    With VDMMain.tvAdvQueryFiles
                        .BeginUpdate()
                        Dim VNode As DevExpress.XtraTreeList.Nodes.TreeListNode = VDMMain.tvAdvQueryFiles.AppendNode(New Object() {conx}, mnode)

                        VNode.ImageIndex = SetRootNodeImage("Connections")
                        VNode.SelectImageIndex = SetRootNodeImage("Connections")

                        .EndUpdate()
                    End With

                    With VDMMain.tvAdvQueryFields
                        .BeginUpdate()
                        Dim VNode As DevExpress.XtraTreeList.Nodes.TreeListNode = VDMMain.tvAdvQueryFields.AppendNode(New Object() {conx}, mnode)
                        VNode.ImageIndex = SetRootNodeImage("Connections")
                        VNode.SelectImageIndex = SetRootNodeImage("Connections")

                        .EndUpdate()
                    End With
            End Select

        Next

        ' When there is neither a default profile nor a SQL database, "Database Files" becomes
        ' current unless the licence is view-only or "AS" was given extra arguments. QuickLogon is
        ' set in all of these cases.
        If VDMSettings.DefaultConnection = "" And VDMSettings.SQLDatabase = "" Then
            If VDMSettings.VDMLicense.ViewOnly = False Then
                If FromComponents Then
                    AppConnections.SetConnection("Database Files")
                End If
            End If
            QuickLogon = True
        End If
    End Sub
    ''' <summary>
    ''' Shows a connection's favourite tables in tvFiles, either as the whole tree (Node is Nothing)
    ''' or under Node after clearing its children. If no favourite ends up in the tree, it falls
    ''' back to VDMMain.ShowAllTables.
    ''' </summary>
    Public Sub ShowFavorites(Name As String, Node As DevExpress.XtraTreeList.Nodes.TreeListNode)
        If Node Is Nothing Then
            VDMMain.tvFiles.Nodes.Clear()
        Else
            If Node.Nodes IsNot Nothing Then
                Node.Nodes.Clear()
            End If
        End If

        Dim FavoriteTables As ArrayList

        FavoriteTables = GetFavorites(Name)

        Dim loadedSchema As Boolean = False

        If FavoriteTables.Count > 0 Then
            For Each fav In FavoriteTables
                With VDMMain.tvFiles
                    .BeginUpdate()

                    ' For connections that prefix schemas, each favourite is split on "." and
                    ' grouped under a schema node. That node is reused if CheckSchemaAdded finds
                    ' it, and created otherwise. For example, "dbo.Orders" adds "Orders" under
                    ' "dbo". With "a.b.c" only "b" is shown, and a name with no dot is skipped.
                    If AppConnections.PrefixSchema(Name) Then
                        Dim schemparts() As String = fav.Split(".")
                        If schemparts.Count > 1 Then
                            Dim schem As String = schemparts(0)

                            Dim SchemaNode As DevExpress.XtraTreeList.Nodes.TreeListNode
                            If CheckSchemaAdded(VDMMain.tvFiles, schem, Name) Then
                                SchemaNode = ReturnSchemaNode(VDMMain.tvFiles, schem, Name)
                            Else
                                ' A new schema node is attached to Node, so in whole-tree mode,
                                ' where Node is Nothing, it becomes a top-level node.
                                SchemaNode = AppendNode(schem, "TVFiles", "Schema", Node)
                            End If

                            Dim VNode As DevExpress.XtraTreeList.Nodes.TreeListNode = VDMMain.tvFiles.AppendNode(New Object() {schemparts(1)}, SchemaNode)

                            VNode.ImageIndex = SetRootNodeImage("Tables")
                            VNode.SelectImageIndex = SetRootNodeImage("Tables")
                            loadedSchema = True
                        End If
                    Else
                        Dim VNode As DevExpress.XtraTreeList.Nodes.TreeListNode = VDMMain.tvFiles.AppendNode(New Object() {fav}, Node)

                        VNode.ImageIndex = SetRootNodeImage("Tables")
                        VNode.SelectImageIndex = SetRootNodeImage("Tables")
                        loadedSchema = True
                    End If
                    .EndUpdate()
                End With
            Next
            ' This flag stays False only when the schema-prefix path skipped every favourite, and
            ' then all tables are shown instead.
            If loadedSchema = False Then
                VDMMain.ShowAllTables()
            End If

        Else
            ' An empty favourites list also falls back to showing all tables.
            VDMMain.ShowAllTables()
        End If
    End Sub
    ''' <summary>
    ''' Overload that forwards the connection and node to LoadExpressions.
    ''' </summary>
    Public Sub ReloadExpressions(Connection As ConnectionSchema, Node As DevExpress.XtraTreeList.Nodes.TreeListNode)
        LoadExpressions(Connection, Node)
    End Sub
    ''' <summary>
    ''' Overload that forwards only the node, for callers that have no connection to pass.
    ''' </summary>
    Public Sub ReloadExpressions(Node As DevExpress.XtraTreeList.Nodes.TreeListNode)
        LoadExpressions(Node)
    End Sub
End Module
