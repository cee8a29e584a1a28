' Routes the logon wizard between its pages, and when the user leaves a connection-details page it
' opens a test connection for the chosen database type, reads its tables (and for some types its
' views) and passes the schema names it finds to SetSchemas. The text of cmbConnectionType is the
' one key for every decision here. It picks the detail page going forward, the provider and
' connection string on the completion step, and the page to return to going back. Each database
' case stores its string in DBconnection and its provider connection in
' Con.DConnection.Connection, then opens, reads and closes that connection within the same step.
' Option Compare Text makes every string comparison here ignore letter case, including each Select
' Case label.
Option Compare Text

Imports System.Net
Imports DevExpress.XtraEditors
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraWizard
Imports Microsoft.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports ADODB
Imports System.Runtime.CompilerServices
Imports DevExpress.Export
Imports DevExpress.Data.Filtering
Imports DevExpress.XtraCharts
Imports DevExpress.XtraBars
Imports DevExpress.Utils
Imports System.Runtime.InteropServices
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports DevExpress.AIIntegration
Imports DevExpress.AIIntegration.WinForms.RichEditChat
Imports DevExpress.ChatML.Data
Imports DevExpress.CodeParser
Imports Microsoft.Identity.Client
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports MySql.Data.MySqlClient
Imports Oracle.ManagedDataAccess.Client
Imports VDM.VDMCompilerDLL
Imports InterSystems.Data.CacheClient
Imports InterSystems.Data.IRISClient
Imports U2.Data.Client
Imports System.Data.Common

