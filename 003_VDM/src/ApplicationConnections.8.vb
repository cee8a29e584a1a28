' Opens a named database or web-service connection for the application. OpenConnection finds the
' matching ConnectionSchema in m_Connections and waits while that schema is reported in use. It
' then builds a driver-specific connection object and connection string from CS.DConnection and
' opens it. Every branch reports through the same shared state: GlobalVars.DBconnection holds the
' last string built, GlobalVars.Usage counts login successes and failures, CS.ConnectionError is
' cleared on success or set to the failure text, and m_SelectedConnection records the name that
' opened. While an attempt runs, the schema sits in ConnectionsTryingToOpen, and afterwards a
' Finally block opens the schema's linked profiles by calling OpenConnection again for each name.
' Option Compare Text makes every = comparison of strings in this file case-insensitive, including
' the name match, the Select Case on the type and the checks for "Success" and "MFA".
Option Compare Text

Imports System.Data.Odbc                 ' ODBC Assembly
Imports System.Data.OleDb                ' OLEDB Assembly
Imports System.Net
Imports System.Text
Imports Oracle.ManagedDataAccess.Client  'Oracle Assembly
Imports System.Threading
Imports MySql.Data.MySqlClient
Imports U2.Data.Client

Partial Public Class ApplicationConnections


