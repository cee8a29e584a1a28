' Runs the page routing of a DevExpress wizard that sets up a data connection. Moving forward from
' the connection-type page, it picks the provider page that matches the chosen type and sets which
' fields there are visible or enabled. Moving forward from a provider page, it builds a connection
' or web-service call from that page's fields, reads table or view metadata, and passes it through
' ExtractSchemaNames and FillSchemasCombo to fill the schema combo on the completion page. Moving
' backward, it returns to the provider page or to the type page. Option Compare Text makes every
' string comparison here case-insensitive, including the Select Case matches on the type text and
' the checks for a blank port.
Option Compare Text
Imports System.Data.Odbc
Imports System.Net
Imports System.Xml.Serialization
Imports DevExpress.DataAccess.Native
Imports DevExpress.Emf
Imports DevExpress.Export.Xl
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DevExpress.XtraPrinting.Native
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports DevExpress.XtraLayout.Utils
Imports System.Text
Imports System.Enum
Imports DevExpress.XtraCharts.Native
Imports NAudio
Imports System.Net.Mail
Imports DevExpress.XtraReports.UI
Imports U2.Data.Client
Imports MySql
Imports Oracle.ManagedDataAccess.Client
Imports DevExpress.XtraEditors.Controls.Native
Imports System.Net.Security
Imports Newtonsoft.Json
Namespace PELLANIA
Partial Public Class LogonWizard
    Inherits DevExpress.XtraEditors.XtraForm


    ''' <summary>
    ''' Handles every page change by setting e.Page to the page to show. Both directions depend on
    ''' cmbConnectionType.Text and on e.PrevPage, the page being left. The outer Try has an empty
    ''' Catch, so an exception that escapes the inner handlers is dropped without a message. The
    ''' page change then goes ahead with whatever e.Page held when the exception was thrown. The
    ''' shared CurrentConnection.DConnection object is written here and read by the schema helpers
    ''' it calls.
    ''' </summary>
    Private Sub WizardControl1_SelectedPageChanging(sender As Object, e As DevExpress.XtraWizard.WizardPageChangingEventArgs) Handles WizardControl1.SelectedPageChanging
        Try
            ' Forward moves do one of two jobs: leaving the type page routes to a provider page,
            ' and leaving a provider page tests the connection and loads schemas.
            If e.Direction = DevExpress.XtraWizard.Direction.Forward Then

                ' Restores the default state of the shared controls on every pass.
                ' WizardPageSQLOracleCache serves four connection types, and the connector
                ' branches below disable its fields. Without this reset, fields disabled or shown
                ' for an earlier choice would stay that way after the user picked another type.
                If e.PrevPage Is ConnectionTypePage Then
                    chkTrusted.Visible = False
                    ChkSSLTLS.Visible = False
                    txtServerSQLOracleCache.Enabled = True
                    txtInstanceSQLOracleCache.Enabled = True
                    txtPortSQLOracleCache.Enabled = True
                    txtDatabaseSQLOracleCache.Enabled = True
                    chkTrusted.Enabled = True
                    ChkSSLTLS.Enabled = True
                    BtnResolveHostIP.Visible = False
                    txtServerKatabat.Enabled = True
                    txtPortKatabat.Enabled = True
                    txtDatabaseKatabat.Enabled = True
                    ' Because of Option Compare Text, the matches are case-insensitive. If the
                    ' text matches no case, e.Page keeps the value it had when the event fired.
                    Select Case cmbConnectionType.Text
                        ' Cache, IRIS and SQL/Oracle Family/Cache all use the same
                        ' SQL/Oracle/Cache page and show the SSL/TLS checkbox. SQL/Oracle Family
                        ' shows the trusted checkbox instead.
                        Case "InterSystems Cache"
                            e.Page = WizardPageSQLOracleCache
                            Me.txtServerSQLOracleCache.Focus()
                            ChkSSLTLS.Visible = True
                        Case "Datasent"
                            e.Page = WizardPageDatasent
                            TxtDatasentServer.Focus()

                        Case "SQL/Oracle Family/Cache"
                            e.Page = WizardPageSQLOracleCache
                            Me.txtServerSQLOracleCache.Focus()
                            ChkSSLTLS.Visible = True
                            ' In connector mode the server, instance, port and database fields and
                            ' both checkboxes are locked but not cleared, and the resolve-host
                            ' button is shown. The completion step still copies the locked fields'
                            ' current text into DConnection.
                            If ChkUseDataServiceConnector.Checked Then
                                txtServerSQLOracleCache.Enabled = False
                                txtInstanceSQLOracleCache.Enabled = False
                                txtPortSQLOracleCache.Enabled = False
                                txtDatabaseSQLOracleCache.Enabled = False
                                chkTrusted.Enabled = False
                                ChkSSLTLS.Enabled = False
                                BtnResolveHostIP.Visible = True
                            End If

                        Case "InterSystems IRIS"
                            e.Page = WizardPageSQLOracleCache
                            Me.txtServerSQLOracleCache.Focus()
                            ChkSSLTLS.Visible = True

                        Case "Access"
                            e.Page = WizardPageAccess
                            Me.txtDatabaseAccess.Focus()


                        Case "ADO"

                            e.Page = WizardPageADO
                            Me.cmbDSNAdo.Focus()


                        ' The only type that shows chkTrusted, so the SQL/Oracle Family branch
                        ' below is the main reader of its Integrated Security choice.
                        Case "SQL/Oracle Family"
                            e.Page = WizardPageSQLOracleCache
                            chkTrusted.Visible = True
                            Me.txtServerSQLOracleCache.Focus()

                        Case "ODBC"

                            e.Page = WizardPageODBC
                            Me.cmbDSN.Focus()

                        ' Several types reuse pages with different names: OpenEdgeProgress uses
                        ' the RocketU2 page, LightSpeed the Snowflake page, SAP and SAP/ERP the
                        ' DeepSee page, and ViewReports the QuaneVo page.
                        Case "OpenEdgeProgress"
                            e.Page = WizardPageRocketU2
                            Me.TxtServerRocketU2.Focus()
                        Case "LightSpeed"
                            e.Page = WizardPageSnowflake
                            Me.CmbDSNSnowflake.Focus()

                        Case "OLEDB"
                            e.Page = WizardPageOLEDB
                            Me.cmbPlatform.Focus()
                        Case "Select Platform"
                            e.Page = WizardPageSelectPlatform
                            Me.cmbDSNSelectPlatform.Focus()
                        Case "RevQ"
                            e.Page = WizardPageRevQ
                            Me.TxtRevQUsername.Focus()
                        Case "SAP"
                            e.Page = WizardPageDeepSee
                            TxtDeepSeeServer.Focus()
                        Case "SAP/ERP"
                            e.Page = WizardPageDeepSee
                            Me.TxtDeepSeeServer.Focus()
                        Case "ViewReports"
                            e.Page = WizardPageQuaneVo
                            TxtWRURL.Focus()
                        Case "ACE"
                            e.Page = WizardPageACE
                            Me.TxtACEAPIKey.Focus()
                        ' Follows the same connector pattern as SQL/Oracle Family/Cache, but
                        ' KATABAT has no SSL or trusted checkboxes to lock.
                        Case "KATABAT"
                            e.Page = WizardPageKatabat
                            txtServerKatabat.Focus()
                            If ChkUseDataServiceConnector.Checked Then
                                txtServerKatabat.Enabled = False
                                txtPortKatabat.Enabled = False

                                txtDatabaseKatabat.Enabled = False

                                BtnResolveHostIP.Visible = True
                            End If
                        Case "Oracle"
                            e.Page = WizardPageOracle
                            TxtUserNameOracle.Focus()
                    End Select

                ElseIf e.PrevPage Is WizardPageODBC Or e.PrevPage Is WizardPageSQLOracleCache _
                    Or e.PrevPage Is WizardPageSelectPlatform Or e.PrevPage Is WizardPageOLEDB Or e.PrevPage Is WizardPageAccess Or e.PrevPage Is WizardPageADO Or e.PrevPage Is WizardPageRevQ Or e.PrevPage Is WizardPageACE Or e.PrevPage Is WizardPageQuaneVo Or e.PrevPage Is WizardPageDeepSee Or e.PrevPage Is WizardPageKatabat Or e.PrevPage Is WizardPageSnowflake Or e.PrevPage Is WizardPageOracle Or e.PrevPage Is WizardPageRocketU2 Or e.PrevPage Is WizardPageDatasent Then
                    ' Going forward from any provider page always leads to the completion page.
                    ' The schema label and combo are made visible first, so that the Select
                    ' Platform case can hide them again later in this pass.
                    e.Page = CompletionWizardPage1
                    Me.LblSelectedSchemas.Visible = True
                    Me.CmbSchemas.Visible = True

                    ' RevQ, ACE and ViewReports have no Try of their own, so their exceptions end
                    ' in the Catch of this block, which shows the message. The completion
                    ' page still opens.
                    Try
                        ' Each case that connects follows the same order: set a connection string,
                        ' Open, read metadata with GetSchema, turn it into names with
                        ' ExtractSchemaNames, call FillSchemasCombo, then Close. Access, ADO,
                        ' OLEDB and Datasent have no case here, so no connection is tried and the
                        ' combo keeps its earlier contents.
                        Select Case Me.cmbConnectionType.Text

                            Case "SQL/Oracle Family"
                                ' A new SqlConnection replaces DConnection.Connection each time
                                ' this page is left, so nothing from an earlier attempt carries
                                ' over.
                                Me.CurrentConnection.DConnection.Connection = New SqlClient.SqlConnection()

                                Try


                                    ' The trusted path uses SSPI with no credentials; the other
                                    ' path sends UID and PWD. Both build the Data Source from
                                    ' server, instance and port through FormatHostandIP with True.
                                    ' Both also enable MultipleActiveResultSets.
                                    If chkTrusted.Checked Then
                                        ConnectionString = "Data Source = " & FormatHostandIP(Me.txtServerSQLOracleCache.Text, Me.txtInstanceSQLOracleCache.Text, Me.txtPortSQLOracleCache.Text, True) & ";  Initial Catalog = " & Me.txtDatabaseSQLOracleCache.Text & "; Integrated Security=SSPI;MultipleActiveResultSets=True"
                                    Else

                                        ConnectionString = "UID=" & Me.txtUsernameSQLOracleCache.Text & ";PWD=" & Me.txtPasswordSQLOracleCache.Text & ";  Initial Catalog = " & Me.txtDatabaseSQLOracleCache.Text & ";Data Source = " & FormatHostandIP(Me.txtServerSQLOracleCache.Text, Me.txtInstanceSQLOracleCache.Text, Me.txtPortSQLOracleCache.Text, True) & ";MultipleActiveResultSets=True"

                                    End If

                                    Me.CurrentConnection.DConnection.Connection.ConnectionString = ConnectionString
                                    Me.CurrentConnection.DConnection.Connection.Open()
                                    ' For SqlClient, the fourth restriction of the Tables
                                    ' collection is the table type. "BASE TABLE" keeps views out,
                                    ' so only schemas that own real tables are listed.
                                    Dim SchemasList As DataTable = Me.CurrentConnection.DConnection.Connection.GetSchema("Tables", {Nothing, Nothing, Nothing, "BASE TABLE"})
                                    Dim AvailableSchemaList As List(Of String) = ExtractSchemaNames(SchemasList, Me.cmbConnectionType.Text, Nothing, "")
                                    FillSchemasCombo(AvailableSchemaList)

                                    ' Close is called both here and in the Catch. A failed Open or
                                    ' GetSchema therefore does not leave the connection open for
                                    ' the next attempt.
                                    Me.CurrentConnection.DConnection.Connection.Close()
                                Catch ex As Exception
                                    Me.CurrentConnection.DConnection.Connection.Close()
                                    XtraMessageBox.Show(ex.Message)
                                End Try

                            Case "Oracle"
                                ' The Oracle case builds its connection string with
                                ' OracleConnectionStringBuilder. The Oracle page supplies user,
                                ' password and data source, and the builder sets a 30-second
                                ' connect timeout.
                                Me.CurrentConnection.DConnection.Connection = New Oracle.ManagedDataAccess.Client.OracleConnection()
                                Dim ConnBuilder As New Oracle.ManagedDataAccess.Client.OracleConnectionStringBuilder()
                                ConnBuilder.ConnectionTimeout = 30
                                ConnBuilder.UserID = Me.TxtUserNameOracle.Text
                                ConnBuilder.Password = Me.TxtPasswordOracle.Text
                                ConnBuilder.DataSource = Me.TxtDataSourceOracle.Text
                                Try
                                    If chkTrusted.Checked Then
                                        ConnectionString = "Data Source = " & FormatHostandIP(Me.txtServerSQLOracleCache.Text, Me.txtInstanceSQLOracleCache.Text, Me.txtPortSQLOracleCache.Text, True) & ";Data Source = " & Me.txtDatabaseSQLOracleCache.Text & "; Integrated Security=SSPI;MultipleActiveResultSets=True"
                                    Else

                                        ConnectionString = "UID=" & Me.txtUsernameSQLOracleCache.Text & ";PWD=" & Me.txtPasswordSQLOracleCache.Text & ";Data Source = " & Me.txtDatabaseSQLOracleCache.Text & ";Data Source = " & FormatHostandIP(Me.txtServerSQLOracleCache.Text, Me.txtInstanceSQLOracleCache.Text, Me.txtPortSQLOracleCache.Text, True) & ";MultipleActiveResultSets=True"

                                    End If

                                    ' The string set on the connection is the builder's. Only the
                                    ' Oracle page's three fields and the timeout take effect.
                                    Me.CurrentConnection.DConnection.Connection.ConnectionString = ConnBuilder.ConnectionString()
                                    Me.CurrentConnection.DConnection.Connection.Open()
                                    ' The Oracle Tables collection takes an owner and a table
                                    ' name. Passing Nothing for both returns the tables of every
                                    ' owner the login can see.
                                    Dim SchemasList As DataTable = Me.CurrentConnection.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing})
                                    Dim AvailableSchemaList As List(Of String) = ExtractSchemaNames(SchemasList, Me.cmbConnectionType.Text, Nothing, "")
                                    FillSchemasCombo(AvailableSchemaList)

                                    Me.CurrentConnection.DConnection.Connection.Close()
                                Catch ex As Exception
                                    Dim dr As DialogResult = XtraMessageBox.Show(ex.Message)
                                End Try

                            ' Cache connects with the InterSystems CacheClient. A blank port
                            ' becomes 1972, so a blank field with server "db1" gives "Data Source
                            ' = db1;Port=1972;…". Appending ChkSSLTLS.Checked writes
                            ' "Encrypt=True" or "Encrypt=False". The string goes through
                            ' FixCacheURI(…, False) before the connection uses it.
                            Case "InterSystems Cache"
                                Me.CurrentConnection.DConnection.Connection = New InterSystems.Data.CacheClient.CacheConnection()
                                Try
                                    Dim port As String = Me.txtPortSQLOracleCache.Text
                                    If port = "" Then port = "1972"
                                    Dim Param As String = FormatHostandIP(Me.txtServerSQLOracleCache.Text, Me.txtInstanceSQLOracleCache.Text, port, False)
                                    Dim Log As String() = Param.Split({"\"}, StringSplitOptions.RemoveEmptyEntries)


                                    ConnectionString = "Data Source = " & Me.txtServerSQLOracleCache.Text & ";Port=" & port & ";Namespace=" & Me.txtDatabaseSQLOracleCache.Text & ";Encrypt=" & ChkSSLTLS.Checked & ";Password=" & Me.txtPasswordSQLOracleCache.Text & ";User ID=" & Me.txtUsernameSQLOracleCache.Text & ";"
                                    Me.CurrentConnection.DConnection.Connection.ConnectionString = FixCacheURI(ConnectionString, False)
                                    Me.CurrentConnection.DConnection.Connection.Open()


                                    ' Tables and views are fetched separately and merged into one
                                    ' DataTable. Merge appends the view rows, so
                                    ' ExtractSchemaNames sees schemas that hold only views as
                                    ' well.
                                    Dim Schemas As DataTable = Me.CurrentConnection.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})
                                    Dim AvailableCacheSchemas As DataTable = Me.CurrentConnection.DConnection.Connection.GetSchema("Views", New String() {Nothing, Nothing, Nothing})

                                    Schemas.Merge(AvailableCacheSchemas)
                                    Dim AvailableSchemaList As List(Of String) = ExtractSchemaNames(Schemas, Me.cmbConnectionType.Text, Nothing, "")
                                    FillSchemasCombo(AvailableSchemaList)


                                    Me.CurrentConnection.DConnection.Connection.Close()
                                Catch ex As Exception
                                    Dim dr As DialogResult = XtraMessageBox.Show(ex.Message)
                                End Try

                            ' This type takes one of two paths. With the data service connector,
                            ' schemas come back as JSON through GetSchemas. Without it, the case
                            ' opens a direct IRISClient connection.
                            Case "SQL/Oracle Family/Cache"

                                Try
                                    ' The connector path opens no local connection. It copies the
                                    ' page's fields and the connector address and API key into
                                    ' DConnection, which GetSchemas then reads. It makes two
                                    ' calls, first "Tables" then "Views", and deserializes each
                                    ' JSON result into a DataTable before merging them.
                                    If Me.ChkUseDataServiceConnector.Checked Then
                                        Dim port As String = Me.txtPortSQLOracleCache.Text
                                        If port = "" Then port = "1972"

                                        Me.CurrentConnection.DConnection.Server = txtServerSQLOracleCache.Text
                                        Me.CurrentConnection.DConnection.Port = port
                                        Me.CurrentConnection.DConnection.Database = txtDatabaseSQLOracleCache.Text
                                        Me.CurrentConnection.DConnection.TLSSSL = ChkSSLTLS.Checked
                                        Me.CurrentConnection.DConnection.UserName = txtUsernameSQLOracleCache.Text
                                        Me.CurrentConnection.DConnection.Password = txtPasswordSQLOracleCache.Text
                                        Me.CurrentConnection.DConnection.UseDataServiceConnector = True
                                        Me.CurrentConnection.DConnection.DataServiceConnector = TxtDataServiceConnector.Text
                                        Me.CurrentConnection.DConnection.APIKey = TxtDataServiceAPIKey.Text

                                        Dim TempQueryResult As StandardQueryResult = GetSchemas(Me.CurrentConnection, "Tables")
                                        ' Only the Tables call's Message is compared with
                                        ' "SUCCESS". If the Views result cannot be deserialized,
                                        ' the exception goes to the Catch below and its message is
                                        ' shown.
                                        If TempQueryResult.Message = "SUCCESS" Then

                                            Dim Tables As DataTable = JsonConvert.DeserializeObject(Of DataTable)(TempQueryResult.Result)
                                            Dim TempQueryResult2 As StandardQueryResult = GetSchemas(Me.CurrentConnection, "Views")

                                            Dim Views As DataTable = JsonConvert.DeserializeObject(Of DataTable)(TempQueryResult2.Result)
                                            Tables.Merge(Views)

                                            Dim AvailableSchemaList As List(Of String) = ExtractSchemaNames(Tables, Me.cmbConnectionType.Text, Nothing, "")
                                            FillSchemasCombo(AvailableSchemaList)
                                        Else
                                            ' On a non-success result, the service's message text
                                            ' is shown as it came back, and the combo is not
                                            ' refilled.
                                            Dim dr As DialogResult = XtraMessageBox.Show(TempQueryResult.Message)
                                        End If



                                    Else

                                        ' The direct path builds the same string as the Cache and
                                        ' IRIS cases, with the 1972 default port and the Encrypt
                                        ' flag, and connects with the IRISClient driver.
                                        Me.CurrentConnection.DConnection.Connection = New InterSystems.Data.IRISClient.IRISConnection
                                        Dim port As String = Me.txtPortSQLOracleCache.Text
                                        If port = "" Then port = "1972"

                                        Dim Param As String = FormatHostandIP(Me.txtServerSQLOracleCache.Text, Me.txtInstanceSQLOracleCache.Text, port, False)
                                        Dim Log As String() = Param.Split({"\"}, StringSplitOptions.RemoveEmptyEntries)


                                        ConnectionString = "Data Source = " & Me.txtServerSQLOracleCache.Text & ";Port=" & port & ";Namespace=" & Me.txtDatabaseSQLOracleCache.Text & ";Encrypt=" & ChkSSLTLS.Checked & ";Password=" & Me.txtPasswordSQLOracleCache.Text & ";User ID=" & Me.txtUsernameSQLOracleCache.Text & ";"
                                        Me.CurrentConnection.DConnection.Connection.ConnectionString = FixCacheURI(ConnectionString, False)
                                        Me.CurrentConnection.DConnection.Connection.Open()


                                        Dim SQLSchemasList As DataTable = Me.CurrentConnection.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})
                                        Dim CacheSchemasList As DataTable = Me.CurrentConnection.DConnection.Connection.GetSchema("Views", New String() {Nothing, Nothing, Nothing})

                                        SQLSchemasList.Merge(CacheSchemasList)
                                        Dim AvailableSchemaList As List(Of String) = ExtractSchemaNames(SQLSchemasList, Me.cmbConnectionType.Text, Nothing, "")
                                        FillSchemasCombo(AvailableSchemaList)

                                        Me.CurrentConnection.DConnection.Connection.Close()

                                    End If


                                Catch ex As Exception
                                    XtraMessageBox.Show(ex.Message)

                                End Try

                            ' KATABAT uses the same connector-or-direct split, but reads the
                            ' Katabat page's own fields and sends no TLS setting. The direct path
                            ' connects with MySQL.
                            Case "KATABAT"
                                Try
                                    If Me.ChkUseDataServiceConnector.Checked Then
                                        Me.CurrentConnection.DConnection.Server = txtServerKatabat.Text
                                        Me.CurrentConnection.DConnection.Port = txtPortKatabat.Text
                                        Me.CurrentConnection.DConnection.Database = txtDatabaseKatabat.Text
                                        Me.CurrentConnection.DConnection.UserName = txtUsernameKatabat.Text
                                        Me.CurrentConnection.DConnection.Password = txtPasswordKatabat.Text
                                        Me.CurrentConnection.DConnection.UseDataServiceConnector = True
                                        Me.CurrentConnection.DConnection.DataServiceConnector = TxtDataServiceConnector.Text
                                        Me.CurrentConnection.DConnection.APIKey = TxtDataServiceAPIKey.Text

                                        Dim TempQueryResult As StandardQueryResult = GetSchemas(Me.CurrentConnection, "Tables")
                                        If TempQueryResult.Message = "SUCCESS" Then

                                            Dim Tables As DataTable = JsonConvert.DeserializeObject(Of DataTable)(TempQueryResult.Result)
                                            Dim TempQueryResult2 As StandardQueryResult = GetSchemas(Me.CurrentConnection, "Views")

                                            Dim Views As DataTable = JsonConvert.DeserializeObject(Of DataTable)(TempQueryResult2.Result)
                                            Tables.Merge(Views)

                                            Dim AvailableSchemaList As List(Of String) = ExtractSchemaNames(Tables, Me.cmbConnectionType.Text, Nothing, "")
                                            FillSchemasCombo(AvailableSchemaList)
                                        Else
                                            Dim dr As DialogResult = XtraMessageBox.Show(TempQueryResult.Message)


                                        End If

                                    Else
                                        Me.CurrentConnection.DConnection.Connection = New MySql.Data.MySqlClient.MySqlConnection()
                                        ' A blank port becomes 3306UI; otherwise CUInt converts
                                        ' the text, so "3307" gives 3307. Non-numeric text makes
                                        ' CUInt throw, and the Catch below shows the message.
                                        ConnectionString = (New MySql.Data.MySqlClient.MySqlConnectionStringBuilder With {.Server = txtServerKatabat.Text, .Port = If(txtPortKatabat.Text = "", 3306UI, CUInt(txtPortKatabat.Text)), .Database = txtDatabaseKatabat.Text, .Password = txtPasswordKatabat.Text, .UserID = txtUsernameKatabat.Text}).ConnectionString
                                        Me.CurrentConnection.DConnection.Connection.ConnectionString = ConnectionString
                                        Me.CurrentConnection.DConnection.Connection.Open()

                                        Dim Tables As DataTable = Me.CurrentConnection.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})
                                        Dim Views As DataTable = Me.CurrentConnection.DConnection.Connection.GetSchema("Views", New String() {Nothing, Nothing, Nothing})
                                        Tables.Merge(Views)
                                        Dim AvailableSchemaList As List(Of String) = ExtractSchemaNames(Tables, Me.cmbConnectionType.Text, Nothing, "")
                                        FillSchemasCombo(AvailableSchemaList)
                                        Me.CurrentConnection.DConnection.Connection.Close()
                                    End If

                                Catch ex As Exception
                                    ' Close is called only in direct mode, because the connector
                                    ' path never opens a local connection in this case.
                                    If Not Me.ChkUseDataServiceConnector.Checked Then Me.CurrentConnection.DConnection.Connection.Close()
                                    Dim dr As DialogResult = XtraMessageBox.Show(ex.Message)
                                End Try

                            ' IRIS matches the Cache case except that it uses the IRISClient
                            ' driver: the same 1972 default, Encrypt flag, FixCacheURI step and
                            ' merge of tables and views.
                            Case "InterSystems IRIS"
                                Me.CurrentConnection.DConnection.Connection = New InterSystems.Data.IRISClient.IRISConnection()

                                Try
                                    Dim port As String = Me.txtPortSQLOracleCache.Text
                                    If port = "" Then port = "1972"

                                    Dim Param As String = FormatHostandIP(Me.txtServerSQLOracleCache.Text, Me.txtInstanceSQLOracleCache.Text, port, False)
                                    Dim Log As String() = Param.Split({"\"}, StringSplitOptions.RemoveEmptyEntries)


                                    ConnectionString = "Data Source = " & Me.txtServerSQLOracleCache.Text & ";Port=" & port & ";Namespace=" & Me.txtDatabaseSQLOracleCache.Text & ";Encrypt=" & ChkSSLTLS.Checked & ";Password=" & Me.txtPasswordSQLOracleCache.Text & ";User ID=" & Me.txtUsernameSQLOracleCache.Text & ";"
                                    Me.CurrentConnection.DConnection.Connection.ConnectionString = FixCacheURI(ConnectionString, False)
                                    Me.CurrentConnection.DConnection.Connection.Open()

                                    Dim SchemaList As DataTable = Me.CurrentConnection.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})
                                    Dim IRISSchemas As DataTable = Me.CurrentConnection.DConnection.Connection.GetSchema("Views", New String() {Nothing, Nothing, Nothing})
                                    SchemaList.Merge(IRISSchemas)
                                    Dim AvailableSchemaList As List(Of String) = ExtractSchemaNames(SchemaList, Me.cmbConnectionType.Text, Nothing, "")
                                    FillSchemasCombo(AvailableSchemaList)

                                    Me.CurrentConnection.DConnection.Connection.Close()
                                Catch ex As Exception
                                    Dim dr As DialogResult = XtraMessageBox.Show(ex.Message)
                                End Try
                            ' SAP Business One connects over ODBC with the ODBC page's DSN, user
                            ' and password. It merges views into tables the same way the
                            ' driver-based cases do.
                            Case "SAP Business One"
                                Me.CurrentConnection.DConnection.Connection = New System.Data.Odbc.OdbcConnection()
                                Try
                                    ConnectionString = "DSN=" & Me.cmbDSN.Text & ";UID=" & Me.txtUsernameODBC.Text & ";PWD=" & Me.txtPasswordODBC.Text & ";"
                                    Me.CurrentConnection.DConnection.Connection.ConnectionString = ConnectionString
                                    Me.CurrentConnection.DConnection.Connection.Open()
                                    Dim Tables As DataTable = Me.CurrentConnection.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})
                                    Dim Views As DataTable = Me.CurrentConnection.DConnection.Connection.GetSchema("Views", New String() {Nothing, Nothing, Nothing})
                                    Tables.Merge(Views)

                                    Dim AvailableSchemaList As List(Of String) = ExtractSchemaNames(Tables, Me.cmbConnectionType.Text, Nothing, "")
                                    FillSchemasCombo(AvailableSchemaList)

                                    Me.CurrentConnection.DConnection.Connection.Close()
                                Catch ex As Exception
                                    Dim dr As DialogResult = XtraMessageBox.Show(ex.Message)
                                End Try
                            ' Plain ODBC reads only the Tables collection, so schemas that hold
                            ' only views are not listed for this type.
                            Case "ODBC"
                                Me.CurrentConnection.DConnection.Connection = New System.Data.Odbc.OdbcConnection()
                                Try

                                    ConnectionString = "DSN=" & Me.cmbDSN.Text & ";UID=" & Me.txtUsernameODBC.Text & ";PWD=" & Me.txtPasswordODBC.Text & ";"
                                    Me.CurrentConnection.DConnection.Connection.ConnectionString = ConnectionString
                                    Me.CurrentConnection.DConnection.Connection.Open()
                                    Dim SchemasList As DataTable = Me.CurrentConnection.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})

                                    Dim AvailableSchemaList As List(Of String) = ExtractSchemaNames(SchemasList, Me.cmbConnectionType.Text, Nothing, "")
                                    FillSchemasCombo(AvailableSchemaList)

                                    Me.CurrentConnection.DConnection.Connection.Close()
                                Catch ex As Exception
                                    Dim dr As DialogResult = XtraMessageBox.Show(ex.Message)
                                End Try

                            ' OpenEdgeProgress connects through the U2 client with ServerType
                            ' "UniVerse". Pooling is turned off, so Close releases the physical
                            ' connection instead of returning it to a pool.
                            Case "OpenEdgeProgress"
                                Me.CurrentConnection.DConnection.Connection = New U2Connection()

                                Try
                                    Dim builder As New U2ConnectionStringBuilder()
                                    builder.UserID = TxtUsernameRocketU2.Text
                                    builder.Password = TxtPasswordRocketU2.Text
                                    builder.Server = TxtServerRocketU2.Text
                                    builder.Database = TxtDatabaseRocketU2.Text
                                    builder.ServerType = "UniVerse"
                                    builder.Pooling = False
                                    ConnectionString = builder.ToString()
                                    Me.CurrentConnection.DConnection.Connection.ConnectionString = ConnectionString
                                    Me.CurrentConnection.DConnection.Connection.Open()

                                    Dim SchemaList As DataTable = Me.CurrentConnection.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})
                                    Dim AvailableSchemaList As List(Of String) = ExtractSchemaNames(SchemaList, Me.cmbConnectionType.Text, Nothing, "")
                                    FillSchemasCombo(AvailableSchemaList)
                                    Me.CurrentConnection.DConnection.Connection.Close()
                                Catch ex As Exception
                                    Dim dr As DialogResult = XtraMessageBox.Show(ex.Message)
                                End Try
                            ' LightSpeed connects over ODBC using the Snowflake page's DSN and
                            ' credentials. It first runs "Show schemas" to build its own list,
                            ' then reads the Tables metadata.
                            Case "LightSpeed"
                                Me.CurrentConnection.DConnection.Connection = New System.Data.Odbc.OdbcConnection()
                                Try

                                    ConnectionString = "DSN=" & CmbDSNSnowflake.Text & ";UID=" & TxtUsernameSnowflake.Text & ";PWD=" & TxtPasswordSnowflake.Text & ";"
                                    Me.CurrentConnection.DConnection.Connection.ConnectionString = ConnectionString
                                    Me.CurrentConnection.DConnection.Connection.Open()
                                    Dim cmd As New System.Data.Odbc.OdbcCommand
                                    cmd.Connection = Me.CurrentConnection.DConnection.Connection
                                    cmd.CommandText = "Show schemas"

                                    Dim da As New System.Data.Odbc.OdbcDataAdapter(cmd)
                                    Dim ds As New DataTable()
                                    Dim schemas = da.Fill(ds)

                                    ' The list is replaced, not added to, so schema names from an
                                    ' earlier pass do not pile up. It is passed to
                                    ' ExtractSchemaNames as the third argument, where every other
                                    ' case passes Nothing.
                                    Me.CurrentConnection.AvailableSchemas = New List(Of String)
                                    For Each row As DataRow In ds.Rows
                                        ' row(1) contains the schema name
                                        Me.CurrentConnection.AvailableSchemas.Add(row(1).ToString())
                                    Next

                                    Dim SchemasList As DataTable = Me.CurrentConnection.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})
                                    Dim AvailableSchemaList As List(Of String) = ExtractSchemaNames(SchemasList, Me.cmbConnectionType.Text,
                                                                                               Me.CurrentConnection.AvailableSchemas, "")
                                    FillSchemasCombo(AvailableSchemaList)
                                    Me.CurrentConnection.DConnection.Connection.Close()
                                Catch ex As Exception
                                    XtraMessageBox.Show(ex.Message)
                                End Try

                            ' Select Platform checks cmbPlatform before connecting. If it is
                            ' empty, the user gets a prompt and no connection is tried, but e.Page
                            ' already points at the completion page. Otherwise the DSN is opened
                            ' only to prove it works, and the schema controls are hidden because
                            ' no schema list is built for this type.
                            Case "Select Platform"

                                Me.CurrentConnection.DConnection.Connection = New System.Data.Odbc.OdbcConnection()
                                Try
                                    If Me.cmbPlatform.Text = "" Then
                                        XtraMessageBox.Show("Select a Database Platform from the list")
                                        Me.cmbPlatform.Focus()
                                    Else
                                        ConnectionString = "DSN=" & Me.cmbDSNSelectPlatform.Text & ";UID=" & Me.txtUsernameSelectPlatform.Text & ";PWD=" & Me.txtPasswordSelectPlatform.Text & ";"
                                        Me.CurrentConnection.DConnection.Connection.ConnectionString = ConnectionString
                                        Me.CurrentConnection.DConnection.Connection.Open()

                                        Me.LblSelectedSchemas.Visible = False
                                        Me.CmbSchemas.Visible = False

                                        Me.CurrentConnection.DConnection.Connection.Close()
                                    End If
                                Catch ex As Exception
                                    Dim dr As DialogResult = XtraMessageBox.Show(ex.Message)
                                End Try

                            ' RevQ calls a SOAP web service instead of opening a database
                            ' connection. The callback is set on ServicePointManager, so it
                            ' affects every HTTPS request in the process. It accepts a certificate
                            ' only when there are no SSL policy errors.
                            Case "RevQ"
                                Dim RevQClient As New RevQService.RevQWebService
                                ServicePointManager.ServerCertificateValidationCallback = Function(certSender, certificate, chain, errors) errors = SslPolicyErrors.None
                                Me.CurrentConnection.DConnection.Connection.ConnectionString = Me.CurrentConnection.DConnection.Server
                                Dim wr As RevQService.WebServiceResponse = RevQClient.GetReportsDataService(TxtRevQUsername.Text, TxtRevQPassword.Text, TxtRevQOrganization.Text, "YOUR_CUSTOMER_ID")

                                ' The first table of the returned DataSet is what
                                ' ExtractSchemaNames works on.
                                Dim DS As DataSet = wr.Dataset
                                Dim AvailableSchemaList As List(Of String) = ExtractSchemaNames(DS.Tables(0), Me.cmbConnectionType.Text, Nothing, "")
                                FillSchemasCombo(AvailableSchemaList)

                            ' SAP and SAP/ERP are matched so they fall into no other case. VB
                            ' Select Case does not fall through, so both do nothing, and the combo
                            ' keeps its earlier contents.
                            Case "SAP"
                            Case "SAP/ERP"

                            ' ACE posts to the URL in TxtACEServer with WebClient. WebClient adds
                            ' the QueryString entries to the request address. output_params is
                            ' wrapped as a one-key JSON object, so a parameter of abc becomes
                            ' {"abc":true}.
                            Case "ACE"
                                Dim client As New Net.WebClient()
                                client.Encoding = System.Text.Encoding.UTF8

                                client.QueryString = New System.Collections.Specialized.NameValueCollection()
                                client.QueryString.Add("report_name", Me.TxtACEReportName.Text)
                                client.QueryString.Add("api_key", Me.TxtACEAPIKey.Text)
                                client.QueryString.Add("customer_id", Me.TxtACECustomerID.Text)
                                client.QueryString.Add("format", "JSON")
                                client.QueryString.Add("json_type", "output2")
                                client.QueryString.Add("output_params", "{""" & Me.TxtParameter.Text & """:true}")

                                Dim bytes As Byte() = client.UploadData(Me.TxtACEServer.Text, "POST", System.Text.Encoding.UTF8.GetBytes(client.QueryString.ToString))
                                Dim response As String = client.Encoding.GetString(bytes)

                                ' The response is parsed without a target type and read
                                ' late-bound. "result_set_mapping" is read as a list of objects,
                                ' each of which becomes one row.
                                Dim de = Newtonsoft.Json.JsonConvert.DeserializeObject(response)

                                Dim list = de("result_set_mapping")
                                Dim DT As New DataTable
                                ' The columns come only from the property names of the first
                                ' object, and Exit For stops after it. Each column is added by
                                ' name alone, so every column is typed String.
                                For Each obj In list.Children()
                                    For Each item In obj.Children()
                                        DT.Columns.Add(item.name)
                                    Next
                                    Exit For
                                Next

                                ' Values are placed by position, not by name, so each object's
                                ' properties must come in the same order as the first one's. For
                                ' example, [{"a":1,"b":2},{"a":3,"b":4}] gives columns a and b
                                ' with rows (1,2) and (3,4).
                                For Each obj In list.Children()
                                    Dim dro = DT.NewRow
                                    Dim i As Integer = 0
                                    For Each item In obj.Children()
                                        dro(i) = item.value.Value
                                        i += 1
                                    Next
                                    DT.Rows.Add(dro)
                                Next

                                ' ACE is the only case that passes a customer ID to
                                ' ExtractSchemaNames; all the others pass an empty string.
                                Dim AvailableSchemaList As List(Of String) = ExtractSchemaNames(DT, Me.cmbConnectionType.Text, Nothing, Me.TxtACECustomerID.Text)
                                FillSchemasCombo(AvailableSchemaList)

                            ' ViewReports puts the page's values into DConnection before any call:
                            ' the URL as Server, the chosen connection as Database, the value
                            ' field as APIKey, and the AD checkbox as Trusted. The API-key
                            ' checkbox goes into SelectedProduct, and Type is set to
                            ' "ViewReports".
                            Case "ViewReports"
                                Me.CurrentConnection.DConnection.Server = Me.TxtWRURL.Text
                                Me.CurrentConnection.DConnection.UserName = Me.TxtWRUsername.Text
                                Me.CurrentConnection.DConnection.Password = Me.TxtWRPassword.Text
                                Me.CurrentConnection.DConnection.Database = Me.CmbWRConnections.EditValue
                                Me.CurrentConnection.DConnection.APIKey = Me.TxtQuaneVoValue.EditValue
                                Me.CurrentConnection.DConnection.Trusted = Me.ChkWRAD.Checked
                                Me.CurrentConnection.DConnection.SelectedProduct = Me.ChkWRUseAPIKey.Checked
                                Me.CurrentConnection.DConnection.Type = "ViewReports"
                                ' GetTableNames with True acts as a connection test. The table
                                ' list is fetched only when the test returns "SUCCESS".
                                Dim Testresult = vbModuleQueryResult.GetTableNames(Me.CurrentConnection, True)


                                ' If the test fails, nothing is shown and the combo is not
                                ' refilled. ExtractSchemaNames then gets tempResult.ConnectionType
                                ' instead of the combo text.
                                If Testresult = "SUCCESS" Then
                                    Dim tempResult = GetTableNames_JSon(Me.CurrentConnection, "Tables")
                                    Dim tempTable As DataTable = JsonConvert.DeserializeObject(Of DataTable)(tempResult.Result)
                                    Dim AvailableSchemaList As List(Of String) = ExtractSchemaNames(tempTable, tempResult.ConnectionType, Nothing, "")
                                    FillSchemasCombo(AvailableSchemaList)

                                End If

                        End Select

                    Catch ex As Exception
                        XtraMessageBox.Show(ex.Message)

                    End Try
                End If
            End If

            ' Backward moves mirror the forward routing, with e.PrevPage again naming the page
            ' being left.
            If e.Direction = DevExpress.XtraWizard.Direction.Backward Then

                ' Leaving the completion page goes back to the provider page of the current type,
                ' using the same type-to-page mapping as the forward move. The ACE case sets the
                ' page but does not move focus.
                If e.PrevPage Is CompletionWizardPage1 Then
                    Select Case Me.cmbConnectionType.Text
                        Case "InterSystems Cache"
                            e.Page = WizardPageSQLOracleCache
                            Me.txtServerSQLOracleCache.Focus()
                        Case "Oracle"
                            e.Page = WizardPageOracle
                            Me.TxtUserNameOracle.Focus()
                        Case "SQL/Oracle Family/Cache"
                            e.Page = WizardPageSQLOracleCache
                            Me.txtServerSQLOracleCache.Focus()
                        Case "InterSystems IRIS"
                            e.Page = WizardPageSQLOracleCache
                            Me.txtServerSQLOracleCache.Focus()
                        Case "Access"
                            e.Page = WizardPageAccess
                            Me.txtDatabaseAccess.Focus()
                        Case "ADO"
                            e.Page = WizardPageADO
                            Me.cmbDSNAdo.Focus()
                        Case "SQL/Oracle Family"
                            e.Page = WizardPageSQLOracleCache
                            Me.txtServerSQLOracleCache.Focus()
                        Case "ODBC"

                            e.Page = WizardPageODBC
                            Me.cmbDSN.Focus()

                        Case "OpenEdgeProgress"
                            e.Page = WizardPageRocketU2
                            Me.cmbDSN.Focus()
                        Case "LightSpeed"
                            e.Page = WizardPageSnowflake
                            Me.cmbDSN.Focus()
                        Case "OLEDB"
                            e.Page = WizardPageOLEDB
                            Me.cmbPlatform.Focus()
                        Case "Select Platform"
                            e.Page = WizardPageSelectPlatform
                            Me.cmbDSNSelectPlatform.Focus()
                        Case "RevQ"
                            e.Page = WizardPageRevQ
                            Me.TxtRevQUsername.Focus()
                        Case "SAP"
                            e.Page = WizardPageDeepSee
                            Me.TxtDeepSeeServer.Focus()
                        Case "SAP/ERP"
                            e.Page = WizardPageDeepSee
                            Me.TxtDeepSeeServer.Focus()
                        Case "ViewReports"
                            e.Page = WizardPageQuaneVo
                            Me.TxtWRURL.Focus()
                        Case "ACE"
                            e.Page = WizardPageACE
                        Case "KATABAT"
                            e.Page = WizardPageKatabat
                            Me.txtServerKatabat.Focus()

                        Case "Datasent"
                            e.Page = WizardPageDatasent
                            Me.TxtDatasentServer.Focus()
                    End Select


                End If

                ' Leaving any provider page backward always returns to the type page. This If does
                ' not depend on the one above, and since e.PrevPage cannot be the completion page
                ' and a provider page at once, only one of them applies.
                If e.PrevPage Is WizardPageSQLOracleCache Or e.PrevPage Is WizardPageODBC Or e.PrevPage Is WizardPageSelectPlatform Or e.PrevPage Is WizardPageOLEDB Or e.PrevPage Is WizardPageAccess Or e.PrevPage Is WizardPageADO Or e.PrevPage Is WizardPageRevQ Or e.PrevPage Is WizardPageDeepSee _
                    Or e.PrevPage Is WizardPageACE Or e.PrevPage Is WizardPageQuaneVo Or e.PrevPage Is WizardPageKatabat Or e.PrevPage Is WizardPageSnowflake Or e.PrevPage Is WizardPageRocketU2 Or e.PrevPage Is WizardPageOracle Or e.PrevPage Is WizardPageDatasent Then
                    e.Page = ConnectionTypePage


                End If

            End If


        Catch ex As Exception

        End Try


    End Sub


End Class
End Namespace
