' Builds the connection tree in VDMMain.tvFiles: PopulateTVTable opens a connection on a
' background task and picks one logon routine from the connection's flags. That routine adds the
' table and view nodes and then calls LoadExpressions, which appends category nodes for the saved
' expression (.vdmex), DBF (.vdmdbf) and command table (.vdmct) files found on disk. Each file's
' first line is split on "!!" into fields. The Update methods clear one of those category nodes
' and rebuild it after its files change. Most failures are logged through WriteLog with a numeric
' code and not rethrown, and the command table paths swallow errors silently. With Option Compare
' Text, every "=" and "<>" string test in the module ignores case.
Option Compare Text

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports DevExpress.XtraEditors
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraTreeList.Nodes.Operations
Imports DevExpress.XtraVerticalGrid

Partial Module PopulateTables


    Private Sub LoadExpressions(Connection As ConnectionSchema, Node As TreeListNode)

        Try

            'Get a list of all files in storage directory for the selected companies named after the selected connection
            Dim x As String
            Dim d As String

            x = ""

            Dim Items As String()

            Items = Nothing

            ' The formulas folder is the first existing folder among base+ConnectionName, base+DSN
            ' and base+Database. x keeps the chosen folder name so it can be stripped from each
            ' file path below. If none exists, Items stays Nothing, and the loops below throw into
            ' their catch blocks, which log the error.
            If Directory.Exists _
                (GlobalVars.VDMSettings.DefaultFormulasDirectory & Connection.ConnectionName) = True Then
                Items = Directory.GetFiles(GlobalVars.VDMSettings.DefaultFormulasDirectory & Connection.ConnectionName)
                x = Connection.ConnectionName
            ElseIf Directory.Exists _
                (GlobalVars.VDMSettings.DefaultFormulasDirectory & Connection.DConnection.DSN) = True _
                And Connection.DConnection.DSN <> "" Then
                x = Connection.DConnection.DSN
                Items = Directory.GetFiles(GlobalVars.VDMSettings.DefaultFormulasDirectory & Connection.DConnection.DSN)
            ElseIf Directory.Exists _
                (GlobalVars.VDMSettings.DefaultFormulasDirectory & Connection.DConnection.Database) = True Then
                ' An empty Database makes the tested path the base formulas directory itself,
                ' which exists. In that case a folder named after the connection is created and
                ' listed, so Items becomes an empty array rather than the base folder's files.
                If Connection.DConnection.Database = "" Then
                    If Not Directory.Exists(GlobalVars.VDMSettings.DefaultFormulasDirectory & Connection.ConnectionName) Then _
                        Directory.CreateDirectory(GlobalVars.VDMSettings.DefaultFormulasDirectory & Connection.ConnectionName)
                    Items = Directory.GetFiles _
                        (GlobalVars.VDMSettings.DefaultFormulasDirectory & Connection.ConnectionName)
                    x = Connection.ConnectionName
                Else
                    Items = Directory.GetFiles _
                        (GlobalVars.VDMSettings.DefaultFormulasDirectory & Connection.DConnection.Database)
                    x = Connection.DConnection.Database
                End If
            End If

            'Add VDMMASTERDESK expressions for HR module
            If (Connection.DConnection.SelectedProduct <> _
                "" Or Connection.DConnection.Type = "Microsoft OLE DB for ODBC") AndAlso
                       Connection.DConnection.Type <> "InterProse ACE" AndAlso
                       Connection.DConnection.Type <> "QuaneVo" Then
                ' BeginUpdate and EndUpdate bracket each batch of AppendNode calls so the tree
                ' does not redraw per node. EndUpdate sits outside the inner Try so the pair stays
                ' balanced when a load fails.
                With VDMMain.tvFiles
                    .BeginUpdate()

                    Dim Parent As TreeListNode = _
                        VDMMain.tvFiles.AppendNode(New Object() {"VDMMASTERDESK"}, Node)

                    ' A fixed list of 20 field names, each shown as a leaf with image 1 under the
                    ' VDMMASTERDESK node. The node is only added when a product is selected or the
                    ' type is the ODBC provider, and the type is neither of the two excluded
                    ' values.
                    Dim F As New ArrayList
                    F.Add("Account_ID")
                    F.Add("Collector_Action")
                    F.Add("Dialer_Attempts_With_No_Contact_Count")
                    F.Add("Dialer_First_Worked_Date")
                    F.Add("Followup_Priority")
                    F.Add("Last_Action_Date")
                    F.Add("LST_WORK")
                    F.Add("Next_Removal_Evaluation_Date")
                    F.Add("Next_Work_Date")
                    F.Add("Next_Work_Time")
                    F.Add("Promised_Payment_Amount")
                    F.Add("Promised_Payment_Date")
                    F.Add("Put_In_Tickler_Date")
                    F.Add("Regular_Desk_ID")
                    F.Add("Stop_AFM_Evaluation_Flag")
                    F.Add("Support_Desk_ID")
                    F.Add("Wip_Qualify_Flag")
                    F.Add("Wip_Reason_ID")
                    F.Add("Wip_Sort_Key")
                    F.Add("Worked_Flag")

                    Try
                        For i = 0 To F.Count - 1
                            With VDMMain.tvFiles.AppendNode(New Object() {F(i)}, Parent)
                                .SelectImageIndex = 1
                                .ImageIndex = 1
                            End With
                        Next
                    Catch ex As Exception
                        ' Only a failure while appending these fixed leaves is logged here. The
                        ' parent node has already been added by this point.
                        Call WriteLog(ProcessID, RunInfo.View.ViewName, "Error loading VDMMasterdesk fields. " & ex.Message, False, "", "Error", 3276, AppConnections.ReturnConnection(Connection.ConnectionName))
                    End Try

                    .EndUpdate()

                End With
            End If

            'Add VDMEX expressions

            With VDMMain.tvFiles
                ' The @VDMEX group node uses image 43, the same image as @DBF.
                .BeginUpdate()

                Dim Parent As TreeListNode = _
                    VDMMain.tvFiles.AppendNode(New Object() {"@VDMEX"}, Node)
                Parent.ImageIndex = 43
                Parent.SelectImageIndex = 43

                Try
                    ' Only files ending in .VDMEX (upper-cased before the test) are loaded. Other
                    ' files in the same folder, such as .vdmdbf, are left for the next section.
                    For i = 0 To Items.Count - 1
                        If Items(i).ToUpper.EndsWith(".VDMEX") Then
                            d = ""
                            ' d is reset for each file so the log names the file that failed. It
                            ' is assigned only after the first line has been read and split, so an
                            ' empty file is logged with an empty name.
                            Try
                                ' ReadAllLines(...)(0) throws on an empty file. Only the first
                                ' line is used, and its fifth "!!" field (Element(4)) holds the
                                ' datatype that picks the node image.
                                Dim Element As String () = _
                                    Split(File.ReadAllLines(Items(i))(0), "!!")

                                ' The folder prefix and extension are stripped to get the display
                                ' name. For example, with base "C:\F\" and x "Sales",
                                ' "C:\F\Sales\Margin.vdmex" becomes "Margin.vdmex" and then
                                ' "Margin", since ".vdmex" is 6 characters.
                                Dim f As String = Items(i).Replace(GlobalVars.VDMSettings.DefaultFormulasDirectory & x & "\", "")
                                f = f.Substring(0, f.Length - 6)

                                d = f

                                ' AppendNode runs before Element(4) is evaluated. If the first
                                ' line has fewer than five fields, the node is already in the tree
                                ' with its default image when the exception is logged under its
                                ' name.
                                With VDMMain.tvFiles.AppendNode(New Object() {f}, Parent)
                                    .SelectImageIndex = _
                                        SmartFilteringProcessing.ReturnImageFromDatatype(Element(4))
                                    .ImageIndex = _
                                        SmartFilteringProcessing.ReturnImageFromDatatype(Element(4))
                                End With

                            Catch ex As Exception
                                Call _
                                    WriteLog _
                                        (ProcessID, _
                                         RunInfo.View.ViewName, _
                                         "Could not read expression: """ & d & """. " & ex.Message, _
                                         False, _
                                         "",
                                         "Info",
                                         3277, AppConnections.ReturnConnection(Connection.ConnectionName))
                            End Try
                        End If
                    Next
                Catch ex As Exception
                    ' Reached when Items is Nothing (no formulas folder matched). The whole @VDMEX
                    ' group is left empty, but the group node itself stays.
                    WriteLog _
                        (ProcessID, _
                         RunInfo.View.ViewName, _
                         "Could not read Expressions. " & ex.Message, _
                         False, _
                         "",
                         "Info",
                         3278, AppConnections.ReturnConnection(Connection.ConnectionName))
                End Try

                .EndUpdate()

            End With

            'Add @DBF's

            With VDMMain.tvFiles
                ' The @DBF section repeats the @VDMEX pattern for .VDMDBF files. Every DBF leaf
                ' gets the fixed image 4, so only the presence of a first line is required from
                ' the file.
                .BeginUpdate()

                Dim Parent As TreeListNode = _
                    VDMMain.tvFiles.AppendNode(New Object() {"@DBF"}, Node)
                Parent.ImageIndex = 43
                Parent.SelectImageIndex = 43

                Try
                    For i = 0 To Items.Count - 1
                        If Items(i).ToUpper.EndsWith(".VDMDBF") Then
                            d = ""
                            Try
                                Dim Element As String () = _
                                    Split(File.ReadAllLines(Items(i))(0), "!!")

                                Dim f As String = Items(i).Replace(GlobalVars.VDMSettings.DefaultFormulasDirectory & x & "\", "")
                                ' ".vdmdbf" is 7 characters, so "C:\F\Sales\Cust.vdmdbf" becomes
                                ' "Cust".
                                f = f.Substring(0, f.Length - 7)

                                d = f

                                With VDMMain.tvFiles.AppendNode(New Object() {f}, Parent)
                                    .SelectImageIndex = 4
                                    .ImageIndex = 4
                                End With

                            Catch ex As Exception
                                Call _
                                    WriteLog _
                                        (ProcessID, _
                                         RunInfo.View.ViewName, _
                                         "Could not read expression: """ & d & """. " & ex.Message, _
                                         False, _
                                         "",
                                         "Info",
                                         3277, AppConnections.ReturnConnection(Connection.ConnectionName))
                            End Try
                        End If
                    Next
                Catch ex As Exception
                    ' As above, a missing folder (Items Nothing) leaves @DBF empty and logs code
                    ' 3278.
                    WriteLog _
                        (ProcessID, _
                         RunInfo.View.ViewName, _
                         "Could not read DBFs. " & ex.Message, _
                         False, _
                         "",
                         "Info",
                         3278, AppConnections.ReturnConnection(Connection.ConnectionName))
                End Try

                .EndUpdate()

            End With

            'Add @CommandTables's
            With VDMMain.tvFiles
                ' Errors in this section are swallowed without logging. A missing command table
                ' folder leaves an empty @CommandTables node, because the node is appended before
                ' GetFiles runs.
                .BeginUpdate()

                Try

                    Dim Parent As TreeListNode = VDMMain.tvFiles.AppendNode(New Object() {"@CommandTables"}, Node)
                    Parent.ImageIndex = 45
                    Parent.SelectImageIndex = 45

                    ' Command tables come from a separate settings directory, in a "Command
                    ' Tables\<ConnectionName>" subfolder. Unlike formulas, there is no DSN or
                    ' Database fallback here. Items is reused, and its formula file list is no
                    ' longer needed.
                    Items = Directory.GetFiles(GlobalVars.VDMSettings.CommandTablesDirectory & "Command Tables\" & Connection.ConnectionName, "*.vdmct")
                    For i = 0 To Items.Count - 1
                        ' Only names made purely of letters, digits and underscore are listed. A
                        ' file named "My Table.vdmct" is skipped without any log entry.
                        If Regex.IsMatch(Path.GetFileNameWithoutExtension(Items(i)), "^[a-zA-Z0-9_]*$") Then
                            'Get description
                            Dim ec As String() = File.ReadAllLines(GlobalVars.VDMSettings.CommandTablesDirectory & "Command Tables\" & Connection.ConnectionName & "\" & Path.GetFileNameWithoutExtension(Items(i)) & ".vdmct")
                            Dim Description As String = ""
                            ' Every line is scanned, so if several lines are "Description" entries
                            ' the last one wins. A line with fewer than three "!!"-separated
                            ' fields is skipped.
                            For h = 0 To ec.Count - 1
                                Dim El As String() = Split(ec(h), "!!")
                                ' Field 1 must be "Description", matched case-insensitively under
                                ' Option Compare Text, and field 2 is its value.
                                If El.Length > 2 AndAlso El(1) = "Description" Then
                                    Description = El(2)
                                End If
                            Next

                            ' For this one return type the name is wrapped in double quotes, for
                            ' example "MyTable" with quotes. The second array element fills the
                            ' description column.
                            If Connection.DConnection.ReturnType = "Snowflake" Then
                                VDMMain.tvFiles.AppendNode(New Object() {"""" & Path.GetFileNameWithoutExtension(Items(i)) & """", Description}, Parent)
                            Else
                                VDMMain.tvFiles.AppendNode(New Object() {Path.GetFileNameWithoutExtension(Items(i)), Description}, Parent)
                            End If
                        End If
                    Next

                Catch ex As Exception

                End Try

                .EndUpdate()

            End With

        Catch ex As Exception
            ' Catches anything outside the per-section handlers, such as a failure while testing
            ' the folders or creating the connection folder, and logs code 3279.
            Call WriteLog(ProcessID, RunInfo.View.ViewName, _
                      "Error reading formulas. " & ex.Message, False, "",
                      "Error", 3279, AppConnections.ReturnConnection(Connection.ConnectionName))
        End Try

    End Sub

    ''' <summary>
    ''' Overload used when there is no connection. Expressions come only from the "Database Files"
    ''' folder under the formulas directory, and afterwards the MDS database is checked for its
    ''' DB-files store.
    ''' </summary>
    Private Sub LoadExpressions(Node As TreeListNode)

        Try

            'Get a list of all files in storage directory for the selected companies named after the selected connection
            Dim x As String
            Dim d As String

            x = ""

            Dim Items As String()

            Items = Nothing

            ' With no "Database Files" folder, Items stays Nothing, and the @VDMEX loop below
            ' throws into its catch, which logs code 3278.
            If Directory.Exists _
                (GlobalVars.VDMSettings.DefaultFormulasDirectory & "Database Files") = True Then
                Items = Directory.GetFiles(GlobalVars.VDMSettings.DefaultFormulasDirectory & "Database Files")
                x = "Database Files"
            End If

            'Add VDMEX expressions

            With VDMMain.tvFiles
                .BeginUpdate()

                Dim Parent As TreeListNode = _
                    VDMMain.tvFiles.AppendNode(New Object() {"@VDMEX"}, Node)
                Parent.ImageIndex = 43
                Parent.SelectImageIndex = 43

                Try
                    ' Same parsing as the connection overload. Here the log calls use the
                    ' currently selected connection, because no ConnectionSchema is passed.
                    For i = 0 To Items.Count - 1
                        If Items(i).ToUpper.EndsWith(".VDMEX") Then
                            d = ""
                            Try
                                Dim Element As String () = _
                                    Split(File.ReadAllLines(Items(i))(0), "!!")

                                Dim f As String = Items(i).Replace(GlobalVars.VDMSettings.DefaultFormulasDirectory & x & "\", "")
                                f = f.Substring(0, f.Length - 6)

                                d = f

                                With VDMMain.tvFiles.AppendNode(New Object() {f}, Parent)
                                    .SelectImageIndex = _
                                        SmartFilteringProcessing.ReturnImageFromDatatype(Element(4))
                                    .ImageIndex = _
                                        SmartFilteringProcessing.ReturnImageFromDatatype(Element(4))
                                End With

                            Catch ex As Exception
                                Call _
                                    WriteLog _
                                        (ProcessID, _
                                         RunInfo.View.ViewName, _
                                         "Could not read Expression: """ & d & """. " & ex.Message, _
                                         False, _
                                         "",
                                         "Info",
                                         3277, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                            End Try
                        End If
                    Next
                Catch ex As Exception
                    WriteLog _
                        (ProcessID, _
                         RunInfo.View.ViewName, _
                         "Could not read Expressions. " & ex.Message, _
                         False, _
                         "",
                         "Info",
                         3278, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                End Try

                .EndUpdate()
            End With

            'If Not connection to an SQL database do nothing
            If GlobalVars.VDMSettings.SQLDatabase <> "" Then
                'If Parent is MDS, check if VDM_MDSFiles exists in VDM_Base database, if not, create it.

                AppConnections.SetMDSConnection()
                ' Open sits outside the Try, so an open failure skips Close and goes to the outer
                ' catch, which logs code 13279.
                AppConnections.MDSConnection.Open()

                Try
                    ' Creates the DB-files store only when the existence check returns False.
                    ' Finally closes the connection whether the check or the create throws.
                    If GlobalVars.CheckIfMDSDBFileExists(AppConnections.MDSConnection) = False Then _
                        GlobalVars.CreateDBFilesDB(AppConnections.MDSConnection)
                Finally
                    AppConnections.MDSConnection.Close()
                End Try
            End If

        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName,
                     "Error reading formulas. " & ex.Message, False, "",
                     "Error", 13279, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try

    End Sub


    ''' <summary>
    ''' Rebuilds the children of an existing command table node in place: it clears them, then
    ''' re-lists the .vdmct files. Every error is swallowed, so a missing folder just leaves the
    ''' node empty.
    ''' </summary>
    Sub UpdateCommandTables(Connection As ConnectionSchema, Node As TreeListNode)
        Try

            Dim Items() As String = Nothing

            With VDMMain.tvFiles
                .BeginUpdate()

                Try
                    ' Clearing happens inside the Try before the listing, so if GetFiles throws,
                    ' the node is left with no children.
                    Node.Nodes.Clear()

                    Items = Directory.GetFiles(GlobalVars.VDMSettings.CommandTablesDirectory & "Command Tables\" & Connection.ConnectionName, "*.vdmct")
                    ' This path never adds quotes to the name, unlike the initial load in
                    ' LoadExpressions, which quotes names for one return type.
                    For i = 0 To Items.Count - 1

                        'Regex below checks for any characters that are non allowed, regardless of whether they are not a letter a number or _.
                        If Regex.IsMatch(Path.GetFileNameWithoutExtension(Items(i)), "^[a-zA-Z0-9_]*$") Then

                            'Get description
                            Dim ec As String() = File.ReadAllLines(GlobalVars.VDMSettings.CommandTablesDirectory & "Command Tables\" & Connection.ConnectionName & "\" & Path.GetFileNameWithoutExtension(Items(i)) & ".vdmct")
                            Dim Description As String = ""
                            For h = 0 To ec.Count - 1
                                Dim El As String() = Split(ec(h), "!!")
                                If El.Length > 2 AndAlso El(1) = "Description" Then
                                    Description = El(2)
                                End If
                            Next

                            ' Adds name and description as two column values, the same shape as
                            ' the initial @CommandTables load.
                            VDMMain.tvFiles.AppendNode(New Object() {Path.GetFileNameWithoutExtension(Items(i)), Description}, Node)

                        End If

                    Next
                Catch ex As Exception

                End Try
                .EndUpdate()

            End With

        Catch ex As Exception

        End Try
    End Sub

    Sub UpdateLoadExpressions(Connection As ConnectionSchema, Node As TreeListNode)

        Try
            'Get a list of all files in storage directory for the selected companies named after the selected connection
            Dim y As String
            Dim x As String

            y = ""

            Dim Items() As String = Nothing

            ' y is the chosen folder name and is used to strip the path prefix. x is reused below
            ' as the file name for the log message.
            If Directory.Exists _
                (GlobalVars.VDMSettings.DefaultFormulasDirectory & Connection.ConnectionName) = True Then
                Items = Directory.GetFiles(GlobalVars.VDMSettings.DefaultFormulasDirectory & Connection.ConnectionName)
                y = Connection.ConnectionName
            ElseIf Directory.Exists _
                (GlobalVars.VDMSettings.DefaultFormulasDirectory & Connection.DConnection.DSN) = True _
                And Connection.DConnection.DSN <> "" Then
                y = Connection.DConnection.DSN
                Items = Directory.GetFiles(GlobalVars.VDMSettings.DefaultFormulasDirectory & Connection.DConnection.DSN)
            ElseIf Directory.Exists _
                (GlobalVars.VDMSettings.DefaultFormulasDirectory & Connection.DConnection.Database) = True Then
                Items = Directory.GetFiles(GlobalVars.VDMSettings.DefaultFormulasDirectory & Connection.DConnection.Database)
                y = Connection.DConnection.Database
            End If

            'Load expresssions
            With VDMMain.tvFiles
                .BeginUpdate()

                Try

                    ' Children are cleared before Items is touched. If no folder matched, Items is
                    ' Nothing, the node ends up empty, and code 19544 is logged.
                    Node.Nodes.Clear()
                    For i = 0 To Items.Count - 1
                        If Items(i).ToUpper.EndsWith(".VDMEX") Then
                            x = ""
                            Try
                                Dim Element As String () = _
                                    Split(File.ReadAllLines(Items(i))(0), "!!")

                                ' Display names are derived exactly as in LoadExpressions: the
                                ' base + y + "\" prefix is removed and the 6-character ".vdmex" is
                                ' cut off.
                                Dim f As String = Items(i).Replace(GlobalVars.VDMSettings.DefaultFormulasDirectory & y & "\", "")
                                f = f.Substring(0, f.Length - 6)

                                x = f

                                With VDMMain.tvFiles.AppendNode(New Object() {f}, Node)
                                    .SelectImageIndex = _
                                        SmartFilteringProcessing.ReturnImageFromDatatype(Element(4))
                                    .ImageIndex = _
                                        SmartFilteringProcessing.ReturnImageFromDatatype(Element(4))
                                End With

                            Catch ex As Exception
                                Call WriteLog _
                                    (ProcessID, RunInfo.View.ViewName, _
                                     "Could not read Expression: """ & x & """. " & ex.Message, _
                                     False, _
                                     "", _
                                     "Info", 19543, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                            End Try
                        End If
                    Next
                Catch ex As Exception
                    Call WriteLog(ProcessID, _
                            RunInfo.View.ViewName, _
                            "Could not read Expressions. " & ex.Message, _
                            False, _
                            "", _
                            "Info", 19544, AppConnections.ReturnConnection(AppConnections.SelectedConnection))

                End Try
                .EndUpdate()

            End With
        Catch ex As Exception

            Call WriteLog(ProcessID, _
                    RunInfo.View.ViewName, _
                    "Error reading formulas. " & ex.Message, _
                    False, _
                    "", _
                    "Error", 19545, AppConnections.ReturnConnection(AppConnections.SelectedConnection))

        End Try

    End Sub

    Sub UpdateDBFs(Connection As ConnectionSchema, Node As TreeListNode)

        Try
            'Get a list of all files in storage directory for the selected companies named after the selected connection
            Dim y As String
            Dim x As String

            y = ""

            Dim Items() As String = Nothing

            If Directory.Exists _
                (GlobalVars.VDMSettings.DefaultFormulasDirectory & Connection.ConnectionName) = True Then
                Items = Directory.GetFiles(GlobalVars.VDMSettings.DefaultFormulasDirectory & Connection.ConnectionName)
                y = Connection.ConnectionName
            ElseIf Directory.Exists _
                (GlobalVars.VDMSettings.DefaultFormulasDirectory & Connection.DConnection.DSN) = True _
                And Connection.DConnection.DSN <> "" Then
                y = Connection.DConnection.DSN
                Items = Directory.GetFiles(GlobalVars.VDMSettings.DefaultFormulasDirectory & Connection.DConnection.DSN)
            ElseIf Directory.Exists _
                (GlobalVars.VDMSettings.DefaultFormulasDirectory & Connection.DConnection.Database) = True Then
                Items = Directory.GetFiles _
                    (GlobalVars.VDMSettings.DefaultFormulasDirectory & Connection.DConnection.Database)
                y = Connection.DConnection.Database
            End If

            'Load DBFs
            With VDMMain.tvFiles
                .BeginUpdate()

                Try

                    ' Clearing first means that a missing folder leaves an empty @DBF node and
                    ' logs code 19544. The log codes 19543 to 19545 are the same ones
                    ' UpdateLoadExpressions uses.
                    Node.Nodes.Clear()
                    For i = 0 To Items.Count - 1
                        If Items(i).ToUpper.EndsWith(".VDMDBF") Then
                            x = ""
                            Try
                                Dim Element As String () = _
                                    Split(File.ReadAllLines(Items(i))(0), "!!")

                                Dim f As String = Items(i).Replace(GlobalVars.VDMSettings.DefaultFormulasDirectory & y & "\", "")
                                ' The 7-character ".vdmdbf" extension is removed. The split of the
                                ' first line only forces the file to have at least one line.
                                f = f.Substring(0, f.Length - 7)

                                x = f

                                With VDMMain.tvFiles.AppendNode(New Object() {f}, Node)
                                    .SelectImageIndex = 4
                                    .ImageIndex = 4
                                End With

                            Catch ex As Exception
                                Call WriteLog _
                                    (ProcessID, RunInfo.View.ViewName, _
                                     "Could not read DBF: """ & x & """. " & ex.Message, _
                                     False, _
                                     "", _
                                     "Info", 19543, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                            End Try
                        End If
                    Next
                Catch ex As Exception
                    Call WriteLog(ProcessID, _
                            RunInfo.View.ViewName, _
                            "Could not read DBF. " & ex.Message, _
                            False, _
                            "", _
                            "Info", 19544, AppConnections.ReturnConnection(AppConnections.SelectedConnection))

                End Try
                .EndUpdate()

            End With
        Catch ex As Exception

            Call WriteLog(ProcessID, _
                    RunInfo.View.ViewName, _
                    "Error reading DBF. " & ex.Message, _
                    False, _
                    "", _
                    "Error", 19545, AppConnections.ReturnConnection(AppConnections.SelectedConnection))

        End Try

    End Sub

    ''' <summary>
    ''' Runs AddConnection on a thread-pool thread and returns its Boolean as a Task, so the caller
    ''' can await it without blocking the UI thread.
    ''' </summary>
    Private Function OpenCon(Name As String) As Task(Of Boolean)
        Dim measureTask = Task.Run(Function()
                                       Return AppConnections.AddConnection(Name)
                                   End Function)

        Return measureTask
    End Function

    ''' <summary>
    ''' Async Sub, so callers cannot await it and it returns at the first Await. When it is started
    ''' from the UI thread, the code after the Await resumes there, which the tree and menu updates
    ''' below rely on.
    ''' </summary>
    Public Async Sub PopulateTVTable(ParentNode As TreeListNode, Name As String, ClearNodes As Boolean)
        VDMMain.tvColumnDescription.Visible = True ' Fix error when expanding a node that includes FACS
        ' The connection is added before ReturnConnection(Name) is used below.
        Dim Success As Boolean = Await (OpenCon(Name))


        ' When ClearNodes is False, the tree is left unchanged, but the controls below are still
        ' re-enabled.
        If ClearNodes = True Then

            ParentNode.Nodes.Clear()

            With VDMMain.tvFiles
                .BeginUpdate()

                'Load standard DBF

                If AppConnections.ReturnConnection(Name).SchemaTablesFiltered IsNot Nothing Then
                    ' The flags are tested in a fixed order, and the first True one picks the
                    ' logon routine. DateSentry and DateSentry87 share the same routine. If no
                    ' flag is set, or SchemaTablesFiltered is Nothing, the cleared node stays
                    ' empty.
                    If AppConnections.ReturnConnection(Name).DConnection.ODBC = True Then
                        CacheLogon(AppConnections.ReturnConnection(Name), ParentNode)
                    ElseIf AppConnections.ReturnConnection(Name).DConnection.DateSentry = True Then
                        DatasentLogon(AppConnections.ReturnConnection(Name), ParentNode)
                    ElseIf AppConnections.ReturnConnection(Name).DConnection.DateSentry87 = True Then
                        DatasentLogon(AppConnections.ReturnConnection(Name), ParentNode)
                    ElseIf AppConnections.ReturnConnection(Name).DConnection.ODBCKatabat = True Then
                        KatabatLogon(AppConnections.ReturnConnection(Name), ParentNode)
                    End If

                End If

                .EndUpdate()

            End With

        End If

        ' These controls are re-enabled on every path that reaches the end, whether or not nodes
        ' were rebuilt.
        VDMMain.MenuStrip1.Enabled = True
        VDMMain.ToolStrip1.Enabled = True
        VDMMain.tvFiles.Enabled = True

    End Sub

    ''' <summary>
    ''' Shows the description column captioned "ID", adds only the table nodes (no views), and then
    ''' appends the saved-item categories.
    ''' </summary>
    Private Sub DatasentLogon(Con As ConnectionSchema, ParentNode As TreeListNode)

        'Changes done for DSRC - 5162 - BEGIN
        VDMMain.tvColumnDescription.Caption = "ID"
        VDMMain.tvColumnDescription.Visible = True
        VDMMain.tvFiles.OptionsView.ShowColumns = True
        PopulateDatasentTables(Con.SchemaTablesFiltered, Con, "Tables", ParentNode)
        ' Called after the tables so that the category nodes come after the table nodes under
        ' ParentNode.
        LoadExpressions(Con, ParentNode)
        'Changes done for DSRC - 5162 - END
    End Sub

    ''' <summary>
    ''' Loads descriptions before any nodes are added, so they are available when
    ''' PopulateCacheConnectionTables fills the second column.
    ''' </summary>
    Private Sub CacheLogon(Con As ConnectionSchema, ParentNode As TreeListNode)

        'Check if it is FACS
        Dim IsFACS As Boolean = GlobalVars.CacheIsFACS(Con)

        ' The column caption is chosen together with the description source, so the header matches
        ' the kind of values shown.
        If IsFACS = True Then
            Call GlobalVars.GetFACSDescriptions(Con)
            VDMMain.tvColumnDescription.Caption = "FACS Field"
        Else
            Call GlobalVars.GetArtivaDescriptions(Con)
            VDMMain.tvColumnDescription.Caption = "Description"
        End If
        VDMMain.tvColumnDescription.Visible = True
        VDMMain.tvFiles.OptionsView.ShowColumns = True
        PopulateCacheConnectionTables(Con.SchemaTablesFiltered, Con, "Tables", ParentNode)
        ' A views group is added only when the filtered view schema has at least one row. Tables
        ' are always populated.
        If Con.SchemaViewsFiltered.Rows.Count > 0 Then
            PopulateCacheConnectionTables(Con.SchemaViewsFiltered, Con, "Views",
                                          ParentNode)
        End If
        ' Categories are appended last, after tables and any views.
        LoadExpressions(Con, ParentNode)
    End Sub

    ''' <summary>
    ''' Never sets the column caption, so the header keeps whatever caption the previous logon
    ''' routine left.
    ''' </summary>
    Private Sub KatabatLogon(Con As ConnectionSchema, ParentNode As TreeListNode)

        VDMMain.tvColumnDescription.Visible = True
        VDMMain.tvFiles.OptionsView.ShowColumns = True
        PopulateKatabatConnectionTables(Con.SchemaTablesFiltered, Con, "Tables", ParentNode)
        If Con.SchemaViewsFiltered.Rows.Count > 0 Then
            PopulateKatabatConnectionTables(Con.SchemaViewsFiltered, Con, "Views",
                                          ParentNode)
        End If
        ' As in the other logon routines, the categories follow the table and view nodes.
        LoadExpressions(Con, ParentNode)

    End Sub

End Module
