' Web publishing: 003's web client (WRServices) against stubs/WebReports, which each test starts on a free port over a MariaDB database.
Public Class WebReportsTests
    Implements IDisposable

    Private ReadOnly data As String = Path.Combine(Path.GetTempPath(), "vdm-web-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly savedSettings As Settings = GlobalVars.VDMSettings
    Private ReadOnly server As Process
    Private ReadOnly url As String

    Public Sub New()
        MariaDb.CreateDatabase("webreports", "CREATE TABLE customers (id INT PRIMARY KEY, name VARCHAR(40), city VARCHAR(40))", "INSERT INTO customers VALUES (1, 'Ada', 'Oslo'), (2, 'Bo', 'Rome')")
        Dim port = FreePort()
        url = $"http://127.0.0.1:{port}"
        server = StartStandIn("stubs/WebReports/bin/Debug/net48/WebReports.exe", port, $"--user ada --password s3cret --apikey k1 --data ""{data}"" --connection ""Sales=Server={MariaDb.Server};Uid={MariaDb.User};Pwd={MariaDb.Password};Database=webreports""")
        GlobalVars.VDMSettings = New Settings()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
        server.WaitForExit()
        Directory.Delete(data, True)
        GlobalVars.VDMSettings = savedSettings
    End Sub

    ''' The web connection as the logon wizard makes it: the service's address, user, password, API key and its connection name.
    Private Function WebConnection(password As String) As ConnectionSchema
        Dim con As New ConnectionSchema With {.ConnectionName = "Web"}
        con.DConnection.Type = "QuaneVo"
        con.DConnection.Server = url
        con.DConnection.UserName = "ada"
        con.DConnection.Password = password
        con.DConnection.APIKey = "k1"
        con.DConnection.Database = "Sales"
        Return con
    End Function

    <Fact>
    Public Sub AViewIsPublishedListedAndOpenedAgainOverTheWebConnection()
        Dim con = WebConnection("s3cret")
        Assert.Equal("Success", WRServices.WROpenConnection(con, True))
        Dim tables = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(WRServices.WRGetSchema(con, "Tables").Result)
        Assert.Contains(tables.Rows.Cast(Of DataRow)(), Function(r) r("TABLE_SCHEMA") = "webreports" AndAlso r("TABLE_NAME") = "customers")
        Assert.Equal("Ada", QuaneVoTableReader.Read(WRServices.WRStandardQuery(con.DConnection, "SELECT name FROM customers WHERE city = 'Oslo'", con.client)).Rows.Cast(Of DataRow)().Single()("name"))

        Dim view = "!!Version!!7.0.0" & vbCrLf & "!!AdvancedDetails!!SELECT name FROM customers" & vbCrLf
        Assert.Equal("Success", WRServices.WRPublishReport(con, view, "/views/Oslo.vdm"))
        Assert.Equal("Oslo.vdm", QuaneVoTableReader.Read(WRServices.WRViewReports(con)).Rows.Cast(Of DataRow)().Single()("ViewName"))
        Assert.Equal(view, WRServices.WROpenReport(con, "Oslo.vdm").Result)
    End Sub

    ''' MCP's QuaneVo client (list_quanevo_views, pull_quanevo_view) lists a published view by a name that OpenReport opens.
    <Fact>
    Public Sub McpsQuaneVoClientListsAPublishedViewByTheNameItOpens()
        Dim con = WebConnection("s3cret")
        Assert.Equal("Success", WRServices.WROpenConnection(con, True))
        Dim view = "!!Version!!7.0.0" & vbCrLf & "!!AdvancedDetails!!SELECT name FROM customers" & vbCrLf
        Assert.Equal("Success", WRServices.WRPublishReport(con, view, "/views/Oslo.vdm"))

        Dim client As New VdmMcpQuaneVoClient(con.DConnection, "")
        Dim catalog = client.ListAsync("", 0, 25, Sub() Return, Threading.CancellationToken.None).Result
        Assert.Equal(1, CInt(catalog.total))
        Assert.Equal("Oslo.vdm", catalog.views(0).report_name)
        Assert.Equal(view, client.OpenAsync(catalog.views(0).report_name, Sub() Return, Threading.CancellationToken.None).Result)
    End Sub

    ''' Publish to Web Reports with two views checked, the first gone from disk since it was picked: the other is
    ''' still published (the read of the first ended the whole upload).
    <Fact>
    Public Sub APublishedViewThatCannotBeReadLeavesTheOtherViewsPublished()
        Dim profiles = data & "-profiles"
        GlobalVars.VDMSettings.ProfilesDirectoryRaw = profiles & "/"
        Directory.CreateDirectory(Path.Combine(profiles, "Connections"))
        Dim des As New VDM.Simple3Des(Environment.MachineName & "-XrO0VtQa*$2")
        File.WriteAllLines(Path.Combine(profiles, "Connections", "Web.vdmcp"),
                           {"!!Server!!" & des.EncryptData(url), "!!Database!!" & des.EncryptData("Sales"), "!!DatabaseLoginUserName!!" & des.EncryptData("ada"),
                            "!!DatabaseLoginPassword!!" & des.EncryptData("s3cret"), "!!DSCXValue!!" & des.EncryptData("k1"), "!!ConnectionType!!" & des.EncryptData("QuaneVo")})
        Dim good = Path.Combine(profiles, "Oslo.vdm")
        File.WriteAllText(good, "!!Version!!7.0.0" & vbCrLf & "!!AdvancedDetails!!SELECT name FROM customers" & vbCrLf)
        Try
            Using form As New WRPublish()
                form.Show()
                form.ChkListBoxConnections.SetItemChecked(0, True)
                For Each view In {Path.Combine(profiles, "Gone.vdm"), good}
                    form.ChkListBoxViews.Items.Add(New DevExpress.XtraEditors.Controls.CheckedListBoxItem With {.Value = view, .CheckState = CheckState.Checked})
                Next

                form.BtnUpload.PerformClick()
            End Using

            Dim con = WebConnection("s3cret")
            Assert.Equal("Success", WRServices.WROpenConnection(con, True))
            Assert.Equal("Oslo.vdm", QuaneVoTableReader.Read(WRServices.WRViewReports(con)).Rows.Cast(Of DataRow)().Single()("ViewName"))
        Finally
            Directory.Delete(profiles, True)
        End Try
    End Sub

    ''' The window with the web connection opened and set, as the logon wizard and Open Connection leave it.
    Private Function OpenedWebConnection() As VDMMain
        Dim main = ViewRunTests.DefaultMain()
        Dim unused = main.Handle
        GlobalVars.CommandLineArgs = New String() {}
        GlobalVars.RunInfo = New CurrentInfo()
        ' A new view has no client-side sort (ResetForm clears it); another test's view may have left one.
        GlobalVars.ClientSideSortStatement = ""
        GlobalVars.AppConnections = New ApplicationConnections()
        GlobalVars.AppConnections.AddConnection(WebConnection("s3cret"))
        Assert.True(GlobalVars.AppConnections.OpenConnection("Web"))
        GlobalVars.AppConnections.SetConnection("Web")
        Return main
    End Function

    ''' A search of the customers on the web connection brings the service's rows to the results.
    Private Shared Sub SearchesTheCustomers(main As VDMMain)
        main.txtSQLAdvancedDetails.Text = "SELECT name, city FROM customers"
        main.chkUseAdvancedQuery.Checked = True
        main.SearchVDMView()
        Do While GlobalVars.AppConnections.SearchInProgress OrElse Not main.btnSearch.Enabled
            Application.DoEvents()
        Loop

        Assert.Equal({"Ada|Oslo", "Bo|Rome"}, GlobalVars.AppConnections.BindingTable.AsEnumerable().Select(Function(r) r("name") & "|" & r("city")))
    End Sub

    ''' A view's search on the web connection: the table's fields, the connection test and the query go through the service, its rows reach the results.
    <Fact>
    Public Sub AViewOnTheWebConnectionSearchesThroughTheService()
        Dim main = OpenedWebConnection()
        Dim customers = main.tvFiles.AppendNode(New Object() {"customers"}, Nothing)
        If Not GlobalVars.AppConnections.Closed("Web") Then PopulateTables.PopulateTableColumns(GlobalVars.AppConnections.ReturnConnection("Web"), customers, "", "customers")
        Assert.Equal({"""id""", """name""", """city"""}, customers.Nodes.Cast(Of DevExpress.XtraTreeList.Nodes.TreeListNode)().Select(Function(n) CStr(n.GetValue(0))))
        SearchesTheCustomers(main)
    End Sub

    ''' After the heartbeat's tick (TmrHeartbeat, each Heartbeat Duration) the web connection is free again and a search on it brings its rows.
    <Fact>
    Public Sub AfterTheHeartbeatAViewOnTheWebConnectionStillSearches()
        Dim main = OpenedWebConnection()
        Dim con = GlobalVars.AppConnections.ReturnConnection("Web")
        Dim context = Threading.SynchronizationContext.Current
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Try
            GetType(VDMMain).GetMethod("TmrHeartbeat_Tick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(main, {main.TmrHeartbeat, EventArgs.Empty})
            ' until the connection has stayed free for a second (the heartbeat's test, then its reopen)
            Dim until = Date.Now.AddSeconds(20), free = Date.MaxValue
            While Date.Now < until AndAlso (free = Date.MaxValue OrElse Date.Now < free.AddSeconds(1))
                If GlobalVars.AppConnections.ConnectionInUse(con) Then
                    free = Date.MaxValue
                ElseIf free = Date.MaxValue Then
                    free = Date.Now
                End If
                Application.DoEvents()
                Threading.Thread.Sleep(30)
            End While
        Finally
            Threading.SynchronizationContext.SetSynchronizationContext(context)
        End Try

        SearchesTheCustomers(main)
    End Sub

    <Fact>
    Public Sub AWrongPasswordIsRefusedWithTheServicesMessageAndNoTokenOpensNothing()
        Dim con = WebConnection("wrong")
        Assert.Equal("Invalid user name or password.", WRServices.WROpenConnection(con, True))
        Assert.Null(WRServices.WROpenReport(con, "Oslo.vdm").Result)
    End Sub
End Class