Partial Public Class LogonWizard
    Inherits XtraForm

    ''' <summary>
    ''' Runs before the wizard switches pages, and the wizard goes to whatever page is left in
    ''' e.Page, so every branch steers navigation by assigning e.Page. Going forward from the type
    ''' page picks a detail page. Going forward from a detail page tests the connection and lands on
    ''' the completion page. Going back reverses both steps. Any exception that reaches the
    ''' outermost Catch is discarded without a message, and the page change goes ahead with e.Page
    ''' as last set.
    ''' </summary>
    Private Sub WizardControl1_SelectedPageChanging(sender As Object, e As WizardPageChangingEventArgs) Handles WizardControl1.SelectedPageChanging
        Try

            ' Forward and backward are tested by two separate If blocks; Direction holds one
            ' value, so only one block runs per page change.
            If (e.Direction = DevExpress.XtraWizard.Direction.Forward) Then
                ' next button pressed

                If e.PrevPage Is ConnectionTypePage Then

                    ' The SQL/Oracle/Caché page is shared by SQL Client and the three InterSystems
                    ' types, so its checkboxes and fields are first put back to a neutral state:
                    ' both checkboxes hidden and all fields enabled. Without this reset, a user
                    ' who goes back and picks another type would still see the checkbox that was
                    ' shown for the earlier type.
                    chkTrusted.Visible = False
                    ChkSSLTLS.Visible = False
                    txtServerSQLOracleCache.Enabled = True
                    txtInstanceSQLOracleCache.Enabled = True
                    txtPortSQLOracleCache.Enabled = True
                    txtDatabaseSQLOracleCache.Enabled = True
                    chkTrusted.Enabled = True
                    ChkSSLTLS.Enabled = True
                    BtnResolveHostIP.Visible = False

                    ' Chooses the detail page and puts focus on its first field. Only the
                    ' InterSystems types show the SSL/TLS checkbox, and only SQL Client shows the
                    ' trusted-connection checkbox. Combo text that matches none of these labels
                    ' leaves e.Page as the wizard set it.
                    Select Case cmbConnectionType.Text
                        Case "InterSystems Caché"
                            e.Page = WizardPageSQLOracleCache
                            txtServerSQLOracleCache.Focus()
                            ChkSSLTLS.Visible = True
                        Case "Datasent"
                            e.Page = WizardPageDatasent
                            TxtDatasentServer.Focus()
                        Case "InterSystems IRIS"
                            e.Page = WizardPageSQLOracleCache
                            txtServerSQLOracleCache.Focus()
                            ChkSSLTLS.Visible = True
                        Case "InterSystems IRIS for Health"
                            e.Page = WizardPageSQLOracleCache
                            txtServerSQLOracleCache.Focus()
                            ChkSSLTLS.Visible = True
                        Case "MS Access"
                            e.Page = WizardPageAccess
                            txtDatabaseAccess.Focus()
                        Case "Microsoft OLE DB for ODBC"
                            e.Page = WizardPageADO
                            cmbDSNAdo.Focus()
                        Case "SQL Client"
                            e.Page = WizardPageSQLOracleCache
                            chkTrusted.Visible = True
                            txtServerSQLOracleCache.Focus()
                        Case "Standard ODBC"
                            e.Page = WizardPageODBC
                            cmbDSN.Focus()
                        Case "Rocket U2"
                            e.Page = WizardPageRocketU2
                            TxtServerRocketU2.Focus()
                        Case "Snowflake"
                            e.Page = WizardPageSnowflake
                            CmbDSNSnowflake.Focus()
                        Case "Standard OLEDB"
                            e.Page = WizardPageOLEDB
                            cmbPlatform.Focus()
                        Case "Select Platform"
                            e.Page = WizardPageSelectPlatform
                            cmbDSNSelectPlatform.Focus()
                        Case "RevQ SaaS"
                            e.Page = WizardPageRevQ
                            TxtRevQUsername.Focus()
                        ' DeepSee and IRIS BI share one page, just as Caché, IRIS, IRIS for Health
                        ' and SQL Client share the SQL/Oracle/Caché page.
                        Case "InterSystems DeepSee"
                            e.Page = WizardPageDeepSee
                            TxtDeepSeeServer.Focus()
                        Case "InterSystems IRIS BI"
                            e.Page = WizardPageDeepSee
                            TxtDeepSeeServer.Focus()
                        Case "QuaneVo"
                            e.Page = WizardPageQuaneVo
                            TxtWRURL.Focus()
                        Case "InterProse ACE"
                            e.Page = WizardPageACE
                            TxtACEAPIKey.Focus()
                        ' MySQL uses the page whose controls carry the Katabat name; the MySQL
                        ' case further down reads its server, port, database and login from those
                        ' same controls.
                        Case "MySQL"
                            e.Page = WizardPageKatabat
                            txtServerKatabat.Focus()
                        Case "Oracle"
                            e.Page = WizardPageOracle
                            TxtUserNameOracle.Focus()
                    End Select

                ElseIf e.PrevPage Is WizardPageODBC Or e.PrevPage Is WizardPageSQLOracleCache Or e.PrevPage Is _
                    WizardPageSelectPlatform Or e.PrevPage Is WizardPageOLEDB Or e.PrevPage Is WizardPageAccess Or e.PrevPage Is _
                    WizardPageADO Or e.PrevPage Is WizardPageRevQ Or e.PrevPage Is WizardPageACE Or e.PrevPage Is WizardPageQuaneVo Or
                    e.PrevPage Is WizardPageDeepSee Or e.PrevPage Is WizardPageKatabat Or e.PrevPage Is WizardPageSnowflake Or
                    e.PrevPage Is WizardPageOracle Or e.PrevPage Is WizardPageRocketU2 Or e.PrevPage Is WizardPageDatasent Then


                    ' The completion page is chosen before any connection attempt. Every failure
                    ' below is shown in a message box, so the wizard always
                    ' advances to the completion page, whether or not the connection worked.
                    e.Page = CompletionWizardPage1
                    ' Schema controls are shown by default for every type; only a successful
                    ' Select Platform test hides them again further down.
                    LblSelectedSchemas.Visible = True
                    CmbSchemas.Visible = True

                    Try

                        ' Picks the provider and connection string from the same combo text that
                        ' chose the detail page. Each database case puts a fresh connection object
                        ' in Con.DConnection.Connection, opens it and reads table metadata through
                        ' GetSchema. It then passes the DataTable to GetSchemas, hands the
                        ' resulting list to SetSchemas and closes the connection. A failure inside
                        ' a case's own Try is shown as a message and skips the rest of that case.
                        Select Case cmbConnectionType.Text
                            Case "SQL Client"

                                ' The connection object is replaced before the Try, so even a
                                ' failed open leaves this SqlConnection in
                                ' Con.DConnection.Connection for the Close after the Select.
                                Con.DConnection.Connection = New SqlConnection
                                Dim connection As String = ""

                                Try
                                    ' With the trusted box checked, the string uses Windows
                                    ' authentication and ignores the username and password fields;
                                    ' otherwise SqlLoginConnectionString builds it from the login
                                    ' fields. Example: database Sales, trusted, and both extra
                                    ' boxes checked give Data Source=<server from
                                    ' SetServerName>;Initial Catalog=Sales;Integrated
                                    ' Security=SSPI;Connect
                                    ' Timeout=30;Encrypt=Yes;TrustServerCertificate=Yes.
                                    If chkTrusted.Checked = True Then
                                        DBconnection = "Data Source=" & SetServerName(txtServerSQLOracleCache.Text, txtInstanceSQLOracleCache.Text, txtPortSQLOracleCache.Text, True) & ";Initial Catalog=" & txtDatabaseSQLOracleCache.Text & ";Integrated Security=SSPI" & ";Connect Timeout=30"
                                    Else
                                        DBconnection = SqlLoginConnectionString(txtUsernameSQLOracleCache.Text, txtPasswordSQLOracleCache.Text, SetServerName(txtServerSQLOracleCache.Text, txtInstanceSQLOracleCache.Text, txtPortSQLOracleCache.Text, True), txtDatabaseSQLOracleCache.Text)
                                    End If
                                    If ChkSQLEncryptConnection.Checked = True Then
                                        DBconnection = DBconnection + ";Encrypt=Yes"
                                    End If
                                    If ChkTrustServerCertificate.Checked = True Then
                                        DBconnection = DBconnection + ";TrustServerCertificate=Yes"
                                    End If
                                    Con.DConnection.Connection.ConnectionString = DBconnection
                                    ' Open is where a wrong server, login or certificate setting
                                    ' fails; the message is shown and SetSchemas is not called for
                                    ' this attempt.
                                    Con.DConnection.Connection.Open()

                                    Dim dt As DataTable
                                    ' SqlClient's Tables collection takes the restrictions
                                    ' catalog, owner, table and table type. Only the fourth is
                                    ' set, so every base table is returned and views are left out.
                                    dt = Con.DConnection.Connection.GetSchema("Tables", {Nothing, Nothing, Nothing, "BASE TABLE"})
                                    Dim sc As List(Of String)
                                    ' The third argument is Nothing and the fourth is empty for
                                    ' every provider except Snowflake and ACE, which pass their
                                    ' own values.
                                    sc = GetSchemas(dt, cmbConnectionType.Text, Nothing, "")
                                    SetSchemas(sc)
                                    Con.DConnection.Connection.Close()
                                Catch ex As Exception
                                    DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
                                End Try

                            Case "Oracle"

                                Con.DConnection.Connection = New OracleConnection

                                Dim connection As String = ""
                                ' The Oracle connection is built only from the Oracle page: its
                                ' user, password and data source fields plus a 30-second timeout,
                                ' formatted into key=value pairs by OracleConnectionStringBuilder.
                                Dim OraString As New OracleConnectionStringBuilder
                                OraString.ConnectionTimeout = 30
                                OraString.UserID = TxtUserNameOracle.Text
                                OraString.Password = TxtPasswordOracle.Text
                                OraString.DataSource = TxtDataSourceOracle.Text

                                Try
                                    If chkTrusted.Checked = True Then
                                        DBconnection = "Data Source=" & SetServerName(txtServerSQLOracleCache.Text, txtInstanceSQLOracleCache.Text, txtPortSQLOracleCache.Text, True) & ";Data Source=" & txtDatabaseSQLOracleCache.Text & ";Integrated Security=SSPI" & ";Connect Timeout=30"
                                    Else
                                        DBconnection = SqlLoginConnectionString(txtUsernameSQLOracleCache.Text, txtPasswordSQLOracleCache.Text, SetServerName(txtServerSQLOracleCache.Text, txtInstanceSQLOracleCache.Text, txtPortSQLOracleCache.Text, True), Nothing)
                                    End If
                                    Con.DConnection.Connection.ConnectionString = OraString.ConnectionString
                                    Con.DConnection.Connection.Open()

                                    Dim dt As DataTable
                                    ' Oracle's Tables collection restricts by owner and table
                                    ' name; both are Nothing, so all tables visible to the login
                                    ' are listed.
                                    dt = Con.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing})

                                    Dim sc As List(Of String)

                                    sc = GetSchemas(dt, cmbConnectionType.Text, Nothing, "")
                                    SetSchemas(sc)
                                    Con.DConnection.Connection.Close()
                                Catch ex As Exception
                                    DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
                                End Try

                            Case "InterSystems Caché"

                                Con.DConnection.Connection = New InterSystems.Data.CacheClient.CacheConnection

                                Try
                                    ' A blank port falls back to 1972, and any other text is
                                    ' passed through unchanged.
                                    Dim DMPort As String = txtPortSQLOracleCache.Text
                                    If DMPort = "" Then
                                        DMPort = "1972"
                                    End If
                                    Dim Ditto As String = SetServerName(txtServerSQLOracleCache.Text, txtInstanceSQLOracleCache.Text, DMPort, False)
                                    Dim DMConnect() = Ditto.Split({":"}, StringSplitOptions.RemoveEmptyEntries)
                                    ' Concatenating the checkbox's Boolean writes True or False.
                                    ' Example: server host1, blank port, namespace USER and a
                                    ' clear SSL box give Server=host1; Port=1972;Namespace=USER;
                                    ' SSL=False; followed by the password and user ID.
                                    DBconnection = "Server=" & txtServerSQLOracleCache.Text & "; Port=" & DMPort & ";Namespace=" & txtDatabaseSQLOracleCache.Text & "; SSL=" & ChkSSLTLS.Checked & "; Password=" & txtPasswordSQLOracleCache.Text & "; User ID=" & txtUsernameSQLOracleCache.Text & ";"

                                    ' EscapeConnectionString is applied to the whole assembled
                                    ' string before it is assigned; both IRIS cases below do the
                                    ' same.
                                    Con.DConnection.Connection.ConnectionString = EscapeConnectionString(DBconnection, False)
                                    Con.DConnection.Connection.Open()

                                    Dim dt As DataTable
                                    ' Tables and views are read separately, and DataTable.Merge
                                    ' appends the view rows to the table rows, adding any column
                                    ' the table result lacks, so GetSchemas sees both kinds of
                                    ' object in one table.
                                    dt = Con.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})

                                    Dim dtViews As DataTable
                                    dtViews = Con.DConnection.Connection.GetSchema("Views", New String() {Nothing, Nothing, Nothing})
                                    dt.Merge(dtViews)

                                    Dim sc As List(Of String)
                                    sc = GetSchemas(dt, cmbConnectionType.Text, Nothing, "")
                                    SetSchemas(sc)
                                    Con.DConnection.Connection.Close()
                                Catch ex As Exception
                                    DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
                                End Try

                            ' Same steps as Caché, except the IRISConnection is created inside the
                            ' Try, so an error from its constructor is shown here rather than
                            ' reaching the outer Catch.
                            Case "InterSystems IRIS"

                                Try
                                    Con.DConnection.Connection = New InterSystems.Data.IRISClient.IRISConnection
                                    Dim DMPort As String = txtPortSQLOracleCache.Text
                                    If DMPort = "" Then
                                        DMPort = "1972"
                                    End If
                                    Dim Ditto As String = SetServerName(txtServerSQLOracleCache.Text, txtInstanceSQLOracleCache.Text, DMPort, False)
                                    Dim DMConnect() = Ditto.Split({":"}, StringSplitOptions.RemoveEmptyEntries)
                                    DBconnection = "Server=" & txtServerSQLOracleCache.Text & "; Port=" & DMPort & ";Namespace=" & txtDatabaseSQLOracleCache.Text & "; SSL=" & ChkSSLTLS.Checked & "; Password=" & txtPasswordSQLOracleCache.Text & "; User ID=" & txtUsernameSQLOracleCache.Text & ";"

                                    Con.DConnection.Connection.ConnectionString = EscapeConnectionString(DBconnection, False)
                                    Con.DConnection.Connection.Open()

                                    Dim dt As DataTable
                                    dt = Con.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})
                                    Dim dtViews As DataTable
                                    dtViews = Con.DConnection.Connection.GetSchema("Views", New String() {Nothing, Nothing, Nothing})
                                    dt.Merge(dtViews)
                                    Dim sc As List(Of String)
                                    sc = GetSchemas(dt, cmbConnectionType.Text, Nothing, "")
                                    SetSchemas(sc)
                                    Con.DConnection.Connection.Close()
                                Catch ex As Exception
                                    DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
                                End Try
                            Case "MySQL"

                                Try

                                    Con.DConnection.Connection = New MySqlConnection

                                    ' A blank port falls back to 3306. Any other text goes through
                                    ' CUInt, so non-numeric or negative text throws, and the Catch
                                    ' below shows the message before any connect attempt.
                                    DBconnection = (New MySql.Data.MySqlClient.MySqlConnectionStringBuilder With {.Server = txtServerKatabat.Text, .Port = If(txtPortKatabat.Text = "", 3306UI, CUInt(txtPortKatabat.Text)), .Database = txtDatabaseKatabat.Text, .Password = txtPasswordKatabat.Text, .UserID = txtUsernameKatabat.Text}).ConnectionString
                                    Con.DConnection.Connection.ConnectionString = DBconnection

                                    Con.DConnection.Connection.Open()

                                    Dim dt As DataTable
                                    dt = Con.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})
                                    Dim dtViews As DataTable
                                    dtViews = Con.DConnection.Connection.GetSchema("Views", New String() {Nothing, Nothing, Nothing})
                                    dt.Merge(dtViews)
                                    Dim sc As List(Of String)
                                    sc = GetSchemas(dt, cmbConnectionType.Text, Nothing, "")
                                    SetSchemas(sc)
                                    Con.DConnection.Connection.Close()
                                Catch ex As Exception
                                    DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
                                End Try

                            ' Matches the InterSystems IRIS case step for step; both use
                            ' IRISConnection and the same shared fields.
                            Case "InterSystems IRIS for Health"

                                Con.DConnection.Connection = New InterSystems.Data.IRISClient.IRISConnection
                                Try
                                    Dim DMPort As String = txtPortSQLOracleCache.Text
                                    If DMPort = "" Then
                                        DMPort = "1972"
                                    End If
                                    Dim Ditto As String = SetServerName(txtServerSQLOracleCache.Text, txtInstanceSQLOracleCache.Text, DMPort, False)
                                    Dim DMConnect() = Ditto.Split({":"}, StringSplitOptions.RemoveEmptyEntries)
                                    DBconnection = "Server=" & txtServerSQLOracleCache.Text & "; Port=" & DMPort & ";Namespace=" & txtDatabaseSQLOracleCache.Text & "; SSL=" & ChkSSLTLS.Checked & "; Password=" & txtPasswordSQLOracleCache.Text & "; User ID=" & txtUsernameSQLOracleCache.Text & ";"

                                    Con.DConnection.Connection.ConnectionString = EscapeConnectionString(DBconnection, False)
                                    Con.DConnection.Connection.Open()
                                    Dim dt As DataTable
                                    dt = Con.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})
                                    Dim dtViews As DataTable
                                    dtViews = Con.DConnection.Connection.GetSchema("Views", New String() {Nothing, Nothing, Nothing})
                                    dt.Merge(dtViews)
                                    Dim sc As List(Of String)
                                    sc = GetSchemas(dt, cmbConnectionType.Text, Nothing, "")
                                    SetSchemas(sc)
                                    Con.DConnection.Connection.Close()
                                Catch ex As Exception
                                    DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
                                End Try

                            ' Unlike Standard ODBC below, this case also reads views and merges
                            ' them into the table list.
                            Case "ODBC"

                                Con.DConnection.Connection = New OdbcConnection
                                Try
                                    ' DSN, user and password are joined as typed; for example DSN
                                    ' Sales, user u1 and password pw give DSN=Sales;
                                    ' UID=u1;PWD=pw;.
                                    DBconnection = "DSN=" + cmbDSN.Text + "; UID=" + txtUsernameODBC.Text + ";PWD=" + txtPasswordODBC.Text + ";"
                                    Con.DConnection.Connection.ConnectionString = DBconnection
                                    Con.DConnection.Connection.Open()

                                    Dim dt As DataTable
                                    dt = Con.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})

                                    Dim dtViews As DataTable
                                    dtViews = Con.DConnection.Connection.GetSchema("Views", New String() {Nothing, Nothing, Nothing})
                                    dt.Merge(dtViews)

                                    Dim sc As List(Of String)

                                    sc = GetSchemas(dt, cmbConnectionType.Text, Nothing, "")
                                    SetSchemas(sc)
                                    Con.DConnection.Connection.Close()
                                Catch ex As Exception
                                    DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
                                End Try

                            Case "Standard ODBC"

                                Con.DConnection.Connection = New OdbcConnection
                                Try
                                    ' Reads only the Tables collection, so views are not offered
                                    ' as schemas for this type.
                                    DBconnection = "DSN=" + cmbDSN.Text + "; UID=" + txtUsernameODBC.Text + ";PWD=" + txtPasswordODBC.Text + ";"
                                    Con.DConnection.Connection.ConnectionString = DBconnection
                                    Con.DConnection.Connection.Open()

                                    Dim dt As DataTable
                                    dt = Con.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})

                                    Dim sc As List(Of String)

                                    sc = GetSchemas(dt, cmbConnectionType.Text, Nothing, "")
                                    SetSchemas(sc)
                                    Con.DConnection.Connection.Close()
                                Catch ex As Exception
                                    DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
                                End Try

                            Case "Rocket U2"

                                Con.DConnection.Connection = New U2Connection
                                Try
                                    Dim UjoinStringBuilder As New U2ConnectionStringBuilder()
                                    UjoinStringBuilder.UserID = TxtUsernameRocketU2.Text
                                    UjoinStringBuilder.Password = TxtPasswordRocketU2.Text
                                    UjoinStringBuilder.Server = TxtServerRocketU2.Text
                                    UjoinStringBuilder.Database = TxtDatabaseRocketU2.Text
                                    ' The server type is fixed to UNIVERSE, whatever server is
                                    ' named on the page.
                                    UjoinStringBuilder.ServerType = "UNIVERSE"

                                    ' With pooling off, the Close at the end of this case ends the
                                    ' server session instead of returning it to a pool.
                                    UjoinStringBuilder.Pooling = False

                                    ' ToString on the builder returns its ConnectionString.
                                    DBconnection = UjoinStringBuilder.ToString
                                    Con.DConnection.Connection.ConnectionString = DBconnection
                                    Con.DConnection.Connection.Open()

                                    Dim dt As DataTable
                                    dt = Con.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})

                                    Dim sc As List(Of String)

                                    sc = GetSchemas(dt, cmbConnectionType.Text, Nothing, "")
                                    SetSchemas(sc)
                                    Con.DConnection.Connection.Close()
                                Catch ex As Exception
                                    DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
                                End Try

                            Case "Snowflake"

                                Con.DConnection.Connection = New OdbcConnection
                                Try
                                    DBconnection = "DSN=" + CmbDSNSnowflake.Text + "; UID=" + TxtUsernameSnowflake.Text + ";PWD=" + TxtPasswordSnowflake.Text + ";"
                                    Con.DConnection.Connection.ConnectionString = DBconnection
                                    Con.DConnection.Connection.Open()

                                    ' The schema list comes from running SHOW SCHEMAS: the value
                                    ' in the second column (index 1) of each result row is taken
                                    ' as a name. Con.AvailableSchemas is replaced with a new list
                                    ' on each attempt, so names from an earlier attempt do not
                                    ' build up.
                                    Dim cmdList As New OdbcCommand()

                                    cmdList.Connection = Con.DConnection.Connection
                                    cmdList.CommandText = "SHOW SCHEMAS"

                                    Dim odbcAdapterList As New OdbcDataAdapter(cmdList)
                                    Dim dtList As New DataTable()
                                    odbcAdapterList.Fill(dtList)

                                    Con.AvailableSchemas = New List(Of String)

                                    For Each drSchema As DataRow In dtList.Rows
                                        Con.AvailableSchemas.Add(drSchema(1).ToString)
                                    Next

                                    Dim dt As DataTable
                                    dt = Con.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})

                                    Dim sc As List(Of String)

                                    ' The Snowflake name list is passed to GetSchemas as the third
                                    ' argument, together with the table metadata.
                                    sc = GetSchemas(dt, cmbConnectionType.Text, Con.AvailableSchemas, "")
                                    SetSchemas(sc)
                                    Con.DConnection.Connection.Close()
                                Catch ex As Exception
                                    DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
                                End Try

                            Case "Select Platform"

                                Con.DConnection.Connection = New OdbcConnection
                                Try
                                    ' An empty platform only shows a prompt and moves focus; no
                                    ' connection is tried.
                                    If cmbPlatform.Text = "" Then
                                        DevExpress.XtraEditors.XtraMessageBox.Show("Please select your platform.")
                                        cmbPlatform.Focus()
                                    Else
                                        DBconnection = "DSN=" + cmbDSNSelectPlatform.Text + "; UID=" + txtUsernameSelectPlatform.Text + ";PWD=" + txtPasswordSelectPlatform.Text + ";"
                                        Con.DConnection.Connection.ConnectionString = DBconnection
                                        ' For this type the connection is opened only to prove
                                        ' that the DSN and login work. No metadata is read, and
                                        ' the schema label and combo are hidden because there is
                                        ' nothing to pick.
                                        Con.DConnection.Connection.Open()
                                        LblSelectedSchemas.Visible = False
                                        CmbSchemas.Visible = False
                                        Con.DConnection.Connection.Close()
                                    End If
                                Catch ex As Exception
                                    DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
                                End Try

                            Case "RevQ SaaS"

                                ' RevQCon is pointed at the server typed on the page before the
                                ' query is sent. The service runs the INFORMATION_SCHEMA query,
                                ' and only the first table of the returned DataSet is used.
                                Dim rev As New RevQCon

                                rev.ChangeUrl(TxtRevQServer.Text)

                                ' This case has no Try of its own. A failure from the service
                                ' is shown by the outer Catch, and the wizard still advances.
                                Dim RevDataset As DataSet = rev.GetReportsDataService(TxtRevQUsername.Text, TxtRevQPassword.Text, TxtRevQOrganization.Text, "SELECT TABLE_SCHEMA, TABLE_NAME, TABLE_TYPE FROM INFORMATION_SCHEMA.TABLES").Dataset
                                Dim SCH As List(Of String) = GetSchemas(RevDataset.Tables(0), cmbConnectionType.Text, Nothing, "")
                                SetSchemas(SCH)

                            ' DeepSee and IRIS BI make no connection at this step, so SetSchemas
                            ' is not called and the schema controls stay as set above.
                            Case "InterSystems DeepSee"

                            Case "InterSystems IRIS BI"

                            ' This label differs in letter case from the InterProse ACE entries
                            ' elsewhere; Option Compare Text makes Select Case ignore case, so the
                            ' same combo text still matches it.
                            Case "Interprose ACE"
                                ' The request is described entirely by QueryString: report name,
                                ' API key, customer ID, a fixed CUSTOM type and a generate flag.
                                ' The params value wraps one name/value object whose value is an
                                ' INFORMATION_SCHEMA query limited to views, and TxtParameter
                                ' supplies the name of the report parameter that receives that
                                ' query.
                                Dim wc As New WebClient()
                                wc.Encoding = Encoding.UTF8()
                                wc.QueryString = New Specialized.NameValueCollection()
                                wc.QueryString.Add("identifier", TxtACEReportName.Text)
                                wc.QueryString.Add("apiKey", TxtACEAPIKey.Text)
                                wc.QueryString.Add("customerID", TxtACECustomerID.Text)
                                wc.QueryString.Add("type", "CUSTOM")
                                wc.QueryString.Add("generate", "true")
                                wc.QueryString.Add("params", "%5B{""name"":""" + TxtParameter.Text + """,""value"":""SELECT TABLE_SCHEMA, TABLE_NAME, TABLE_TYPE FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE = 'VIEW'""}%5D")
                                ' WebClient adds QueryString to the address of the request.
                                ' UploadData posts to the server URL from the page and returns the
                                ' raw response bytes, which are decoded with the UTF-8 encoding
                                ' set above.
                                Dim acedata = wc.UploadData(TxtACEServer.Text, "POST", Encoding.UTF8().GetBytes(wc.QueryString.ToString()))
                                ' Deserializing to Object yields a Newtonsoft token tree, and the
                                ' calls below on acesettings and rows are resolved late-bound at
                                ' run time; acesettings("rows") reads the rows property of the
                                ' response.
                                Dim acesettings As Object = JsonConvert.DeserializeObject(wc.Encoding.GetString(acedata))
                                Dim rows As Object = acesettings("rows")

                                Dim dtJSON As DataTable = New DataTable()

                                ' Column names come from the property names of the first row only,
                                ' and Exit For stops after that row. An empty rows array gives a
                                ' table with no columns and no rows.
                                For Each rowColumn In rows.Children()
                                    For Each acecol In rowColumn.Children()
                                        dtJSON.Columns.Add(acecol.Name)
                                    Next
                                    Exit For
                                Next

                                For Each row In rows.Children()
                                    Dim dr As DataRow = dtJSON.NewRow()
                                    Dim nc = 0
                                    For Each col In row.Children()
                                        ' Each child is a JProperty, and First is its value.
                                        ' Values are placed by position, not by name, so every row
                                        ' must list its properties in the same order as the first
                                        ' row. A row with more properties than the first one
                                        ' throws, and the outer Catch shows it. Example: a
                                        ' first row of TABLE_SCHEMA, TABLE_NAME, TABLE_TYPE gives
                                        ' columns 0, 1 and 2 in that order.
                                        dr.Item(nc) = col.First.Value

                                        nc = nc + 1
                                    Next
                                    dtJSON.Rows.Add(dr)
                                Next

                                ' ACE passes the customer ID as the fourth argument to GetSchemas.
                                Dim SCH As List(Of String) = GetSchemas(dtJSON, cmbConnectionType.Text, Nothing, TxtACECustomerID.Text)
                                SetSchemas(SCH)

                            Case "QuaneVo"
                                ' QuaneVo uses no provider connection. The page values are copied
                                ' onto Con.DConnection, and the WRServices calls read them from
                                ' Con. Database comes from the connections combo's EditValue,
                                ' Trusted from the AD checkbox and SelectedProduct from the
                                ' API-key checkbox.
                                Con.DConnection.Server = TxtWRURL.Text
                                Con.DConnection.UserName = TxtWRUsername.Text
                                Con.DConnection.Password = TxtWRPassword.Text
                                Con.DConnection.Database = CmbWRConnections.EditValue
                                Con.DConnection.APIKey = TxtQuaneVoValue.EditValue
                                Con.DConnection.Trusted = ChkWRAD.Checked
                                Con.DConnection.SelectedProduct = ChkWRUseAPIKey.Checked
                                Con.DConnection.Type = "QuaneVo"

                                ' Schemas are loaded only when WROpenConnection returns the text
                                ' Success, compared without regard to case. Any other result shows
                                ' nothing, and the wizard moves on with the schema list untouched.
                                Dim OpenResults = WRServices.WROpenConnection(Con, True)
                                If OpenResults = "Success" Then

                                    Dim TablesResult As TableResult = WRServices.WRGetSchema(Con, "Tables")

                                    Dim dt As DataTable

                                    ' The Tables result arrives as JSON text and Newtonsoft turns
                                    ' it into a DataTable. GetSchemas is given the connection type
                                    ' reported by the service rather than the combo text.
                                    dt = JsonConvert.DeserializeObject(Of DataTable)(TablesResult.Result)

                                    Dim SCH As List(Of String) = GetSchemas(dt, TablesResult.ConnectionType, Nothing, "")
                                    SetSchemas(SCH)
                                End If
                        End Select
                        ' Closes a connection that a failed schema listing above left open.
                        If Con.DConnection.Connection IsNot Nothing Then Con.DConnection.Connection.Close()


                    Catch ex As Exception
                        ' Shows failures from cases with no Try of their own (RevQ, ACE and
                        ' QuaneVo), from steps placed before a case's own Try, and from the Close
                        ' after the Select.
                        DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
                    End Try

                End If
            End If

            If e.Direction = DevExpress.XtraWizard.Direction.Backward Then
                ' previous button pressed

                If e.PrevPage Is CompletionWizardPage1 Then
                    ' Going back from the completion page returns to the detail page for the
                    ' current type, using the same mapping as the forward routing; InterProse ACE
                    ' moves no focus.
                    Select Case cmbConnectionType.Text
                        Case "InterSystems Caché"
                            e.Page = WizardPageSQLOracleCache
                            txtServerSQLOracleCache.Focus()
                        Case "Oracle"
                            e.Page = WizardPageOracle
                            TxtUserNameOracle.Focus()
                        Case "InterSystems IRIS"
                            e.Page = WizardPageSQLOracleCache
                            txtServerSQLOracleCache.Focus()
                        Case "InterSystems IRIS for Health"
                            e.Page = WizardPageSQLOracleCache
                            txtServerSQLOracleCache.Focus()
                        Case "MS Access"
                            e.Page = WizardPageAccess
                            txtDatabaseAccess.Focus()
                        Case "Microsoft OLE DB for ODBC"
                            e.Page = WizardPageADO
                            cmbDSNAdo.Focus()
                        Case "SQL Client"
                            e.Page = WizardPageSQLOracleCache
                            txtServerSQLOracleCache.Focus()
                        Case "Standard ODBC"
                            e.Page = WizardPageODBC
                            cmbDSN.Focus()
                        Case "Rocket U2"
                            e.Page = WizardPageRocketU2
                            cmbDSN.Focus()
                        Case "Snowflake"
                            e.Page = WizardPageSnowflake
                            cmbDSN.Focus()
                        Case "Standard OLEDB"
                            e.Page = WizardPageOLEDB
                            cmbPlatform.Focus()
                        Case "Select Platform"
                            e.Page = WizardPageSelectPlatform
                            cmbDSNSelectPlatform.Focus()
                        Case "RevQ SaaS"
                            e.Page = WizardPageRevQ
                            TxtRevQUsername.Focus()
                        Case "InterSystems DeepSee"
                            e.Page = WizardPageDeepSee
                            TxtDeepSeeServer.Focus()
                        Case "InterSystems IRIS BI"
                            e.Page = WizardPageDeepSee
                            TxtDeepSeeServer.Focus()
                        Case "QuaneVo"
                            e.Page = WizardPageQuaneVo
                            TxtDeepSeeServer.Focus()
                        Case "InterProse ACE"
                            e.Page = WizardPageACE
                        Case "MySQL"
                            e.Page = WizardPageKatabat
                            txtServerKatabat.Focus()
                        Case "Datasent"
                            e.Page = WizardPageDatasent
                            TxtDatasentServer.Focus()
                    End Select
                End If

                ' back to connection type if back button is pressed on connection detail pages.
                If e.PrevPage Is WizardPageODBC Or e.PrevPage Is WizardPageSQLOracleCache Or e.PrevPage Is _
                    WizardPageSelectPlatform Or e.PrevPage Is WizardPageOLEDB Or e.PrevPage Is WizardPageAccess Or e.PrevPage Is _
                    WizardPageADO Or e.PrevPage Is WizardPageRevQ Or e.PrevPage Is WizardPageDeepSee Or e.PrevPage Is WizardPageACE _
                    Or e.PrevPage Is WizardPageQuaneVo Or e.PrevPage Is WizardPageKatabat Or e.PrevPage Is WizardPageSnowflake _
                    Or e.PrevPage Is WizardPageOracle Or e.PrevPage Is WizardPageRocketU2 Or e.PrevPage Is WizardPageDatasent Then
                    ' Any detail page goes back to the type page, where a different type can be
                    ' chosen and the forward step resets the shared controls again. e.PrevPage is
                    ' the page being left, so this test does not match when coming back from the
                    ' completion page, and the choice made above stands.
                    e.Page = ConnectionTypePage
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
