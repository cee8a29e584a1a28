' Re-opens a dropped database or service connection by name and rebuilds its live connection
' object from the settings stored on its ConnectionSchema. Control first waits for the connection
' to be free. It then makes a capped pair of attempts, and each one checks and raises a
' per-connection attempt counter that carries over between calls. Each attempt then branches on
' the connection type, and most branches build a connection string, open the connection and
' prepare its commands. Shared state lives in GlobalVars: the Connecting flag, the
' ConnectionsTryingToReopen list, the usage login counters, and GlobalVars.DBconnection, which
' most branches overwrite with the string they build. Every success path clears ConnectionError,
' resets the attempt counter and clears Connecting before it returns True, while each failing
' branch records its error text and falls through to the next attempt.
Option Compare Text

#Region "Imports"

Imports DevExpress.XtraRichEdit.Commands
Imports Microsoft.Data
Imports Microsoft.Data.Sqlite
Imports Microsoft.Data.SqlClient
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Runtime.Remoting.Contexts
Imports System.Threading
Imports InterSystems.Data.IRISClient
Imports Oracle.ManagedDataAccess.Client

#End Region

Partial Public Class ApplicationConnections

#Region "Public Functions"

    ''' <summary>
    ''' Re-opens each connection in m_Connections whose name matches, building a new connection
    ''' object to suit DConnection.Type. Returns True on the first success. Returns False when the
    ''' name is not found, the connection stays in use, the attempt limit is reached, or both
    ''' attempts fail. Connecting is set True on entry.
    ''' </summary>
    Public Function ReOpenConnection(Name As String) As Boolean

        ' Connecting is a flag on the shared GlobalVars.AppConnections instance, not on Me, so it
        ' stays True for the whole call, including the wait of up to about 60 seconds below. Every
        ' Return in this method sets it back to False first, so any new Return path must do the
        ' same.
        GlobalVars.AppConnections.Connecting = True

        ' The loop does not stop at the first name match. A match that fails both attempts, or
        ' stays in use, lets the loop go on to later entries. Only a success or the attempt-limit
        ' removal ends it early.
        For Each Con As ConnectionSchema In m_Connections
            ' Option Compare Text makes this name match case-insensitive. The Select Case on the
            ' type and the "MFA" and "Success" checks below are case-insensitive too.
            If Con.ConnectionName = Name Then

                ' WaitCount and InUse are declared inside the match, so each matching entry gets
                ' its own fresh budget of 30 waiting rounds.
                Dim WaitCount As Integer = 0
                Dim InUse As Boolean = False

                ' Waits at most 30 rounds of 2000 ms, about 60 seconds, while another process
                ' holds the connection. If the 30th check still finds it busy, InUse is set and no
                ' re-open is tried.
                Do While GlobalVars.AppConnections.ConnectionInUse(Con)
                    ' WaitCount is compared before it is raised. After 30 sleeps it equals 30, so
                    ' the next busy result ends the loop with InUse set. A connection freed
                    ' during, say, round 12 ends the loop on the next check with InUse still
                    ' False.
                    If WaitCount = 30 Then
                        InUse = True
                        Exit Do
                    End If
                    ' One Info log line with code 90 is written for each waiting round, so a
                    ' connection held for the full wait leaves 30 such lines.
                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Connection in use, waiting for the connection to be available(Re-Open Connection).", False, "", "Info", 90, Con, Nothing)
                    WaitCount += 1
                    Thread.Sleep(2000)
                Loop

                ' Only an entry that became free before the wait ran out reaches the attempts.
                ' Otherwise the Else at the end of this block logs the skip and the For Each moves
                ' on.
                If Not InUse Then
                    ' Added once before the attempts, not once per attempt.
                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Add(Con)

                    ' Each call makes at most two attempts. A failed attempt leaves its Catch and
                    ' goes on to the next pass. If both fail, the search moves on to any other
                    ' connection with the same name and then returns False.
                    For Attempt As Integer = 0 To 1

                        ' The attempt number in this message is ConnectionAttempts as it stands
                        ' before the limit check and the increment. A connection whose counter was
                        ' reset by an earlier success therefore logs Attempt-0 on its first pass.
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Attempting to re-open connection: " & Name & " Attempt-" & Con.ConnectionAttempts, False, "ReOpenConnection", "Info", 9936, Con, Nothing)

                        ' The limit is checked before the counter is raised, so the count carries
                        ' across calls. Take a limit of 3 where every open fails. The first call
                        ' raises the counter to 2. In the second call, the first pass raises it to
                        ' 3 and the second pass finds 3 and drops the connection.
                        If Con.ConnectionAttempts = GlobalVars.VDMSettings.ConnectionAttemptLimit Then
                            ' Reaching the limit is logged as Info with code 6651, not as an
                            ' error, and no login failure is counted for it.
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "This connection has reached the maximum number of connection attempts. " & Con.ConnectionName & " will be removed from the active connections.", False, "ReOpenConnection", "Info", 6651, Con, Nothing)
                            ' Return comes right after this removal, so the For Each over
                            ' m_Connections does not go on past it.
                            GlobalVars.AppConnections.Connections.Remove(Con)
                            ' The entry is also taken off ConnectionsTryingToReopen, so no reopen
                            ' record is left for a connection that is no longer active.
                            GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(Con)
                            GlobalVars.AppConnections.Connecting = False
                            Return False
                        End If

                        ' The counter is raised before the type is examined. Every pass therefore
                        ' counts against the limit, whether its open succeeds, throws or reports a
                        ' failure status, and a success then puts it back to zero.
                        Con.ConnectionAttempts += 1

                        ' Each case puts a new object in Con.DConnection.Connection before trying
                        ' to open it. The dropped connection object is replaced even when the open
                        ' then fails.
                        Select Case Con.DConnection.Type

                            Case "Datasent"
                                ' No server is contacted for this type. A new UTF-8 WebClient
                                ' counts as re-opened, so this branch always returns True.
                                Con.DConnection.Connection = New System.Net.WebClient()
                                ' The encoding is set on the new WebClient so that strings it
                                ' downloads and uploads are read and written as UTF-8.
                                CType(Con.DConnection.Connection, System.Net.WebClient).Encoding = System.Text.Encoding.UTF8
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & Con.DConnection.Type & ".", False, "OpenConnection", "Success", 1, Con, Nothing)
                                ' LoginSuccess is counted here even though no login takes place,
                                ' so usage totals include these web-client branches.
                                GlobalVars.Usage.LoginSuccess += 1
                                Con.ConnectionError = ""
                                GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(Con)
                                Con.ConnectionAttempts = 0
                                GlobalVars.AppConnections.Connecting = False
                                ' A Return inside the For Attempt and For Each loops leaves both
                                ' at once, so no later match is tried after a success.
                                Return True

                            Case "SQL Client"
                                ' A fresh SqlConnection is created on each pass, so the second
                                ' attempt does not reuse the object that failed to open in the
                                ' first.
                                Con.DConnection.Connection = New SqlConnection()
                                Try
                                    ' Trusted selects Windows authentication, and the string then
                                    ' carries no user name or password. Otherwise the builder
                                    ' below supplies them.
                                    If Con.DConnection.Trusted Then
                                        ' In SqlClient, Connect Timeout=0 means Open waits with no
                                        ' time limit.
                                        GlobalVars.DBconnection = "Data Source=" & Con.DConnection.Server & ";Initial Catalog=" & Con.DConnection.Database & ";Integrated Security=SSPI;Connect Timeout=0"
                                    Else
                                        ' Persist Security Info=False keeps the password out of
                                        ' the connection string read back from an open
                                        ' SqlConnection.
                                        GlobalVars.DBconnection = (New Microsoft.Data.SqlClient.SqlConnectionStringBuilder With {.PersistSecurityInfo = False, .UserID = Con.DConnection.UserName, .Password = Con.DConnection.Password, .InitialCatalog = Con.DConnection.Database, .DataSource = Con.DConnection.Server, .PacketSize = 4096, .ConnectTimeout = 0}).ConnectionString
                                    End If
                                    ' These keys are added after the base string, so they apply to
                                    ' both the trusted and the user/password form.
                                    If Con.DConnection.Encrypted Then
                                        ' With both flags set, the final string ends in
                                        ' ;Encrypt=Yes;TrustServerCertificate=Yes, in that order.
                                        GlobalVars.DBconnection &= ";Encrypt=Yes"
                                    End If
                                    If Con.DConnection.TrustServerCertificate Then
                                        ' TrustServerCertificate=Yes makes the encrypted session
                                        ' accept the server's certificate without validating its
                                        ' chain.
                                        GlobalVars.DBconnection &= ";TrustServerCertificate=Yes"
                                    End If
                                    ' The string is stored twice. ConnectionString on the schema
                                    ' keeps the text that was used, and the live connection gets
                                    ' its own copy for Open. GlobalVars.DBconnection also still
                                    ' holds it after this method returns.
                                    Con.DConnection.ConnectionString = GlobalVars.DBconnection
                                    Con.DConnection.Connection.ConnectionString = GlobalVars.DBconnection
                                    ' Open can throw for a bad server, login or network. Any such
                                    ' exception jumps to the Catch and skips all the success steps
                                    ' that follow.
                                    Con.DConnection.Connection.Open()
                                    ' Commands are set up only after Open returns. If Open throws,
                                    ' this step is skipped and the Catch runs.
                                    Con.InitializeCommands()
                                    ' In every branch that calls both, InitializeCommands runs
                                    ' before InitializeCommandsConnection. The QuaneVo branch and
                                    ' the IRIS data-service path call only
                                    ' InitializeCommandsConnection, and the web-client and ObreZo
                                    ' branches call neither.
                                    Con.InitializeCommandsConnection()
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Re-Opened Connection To " & Con.DConnection.Type & ".", False, "ReOpenConnection", "Success", 1, Con, Nothing)
                                    GlobalVars.AppConnections.Connecting = False
                                    GlobalVars.Usage.LoginSuccess += 1
                                    Con.ConnectionError = ""
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(Con)
                                    ' Setting the counter back to zero on success means the next
                                    ' drop starts a fresh count against ConnectionAttemptLimit.
                                    Con.ConnectionAttempts = 0
                                    Return True
                                Catch ex As Exception
                                    ' Each failing attempt overwrites ConnectionError, so after
                                    ' two failed passes it holds the message from the second.
                                    Con.ConnectionError = ex.Message
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(Con)
                                    ' LoginFailure is raised once per failed attempt, so a call
                                    ' that fails twice adds 2.
                                    GlobalVars.Usage.LoginFailure += 1
                                    ' After this Error entry with code 2, control falls out of the
                                    ' Select to the next pass of the For Attempt loop.
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error re-opening connection - SQL Client." & ex.Message, False, "ReOpenConnection", "Error", 2, Con, Nothing)
                                End Try

                            Case "Oracle"
                                ' OracleConnection comes from Oracle.ManagedDataAccess.Client,
                                ' which is imported above.
                                Con.DConnection.Connection = New OracleConnection()
                                Try
                                    ' The builder quotes values as needed. ConnectionTimeout is in
                                    ' seconds, so Open gives up after 30.
                                    GlobalVars.DBconnection = (New OracleConnectionStringBuilder() With {.ConnectionTimeout = 30, .UserID = Con.DConnection.UserName, .Password = Con.DConnection.Password, .DataSource = Con.DConnection.Server}).ConnectionString
                                    ' Database is not part of the Oracle string. Server alone
                                    ' becomes the Data Source, alongside UserName and Password.
                                    Con.DConnection.ConnectionString = GlobalVars.DBconnection
                                    Con.DConnection.Connection.ConnectionString = GlobalVars.DBconnection
                                    Con.DConnection.Connection.Open()
                                    ' m_SelectedConnection is set right after Open and before the
                                    ' command setup and NLS step. It keeps this name even if one
                                    ' of those steps throws and the attempt is counted as failed.
                                    m_SelectedConnection = Con.ConnectionName
                                    Con.InitializeCommands()
                                    Con.InitializeCommandsConnection()
                                    ' The NLS format is set before success is reported. If it
                                    ' throws, the Catch counts this as a failed login even though
                                    ' Open succeeded.
                                    Con.SetNLSFormat()
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Re-Opened Connection To " & Con.DConnection.Type & ".", False, "ReOpenConnection", "Success", 1, Con, Nothing)
                                    GlobalVars.Usage.LoginSuccess += 1
                                    Con.ConnectionError = ""
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(Con)
                                    Con.ConnectionAttempts = 0
                                    GlobalVars.AppConnections.Connecting = False
                                    Return True
                                Catch ex As Exception
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(Con)
                                    Con.ConnectionError = ex.Message
                                    GlobalVars.Usage.LoginFailure += 1
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error re-opening connection - Oracle." & ex.Message, False, "ReOpenConnection", "Error", 2, Con, Nothing)
                                End Try

                            Case "MySQL"
                                ' The MySQL client type is named in full because its namespace is
                                ' not among the imports.
                                Con.DConnection.Connection = New MySql.Data.MySqlClient.MySqlConnection()
                                ' The default port is written back to the schema before the Try,
                                ' so it stays set even when the open fails.
                                If Con.DConnection.Port = "" Then
                                    ' 3306 is the usual MySQL port. Because it is stored on the
                                    ' schema, later re-opens and any code that reads Port see 3306
                                    ' rather than an empty value.
                                    Con.DConnection.Port = "3306"
                                End If
                                Try
                                    ' CUInt turns the port text into the builder's unsigned port,
                                    ' so "3306" gives 3306. Text such as "abc" or "-1" throws
                                    ' inside the Try, so a bad port is recorded as a failed
                                    ' attempt and does not escape the method.
                                    GlobalVars.DBconnection = (New MySql.Data.MySqlClient.MySqlConnectionStringBuilder With {.UserID = Con.DConnection.UserName, .Password = Con.DConnection.Password, .Database = Con.DConnection.Database, .Server = Con.DConnection.Server, .Port = CUInt(Con.DConnection.Port)}).ConnectionString
                                    Con.DConnection.ConnectionString = GlobalVars.DBconnection
                                    Con.DConnection.Connection.ConnectionString = GlobalVars.DBconnection
                                    Con.DConnection.Connection.Open()
                                    ' As in the Oracle branch, the name is recorded before command
                                    ' setup, so it stays set if that setup throws.
                                    m_SelectedConnection = Con.ConnectionName
                                    Con.InitializeCommands()
                                    Con.InitializeCommandsConnection()
                                    ' This branch logs with the word Opened and the caller name
                                    ' OpenConnection, not the Re-Opened wording used by most other
                                    ' branches. Keep this in mind when searching the log.
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & Con.DConnection.Type & ".", False, "OpenConnection", "Success", 1, Con, Nothing)
                                    GlobalVars.Usage.LoginSuccess += 1
                                    Con.ConnectionError = ""
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(Con)
                                    Con.ConnectionAttempts = 0
                                    GlobalVars.AppConnections.Connecting = False
                                    Return True
                                Catch ex As Exception
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(Con)
                                    Con.ConnectionError = ex.Message
                                    GlobalVars.Usage.LoginFailure += 1
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error re-opening connection - MySQL." & ex.Message, False, "OpenConnection", "Error", 2, Con, Nothing)
                                End Try

                            Case "ObreZo SaaS"
                                Con.DConnection.Connection = New ObreZoCon()
                                Try
                                    ' Server is handed to ChangeUrl, so for this type it holds the
                                    ' service address rather than a database host.
                                    Con.DConnection.Connection.ChangeUrl(Con.DConnection.Server)
                                    ' The service call itself checks the credentials, and DSN is
                                    ' passed as the third value. No Open call follows, so the new
                                    ' ObreZoCon object serves as the connection.
                                    Dim WSResponse As ObreZoWebServiceResponse = CType(Con.DConnection.Connection, ObreZoCon).TestCredentials(Con.DConnection.UserName, Con.DConnection.Password, Con.DConnection.DSN)
                                    ' Status 0 from TestCredentials counts as success. Any other
                                    ' status is a failure, and the service's message becomes
                                    ' ConnectionError.
                                    If WSResponse.Status = 0 Then
                                        ' On success the name is recorded in m_SelectedConnection.
                                        ' No command setup is run for this type.
                                        m_SelectedConnection = Con.ConnectionName
                                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Re-Opened Connection To " & Con.DConnection.Type & ".", False, "OpenConnection", "Success", 1, Con, Nothing)
                                        GlobalVars.Usage.LoginSuccess += 1
                                        Con.ConnectionError = ""
                                        GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(Con)
                                        Con.ConnectionAttempts = 0
                                        GlobalVars.AppConnections.Connecting = False
                                        Return True
                                    Else
                                        ' A non-zero status is a failure without an exception. It
                                        ' is counted and logged the same way as a thrown error,
                                        ' and the loop goes on to the next pass.
                                        GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(Con)
                                        Con.ConnectionError = WSResponse.Message
                                        GlobalVars.Usage.LoginFailure += 1
                                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error re-opening connection - ObreZo Web Service." & WSResponse.Message, False, "OpenConnection", "Error", 2, Con, Nothing)
                                    End If
                                Catch ex As Exception
                                    ' Exceptions from ChangeUrl or TestCredentials land here
                                    ' instead of in the status check above.
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(Con)
                                    Con.ConnectionError = ex.Message
                                    GlobalVars.Usage.LoginFailure += 1
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error re-opening connection - ObreZo Web Service." & ex.Message, False, "OpenConnection", "Error", 2, Con, Nothing)
                                End Try

                            Case "InterProse ACE"
                                ' As with Datasent, no request is made here and the branch always
                                ' returns True.
                                Con.DConnection.Connection = New System.Net.WebClient()
                                ' Unlike the Datasent case, no Encoding is set on this WebClient,
                                ' so it keeps the WebClient default.
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Re-Opened Connection To " & Con.DConnection.Type & ".", False, "OpenConnection", "Success", 1, Con, Nothing)
                                GlobalVars.Usage.LoginSuccess += 1
                                Con.ConnectionError = ""
                                GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(Con)
                                Con.ConnectionAttempts = 0
                                GlobalVars.AppConnections.Connecting = False
                                Return True

                            Case "InterSystems Caché"
                                ' The Caché client type is named in full, since only the IRIS
                                ' client namespace is imported.
                                Con.DConnection.Connection = New InterSystems.Data.CacheClient.CacheConnection()
                                Try
                                    ' A "host:port" value in Server is split and both parts are
                                    ' written back. For example, "dbhost:1973" gives Server
                                    ' "dbhost" and Port "1973", so later calls find no colon and
                                    ' keep that port. A value such as "dbhost:" leaves only one
                                    ' part, so ServerParts(1) throws and the Catch records a
                                    ' failed attempt.
                                    If InStr(Con.DConnection.Server, ":") <> 0 Then
                                        ' With more than one colon, only the first two pieces are
                                        ' used. For example, "h:1:2" gives Server "h" and Port
                                        ' "1".
                                        Dim ServerParts As String() = Con.DConnection.Server.Split(New String() {":"}, StringSplitOptions.RemoveEmptyEntries)
                                        Con.DConnection.Server = ServerParts(0)
                                        Con.DConnection.Port = ServerParts(1)
                                    ElseIf Con.DConnection.Port = "" Then
                                        ' 1972 is used only when Server has no colon and Port is
                                        ' empty. A Port that is already set, for example by an
                                        ' earlier split, is kept.
                                        Con.DConnection.Port = "1972"
                                    End If
                                    ' Values are joined into the string as they stand: Server goes
                                    ' to Server, Database to Namespace, and TLSSSL supplies the
                                    ' SSL value.
                                    GlobalVars.DBconnection = "Server=" & Con.DConnection.Server & "; Port=" & Con.DConnection.Port & ";Namespace=" & Con.DConnection.Database & "; SSL=" & Con.DConnection.TLSSSL & "; Password=" & Con.DConnection.Password & "; User ID=" & Con.DConnection.UserName & ";"
                                    ' EscapeConnectionString is applied to both stored copies.
                                    ' GlobalVars.DBconnection keeps the unescaped text.
                                    Con.DConnection.ConnectionString = GlobalVars.EscapeConnectionString(GlobalVars.DBconnection, False)
                                    Con.DConnection.Connection.ConnectionString = GlobalVars.EscapeConnectionString(GlobalVars.DBconnection, False)
                                    ' Open uses the escaped copy set just above, not the unescaped
                                    ' text in GlobalVars.DBconnection.
                                    Con.DConnection.Connection.Open()
                                    Con.InitializeCommands()
                                    Con.InitializeCommandsConnection()
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Re-Opened Connection To " & Con.DConnection.Type & ".", False, "ReOpenConnection", "Success", 1, Con, Nothing)
                                    GlobalVars.AppConnections.Connecting = False
                                    GlobalVars.Usage.LoginSuccess += 1
                                    Con.ConnectionError = ""
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(Con)
                                    Con.ConnectionAttempts = 0
                                    Return True
                                Catch ex As Exception
                                    Con.ConnectionError = ex.Message
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(Con)
                                    GlobalVars.Usage.LoginFailure += 1
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error re-opening connection - Cache." & ex.Message, False, "OpenConnection", "Error", 2, Con, Nothing)
                                End Try

                            Case "QuaneVo"
                                Try
                                    ' This branch creates no Connection object; WROpenConnection
                                    ' does the open. If the first call returns "MFA", one more
                                    ' call is made with False. Only the text "Success" counts as
                                    ' opened, and any other text becomes ConnectionError.
                                    Dim Result As String = WRServices.WROpenConnection(Con, True)
                                    If Result = "MFA" Then
                                        ' The second call passes False, and its result replaces
                                        ' the first. It is not checked for MFA again, so a second
                                        ' MFA reply falls to the failure branch below.
                                        Result = WRServices.WROpenConnection(Con, False)
                                    End If
                                    If Result = "Success" Then
                                        m_SelectedConnection = Con.ConnectionName
                                        ' The platform type is fetched only after a successful
                                        ' open. It is stored on the schema as SelectedProduct
                                        ' before the commands are connected.
                                        Con.DConnection.SelectedProduct = WRServices.WRGetSelectPlatformType(Con)
                                        Con.InitializeCommandsConnection()
                                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Re-Opened Connection To " & Con.DConnection.Type & ".", False, "OpenConnection", "Success", 1, Con, Nothing)
                                        GlobalVars.Usage.LoginSuccess += 1
                                        Con.ConnectionError = ""
                                        GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(Con)
                                        Con.ConnectionAttempts = 0
                                        GlobalVars.AppConnections.Connecting = False
                                        Return True
                                    Else
                                        GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(Con)
                                        ' The service's own result text, such as an error reply or
                                        ' a second MFA, becomes ConnectionError.
                                        Con.ConnectionError = Result
                                        GlobalVars.Usage.LoginFailure += 1
                                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error re-opening connection - QuaneVo." & Result, False, "OpenConnection", "Error", 2, Con, Nothing)
                                    End If
                                Catch ex As Exception
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(Con)
                                    Con.ConnectionError = ex.Message
                                    GlobalVars.Usage.LoginFailure += 1
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error re-opening connection - QuaneVo." & ex.Message, False, "OpenConnection", "Error", 2, Con, Nothing)
                                End Try

                            Case "InterSystems IRIS"
                                ' IRISConnection comes from InterSystems.Data.IRISClient, which is
                                ' imported above.
                                Con.DConnection.Connection = New IRISConnection()
                                Try
                                    ' Same host:port split and 1972 default as in the Caché case.
                                    If InStr(Con.DConnection.Server, ":") <> 0 Then
                                        Dim ServerParts As String() = Con.DConnection.Server.Split(New String() {":"}, StringSplitOptions.RemoveEmptyEntries)
                                        Con.DConnection.Server = ServerParts(0)
                                        Con.DConnection.Port = ServerParts(1)
                                    ElseIf Con.DConnection.Port = "" Then
                                        Con.DConnection.Port = "1972"
                                    End If
                                    ' This string is built the same way as the Caché string, field
                                    ' for field.
                                    GlobalVars.DBconnection = "Server=" & Con.DConnection.Server & "; Port=" & Con.DConnection.Port & ";Namespace=" & Con.DConnection.Database & "; SSL=" & Con.DConnection.TLSSSL & "; Password=" & Con.DConnection.Password & "; User ID=" & Con.DConnection.UserName & ";"
                                    Con.DConnection.ConnectionString = GlobalVars.EscapeConnectionString(GlobalVars.DBconnection, False)
                                    Con.DConnection.Connection.ConnectionString = GlobalVars.EscapeConnectionString(GlobalVars.DBconnection, False)
                                    ' The connection string is still stored above, but in this
                                    ' mode Connection.Open is not called. The open goes through
                                    ' DataServiceConnectionOpen, and only a message of "Success"
                                    ' counts.
                                    If Con.DConnection.UseDataServiceConnector Then
                                        ' DataServiceConnectionOpen receives the whole schema, so
                                        ' it works from Con itself rather than from the strings
                                        ' just stored.
                                        Dim QueryResult As StandardQueryResult = GlobalVars.DataServiceConnectionOpen(Con)
                                        ' Option Compare Text applies here too, so the Message
                                        ' check ignores case.
                                        If QueryResult.Message = "Success" Then
                                            m_SelectedConnection = Con.ConnectionName
                                            Con.InitializeCommandsConnection()
                                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Re-Opened Connection To " & Con.DConnection.Type & ".", False, "OpenConnection", "Success", 1, Con, Nothing)
                                            GlobalVars.Usage.LoginSuccess += 1
                                            Con.ConnectionError = ""
                                            GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(Con)
                                            Con.ConnectionAttempts = 0
                                            GlobalVars.AppConnections.Connecting = False
                                            Return True
                                        Else
                                            ' A Message other than Success counts as a failure
                                            ' without an exception, and its text becomes
                                            ' ConnectionError.
                                            Con.ConnectionError = QueryResult.Message
                                            GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(Con)
                                            GlobalVars.Usage.LoginFailure += 1
                                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error re-opening connection - Cache." & QueryResult.Message, False, "OpenConnection", "Error", 2, Con, Nothing)
                                        End If
                                    Else
                                        ' Without the data service, this path matches the Caché
                                        ' branch: it opens the IRIS connection with the escaped
                                        ' string and then sets up commands.
                                        Con.DConnection.Connection.Open()
                                        Con.InitializeCommands()
                                        Con.InitializeCommandsConnection()
                                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Re-Opened Connection To " & Con.DConnection.Type & ".", False, "ReOpenConnection", "Success", 1, Con, Nothing)
                                        GlobalVars.AppConnections.Connecting = False
                                        GlobalVars.Usage.LoginSuccess += 1
                                        Con.ConnectionError = ""
                                        GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(Con)
                                        Con.ConnectionAttempts = 0
                                        Return True
                                    End If
                                Catch ex As Exception
                                    Con.ConnectionError = ex.Message
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(Con)
                                    GlobalVars.Usage.LoginFailure += 1
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error re-opening connection - Cache." & ex.Message, False, "OpenConnection", "Error", 2, Con, Nothing)
                                End Try

                            Case "InterSystems IRIS for Health"
                                ' This type shares IRISConnection and the host:port handling with
                                ' InterSystems IRIS. It has no data-service path, so Open is
                                ' always called.
                                Con.DConnection.Connection = New IRISConnection()
                                Try
                                    ' Same host:port split and 1972 default as in the Caché case.
                                    If InStr(Con.DConnection.Server, ":") <> 0 Then
                                        Dim ServerParts As String() = Con.DConnection.Server.Split(New String() {":"}, StringSplitOptions.RemoveEmptyEntries)
                                        Con.DConnection.Server = ServerParts(0)
                                        Con.DConnection.Port = ServerParts(1)
                                    ElseIf Con.DConnection.Port = "" Then
                                        Con.DConnection.Port = "1972"
                                    End If
                                    GlobalVars.DBconnection = "Server=" & Con.DConnection.Server & "; Port=" & Con.DConnection.Port & ";Namespace=" & Con.DConnection.Database & "; SSL=" & Con.DConnection.TLSSSL & "; Password=" & Con.DConnection.Password & "; User ID=" & Con.DConnection.UserName & ";"
                                    Con.DConnection.ConnectionString = GlobalVars.EscapeConnectionString(GlobalVars.DBconnection, False)
                                    Con.DConnection.Connection.ConnectionString = GlobalVars.EscapeConnectionString(GlobalVars.DBconnection, False)
                                    Con.DConnection.Connection.Open()
                                    Con.InitializeCommands()
                                    Con.InitializeCommandsConnection()
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Re-Opened Connection To " & Con.DConnection.Type & ".", False, "ReOpenConnection", "Success", 1, Con, Nothing)
                                    GlobalVars.AppConnections.Connecting = False
                                    GlobalVars.Usage.LoginSuccess += 1
                                    Con.ConnectionError = ""
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(Con)
                                    Con.ConnectionAttempts = 0
                                    Return True
                                Catch ex As Exception
                                    Con.ConnectionError = ex.Message
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(Con)
                                    GlobalVars.Usage.LoginFailure += 1
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error re-opening connection - Cache." & ex.Message, False, "OpenConnection", "Error", 2, Con, Nothing)
                                End Try

                            Case "OLEDB"
                                Con.DConnection.Connection = New OleDbConnection()
                                Try
                                    Dim ConString As String = ""
                                    Con.DConnection.ConnectionString = ConString
                                    Con.DConnection.Connection.ConnectionString = ConString
                                    ' A failure from Open goes to the Catch below, which logs it
                                    ' under the OLEDB label.
                                    Con.DConnection.Connection.Open()
                                    Con.InitializeCommands()
                                    Con.InitializeCommandsConnection()
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Re-Opened Connection To " & Con.DConnection.Type & ".", False, "ReOpenConnection", "Success", 1, Con, Nothing)
                                    GlobalVars.AppConnections.Connecting = False
                                    GlobalVars.Usage.LoginSuccess += 1
                                    Con.ConnectionError = ""
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(Con)
                                    Con.ConnectionAttempts = 0
                                    Return True
                                Catch ex As Exception
                                    Con.ConnectionError = ex.Message
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(Con)
                                    GlobalVars.Usage.LoginFailure += 1
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error re-opening connection - OLEDB." & ex.Message, False, "OpenConnection", "Error", 2, Con, Nothing)
                                End Try

                            Case "MS Access"
                                ' MS Access also uses OleDbConnection, and the provider is chosen
                                ' from the file extension below.
                                Con.DConnection.Connection = New OleDbConnection()
                                Try
                                    Dim ConString As String = ""
                                    ' Case is ignored. A path ending in .accdb uses the ACE 12.0
                                    ' provider, and anything else, such as .mdb, uses Jet 4.0.
                                    If Con.DConnection.Database.ToString().ToUpper().EndsWith(".ACCDB") Then
                                        ' For example, a Database of C:\Data\Sales.accdb gives
                                        ' Provider=Microsoft.ACE.OLEDB.12.0;Data
                                        ' Source=C:\Data\Sales.accdb; with the path inserted
                                        ' unchanged.
                                        ConString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & Con.DConnection.Database & ";"
                                    Else
                                        ConString = "Provider=Microsoft.JET.OLEDB.4.0;Data Source=" & Con.DConnection.Database & ";"
                                    End If
                                    Con.DConnection.ConnectionString = ConString
                                    Con.DConnection.Connection.ConnectionString = ConString
                                    ' The chosen provider must be installed on the machine. If it
                                    ' is missing, Open throws, and the Catch records a failed
                                    ' attempt.
                                    Con.DConnection.Connection.Open()
                                    Con.InitializeCommands()
                                    Con.InitializeCommandsConnection()
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Re-Opened Connection To " & Con.DConnection.Type & ".", False, "ReOpenConnection", "Success", 1, Con, Nothing)
                                    GlobalVars.AppConnections.Connecting = False
                                    GlobalVars.Usage.LoginSuccess += 1
                                    Con.ConnectionError = ""
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(Con)
                                    Con.ConnectionAttempts = 0
                                    Return True
                                Catch ex As Exception
                                    Con.ConnectionError = ex.Message
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(Con)
                                    GlobalVars.Usage.LoginFailure += 1
                                    ' Access failures are logged under the OLEDB label as well.
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error re-opening connection - OLEDB." & ex.Message, False, "OpenConnection", "Error", 2, Con, Nothing)
                                End Try

                            Case "Microsoft OLE DB for ODBC"

                            Case "Rocket U2"
                                ' Rocket U2 is opened through an OdbcConnection, and its string is
                                ' made by the U2 client's builder.
                                Con.DConnection.Connection = New OdbcConnection()
                                Try
                                    ' ToString on the builder returns its connection string.
                                    ' ServerType is fixed to UNIVERSE, and Pooling=False makes
                                    ' each Open create a new physical connection instead of taking
                                    ' one from a pool.
                                    GlobalVars.DBconnection = (New U2.Data.Client.U2ConnectionStringBuilder() With {.UserID = Con.DConnection.UserName, .Password = Con.DConnection.Password, .Server = Con.DConnection.Server, .Database = Con.DConnection.Database, .ServerType = "UNIVERSE", .Pooling = False}).ToString()
                                    Con.DConnection.ConnectionString = GlobalVars.DBconnection
                                    Con.DConnection.Connection.ConnectionString = GlobalVars.DBconnection
                                    Con.DConnection.Connection.Open()
                                    Con.InitializeCommands()
                                    Con.InitializeCommandsConnection()
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Re-Opened Connection To " & Con.DConnection.Type & ".", False, "ReOpenConnection", "Success", 1, Con, Nothing)
                                    GlobalVars.AppConnections.Connecting = False
                                    GlobalVars.Usage.LoginSuccess += 1
                                    Con.ConnectionError = ""
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(Con)
                                    Con.ConnectionAttempts = 0
                                    Return True
                                Catch ex As Exception
                                    Con.ConnectionError = ex.Message
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(Con)
                                    GlobalVars.Usage.LoginFailure += 1
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error re-opening connection - Rocket U2." & ex.Message, False, "OpenConnection", "Error", 2, Con, Nothing)
                                End Try

                            Case Else
                                ' Case Else catches any type name not matched above. Under Option
                                ' Compare Text only differences of letter case still match a
                                ' listed type.
                                Con.DConnection.Connection = New OdbcConnection()
                                Try
                                    ' Any type not listed above is opened through an ODBC DSN,
                                    ' using the stored user name and password.
                                    GlobalVars.DBconnection = "DSN=" & Con.DConnection.DSN & "; UID=" & Con.DConnection.UserName & ";PWD=" & Con.DConnection.Password & ";"
                                    Con.DConnection.ConnectionString = GlobalVars.DBconnection
                                    Con.DConnection.Connection.ConnectionString = GlobalVars.DBconnection
                                    ' The DSN must name an ODBC data source defined on the
                                    ' machine. If it does not, Open throws, and the Catch counts a
                                    ' failed attempt.
                                    Con.DConnection.Connection.Open()
                                    Con.InitializeCommands()
                                    Con.InitializeCommandsConnection()
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Re-Opened Connection To " & Con.DConnection.Type & ".", False, "ReOpenConnection", "Success", 1, Con, Nothing)
                                    GlobalVars.AppConnections.Connecting = False
                                    GlobalVars.Usage.LoginSuccess += 1
                                    Con.ConnectionError = ""
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(Con)
                                    Con.ConnectionAttempts = 0
                                    Return True
                                Catch ex As Exception
                                    Con.ConnectionError = ex.Message
                                    GlobalVars.AppConnections.ConnectionsTryingToReopen.Remove(Con)
                                    GlobalVars.Usage.LoginFailure += 1
                                    ' After this Catch the Select ends and the next pass runs.
                                    ' After the second failure, the For Each goes on to the
                                    ' remaining connections.
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error re-opening connection - ODBC." & ex.Message, False, "OpenConnection", "Error", 2, Con, Nothing)
                                End Try

                        End Select

                    Next
                Else
                    ' Reached after the 60-second wait. No attempt is made and ConnectionAttempts
                    ' is left as it was.
                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, Con.ConnectionName & " is in use by another process. Did not attempt to re-open the connection.", False, "ReOpenConnection", "Info", 6652, Con, Nothing)
                End If

            End If
        Next

        ' Reached when no connection has this name, when the connection stayed in use, or when
        ' both attempts failed for every match.
        GlobalVars.AppConnections.Connecting = False
        Return False

    End Function
#End Region

End Class