#Region "Connection Functions"
	''' <summary>
	''' Returns True only from a branch that finished its open or, for the plain web-client types,
	''' created its client. A failed open, the ODBC-through-OLE DB type, an abandoned wait and a
	''' name with no match all end with False. The outer Try has only an empty Finally, so
	''' exceptions raised outside the inner Try blocks are not caught here and reach the caller.
	''' </summary>
	Public Function OpenConnection(Name As String) As Boolean

		'Opens a connection to the database based on Name
		Try
			' Every schema whose name matches is tried in list order. When one fails, control
			' leaves the Select without returning, so a later entry in m_Connections with the same
			' name gets its own attempt, and the first one to succeed returns True.
			For Each CS As ConnectionSchema In m_Connections
				If CS.ConnectionName = Name Then
					Dim localSleepCount As Integer = 0
					Dim localAbandoned As Boolean = False
					' The counter and flag are local, so each call starts its wait from zero,
					' including each recursive call made for a profile.
					While GlobalVars.AppConnections.ConnectionInUse(CS)
						' Worked count: if the connection stays busy, the checks at counts 0
						' through 29 each log and sleep 2000 ms, and the check at count 30
						' abandons. That makes the longest wait 30 sleeps, about 60 seconds plus
						' polling time. If ConnectionInUse turns False sooner, the loop simply
						' ends and the open goes ahead.
						If localSleepCount = 30 Then
							localAbandoned = True
							Exit While
						End If
						' This progress line is logged with code 90 under the current view's name
						' on every poll, so a full wait writes 30 of them. The other log calls in
						' this method use GlobalVars.CQVFileName instead.
						GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Connection in use, waiting for the connection to be available(Open Connection).", False, "", "Info", 90, CS, Nothing)
						localSleepCount += 1
						' Thread.Sleep blocks the calling thread for each two-second pause, so the
						' whole wait runs on the caller's thread.
						Thread.Sleep(2000)
					End While
					' This return happens before the inner Try. An abandoned attempt therefore
					' never enters ConnectionsTryingToOpen and never runs the Finally that opens
					' profiles. It also leaves CS.ConnectionError and the usage counters
					' untouched.
					If localAbandoned = True Then
						GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, CS.ConnectionName & " is already in use. Did not attempt to open the connection.", False, "OpenConnection", "Info", 18421, CS, Nothing)
						Return False
					End If
					' CS stays in ConnectionsTryingToOpen for the length of the attempt. The
					' success and failure paths of the branches below remove it again before they
					' return or drop out of the Select.
					GlobalVars.AppConnections.ConnectionsTryingToOpen.Add(CS)
					Try
                    ' The branch is chosen by the text of CS.DConnection.Type. Any value not
                    ' listed, including an empty one, falls to Case Else and is opened as an ODBC
                    ' DSN.
                    Select Case CS.DConnection.Type
                        Case "Datasent"
                            ' Creates a UTF-8 WebClient and reports success at once. No request is
                            ' sent, so success for this type only means the client object exists.
                            ' This branch sets neither m_SelectedConnection nor calls
                            ' InitializeCommandsConnection.
                            CS.DConnection.Connection = New WebClient
                            CType(CS.DConnection.Connection, WebClient).Encoding = System.Text.Encoding.UTF8
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & CS.DConnection.Type & ".", False, "OpenConnection", "Success", 1, CS, Nothing)
                            GlobalVars.Usage.LoginSuccess += 1
                            CS.ConnectionError = ""
                            GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                            Return True


                        Case "SQL Client"
                            'SQL Server
                            Dim localEx As Exception = Nothing
                            ' The connection object is created before the Try, so only errors from
                            ' building the string and opening the connection are caught and logged
                            ' by this branch.
                            CS.DConnection.Connection = New Microsoft.Data.SqlClient.SqlConnection
                            Try
                                ' Trusted connections use Windows integrated security and carry no
                                ' user name or password. Otherwise the builder supplies the
                                ' credentials with PersistSecurityInfo off, a 4096-byte packet
                                ' size and the same 30-second connect timeout as the trusted
                                ' string.
                                If CS.DConnection.Trusted Then
                                    GlobalVars.DBconnection = "Data Source=" & CS.DConnection.Server & ";Initial Catalog=" & CS.DConnection.Database & ";Integrated Security=SSPI;Connect Timeout=30"
                                Else
                                    GlobalVars.DBconnection = (New Microsoft.Data.SqlClient.SqlConnectionStringBuilder With {.PersistSecurityInfo = False, .UserID = CS.DConnection.UserName, .Password = CS.DConnection.Password, .InitialCatalog = CS.DConnection.Database, .DataSource = CS.DConnection.Server, .PacketSize = 4096, .ConnectTimeout = 30}).ConnectionString
                                End If

                                ' The extra settings are appended with a leading semicolon, which
                                ' works because neither form of the string ends with one. For
                                ' example, a trusted, encrypted connection to server S and
                                ' database D becomes "Data Source=S;Initial Catalog=D;Integrated
                                ' Security=SSPI;Connect Timeout=30;Encrypt=Yes".
                                If CS.DConnection.Encrypted Then GlobalVars.DBconnection &= ";Encrypt=Yes"
                                If CS.DConnection.TrustServerCertificate Then GlobalVars.DBconnection &= ";TrustServerCertificate=Yes"
                                ' The same string is stored on the schema and handed to the
                                ' connection object. GlobalVars.DBconnection is shared, so it
                                ' keeps whatever string the latest open built, including one built
                                ' for a profile opened afterwards.
                                CS.DConnection.ConnectionString = GlobalVars.DBconnection
                                CS.DConnection.Connection.ConnectionString = GlobalVars.DBconnection
                                CS.DConnection.Connection.Open()

                                ' m_SelectedConnection is set only after Open succeeds, and
                                ' InitializeCommandsConnection runs after that. The same order
                                ' recurs in the other database branches.
                                m_SelectedConnection = CS.ConnectionName
                                CS.InitializeCommandsConnection()
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & CS.DConnection.Type & ".", False, "OpenConnection", "Success", 1, CS, Nothing)
                                GlobalVars.Usage.LoginSuccess += 1
                                CS.ConnectionError = ""
                                GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                                Return True
                            Catch ex As Exception
                                ' On failure the exception message becomes CS.ConnectionError.
                                ' That stops the Finally block from opening profiles for this
                                ' schema, and control leaves the Select with no Return, so the For
                                ' Each moves on.
                                localEx = ex
                                GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                                CS.ConnectionError = localEx.Message
                                GlobalVars.Usage.LoginFailure += 1
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening connection - SQL Client." & localEx.Message, False, "OpenConnection", "Error", 2, CS, Nothing)
                            End Try

                        Case "Oracle"
                            'Oracle
                            Dim localEx As Exception = Nothing
                            ' The Oracle builder uses CS.DConnection.Server as the data source and
                            ' never reads CS.DConnection.Database. Its timeout is 30 seconds, as
                            ' in the SQL Server branch.
                            CS.DConnection.Connection = New OracleConnection()
                            Try
                                Dim ocb As New Oracle.ManagedDataAccess.Client.OracleConnectionStringBuilder()
                                ocb.ConnectionTimeout = 30
                                ocb.UserID = CS.DConnection.UserName
                                ocb.Password = CS.DConnection.Password
                                ocb.DataSource = CS.DConnection.Server


                                GlobalVars.DBconnection = ocb.ConnectionString
                                CS.DConnection.ConnectionString = GlobalVars.DBconnection
                                CS.DConnection.Connection.ConnectionString = GlobalVars.DBconnection
                                CS.DConnection.Connection.Open()
                                m_SelectedConnection = CS.ConnectionName
                                CS.InitializeCommandsConnection()
                                ' SetNLSFormat runs after the commands are bound and before
                                ' success is logged. An exception from it is therefore caught
                                ' below and counted as an Oracle login failure even though Open
                                ' has already returned.
                                CS.SetNLSFormat()
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & CS.DConnection.Type & ".", False, "OpenConnection", "Success", 1, CS, Nothing)
                                GlobalVars.Usage.LoginSuccess += 1
                                CS.ConnectionError = ""
                                GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                                Return True
                            Catch ex As Exception
                                localEx = ex
                                GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                                CS.ConnectionError = localEx.Message
                                GlobalVars.Usage.LoginFailure += 1
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening connection - Oracle." & localEx.Message, False, "OpenConnection", "Error", 2, CS, Nothing)
                            End Try

                        Case "MySQL"
                            'MySQL
                            Dim localEx As Exception = Nothing
                            CS.DConnection.Connection = New MySqlConnection()
                            ' An empty port is replaced with 3306 and written back to the schema,
                            ' so later opens see 3306. This assignment sits outside the Try.
                            If CS.DConnection.Port = "" Then CS.DConnection.Port = "3306"
                            Try
                                ' CUInt turns the port text into a number. Text that is not
                                ' numeric, or is out of range, throws inside the Try and is logged
                                ' as a MySQL open failure.
                                GlobalVars.DBconnection = (New MySqlConnectionStringBuilder With {.UserID = CS.DConnection.UserName, .Password = CS.DConnection.Password, .Database = CS.DConnection.Database, .Server = CS.DConnection.Server, .Port = CUInt(CS.DConnection.Port)}).ConnectionString
                                CS.DConnection.ConnectionString = GlobalVars.DBconnection
                                CS.DConnection.Connection.ConnectionString = GlobalVars.DBconnection
                                ' With UseDataServiceConnector set, the MySqlConnection is
                                ' configured but not opened here. The open is handed to
                                ' GlobalVars.DataServiceConnectionOpen, and only a result whose
                                ' Message equals "Success", in any letter case, counts as opened.
                                ' Any other Message becomes the connection error.
                                If CS.DConnection.UseDataServiceConnector Then
                                    Dim result = GlobalVars.DataServiceConnectionOpen(CS)
                                    If result.Message = "Success" Then
                                        m_SelectedConnection = CS.ConnectionName
                                        CS.InitializeCommandsConnection()
                                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & CS.DConnection.Type & ".", False, "OpenConnection", "Success", 1, CS, Nothing)
                                        GlobalVars.Usage.LoginSuccess += 1
                                        CS.ConnectionError = ""
                                        GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                                        Return True
                                    Else
                                        GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                                        CS.ConnectionError = result.Message
                                        GlobalVars.Usage.LoginFailure += 1
                                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening connection - Cache." & result.Message, False, "OpenConnection", "Error", 2, CS, Nothing)
                                    End If
                                Else
                                    ' Without the data-service option, the MySqlConnection opens
                                    ' directly with the string built above.
                                    CS.DConnection.Connection.Open()
                                    m_SelectedConnection = CS.ConnectionName
                                    CS.InitializeCommandsConnection()
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & CS.DConnection.Type & ".", False, "OpenConnection", "Success", 1, CS, Nothing)
                                    GlobalVars.Usage.LoginSuccess += 1
                                    CS.ConnectionError = ""
                                    GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                                    Return True
                                End If
                            Catch ex As Exception
                                localEx = ex
                                GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                                CS.ConnectionError = localEx.Message
                                GlobalVars.Usage.LoginFailure += 1
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening connection - MySQL." & localEx.Message, False, "OpenConnection", "Error", 2, CS, Nothing)
                            End Try
                        Case "InterSystems Caché"
                            CS.DConnection.Connection = New InterSystems.Data.CacheClient.CacheConnection()
                            Dim conn As InterSystems.Data.CacheClient.CacheConnection = New InterSystems.Data.CacheClient.CacheConnection()

                            Dim localEx As Exception = Nothing
                            Try
                                ' A Server written as host:port is split and both parts are
                                ' written back to the schema. For "dbhost:1973", Server becomes
                                ' "dbhost" and Port becomes "1973", so a later open finds no colon
                                ' and keeps that port. With no colon, an empty port defaults to
                                ' 1972. Empty parts are dropped, so "dbhost:" yields one part,
                                ' values(1) throws and the failure path below runs. Parts after a
                                ' second colon are ignored.
                                If InStr(CS.DConnection.Server, ":") Then
                                    Dim values As String() = CS.DConnection.Server.Split(New String() {":"}, StringSplitOptions.RemoveEmptyEntries)
                                    CS.DConnection.Server = values(0)
                                    CS.DConnection.Port = values(1)
                                ElseIf CS.DConnection.Port = "" Then
                                    CS.DConnection.Port = "1972"
                                End If


                                ' The string is joined by plain concatenation as Server, Port,
                                ' Namespace, SSL, Password and User ID pairs, with the schema's
                                ' Database used as the namespace.
                                GlobalVars.DBconnection = "Server=" & CS.DConnection.Server & "; Port=" & CS.DConnection.Port & ";" &
                                                          "Namespace=" & CS.DConnection.Database & "; " &
                                                          "SSL=" & CS.DConnection.TLSSSL & "; " &
                                                          "Password=" & CS.DConnection.Password & "; " &
                                                          "User ID=" & CS.DConnection.UserName & ";"
                                ' Both the schema's copy and the connection object's copy receive
                                ' the output of GlobalVars.EscapeConnectionString, while
                                ' GlobalVars.DBconnection keeps the unescaped concatenation.
                                CS.DConnection.ConnectionString = GlobalVars.EscapeConnectionString(GlobalVars.DBconnection, False)
                                CS.DConnection.Connection.ConnectionString = GlobalVars.EscapeConnectionString(GlobalVars.DBconnection, False)
                                CS.DConnection.Connection.Open()
                                m_SelectedConnection = CS.ConnectionName
                                CS.InitializeCommandsConnection()
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & CS.DConnection.Type & ".", False, "OpenConnection", "Success", 1, CS, Nothing)
                                GlobalVars.Usage.LoginSuccess += 1
                                CS.ConnectionError = ""
                                GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                                Return True
                            Catch ex As Exception
                                localEx = ex
                                GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                                CS.ConnectionError = localEx.Message
                                GlobalVars.Usage.LoginFailure += 1
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening connection - Cache." & localEx.Message, False, "OpenConnection", "Error", 2, CS, Nothing)
                            End Try

                        Case "QuaneVo"
                            'QuaneVo
                            Dim localEx As Exception = Nothing
                            Try
                                ' The first call passes True. If it answers "MFA", the call is
                                ' repeated once with False, and that second answer is used. Only
                                ' "Success" counts as opened; any other text is stored as the
                                ' connection error and logged.
                                Dim result = WRServices.WROpenConnection(CS, True)
                                If result = "MFA" Then result = WRServices.WROpenConnection(CS, False)

                                If result = "Success" Then
                                    m_SelectedConnection = CS.ConnectionName
                                    ' After a successful open, the platform type is fetched from
                                    ' WRServices and stored on the schema before
                                    ' InitializeCommandsConnection runs. This branch never assigns
                                    ' CS.DConnection.Connection.
                                    CS.DConnection.SelectedProduct = WRServices.WRGetSelectPlatformType(CS)
                                    CS.InitializeCommandsConnection()
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & CS.DConnection.Type & ".", False, "OpenConnection", "Success", 1, CS, Nothing)
                                    GlobalVars.Usage.LoginSuccess += 1
                                    CS.ConnectionError = ""
                                    GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                                    Return True
                                Else
                                    GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                                    CS.ConnectionError = result
                                    GlobalVars.Usage.LoginFailure += 1
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening connection - QuaneVo." & result, False, "OpenConnection", "Error", 2, CS, Nothing)
                                End If
                            Catch ex As Exception
                                localEx = ex
                                GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                                CS.ConnectionError = localEx.Message
                                GlobalVars.Usage.LoginFailure += 1
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening connection - QuaneVo." & localEx.Message, False, "OpenConnection", "Error", 2, CS, Nothing)
                            End Try

                        Case "InterSystems IRIS"
                            'Intersystems IRIS
                            CS.DConnection.Connection = New InterSystems.Data.IRISClient.IRISConnection()
                            Dim localEx As Exception = Nothing
                            Try
                                ' Uses the same host:port split and 1972 default as the Caché
                                ' branch, and stores the escaped string the same way.
                                If InStr(CS.DConnection.Server, ":") Then
                                    Dim values As String() = CS.DConnection.Server.Split(New String() {":"}, StringSplitOptions.RemoveEmptyEntries)
                                    CS.DConnection.Server = values(0)
                                    CS.DConnection.Port = values(1)
                                ElseIf CS.DConnection.Port = "" Then
                                    CS.DConnection.Port = "1972"
                                End If

                                GlobalVars.DBconnection = "Server=" & CS.DConnection.Server & "; Port=" & CS.DConnection.Port & ";" &
                                                          "Namespace=" & CS.DConnection.Database & "; " &
                                                          "SSL=" & CS.DConnection.TLSSSL & "; " &
                                                          "Password=" & CS.DConnection.Password & "; " &
                                                          "User ID=" & CS.DConnection.UserName & ";"

                                CS.DConnection.ConnectionString = GlobalVars.EscapeConnectionString(GlobalVars.DBconnection, False)
                                CS.DConnection.Connection.ConnectionString = GlobalVars.EscapeConnectionString(GlobalVars.DBconnection, False)
                                ' As in the MySQL branch, a set UseDataServiceConnector hands the
                                ' open to GlobalVars.DataServiceConnectionOpen. The IRISConnection
                                ' then carries its connection string but is not opened here.
                                If CS.DConnection.UseDataServiceConnector Then
                                    Dim result = GlobalVars.DataServiceConnectionOpen(CS)
                                    If result.Message = "Success" Then
                                        m_SelectedConnection = CS.ConnectionName
                                        CS.InitializeCommandsConnection()
                                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & CS.DConnection.Type & ".", False, "OpenConnection", "Success", 1, CS, Nothing)
                                        GlobalVars.Usage.LoginSuccess += 1
                                        CS.ConnectionError = ""
                                        GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                                        Return True
                                    Else
                                        GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                                        CS.ConnectionError = result.Message
                                        GlobalVars.Usage.LoginFailure += 1
                                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening connection - Cache." & result.Message, False, "OpenConnection", "Error", 2, CS, Nothing)
                                    End If
                                Else
                                    CS.DConnection.Connection.Open()
                                    m_SelectedConnection = CS.ConnectionName
                                    CS.InitializeCommandsConnection()
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & CS.DConnection.Type & ".", False, "OpenConnection", "Success", 1, CS, Nothing)
                                    GlobalVars.Usage.LoginSuccess += 1
                                    CS.ConnectionError = ""
                                    GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                                    Return True
                                End If


                            Catch ex As Exception
                                localEx = ex
                                GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                                CS.ConnectionError = localEx.Message
                                GlobalVars.Usage.LoginFailure += 1
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening connection - Cache." & localEx.Message, False, "OpenConnection", "Error", 2, CS, Nothing)
                            End Try
                        Case "InterSystems IRIS for Health"
                            'Intersystems IRIS
                            CS.DConnection.Connection = New InterSystems.Data.IRISClient.IRISConnection()
                            Dim conn As InterSystems.Data.IRISClient.IRISConnection = New InterSystems.Data.IRISClient.IRISConnection()

                            Dim localEx As Exception = Nothing
                            Try
                                ' Uses the same parsing and connection string as the plain IRIS
                                ' branch. This type has no data-service option and always opens
                                ' the IRISConnection directly.
                                If InStr(CS.DConnection.Server, ":") Then
                                    Dim values As String() = CS.DConnection.Server.Split(New String() {":"}, StringSplitOptions.RemoveEmptyEntries)
                                    CS.DConnection.Server = values(0)
                                    CS.DConnection.Port = values(1)
                                ElseIf CS.DConnection.Port = "" Then
                                    CS.DConnection.Port = "1972"
                                End If


                                GlobalVars.DBconnection = "Server=" & CS.DConnection.Server & "; Port=" & CS.DConnection.Port & ";" &
                                                          "Namespace=" & CS.DConnection.Database & "; " &
                                                          "SSL=" & CS.DConnection.TLSSSL & "; " &
                                                          "Password=" & CS.DConnection.Password & "; " &
                                                          "User ID=" & CS.DConnection.UserName & ";"
                                CS.DConnection.ConnectionString = GlobalVars.EscapeConnectionString(GlobalVars.DBconnection, False)
                                CS.DConnection.Connection.ConnectionString = GlobalVars.EscapeConnectionString(GlobalVars.DBconnection, False)
                                CS.DConnection.Connection.Open()
                                m_SelectedConnection = CS.ConnectionName
                                CS.InitializeCommandsConnection()
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & CS.DConnection.Type & ".", False, "OpenConnection", "Success", 1, CS, Nothing)
                                GlobalVars.Usage.LoginSuccess += 1
                                CS.ConnectionError = ""
                                GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                                Return True
                            Catch ex As Exception
                                localEx = ex
                                GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                                CS.ConnectionError = localEx.Message
                                GlobalVars.Usage.LoginFailure += 1
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening connection - Cache." & localEx.Message, False, "OpenConnection", "Error", 2, CS, Nothing)
                            End Try
                        Case "OLEDB"
                            'OLEDB Connection
                            CS.DConnection.Connection = New OleDbConnection()
                            Dim localEx As Exception = Nothing
                            Try
                                Dim con As String = ""
                                CS.DConnection.ConnectionString = con
                                CS.DConnection.Connection.ConnectionString = con
                                CS.DConnection.Connection.Open()

                                m_SelectedConnection = CS.ConnectionName
                                CS.InitializeCommandsConnection()
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & CS.DConnection.Type & ".", False, "OpenConnection", "Success", 1, CS, Nothing)
                                GlobalVars.Usage.LoginSuccess += 1
                                CS.ConnectionError = ""
                                GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                                Return True
                            Catch ex As Exception
                                localEx = ex
                                GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                                CS.ConnectionError = localEx.Message
                                GlobalVars.Usage.LoginFailure += 1
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening connection - OLEDB." & localEx.Message, False, "OpenConnection", "Error", 2, CS, Nothing)
                            End Try
                        Case "MS Access"
                            'MS Access Connection
                            CS.DConnection.Connection = New OleDbConnection()
                            Dim localEx As Exception = Nothing
                            Try
                                Dim con As String = ""
                                ' The provider is chosen by file extension, compared in upper
                                ' case. "Sales.accdb" gets the ACE 12.0 provider, while
                                ' "Sales.mdb" or any other ending gets Jet 4.0. The path held in
                                ' Database becomes the data source.
                                If CS.DConnection.Database.ToString.ToUpper.EndsWith(".ACCDB") Then
                                    con = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & CS.DConnection.Database & ";"
                                Else
                                    con = "Provider=Microsoft.JET.OLEDB.4.0;Data Source=" & CS.DConnection.Database & ";"
                                End If
                                CS.DConnection.ConnectionString = con
                                CS.DConnection.Connection.ConnectionString = con
                                CS.DConnection.Connection.Open()
                                m_SelectedConnection = CS.ConnectionName
                                CS.InitializeCommandsConnection()
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & CS.DConnection.Type & ".", False, "OpenConnection", "Success", 1, CS, Nothing)
                                GlobalVars.Usage.LoginSuccess += 1
                                CS.ConnectionError = ""
                                GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                                Return True
                            Catch ex As Exception
                                localEx = ex
                                GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                                CS.ConnectionError = localEx.Message
                                GlobalVars.Usage.LoginFailure += 1
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening connection - OLEDB." & localEx.Message, False, "OpenConnection", "Error", 2, CS, Nothing)
                            End Try
                        ' This type only clears its in-progress entry and has no Return. It falls
                        ' through to the Finally, which still opens profiles if CS.ConnectionError
                        ' is empty from an earlier attempt. The loop then continues, and the
                        ' method returns False unless another entry with this name opens.
                        Case "Microsoft OLE DB for ODBC"
                            'ODBC is not like the others, as ODBC requires a DSN for the connection
                            GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                        Case "RevQ SaaS"
                            ' The RevQCon object is created outside the Try, so only the URL
                            ' change and the credential test are covered by the Catch below.
                            CS.DConnection.Connection = New RevQCon
                            Try

                                ' The service address comes from CS.DConnection.Server, and the
                                ' credential test sends the user name, the password and the DSN
                                ' field. Success needs Responder.ResponseStatus.Success; for any
                                ' other status, its Message becomes the connection error. Unlike
                                ' the database branches, this one does not call
                                ' InitializeCommandsConnection.
                                CS.DConnection.Connection.ChangeUrl(CS.DConnection.Server)
                                Dim status = CType(CS.DConnection.Connection, RevQCon).TestCredentials(CS.DConnection.UserName, CS.DConnection.Password, CS.DConnection.DSN)

                                If status.Status = Responder.ResponseStatus.Success Then
                                    m_SelectedConnection = CS.ConnectionName
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & CS.DConnection.Type & ".", False, "OpenConnection", "Success", 1, CS, Nothing)
                                    GlobalVars.Usage.LoginSuccess += 1
                                    CS.ConnectionError = ""
                                    GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                                    Return True
                                Else
                                    GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                                    CS.ConnectionError = status.Message
                                    GlobalVars.Usage.LoginFailure += 1
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening connection - RevQ Web Service." & status.Message, False, "OpenConnection", "Error", 2, CS, Nothing)
                                End If
                            Catch ex As Exception
                                GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                                CS.ConnectionError = ex.Message
                                GlobalVars.Usage.LoginFailure += 1
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening connection - RevQ Web Service." & ex.Message, False, "OpenConnection", "Error", 2, CS, Nothing)
                            End Try
                        Case "InterProse ACE"
                            'InterProse ACE WebClient
                            CS.DConnection.Connection = New WebClient
                            CType(CS.DConnection.Connection, WebClient).Encoding = System.Text.Encoding.UTF8
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & CS.DConnection.Type & ".", False, "OpenConnection", "Success", 1, CS, Nothing)
                            GlobalVars.Usage.LoginSuccess += 1
                            CS.ConnectionError = ""
                            GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                            Return True
                        Case "InterSystems DeepSee"
                            'DeepSee API WebClient
                            CS.DConnection.Connection = New TimeoutWebClient With {.Encoding = System.Text.Encoding.UTF8}
                            ' The Authorization header value is "Basic " followed by the Base64 of
                            ' the ASCII bytes of UserName:Password. Encoding.ASCII turns any
                            ' character outside ASCII into a question mark before encoding. No
                            ' request is made here, so wrong credentials only show up on the
                            ' client's first call.
                            CType(CS.DConnection.Connection, WebClient).Headers.Add(HttpRequestHeader.Authorization, "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(CS.DConnection.UserName & ":" & CS.DConnection.Password)))
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & CS.DConnection.Type & ".", False, "OpenConnection", "Success", 1, CS, Nothing)
                            GlobalVars.Usage.LoginSuccess += 1
                            CS.ConnectionError = ""
                            GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                            ' DeepSeeEngaged is set to True only by this branch and the IRIS BI
                            ' branch below, in both cases after success has been logged.
                            GlobalVars.AppConnections.DeepSeeEngaged = True
                            Return True
                        Case "InterSystems IRIS BI"
                            'DeepSee API WebClient
                            CS.DConnection.Connection = New TimeoutWebClient With {.Encoding = System.Text.Encoding.UTF8}
                            ' Matches the DeepSee branch exactly, including the Basic header built
                            ' from the same fields and the DeepSeeEngaged flag.
                            CType(CS.DConnection.Connection, WebClient).Headers.Add(HttpRequestHeader.Authorization, "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(CS.DConnection.UserName & ":" & CS.DConnection.Password)))
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & CS.DConnection.Type & ".", False, "OpenConnection", "Success", 1, CS, Nothing)
                            GlobalVars.Usage.LoginSuccess += 1
                            CS.ConnectionError = ""
                            GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                            GlobalVars.AppConnections.DeepSeeEngaged = True
                            Return True
                        Case "Rocket U2"
                            'Rocket U2 Connection
                            CS.DConnection.Connection = New U2Connection
                            Dim localEx As Exception = Nothing
                            Try
                                ' The builder fixes the server type to UNIVERSE and turns pooling
                                ' off, so each Open gets a fresh physical connection rather than
                                ' one from a pool. Its ToString output becomes the connection
                                ' string.
                                Dim dbConnection As New U2ConnectionStringBuilder
                                dbConnection.UserID = CS.DConnection.UserName
                                dbConnection.Password = CS.DConnection.Password
                                dbConnection.Server = CS.DConnection.Server
                                dbConnection.Database = CS.DConnection.Database
                                dbConnection.ServerType = "UNIVERSE"
                                dbConnection.Pooling = False
                                GlobalVars.DBconnection = dbConnection.ToString
                                CS.DConnection.ConnectionString = GlobalVars.DBconnection
                                CS.DConnection.Connection.ConnectionString = GlobalVars.DBconnection
                                CS.DConnection.Connection.Open()
                                m_SelectedConnection = CS.ConnectionName
                                CS.InitializeCommandsConnection()
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & CS.DConnection.Type & ".", False, "OpenConnection", "Success", 1, CS, Nothing)
                                GlobalVars.Usage.LoginSuccess += 1
                                CS.ConnectionError = ""
                                GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                                Return True

                            Catch ex As Exception
                                localEx = ex
                                GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                                CS.ConnectionError = localEx.Message
                                GlobalVars.Usage.LoginFailure += 1
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening connection - Rocket U2." & localEx.Message, False, "OpenConnection", "Error", 2, CS, Nothing)
                            End Try
                        Case Else
                            CS.DConnection.Connection = New OdbcConnection()
                            Dim localEx As Exception = Nothing
                            Try
                                ' The ODBC string names a DSN plus UID and PWD. The server,
                                ' database and port fields are not used, so the data source must
                                ' already be defined in ODBC under that DSN.
                                GlobalVars.DBconnection = "DSN=" & CS.DConnection.DSN & "; UID=" & CS.DConnection.UserName & ";PWD=" & CS.DConnection.Password & ";"
                                CS.DConnection.ConnectionString = GlobalVars.DBconnection
                                CS.DConnection.Connection.ConnectionString = GlobalVars.DBconnection
                                CS.DConnection.Connection.Open()
                                m_SelectedConnection = CS.ConnectionName
                                CS.InitializeCommandsConnection()
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & CS.DConnection.Type & ".", False, "OpenConnection", "Success", 1, CS, Nothing)
                                GlobalVars.Usage.LoginSuccess += 1
                                CS.ConnectionError = ""
                                GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                                Return True
                            Catch ex As Exception
                                localEx = ex
                                GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(CS)
                                CS.ConnectionError = localEx.Message
                                GlobalVars.Usage.LoginFailure += 1
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening connection - ODBC." & localEx.Message, False, "OpenConnection", "Error", 2, CS, Nothing)
                            End Try

                    End Select
					Finally
					' Once the schema has opened, each linked profile is opened through a recursive
					' call by name, so each one gets its own wait of up to 60 seconds. An exception
					' escaping one call is logged with code 3987 and the loop moves on to the next
					' profile. The Boolean each call returns is not checked.
					If CS.ConnectionError = "" Then
						' The Finally runs on every path that entered the inner Try, including
						' after a Return True, so the profiles are opened before the caller
						' receives True. Each recursive call that succeeds sets
						' m_SelectedConnection to the profile's name. After this method returns,
						' that field holds the last name that opened, which may not be Name.
						For i As Integer = 0 To CS.DConnection.Profiles.Count - 1
							Try
								' Each entry of Profiles is used as a connection name. A name with
								' no matching schema in m_Connections makes the call loop through
								' without a match and return False without logging anything.
								OpenConnection(CS.DConnection.Profiles(i))
							Catch ex As Exception
								GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening additional connection. " & ex.Message, False, "OpenConnection", "Error", 3987, CS, Nothing)
							End Try
						Next
					End If
					End Try

				End If
			Next
		Finally

		End Try
	End Function

#End Region


End Class
