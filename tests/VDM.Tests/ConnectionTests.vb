' 003's connections and schema against MariaDB: a MySQL connection made in the logon wizard, read back and opened;
' the tables and fields of a connection loaded from the server; Open Connection lists its tables; a command table's Import Fields;
' a text template's import; favourite tables in the tree.
Public Class ConnectionTests
    Implements IDisposable

    Private ReadOnly home As String = Path.Combine(Path.GetTempPath(), "vdm-conn-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly savedSettings = GlobalVars.VDMSettings
    Private ReadOnly savedConnections = GlobalVars.AppConnections

    Public Sub New()
        ' The wizard reads ODBC data sources from mono's registry: the tests' empty one, as StartTests uses.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), "vdm-tests-registry"))
        Directory.CreateDirectory(Path.Combine(home, "Connections"))
        GlobalVars.VDMSettings = New Settings() With {.ProfilesDirectoryRaw = home & "/"}
        GlobalVars.AppConnections = New ApplicationConnections()
        MariaDb.CreateDatabase("conn_tests",
            "CREATE TABLE customers (id INT PRIMARY KEY, name VARCHAR(40))",
            "CREATE TABLE orders (id INT PRIMARY KEY, customer_id INT, amount DECIMAL(10,2), FOREIGN KEY (customer_id) REFERENCES customers(id))")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        GlobalVars.VDMSettings = savedSettings
        GlobalVars.AppConnections = savedConnections
        Directory.Delete(home, True)
    End Sub

    <Fact>
    Public Sub AConnectionMadeInTheWizardIsReadBackAndOpens()
        Using wizard As New LogonWizard()
            wizard.Show() ' its Load prepares the connection it fills
            wizard.cmbConnectionType.Text = "MySQL"
            wizard.WizardControl1.ClickNext()
            wizard.txtServerKatabat.Text = MariaDb.Server
            wizard.txtPortKatabat.Text = "3306"
            wizard.txtDatabaseKatabat.Text = "conn_tests"
            wizard.txtUsernameKatabat.Text = MariaDb.User
            wizard.txtPasswordKatabat.Text = MariaDb.Password
            wizard.WizardControl1.ClickNext()
            wizard.chkSaveAsConnectionProfile.Checked = True
            wizard.TxtConnectionProfileName.Text = "ConnTests"
            wizard.WizardControl1.ClickFinish()
        End Using

        Dim con = GlobalVars.AppConnections.ReturnDBConnection("ConnTests")
        Assert.Equal("MySQL", con.Type)
        Assert.Equal(MariaDb.Server, con.Server)
        Assert.Equal("3306", con.Port)
        Assert.Equal("conn_tests", con.Database)
        Assert.Equal(MariaDb.User, con.UserName)
        Assert.Equal(MariaDb.Password, con.Password)

        GlobalVars.AppConnections.AddConnection("ConnTests")
        Assert.True(GlobalVars.AppConnections.OpenConnection("ConnTests"))
    End Sub

    <Fact>
    Public Sub AskBridgitsSqlDialectForAMySqlConnectionIsMySql()
        ' The report builder chat's prompt names the dialect of the open connection.
        GlobalVars.AppConnections.AddConnection("ConnTests", "MySQL", "conn_tests", MariaDb.Server, MariaDb.User, MariaDb.Password, False, "3306", "", False, "", False)
        Assert.True(GlobalVars.AppConnections.OpenConnection("ConnTests"))
        Assert.Equal("generic-sql", ReportBuilderProviderMetadataService.ResolveProviderInfo("ConnTests").ProviderKind)
    End Sub

    <Fact>
    Public Sub AConnectionAddedButNotOpenedCountsAsClosed()
        ' As show_view_in_vdm adds an approved profile's connection (VDMMain.EnsureMcpViewConnection): closed, so it is opened.
        GlobalVars.AppConnections.AddConnection("ConnTests", "MySQL", "conn_tests", MariaDb.Server, MariaDb.User, MariaDb.Password, False, "3306", "", False, "", False)
        Assert.True(GlobalVars.AppConnections.Closed("ConnTests"))
        Assert.True(GlobalVars.AppConnections.OpenConnection("ConnTests"))
        Assert.False(GlobalVars.AppConnections.Closed("ConnTests"))
    End Sub

    <Fact>
    Public Sub TheTablesAndFieldsOfAConnectionLoadFromTheServer()
        GlobalVars.AppConnections.AddConnection("ConnTests", "MySQL", "conn_tests", MariaDb.Server, MariaDb.User, MariaDb.Password, False, "3306", "", False, "", False)
        Assert.True(GlobalVars.AppConnections.OpenConnection("ConnTests"))
        GlobalVars.AppConnections.LoadTables("ConnTests")
        Dim schema = GlobalVars.AppConnections.ReturnConnection("ConnTests")
        Dim tables = schema.SchemaTables.Rows.Cast(Of DataRow)().Select(Function(r) r("TABLE_NAME").ToString()).ToList()
        Assert.Contains("customers", tables)
        Assert.Contains("orders", tables)

        Dim view As New ViewInfo()
        view.ReportTables.Add(New VDMTable With {.TableName = "orders", .TableAlias = "orders"})
        VDMLinking.GetTableFields(view, "orders", "orders", "", "ConnTests")
        Assert.Equal({"id", "customer_id", "amount"}, view.ReportTables(0).Fields.Select(Function(f) f.FieldName))
    End Sub

    <Fact>
    Public Sub OpenConnectionListsTheConnectionsTablesInTheTree()
        ' As VDMMain's Open Connection leaves it: one connection, single-database mode.
        Dim main = ViewRunTests.DefaultMain()
        Dim unused = main.Handle
        GlobalVars.CommandLineArgs = New String() {}
        GlobalVars.RunInfo = New CurrentInfo()
        GlobalVars.VDMSettings.MultipleDatabase = False
        GlobalVars.AppConnections.OpenedByOpenConnection = True
        GlobalVars.AppConnections.AddConnection("ConnTests", "MySQL", "conn_tests", MariaDb.Server, MariaDb.User, MariaDb.Password, False, "3306", "", False, "", False)
        Assert.True(GlobalVars.AppConnections.OpenConnection("ConnTests"))
        GlobalVars.AppConnections.SetConnection("ConnTests")
        main.PrepareToPopulateTablesAndFields()
        Dim names = Function() main.tvFiles.Nodes.Cast(Of DevExpress.XtraTreeList.Nodes.TreeListNode)().Select(Function(n) CStr(n.GetValue(0))).ToList()
        Dim until = DateTime.Now.AddSeconds(20)
        While Not names().Contains("orders") AndAlso DateTime.Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(30)
        End While
        Assert.Contains("customers", names())
        Assert.Contains("orders", names())
        ' and the tree is the front control its host shows, so a person can click its tables (the window isn't shown
        ' here, so Visible reads False for all; mono's is_visible is each control's own setting)
        Dim shown = GetType(Control).GetField("is_visible", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        Assert.Same(main.tvFiles, main.tvFiles.Parent.Controls.Cast(Of Control)().First(Function(c) CBool(shown.GetValue(c))))
    End Sub

    ' A DeepSee connection lists its service's cubes: its web client counts as open (not reopened as ODBC), and the
    ' views it has none of don't stop the tree.
    <Fact>
    Public Sub ADeepSeeConnectionListsItsCubesInTheTree()
        Assert.Contains("HoleFoods", OpenedWebConnectionsTree("InterSystems DeepSee", "{""Result"":{""Cubes"":[{""name"":""HoleFoods""}]}}", "HoleFoods"))
    End Sub

    ' A Datasent connection lists its service's sources, while the query trees have no node selected.
    <Fact>
    Public Sub ADatasentConnectionListsItsSourcesInTheTree()
        Assert.Contains("DsSales", OpenedWebConnectionsTree("Datasent", "[{""source_id"":""s1"",""name"":""DsSales""}]", "DsSales"))
    End Sub

    ' A service on this machine that answers every request with the JSON given, and adds each request's body to sent when
    ' one is given.
    Private Shared Function AnsweringService(json As String, Optional sent As Text.StringBuilder = Nothing) As Net.Sockets.TcpListener
        ' Plain sockets on a thread of its own: mono's HttpListener left thread-pool work that crashed the test host at unload.
        Dim service As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        service.Start()
        Dim answering As New Threading.Thread(Sub()
                                                  Try
                                                      While True
                                                          Using client = service.AcceptTcpClient(), stream = client.GetStream(), reader As New StreamReader(stream)
                                                              Dim length = 0, line = reader.ReadLine()
                                                              While line <> ""
                                                                  If line.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase) Then length = CInt(line.Substring(15))
                                                                  line = reader.ReadLine()
                                                              End While
                                                              Dim request(length - 1) As Char
                                                              reader.ReadBlock(request, 0, length)
                                                              If sent IsNot Nothing Then SyncLock sent : sent.Append(request) : End SyncLock
                                                              Dim body = Text.Encoding.UTF8.GetBytes(json)
                                                              Dim head = Text.Encoding.ASCII.GetBytes($"HTTP/1.0 200 OK{vbCrLf}Content-Length: {body.Length}{vbCrLf}{vbCrLf}")
                                                              stream.Write(head, 0, head.Length)
                                                              stream.Write(body, 0, body.Length)
                                                          End Using
                                                      End While
                                                  Catch
                                                  End Try
                                              End Sub) With {.IsBackground = True}
        answering.Start()
        Return service
    End Function

    ' Opens a web connection, whose service on this machine answers every request with the JSON given, as VDMMain's
    ' Open Connection does, and gives the nodes of its trees (tables, and cubes for DeepSee) once they list the one
    ' expected (or after 10 s).
    Private Shared Function OpenedWebConnectionsTree(type As String, json As String, expected As String) As List(Of String)
        Dim service = AnsweringService(json)
        Dim url = $"http://127.0.0.1:{CType(service.LocalEndpoint, Net.IPEndPoint).Port}/"
        Try
            Dim main = ViewRunTests.DefaultMain()
            Dim unused = main.Handle
            GlobalVars.CommandLineArgs = New String() {}
            GlobalVars.RunInfo = New CurrentInfo()
            GlobalVars.VDMSettings.MultipleDatabase = False
            GlobalVars.AppConnections.OpenedByOpenConnection = True
            main.tvFiles.Nodes.Clear()
            main.TLMDXFields.Nodes.Clear()
            main.tvAdvQueryFiles.Nodes.Clear()
            main.tvAdvQueryFields.Nodes.Clear()
            GlobalVars.AppConnections.AddConnection("WebTests", type, "", url, "u", "p", False, "", "", False, "", False)
            Assert.True(GlobalVars.AppConnections.OpenConnection("WebTests"))
            GlobalVars.AppConnections.SetConnection("WebTests")
            main.PrepareToPopulateTablesAndFields()
            Dim names = Function() main.tvFiles.Nodes.Cast(Of DevExpress.XtraTreeList.Nodes.TreeListNode)().Concat(main.TLMDXFields.Nodes.Cast(Of DevExpress.XtraTreeList.Nodes.TreeListNode)()).Select(Function(n) CStr(n.GetValue(0))).ToList()
            Dim until = DateTime.Now.AddSeconds(10)
            While Not names().Contains(expected) AndAlso DateTime.Now < until
                Application.DoEvents()
                Threading.Thread.Sleep(30)
            End While
            Return names()
        Finally
            service.Stop()
        End Try
    End Function

    ' Waits for the tree to list the node, then raises the tree's handlers at it as a click of that button does.
    Private Shared Sub ClickTreeNode(main As VDMMain, text As String, button As MouseButtons, ParamArray handlers As String())
        Dim node = Function() DirectCast(main.tvFiles, TreeView).Nodes.Cast(Of TreeNode)().FirstOrDefault(Function(n) n.Text = text)
        Dim until = DateTime.Now.AddSeconds(20)
        While node() Is Nothing AndAlso DateTime.Now < until
            Application.DoEvents()
        End While
        Dim at = node().Bounds.Location + New Drawing.Size(5, 5)
        For Each handler In handlers
            GetType(VDMMain).GetMethod(handler, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(main, {main.tvFiles, New MouseEventArgs(button, 1, at.X, at.Y, 0)})
        Next
    End Sub

    ' A right-click on a connection in Tables and Fields opens its menu (PMDatabase) with the commands the tree's MouseUp turns on there.
    <Fact>
    Public Sub RightClickOnAConnectionShowsItsCommandsInItsMenu()
        Dim main = ViewRunTests.DefaultMain()
        Dim unused = main.Handle
        GlobalVars.CommandLineArgs = New String() {}
        GlobalVars.RunInfo = New CurrentInfo()
        GlobalVars.VDMSettings.MultipleDatabase = True
        File.WriteAllText(Path.Combine(home, "Connections", "ConnTests.vdmcp"), "") ' a saved profile: the tree lists it as a connection
        main.PrepareToPopulateTablesAndFields()
        ClickTreeNode(main, "ConnTests", MouseButtons.Right, "TvFiles_MouseDown", "TvFiles_MouseUp")
        Assert.True(main.PMDatabase.Visible)
        Dim shown = main.PMDatabase.ItemLinks.Cast(Of DevExpress.XtraBars.BarItemLink)().Where(Function(l) l.Item.Visibility = DevExpress.XtraBars.BarItemVisibility.Always).Select(Function(l) l.Item.Caption)
        Assert.Equal({"Connect", "Disconnect", "Load All Tables", "Expand All Tables", "Collapse All Tables", "Show Favorite DBTables", "Show All Tables", "Find Table", "Edit Connection"}, shown.Take(9))
    End Sub

    ' A right-click on Database Files opens its menu (PMDatabaseFiles), where the one command MouseUp turns on is the
    ' sub-menu that adds a database file: it offers each kind of file (delimited, fixed width, text template, JSON).
    <Fact>
    Public Sub RightClickOnDatabaseFilesOffersEachKindOfFileToAdd()
        Dim main = ViewRunTests.DefaultMain()
        Dim unused = main.Handle
        GlobalVars.CommandLineArgs = New String() {}
        GlobalVars.RunInfo = New CurrentInfo()
        GlobalVars.VDMSettings.MultipleDatabase = True
        main.PrepareToPopulateTablesAndFields()
        ClickTreeNode(main, "Database Files", MouseButtons.Right, "TvFiles_MouseDown", "TvFiles_MouseUp")
        Assert.True(main.PMDatabaseFiles.Visible)
        Dim addMenu = main.PMDatabaseFiles.ItemLinks.Cast(Of DevExpress.XtraBars.BarItemLink)().Select(Function(l) l.Item).Single(Function(i) i.Visibility = DevExpress.XtraBars.BarItemVisibility.Always)
        Dim offered = CType(addMenu, DevExpress.XtraBars.BarSubItem).ItemLinks.Cast(Of DevExpress.XtraBars.BarItemLink)().Select(Function(l) l.Item)
        Assert.Equal({main.BtnAddDatabaseFile, main.BtnAddDatabaseFileFixedWidth, main.BtnAddDatabaseFileTextTemplate, main.BtnAddJSONFile}, offered)
    End Sub

    ' A left click on a connection in Tables and Fields shows the home page's Tables And Fields group with the tree's commands,
    ' among them Find Table and View Schema.
    <Fact>
    Public Sub AClickOnAConnectionShowsFindTableAndViewSchemaInTheTablesAndFieldsGroup()
        Dim main = ViewRunTests.DefaultMain()
        Dim unused = main.tvFiles.Handle ' the tree's window, which selects the node a click focuses
        GlobalVars.CommandLineArgs = New String() {}
        GlobalVars.RunInfo = New CurrentInfo()
        GlobalVars.VDMSettings.MultipleDatabase = True
        File.WriteAllText(Path.Combine(home, "Connections", "ConnTests.vdmcp"), "")
        ' Opened here, so the click loads its tables at once: one not open the click opens in the background, and that open
        ' (this empty profile fails) ended after the test, its error logged into the next test's run (a master job: failed).
        GlobalVars.AppConnections.AddConnection("ConnTests", "MySQL", "conn_tests", MariaDb.Server, MariaDb.User, MariaDb.Password, False, "3306", "", False, "", False)
        Assert.True(GlobalVars.AppConnections.OpenConnection("ConnTests"))
        main.PrepareToPopulateTablesAndFields()
        ClickTreeNode(main, "ConnTests", MouseButtons.Left, "TvFiles_MouseDown", "TvFiles_NodeMouseClick")
        Assert.True(main.RibbonPageGroupTablesAndFields.Visible)
        Assert.Contains(main.RibbonPageGroupTablesAndFields, main.homeRibbonPage.Groups.Cast(Of DevExpress.XtraBars.Ribbon.RibbonPageGroup)())
        Dim shown = main.RibbonPageGroupTablesAndFields.ItemLinks.Cast(Of DevExpress.XtraBars.BarItemLink)().Where(Function(l) l.Item.Visibility = DevExpress.XtraBars.BarItemVisibility.Always).Select(Function(l) l.Item.Caption).ToList()
        Assert.Contains("Find Table", shown)
        Assert.Contains("View Schema", shown)
    End Sub

    ' A fixed-width database file's fields are typed into the Database File dialog's grid (name, type, length),
    ' and its lines are read by those widths.
    <Fact>
    Public Sub AFixedWidthFilesFieldsTypedIntoTheDatabaseFileDialogReadItsLines()
        Dim unused = ViewRunTests.DefaultMain().Handle
        Dim people = Path.Combine(home, "people.txt")
        File.WriteAllText(people, "001Ada       Berlin    " & vbCrLf & "002Bob       Paris     " & vbCrLf)
        Using dialog As New AddDatabaseFile()
            dialog.DBFile.Delimited = False ' as Add Database File Fixed Width sets it
            dialog.Show()
            Application.DoEvents() ' the grid shows the dialog's first field, Column1
            dialog.DBFile.Location = people
            dialog.DBFile.Name = "People"
            Dim grid = dialog.GridControl1
            Dim type = Sub(row As Integer, values As String())
                           For c = 0 To values.Length - 1
                               grid.CurrentCell = grid.Rows(row).Cells(c)
                               Assert.True(grid.BeginEdit(True)) ' the cell takes typing
                               grid.EditingControl.Text = values(c)
                               grid.EndEdit()
                           Next
                       End Sub
            type(0, {"id", "Int", "3"})
            dialog.BtnAddField.PerformClick()
            Application.DoEvents() ' the grid shows the added row
            type(1, {"name", "Varchar(10)", "10"})
            dialog.BtnAddField.PerformClick()
            Application.DoEvents()
            type(2, {"city", "Varchar(10)", "10"})
            dialog.BtnFinish.PerformClick()
            Assert.False(dialog.ClosedEarly)
            dialog.DBFile.ImportFileToTable()
            Assert.Equal({"001|Ada|Berlin", "002|Bob|Paris"}, dialog.DBFile.Table.Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray)))
        End Using
    End Sub

    ' A delimited database file with Add File Name on and no structure keeps the values of its first column.
    <Fact>
    Public Sub ADelimitedFileWithAddFileNameAndNoStructureKeepsItsFirstColumn()
        Dim people = Path.Combine(home, "people.csv")
        File.WriteAllText(people, "id,name" & vbCrLf & "001,Ada" & vbCrLf & "002,Bob" & vbCrLf)
        Dim DBFile As New FileTable() With {.Location = people, .Delimited = True, .Delimiter = ",", .IncludeHeaders = True, .AddFileName = True}
        DBFile.ImportFileToTable()
        Assert.Equal({"001|Ada", "002|Bob"}, DBFile.Table.Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray)))
    End Sub

    ' An AWS role list import keeps a role that has an instance profile.
    <Fact>
    Public Sub AnAwsRoleListImportKeepsARoleWithAnInstanceProfile()
        Dim details = Path.Combine(home, "details.json")
        File.WriteAllText(details, "{""RoleDetailList"":[{""RoleName"":""web"",""AssumeRolePolicyDocument"":{""Statement"":[]},""InstanceProfileList"":[{""InstanceProfileName"":""web""}],""RolePolicyList"":[],""RoleLastUsed"":{}}]}")
        GlobalVars.RunInfo = New CurrentInfo()
        Dim DBFile As New FileTable() With {.Location = details, .JSONFile = True, .JSONType = "AWS", .JSONAWSCommand = "GetAccountAuthorizationDetails_V2", .JSONSelection = "RoleDetailList"}
        DBFile.StructuredTable = DBFile.AWSStructure(DBFile.JSONSelection, New DataTable)
        DBFile.ImportFileToTable()
        Assert.Equal({"web"}, DBFile.Table.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("RoleName"))))
    End Sub

    ' Add Table offers each table of the connection once, also after the tables tree was filled again (Show All Tables).
    <Fact>
    Public Sub AddTableOffersEachTableOnceAfterTheTablesAreShownAgain()
        Dim main = ViewRunTests.DefaultMain()
        Dim unused = main.Handle
        GlobalVars.CommandLineArgs = New String() {}
        GlobalVars.RunInfo = New CurrentInfo()
        GlobalVars.VDMSettings.MultipleDatabase = False
        GlobalVars.AppConnections.OpenedByOpenConnection = True
        Dim quickLogon = GlobalVars.QuickLogon
        GlobalVars.QuickLogon = True ' as the window's start sets it (PopulateTVConnections)
        Try
            GlobalVars.AppConnections.AddConnection("ConnTests", "MySQL", "conn_tests", MariaDb.Server, MariaDb.User, MariaDb.Password, False, "3306", "", False, "", False)
            Assert.True(GlobalVars.AppConnections.OpenConnection("ConnTests"))
            GlobalVars.AppConnections.SetConnection("ConnTests")
            For Each fill In {"Open Connection", "Show All Tables"}
                main.ShowAllTables()
                Dim until = DateTime.Now.AddSeconds(20)
                While Not main.tvFiles.Nodes.Cast(Of DevExpress.XtraTreeList.Nodes.TreeListNode)().Any(Function(n) CStr(n.GetValue(0)) = "orders") AndAlso DateTime.Now < until
                    Application.DoEvents()
                    Threading.Thread.Sleep(30)
                End While
            Next
            Using dialog As New AddTable()
                dialog.Show()
                Assert.Equal({"customers", "orders"}, dialog.lstTables.Items.Cast(Of Object)().Select(Function(t) t.ToString()))
            End Using
        Finally
            GlobalVars.QuickLogon = quickLogon
        End Try
    End Sub

    ' A new user finds New Connection and Open Connection on the Database page shown at start.
    <Fact>
    Public Sub NewAndOpenConnectionStandInTheDatabasePagesConnectionsGroup()
        Dim main = ViewRunTests.DefaultMain()
        Dim group = main.RibbonPageGroupConnections.ItemLinks.Cast(Of DevExpress.XtraBars.BarItemLink)().Select(Function(l) l.Item).ToList()
        Assert.Contains(main.BtnNewConnection, group)
        Assert.Contains(main.BtnOpenConnection, group)
        Assert.True(main.DatabaseRibbonPage.Visible)
    End Sub

    ' Load Selection, which loads the connections ticked in the list of saved ones, stands beside Load All Connections.
    <Fact>
    Public Sub LoadSelectionStandsInTheDatabasePagesConnectionsGroup()
        Dim main = ViewRunTests.DefaultMain()
        Assert.Contains(main.BtnLoadSelection, main.RibbonPageGroupConnections.ItemLinks.Cast(Of DevExpress.XtraBars.BarItemLink)().Select(Function(l) l.Item))
    End Sub

    ' A MySQL login whose password holds a semicolon and an equals sign opens: the password is passed whole.
    <Fact>
    Public Sub AMySqlLoginWhosePasswordHoldsASemicolonOpens()
        Const user = "conn_tests_semicolon", password = "pa;ss=word"
        Using con As New MySql.Data.MySqlClient.MySqlConnection($"Server={MariaDb.Server};Uid={MariaDb.User};Pwd={MariaDb.Password}")
            con.Open()
            Using cmd = con.CreateCommand()
                cmd.CommandText = $"DROP USER IF EXISTS '{user}'@'localhost'; CREATE USER '{user}'@'localhost' IDENTIFIED BY @password"
                cmd.Parameters.AddWithValue("@password", password)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        GlobalVars.AppConnections.AddConnection("ConnTests", "MySQL", "information_schema", MariaDb.Server, user, password, False, "3306", "", False, "", False)
        Assert.True(GlobalVars.AppConnections.OpenConnection("ConnTests"), GlobalVars.AppConnections.ReturnConnection("ConnTests").ConnectionError)
    End Sub

    ' A command table whose SQL spans lines (a line without "!!") still leaves every command table of the connection listed.
    <Fact>
    Public Sub EachCommandTableIsListedWhenOneHoldsALineWithoutSeparators()
        Dim main = ViewRunTests.DefaultMain()
        Dim unused = main.Handle
        GlobalVars.RunInfo = New CurrentInfo()
        GlobalVars.VDMSettings.CommandTablesDirectoryRaw = home & "/"
        Dim folder = Path.Combine(home, "Command Tables", "ConnTests")
        Directory.CreateDirectory(folder)
        File.WriteAllLines(Path.Combine(folder, "Names.vdmct"), {"!!Description!!All names", "!!CommandString!!SELECT id, name", "FROM customers"})
        File.WriteAllLines(Path.Combine(folder, "Totals.vdmct"), {"!!Description!!Order totals", "!!CommandString!!SELECT SUM(amount) FROM orders"})
        GlobalVars.AppConnections.AddConnection("ConnTests", "MySQL", "conn_tests", MariaDb.Server, MariaDb.User, MariaDb.Password, False, "3306", "", False, "", False)
        main.tvFiles.Nodes.Clear()
        PopulateTables.ReloadExpressions(GlobalVars.AppConnections.ReturnConnection("ConnTests"), Nothing)
        Dim commandTables = main.tvFiles.Nodes.Cast(Of DevExpress.XtraTreeList.Nodes.TreeListNode)().First(Function(n) CStr(n.GetValue(0)) = "@CommandTables")
        Assert.Equal({"Names|All names", "Totals|Order totals"}, commandTables.Nodes.Cast(Of DevExpress.XtraTreeList.Nodes.TreeListNode)().Select(Function(n) n.GetValue(0) & "|" & n.GetValue(1)).OrderBy(Function(n) n))
    End Sub

    ' A dynamic IN list whose query gives an empty (NULL) value first: adding it together with the value below it adds that value.
    <Fact>
    Public Sub AddingADynamicInListsSelectedValuesPassesOverAnEmptyOne()
        Dim unused = ViewRunTests.DefaultMain().Handle
        GlobalVars.RunInfo = New CurrentInfo()
        GlobalVars.AppConnections.AddConnection("ConnTests", "MySQL", "conn_tests", MariaDb.Server, MariaDb.User, MariaDb.Password, False, "3306", "", False, "", False)
        Assert.True(GlobalVars.AppConnections.OpenConnection("ConnTests"))
        GlobalVars.AppConnections.SetConnection("ConnTests")
        Dim view As New ViewInfo()
        view.Parameters.Add(New ViewParameter With {.Name = "?Names", .Type = "IN", .DataType = "String", .Dynamic = True, .DynamicQuery = "SELECT NULL AS name UNION ALL SELECT 'Ada'", .PromptPage = 1})
        Using wizard As New ParameterWizard()
            wizard.CurrentReport = view
            wizard.InitializeWizard()
            Dim box = wizard.Controls.Find("Names", True).Single()
            Dim values = CType(CType(box.Controls("ValueList"), DevExpress.XtraGrid.GridControl).MainView, DevExpress.XtraGrid.Views.Base.ColumnView)
            values.SelectRow(0)
            values.SelectRow(1)
            GetType(ParameterWizard).GetMethod("AddListBoxItemBound", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(wizard, {box.Controls("SelectedList"), EventArgs.Empty})
            Assert.Equal({"Ada"}, CType(box.Controls("SelectedList"), DevExpress.XtraEditors.ListBoxControl).Items.Cast(Of Object)().Select(Function(i) i.ToString()))
        End Using
    End Sub

    ' A prompt enabled by another parameter's value, where that parameter has no object identifier: Next shows it once the value is typed.
    <Fact>
    Public Sub APromptEnabledByAParameterWithoutObjectIdentifierShowsOnNext()
        Dim unused = ViewRunTests.DefaultMain().Handle
        GlobalVars.RunInfo = New CurrentInfo()
        Dim view As New ViewInfo()
        view.Parameters.Add(New ViewParameter With {.Name = "?Region", .Type = "Value", .DataType = "String", .ObjectIdentifier = "", .Order = 1, .PromptPage = 1})
        view.Parameters.Add(New ViewParameter With {.Name = "?City", .Type = "Value", .DataType = "String", .EnabledByParameter = "Region", .ParameterValue = "West", .Order = 2, .PromptPage = 2})
        view.NumberOfParameterPages = 2
        Using wizard As New ParameterWizard()
            wizard.CurrentReport = view
            wizard.InitializeWizard()
            wizard.Controls.Find("Region", True).Single().Text = "West"
            wizard.WizardControl1.ClickNext()
            Assert.Single(wizard.Controls.Find("City", True))
        End Using
    End Sub

    ' A String prompt typed as O'Brien is quoted for the statement with its own quote doubled.
    <Fact>
    Public Sub AStringPromptTypedWithAQuoteKeepsItInTheQuotedValue()
        Dim unused = ViewRunTests.DefaultMain().Handle
        GlobalVars.RunInfo = New CurrentInfo()
        Dim view As New ViewInfo()
        view.Parameters.Add(New ViewParameter With {.Name = "?Customer?", .Type = "Value", .DataType = "String", .ObjectIdentifier = "'", .Order = 1, .PromptPage = 1})
        Using wizard As New ParameterWizard()
            wizard.CurrentReport = view
            wizard.InitializeWizard()
            Dim box = wizard.Controls.Find("Customer", True).Single()
            box.Text = "O'Brien"
            GetType(ParameterWizard).GetMethod("SetTextEditParameterValue", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(wizard, {box})
            Assert.Equal("'O''Brien'", view.Parameters(0).Value)
        End Using
    End Sub

    ' Prompt pages may leave gaps: with parameters on pages 1 and 3, the page count stays 3 when it is set again, as VDMMain.18 does on each merge.
    <Fact>
    Public Sub APageCountAboveTheParameterCountStaysWhenSetAgain()
        Dim view As New ViewInfo()
        view.Parameters.Add(New ViewParameter With {.Name = "?Region", .PromptPage = 1})
        view.Parameters.Add(New ViewParameter With {.Name = "?City", .PromptPage = 3})
        view.NumberOfParameterPages = 3
        view.NumberOfParameterPages = 3
        Assert.Equal(3, view.NumberOfParameterPages)
    End Sub

    ' Import Fields of a command table runs its SELECT and lists the columns; OK writes them to the .vdmct.
    <Fact>
    Public Sub ImportFieldsOfACommandTableListsItsColumnsAndOkSavesThem()
        Dim unused = ViewRunTests.DefaultMain().Handle
        GlobalVars.RunInfo = New CurrentInfo()
        GlobalVars.VDMSettings.CommandTablesDirectoryRaw = home & "/"
        GlobalVars.AppConnections.AddConnection("ConnTests", "MySQL", "conn_tests", MariaDb.Server, MariaDb.User, MariaDb.Password, False, "3306", "", False, "", False)
        Assert.True(GlobalVars.AppConnections.OpenConnection("ConnTests"))
        GlobalVars.AppConnections.SetConnection("ConnTests")
        GlobalVars.CmdTable = New CommandTable With {.TableName = "Names"}
        GlobalVars.CmdTable.Show()
        GlobalVars.CmdTable.TxtCommandText.Text = "SELECT id, name FROM customers"
        GlobalVars.CmdTable.BtnImportFields.PerformClick()
        Dim until = DateTime.Now.AddSeconds(20)
        While GlobalVars.CmdTable.LstValues.Items.Count = 0 AndAlso DateTime.Now < until
            Application.DoEvents()
        End While
        GlobalVars.CmdTable.BtnOkay.PerformClick()
        Assert.Equal({"!!CommandField!!id||||||Integer||", "!!CommandField!!name||||||String||"}, File.ReadLines(Path.Combine(home, "Command Tables", "ConnTests", "Names.vdmct")).Take(2))
    End Sub

    ' The agency performance by client report prints 56-line pages: 5 heading lines, then a client's current, YTD and
    ' TTD lines and a blank line each; a full page ends with its last client's TTD line. Each client gets a row.
    <Fact>
    Public Sub EveryClientOfAFullAgencyPerformancePageGetsARow()
        Dim lines As New List(Of String) From {"AGENCY PERFORMANCE BY CLIENT", "MONTH END 03/31/2024  DB MAIN".PadRight(131), "", "", ""}
        For client = 1 To 13
            lines.AddRange({("C" & client).PadRight(11) & "CLIENT " & client, "", "", ""}.Select(Function(l) l.PadRight(131)))
        Next
        lines.RemoveAt(lines.Count - 1) ' the page is full: the last client's blank line would be line 57
        lines.AddRange({"AGENCY PERFORMANCE BY CLIENT", "MONTH END 03/31/2024  DB MAIN".PadRight(131), "", "", ""})
        lines.AddRange({"C14".PadRight(11) & "CLIENT 14", "", "", ""}.Select(Function(l) l.PadRight(131)))
        lines.AddRange({"AGENCY TOTALS", "".PadRight(131), "".PadRight(131), "".PadRight(131)})
        Dim report = Path.Combine(home, "agency.txt")
        IO.File.WriteAllLines(report, lines)

        Dim templates = GetType(VDMMain).Assembly.GetType("TemplateProcessing")
        Dim tables = CType(templates.GetMethod("ProcessTemplates").Invoke(Nothing, {"OBDAVIO_AgencyPerfByClient_Short", New List(Of Integer), True, "Single", report, Nothing, "", False, "", Nothing, False, False}), List(Of DataTable))
        Assert.Equal(Enumerable.Range(1, 14).Select(Function(c) "C" & c), tables(0).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("ClientID"))))
    End Sub

    ' With schema prefixing, favourites of two schemas show two schema nodes side by side, each with its own table.
    <Fact>
    Public Sub FavoritesOfTwoSchemasShowEachSchemaBesideTheOther()
        GlobalVars.VDMSettings.FavoriteTablesDirectoryRaw = home & "/"
        Dim main = ViewRunTests.DefaultMain()
        Dim unused = main.Handle
        GlobalVars.AppConnections.AddConnection("Fav", "MySQL", "fav", MariaDb.Server, MariaDb.User, MariaDb.Password, False, "3306", "", False, "", True)
        File.WriteAllLines(Path.Combine(home, "Fav_FAVORITES"), {"sales.orders", "hr.staff"})

        PopulateTables.ShowFavorites("Fav", Nothing)

        Dim roots = main.tvFiles.Nodes.Cast(Of DevExpress.XtraTreeList.Nodes.TreeListNode)().ToList()
        Assert.Equal({"sales", "hr"}, roots.Select(Function(n) CStr(n.GetValue(0))))
        Assert.Equal({"staff"}, roots(1).Nodes.Cast(Of DevExpress.XtraTreeList.Nodes.TreeListNode)().Select(Function(n) CStr(n.GetValue(0))))
    End Sub

    ' Remove from Favorites keeps the favourites another user added to the connection's file since the tree was loaded.
    <Fact>
    Public Sub RemovingAFavouriteKeepsTheOnesAnotherUserAdded()
        GlobalVars.VDMSettings.FavoriteTablesDirectoryRaw = home & "/"
        Dim main = ViewRunTests.DefaultMain()
        Dim unused = main.Handle
        GlobalVars.AppConnections.AddConnection("Fav", "MySQL", "fav", MariaDb.Server, MariaDb.User, MariaDb.Password, False, "3306", "", False, "", False)
        GlobalVars.AppConnections.SelectedConnection = "Fav"
        File.WriteAllLines(Path.Combine(home, "Fav_FAVORITES"), {"orders", "staff"})
        GlobalVars.FavoriteTables = GlobalVars.GetFavorites("Fav")
        File.WriteAllLines(Path.Combine(home, "Fav_FAVORITES"), {"customers", "orders", "staff"})
        main.tvFiles.Nodes.Clear()
        Dim node = main.tvFiles.AppendNode(New Object() {"orders"}, Nothing)
        main.tvFiles.Selection.Set(node)
        GetType(VDMMain).GetField("NodeClicked", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(main, node)

        GetType(VDMMain).GetMethod("RemoveFromFavorites", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(main, Nothing)

        Assert.Equal({"customers", "staff"}, File.ReadAllLines(Path.Combine(home, "Fav_FAVORITES")))
    End Sub

    ' A Datasent connection reopens each time it is asked: each success leaves the reopen list and starts its attempt
    ' count afresh, so the attempt limit never drops it.
    <Fact>
    Public Sub ADatasentConnectionReopensEachTime()
        GlobalVars.VDMSettings.ConnectionAttemptLimit = 2
        GlobalVars.AppConnections.AddConnection("Sent", "Datasent", "", "", "", "", False, "", "", False, "", False)
        For I As Integer = 1 To 3
            Assert.True(GlobalVars.AppConnections.ReOpenConnection("Sent"))
        Next
        Assert.False(GlobalVars.AppConnections.Connecting)
    End Sub

    ' A drill-down on a pivot cell whose row is a date sends the DeepSee service the date's member key, not the date
    ' text the pivot shows.
    <Fact>
    Public Sub ADrillDownOnADateRowFiltersOnTheDatesMemberKey()
        Dim sent As New Text.StringBuilder()
        Dim service = AnsweringService("{""Info"":{},""Result"":{""Cubes"":[],""children"":[]}}", sent)
        Try
            Dim main = ViewRunTests.DefaultMain()
            Dim unused = main.Handle
            GlobalVars.RunInfo = New CurrentInfo()
            GlobalVars.RunInfo.ReturnView.MDXCube = "Sales"
            GlobalVars.AppConnections.AddConnection("Cube", "InterSystems DeepSee", "", $"http://127.0.0.1:{CType(service.LocalEndpoint, Net.IPEndPoint).Port}/", "u", "p", False, "", "", False, "", False)
            Assert.True(GlobalVars.AppConnections.OpenConnection("Cube"))
            GlobalVars.AppConnections.SetConnection("Cube")
            GlobalVars.AppConnections.ReturnConnection("Cube").DSRowGroup = New List(Of PELLANIA.RowGroup) From {New PELLANIA.RowGroup With {.Caption = "2024-01-31", .MKey = "20240131"}}
            main.TLRowGroups.Nodes.Clear()
            main.TLRowGroups.AppendNode({"DaySold", "[DateOfSale].[Actual].[DaySold]"}, Nothing)
            Dim table As New DataTable()
            table.Columns.Add("DaySold")
            table.Columns.Add("Amount", GetType(Decimal))
            table.Rows.Add("2024-01-31", 5D)
            main.PivotCubePreview.Fields.Clear()
            main.PivotCubePreview.Fields.AddRange({New DevExpress.XtraPivotGrid.PivotGridField("DaySold", DevExpress.XtraPivotGrid.PivotArea.RowArea), New DevExpress.XtraPivotGrid.PivotGridField("Amount", DevExpress.XtraPivotGrid.PivotArea.DataArea)})
            main.PivotCubePreview.DataSource = table
            Dim cell = GetType(DevExpress.XtraPivotGrid.PivotGridControl).GetMethod("CellInfo", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(main.PivotCubePreview, {0, 0})
            GetType(VDMMain).GetMethod("PivotCubePreview_CellDoubleClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(main, {main.PivotCubePreview, cell})
            SyncLock sent : Assert.Contains("%FILTER [DateOfSale].[Actual].[DaySold].&[20240131]", sent.ToString()) : End SyncLock
        Finally
            service.Stop()
        End Try
    End Sub

End Class
