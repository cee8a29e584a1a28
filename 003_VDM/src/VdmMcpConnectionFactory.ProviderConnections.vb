' Builds an unopened ADO.NET connection for one saved profile, choosing the provider from the
' profile's Type text. Option Compare Text makes the Select Case and the Caché test compare
' without regard to case, so "sql client" takes the same branch as "SQL Client". Remote
' data-service profiles and a fixed set of connector names are refused with McpException. Any type
' not listed falls back to an ODBC DSN. The caller owns the returned connection and must open and
' dispose it.
Option Compare Text

Imports System.Data.Common
Imports System.Data.Odbc
Imports Microsoft.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports Oracle.ManagedDataAccess.Client
Imports ModelContextProtocol
Imports U2.Data.Client

Friend Module VdmMcpConnectionFactory

    ''' <summary>Creates a disposable native connection from the saved profile definition.</summary>
    Friend Function Create(definition As DatabaseConnection) As DbConnection
        ' This is checked before the type switch, so a remote-connector profile is refused
        ' whatever its Type says.
        If definition.UseDataServiceConnector Then Throw New McpException("This profile uses a remote data-service connector; independent live schema is not supported by that connector yet.")

        Select Case definition.Type
            Case "SQL Client"
                ' Integrated security follows Trusted, and the connect timeout is fixed at 30
                ' seconds.
                Dim sql As New SqlConnectionStringBuilder With {
                                            .DataSource = definition.Server,
                                            .InitialCatalog = definition.Database,
                                            .IntegratedSecurity = definition.Trusted,
                                            .ConnectTimeout = 30,
                                            .TrustServerCertificate = definition.TrustServerCertificate
                                        }

                ' User ID and password are added only for SQL logins; with integrated security
                ' they are left out of the string.
                If Not definition.Trusted Then
                    sql.UserID = definition.UserName
                    sql.Password = definition.Password
                End If

                ' Encryption is forced to Mandatory only when Encrypted is set; otherwise the
                ' builder keeps its own setting.
                If definition.Encrypted Then sql.Encrypt = SqlConnectionEncryptOption.Mandatory
                Return New SqlConnection(sql.ConnectionString)
            Case "Oracle"
                ' Oracle gets no database name here; the Server value serves as the data source.
                Dim oracle As New OracleConnectionStringBuilder With {
                                            .UserID = definition.UserName,
                                            .Password = definition.Password,
                                            .DataSource = definition.Server,
                                            .ConnectionTimeout = 30
                                        }
                Return New OracleConnection(oracle.ConnectionString)
            Case "MySQL"
                Dim mysql As New MySqlConnectionStringBuilder()
                mysql.Server = definition.Server
                mysql.Database = definition.Database
                mysql.UserID = definition.UserName
                mysql.Password = definition.Password
                ' An empty or blank Port gives 3306, and "3307" parses to 3307. Text that is not
                ' numeric makes UInteger.Parse throw before any connection is built.
                mysql.Port = If(String.IsNullOrWhiteSpace(definition.Port), 3306UI, UInteger.Parse(definition.Port))
                Return New MySqlConnection(mysql.ConnectionString)
            Case "InterSystems Caché", "InterSystems IRIS", "InterSystems IRIS for Health"
                ' One generic key/value string serves all three InterSystems types. Only the
                ' connection class differs, and the Type test below chooses it.
                Dim intersystems As New DbConnectionStringBuilder()
                intersystems.Add("Server", definition.Server)
                intersystems.Add("Port", definition.Port)
                intersystems.Add("Namespace", definition.Database)
                intersystems.Add("SSL", definition.TLSSSL)
                intersystems.Add("Password", definition.Password)
                intersystems.Add("User ID", definition.UserName)

                If definition.Type = "InterSystems Caché" Then
                    Return New InterSystems.Data.CacheClient.CacheConnection(intersystems.ConnectionString)
                Else
                    Return New InterSystems.Data.IRISClient.IRISConnection(intersystems.ConnectionString)
                End If
            Case "Rocket U2"
                ' Every Rocket U2 profile gets ServerType UNIVERSE and has pooling turned off.
                Dim uvSb As New U2ConnectionStringBuilder() With {
                                    .UserID = definition.UserName,
                                    .Password = definition.Password,
                                    .Server = definition.Server,
                                    .Database = definition.Database,
                                    .ServerType = "UNIVERSE",
                                    .Pooling = False
                                }
                Return New U2Connection(uvSb.ConnectionString)
            ' These names are caught here, so they never fall through to the ODBC branch below.
            Case "QuaneVo", "Datasent", "RevQ SaaS", "InterProse ACE", "InterSystems DeepSee", "InterSystems IRIS BI", "Microsoft OLE DB for ODBC", "MS Access", "OLEDB"
                Throw New McpException("Independent live schema for this connector is not implemented yet. Saved schema remains available; no UI connection will be opened.")
            Case Else
                ' Any other type needs a DSN. A blank DSN is refused here rather than producing an
                ' ODBC string with no data source.
                If String.IsNullOrWhiteSpace(definition.DSN) Then Throw New McpException("The profile has no supported driver or ODBC DSN configured.")
                Dim sb As DbConnectionStringBuilder = New OdbcConnectionStringBuilder()
                sb.Add("DSN", definition.DSN)
                sb.Add("UID", definition.UserName)
                sb.Add("PWD", definition.Password)
                Return New OdbcConnection(sb.ConnectionString)
        End Select
    End Function

End Module
