' Fills the DevExpress file tree under a connection node with groups read from disk: expressions
' (.vdmex), DBF definitions (.vdmdbf), command tables (.vdmct), and for some connections a fixed
' list of master-desk field names. Each Logon routine first sets up the description column and
' lists tables and views, then calls LoadExpressions, so the file groups are appended after the
' schema nodes. The Update routines clear one existing group node and refill it from the same
' folders. Expressions and DBFs come from a folder under the formulas directory named after the
' connection, its DSN or its database, tried in that order. Option Compare Text makes every "="
' and "<>" string test here case-insensitive.
Option Compare Text
Imports System.IO
Imports System.Text.RegularExpressions
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Nodes
Partial Module PopulateTables
    ''' <summary>
    ''' Each group is wrapped in BeginUpdate/EndUpdate so the tree redraws once per group. Failures
    ''' inside a group's loop are logged and the next group is still built; failures outside those
    ''' loops fall to the outer catch.
    ''' </summary>
    Private Sub LoadExpressions(Connection As ConnectionSchema, Node As TreeListNode)
        Try
            Select Case Connection.ConnectionName
                Case ""

            End Select
            ' DID records which folder name was chosen; it is later stripped from each full path
            ' to get the display name.
            Dim DID = ""
            Dim Files() As String = Nothing
            ' The settings path is joined to the name with no separator, so it must already end
            ' with a backslash.
            If Directory.Exists(VDMSettings.DefaultFormulasDirectory & Connection.ConnectionName) Then
                Files = Directory.GetFiles(VDMSettings.DefaultFormulasDirectory & Connection.ConnectionName)
                DID = Connection.ConnectionName
            Else
                ' The DSN folder is tried only when the DSN is not empty; if it were empty, the
                ' test would be on the formulas directory itself.
                If Directory.Exists(VDMSettings.DefaultFormulasDirectory & Connection.DConnection.DSN) = True And Connection.DConnection.DSN <> "" Then
                    DID = Connection.DConnection.DSN
                    Files = Directory.GetFiles(VDMSettings.DefaultFormulasDirectory & Connection.DConnection.DSN)
                Else
                    ' If no folder matches, Files stays Nothing. The loops below then throw on
                    ' Files.Count and their catch logs the error, leaving the group node empty.
                    If Directory.Exists(VDMSettings.DefaultFormulasDirectory & Connection.DConnection.Database) Then
                        ' With an empty database name, the Exists test above checked the base
                        ' formulas directory. In that case the connection-name folder is created
                        ' instead, which gives a new, empty folder to list.
                        If Connection.DConnection.Database = "" Then
                            If Directory.Exists(VDMSettings.DefaultFormulasDirectory & Connection.ConnectionName) Then
                            Else
                                Directory.CreateDirectory(VDMSettings.DefaultFormulasDirectory & Connection.ConnectionName)
                            End If
                            Files = Directory.GetFiles(VDMSettings.DefaultFormulasDirectory & Connection.ConnectionName)
                            DID = Connection.ConnectionName
                        Else
                            Files = Directory.GetFiles(VDMSettings.DefaultFormulasDirectory & Connection.DConnection.Database)
                            DID = Connection.DConnection.Database
                        End If
                    End If
                End If
            End If
            ' The master-desk group is added when a product is selected or when the connection
            ' type is the OLE DB for ODBC provider. With that type the two "<>" tests are always
            ' true.
            If Connection.DConnection.SelectedProduct <> "" Or (Connection.DConnection.Type = "Microsoft OLE DB for ODBC" AndAlso Connection.DConnection.Type <> "InterProse ACE" AndAlso Connection.DConnection.Type <> "QuaneVo") Then
                With VDMMain.tvFiles
                    .BeginUpdate()
                    ' The child names are fixed in code, not read from the connection, and each
                    ' gets image 1.
                    Dim ConnectorNode As TreeListNode = VDMMain.tvFiles.AppendNode(New Object() {"VDMMASTERDESK"}, Node)
                    Dim Ar As New ArrayList From {
                        "Account_ID",
                        "Collector_Action",
                        "Dialer_Attempts_With_No_Contact_Count",
                        "Dialer_First_Worked_Date",
                        "Followup_Priority",
                        "Last_Action_Date",
                        "LST_WORK",
                        "Next_Removal_Evaluation_Date",
                        "Next_Work_Date",
                        "Next_Work_Time",
                        "Promised_Payment_Amount",
                        "Promised_Payment_Date",
                        "Put_In_Tickler_Date",
                        "Regular_Desk_ID",
                        "Stop_AFM_Evaluation_Flag",
                        "Support_Desk_ID",
                        "Wip_Qualify_Flag",
                        "Wip_Reason_ID",
                        "Wip_Sort_Key",
                        "Worked_Flag"
                    }
                    ' Append errors are logged at Error level. EndUpdate sits outside this Try, so
                    ' it still runs.
                    Try
                        For c = 0 To Ar.Count - 1
                            Dim pn = VDMMain.tvFiles.AppendNode(New Object() {Ar(c)}, ConnectorNode)
                            pn.SelectImageIndex = 1
                            pn.ImageIndex = 1
                        Next
                    Catch ex As Exception
                        WriteLog(ProcessID, RunInfo.View.ViewName, "Error loading VDMMasterdesk fields. " & ex.Message, False, "", "Error", 3276, AppConnections.ReturnConnection(Connection.ConnectionName), Nothing)
                    End Try
                    .EndUpdate()
                End With
            End If

            With VDMMain.tvFiles
                .BeginUpdate()
                ' The @VDMEX group always gets image 43, even when no .vdmex file exists.
                Dim ConnectorNode As TreeListNode = VDMMain.tvFiles.AppendNode(New Object() {"@VDMEX"}, Node)
                ConnectorNode.ImageIndex = 43
                ConnectorNode.SelectImageIndex = 43
                Try
                    For c = 0 To Files.Count - 1
                        If Files(c).ToUpper.EndsWith(".VDMEX") Then
                            Dim FN As String = ""
                            Try
                                ' Only the first line of the file is read. Its "!!"-separated
                                ' field 4 is the datatype that picks the icon. An empty file or
                                ' one with fewer than five fields throws here, before FN is set,
                                ' so the log shows empty quotes and only that file is skipped.
                                Dim s = Split(IO.File.ReadAllLines(Files(c))(0), "!!")
                                ' The display name is the path minus the "<formulas dir><DID>\"
                                ' prefix, minus the 6-character ".vdmex" suffix. For example,
                                ' "...\Sales\Total.vdmex" becomes "Total.vdmex" and then "Total".
                                FN = Files(c).Replace(VDMSettings.DefaultFormulasDirectory & DID & "\", "")
                                FN = FN.Substring(0, FN.Length - 6)
                                Dim t = FN
                                Dim pn = VDMMain.tvFiles.AppendNode(New Object() {FN}, ConnectorNode)

                                pn.SelectImageIndex = ReturnImageFromDatatype(s(4))
                                pn.ImageIndex = ReturnImageFromDatatype(s(4))
                            Catch ex As Exception
                                WriteLog(ProcessID, RunInfo.View.ViewName, "Could not read expression: " & Chr(34) & FN & Chr(34) & ". " & ex.Message, False, "", "Info", 3277, AppConnections.ReturnConnection(Connection.ConnectionName), Nothing)
                            End Try
                        End If
                    Next
                Catch ex As Exception
                    WriteLog(ProcessID, RunInfo.View.ViewName, "Could not read Expressions. " & ex.Message, False, "", "Info", 3278, AppConnections.ReturnConnection(Connection.ConnectionName), Nothing)
                End Try
                .EndUpdate()

            End With
            With VDMMain.tvFiles
                .BeginUpdate()
                ' DBF entries are found the same way, but every one uses the fixed icon 4.
                Dim ConnectorNode As TreeListNode = VDMMain.tvFiles.AppendNode(New Object() {"@DBF"}, Node)
                ConnectorNode.ImageIndex = 43
                ConnectorNode.SelectImageIndex = 43
                Try
                    For c = 0 To Files.Count - 1
                        If Files(c).ToUpper.EndsWith(".VDMDBF") Then
                            Dim FN As String = ""
                            Try
                                ' The first line is split but its fields are unused. Reading it
                                ' still means an empty .vdmdbf file throws and is left out of the
                                ' list.
                                Dim s = Split(IO.File.ReadAllLines(Files(c))(0), "!!")
                                FN = Files(c).Replace(VDMSettings.DefaultFormulasDirectory & DID & "\", "")
                                ' Strips the 7-character ".vdmdbf" suffix, so "Cust.vdmdbf"
                                ' becomes "Cust".
                                FN = FN.Substring(0, FN.Length - 7)
                                Dim t = FN

                                Dim pn = VDMMain.tvFiles.AppendNode(New Object() {t}, ConnectorNode)
                                pn.SelectImageIndex = 4
                                pn.ImageIndex = 4
                            Catch ex As Exception
                                WriteLog(ProcessID, RunInfo.View.ViewName, "Could not read expression: " & Chr(34) & FN & Chr(34) & ". " & ex.Message, False, "", "Info", 3277, AppConnections.ReturnConnection(Connection.ConnectionName), Nothing)
                            End Try
                        End If
                    Next
                Catch ex As Exception
                    WriteLog(ProcessID, RunInfo.View.ViewName, "Could not read DBFs. " & ex.Message, False, "", "Info", 3278, AppConnections.ReturnConnection(Connection.ConnectionName), Nothing)
                End Try
                .EndUpdate()

            End With
            With VDMMain.tvFiles
                .BeginUpdate()
                Try


                    Dim ConnectorNode As TreeListNode = VDMMain.tvFiles.AppendNode(New Object() {"@CommandTables"}, Node)
                    ConnectorNode.ImageIndex = 45
                    ConnectorNode.SelectImageIndex = 45

                    ' Files is reused here, so this must come after the expression and DBF loops.
                    ' If the command-table folder is missing, GetFiles throws, the empty catch
                    ' swallows it, and the group stays empty.
                    Files = Directory.GetFiles(VDMSettings.CommandTablesDirectory & "Command Tables\" & Connection.ConnectionName, "*.vdmct")
                    For c = 0 To Files.Count - 1
                        ' Only names made up entirely of letters, digits and underscores are
                        ' listed. A file named "my-table.vdmct" is skipped.
                        Dim r As New Regex("^[a-zA-Z0-9_]*$")
                        If r.IsMatch(Path.GetFileNameWithoutExtension(Files(c))) Then
                            Dim lines = File.ReadAllLines(VDMSettings.CommandTablesDirectory & "Command Tables\" & Connection.ConnectionName & "\" & Path.GetFileNameWithoutExtension(Files(c)) & ".vdmct")
                            Dim ct As String = ""

                            ' Each line is split on "!!". When field 1 is "Description" (compared
                            ' without case), field 2 is the text for the second column. If several
                            ' lines match, the last one wins. A line with fewer than three fields
                            ' is skipped.
                            For cL = 0 To lines.Count - 1
                                Dim CL2 = Split(lines(cL), "!!")
                                If CL2.Length > 2 AndAlso CL2(1) = "Description" Then
                                    ct = CL2(2)
                                End If
                            Next

                            ' For Snowflake connections the name is shown in double quotes, as a
                            ' quoted identifier. UpdateCommandTables appends names without quotes
                            ' for every type.
                            If Connection.DConnection.ReturnType = "Snowflake" Then
                                VDMMain.tvFiles.AppendNode(New Object() {Chr(34) & Path.GetFileNameWithoutExtension(Files(c)) & Chr(34), ct}, ConnectorNode)
                            Else
                                VDMMain.tvFiles.AppendNode(New Object() {Path.GetFileNameWithoutExtension(Files(c)), ct}, ConnectorNode)
                            End If
                        End If

                    Next
                Catch ex As Exception

                End Try
                .EndUpdate()

            End With

        Catch ex As Exception
            ' Logs with the connection found by name. Any group not yet built when the error
            ' happens is not added.
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error reading formulas. " & ex.Message, False, "", "Error", 3279, AppConnections.ReturnConnection(Connection.ConnectionName), Nothing)
        End Try
    End Sub
    Private Sub LoadExpressions(Node As TreeListNode)
        Try
            Dim DID = ""
            Dim Files() As String = Nothing
            ' With no "Database Files" folder, Files stays Nothing; the loop's catch logs the
            ' error, and the database check below still runs.
            If Directory.Exists(VDMSettings.DefaultFormulasDirectory & "Database Files") Then
                Files = Directory.GetFiles(VDMSettings.DefaultFormulasDirectory & "Database Files")
                DID = "Database Files"
            End If

            With VDMMain.tvFiles
                .BeginUpdate()
                Dim ConnectorNode As TreeListNode = VDMMain.tvFiles.AppendNode(New Object() {"@VDMEX"}, Node)
                ConnectorNode.ImageIndex = 43
                ConnectorNode.SelectImageIndex = 43
                Try
                    For c = 0 To Files.Count - 1
                        If Files(c).ToUpper.EndsWith(".VDMEX") Then
                            Dim FN As String = ""
                            Try
                                Dim s = Split(IO.File.ReadAllLines(Files(c))(0), "!!")
                                FN = Files(c).Replace(VDMSettings.DefaultFormulasDirectory & DID & "\", "")
                                FN = FN.Substring(0, FN.Length - 6)
                                Dim t = FN
                                Dim pn = VDMMain.tvFiles.AppendNode(New Object() {FN}, ConnectorNode)

                                pn.SelectImageIndex = ReturnImageFromDatatype(s(4))
                                pn.ImageIndex = ReturnImageFromDatatype(s(4))
                            Catch ex As Exception
                                WriteLog(ProcessID, RunInfo.View.ViewName, "Could not read Expression: " & Chr(34) & FN & Chr(34) & ". " & ex.Message, False, "", "Info", 3277, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                            End Try
                        End If
                    Next
                Catch ex As Exception
                    WriteLog(ProcessID, RunInfo.View.ViewName, "Could not read Expressions. " & ex.Message, False, "", "Info", 3278, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                End Try
                .EndUpdate()

            End With
            ' The check runs only when a SQL database is configured. Without one, the method ends
            ' after the expression group.
            If VDMSettings.SQLDatabase <> "" Then
                AppConnections.SetMDSConnection()
                ' Open sits outside the Try, so an open failure skips Close and is logged by the
                ' outer catch.
                AppConnections.MDSConnection.Open()
                Try
                    If CheckIfMDSDBFileExists(AppConnections.MDSConnection) = False Then
                        CreateDBFilesDB(AppConnections.MDSConnection)
                    End If
                Finally
                    ' Finally closes the shared connection even when the existence check or the
                    ' create throws.
                    AppConnections.MDSConnection.Close()
                End Try
            End If

        Catch ex As Exception
            ' Uses log code 13279, unlike the 3279 of the connection overload.
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error reading formulas. " & ex.Message, False, "", "Error", 13279, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Refreshes an existing command-table group in place. Clearing first keeps repeated calls from
    ''' duplicating entries. The Description lookup matches LoadExpressions, but names are never
    ''' quoted, and every error is swallowed without logging.
    ''' </summary>
    Public Sub UpdateCommandTables(Connection As ConnectionSchema, Node As TreeListNode)
        Try
            Dim Files() As String = Nothing
            With VDMMain.tvFiles
                .BeginUpdate()
                Try
                    Node.Nodes.Clear()


                    ' If the folder is missing, GetFiles throws after the Clear, so the node is
                    ' left empty.
                    Files = Directory.GetFiles(VDMSettings.CommandTablesDirectory & "Command Tables\" & Connection.ConnectionName, "*.vdmct")
                    For c = 0 To Files.Count - 1
                        Dim r As New Regex("^[a-zA-Z0-9_]*$")
                        If r.IsMatch(Path.GetFileNameWithoutExtension(Files(c))) Then
                            Dim lines = File.ReadAllLines(VDMSettings.CommandTablesDirectory & "Command Tables\" & Connection.ConnectionName & "\" & Path.GetFileNameWithoutExtension(Files(c)) & ".vdmct")
                            Dim ct As String = ""

                            For cL = 0 To lines.Count - 1
                                Dim CL2 = Split(lines(cL), "!!")
                                If CL2.Length > 2 AndAlso CL2(1) = "Description" Then
                                    ct = CL2(2)
                                End If
                            Next

                            ' Two cell values fill the name column and the description column; ct
                            ' stays empty when no Description line was found.
                            VDMMain.tvFiles.AppendNode(New Object() {Path.GetFileNameWithoutExtension(Files(c)), ct}, Node)
                        End If

                        If Path.GetFileNameWithoutExtension(Files(c)).Contains("-") Then
                        End If

                    Next
                Catch ex As Exception

                End Try
                .EndUpdate()

            End With
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Refreshes an existing expression group in place, using the same folder order as
    ''' LoadExpressions.
    ''' </summary>
    Public Sub UpdateLoadExpressions(Connection As ConnectionSchema, Node As TreeListNode)
        Try
            Dim DID = ""
            Dim Files() As String = Nothing
            If Directory.Exists(VDMSettings.DefaultFormulasDirectory & Connection.ConnectionName) Then
                Files = Directory.GetFiles(VDMSettings.DefaultFormulasDirectory & Connection.ConnectionName)
                DID = Connection.ConnectionName
            Else
                If Directory.Exists(VDMSettings.DefaultFormulasDirectory & Connection.DConnection.DSN) = True And Connection.DConnection.DSN <> "" Then
                    DID = Connection.DConnection.DSN
                    Files = Directory.GetFiles(VDMSettings.DefaultFormulasDirectory & Connection.DConnection.DSN)
                Else
                    ' Unlike LoadExpressions, an empty database name is not redirected to a new
                    ' connection-name folder. The Exists test then runs on the base formulas
                    ' directory itself.
                    If Directory.Exists(VDMSettings.DefaultFormulasDirectory & Connection.DConnection.Database) Then
                        Files = Directory.GetFiles(VDMSettings.DefaultFormulasDirectory & Connection.DConnection.Database)
                        DID = Connection.DConnection.Database
                    End If
                End If
            End If
            With VDMMain.tvFiles
                .BeginUpdate()
                Try
                    ' Children are cleared before the file list is checked. If no folder matched,
                    ' the node ends up empty and code 19544 is logged.
                    Node.Nodes.Clear()
                    For c = 0 To Files.Count - 1
                        If Files(c).ToUpper.EndsWith(".VDMEX") Then
                            Dim FN As String = ""
                            Try
                                Dim s = Split(IO.File.ReadAllLines(Files(c))(0), "!!")
                                FN = Files(c).Replace(VDMSettings.DefaultFormulasDirectory & DID & "\", "")
                                FN = FN.Substring(0, FN.Length - 6)
                                Dim t = FN
                                Dim pn = VDMMain.tvFiles.AppendNode(New Object() {FN}, Node)
                                pn.SelectImageIndex = ReturnImageFromDatatype(s(4))
                                pn.ImageIndex = ReturnImageFromDatatype(s(4))

                            Catch ex As Exception
                                WriteLog(ProcessID, RunInfo.View.ViewName, "Could not read Expression: " & Chr(34) & FN & Chr(34) & ". " & ex.Message, False, "", "Info", 19543, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                            End Try
                        End If
                    Next
                Catch ex As Exception
                    WriteLog(ProcessID, RunInfo.View.ViewName, "Could not read Expressions. " & ex.Message, False, "", "Info", 19544, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                End Try
                .EndUpdate()

            End With

        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error reading formulas. " & ex.Message, False, "", "Error", 19545, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Refreshes an existing DBF group in place. It uses the same folder order and clear-then-fill
    ''' steps as UpdateLoadExpressions, but filters on .vdmdbf and gives every entry icon 4.
    ''' </summary>
    Public Sub UpdateDBFs(Connection As ConnectionSchema, Node As TreeListNode)
        Try
            Dim DID = ""
            Dim Files() As String = Nothing
            If Directory.Exists(VDMSettings.DefaultFormulasDirectory & Connection.ConnectionName) Then
                Files = Directory.GetFiles(VDMSettings.DefaultFormulasDirectory & Connection.ConnectionName)
                DID = Connection.ConnectionName
            Else
                If Directory.Exists(VDMSettings.DefaultFormulasDirectory & Connection.DConnection.DSN) = True And Connection.DConnection.DSN <> "" Then
                    DID = Connection.DConnection.DSN
                    Files = Directory.GetFiles(VDMSettings.DefaultFormulasDirectory & Connection.DConnection.DSN)
                Else
                    If Directory.Exists(VDMSettings.DefaultFormulasDirectory & Connection.DConnection.Database) Then
                        Files = Directory.GetFiles(VDMSettings.DefaultFormulasDirectory & Connection.DConnection.Database)
                        DID = Connection.DConnection.Database
                    End If
                End If
            End If
            With VDMMain.tvFiles
                .BeginUpdate()
                Try
                    Node.Nodes.Clear()
                    For c = 0 To Files.Count - 1
                        If Files(c).ToUpper.EndsWith(".VDMDBF") Then
                            Dim FN As String = ""
                            Try
                                Dim s = Split(IO.File.ReadAllLines(Files(c))(0), "!!")
                                FN = Files(c).Replace(VDMSettings.DefaultFormulasDirectory & DID & "\", "")
                                ' The 7 characters removed are the ".vdmdbf" suffix matched above.
                                FN = FN.Substring(0, FN.Length - 7)
                                Dim t = FN
                                Dim pn = VDMMain.tvFiles.AppendNode(New Object() {t}, Node)
                                pn.SelectImageIndex = 4
                                pn.ImageIndex = 4

                            Catch ex As Exception
                                WriteLog(ProcessID, RunInfo.View.ViewName, "Could not read DBF: " & Chr(34) & FN & Chr(34) & ". " & ex.Message, False, "", "Info", 19543, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                            End Try
                        End If
                    Next
                Catch ex As Exception
                    WriteLog(ProcessID, RunInfo.View.ViewName, "Could not read DBF. " & ex.Message, False, "", "Info", 19544, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                End Try
                .EndUpdate()
            End With
        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error reading DBF. " & ex.Message, False, "", "Error", 19545, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Runs OpenConnection on a thread-pool thread and returns its Boolean result as a task. A
    ''' caller can await it without blocking the UI thread.
    ''' </summary>
    Private Function OpenCon(Name As String) As Task(Of Boolean)
        Return Task.Run(Function() AppConnections.OpenConnection(Name))
    End Function
    ''' <summary>
    ''' The description column is captioned "ID". Only tables are listed, not views, and the
    ''' expression groups follow.
    ''' </summary>
    Private Sub DatasentLogon(Con As ConnectionSchema, ParentNode As TreeListNode)

        VDMMain.tvColumnDescription.Caption = "ID"

        VDMMain.tvColumnDescription.Visible = True
        VDMMain.tvFiles.OptionsView.ShowColumns = True
        ' Tables are appended first, so they sit above the file groups under ParentNode.
        PopulateDatasentTables(Con.SchemaTablesFiltered, Con, "Tables", ParentNode)
        LoadExpressions(Con, ParentNode)
    End Sub
    ''' <summary>
    ''' CacheIsFACS chooses which descriptions are loaded and how the description column is
    ''' captioned. Both happen before the tables are listed.
    ''' </summary>
    Private Sub CacheLogon(Con As ConnectionSchema, ParentNode As TreeListNode)
        Select Case CacheIsFACS(Con)
            Case True

                GetFACSDescriptions(Con)
                VDMMain.tvColumnDescription.Caption = "FACS Field"
            Case Else
                GetArtivaDescriptions(Con)
                VDMMain.tvColumnDescription.Caption = "Description"
        End Select

        ' The description column is shown for both cache variants.
        VDMMain.tvColumnDescription.Visible = True
        VDMMain.tvFiles.OptionsView.ShowColumns = True
        PopulateCacheConnectionTables(Con.SchemaTablesFiltered, Con, "Tables", ParentNode)
        ' The "Views" branch is added only when the filtered views table has rows, so no empty
        ' Views node appears.
        If Con.SchemaViewsFiltered.Rows.Count > 0 Then
            PopulateCacheConnectionTables(Con.SchemaViewsFiltered, Con, "Views", ParentNode)
        End If
        LoadExpressions(Con, ParentNode)
    End Sub
    ''' <summary>
    ''' The caption is not set here, so the description column keeps whatever caption it had last.
    ''' </summary>
    Private Sub KatabatLogon(Con As ConnectionSchema, ParentNode As TreeListNode)
        VDMMain.tvColumnDescription.Visible = True
        VDMMain.tvFiles.OptionsView.ShowColumns = True
        PopulateKatabatConnectionTables(Con.SchemaTablesFiltered, Con, "Tables", ParentNode)
        If Con.SchemaViewsFiltered.Rows.Count > 0 Then
            PopulateKatabatConnectionTables(Con.SchemaViewsFiltered, Con, "Views", ParentNode)
        End If
        LoadExpressions(Con, ParentNode)
    End Sub
    ''' <summary>
    ''' The description column is hidden but headers stay on. Tables are listed, then views only
    ''' when any exist, then the file groups.
    ''' </summary>
    Private Sub MSSQLLogon(Con As ConnectionSchema, ParentNode As TreeListNode)
        VDMMain.tvColumnDescription.Visible = False
        VDMMain.tvFiles.OptionsView.ShowColumns = True
        PopulateMSSQLConnectionTables(Con.SchemaTablesFiltered, Con, "Tables", ParentNode)
        If Con.SchemaViewsFiltered.Rows.Count > 0 Then
            PopulateMSSQLConnectionTables(Con.SchemaViewsFiltered, Con, "Views", ParentNode)
        End If
        LoadExpressions(Con, ParentNode)

    End Sub
End Module
