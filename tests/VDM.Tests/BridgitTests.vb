' Bridgit AI's chat, the knowledge editor's index and the MCP server, through the
' program's own code; the chat answers come from the OpenAI stand-in (stubs/OpenAIServer) on a free loopback port.
Imports System.Net
Imports Microsoft.Extensions.AI

Public Class BridgitTests
    Implements IDisposable

    Private ReadOnly configHome As String = Path.Combine(Path.GetTempPath(), "vdm-bridgit-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly savedSettings As Settings = GlobalVars.VDMSettings
    Private standIn As Process

    Public Sub New()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", configHome)
        Directory.CreateDirectory(configHome)
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), "vdm-tests-registry"))
        GlobalVars.SetProcessID()
        GlobalVars.CommandLineArgs = New String() {}
        GlobalVars.VDMSettings = New Settings()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If standIn IsNot Nothing AndAlso Not standIn.HasExited Then standIn.Kill()
        GlobalVars.VDMSettings = savedSettings
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Nothing)
        Directory.Delete(configHome, True)
    End Sub

    ''' Starts the stand-in (built with All.slnx) and returns its address, ending in /.
    Private Function StartStandIn() As String
        Dim port = FreePort()
        standIn = StandIns.StartStandIn("stubs/OpenAIServer/bin/Debug/net48/OpenAIServer.exe", port)
        Return $"http://127.0.0.1:{port}/"
    End Function

    ''' The options read, then a saved MySQL-type profile for a MariaDB database, its items encrypted as OpenProfileCon reads them.
    Private Sub SaveMariaDbProfile(name As String, database As String)
        GlobalVars.GetVDMOptions()
        GlobalVars.VDMSettings.ProfilesDirectoryRaw = Path.Combine(configHome, "Profiles") & "/"
        Dim des As New VDM.Simple3Des(Environment.MachineName & "-XrO0VtQa*$2")
        Directory.CreateDirectory(Path.Combine(configHome, "Profiles", "Connections"))
        File.WriteAllLines(Path.Combine(configHome, "Profiles", "Connections", name & ".vdmcp"),
                           {"!!Server!!" & des.EncryptData(MariaDb.Server), "!!Database!!" & des.EncryptData(database), "!!DatabaseLoginUserName!!" & des.EncryptData(MariaDb.User),
                            "!!DatabaseLoginPassword!!" & des.EncryptData(MariaDb.Password), "!!TrustedConnection!!False", "!!ConnectionType!!" & des.EncryptData("MySQL")})
    End Sub

    ' The API key that the options keep encrypted with the machine's name reads back where that name is not plain ASCII.
    <Fact>
    Public Sub TheApiKeyEncryptedWithANonAsciiMachineNameReadsBack()
        Const pass = "Zürich-PC-XrO0VtQa*$2"
        Assert.Equal("sk-test", AES.AES_Decrypt(AES.AES_Encrypt("sk-test", pass), pass))
    End Sub

    <Fact>
    Public Sub AChatQuestionIsAnsweredByTheApiAtTheAddressTheOptionsName()
        Dim address = StartStandIn()
        Dim options = GlobalVars.VDMSettings.AppData & "\OPTIONS"
        Directory.CreateDirectory(Path.GetDirectoryName(options))
        File.WriteAllLines(options, {"VDM Options", "!!Bridgit_ApiBaseUrl!!" & address})
        GlobalVars.GetVDMOptions()
        GlobalVars.VDMSettings.Bridgit_APIKey = "sk-test"

        BridgitModelResolver.RegisterDefaultChatClient()
        Dim client = DirectCast(DevExpress.AIIntegration.AIExtensionsContainerDesktop.Default.GetService(GetType(IChatClient)), IChatClient)
        Dim reply = client.GetResponseAsync({New ChatMessage(ChatRole.User, "How many orders were placed last month?")}).Result

        Assert.Equal(address, GlobalVars.VDMSettings.Bridgit_ApiBaseUrl)
        Assert.Contains("How many orders were placed last month?", reply.Text)
    End Sub

    <Fact>
    Public Sub TheKnowledgeEditorOpensOnItsSqliteIndex()
        GlobalVars.GetVDMOptions()
        Dim index = Path.Combine(GlobalVars.VDMSettings.KnowledgeDirectory.Replace("\"c, "/"c), "Bridgit_Knowledge", "Bridgit_Knowledge.knowledge.index.db")
        ' As the MCP settings' Open Knowledge opens it: with the profile's report-builder instructions.
        Using editor As New KnowledgeEditorForm("Bridgit Knowledge", Function() "Answer from the orders table.")
            editor.Show()
            Dim until = DateTime.Now.AddSeconds(10)
            Do Until File.Exists(index) OrElse DateTime.Now > until
                Windows.Forms.Application.DoEvents()
            Loop
            Assert.Contains("Bridgit Knowledge", editor.Text)
        End Using

        Assert.True(File.Exists(index))
    End Sub

    ' An index saved before entries had description tokens still loads read-only, as MCP's retrieve reads it.
    <Fact>
    Public Sub AnOlderKnowledgeIndexLoadsReadOnly()
        Dim index = Path.Combine(configHome, "old.knowledge.index.db")
        Dim store As New KnowledgeRetrievalSqliteStore()
        store.SaveIndex(index, New KnowledgeRetrievalIndex With {.Entries = New List(Of KnowledgeRetrievalIndexEntry) From {New KnowledgeRetrievalIndexEntry With {.Category = "memory", .SourceId = "m1"}}})
        Using connection As New Microsoft.Data.Sqlite.SqliteConnection("Data Source=" & index & ";Pooling=False"), command = connection.CreateCommand()
            connection.Open()
            command.CommandText = "ALTER TABLE entries DROP COLUMN description_tokens_json;"
            command.ExecuteNonQuery()
        End Using
        Assert.Equal("m1", store.LoadIndex(index, Nothing, True).Entries.Single().SourceId)
    End Sub

    ' The Schema Refresh status item that Refresh Schema's prompt points to stands in the editor's status bar.
    <Fact>
    Public Sub TheKnowledgeEditorsStatusBarHoldsTheSchemaRefreshItem()
        GlobalVars.GetVDMOptions()
        Using editor As New KnowledgeEditorForm("Bridgit Status")
            Dim bar = DirectCast(editor.StatusBar, DevExpress.XtraBars.Ribbon.RibbonStatusBar)
            Assert.Contains(bar.ItemLinks.Cast(Of DevExpress.XtraBars.BarItemLink)(), Function(link) link.Item.Caption = "Knowledge Refresh: Ready")
        End Using
    End Sub

    ' The quick toolbar's Refresh on Schema Vocabulary ("Refresh Terms") refreshes the terms, and keeps Discovery SQL typed but not saved.
    <Fact>
    Public Sub TheKnowledgeEditorsRefreshTermsKeepsTheUnsavedDiscoverySql()
        GlobalVars.GetVDMOptions()
        Using editor As New KnowledgeEditorForm("Bridgit Terms")
            editor.Show()
            Dim field = Function(name As String) GetType(KnowledgeEditorForm).GetField(name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(editor)
            DirectCast(field("_schemaDiscoveryQueryTextEdit"), Control).Text = "SELECT 1"
            Dim tabs = DirectCast(field("_knowledgeTabs"), DevExpress.XtraTab.XtraTabControl)
            tabs.SelectedTabPage = tabs.TabPages.Cast(Of DevExpress.XtraTab.XtraTabPage)().First(Function(page) page.Text = "Schema Vocabulary")
            editor.Ribbon.QuickToolbarItemLinks.Cast(Of DevExpress.XtraBars.BarItemLink)().First(Function(link) link.Item.Caption = "Refresh Terms").Item.PerformClick()
            Windows.Forms.Application.DoEvents()
            Assert.Equal("SELECT 1", DirectCast(field("_schemaDiscoveryQueryTextEdit"), Control).Text)
        End Using
    End Sub

    ' A promoted query synced into its example report keeps the report's source SQL and its hash.
    <Fact>
    Public Sub SyncingAPromotedQueryKeepsTheSourceSqlOfItsExampleReport()
        Dim reports As New List(Of KnowledgeExampleReport) From {New KnowledgeExampleReport With {.Id = "r1", .Name = "Orders", .SqlTemplate = "SELECT * FROM orders", .SourceSqlTemplate = "SELECT * FROM orders", .SourceSqlSha256 = "AB12"}}
        ConnectionKnowledgeStore.SyncPromotedExampleReport(reports, New KnowledgeSuccessfulQuery With {.IsPromotedToExampleReport = True, .PromotedExampleReportId = "r1", .Sql = "SELECT id FROM orders"})
        Assert.Equal({"SELECT id FROM orders", "SELECT * FROM orders", "AB12"}, {reports(0).SqlTemplate, reports(0).SourceSqlTemplate, reports(0).SourceSqlSha256})
    End Sub

    ' A join rule saved the other way round from a stored one is a rule of its own, not merged into it.
    <Fact>
    Public Sub AJoinRuleSavedTheOtherWayRoundIsAddedBesideTheStoredOne()
        Dim rules As New List(Of KnowledgeJoinRule) From {ConnectionKnowledgeStore.CreateJoinRuleForPaths("Shop", "orders", "customer_id", "customers", "customer_id", "INNER JOIN", True)}
        ConnectionKnowledgeStore.UpsertJoinRule(rules, ConnectionKnowledgeStore.CreateJoinRuleForPaths("Shop", "customers", "customer_id", "orders", "customer_id", "INNER JOIN", False))
        Assert.Equal({"orders>customers", "customers>orders"}, rules.Select(Function(rule) rule.FromTable & ">" & rule.ToTable))
    End Sub

    ' Two saved queries with a comment on their first line and different tables after it stay two queries.
    <Fact>
    Public Sub SavedQueriesThatDifferAfterACommentLineStayTwoQueries()
        Dim queries As New List(Of KnowledgeSuccessfulQuery)
        ConnectionKnowledgeStore.UpsertSuccessfulQuery(queries, New KnowledgeSuccessfulQuery With {.Sql = "SELECT name -- who" & vbLf & "FROM customers"})
        ConnectionKnowledgeStore.UpsertSuccessfulQuery(queries, New KnowledgeSuccessfulQuery With {.Sql = "SELECT name -- who" & vbLf & "FROM suppliers"})
        Assert.Equal(2, queries.Count)
    End Sub

    ' Import From VDM with no OpenAI key says why it imported nothing: a person picks a view in its dialog and reads the message.
    <Fact>
    Public Sub ImportFromVdmWithoutAnApiKeySaysWhy()
        GlobalVars.GetVDMOptions()
        Dim root = Path.Combine(configHome, "Views")
        VdmMcpQueryViewStore.Save(root, "Bridgit Import", "SELECT name FROM customers", "Names", "2026.11.10.0")
        Dim said As String = Nothing
        Using editor As New KnowledgeEditorForm("Bridgit Import"), person As New Timer With {.Interval = 100, .Enabled = True}
            AddHandler person.Tick, Sub()
                                        For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Visible).ToList()
                                            If f.GetType().Name = "DialogForm" Then
                                                f.Controls.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = Path.Combine(root, "Names.vdm")
                                                f.Controls.OfType(Of Button)().First(Function(b) b.Text = "Open").PerformClick()
                                            ElseIf f.Text = "Knowledge" Then
                                                said = CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f))
                                                f.Close()
                                            End If
                                        Next
                                    End Sub
            editor.Show()
            DirectCast(GetType(KnowledgeEditorForm).GetField("_importExampleReportsBarButton", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(editor), DevExpress.XtraBars.BarItem).PerformClick()
            Dim until = DateTime.Now.AddSeconds(10)
            Do While said Is Nothing AndAlso DateTime.Now < until
                Application.DoEvents()
            Loop
        End Using
        Assert.Equal("Add an OpenAI API key in VDM Settings under Bridgit AI before importing example reports.", said)
    End Sub

    ''' MCP settings saved as Settings > MCP saves them: the MariaDB profile enabled, started with VDM.
    Private Function SaveMcpSettings(port As Integer, token As String) As String
        MariaDb.CreateDatabase("bridgit_mcp", "CREATE TABLE orders (order_id INT PRIMARY KEY, customer VARCHAR(40))", "INSERT INTO orders VALUES (1, 'Ada'), (2, 'Bo')")
        SaveMariaDbProfile("BridgitMcp", "bridgit_mcp")
        Dim settingsDirectory = Path.Combine(configHome, "MCP")
        Call New VdmMcpSettingsStore(settingsDirectory).Save(New VdmMcpSettings With {.Port = port, .Token = token, .StartWithVdm = True,
            .Profiles = New Dictionary(Of String, VdmMcpAccessLevel)(StringComparer.OrdinalIgnoreCase) From {{"BridgitMcp", VdmMcpAccessLevel.ReadOnlyQueries}}})
        Return settingsDirectory
    End Function

    <Fact>
    Public Sub SavedMcpSettingsStartTheServerAndExecuteQueryReturnsTheRows()
        Dim port = FreePort()
        Dim token = VdmMcpSettings.NewToken()
        Dim settingsDirectory = SaveMcpSettings(port, token)
        ' Behind the licence check, as a try steps behind it: a good licence in memory.
        WithMcpServer(settingsDirectory, Sub()
            Dim post = Function(body As String)
                           Using web As New WebClient()
                               web.Headers("Authorization") = "Bearer " & token
                               web.Headers("Content-Type") = "application/json"
                               web.Headers("Accept") = "application/json, text/event-stream"
                               Return web.UploadString($"http://127.0.0.1:{port}/mcp", body)
                           End Using
                       End Function
            Assert.Contains("""serverInfo""", post("{""jsonrpc"":""2.0"",""id"":1,""method"":""initialize"",""params"":{""protocolVersion"":""2025-06-18"",""capabilities"":{},""clientInfo"":{""name"":""test"",""version"":""1""}}}"))
            Assert.Contains("""execute_query""", post("{""jsonrpc"":""2.0"",""id"":2,""method"":""tools/list""}"))
            Dim rows = post("{""jsonrpc"":""2.0"",""id"":3,""method"":""tools/call"",""params"":{""name"":""execute_query"",""arguments"":{""connection_id"":""BridgitMcp"",""sql"":""SELECT customer FROM orders ORDER BY order_id""}}}")
            Assert.Contains("""returned_rows"":2", rows)
            Assert.Contains("[""Ada""],[""Bo""]", rows)
        End Sub)
    End Sub

    <Fact>
    Public Sub RefreshSchemaOnAnEnabledProfileListsItsTables()
        Dim port = FreePort()
        Dim token = VdmMcpSettings.NewToken()
        Dim settingsDirectory = SaveMcpSettings(port, token)
        WithMcpServer(settingsDirectory, Sub()
            Dim refreshed = CallTool(port, token, "refresh_schema", "")
            Assert.Contains("\u0022schema_source\u0022:\u0022live_provider_schema\u0022", refreshed)
            ' Its MCP retrieval index is prepared, awaiting a client embedding model.
            Assert.Contains("\u0022status\u0022:\u0022awaiting_embedding_model\u0022", refreshed)
        End Sub)
    End Sub

    <Fact>
    Public Sub RefreshSchemaPutsTheCapturedTablesAndColumnsInTheExternalKnowledgeDocuments()
        Dim port = FreePort()
        Dim token = VdmMcpSettings.NewToken()
        Dim settingsDirectory = SaveMcpSettings(port, token)
        ' Knowledge shared with Browse, as Settings > MCP saves it.
        Dim store As New VdmMcpSettingsStore(settingsDirectory)
        Dim settings = store.Load()
        settings.KnowledgeAccess = VdmMcpKnowledgeAccess.Browse
        store.Save(settings)
        WithMcpServer(settingsDirectory, Sub()
            CallTool(port, token, "refresh_schema", "")
            Dim revision = Text.RegularExpressions.Regex.Match(CallTool(port, token, "get_external_knowledge_status", ""), "expected_index_revision\\u0022:\\u0022(\w+)").Groups(1).Value
            Dim listed = CallTool(port, token, "list_external_knowledge_documents", ",""expected_index_revision"":""" & revision & """")
            ' The live capture's table and each of its columns, from the captured metadata.
            Assert.Contains("bridgit_mcp.orders\u0022", listed)
            Assert.Contains("bridgit_mcp.orders|order_id", listed)
            Assert.Contains("bridgit_mcp.orders|customer", listed)
        End Sub)
    End Sub

    <Fact>
    Public Sub ASchemaRefreshedBeforeARestartIsServedAfterItWithoutANewRefresh()
        Dim port = FreePort()
        Dim token = VdmMcpSettings.NewToken()
        Dim settingsDirectory = SaveMcpSettings(port, token)
        ' The first start refreshes; the second, as after VDM is started again, only reads.
        For Each refresh In {True, False}
            WithMcpServer(settingsDirectory, Sub()
                If refresh Then CallTool(port, token, "refresh_schema", "")
                Assert.Contains("\u0022schema_source\u0022:\u0022live_provider_schema\u0022", CallTool(port, token, "get_connection_info", ""))
            End Sub)
        Next
    End Sub

    <Fact>
    Public Sub ARefreshThroughTheSavedDiscoveryQueryGivesKnowledgeItsCatalogAndJoinRules()
        Dim port = FreePort()
        Dim token = VdmMcpSettings.NewToken()
        Dim settingsDirectory = SaveMcpSettings(port, token)
        ' Knowledge Manage, as Start MCP in Settings > MCP gives an enabled profile.
        Dim store As New VdmMcpSettingsStore(settingsDirectory)
        Dim settings = store.Load()
        settings.UseEnabledProfiles()
        store.Save(settings)
        Dim value = Function(answer As String, name As String) Text.RegularExpressions.Regex.Match(answer, "\\u0022" & name & "\\u0022:\\u0022(\w+)").Groups(1).Value
        Dim sql = ",""schema_sql"":""SELECT TABLE_SCHEMA AS SchemaName, TABLE_NAME AS TableName, COLUMN_NAME AS ColumnName FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = 'bridgit_mcp'"",""join_sql"":""SELECT 'orders' AS FromTable, 'customer' AS FromColumn, 'orders' AS ToTable, 'order_id' AS ToColumn"""
        WithMcpServer(settingsDirectory, Sub()
            Dim revision = value(CallTool(port, token, "get_schema_discovery_settings", ""), "expected_revision")
            Dim test = value(CallTool(port, token, "test_schema_discovery_query", sql), "test_id")
            CallTool(port, token, "save_schema_discovery_query", sql & ",""expected_revision"":""" & revision & """,""test_id"":""" & test & """")
            Dim refreshed = CallTool(port, token, "refresh_schema", "")
            Assert.Contains("\u0022preferred_join_rules_processed\u0022:1", refreshed)
            Assert.Contains("\u0022maintenance_has_discovery_catalog\u0022:true", refreshed)
            ' A second refresh updates the rule it found before, rather than adding a duplicate that is quarantined.
            CallTool(port, token, "refresh_schema", "")
            Assert.Contains("\u0022total_issues\u0022:0", CallTool(port, token, "get_knowledge_health", ""))
        End Sub)
    End Sub

    <Fact>
    Public Sub TheFinishedReportInstructionsToolAnswersWithItsCapabilities()
        Dim port = FreePort()
        Dim token = VdmMcpSettings.NewToken()
        Dim settingsDirectory = SaveMcpSettings(port, token)
        WithMcpServer(settingsDirectory, Sub()
            Dim instructions = CallTool(port, token, "get_finished_report_instructions", "")
            ' The capabilities read XRLabel's Padding from "0, 0, 0, 0" through its TypeConverter.
            Assert.Contains("# Native Report Capabilities", instructions)
            Assert.Contains("paddingValues", instructions)
        End Sub)
    End Sub

    ' Starts the program's MCP server on the saved settings as Start MCP does, behind a good licence, runs the test and stops it.
    Private Shared Sub WithMcpServer(settingsDirectory As String, test As Action)
        GlobalVars.VDMSettings.VDMLicense.BadLicense = False
        Dim server As New VdmMcpServer
        server.ApplicationTools = New VdmMcpApplicationService(server.SchemaService)
        Try
            Assert.True(VdmMcpDesktopSharing.StartSavedAsync(server, settingsDirectory).Result)
            test()
        Finally
            server.StopAsync().Wait()
        End Try
    End Sub

    ' Calls one MCP tool of the running server with the saved profile BridgitMcp and more JSON arguments.
    Private Shared Function CallTool(port As Integer, token As String, name As String, arguments As String) As String
        Using web As New WebClient()
            web.Headers("Authorization") = "Bearer " & token
            web.Headers("Content-Type") = "application/json"
            web.Headers("Accept") = "application/json, text/event-stream"
            Return web.UploadString($"http://127.0.0.1:{port}/mcp", "{""jsonrpc"":""2.0"",""id"":1,""method"":""tools/call"",""params"":{""name"":""" & name & """,""arguments"":{""connection_id"":""BridgitMcp""" & arguments & "}}}")
        End Using
    End Function

    <Fact>
    Public Sub AStoredProcedureCallOnAMySqlConnectionIsReportedAsAProcedure()
        ' execute_query's policy check, as VdmMcpQueryExecutor makes it: its flag gives stored_procedure_executed and access_level.
        Dim procedure As Boolean
        VdmMcpSqlPolicy.ValidateReport(GetType(MySql.Data.MySqlClient.MySqlConnection), "CALL region_orders('North')", VdmMcpAccessLevel.ReadOnlyQueries, procedure)
        Assert.True(procedure)
    End Sub

    <Fact>
    Public Sub ASecondStatementAfterTheQueryIsRejectedOnAnOdbcConnection()
        ' An ODBC source may be a server that runs statements back to back without a semicolon.
        Assert.Throws(Of ModelContextProtocol.McpException)(Sub() VdmMcpSqlPolicy.ValidateReport(GetType(System.Data.Odbc.OdbcConnection), "SELECT name FROM orders CHECKPOINT", VdmMcpAccessLevel.ReadOnlyQueries, False))
    End Sub

    <Fact>
    Public Sub RetrieveQueryKnowledgeRanksASavedExampleAndGivesARetrievalId()
        Dim port = FreePort()
        Dim token = VdmMcpSettings.NewToken()
        Dim settingsDirectory = SaveMcpSettings(port, token)
        WithMcpServer(settingsDirectory, Sub()
            Dim revision = Text.RegularExpressions.Regex.Match(CallTool(port, token, "refresh_connection_knowledge", ""), "\\u0022expected_revision\\u0022:\\u0022(\w+)").Groups(1).Value
            Assert.Contains("\u0022saved\u0022:true", CallTool(port, token, "create_knowledge_entry", ",""category"":""example_reports"",""expected_revision"":""" & revision & """,""changes"":{""Name"":""Orders by customer"",""UserRequest"":""orders by customer"",""SqlTemplate"":""SELECT customer FROM orders""}"))

            Assert.Contains("\u0022retrieval_id\u0022", CallTool(port, token, "retrieve_query_knowledge", ",""user_request"":""orders by customer"",""use_embeddings"":false"))
        End Sub)
    End Sub

    <Fact>
    Public Sub AViewSavedBySaveQueryViewIsReadWithItsSections()
        Dim root = Path.Combine(configHome, "Views", "MCP")
        VdmMcpQueryViewStore.Save(root, "BridgitMcp", "SELECT region, SUM(amount) AS total FROM orders GROUP BY region", "Totals", "2026.11.10.0")

        Dim view = VdmMcpNativeViewDocument.Read(root, "BridgitMcp", "Totals.vdm")
        Assert.Equal({"AdvancedDetails", "McpConnection", "McpParameters", "McpQueries", "McpQueryView", "MultiQueryNameSplitter", "MultiQuerySplitter", "TableCount", "UseAdvancedQuery", "Version"}, view.Sections)
        Assert.True(view.QueryOnly)
        Assert.Equal({"BridgitMcp"}, view.ConnectionIds)
    End Sub

    <Fact>
    Public Sub OpenViewKeepsACompleteNativeViewWithItsSections()
        Dim port = FreePort()
        Dim token = VdmMcpSettings.NewToken()
        Dim settingsDirectory = SaveMcpSettings(port, token)
        ' A view the desktop saved, with its notes beside the query.
        GlobalVars.VDMSettings.DefaultViewDirectory = Path.Combine(configHome, "Views")
        Dim root = Path.Combine(configHome, "Views", "MCP")
        Directory.CreateDirectory(root)
        File.WriteAllLines(Path.Combine(root, "Desk.vdm"), {"!!Version!!2026.11.10.0", "!!AdvancedDetails!!SELECT customer FROM orders", "!!Notes!!Monthly"})
        WithMcpServer(settingsDirectory, Sub()
            Dim opened = CallTool(port, token, "open_view", ",""view_name"":""Desk.vdm""")
            Assert.Contains("\u0022native_document\u0022:true", opened)
            Assert.Contains("\u0022Notes\u0022", opened)
        End Sub)
    End Sub

    <Fact>
    Public Sub SettingsMcpShowsTheSavedProfilesInItsGrid()
        SaveMariaDbProfile("BridgitMcp", "bridgit_mcp")
        Using form As New VdmMcpForm(New VdmMcpServer, Path.Combine(configHome, "MCP"), Sub(name, value) Return)
            Dim grids As New List(Of DevExpress.XtraGrid.GridControl)
            Dim walk As Action(Of Windows.Forms.Control) = Sub(c)
                                                              If TypeOf c Is DevExpress.XtraGrid.GridControl Then grids.Add(DirectCast(c, DevExpress.XtraGrid.GridControl))
                                                              For Each child As Windows.Forms.Control In c.Controls
                                                                  walk(child)
                                                              Next
                                                          End Sub
            walk(form)
            Dim grid = grids.Single()
            Assert.Contains("BridgitMcp", grid.Rows.Cast(Of Windows.Forms.DataGridViewRow)().Select(Function(r) CStr(r.Cells("Profile").Value)))
            ' One Enabled column, the form's own with its check box; a click on its cell enables the profile in the saved settings.
            Dim enabled = CType(grid.MainView, DevExpress.XtraGrid.Views.Base.ColumnView).Columns.Cast(Of DevExpress.XtraGrid.Columns.GridColumn)().Where(Function(c) c.FieldName = "Enabled").Single()
            Assert.IsType(Of DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit)(enabled.ColumnEdit)
            Dim row = grid.Rows.Cast(Of Windows.Forms.DataGridViewRow)().First(Function(r) CStr(r.Cells("Profile").Value) = "BridgitMcp").Index
            GetType(Windows.Forms.DataGridView).GetMethod("OnCellMouseClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(grid,
                {New Windows.Forms.DataGridViewCellMouseEventArgs(grid.Columns("Enabled").Index, row, 5, 5, New Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 1, 5, 5, 0))})
            Dim store As New VdmMcpSettingsStore(Path.Combine(configHome, "MCP"))
            Dim until = DateTime.Now.AddSeconds(5)
            Do Until (File.Exists(store.SettingsPath) AndAlso store.Load().Profiles.ContainsKey("BridgitMcp")) OrElse DateTime.Now > until
                Windows.Forms.Application.DoEvents()
            Loop
            Assert.NotEqual(VdmMcpAccessLevel.Off, store.Load().Profiles("BridgitMcp"))
        End Using
    End Sub

    <Fact>
    Public Sub SettingsMcpsSearchBoxAboveTheProfilesKeepsTheProfilesTyped()
        SaveMariaDbProfile("BridgitMcp", "bridgit_mcp")
        SaveMariaDbProfile("Warehouse", "warehouse")
        Using form As New VdmMcpForm(New VdmMcpServer, Path.Combine(configHome, "MCP"), Sub(name, value) Return)
            form.Show()
            Dim all As Func(Of Control, IEnumerable(Of Control)) = Function(c) c.Controls.Cast(Of Control)().SelectMany(Function(k) all(k).Concat({k}))
            Dim grid = all(form).OfType(Of DevExpress.XtraGrid.GridControl)().Single()
            Dim profiles = Function() grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells("Profile").Value)).ToArray()
            ' The profile grid's search box (OptionsFind.AlwaysVisible) stands above it at once; typing keeps the rows naming what is typed.
            Dim box = grid.Parent.Controls.OfType(Of TextBox)().Single()
            Assert.True(box.Visible AndAlso box.Bottom <= grid.Top)
            For Each key In "Bridg"
                box.SelectedText = key
            Next
            Assert.Equal({"BridgitMcp"}, profiles())
            box.Clear()
            Assert.Contains("Warehouse", profiles())
        End Using
    End Sub

    <Fact>
    Public Sub ASavedSchedulerJobIsCheckpointedInItsArtifactHistory()
        Dim port = FreePort()
        Dim token = VdmMcpSettings.NewToken()
        Dim settingsDirectory = SaveMcpSettings(port, token)
        GlobalVars.VDMSettings.DefaultViewDirectory = Path.Combine(configHome, "Views")
        GlobalVars.VDMSettings.AutoSchedulerDirectory = Path.Combine(configHome, "Jobs")
        Dim value = Function(answer As String, name As String) Text.RegularExpressions.Regex.Match(answer, "\\u0022" & name & "\\u0022:\\u0022(\w+)").Groups(1).Value
        WithMcpServer(settingsDirectory, Sub()
            CallTool(port, token, "save_query_view", ",""sql"":""SELECT customer FROM orders"",""view_name"":""Customers.vdm""")
            Dim job = CallTool(port, token, "create_scheduler_job", ",""job_name"":""Nightly""")
            job = CallTool(port, token, "add_scheduler_job_view", ",""job_id"":""" & value(job, "job_id") & """,""expected_revision"":""" & value(job, "expected_revision") & """,""view_name"":""MCP/Customers.vdm""")
            job = CallTool(port, token, "add_scheduler_job_execution", ",""job_id"":""" & value(job, "job_id") & """,""expected_revision"":""" & value(job, "expected_revision") & """,""view_id"":""" & value(job, "view_id") & """,""execution_name"":""Run""")

            Dim saved = CallTool(port, token, "save_scheduler_job", ",""job_id"":""" & value(job, "job_id") & """,""expected_revision"":""" & value(job, "expected_revision") & """,""job_name"":""Nightly""")
            Assert.Contains("\u0022artifact_history\u0022:{\u0022status\u0022:\u0022checkpointed\u0022", saved)
        End Sub)
    End Sub

    <Fact>
    Public Sub APortTypedInSettingsMcpIsTheSavedPort()
        Using form As New VdmMcpForm(New VdmMcpServer, Path.Combine(configHome, "MCP"), Sub(name, value) Return)
            form.Show()
            Dim connection = form.Controls.Find("McpConnectionPanel", True).Single().Controls.OfType(Of TableLayoutPanel)().Single()
            Dim port = DirectCast(connection.GetControlFromPosition(1, 0), DevExpress.XtraEditors.SpinEdit)
            ' Typed over the whole box as a person types: each key puts its digit at the caret.
            port.SelectAll()
            For Each key In "5191"
                port.SelectedText = key
            Next
            form.Close()
            Assert.Equal("5191", port.Text)
            Assert.Equal(5191, New VdmMcpSettingsStore(Path.Combine(configHome, "MCP")).Load().Port)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsMcpsFirstTimeSetupShowsItsSteps()
        Using form As New VdmMcpForm(New VdmMcpServer, Path.Combine(configHome, "MCP"), Sub(name, value) Return)
            form.Show()
            Dim step2 = form.Controls.Find("McpSetupStep2", True).Single()
            Assert.Contains("2. Enable Profiles", step2.Controls.OfType(Of Label)().Single().Text)
            Dim step4 = form.Controls.Find("McpSetupStep4", True).Single()
            Dim shown = step4.Controls.OfType(Of Label)().Single()
            Assert.Contains("restart your agent", shown.Text)
            ' Its long text runs across the step's width, not in a narrow column cut off below.
            Assert.InRange(shown.Width, step4.ClientSize.Width \ 2, step4.ClientSize.Width)
        End Using
    End Sub

    <Fact>
    Public Sub OnTheStartsBadLicenceSavedMcpSettingsStartNoServer()
        Dim settingsDirectory = SaveMcpSettings(FreePort(), VdmMcpSettings.NewToken())
        ' The start's licence check, which the refusing licence server leaves bad.
        GlobalVars.LaunchInitialize()
        Dim server As New VdmMcpServer
        Try
            Dim failure = Assert.Throws(Of AggregateException)(Sub() VdmMcpDesktopSharing.StartSavedAsync(server, settingsDirectory).Wait())
            Assert.Contains("valid license", failure.GetBaseException().Message)
            Assert.False(server.IsRunning)
        Finally
            server.StopAsync().Wait()
        End Try
    End Sub

    ' Settings > MCP opened from the window after a restart: the URL and key that Set Environment wrote to the user's
    ' Environment key are read back, so it shows Ready with the saved key. The user's own values are put back.
    <Fact>
    Public Sub SettingsMcpReadsTheUserEnvironmentThatSetEnvironmentWrote()
        Dim port = FreePort(), token = VdmMcpSettings.NewToken(), names = {"VDM_MCP_URL", "VDM_MCP_API_KEY"}
        Dim before = names.Select(AddressOf VdmMcpSettingsStore.ReadUserEnvironment).ToArray()
        Call New VdmMcpSettingsStore(Path.Combine(GlobalVars.VDMSettings.AppData, "MCP")).Save(New VdmMcpSettings With {.Port = port, .Token = token})
        Try
            VdmMcpSettingsStore.WriteUserEnvironment(names(0), VdmMcpSettingsStore.Address(port))
            VdmMcpSettingsStore.WriteUserEnvironment(names(1), token)
            Dim main As New VDMMain()
            main.NavBarControlMain.Items.Cast(Of DevExpress.XtraNavBar.NavBarItem)().Single(Function(i) i.Name = "nbiMcp").Links(0).PerformClick()
            Using form = Windows.Forms.Application.OpenForms.OfType(Of VdmMcpForm)().Single()
                Dim status = form.Controls.OfType(Of DevExpress.XtraBars.Ribbon.RibbonStatusBar)().Single().Items.Cast(Of ToolStripItem)().Single(Function(i) i.Text.StartsWith("Windows user environment")).Text
                Assert.StartsWith("Windows user environment: Ready", status)
            End Using
        Finally
            VdmMcpSettingsStore.WriteUserEnvironment(names(0), before(0))
            VdmMcpSettingsStore.WriteUserEnvironment(names(1), before(1))
        End Try
    End Sub

    ' Settings > Options: the settings grid shows the Bridgit AI rows in their own category, where a person types the API
    ' Key and the API Address, beside Folder Locations' row of the same caption (the Bridgit AI chat folder).
    <Fact>
    Public Sub SettingsOptionsShowsTheApiKeyInTheBridgitAiCategory()
        GlobalVars.VDMSettings.Bridgit_APIKey = "sk-test"
        Using main As New VDMMain()
            main.nbiOptions.Links(0).PerformClick()
            Dim root = main.PropertyGridSettings.SelectedGridItem
            Do While root.Parent IsNot Nothing
                root = root.Parent
            Loop
            Dim bridgit = root.GridItems.Cast(Of GridItem)().Single(Function(c) c.GridItemType = GridItemType.Category AndAlso c.Label = "Bridgit AI")
            Assert.Equal("sk-test", bridgit.GridItems.Cast(Of GridItem)().Single(Function(r) r.Label = "API Key").Value)
        End Using
    End Sub

    ' Nav Bar Bridgit > Bridgit View Settings: the view's Bridgit settings grid shows the view's chat settings (its handler keeps
    ' the top level to the four settings objects) rather than ending the program.
    <Fact>
    Public Sub BridgitViewSettingsShowsTheViewsChatSettings()
        GlobalVars.RunInfo = New CurrentInfo()
        Using main As New VDMMain()
            main.NbiBridgitViewSettings.Links(0).PerformClick()
            Dim root = main.PropertyGridBridgit.SelectedGridItem
            Do While root.Parent IsNot Nothing
                root = root.Parent
            Loop
            Dim rows = root.GridItems.Cast(Of GridItem)().SelectMany(Function(c) c.GridItems.Cast(Of GridItem)()).Select(Function(r) r.PropertyDescriptor.Name).ToArray()
            Assert.Contains("FRViewerBridgitSettings", rows)
            Assert.Contains("VizViewerBridgitSettings", rows)
            Assert.DoesNotContain("SourceTables", rows)
        End Using
    End Sub

    ' A memory saved while the user-memory file can't be read (held by another program) is refused, so the stored
    ' memories stay.
    <Fact>
    Public Sub AMemorySavedWhileTheMemoryFileCannotBeReadKeepsTheStoredMemories()
        GlobalVars.GetVDMOptions()
        BridgitUserMemoryStore.UpsertMemory(New KnowledgeUserMemory With {.Content = "I report in euros."})
        BridgitUserMemoryStore.UpsertMemory(New KnowledgeUserMemory With {.Content = "My region is EMEA."})

        Using held As New FileStream(BridgitUserMemoryStore.GetStoragePath(), FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            Assert.Throws(Of IOException)(Sub() BridgitUserMemoryStore.UpsertMemory(New KnowledgeUserMemory With {.Content = "Weeks start on Monday."}))
        End Using

        Assert.Equal({"I report in euros.", "My region is EMEA."}, BridgitUserMemoryStore.LoadMemories().Select(Function(memory) memory.Content).OrderBy(Function(content) content))
    End Sub

    ' Logs: the menu that a right-click on a session or service log's Message shows holds Ask Bridgit AI Logs (Service), whose
    ' handlers act on that right-click's grid.
    <Fact>
    Public Sub TheLogsRightClickMenusHoldAskBridgit()
        Using main As New VDMMain()
            Assert.Contains(main.BtnAskBridgitAI_Logs, main.PMLogs.ItemLinks.Select(Function(l) l.Item))
            Assert.Contains(main.BtnAskBridgitAI_LogsService, main.PMServiceLogs.ItemLinks.Select(Function(l) l.Item))
        End Using
    End Sub

    ' Bridgit's window saves its chat each second while shown; once it is closed no timer ticks on it (Mono's message queue holds the running timers).
    <Fact>
    Public Sub AClosedBridgitWindowLeavesNoTimerTickingOnIt()
        GlobalVars.GetVDMOptions()
        Dim form As New BridgeIt_Form()
        form.Show()
        For i = 1 To 50 : Windows.Forms.Application.DoEvents() : Threading.Thread.Sleep(20) : Next
        form.Close()
        Windows.Forms.Application.DoEvents()
        Dim x11 = GetType(Form).Assembly.GetType("System.Windows.Forms.XplatUIX11")
        Dim timers = CType(x11.GetField("MessageQueues", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).GetValue(Nothing), IDictionary).Values.Cast(Of Object)().
            SelectMany(Function(q) CType(q.GetType().GetField("timer_list", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(q), IList).Cast(Of Windows.Forms.Timer)())
        Dim tick = GetType(Windows.Forms.Timer).GetField("Tick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        Assert.DoesNotContain(timers, Function(t) t.Enabled AndAlso CType(tick.GetValue(t), [Delegate])?.GetInvocationList().Any(Function(d) d.Target Is form))
    End Sub

    ' The SQL check before a query runs: a FROM list of two tables, each with its alias, is valid SQL and passes.
    <Fact>
    Public Sub ACommaSeparatedFromListPassesTheSqlCheck()
        Dim saved = GlobalVars.AppConnections
        GlobalVars.GetVDMOptions()
        MariaDb.CreateDatabase("bridgit_typecheck",
            "CREATE TABLE customers (id INT PRIMARY KEY, name VARCHAR(40))",
            "CREATE TABLE orders (id INT PRIMARY KEY, customer_id INT, amount DECIMAL(10,2))")
        Try
            GlobalVars.AppConnections = New ApplicationConnections()
            GlobalVars.AppConnections.AddConnection("TypeCheck", "MySQL", "bridgit_typecheck", MariaDb.Server, MariaDb.User, MariaDb.Password, False, "3306", "", False, "", False)
            Assert.True(GlobalVars.AppConnections.OpenConnection("TypeCheck"))
            Dim result = New ReportBuilderTypeValidationService().Validate("TypeCheck", "SELECT o.id, c.name FROM orders o, customers c WHERE o.customer_id = c.id")
            Assert.Equal(ReportBuilderTypeValidationOutcome.Passed, result.Outcome)
        Finally
            GlobalVars.AppConnections = saved
        End Try
    End Sub

    ' A CSV uploaded to the chat whose quoted cell holds a line break, as spreadsheets export it, stays one row.
    <Fact>
    Public Sub AnUploadedCsvCellWithALineBreakStaysInItsRow()
        Dim csv = "Field,Alias" & vbCrLf & """Customer" & vbCrLf & "Name"",CustomerName" & vbCrLf & "Amount,TotalAmount" & vbCrLf
        Dim extract = ReportBuilderUploadedFileExtractionService.TryExtract("outputs.csv", "text/csv", Text.Encoding.UTF8.GetBytes(csv))
        Assert.Equal({"CustomerName", "TotalAmount"}, extract.ExpectedOutputAliases)
    End Sub

    ' A run queued on the Advanced Query path with no SQL to apply keeps the query the chat is working on.
    <Fact>
    Public Sub ARunQueuedWithNoSqlToApplyKeepsTheChatsQuery()
        Dim chat As New BuilderChatContext With {.ChatId = "run-" & Guid.NewGuid().ToString("N"), .ConnectionName = "Sales", .ViewName = "Orders"}
        chat.WorkingContext.ActiveQueryArtifact.CurrentSql = "SELECT OrderId, Total FROM Orders"
        BuilderChatContextRegistry.Upsert(chat)
        Try
            Assert.True(New ReportBuilderOpenedReportRunService(Nothing).QueueRun(chat.ChatId, ""))
            Assert.Equal("SELECT OrderId, Total FROM Orders", chat.WorkingContext.ActiveQueryArtifact.CurrentSql)
        Finally
            BuilderChatContextRegistry.Remove(chat.ChatId)
        End Try
    End Sub

    ' A join condition extended as the user asked is the requested edit, though the new condition holds the old one.
    <Fact>
    Public Sub AJoinConditionExtendedAsAskedPassesTheEditCheck()
        Dim context As New ReportBuilderRequestContext With {
            .LatestUserMessage = "Change the join from o.CustomerId = c.CustomerId to o.CustomerId = c.CustomerId AND o.RegionId = c.RegionId"
        }
        Dim sql = "SELECT o.OrderId, c.Name FROM Orders o JOIN Customers c ON o.CustomerId = c.CustomerId AND o.RegionId = c.RegionId"
        Assert.Equal("", ReportBuilderExplicitSqlEditValidationService.ValidateReplacementRequest(context, sql))
    End Sub

    ' The conversation bridge of a turn whose latest message is unset still names the prior request.
    <Fact>
    Public Sub TheConversationBridgeNamesThePriorRequestWhenTheLatestMessageIsUnset()
        Dim context As New ReportBuilderRequestContext With {.PriorSubstantiveUserMessage = "orders by region", .LatestUserMessage = Nothing}
        Assert.Equal("Prior substantive user request: orders by region", ReportBuilderRuntimeContextService.BuildConversationBridgeContext(context))
    End Sub

    ' A saved example is found by a search that names its single-digit number.
    <Fact>
    Public Sub ASearchForTopFiveCustomersFindsTheTopFiveExample()
        Dim search As New ReportBuilderSavedExampleSearchService(New ReportBuilderSavedExampleSearchCallbacks() With {.NormalizeSearchText = AddressOf ReportBuilderKnowledgeTextScoringService.NormalizeSearchText})
        Dim topFive As New SavedExampleQueryCandidate With {.SourceKind = "example_report", .Name = "Top 5 customers", .Sql = "SELECT name FROM customers LIMIT 5"}
        Dim regions As New SavedExampleQueryCandidate With {.SourceKind = "example_report", .Name = "Orders by region", .Sql = "SELECT region FROM orders"}
        Assert.Equal({topFive}, search.SearchCandidates("top 5 customers", {topFive, regions}))
    End Sub

    ' Several reference links on a bubble with a short message: the bubble grows to hold every link button.
    <Fact>
    Public Sub ABubbleWithAShortMessageHoldsAllItsReferenceLinkButtons()
        Using bubble As New PELLANIA.BridgitChat.ChatBubble("Hi", DateTime.Now, BubbleType.AI, 400)
            bubble.AddReferenceLinkButtons(Enumerable.Range(1, 5).Select(Function(n) New PELLANIA.BridgitChat.ChatBubble.ReferenceLink With {.Title = "Link " & n, .Url = "https://example.com/" & n}).ToList())
            Dim actions = bubble.Controls.OfType(Of FlowLayoutPanel)().First()
            Assert.True(actions.Top + actions.Controls.Cast(Of Control)().Last().Bottom <= bubble.Height, $"last link ends at {actions.Top + actions.Controls.Cast(Of Control)().Last().Bottom}, bubble is {bubble.Height} high")
        End Using
    End Sub

End Class