' Re-establishes a named data connection after it has dropped. The matching ConnectionSchema is
' first waited on while it is in use, then rebuilt with a new client object chosen by its
' DConnection.Type and opened; the outcome goes into ConnectionError, the Usage login counters and
' AuditLog. Option Compare Text makes the = and Select Case string tests here ignore case, so the
' name match, the Type dispatch and the "Retry"/"Success" checks all do. AppConnections.Connecting
' is raised on entry and cleared before each Return. ConnectionAttempts carries over between calls
' and is reset only on success, so repeated failures eventually remove the connection from
' AppConnections.Connections.
Option Compare Text

Namespace VDM
Partial Public Class ApplicationConnections

    ''' <summary>
    ''' Returns True as soon as one matching connection opens. It returns False when the attempt
    ''' limit removes the connection, when every try fails, when the connection stays busy too long,
    ''' or when no connection has this name.
    ''' </summary>
    Public Function ReOpenConnection(ByVal Name As String) As Boolean

        ' Raised before any waiting or opening. Each Return below lowers it first, so other code
        ' that reads it sees a reopen in progress for the whole call.
        AppConnections.Connecting = True
        ' The scan does not stop after the first name match unless a Return is hit. If two
        ' connections share the name, ignoring case, and the first fails, the second is also
        ' tried.
        For Each Connection As ConnectionSchema In Connections
            ' Case-insensitive because of Option Compare Text, so "Main" matches a connection
            ' named "MAIN".
            If Connection.ConnectionName = Name Then
                Dim xcnt As Integer = 0
                Dim xbrk As Boolean = False
                ' Polls the busy state instead of replacing a client object that another caller is
                ' still using. Each pass logs, counts and sleeps 2000 ms.
                Do While AppConnections.ConnectionInUse(Connection)
                    ' The check comes before the sleep, so a connection that stays busy is polled
                    ' 30 times with 30 sleeps, about 60 seconds, and gives up on the 31st check.
                    If xcnt = 30 Then
                        xbrk = True
                        Exit Do
                    End If
                    ' Logs every wait pass with an empty message, using the current view name as
                    ' the source and code 90.
                    AuditLog(LogUserName, Settings.View.ViewName, "", False, "", "Info", 90, Connection)
                    xcnt = xcnt + 1
                    Threading.Thread.Sleep(2000)
                Loop
                ' Only a connection that became free within the wait reaches the open logic. A
                ' timed-out one just gets the "Currently In Use" log entry further down.
                If Not xbrk Then
                    ' Added once, before the retry loop. Every success and failure branch removes
                    ' it again, so a second pass runs without the connection in this list.
                    AppConnections.ConnectionsTryingToReopen.Add(Connection)
                    ' Counts passes of the retry loop below. It starts at 0 and the loop exits
                    ' once it passes 1, so there are at most two open attempts per call.
                    Dim ii As Integer = 0
                    ' A failed branch falls through the End Select to the counter instead of
                    ' returning, and that is what triggers the second pass.
                    Do
                        ' Records the attempt count before this pass adds to it, so the first try
                        ' on a fresh connection logs 0.
                        AuditLog(LogUserName, LogSource, "ReOpening Connection with Connection Name: " & Name & "; Number of Connection Attempts: " & Connection.ConnectionAttempts, False, "ReOpenConnection", "Info", 9936, Connection)
                        ' The limit is checked before the increment and by equality. With a limit
                        ' of 3 and a count of 0, passes run at 1 and 2; the next call runs at 3,
                        ' and its second pass sees 3 = 3 and gives up.
                        If Connection.ConnectionAttempts = Preferences.ConnectionAttemptLimit Then
                            AuditLog(LogUserName, LogSource, "Unable to reopen Connection " & Connection.ConnectionName & ". ReOpenConnectionAttempt Limit Met", False, "ReOpenConnection", "Info", 6651, Connection)
                            ' Giving up drops the connection from the application's list, so later
                            ' lookups by this name find nothing. The immediate Return means the
                            ' For Each is not continued after the removal.
                            AppConnections.Connections.Remove(Connection)
                            AppConnections.ConnectionsTryingToReopen.Remove(Connection)
                            AppConnections.Connecting = False
                            Return False
                        Else
                            ' Each pass uses up one attempt, whatever the outcome, so one call
                            ' that fails twice raises the count by 2.
                            Connection.ConnectionAttempts = Connection.ConnectionAttempts + 1
                        End If
                        ' Every branch first stores a new client object in DConnection.Connection.
                        ' The later ConnectionString, Open and Url calls act on whichever object
                        ' was just stored there.
                        Select Case Connection.DConnection.Type
                            ' Only a WebClient with UTF-8 text encoding is created. Nothing is
                            ' contacted, so this branch cannot fail and counts as a login success
                            ' at once.
                            Case "WebClient"
                                Connection.DConnection.Connection = New Net.WebClient
                                CType(Connection.DConnection.Connection, Net.WebClient).Encoding = System.Text.Encoding.UTF8
                                AuditLog(LogUserName, LogSource, "Successfully Opened " & Connection.DConnection.Type & " Connection", False, "OpenConnection", "Success", 1, Connection)
                                Usage.LoginSuccess += 1
                                Connection.ConnectionError = ""
                                AppConnections.ConnectionsTryingToReopen.Remove(Connection)
                                Connection.ConnectionAttempts = 0
                                AppConnections.Connecting = False
                                Return True
                            ' Builds the connection string by hand for Windows authentication, or
                            ' through SqlConnectionStringBuilder for a user and password. The
                            ' optional Encrypt and TrustServerCertificate keys are then appended.
                            Case "SQLClient"
                                Connection.DConnection.Connection = New SqlClient.SqlConnection
                                Try
                                    If Connection.DConnection.Trusted Then
                                        ' For Server "db1" and Database "Sales" this gives "Data
                                        ' Source=db1;Initial Catalog=Sales;Integrated
                                        ' Security=True".
                                        CurrentConnectionString = "Data Source=" & Connection.DConnection.Server & ";" & "Initial Catalog=" & Connection.DConnection.Database & ";" & "Integrated Security=True"
                                    Else
                                        ' The builder quotes or escapes the credential values as
                                        ' needed. The trailing ";" lets the appended keys form
                                        ' separate key=value pairs.
                                        CurrentConnectionString = (New SqlClient.SqlConnectionStringBuilder With {.UserID = Connection.DConnection.UserName, .Password = Connection.DConnection.Password, .InitialCatalog = Connection.DConnection.Database, .DataSource = Connection.DConnection.Server}).ConnectionString & ";"
                                    End If
                                    If Connection.DConnection.Encrypted Then
                                        CurrentConnectionString += "Encrypt=True;"
                                    End If
                                    If Connection.DConnection.TrustServerCertificate Then
                                        CurrentConnectionString += "TrustServerCertificate=True;"
                                    End If
                                    ' The same string is kept on DConnection for later use and
                                    ' handed to the client before Open, so both stay in step.
                                    Connection.DConnection.ConnectionString = CurrentConnectionString
                                    Connection.DConnection.Connection.ConnectionString = CurrentConnectionString
                                    ' If Open throws, the Catch below records the failure and the
                                    ' commands are not initialized against a closed connection.
                                    Connection.DConnection.Connection.Open()
                                    ' Commands are created first and only then bound to the new
                                    ' connection object. The later branches keep this same order.
                                    Connection.InitializeCommands()
                                    Connection.InitializeCommandsConnection()
                                    AuditLog(LogUserName, LogSource, "Opening " & Connection.DConnection.Type & " Connection", False, "ReOpenConnection", "Success", 1, Connection)
                                    AppConnections.Connecting = False
                                    Usage.LoginSuccess += 1
                                    Connection.ConnectionError = ""
                                    AppConnections.ConnectionsTryingToReopen.Remove(Connection)
                                    Connection.ConnectionAttempts = 0
                                    Return True
                                Catch ex As Exception
                                    ' On failure the method does not return. It records the
                                    ' message, counts a login failure and falls through to the
                                    ' retry counter.
                                    Connection.ConnectionError = ex.Message
                                    AppConnections.ConnectionsTryingToReopen.Remove(Connection)
                                    Usage.LoginFailure += 1
                                    AuditLog(LogUserName, LogSource, "SQLClient Error: " & ex.Message, False, "ReOpenConnection", "Error", 2, Connection)
                                End Try
                            ' The Oracle client string takes only user, password and Server as
                            ' DataSource; DConnection.Database is not used here.
                            Case "OracleClient"
                                Connection.DConnection.Connection = New Oracle.ManagedDataAccess.Client.OracleConnection
                                Try
                                    Dim c As New Oracle.ManagedDataAccess.Client.OracleConnectionStringBuilder
                                    ' OracleConnectionStringBuilder measures this timeout in
                                    ' seconds, so Open gives up after 30 seconds.
                                    c.ConnectionTimeout = 30
                                    c.UserID = Connection.DConnection.UserName
                                    c.Password = Connection.DConnection.Password
                                    c.DataSource = Connection.DConnection.Server
                                    CurrentConnectionString = c.ConnectionString
                                    Connection.DConnection.ConnectionString = CurrentConnectionString
                                    Connection.DConnection.Connection.ConnectionString = CurrentConnectionString
                                    Connection.DConnection.Connection.Open()
                                    ' Unlike the SQLClient branch, a successful open here also
                                    ' records this connection's name in DatabaseAdmin.
                                    DatabaseAdmin = Connection.ConnectionName
                                    Connection.InitializeCommands()
                                    Connection.InitializeCommandsConnection()
                                    ' Runs after the commands are bound, as the last step before
                                    ' success is logged.
                                    Connection.SetNLSFormat()
                                    AuditLog(LogUserName, LogSource, "Opening " & Connection.DConnection.Type & " Connection", False, "ReOpenConnection", "Success", 1, Connection)
                                    AppConnections.Connecting = False
                                    Usage.LoginSuccess += 1
                                    Connection.ConnectionError = ""
                                    AppConnections.ConnectionsTryingToReopen.Remove(Connection)
                                    Connection.ConnectionAttempts = 0
                                    Return True
                                Catch ex As Exception
                                    AppConnections.ConnectionsTryingToReopen.Remove(Connection)
                                    Connection.ConnectionError = ex.Message
                                    Usage.LoginFailure += 1
                                    AuditLog(LogUserName, LogSource, "OracleClient Error: " & ex.Message, False, "ReOpenConnection", "Error", 2, Connection)
                                End Try
                            ' Writes the credentials, database, server and port straight into the
                            ' string with no escaping. A value containing ";" would therefore
                            ' split into extra keys.
                            Case "MySqlClient"
                                Connection.DConnection.Connection = New MySql.Data.MySqlClient.MySqlConnection()
                                ' The default port is written back into DConnection.Port, so it
                                ' stays set on later calls. Server "host" with an empty port
                                ' yields "Server=host;Port=3306;".
                                If Connection.DConnection.Port = "" Then Connection.DConnection.Port = "3306"
                                Try
                                    CurrentConnectionString = "Uid=" & Connection.DConnection.UserName & ";" & "Pwd=" & Connection.DConnection.Password & ";" & "Database=" & Connection.DConnection.Database & ";" & "Server=" & Connection.DConnection.Server + ";" & "Port=" & Connection.DConnection.Port + ";"
                                    Connection.DConnection.ConnectionString = CurrentConnectionString
                                    Connection.DConnection.Connection.ConnectionString = CurrentConnectionString
                                    Connection.DConnection.Connection.Open()
                                    DatabaseAdmin = Connection.ConnectionName
                                    Connection.InitializeCommands()
                                    Connection.InitializeCommandsConnection()
                                    AuditLog(LogUserName, LogSource, "Successfully Opened " & Connection.DConnection.Type & " Connection", False, "OpenConnection", "Success", 1, Connection)
                                    AppConnections.Connecting = False
                                    Usage.LoginSuccess += 1
                                    Connection.ConnectionError = ""
                                    AppConnections.ConnectionsTryingToReopen.Remove(Connection)
                                    Connection.ConnectionAttempts = 0
                                    Return True
                                Catch ex As Exception
                                    ' The failure branches here are audit-logged under the
                                    ' "OpenConnection" source label, as are those of most later
                                    ' branches.
                                    AppConnections.ConnectionsTryingToReopen.Remove(Connection)
                                    Connection.ConnectionError = ex.Message
                                    Usage.LoginFailure += 1
                                    AuditLog(LogUserName, LogSource, "MySqlClient Error: " & ex.Message, False, "OpenConnection", "Error", 2, Connection)
                                End Try
                            ' A web service client whose Url is the configured Server. Reopening
                            ' succeeds only if a credentials check against that service reports
                            ' Success.
                            Case "RevQ"
                                Connection.DConnection.Connection = New RevQService.RevQWebService
                                ' ServicePointManager is process-wide, so this callback then
                                ' governs certificate checks for every HTTPS request the process
                                ' makes, not only this service.
                                Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateRemoteCertificate
                                Try
                                    Connection.DConnection.Connection.Url = Connection.DConnection.Server
                                    ' DSN is passed as the third credential value. The returned
                                    ' response carries both a status and a message.
                                    Dim result As RevQService.WebServiceResponse = CType(Connection.DConnection.Connection, RevQService.RevQWebService).TestCredentials(Connection.DConnection.UserName, Connection.DConnection.Password, Connection.DConnection.DSN)
                                    ' Any status other than Success is treated as a login failure,
                                    ' and result.Message becomes ConnectionError.
                                    If result.Status = RevQService.StatusCode.Success Then
                                        DatabaseAdmin = Connection.ConnectionName
                                        AuditLog(LogUserName, LogSource, "Opening " & Connection.DConnection.Type & " Connection", False, "OpenConnection", "Success", 1, Connection)
                                        Usage.LoginSuccess += 1
                                        Connection.ConnectionError = ""
                                        AppConnections.ConnectionsTryingToReopen.Remove(Connection)
                                        Connection.ConnectionAttempts = 0
                                        AppConnections.Connecting = False
                                        Return True
                                    Else
                                        ' A rejected check is handled the same way as an
                                        ' exception, except that the service's own message is
                                        ' recorded instead of ex.Message.
                                        AppConnections.ConnectionsTryingToReopen.Remove(Connection)
                                        Connection.ConnectionError = result.Message
                                        Usage.LoginFailure += 1
                                        AuditLog(LogUserName, LogSource, "RevQ Error: " & result.Message, False, "OpenConnection", "Error", 2, Connection)
                                    End If
                                Catch ex As Exception
                                    ' Network or service exceptions from TestCredentials land here
                                    ' and lead to the second pass.
                                    AppConnections.ConnectionsTryingToReopen.Remove(Connection)
                                    Connection.ConnectionError = ex.Message
                                    Usage.LoginFailure += 1
                                    AuditLog(LogUserName, LogSource, "RevQ Error: " & ex.Message, False, "OpenConnection", "Error", 2, Connection)
                                End Try
                            ' Like the WebClient branch but without setting the text encoding. It
                            ' also succeeds without contacting anything.
                            Case "HTTPS"
                                Connection.DConnection.Connection = New Net.WebClient
                                AuditLog(LogUserName, LogSource, "Opening " & Connection.DConnection.Type & " Connection", False, "OpenConnection", "Success", 1, Connection)
                                Usage.LoginSuccess += 1
                                Connection.ConnectionError = ""
                                AppConnections.ConnectionsTryingToReopen.Remove(Connection)
                                Connection.ConnectionAttempts = 0
                                AppConnections.Connecting = False
                                Return True
                            ' Server may carry a port as "host:port". With no colon, a blank Port
                            ' falls back to 1972; a Port already stored is kept.
                            Case "ISM (Cache)"
                                Connection.DConnection.Connection = New InterSystems.Data.CacheClient.CacheConnection
                                Try
                                    ' InStr returns the 1-based position of the colon, or 0 when
                                    ' there is none. The nonzero case converts to True here.
                                    If InStr(Connection.DConnection.Server, ":") Then
                                        ' For "host:1973" the split yields Server "host" and Port
                                        ' "1973", both saved back. The next call finds no colon
                                        ' and reuses the stored port. For "host:" only one piece
                                        ' remains, so seg(1) throws and the Catch counts a
                                        ' failure.
                                        Dim seg As String() = Connection.DConnection.Server.Split(New String() {":"}, StringSplitOptions.RemoveEmptyEntries)
                                        Connection.DConnection.Server = seg(0)
                                        Connection.DConnection.Port = seg(1)
                                    Else
                                        If Connection.DConnection.Port = "" Then Connection.DConnection.Port = "1972"
                                    End If
                                    ' ServerSSL takes the TLSSSL value in its string form. The
                                    ' password and user come last and are not escaped.
                                    CurrentConnectionString = "Data Source=" & Connection.DConnection.Server & ";" & "Port=" & Connection.DConnection.Port & ";" & "Database=" & Connection.DConnection.Database & ";" & "ServerSSL=" & Connection.DConnection.TLSSSL & ";" & "User Password=" & Connection.DConnection.Password & ";" & "User ID=" & Connection.DConnection.UserName + ";"
                                    ' The raw string passes through InitializeConnectionString
                                    ' before use. The same call is made separately for DConnection
                                    ' and for the client object.
                                    Connection.DConnection.ConnectionString = InitializeConnectionString(CurrentConnectionString, False)
                                    Connection.DConnection.Connection.ConnectionString = InitializeConnectionString(CurrentConnectionString, False)
                                    Connection.DConnection.Connection.Open()
                                    Connection.InitializeCommands()
                                    Connection.InitializeCommandsConnection()
                                    AuditLog(LogUserName, LogSource, "Opening " & Connection.DConnection.Type & " Connection", False, "ReOpenConnection", "Success", 1, Connection)
                                    AppConnections.Connecting = False
                                    Usage.LoginSuccess += 1
                                    Connection.ConnectionError = ""
                                    AppConnections.ConnectionsTryingToReopen.Remove(Connection)
                                    Connection.ConnectionAttempts = 0
                                    Return True
                                Catch ex As Exception
                                    Connection.ConnectionError = ex.Message
                                    AppConnections.ConnectionsTryingToReopen.Remove(Connection)
                                    Usage.LoginFailure += 1
                                    AuditLog(LogUserName, LogSource, "ISM Error: " & ex.Message, False, "OpenConnection", "Error", 2, Connection)
                                End Try
                            ' No client object is created here. The login call works on the
                            ' ConnectionSchema itself, and only a "Success" response counts.
                            Case "DataService"
                                Try
                                    ' The first try passes True. A "Retry" answer gets exactly one
                                    ' more try with False; any other text is final.
                                    Dim response As String = DataServiceLogin(Connection, True)
                                    ' Compared ignoring case, as with all string tests under
                                    ' Option Compare Text.
                                    If response = "Retry" Then response = DataServiceLogin(Connection, False)
                                    If response = "Success" Then
                                        DatabaseAdmin = Connection.ConnectionName
                                        Connection.DConnection.SelectedProduct = DataServiceSelectedProduct(Connection)
                                        ' Only the command connection is bound here;
                                        ' InitializeCommands is not called in this branch, unlike
                                        ' the driver-based branches.
                                        Connection.InitializeCommandsConnection()
                                        AuditLog(LogUserName, LogSource, "Opening " & Connection.DConnection.Type & " Connection", False, "OpenConnection", "Success", 1, Connection)
                                        Usage.LoginSuccess += 1
                                        Connection.ConnectionError = ""
                                        AppConnections.ConnectionsTryingToReopen.Remove(Connection)
                                        Connection.ConnectionAttempts = 0
                                        AppConnections.Connecting = False
                                        Return True
                                    Else
                                        AppConnections.ConnectionsTryingToReopen.Remove(Connection)
                                        Connection.ConnectionError = response
                                        Usage.LoginFailure += 1
                                        AuditLog(LogUserName, LogSource, "DataService Error: " & response, False, "OpenConnection", "Error", 2, Connection)
                                    End If
                                Catch ex As Exception
                                    AppConnections.ConnectionsTryingToReopen.Remove(Connection)
                                    Connection.ConnectionError = ex.Message
                                    Usage.LoginFailure += 1
                                    AuditLog(LogUserName, LogSource, "DataService Error: " & ex.Message, False, "OpenConnection", "Error", 2, Connection)
                                End Try
                            ' Same host:port handling and string as the Cache branch. When
                            ' UseDataServiceConnector is set, the driver is never opened and a
                            ' connector call decides the outcome.
                            Case "ISM (InterSystemsIRIS.Data.IRISClient)"
                                Connection.DConnection.Connection = New InterSystems.Data.IRISClient.IRISConnection
                                Try
                                    If InStr(Connection.DConnection.Server, ":") Then
                                        Dim seg As String() = Connection.DConnection.Server.Split(New String() {":"}, StringSplitOptions.RemoveEmptyEntries)
                                        Connection.DConnection.Server = seg(0)
                                        Connection.DConnection.Port = seg(1)
                                    Else
                                        If Connection.DConnection.Port = "" Then Connection.DConnection.Port = "1972"
                                    End If
                                    CurrentConnectionString = "Data Source=" & Connection.DConnection.Server & ";" & "Port=" & Connection.DConnection.Port & ";" & "Database=" & Connection.DConnection.Database & ";" & "ServerSSL=" & Connection.DConnection.TLSSSL & ";" & "User Password=" & Connection.DConnection.Password & ";" & "User ID=" & Connection.DConnection.UserName + ";"
                                    Connection.DConnection.ConnectionString = InitializeConnectionString(CurrentConnectionString, False)
                                    Connection.DConnection.Connection.ConnectionString = InitializeConnectionString(CurrentConnectionString, False)
                                    ' With the connector enabled, the connection string is still
                                    ' stored, but success depends only on DataServiceConnect
                                    ' returning the message "Success".
                                    If Connection.DConnection.UseDataServiceConnector Then
                                        Dim queryResult As StandardQueryResult = DataServiceConnect(Connection)
                                        ' Any other message, including an empty one, becomes
                                        ' ConnectionError and counts as a login failure.
                                        If queryResult.Message = "Success" Then
                                            DatabaseAdmin = Connection.ConnectionName
                                            Connection.InitializeCommandsConnection()
                                            AuditLog(LogUserName, LogSource, "Opening " & Connection.DConnection.Type & " Connection", False, "OpenConnection", "Success", 1, Connection)
                                            Usage.LoginSuccess += 1
                                            Connection.ConnectionError = ""
                                            AppConnections.ConnectionsTryingToReopen.Remove(Connection)
                                            Connection.ConnectionAttempts = 0
                                            AppConnections.Connecting = False
                                            Return True
                                        Else
                                            Connection.ConnectionError = queryResult.Message
                                            AppConnections.ConnectionsTryingToReopen.Remove(Connection)
                                            Usage.LoginFailure += 1
                                            AuditLog(LogUserName, LogSource, "ISM Error: " & queryResult.Message, False, "OpenConnection", "Error", 2, Connection)
                                        End If
                                    Else
                                        ' Direct driver path: Open, create the commands, then bind
                                        ' them, the same as the Cache branch.
                                        Connection.DConnection.Connection.Open()
                                        Connection.InitializeCommands()
                                        Connection.InitializeCommandsConnection()
                                        AuditLog(LogUserName, LogSource, "Opening " & Connection.DConnection.Type & " Connection", False, "ReOpenConnection", "Success", 1, Connection)
                                        AppConnections.Connecting = False
                                        Usage.LoginSuccess += 1
                                        Connection.ConnectionError = ""
                                        AppConnections.ConnectionsTryingToReopen.Remove(Connection)
                                        Connection.ConnectionAttempts = 0
                                        Return True
                                    End If
                                Catch ex As Exception
                                    Connection.ConnectionError = ex.Message
                                    AppConnections.ConnectionsTryingToReopen.Remove(Connection)
                                    Usage.LoginFailure += 1
                                    AuditLog(LogUserName, LogSource, "ISM Error: " & ex.Message, False, "OpenConnection", "Error", 2, Connection)
                                End Try
                            ' Uses the same IRIS client and string as the previous branch but
                            ' always opens the driver directly, with no connector option.
                            Case "ISM (IRISConnect)"
                                Connection.DConnection.Connection = New InterSystems.Data.IRISClient.IRISConnection
                                Try
                                    If InStr(Connection.DConnection.Server, ":") Then
                                        Dim seg As String() = Connection.DConnection.Server.Split(New String() {":"}, StringSplitOptions.RemoveEmptyEntries)
                                        Connection.DConnection.Server = seg(0)
                                        Connection.DConnection.Port = seg(1)
                                    Else
                                        If Connection.DConnection.Port = "" Then Connection.DConnection.Port = "1972"
                                    End If
                                    CurrentConnectionString = "Data Source=" & Connection.DConnection.Server & ";" & "Port=" & Connection.DConnection.Port & ";" & "Database=" & Connection.DConnection.Database & ";" & "ServerSSL=" & Connection.DConnection.TLSSSL & ";" & "User Password=" & Connection.DConnection.Password & ";" & "User ID=" & Connection.DConnection.UserName + ";"
                                    Connection.DConnection.ConnectionString = InitializeConnectionString(CurrentConnectionString, False)
                                    Connection.DConnection.Connection.ConnectionString = InitializeConnectionString(CurrentConnectionString, False)
                                    Connection.DConnection.Connection.Open()
                                    Connection.InitializeCommands()
                                    Connection.InitializeCommandsConnection()
                                    AuditLog(LogUserName, LogSource, "Opening " & Connection.DConnection.Type & " Connection", False, "ReOpenConnection", "Success", 1, Connection)
                                    AppConnections.Connecting = False
                                    Usage.LoginSuccess += 1
                                    Connection.ConnectionError = ""
                                    AppConnections.ConnectionsTryingToReopen.Remove(Connection)
                                    Connection.ConnectionAttempts = 0
                                    Return True
                                Catch ex As Exception
                                    Connection.ConnectionError = ex.Message
                                    AppConnections.ConnectionsTryingToReopen.Remove(Connection)
                                    Usage.LoginFailure += 1
                                    AuditLog(LogUserName, LogSource, "ISM Error: " & ex.Message, False, "OpenConnection", "Error", 2, Connection)
                                End Try
                            ' The connection string here is always empty, so Open is handed no
                            ' provider or data source. Whatever the provider reports is caught and
                            ' recorded.
                            Case "OLEDBClient"
                                Connection.DConnection.Connection = New OleDb.OleDbConnection
                                Try
                                    Dim connectionstring As String = ""
                                    Connection.DConnection.ConnectionString = connectionstring
                                    Connection.DConnection.Connection.ConnectionString = connectionstring
                                    Connection.DConnection.Connection.Open()
                                    Connection.InitializeCommands()
                                    Connection.InitializeCommandsConnection()
                                    AuditLog(LogUserName, LogSource, "Opening " & Connection.DConnection.Type & " Connection", False, "ReOpenConnection", "Success", 1, Connection)
                                    AppConnections.Connecting = False
                                    Usage.LoginSuccess += 1
                                    Connection.ConnectionError = ""
                                    AppConnections.ConnectionsTryingToReopen.Remove(Connection)
                                    Connection.ConnectionAttempts = 0
                                    Return True
                                Catch ex As Exception
                                    Connection.ConnectionError = ex.Message
                                    AppConnections.ConnectionsTryingToReopen.Remove(Connection)
                                    Usage.LoginFailure += 1
                                    AuditLog(LogUserName, LogSource, "OleDb Error: " & ex.Message, False, "OpenConnection", "Error", 2, Connection)
                                End Try
                            ' Treats DConnection.Database as a file path and chooses the provider
                            ' from its extension.
                            Case "OleDb"
                                Connection.DConnection.Connection = New OleDb.OleDbConnection
                                Try
                                    Dim connectionstring As String = ""
                                    ' EndsWith is not governed by Option Compare Text, so the name
                                    ' is upper-cased first. "C:\data\a.mdb" selects the Jet 4.0
                                    ' provider, while "a.accdb" or any other extension selects ACE
                                    ' 12.0.
                                    If Connection.DConnection.Database.ToString().ToUpper().EndsWith(".MDB") Then
                                        connectionstring = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + Connection.DConnection.Database + ";"
                                    Else
                                        connectionstring = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + Connection.DConnection.Database + ";"
                                    End If
                                    Connection.DConnection.ConnectionString = connectionstring
                                    Connection.DConnection.Connection.ConnectionString = connectionstring
                                    Connection.DConnection.Connection.Open()
                                    Connection.InitializeCommands()
                                    Connection.InitializeCommandsConnection()
                                    AuditLog(LogUserName, LogSource, "Opening " & Connection.DConnection.Type & " Connection", False, "ReOpenConnection", "Success", 1, Connection)
                                    AppConnections.Connecting = False
                                    Usage.LoginSuccess += 1
                                    Connection.ConnectionError = ""
                                    AppConnections.ConnectionsTryingToReopen.Remove(Connection)
                                    Connection.ConnectionAttempts = 0
                                    Return True
                                Catch ex As Exception
                                    Connection.ConnectionError = ex.Message
                                    AppConnections.ConnectionsTryingToReopen.Remove(Connection)
                                    Usage.LoginFailure += 1
                                    AuditLog(LogUserName, LogSource, "OleDb Error: " & ex.Message, False, "OpenConnection", "Error", 2, Connection)
                                End Try
                            ' The connection object is created new each time and opened with the
                            ' DSN, user and password passed as separate arguments, not through a
                            ' connection string.
                            Case "ADODB"
                                Connection.DConnection.Connection = New ADODB.Connection()
                                Try
                                    ' No connection string is stored for this type, so
                                    ' DConnection.ConnectionString keeps whatever value it already
                                    ' had.
                                    Connection.DConnection.Connection.Open(Connection.DConnection.DSN, Connection.DConnection.UserName, Connection.DConnection.Password)
                                    Connection.InitializeCommands()
                                    Connection.InitializeCommandsConnection()
                                    AuditLog(LogUserName, LogSource, "Opening " & Connection.DConnection.Type & " Connection", False, "ReOpenConnection", "Success", 1, Connection)
                                    AppConnections.Connecting = False
                                    Usage.LoginSuccess += 1
                                    Connection.ConnectionError = ""
                                    AppConnections.ConnectionsTryingToReopen.Remove(Connection)
                                    Connection.ConnectionAttempts = 0
                                    Return True
                                Catch ex As Exception
                                    Connection.ConnectionError = ex.Message
                                    AppConnections.ConnectionsTryingToReopen.Remove(Connection)
                                    Usage.LoginFailure += 1
                                    AuditLog(LogUserName, LogSource, "ADODB Error: " & ex.Message, False, "OpenConnection", "Error", 2, Connection)
                                End Try
                            ' The U2ConnectionStringBuilder assembles the string from the user,
                            ' password, server and database.
                            Case "U2"
                                Connection.DConnection.Connection = New U2.Data.Client.U2Connection()
                                Try
                                    Dim csb As New U2.Data.Client.U2ConnectionStringBuilder
                                    csb.UserID = Connection.DConnection.UserName
                                    csb.Password = Connection.DConnection.Password
                                    csb.Server = Connection.DConnection.Server
                                    csb.Database = Connection.DConnection.Database
                                    ' The server type is fixed to UNIVERSE for every U2 connection
                                    ' opened here.
                                    csb.ServerType = "UNIVERSE"
                                    ' With pooling off, Open starts a new session instead of
                                    ' handing back one kept in a pool, which could be the dropped
                                    ' one.
                                    csb.Pooling = False
                                    CurrentConnectionString = csb.ToString()
                                    Connection.DConnection.ConnectionString = CurrentConnectionString
                                    Connection.DConnection.Connection.ConnectionString = CurrentConnectionString
                                    Connection.DConnection.Connection.Open()
                                    Connection.InitializeCommands()
                                    Connection.InitializeCommandsConnection()
                                    AuditLog(LogUserName, LogSource, "Opening " & Connection.DConnection.Type & " Connection", False, "ReOpenConnection", "Success", 1, Connection)
                                    AppConnections.Connecting = False
                                    Usage.LoginSuccess += 1
                                    Connection.ConnectionError = ""
                                    AppConnections.ConnectionsTryingToReopen.Remove(Connection)
                                    Connection.ConnectionAttempts = 0
                                    Return True
                                Catch ex As Exception
                                    Connection.ConnectionError = ex.Message
                                    AppConnections.ConnectionsTryingToReopen.Remove(Connection)
                                    Usage.LoginFailure += 1
                                    AuditLog(LogUserName, LogSource, "U2 Error: " & ex.Message, False, "OpenConnection", "Error", 2, Connection)
                                End Try
                            ' Any Type not matched above, including an empty one, is opened
                            ' through ODBC using the DSN.
                            Case Else
                                Connection.DConnection.Connection = New Odbc.OdbcConnection
                                Try
                                    ' For DSN "Prod" this gives "DSN=Prod;User
                                    ' ID=<user>;Password=<password>;". The values are inserted
                                    ' unescaped.
                                    CurrentConnectionString = "DSN=" & Connection.DConnection.DSN & ";" & "User ID=" & Connection.DConnection.UserName & ";" & "Password=" & Connection.DConnection.Password & ";"
                                    Connection.DConnection.ConnectionString = CurrentConnectionString
                                    Connection.DConnection.Connection.ConnectionString = CurrentConnectionString
                                    Connection.DConnection.Connection.Open()
                                    Connection.InitializeCommands()
                                    Connection.InitializeCommandsConnection()
                                    AuditLog(LogUserName, LogSource, "Opening " & Connection.DConnection.Type & " Connection", False, "ReOpenConnection", "Success", 1, Connection)
                                    AppConnections.Connecting = False
                                    Usage.LoginSuccess += 1
                                    Connection.ConnectionError = ""
                                    AppConnections.ConnectionsTryingToReopen.Remove(Connection)
                                    Connection.ConnectionAttempts = 0
                                    Return True
                                Catch ex As Exception
                                    Connection.ConnectionError = ex.Message
                                    AppConnections.ConnectionsTryingToReopen.Remove(Connection)
                                    Usage.LoginFailure += 1
                                    AuditLog(LogUserName, LogSource, "ODBC Error: " & ex.Message, False, "OpenConnection", "Error", 2, Connection)
                                End Try
                        End Select
                        ' Reached only after a failed branch, since each success returns. With ii
                        ' at 1 the loop runs once more; at 2 it ends.
                        ii = ii + 1
                    Loop While ii <= 1
                Else
                    ' Reached when the busy wait ran out. No attempt was made, so
                    ' ConnectionAttempts and the login counters are unchanged.
                    AuditLog(LogUserName, LogSource, Connection.ConnectionName & " Currently In Use", False, "ReOpenConnection", "Info", 6652, Connection)
                End If
            End If
        Next
        ' Reached after both passes failed, after the busy timeout, or when no name matched. The
        ' flag is lowered here because those paths skip the Returns inside the loop.
        AppConnections.Connecting = False
        Return False

    End Function

End Class
End Namespace
