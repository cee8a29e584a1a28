' Turns a saved DatabaseConnection profile into a provider-specific ADO.NET DbConnection chosen by
' its Type text, and never opens it. Option Compare Text makes the Select Case and the Caché check
' case-insensitive, so "sql client" selects the SQL Client branch. Profiles that use a
' data-service connector, and the listed types without live-schema support, throw McpException.
' Any other unrecognised type falls back to ODBC through the profile's DSN.
Option Compare Text

Imports InterSystems.Data.CacheClient
Imports InterSystems.Data.IRISClient
Imports ModelContextProtocol
Imports Oracle.ManagedDataAccess.Client
Imports System.Data.Common
Imports System.Data.Odbc
Imports MySql.Data.MySqlClient
Imports U2.Data.Client
Imports Microsoft.Data.SqlClient

Friend Module VdmMcpConnectionFactory
    Friend Function Create(definition As DatabaseConnection) As DbConnection
        ' Checked before the Type switch, so a data-service profile is rejected whatever its
        ' provider type.
        If definition.UseDataServiceConnector Then Throw New McpException("This profile uses a remote data-service connector; independent live schema is not supported by that connector yet.")
        Dim connection As DbConnection
        Select Case definition.Type
            Case "SQL Client"
                Dim sqlBuilder = New SqlConnectionStringBuilder With {
                    .DataSource = definition.Server,
                    .InitialCatalog = definition.Database,
                    .IntegratedSecurity = definition.Trusted,
                    .ConnectTimeout = 30,
                    .TrustServerCertificate = definition.TrustServerCertificate}
                ' SQL logins are set only without integrated security, so for trusted profiles any
                ' stored user name and password stay out of the connection string.
                If Not definition.Trusted Then
                    sqlBuilder.UserID = definition.UserName
                    sqlBuilder.Password = definition.Password
                End If
                ' Encryption is forced to Mandatory only when the profile asks for it; otherwise
                ' the builder's own setting is kept.
                If definition.Encrypted Then sqlBuilder.Encrypt = SqlConnectionEncryptOption.Mandatory
                connection = New SqlConnection(sqlBuilder.ConnectionString)
            Case "Oracle"
                connection = New OracleConnection(New OracleConnectionStringBuilder With {.UserID = definition.UserName, .Password = definition.Password, .DataSource = definition.Server, .ConnectionTimeout = 30}.ConnectionString)
            Case "MySQL"
                Dim mySqlBuilder As New MySqlConnectionStringBuilder With {.Server = definition.Server, .Database = definition.Database, .UserID = definition.UserName, .Password = definition.Password}
                ' A blank port means 3306, while a non-numeric or negative value makes
                ' UInteger.Parse throw instead of connecting.
                mySqlBuilder.Port = If(String.IsNullOrWhiteSpace(definition.Port), 3306UI, UInteger.Parse(definition.Port))
                connection = New MySqlConnection(mySqlBuilder.ConnectionString)
            Case "InterSystems Caché", "InterSystems IRIS", "InterSystems IRIS for Health"
                ' Caché and the IRIS variants share one generic key/value string whose builder
                ' quotes values as needed. Port and SSL pass through as the profile's raw values.
                Dim iris = New DbConnectionStringBuilder From {
                    {"Server", definition.Server}, {"Port", definition.Port}, {"Namespace", definition.Database}, {"SSL", definition.TLSSSL},
                    {"Password", definition.Password}, {"User ID", definition.UserName}}
                If definition.Type = "InterSystems Caché" Then
                    connection = New CacheConnection(iris.ConnectionString)
                Else
                    connection = New IRISConnection(iris.ConnectionString)
                End If
            Case "Rocket U2"
                connection = New U2Connection(New U2ConnectionStringBuilder With {.UserID = definition.UserName, .Password = definition.Password, .Server = definition.Server, .Database = definition.Database, .ServerType = "UNIVERSE", .Pooling = False}.ConnectionString)
            Case "InterProse ACE"
                connection = New VdmMcpAceConnection(definition.Server, definition.Password, definition.UserName, definition.DSN, definition.SelectedProduct, Nothing)
            Case "RevQ SaaS"
                connection = New VdmMcpRevqConnection(definition.Server, definition.UserName, definition.Password, definition.DSN, Nothing)
            ' These types are listed so they fail with a clear message and never reach the ODBC
            ' fallback below, even when they have a DSN.
            Case "QuaneVo", "Datasent", "InterSystems DeepSee", "InterSystems IRIS BI", "Microsoft OLE DB for ODBC", "MS Access", "OLEDB"
                Throw New McpException("Independent live schema for this connector is not implemented yet. Saved schema remains available; no UI connection will be opened.")
            Case Else
                If String.IsNullOrWhiteSpace(definition.DSN) Then Throw New McpException("The profile has no supported driver or ODBC DSN configured.")
                ' DSN, UID and PWD go in through the builder, which escapes the values, rather
                ' than by string concatenation.
                Dim odbc As DbConnectionStringBuilder = New OdbcConnectionStringBuilder()
                odbc.Add("DSN", definition.DSN)
                odbc.Add("UID", definition.UserName)
                odbc.Add("PWD", definition.Password)
                connection = New OdbcConnection(odbc.ConnectionString)
        End Select
        Return connection
    End Function
End Module
