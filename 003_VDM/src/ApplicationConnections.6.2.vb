' Re-establishes a named connection by rebuilding its driver object and connection string from the
' stored settings, for each supported connection type. ReOpenConnection first waits while another
' task has the connection in use. It then makes at most two open attempts per call, counting each
' against a per-connection attempt limit, and drops the connection from the active list once that
' limit is reached. State is shared through GlobalVars: the Connecting flag and the
' ConnectionsTryingToReopen list mark a re-open in progress, DBconnection receives the last
' connection string built, and the Usage login counters and WriteLog record each outcome. Option
' Compare Text makes the name match, the type Select Case and the result-string checks ignore
' letter case.
Option Compare Text
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Linq
Imports System.Net
Imports System.Text
Imports InterSystems.Data.IRISClient
Imports Microsoft.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports Oracle.ManagedDataAccess.Client
Partial Public Class ApplicationConnections
    ''' <summary>
    ''' Returns True only when a branch below reports a working connection. It returns False when no
    ''' connection has this name, when the connection stays in use through the wait, when the
    ''' attempt limit is hit, or when both passes fail. On success the stored error text is cleared
    ''' and the attempt counter is reset to 0. On each failure the message is kept in
    ''' ConnectionError and the counter keeps its value for the next call.
    ''' </summary>
    Public Function ReOpenConnection(ByVal Name As String) As Boolean
        ' Raised for the whole call. Every Return below and the final fall-through set it back to
        ' False, so any new exit added here must reset it too.
        GlobalVars.AppConnections.Connecting = True
        ' Every stored connection is scanned. Under Option Compare Text a name that differs only
        ' in case, such as "sales" for "Sales", still matches.
        For Each CurrentConnection In m_Connections
            If CurrentConnection.ConnectionName = Name Then
                Dim Attempts As Integer = 0
                Dim InUseError As Boolean = False
                ' Polls while ConnectionInUse reports the connection busy, sleeping between
                ' checks. The loop only ends when the connection is free or the wait count runs
                ' out.
                Do While GlobalVars.AppConnections.ConnectionInUse(CurrentConnection)
                    ' Attempts counts completed waits. After the 30th two-second sleep Attempts is
                    ' 30, so a connection that is still busy at the next check sets InUseError.
                    ' The wait therefore gives up after about 60 seconds.
                    If Attempts = 30 Then
                        InUseError = True
                        Exit Do
                    Else
                        ' One info entry is written per wait, so a long wait produces up to 30 of
                        ' these entries before giving up.
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Connection in use, waiting for the connection to be available(Re-Open Connection).", False, "", "Info", 90, CurrentConnection, Nothing)
                        Attempts = Attempts + 1
                        Threading.Thread.Sleep(2000)
                    End If
                Loop
                ' A connection that is still busy after the wait is not touched at all. Its
                ' attempt counter stays unchanged, and only the log entry in the Else branch is
                ' written.
                If Not InUseError Then
                    ' Added once, before the passes. Every success and failure branch removes it
                    ' again, so after a failed first pass the second pass runs without the
                    ' connection in this list.
                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Add(CurrentConnection)
                    ' Two passes per call. A branch that succeeds returns at once. A branch whose
                    ' attempt fails only records and logs the error, so control drops out of the
                    ' Select and the next pass rebuilds the connection from scratch.
                    For i = 0 To 1
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Attempting to re-open connection: " & Name & " Attempt-" & CurrentConnection.ConnectionAttempts, False, "ReOpenConnection", "Info", 9936, CurrentConnection, Nothing)
                        ' The limit is checked before this attempt is counted, and equality is
                        ' used, so ConnectionAttempts carries over between calls. Example with a
                        ' limit of 3 and a count of 0: this call's passes raise the count to 1 and
                        ' 2 and both fail. On the next call the first pass raises it to 3 and
                        ' fails, and the second pass finds 3 equal to the limit and removes the
                        ' connection.
                        If CurrentConnection.ConnectionAttempts = GlobalVars.VDMSettings.ConnectionAttemptLimit Then
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "This connection has reached the maximum number of connection attempts. " & CurrentConnection.ConnectionName & " will be removed from the active connections.", False, "ReOpenConnection", "Info", 6651, CurrentConnection, Nothing)
                            ' The connection leaves both the active list and the re-open list, and
                            ' the method returns at once. The remaining pass and any later name
                            ' matches in this call are skipped.
                            GlobalVars.AppConnections.Connections.Remove(CurrentConnection)
                            GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(CurrentConnection)
                            GlobalVars.AppConnections.Connecting = False
                            Return False
                        Else
                            ' The count goes up before the open is tried, so a failing attempt
                            ' stays counted. Only the success branches reset it to 0.
                            CurrentConnection.ConnectionAttempts += 1
                        End If
                        ' The driver is chosen from the stored type string. Each branch replaces
                        ' DConnection.Connection with a new object instead of reusing the old one.
                        ' Settings a branch fills in, such as a default port, are written back
                        ' into DConnection and kept for later calls.
                        Select Case CurrentConnection.DConnection.Type
                            Case "Datasent"
                                ' No network call is made here. A WebClient with UTF-8 text
                                ' encoding is created and the branch reports success straight
                                ' away, so this type never fails this step and never needs the
                                ' second pass.
                                CurrentConnection.DConnection.Connection = New WebClient
                                CType(CurrentConnection.DConnection.Connection, WebClient).Encoding = Encoding.UTF8
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & CurrentConnection.DConnection.Type & ".", False, "OpenConnection", "Success", 1, CurrentConnection, Nothing)
                                ' Success bookkeeping is shared, with small variations, by every
                                ' branch: count the login, clear the stored error, leave the
                                ' re-open list, reset the attempt counter, drop the Connecting
                                ' flag, then return True.
                                GlobalVars.Usage.LoginSuccess += 1
                                CurrentConnection.ConnectionError = ""
                                GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(CurrentConnection)
                                CurrentConnection.ConnectionAttempts = 0
                                GlobalVars.AppConnections.Connecting = False
                                Return True
                            Case "SQL Client"
                                ' SQL Server branch. The connection string is built, stored on
                                ' both the settings and the live connection, and then opened. Any
                                ' exception from building or opening lands in the Catch.
                                CurrentConnection.DConnection.Connection = New SqlConnection
                                Try
                                    ' When Trusted is set, integrated Windows security is used, so
                                    ' no user name or password goes into the string.
                                    If CurrentConnection.DConnection.Trusted Then
                                        ' Connect Timeout=0 tells SqlClient to wait without a time
                                        ' limit while opening.
                                        GlobalVars.DBconnection = "Data Source=" & CurrentConnection.DConnection.Server & ";Initial Catalog=" & CurrentConnection.DConnection.Database & ";Integrated Security=SSPI;Connect Timeout=0"
                                    Else
                                        ' For SQL logins the builder escapes the user name and
                                        ' password values, sets a 4096-byte packet size and again
                                        ' a zero connect timeout. PersistSecurityInfo False keeps
                                        ' the password out of the ConnectionString that the
                                        ' connection reports once it is open.
                                        GlobalVars.DBconnection = (New Microsoft.Data.SqlClient.SqlConnectionStringBuilder With {.PersistSecurityInfo = False, .UserID = CurrentConnection.DConnection.UserName, .Password = CurrentConnection.DConnection.Password, .InitialCatalog = CurrentConnection.DConnection.Database, .DataSource = CurrentConnection.DConnection.Server, .PacketSize = 4096, .ConnectTimeout = 0}).ConnectionString
                                    End If
                                    ' Encrypt and TrustServerCertificate are appended as raw
                                    ' keywords after either form, so they apply to both trusted
                                    ' and SQL logins.
                                    If CurrentConnection.DConnection.Encrypted Then GlobalVars.DBconnection = GlobalVars.DBconnection & ";Encrypt=Yes"
                                    If CurrentConnection.DConnection.TrustServerCertificate Then GlobalVars.DBconnection = GlobalVars.DBconnection & ";TrustServerCertificate=Yes"
                                    ' GlobalVars.DBconnection is one shared string, overwritten by
                                    ' whichever branch ran last. The copy kept on DConnection is
                                    ' the per-connection record.
                                    CurrentConnection.DConnection.ConnectionString = GlobalVars.DBconnection
                                    CurrentConnection.DConnection.Connection.ConnectionString = GlobalVars.DBconnection
                                    ' Open throws when the server is unreachable or the login is
                                    ' refused. The Catch then records the message, and the loop
                                    ' moves on to the next pass.
                                    CurrentConnection.DConnection.Connection.Open()
                                    ' Command setup follows a successful Open, with
                                    ' InitializeCommands before InitializeCommandsConnection.
                                    ' Every branch that opens a driver connection keeps this
                                    ' order.
                                    CurrentConnection.InitializeCommands()
                                    CurrentConnection.InitializeCommandsConnection()
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Re-Opened Connection To " & CurrentConnection.DConnection.Type & ".", False, "ReOpenConnection", "Success", 1, CurrentConnection, Nothing)
                                    GlobalVars.AppConnections.Connecting = False
                                    GlobalVars.Usage.LoginSuccess += 1
                                    CurrentConnection.ConnectionError = ""
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(CurrentConnection)
                                    CurrentConnection.ConnectionAttempts = 0
                                    Return True
                                Catch ex As Exception
                                    ' The Catch does not return. A failure here leads to the
                                    ' second pass or, after that, to the False at the end of the
                                    ' method.
                                    CurrentConnection.ConnectionError = ex.Message
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(CurrentConnection)
                                    GlobalVars.Usage.LoginFailure += 1
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error re-opening connection - SQL Client." & ex.Message, False, "ReOpenConnection", "Error", 2, CurrentConnection, Nothing)
                                End Try
                            Case "Oracle"
                                ' Oracle branch. It uses the managed Oracle driver's
                                ' connection-string builder.
                                CurrentConnection.DConnection.Connection = New OracleConnection()
                                Dim ocsb As New OracleConnectionStringBuilder()
                                Try
                                    ' Opening gives up after 30 seconds, unlike the SQL Server
                                    ' branch, which has no limit.
                                    ocsb.ConnectionTimeout = 30
                                    ocsb.UserID = CurrentConnection.DConnection.UserName
                                    ocsb.Password = CurrentConnection.DConnection.Password
                                    ' The stored Server value becomes the whole data source, and
                                    ' the Database setting is not used by this branch.
                                    ocsb.DataSource = CurrentConnection.DConnection.Server
                                    GlobalVars.DBconnection = ocsb.ConnectionString
                                    'If 'Save Password' is not checked when creating the connection this will fail
                                    CurrentConnection.DConnection.ConnectionString = GlobalVars.DBconnection
                                    CurrentConnection.DConnection.Connection.ConnectionString = GlobalVars.DBconnection
                                    CurrentConnection.DConnection.Connection.Open()
                                    ' Only some branches record the selected connection of this
                                    ' class. Oracle, MySQL, the web-service branches and the IRIS
                                    ' data-service path do, while the SQL Server, direct
                                    ' InterSystems, Access and ODBC branches do not.
                                    m_SelectedConnection = CurrentConnection.ConnectionName
                                    CurrentConnection.InitializeCommands()
                                    CurrentConnection.InitializeCommandsConnection()
                                    ' SetNLSFormat runs only in this branch, after command setup
                                    ' on the newly opened connection.
                                    CurrentConnection.SetNLSFormat()
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Re-Opened Connection To " & CurrentConnection.DConnection.Type & ".", False, "ReOpenConnection", "Success", 1, CurrentConnection, Nothing)
                                    GlobalVars.Usage.LoginSuccess += 1
                                    CurrentConnection.ConnectionError = ""
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(CurrentConnection)
                                    CurrentConnection.ConnectionAttempts = 0
                                    GlobalVars.AppConnections.Connecting = False
                                    Return True
                                Catch ex As Exception
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(CurrentConnection)
                                    CurrentConnection.ConnectionError = ex.Message
                                    GlobalVars.Usage.LoginFailure += 1
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error re-opening connection - Oracle." & ex.Message, False, "ReOpenConnection", "Error", 2, CurrentConnection, Nothing)
                                End Try
                            Case "MySQL"
                                ' MySQL branch. A blank port is set to 3306, and that default is
                                ' saved into the settings.
                                CurrentConnection.DConnection.Connection = New MySqlConnection
                                If CurrentConnection.DConnection.Port = "" Then CurrentConnection.DConnection.Port = "3306"
                                Try
                                    ' CUInt converts the port text. A non-numeric or negative port
                                    ' such as "abc" throws inside the Try and is handled as a
                                    ' failed attempt.
                                    GlobalVars.DBconnection = (New MySqlConnectionStringBuilder With {.UserID = CurrentConnection.DConnection.UserName, .Password = CurrentConnection.DConnection.Password, .Database = CurrentConnection.DConnection.Database, .Server = CurrentConnection.DConnection.Server, .Port = CUInt(CurrentConnection.DConnection.Port)}).ConnectionString
                                    CurrentConnection.DConnection.ConnectionString = GlobalVars.DBconnection
                                    CurrentConnection.DConnection.Connection.ConnectionString = GlobalVars.DBconnection
                                    CurrentConnection.DConnection.Connection.Open()
                                    m_SelectedConnection = CurrentConnection.ConnectionName
                                    CurrentConnection.InitializeCommands()
                                    CurrentConnection.InitializeCommandsConnection()
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & CurrentConnection.DConnection.Type & ".", False, "OpenConnection", "Success", 1, CurrentConnection, Nothing)
                                    GlobalVars.Usage.LoginSuccess += 1
                                    CurrentConnection.ConnectionError = ""
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(CurrentConnection)
                                    CurrentConnection.ConnectionAttempts = 0
                                    GlobalVars.AppConnections.Connecting = False
                                    Return True
                                Catch ex As Exception
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(CurrentConnection)
                                    CurrentConnection.ConnectionError = ex.Message
                                    GlobalVars.Usage.LoginFailure += 1
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error re-opening connection - Katabat." & ex.Message, False, "OpenConnection", "Error", 2, CurrentConnection, Nothing)
                                End Try
                            Case "RevQ SaaS"
                                ' Web-service branch. RevQCon is pointed at the stored Server URL,
                                ' and the credentials are checked with TestCredentials, with the
                                ' DSN setting as the third value. No driver connection is opened
                                ' and no command setup runs.
                                CurrentConnection.DConnection.Connection = New RevQCon()
                                Try
                                    CurrentConnection.DConnection.Connection.ChangeUrl(CurrentConnection.DConnection.Server)
                                    Dim Result = CType(CurrentConnection.DConnection.Connection, RevQCon).TestCredentials(CurrentConnection.DConnection.UserName, CurrentConnection.DConnection.Password, CurrentConnection.DConnection.DSN)
                                    ' Only a Success status counts. Any other status is a failure
                                    ' without an exception, and its Message becomes the stored
                                    ' error.
                                    If Result.Status = RevQWebServiceResult.Success Then
                                        m_SelectedConnection = CurrentConnection.ConnectionName
                                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Re-Opened Connection To " & CurrentConnection.DConnection.Type & ".", False, "OpenConnection", "Success", 1, CurrentConnection, Nothing)
                                        GlobalVars.Usage.LoginSuccess += 1
                                        CurrentConnection.ConnectionError = ""
                                        GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(CurrentConnection)
                                        CurrentConnection.ConnectionAttempts = 0
                                        GlobalVars.AppConnections.Connecting = False
                                        Return True
                                    Else
                                        ' This failure path matches the Catch below: leave the
                                        ' re-open list, keep the message, count a login failure,
                                        ' and let the next pass retry.
                                        GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(CurrentConnection)
                                        CurrentConnection.ConnectionError = Result.Message
                                        GlobalVars.Usage.LoginFailure += 1
                                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error re-opening connection - RevQ Web Service." & Result.Message, False, "OpenConnection", "Error", 2, CurrentConnection, Nothing)
                                    End If
                                Catch ex As Exception
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(CurrentConnection)
                                    CurrentConnection.ConnectionError = ex.Message
                                    GlobalVars.Usage.LoginFailure += 1
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error re-opening connection - RevQ Web Service." & ex.Message, False, "OpenConnection", "Error", 2, CurrentConnection, Nothing)
                                End Try
                            Case "InterProse ACE" 'new 08-06-2025
                                ' Like the first web branch, this only creates a WebClient and
                                ' reports success. No text encoding is set on it.
                                CurrentConnection.DConnection.Connection = New WebClient
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Re-Opened Connection To " & CurrentConnection.DConnection.Type & ".", False, "OpenConnection", "Success", 1, CurrentConnection, Nothing)
                                GlobalVars.Usage.LoginSuccess += 1
                                CurrentConnection.ConnectionError = ""
                                GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(CurrentConnection)
                                CurrentConnection.ConnectionAttempts = 0
                                GlobalVars.AppConnections.Connecting = False
                                Return True
                            Case "InterSystems Caché" 'new 02-11-2022
                                ' InterSystems Caché branch. A "host:port" Server value is split
                                ' into its two parts; otherwise a blank port is set to 1972.
                                CurrentConnection.DConnection.Connection = New InterSystems.Data.CacheClient.CacheConnection
                                Try
                                    ' InStr returns the 1-based position of the colon, and any
                                    ' non-zero position converts to True.
                                    If InStr(CurrentConnection.DConnection.Server, ":", CompareMethod.Text) Then
                                        ' A Server of "db01:51773" gives Server "db01" and Port
                                        ' "51773". Both are written back, so the next re-open
                                        ' finds no colon and uses the stored port. A value such as
                                        ' "db01:" leaves one element, and reading arr(1) throws
                                        ' into the Catch.
                                        Dim arr() = CurrentConnection.DConnection.Server.Split(New String() {":"}, StringSplitOptions.RemoveEmptyEntries)
                                        CurrentConnection.DConnection.Server = arr(0)
                                        CurrentConnection.DConnection.Port = arr(1)
                                    Else
                                        If CurrentConnection.DConnection.Port = "" Then CurrentConnection.DConnection.Port = "1972"
                                    End If
                                    'If 'Save Password' is not checked when creating the connection this will fail
                                    GlobalVars.DBconnection = "Server=" & CurrentConnection.DConnection.Server & "; Port=" & CurrentConnection.DConnection.Port & ";Namespace=" & CurrentConnection.DConnection.Database & "; SSL=" & CurrentConnection.DConnection.TLSSSL & "; Password=" & CurrentConnection.DConnection.Password & "; User ID=" & CurrentConnection.DConnection.UserName & ";"
                                    ' EscapeConnectionString is applied once for the stored copy
                                    ' and once for the live connection, so both hold the escaped
                                    ' string, not the raw one.
                                    CurrentConnection.DConnection.ConnectionString = GlobalVars.EscapeConnectionString(GlobalVars.DBconnection, False)
                                    CurrentConnection.DConnection.Connection.ConnectionString = GlobalVars.EscapeConnectionString(GlobalVars.DBconnection, False)
                                    CurrentConnection.DConnection.Connection.Open()
                                    CurrentConnection.InitializeCommands()
                                    CurrentConnection.InitializeCommandsConnection()
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Re-Opened Connection To " & CurrentConnection.DConnection.Type & ".", False, "ReOpenConnection", "Success", 1, CurrentConnection, Nothing)
                                    GlobalVars.AppConnections.Connecting = False
                                    GlobalVars.Usage.LoginSuccess += 1
                                    CurrentConnection.ConnectionError = ""
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(CurrentConnection)
                                    CurrentConnection.ConnectionAttempts = 0
                                    Return True
                                Catch ex As Exception
                                    CurrentConnection.ConnectionError = ex.Message
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(CurrentConnection)
                                    GlobalVars.Usage.LoginFailure += 1
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error re-opening connection - Cache." & ex.Message, False, "OpenConnection", "Error", 2, CurrentConnection, Nothing)
                                End Try
                            Case "QuaneVo" 'new 18-07-2022
                                Try
                                    ' The WRServices login is tried first with True, and its
                                    ' outcome comes back as a status string.
                                    Dim Result As String = WRServices.WROpenConnection(CurrentConnection, True)
                                    ' A result of "MFA" triggers one more call with False; under
                                    ' Option Compare Text, "mfa" also matches. Whatever that
                                    ' second call returns is judged below.
                                    If Result = "MFA" Then Result = WRServices.WROpenConnection(CurrentConnection, False)
                                    ' Only "Success" counts. Any other text is stored as the
                                    ' connection error and logged.
                                    If Result = "Success" Then
                                        m_SelectedConnection = CurrentConnection.ConnectionName
                                        ' After a successful login the platform type is fetched
                                        ' and stored. Only InitializeCommandsConnection runs, and
                                        ' this branch does not assign DConnection.Connection.
                                        CurrentConnection.DConnection.SelectedProduct = WRServices.WRGetSelectPlatformType(CurrentConnection)
                                        CurrentConnection.InitializeCommandsConnection()
                                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Re-Opened Connection To " & CurrentConnection.DConnection.Type & ".", False, "OpenConnection", "Success", 1, CurrentConnection, Nothing)
                                        GlobalVars.Usage.LoginSuccess += 1
                                        CurrentConnection.ConnectionError = ""
                                        GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(CurrentConnection)
                                        CurrentConnection.ConnectionAttempts = 0
                                        GlobalVars.AppConnections.Connecting = False
                                        Return True
                                    Else
                                        GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(CurrentConnection)
                                        CurrentConnection.ConnectionError = Result
                                        GlobalVars.Usage.LoginFailure += 1
                                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error re-opening connection - QuaneVo." & Result, False, "OpenConnection", "Error", 2, CurrentConnection, Nothing)
                                    End If
                                Catch ex As Exception
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(CurrentConnection)
                                    CurrentConnection.ConnectionError = ex.Message
                                    GlobalVars.Usage.LoginFailure += 1
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error re-opening connection - QuaneVo." & ex.Message, False, "OpenConnection", "Error", 2, CurrentConnection, Nothing)
                                End Try
                            Case "InterSystems IRIS" 'new 05-13-2024
                                ' InterSystems IRIS branch. Host:port splitting, the 1972 default
                                ' and the escaped connection string work as in the Caché branch,
                                ' but the IRIS client object is used.
                                CurrentConnection.DConnection.Connection = New IRISConnection
                                Try
                                    If InStr(CurrentConnection.DConnection.Server, ":", CompareMethod.Text) Then
                                        Dim arr() = CurrentConnection.DConnection.Server.Split(New String() {":"}, StringSplitOptions.RemoveEmptyEntries)
                                        CurrentConnection.DConnection.Server = arr(0)
                                        CurrentConnection.DConnection.Port = arr(1)
                                    Else
                                        If CurrentConnection.DConnection.Port = "" Then CurrentConnection.DConnection.Port = "1972"
                                    End If
                                    'If 'Save Password' is not checked when creating the connection this will fail
                                    GlobalVars.DBconnection = "Server=" & CurrentConnection.DConnection.Server & "; Port=" & CurrentConnection.DConnection.Port & ";Namespace=" & CurrentConnection.DConnection.Database & "; SSL=" & CurrentConnection.DConnection.TLSSSL & "; Password=" & CurrentConnection.DConnection.Password & "; User ID=" & CurrentConnection.DConnection.UserName & ";"
                                    CurrentConnection.DConnection.ConnectionString = GlobalVars.EscapeConnectionString(GlobalVars.DBconnection, False)
                                    CurrentConnection.DConnection.Connection.ConnectionString = GlobalVars.EscapeConnectionString(GlobalVars.DBconnection, False)
                                    ' With UseDataServiceConnector set, the IRIS connection gets
                                    ' its connection string but is not opened here.
                                    ' GlobalVars.DataServiceConnectionOpen does the connecting.
                                    If CurrentConnection.DConnection.UseDataServiceConnector Then
                                        Dim dsResult = GlobalVars.DataServiceConnectionOpen(CurrentConnection)
                                        ' Success is judged only by the result's Message text
                                        ' equalling "Success". Any other message is stored as the
                                        ' error, and the next pass retries.
                                        If dsResult.Message = "Success" Then
                                            m_SelectedConnection = CurrentConnection.ConnectionName
                                            ' Only InitializeCommandsConnection runs on this path.
                                            ' InitializeCommands is called only on the direct-open
                                            ' path below.
                                            CurrentConnection.InitializeCommandsConnection()
                                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Re-Opened Connection To " & CurrentConnection.DConnection.Type & ".", False, "OpenConnection", "Success", 1, CurrentConnection, Nothing)
                                            GlobalVars.Usage.LoginSuccess += 1
                                            CurrentConnection.ConnectionError = ""
                                            GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(CurrentConnection)
                                            CurrentConnection.ConnectionAttempts = 0
                                            GlobalVars.AppConnections.Connecting = False
                                            Return True
                                        Else
                                            CurrentConnection.ConnectionError = dsResult.Message
                                            GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(CurrentConnection)
                                            GlobalVars.Usage.LoginFailure += 1
                                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error re-opening connection - Cache." & dsResult.Message, False, "OpenConnection", "Error", 2, CurrentConnection, Nothing)
                                        End If
                                    Else
                                        ' Direct path: the IRIS client is opened here, and the
                                        ' commands are set up in the usual order.
                                        CurrentConnection.DConnection.Connection.Open()
                                        CurrentConnection.InitializeCommands()
                                        CurrentConnection.InitializeCommandsConnection()
                                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Re-Opened Connection To " & CurrentConnection.DConnection.Type & ".", False, "ReOpenConnection", "Success", 1, CurrentConnection, Nothing)
                                        GlobalVars.AppConnections.Connecting = False
                                        GlobalVars.Usage.LoginSuccess += 1
                                        CurrentConnection.ConnectionError = ""
                                        GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(CurrentConnection)
                                        CurrentConnection.ConnectionAttempts = 0
                                        Return True
                                    End If
                                Catch ex As Exception
                                    CurrentConnection.ConnectionError = ex.Message
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(CurrentConnection)
                                    GlobalVars.Usage.LoginFailure += 1
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error re-opening connection - Cache." & ex.Message, False, "OpenConnection", "Error", 2, CurrentConnection, Nothing)
                                End Try
                            Case "InterSystems IRIS for Health" 'new 02-13-2026
                                ' IRIS for Health branch. It is the same as the IRIS direct path,
                                ' with no data-service option.
                                CurrentConnection.DConnection.Connection = New IRISConnection
                                Try
                                    If InStr(CurrentConnection.DConnection.Server, ":", CompareMethod.Text) Then
                                        Dim arr() = CurrentConnection.DConnection.Server.Split(New String() {":"}, StringSplitOptions.RemoveEmptyEntries)
                                        CurrentConnection.DConnection.Server = arr(0)
                                        CurrentConnection.DConnection.Port = arr(1)
                                    Else
                                        If CurrentConnection.DConnection.Port = "" Then CurrentConnection.DConnection.Port = "1972"
                                    End If
                                    'If 'Save Password' is not checked when creating the connection this will fail
                                    GlobalVars.DBconnection = "Server=" & CurrentConnection.DConnection.Server & "; Port=" & CurrentConnection.DConnection.Port & ";Namespace=" & CurrentConnection.DConnection.Database & "; SSL=" & CurrentConnection.DConnection.TLSSSL & "; Password=" & CurrentConnection.DConnection.Password & "; User ID=" & CurrentConnection.DConnection.UserName & ";"
                                    CurrentConnection.DConnection.ConnectionString = GlobalVars.EscapeConnectionString(GlobalVars.DBconnection, False)
                                    CurrentConnection.DConnection.Connection.ConnectionString = GlobalVars.EscapeConnectionString(GlobalVars.DBconnection, False)
                                    CurrentConnection.DConnection.Connection.Open()
                                    CurrentConnection.InitializeCommands()
                                    CurrentConnection.InitializeCommandsConnection()
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Re-Opened Connection To " & CurrentConnection.DConnection.Type & ".", False, "ReOpenConnection", "Success", 1, CurrentConnection, Nothing)
                                    GlobalVars.AppConnections.Connecting = False
                                    GlobalVars.Usage.LoginSuccess += 1
                                    CurrentConnection.ConnectionError = ""
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(CurrentConnection)
                                    CurrentConnection.ConnectionAttempts = 0
                                    Return True
                                Catch ex As Exception
                                    CurrentConnection.ConnectionError = ex.Message
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(CurrentConnection)
                                    GlobalVars.Usage.LoginFailure += 1
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error re-opening connection - Cache." & ex.Message, False, "OpenConnection", "Error", 2, CurrentConnection, Nothing)
                                End Try
                            Case "OLEDB"
                                CurrentConnection.DConnection.Connection = New OleDbConnection
                                Try
                                    Dim ConnectionString = ""
                                    CurrentConnection.DConnection.ConnectionString = ConnectionString
                                    CurrentConnection.DConnection.Connection.ConnectionString = ConnectionString
                                    CurrentConnection.DConnection.Connection.Open()
                                    CurrentConnection.InitializeCommands()
                                    CurrentConnection.InitializeCommandsConnection()
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Re-Opened Connection To " & CurrentConnection.DConnection.Type & ".", False, "ReOpenConnection", "Success", 1, CurrentConnection, Nothing)
                                    GlobalVars.AppConnections.Connecting = False
                                    GlobalVars.Usage.LoginSuccess += 1
                                    CurrentConnection.ConnectionError = ""
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(CurrentConnection)
                                    CurrentConnection.ConnectionAttempts = 0
                                    Return True
                                Catch ex As Exception
                                    CurrentConnection.ConnectionError = ex.Message
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(CurrentConnection)
                                    GlobalVars.Usage.LoginFailure += 1
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error re-opening connection - OLEDB." & ex.Message, False, "OpenConnection", "Error", 2, CurrentConnection, Nothing)
                                End Try
                            Case "MS Access"
                                ' MS Access branch. The OLE DB provider is chosen from the file
                                ' extension of the Database path.
                                CurrentConnection.DConnection.Connection = New OleDbConnection
                                Try
                                    Dim ConnectionString As String = ""
                                    ' ToUpper makes the check ignore case. "sales.accdb" selects
                                    ' the ACE 12.0 provider, and any other name, such as
                                    ' "sales.mdb", selects Jet 4.0.
                                    If CurrentConnection.DConnection.Database.ToString.ToUpper.EndsWith(".ACCDB") Then
                                        ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;" & "Data Source=" & CurrentConnection.DConnection.Database & ";"
                                    Else
                                        ConnectionString = "Provider=Microsoft.JET.OLEDB.4.0;" & "Data Source=" & CurrentConnection.DConnection.Database & ";"
                                    End If
                                    CurrentConnection.DConnection.ConnectionString = ConnectionString
                                    CurrentConnection.DConnection.Connection.ConnectionString = ConnectionString
                                    CurrentConnection.DConnection.Connection.Open()
                                    CurrentConnection.InitializeCommands()
                                    CurrentConnection.InitializeCommandsConnection()
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Re-Opened Connection To " & CurrentConnection.DConnection.Type & ".", False, "ReOpenConnection", "Success", 1, CurrentConnection, Nothing)
                                    GlobalVars.AppConnections.Connecting = False
                                    GlobalVars.Usage.LoginSuccess += 1
                                    CurrentConnection.ConnectionError = ""
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(CurrentConnection)
                                    CurrentConnection.ConnectionAttempts = 0
                                    Return True
                                Catch ex As Exception
                                    CurrentConnection.ConnectionError = ex.Message
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(CurrentConnection)
                                    GlobalVars.Usage.LoginFailure += 1
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error re-opening connection - OLEDB." & ex.Message, False, "OpenConnection", "Error", 2, CurrentConnection, Nothing)
                                End Try
                            Case "Microsoft OLE DB for ODBC"
                            Case "Rocket U2"
                                ' Rocket U2 branch. The string comes from the U2 client's builder
                                ' but is used to open an ODBC connection object.
                                CurrentConnection.DConnection.Connection = New OdbcConnection
                                Try
                                    Dim CString As New U2.Data.Client.U2ConnectionStringBuilder
                                    CString.UserID = CurrentConnection.DConnection.UserName
                                    CString.Password = CurrentConnection.DConnection.Password
                                    CString.Server = CurrentConnection.DConnection.Server
                                    CString.Database = CurrentConnection.DConnection.Database
                                    CString.ServerType = "UNIVERSE" 'Even though this is hard coded, the settings will be addressed in Advanced settings for connection
                                    CString.Pooling = False
                                    ' ToString gives the builder's keyword=value text, which is
                                    ' stored and applied like the other branches' strings.
                                    GlobalVars.DBconnection = CString.ToString
                                    CurrentConnection.DConnection.ConnectionString = GlobalVars.DBconnection
                                    CurrentConnection.DConnection.Connection.ConnectionString = GlobalVars.DBconnection
                                    CurrentConnection.DConnection.Connection.Open()
                                    CurrentConnection.InitializeCommands()
                                    CurrentConnection.InitializeCommandsConnection()
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Re-Opened Connection To " & CurrentConnection.DConnection.Type & ".", False, "ReOpenConnection", "Success", 1, CurrentConnection, Nothing)
                                    GlobalVars.AppConnections.Connecting = False
                                    GlobalVars.Usage.LoginSuccess += 1
                                    CurrentConnection.ConnectionError = ""
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(CurrentConnection)
                                    CurrentConnection.ConnectionAttempts = 0
                                    Return True
                                Catch ex As Exception
                                    CurrentConnection.ConnectionError = ex.Message
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(CurrentConnection)
                                    GlobalVars.Usage.LoginFailure += 1
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error re-opening connection - Rocket U2." & ex.Message, False, "OpenConnection", "Error", 2, CurrentConnection, Nothing)
                                End Try
                            Case Else
                                ' Any type not named above is opened through ODBC using a data
                                ' source name.
                                CurrentConnection.DConnection.Connection = New OdbcConnection
                                Try
                                    ' The DSN, user name and password are joined into the ODBC
                                    ' keyword form as stored, without a builder.
                                    GlobalVars.DBconnection = "DSN=" & CurrentConnection.DConnection.DSN & "; UID=" & CurrentConnection.DConnection.UserName & ";PWD=" & CurrentConnection.DConnection.Password & ";"
                                    CurrentConnection.DConnection.ConnectionString = GlobalVars.DBconnection
                                    CurrentConnection.DConnection.Connection.ConnectionString = GlobalVars.DBconnection
                                    CurrentConnection.DConnection.Connection.Open()
                                    CurrentConnection.InitializeCommands()
                                    CurrentConnection.InitializeCommandsConnection()
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Re-Opened Connection To " & CurrentConnection.DConnection.Type & ".", False, "ReOpenConnection", "Success", 1, CurrentConnection, Nothing)
                                    GlobalVars.AppConnections.Connecting = False
                                    GlobalVars.Usage.LoginSuccess += 1
                                    CurrentConnection.ConnectionError = ""
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(CurrentConnection)
                                    CurrentConnection.ConnectionAttempts = 0
                                    Return True
                                Catch ex As Exception
                                    CurrentConnection.ConnectionError = ex.Message
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(CurrentConnection)
                                    GlobalVars.Usage.LoginFailure += 1
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error re-opening connection - ODBC." & ex.Message, False, "OpenConnection", "Error", 2, CurrentConnection, Nothing)
                                End Try
                        End Select
                    Next
                Else
                    ' Written once when the wait gives up. The scan then continues, and the method
                    ' ends with False.
                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, CurrentConnection.ConnectionName + " is in use by another process. Did not attempt to re-open the connection.", False, "ReOpenConnection", "Info", 6652, CurrentConnection, Nothing)
                End If
            End If
        Next
        ' Reached when no connection has this name, when the connection stayed busy, or when both
        ' passes failed. The flag is cleared here because those paths do not return earlier.
        GlobalVars.AppConnections.Connecting = False
        Return False
    End Function
End Class
