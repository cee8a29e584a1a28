' Builds the connection trees on the main form and fills them with tables and favorites for a
' chosen connection. PopulateTVConnections adds a "Database Files" root to tvFiles,
' tvAdvQueryFiles and tvAdvQueryFields, then one root per connection profile. It uses the default
' connection and the command-line arguments to decide which connection to expand through
' PopulateTVTable and make current through AppConnections. ShowFavorites rebuilds a branch from a
' saved favorites list and falls back to ShowAllTables. Option Compare Text makes every = string
' comparison here case-insensitive, so profile names, the default connection and argument tokens
' match regardless of case.
Option Compare Text

Partial Module PopulateTables

    ''' <summary>
    ''' Reloads tables for AppConnections.SelectedConnection, passing no parent node and True; what
    ''' those two values change is decided inside PopulateTVTable.
    ''' </summary>
    Public Sub PopulateTVTables()
        PopulateTVTable(Nothing, AppConnections.SelectedConnection, True)
    End Sub

    ''' <summary>
    ''' Rebuilds the connection roots. It registers the "Database Files" connection and collects the
    ''' SQL Client profiles. It then walks the profiles, opening at most the default or
    ''' command-line-selected connection in tvFiles and mirroring every profile as an empty root in
    ''' the two query trees.
    ''' </summary>
    Public Sub PopulateTVConnections()
        Dim dsProfile As ArrayList
        Dim ParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode
        Dim i As Integer

        ' Only tvFiles is cleared here. ParentNode stays Nothing throughout, so every node
        ' appended below with it is a root.
        VDMMain.tvFiles.Nodes.Clear()
        ParentNode = Nothing
        VDMMain.tvColumnDescription.Visible = False
        VDMMain.tvFiles.OptionsView.ShowColumns = True
        VDMMain.tvColumnDescription.Caption = "Description"
        VDMMain.tvColumnDescription.OptionsFilter.AllowFilter = False
        VDMMain.tvFiles.Columns(0).OptionsFilter.AllowFilter = False

        ' The full profile list. It is used for the SQL Client scan before LoadSelection can
        ' narrow it.
        dsProfile = GetConnectionProfiles()

        Dim ShowAdHoc As Boolean
        Dim ConnectionNode As DevExpress.XtraTreeList.Nodes.TreeListNode

        With VDMMain.tvFiles
            .BeginUpdate()
            ConnectionNode = VDMMain.tvFiles.AppendNode(New Object() {"Database Files"}, ParentNode)
            ConnectionNode.ImageIndex = 42
            ConnectionNode.SelectImageIndex = 42
            ' The "@VDMEX" child is added only under the tvFiles root, not under the query-tree
            ' roots.
            VDMMain.tvFiles.AppendNode(New Object() {"@VDMEX"}, ConnectionNode)
            .EndUpdate()
        End With

        With VDMMain.tvAdvQueryFiles
            .BeginUpdate()
            ConnectionNode = VDMMain.tvAdvQueryFiles.AppendNode(New Object() {"Database Files"}, ParentNode)
            ConnectionNode.ImageIndex = 42
            ConnectionNode.SelectImageIndex = 42
            .EndUpdate()
        End With

        With VDMMain.tvAdvQueryFields
            .BeginUpdate()
            ConnectionNode = VDMMain.tvAdvQueryFields.AppendNode(New Object() {"Database Files"}, ParentNode)
            ConnectionNode.ImageIndex = 42
            ConnectionNode.SelectImageIndex = 42
            .EndUpdate()
        End With

        VDMMain.UpdateTVDatabaseFiles()

        ' The "Database Files" connection is registered only for licenses that are not view-only
        ' and when no SQL database is configured.
        If VDMSettings.VDMLicense.ViewOnly = False Then
            If VDMSettings.SQLDatabase = "" Then
                If CommandLineArgs.Count > 0 Then
                    ' OrElse ensures CommandLineArgs(1) is read only when a second argument
                    ' exists. With "AS" as the second argument, no "Database Files" connection is
                    ' registered here.
                    If CommandLineArgs.Count < 2 OrElse CommandLineArgs(1).ToUpper <> "AS" Then
                        Dim Connection As New ConnectionSchema
                        Connection.ConnectionName = "Database Files"
                        AppConnections.AddConnection(Connection)
                        AppConnections.SetConnection("Database Files")
                    End If
                Else
                    Dim Connection As New ConnectionSchema
                    Connection.ConnectionName = "Database Files"
                    AppConnections.AddConnection(Connection)
                    AppConnections.SetConnection("Database Files")
                End If
            End If
        End If

        ShowAdHoc = True

        AvailableSQLConnections = New List(Of String)

        ' Each profile is opened to read its type. A profile that throws is skipped silently, so
        ' AvailableSQLConnections lists only profiles that opened and report "SQL Client".
        For i = 0 To dsProfile.Count - 1
            Try
                If AppConnections.OpenProfileCon(dsProfile(i)).Type = "SQL Client" Then
                    AvailableSQLConnections.Add(dsProfile(i))
                End If
            Catch ex As Exception
            End Try
        Next

        ' When a load selection exists, only those connections get tree roots below.
        ' AvailableSQLConnections still reflects every profile.
        If AppConnections.LoadSelection = True Then
            dsProfile = New ArrayList
            For i = 0 To AppConnections.LoadSelected.Count - 1
                dsProfile.Add(AppConnections.LoadSelected(i))
            Next
        End If

        For Each ConnectionName As Object In dsProfile
            ' The snapshots profile never gets a root, whatever its case.
            If ConnectionName.ToString.ToUpper = "SNAPSHOTS" Then Continue For

            Dim X As String()

            With VDMMain.tvFiles
                .BeginUpdate()
                ConnectionNode = VDMMain.tvFiles.AppendNode(New Object() {ConnectionName}, ParentNode)
                ConnectionNode.ImageIndex = SetRootNodeImage("Connections")
                ConnectionNode.SelectImageIndex = SetRootNodeImage("Connections")

                ' The default connection is expanded automatically only when the program started
                ' without arguments and the connection was not already opened through the Open
                ' Connection wizard.
                If VDMSettings.DefaultConnection = ConnectionName And CommandLineArgs.Count = 0 And AppConnections.OpenedByOpenConnection = False Then
                    ' UseFavoriteTables is cleared only if the tables load. The connection is
                    ' still made current and its status shown even when PopulateTVTable throws.
                    Try
                        PopulateTVTable(ConnectionNode, ConnectionName, False)
                        UseFavoriteTables = False
                    Catch ex As Exception
                    End Try
                    'Don't Open the connection if opened by Open Connection Wizard
                    AppConnections.SetConnection(ConnectionName)
                    SetConnectionStatusAndInfo(ConnectionName)
                End If

                If CommandLineArgs.Count > 0 Then
                    ' The first argument is split on "/". X(0) must equal a profile name for that
                    ' profile to be acted on; for example "Sales" alone gives X = {"Sales"}.
                    X = Split(CommandLineArgs(0), "/")
                    ' MultipleDatabase is set for any matching profile, even when the second
                    ' argument is missing or unrecognised, in which case nothing else happens for
                    ' it.
                    If CommandLineArgs.Count > 0 And ConnectionName = X(0) Then
                        VDMSettings.MultipleDatabase = True
                        ' With a single argument the mode is "", which matches no Case.
                        Select Case If(CommandLineArgs.Count > 1, CommandLineArgs(1).ToUpper, "")
                            ' MS, RV and NL take identical steps: load the tables under this node,
                            ' then make the connection current. Any failure is swallowed.
                            Case "MS"
                                Try
                                    PopulateTVTable(ConnectionNode, X(0), False)
                                    UseFavoriteTables = False
                                    AppConnections.SetConnection(ConnectionName)
                                    SetConnectionStatusAndInfo(ConnectionName)
                                Catch ex As Exception
                                End Try
                            Case "RV"
                                Try
                                    PopulateTVTable(ConnectionNode, X(0), False)
                                    UseFavoriteTables = False
                                    AppConnections.SetConnection(ConnectionName)
                                    SetConnectionStatusAndInfo(ConnectionName)
                                Catch ex As Exception
                                End Try
                            Case "NL"
                                Try
                                    PopulateTVTable(ConnectionNode, X(0), False)
                                    UseFavoriteTables = False
                                    AppConnections.SetConnection(ConnectionName)
                                    SetConnectionStatusAndInfo(ConnectionName)
                                Catch ex As Exception
                                End Try
                            Case "AS"
                                Try
                                    ' AS with more than three arguments loads nothing and
                                    ' suppresses the final switch to "Database Files".
                                    If CommandLineArgs.Count > 3 Then
                                        ShowAdHoc = False
                                    Else
                                        PopulateTVTable(ConnectionNode, X(0), False)
                                        UseFavoriteTables = False
                                        AppConnections.SetConnection(ConnectionName)
                                        SetConnectionStatusAndInfo(ConnectionName)
                                    End If
                                Catch ex As Exception
                                End Try
                            Case "SS"
                                Try
                                    If X.Count > 0 Then
                                        ' X(0) already equals ConnectionName here, so the provider
                                        ' branch runs only when the profile itself is named one of
                                        ' these keywords. Otherwise SS loads the profile like MS.
                                        If X(0) = "MSSQL" Or X(0) = "Cache" Or X(0) = "OLEDB" Or X(0) = "MS Access" Or X(0) = "ODBC" Then
                                            Select Case X(0)
                                                Case "MSSQL"
                                                    ' SS expects at least eight "/" fields. For
                                                    ' "MSSQL/a/b/c/d/e/f/g", X(1)="a" goes last, X(4)
                                                    ' and X(5) are decoded, and X(7) goes second to
                                                    ' last. Fewer fields throw IndexOutOfRangeException,
                                                    ' which is caught and logged below.
                                                    AppConnections.AddConnection("Connection1", "SQL Client", X(2), X(3), VDMMain.DecodeItem(X(4), "DECODE-KEY-PLACEHOLDER"), VDMMain.DecodeItem(X(5), "DECODE-KEY-PLACEHOLDER"), X(6), "", "", False, X(7), X(1))
                                                    AppConnections.OpenConnection("Connection1")
                                                    AppConnections.SetConnection("Connection1")
                                                Case "Cache"
                                                    AppConnections.AddConnection("Connection1", "InterSystems Caché", X(2), X(3), VDMMain.DecodeItem(X(4), "DECODE-KEY-PLACEHOLDER"), VDMMain.DecodeItem(X(5), "DECODE-KEY-PLACEHOLDER"), X(6), "", "", False, X(7), X(1))
                                                    AppConnections.OpenConnection("Connection1")
                                                    AppConnections.SetConnection("Connection1")
                                                Case "OLEDB"
                                                    ' OLEDB, MS Access and ODBC pass an empty fourth
                                                    ' argument and move X(3) to the ninth position,
                                                    ' unlike MSSQL and Cache.
                                                    AppConnections.AddConnection("Connection1", "Standard OLEDB", X(2), "", VDMMain.DecodeItem(X(4), "DECODE-KEY-PLACEHOLDER"), VDMMain.DecodeItem(X(5), "DECODE-KEY-PLACEHOLDER"), X(6), "", X(3), False, X(7), X(1))
                                                    AppConnections.OpenConnection("Connection1")
                                                    AppConnections.SetConnection("Connection1")
                                                Case "MS Access"
                                                    AppConnections.AddConnection("Connection1", "MS Access", X(2), "", VDMMain.DecodeItem(X(4), "DECODE-KEY-PLACEHOLDER"), VDMMain.DecodeItem(X(5), "DECODE-KEY-PLACEHOLDER"), X(6), "", X(3), False, X(7), X(1))
                                                    AppConnections.OpenConnection("Connection1")
                                                    AppConnections.SetConnection("Connection1")
                                                Case "ODBC"
                                                    AppConnections.AddConnection("Connection1", "Standard ODBC", X(2), "", VDMMain.DecodeItem(X(4), "DECODE-KEY-PLACEHOLDER"), VDMMain.DecodeItem(X(5), "DECODE-KEY-PLACEHOLDER"), X(6), "", X(3), False, X(7), X(1))
                                                    AppConnections.OpenConnection("Connection1")
                                                    AppConnections.SetConnection("Connection1")
                                                Case Else
                                                    AppConnections.AddConnection("Connection1", "Standard OLEDB", X(2), "", VDMMain.DecodeItem(X(4), "DECODE-KEY-PLACEHOLDER"), VDMMain.DecodeItem(X(5), "DECODE-KEY-PLACEHOLDER"), X(6), "", X(3), True, X(7), X(1))
                                                    AppConnections.OpenConnection("Connection1")
                                                    AppConnections.SetConnection("Connection1")
                                            End Select
                                        Else
                                            PopulateTVTable(ConnectionNode, X(0), False)
                                            UseFavoriteTables = False
                                            AppConnections.SetConnection(ConnectionName)
                                            SetConnectionStatusAndInfo(ConnectionName)
                                        End If
                                    End If
                                Catch ex As Exception
                                    ' SS is the only mode whose failures are logged; the other
                                    ' modes discard their exceptions.
                                    WriteLog(ProcessID, "", "Error reading command line arguments " & ex.Message, False, "ProcessCommandLines", "Error", 105, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                                End Try
                        End Select
                    ElseIf VDMSettings.DefaultConnection = ConnectionName And AppConnections.OpenedByOpenConnection = False Then
                        Try
                            PopulateTVTable(ConnectionNode, ConnectionName, False)
                            UseFavoriteTables = False
                        Catch ex As Exception
                        End Try
                        'Don't Open the connection if opened by Open Connection Wizard
                        AppConnections.SetConnection(ConnectionName)
                        SetConnectionStatusAndInfo(ConnectionName)
                    End If
                End If
                .EndUpdate()
            End With

            'Add the connection to the Adhoc Queries Tree view

            With VDMMain.tvAdvQueryFiles
                .BeginUpdate()
                ' Every listed profile also gets a root in both query trees, with no tables loaded
                ' under it.
                ConnectionNode = VDMMain.tvAdvQueryFiles.AppendNode(New Object() {ConnectionName}, ParentNode)
                ConnectionNode.ImageIndex = SetRootNodeImage("Connections")
                ConnectionNode.SelectImageIndex = SetRootNodeImage("Connections")
                .EndUpdate()
            End With

            With VDMMain.tvAdvQueryFields
                .BeginUpdate()
                ConnectionNode = VDMMain.tvAdvQueryFields.AppendNode(New Object() {ConnectionName}, ParentNode)
                ConnectionNode.ImageIndex = SetRootNodeImage("Connections")
                ConnectionNode.SelectImageIndex = SetRootNodeImage("Connections")
                .EndUpdate()
            End With

        Next

        ' With no default connection and no SQL database, "Database Files" becomes current unless
        ' the license is view-only or AS suppressed it.
        If VDMSettings.DefaultConnection = "" AndAlso VDMSettings.SQLDatabase = "" Then
            If VDMSettings.VDMLicense.ViewOnly = False Then
                If ShowAdHoc = True Then
                    'This will open the dbf files and initialize certain things
                    AppConnections.SetConnection("Database Files")
                End If
            End If
            ' QuickLogon is set whenever both settings are empty, even if the connection switch
            ' above was skipped.
            QuickLogon = True
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds tables from the favorites saved for connection Name. It fills the whole tvFiles
    ''' tree when Node is Nothing, otherwise only the children of Node.
    ''' </summary>
    Public Sub ShowFavorites(Name As String, Node As DevExpress.XtraTreeList.Nodes.TreeListNode)
        Dim favorites As ArrayList
        Dim bFound As Boolean

        If Node Is Nothing Then
            VDMMain.tvFiles.Nodes.Clear()
        Else
            ' Without a child collection the tree is left unchanged and ShowAllTables is not
            ' called.
            If Node.Nodes Is Nothing Then Exit Sub
            Node.Nodes.Clear()
        End If

        favorites = GetFavorites(Name)
        bFound = False

        ' An empty favorites list, or one where no item was added, falls back to ShowAllTables.
        If favorites.Count > 0 Then
            For Each item In favorites
                Dim SchemaName As String

                With VDMMain.tvFiles
                    .BeginUpdate()
                    ' In schema-prefix mode, favorites are grouped under schema nodes. Otherwise
                    ' they are listed flat under Node.
                    If AppConnections.PrefixSchema(Name) = True Then
                        Dim X() As String
                        Dim SchemaNode As DevExpress.XtraTreeList.Nodes.TreeListNode

                        ' For example, "dbo.Orders" gives schema "dbo" and table "Orders". An item
                        ' with no dot is skipped in this mode, and "a.b.c" shows only "b".
                        X = item.Split(".")
                        If X.Count > 1 Then

                            SchemaName = X(0)
                            ' An existing schema node is reused, so all tables of one schema share
                            ' a single parent.
                            If CheckSchemaAdded(VDMMain.tvFiles, SchemaName, Name) = True Then
                                SchemaNode = ReturnSchemaNode(VDMMain.tvFiles, SchemaName, Name)
                            Else
                                SchemaNode = AppendNode(SchemaName, "TVFiles", "Schema", Node)
                            End If

                            Dim ChildNode As DevExpress.XtraTreeList.Nodes.TreeListNode 'TV
                            ChildNode = VDMMain.tvFiles.AppendNode(New Object() {X(1)}, SchemaNode) 'TV
                            ChildNode.ImageIndex = SetRootNodeImage("Tables") 'TV
                            ChildNode.SelectImageIndex = SetRootNodeImage("Tables") 'TV
                            bFound = True
                        End If
                    Else
                        Dim ChildNode As DevExpress.XtraTreeList.Nodes.TreeListNode 'TV
                        ' In flat mode the whole favorite string becomes the node text, dots
                        ' included.
                        ChildNode = VDMMain.tvFiles.AppendNode(New Object() {item}, Node) 'TV
                        ChildNode.ImageIndex = SetRootNodeImage("Tables") 'TV
                        ChildNode.SelectImageIndex = SetRootNodeImage("Tables") 'TV
                        bFound = True
                    End If
                    .EndUpdate()
                End With
            Next
            ' ShowAllTables replaces the favorites view only when nothing was added.
            If bFound = False Then VDMMain.ShowAllTables()
        Else
            VDMMain.ShowAllTables()
        End If
    End Sub

    ''' <summary>
    ''' Reloads expressions for the given connection into Node; all the work is done by
    ''' LoadExpressions.
    ''' </summary>
    Public Sub ReloadExpressions(Connection As ConnectionSchema, Node As DevExpress.XtraTreeList.Nodes.TreeListNode)
        LoadExpressions(Connection, Node)
    End Sub

    ''' <summary>
    ''' Reloads expressions into Node without naming a connection; the connection used is chosen by
    ''' this LoadExpressions overload.
    ''' </summary>
    Public Sub ReloadExpressions(Node As DevExpress.XtraTreeList.Nodes.TreeListNode)
        LoadExpressions(Node)
    End Sub

End Module
