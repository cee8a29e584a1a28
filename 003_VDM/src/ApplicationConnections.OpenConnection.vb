' Opens a stored connection by name. It builds a provider-specific connection object and
' connection string from the ConnectionSchema's DConnection settings and opens it; for the
' web-backed types it prepares an HTTP client instead. Each call first waits for the shared in-use
' check to clear, then adds the schema to AppConnections.ConnectionsTryingToOpen for the attempt.
' Each branch records its outcome in ConnectionError, the Usage login counters and the log. After
' the attempt, a Finally block recursively opens the profile names listed on a connection that
' opened cleanly. Option Compare Text makes the = and Select Case string matches below
' case-insensitive, so "mysql" selects the MySQL branch and "success" counts as "Success".
Option Compare Text

Imports System.Net
Imports InterSystems.Data.CacheClient
Imports InterSystems.Data.IRISClient
Imports MySql.Data.MySqlClient
Imports Oracle.ManagedDataAccess.Client
Imports U2.Data.Client
Imports Connection = System.Data.Common.DbConnection
Imports RevQReportService

Partial Public Class ApplicationConnections

#Region " Subs and Functions "

	''' <summary>
	''' Returns True only from a branch that reports success. It returns False when the connection
	''' stays busy. When no schema has the given name, or every matching schema fails, the loop runs
	''' out and the function ends with the Boolean default, False.
	''' </summary>
	Public Function OpenConnection(Name As String) As Boolean
		' Schemas are scanned in order. If an attempt on a matching schema fails, the loop moves
		' on, so a second schema with the same name (compared case-insensitively) gets its own
		' attempt.
		For Each Connection As ConnectionSchema In m_Connections
			If Connection.ConnectionName = Name Then
				Dim inUseCount As Integer = 0
				Dim inUse = False
				' Polls the shared in-use check every two seconds. Each of the first 30 busy
				' checks logs an Info entry with code 90 and sleeps, so about 60 seconds pass. On
				' the 31st busy check inUseCount is 30 and the wait ends with inUse set.
				Do
					If GlobalVars.AppConnections.ConnectionInUse(Connection) Then
						If inUseCount = 30 Then
							inUse = True
							Exit Do
						Else
							' Code 90 marks each waiting pass. The final give-up is logged
							' separately with code 18421.
							GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Connection in use, waiting for the connection to be available(Open Connection).", False, "", "Info", 90, Connection, Nothing)
						End If
						inUseCount += 1
						Threading.Thread.Sleep(2000)
					Else
						Exit Do
					End If
				Loop
				' Gives up without touching ConnectionsTryingToOpen, ConnectionError or the login
				' counters. A busy connection is therefore not counted as a login failure.
				If inUse Then
					GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, Connection.ConnectionName & " is already in use. Did not attempt to open the connection.", False, "OpenConnection", "Info", 18421, Connection, Nothing)
					Return False
				End If
				' Marks the schema as mid-open for other code that reads this shared list. Each
				' success and failure branch below removes it again before returning or finishing.
				GlobalVars.AppConnections.ConnectionsTryingToOpen.Add(Connection)
				' The Finally below runs even after a Return True inside the Select. The return
				' value is fixed first, and only then are the extra profiles opened.
				Try
				' Type picks the provider. Any value not listed, in any letter case, falls to the
				' ODBC branch at the end.
				Select Case Connection.DConnection.Type
					' No server is contacted here. A UTF-8 WebClient is stored and counted as a
					' successful login straight away.
					Case "Datasent"
						Connection.DConnection.Connection = New WebClient()
						CType(Connection.DConnection.Connection, WebClient).Encoding = System.Text.Encoding.UTF8
						GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & Connection.DConnection.Type & ".", False, "OpenConnection", "Success", 1, Connection, Nothing)
						GlobalVars.Usage.LoginSuccess += 1
						Connection.ConnectionError = ""
						GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
						Return True
					' The connection string is also kept in the shared GlobalVars.DBconnection,
					' which every later attempt, including the recursive profile opens,
					' overwrites.
					Case "SQL Client"
						Connection.DConnection.Connection = New Microsoft.Data.SqlClient.SqlConnection()
						Try
							' Example: server db1, catalog Sales, Trusted and Encrypted set gives
							' "Data Source=db1;Initial Catalog=Sales;Integrated
							' Security=SSPI;Connect Timeout=30;Encrypt=Yes".
							If Connection.DConnection.Trusted Then
								GlobalVars.DBconnection = "Data Source=" & Connection.DConnection.Server & ";Initial Catalog=" & Connection.DConnection.Database & ";Integrated Security=SSPI;Connect Timeout=30"
							Else
								GlobalVars.DBconnection = (New Microsoft.Data.SqlClient.SqlConnectionStringBuilder With {.PersistSecurityInfo = False, .UserID = Connection.DConnection.UserName, .Password = Connection.DConnection.Password, .InitialCatalog = Connection.DConnection.Database, .DataSource = Connection.DConnection.Server, .PacketSize = 4096, .ConnectTimeout = 30}).ConnectionString
							End If
							' These options are appended as raw text after the builder has
							' produced its string, so they apply in both the trusted and the
							' credential forms.
							If Connection.DConnection.Encrypted Then
								GlobalVars.DBconnection &= ";Encrypt=Yes"
							End If
							If Connection.DConnection.TrustServerCertificate Then
								GlobalVars.DBconnection &= ";TrustServerCertificate=Yes"
							End If
							Connection.DConnection.ConnectionString = GlobalVars.DBconnection
							Connection.DConnection.Connection.ConnectionString = GlobalVars.DBconnection
							' If Open throws, the Catch below sets ConnectionError to the
							' exception message. The Finally then skips the profile opens because
							' the error is no longer empty.
							Connection.DConnection.Connection.Open()
							' m_SelectedConnection names the connection opened most recently. A
							' profile opened afterwards in the Finally replaces it with the
							' profile's name.
							m_SelectedConnection = Connection.ConnectionName 'used for the DBEngine
							' Runs only after Open succeeds, so the schema's commands are bound to
							' a live connection.
							Connection.InitializeCommandsConnection()
							GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & Connection.DConnection.Type & ".", False, "OpenConnection", "Success", 1, Connection, Nothing)
							GlobalVars.Usage.LoginSuccess += 1
							Connection.ConnectionError = ""
							GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
							Return True
						Catch ex As Exception
							GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
							Connection.ConnectionError = ex.Message
							GlobalVars.Usage.LoginFailure += 1
							GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening connection - SQL Client." & ex.Message, False, "OpenConnection", "Error", 2, Connection, Nothing)
						End Try
					Case "Oracle"
						Connection.DConnection.Connection = New OracleConnection()
						Try
							' Only UserName, Password and Server feed the Oracle string. Server is
							' used as the data source, and Database is not read in this branch.
							Dim connectionStringBuilder As New OracleConnectionStringBuilder
							connectionStringBuilder.ConnectionTimeout = 30
							connectionStringBuilder.UserID = Connection.DConnection.UserName
							connectionStringBuilder.Password = Connection.DConnection.Password
							connectionStringBuilder.DataSource = Connection.DConnection.Server
							GlobalVars.DBconnection = connectionStringBuilder.ConnectionString
							Connection.DConnection.ConnectionString = GlobalVars.DBconnection
							Connection.DConnection.Connection.ConnectionString = GlobalVars.DBconnection
							Connection.DConnection.Connection.Open()
							m_SelectedConnection = Connection.ConnectionName 'used for the DBEngine
							Connection.InitializeCommandsConnection()
							' SetNLSFormat runs after the connection is open and the commands are
							' initialised, still inside the Try, so a failure there also counts as
							' a failed login.
							Connection.SetNLSFormat()
							GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & Connection.DConnection.Type & ".", False, "OpenConnection", "Success", 1, Connection, Nothing)
							GlobalVars.Usage.LoginSuccess += 1
							Connection.ConnectionError = ""
							GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
							Return True
						Catch ex As Exception
							GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
							Connection.ConnectionError = ex.Message
							GlobalVars.Usage.LoginFailure += 1
							GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening connection - Oracle." & ex.Message, False, "OpenConnection", "Error", 2, Connection, Nothing)
						End Try
					Case "MySQL"
						Connection.DConnection.Connection = New MySqlConnection()
						' A blank port is written back as 3306 on the schema itself, so the
						' default stays on later calls.
						If Connection.DConnection.Port = "" Then Connection.DConnection.Port = "3306"
						Try
							' CUInt on a port that is not numeric throws inside this Try. That
							' ends in the Catch below as a failed open.
							GlobalVars.DBconnection = (New MySqlConnectionStringBuilder With {.UserID = Connection.DConnection.UserName, .Password = Connection.DConnection.Password, .Database = Connection.DConnection.Database, .Server = Connection.DConnection.Server, .Port = CUInt(Connection.DConnection.Port)}).ConnectionString
							Connection.DConnection.ConnectionString = GlobalVars.DBconnection
							Connection.DConnection.Connection.ConnectionString = GlobalVars.DBconnection
							' With the data service connector, the string is still built and
							' stored, but the local Open is never called. Success depends only on
							' DataServiceConnectionOpen returning the message "Success".
							If Connection.DConnection.UseDataServiceConnector Then
								Dim Answer As StandardQueryResult = GlobalVars.DataServiceConnectionOpen(Connection)
								' Any other message, including an empty one, is taken as the error
								' text and counted as a failure.
								If Answer.Message = "Success" Then
									m_SelectedConnection = Connection.ConnectionName 'used for the DBEngine
									Connection.InitializeCommandsConnection()
									GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & Connection.DConnection.Type & ".", False, "OpenConnection", "Success", 1, Connection, Nothing)
									GlobalVars.Usage.LoginSuccess += 1
									Connection.ConnectionError = ""
									GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
									Return True
								Else
									GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
									Connection.ConnectionError = Answer.Message
									GlobalVars.Usage.LoginFailure += 1
									GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening connection - Cache." & Answer.Message, False, "OpenConnection", "Error", 2, Connection, Nothing)
								End If
							Else
								' Direct path: the MySqlConnection is opened locally, then set up
								' the same way as the other database branches.
								Connection.DConnection.Connection.Open()
								m_SelectedConnection = Connection.ConnectionName 'used for the DBEngine
								Connection.InitializeCommandsConnection()
								GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & Connection.DConnection.Type & ".", False, "OpenConnection", "Success", 1, Connection, Nothing)
								GlobalVars.Usage.LoginSuccess += 1
								Connection.ConnectionError = ""
								GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
								Return True
							End If
						Catch ex As Exception
							GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
							Connection.ConnectionError = ex.Message
							GlobalVars.Usage.LoginFailure += 1
							GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening connection - MySQL." & ex.Message, False, "OpenConnection", "Error", 2, Connection, Nothing)
						End Try
					Case "InterSystems Caché"
						' The Caché and IRIS branches accept the server as "host:port".
						Connection.DConnection.Connection = New CacheConnection()
						Dim cacheConnInfo = New CacheConnection()
						Try
							' The split writes the results back to the schema. Example:
							' "dbhost:1973" becomes Server "dbhost" and Port "1973", so a later
							' call sees no colon and keeps 1973.
							If InStr(Connection.DConnection.Server, ":") Then
								' RemoveEmptyEntries drops blanks, so ":1973" leaves a single
								' part. sParts(1) then throws inside the Try and the attempt is
								' recorded as failed. Any part after the second is ignored.
								Dim sParts = Connection.DConnection.Server.Split(New String() {":"}, StringSplitOptions.RemoveEmptyEntries)
								Connection.DConnection.Server = sParts(0)
								Connection.DConnection.Port = sParts(1)
							Else
								' With no colon and a blank port, 1972 is written back to the
								' schema as the default.
								If Connection.DConnection.Port = "" Then Connection.DConnection.Port = "1972"
							End If
							' The raw string is built here and passed through
							' EscapeConnectionString before it is stored. The escaped form is set
							' both on the schema and on the live connection object.
							GlobalVars.DBconnection = "Server=" & Connection.DConnection.Server & "; Port=" & Connection.DConnection.Port & ";Namespace=" & Connection.DConnection.Database & "; SSL=" & Connection.DConnection.TLSSSL & "; Password=" & Connection.DConnection.Password & "; User ID=" & Connection.DConnection.UserName & ";"
							Connection.DConnection.ConnectionString = GlobalVars.EscapeConnectionString(GlobalVars.DBconnection, False)
							Connection.DConnection.Connection.ConnectionString = GlobalVars.EscapeConnectionString(GlobalVars.DBconnection, False)
							Connection.DConnection.Connection.Open()
							m_SelectedConnection = Connection.ConnectionName 'used for the DBEngine
							Connection.InitializeCommandsConnection()
							GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & Connection.DConnection.Type & ".", False, "OpenConnection", "Success", 1, Connection, Nothing)
							GlobalVars.Usage.LoginSuccess += 1
							Connection.ConnectionError = ""
							GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
							Return True
						Catch ex As Exception
							GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
							Connection.ConnectionError = ex.Message
							GlobalVars.Usage.LoginFailure += 1
							GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening connection - Cache." & ex.Message, False, "OpenConnection", "Error", 2, Connection, Nothing)
						End Try
					Case "QuaneVo"
						Try
							' The first call passes True. An "MFA" answer makes a second call with
							' False, and that second answer alone decides the outcome.
							Dim Answer As String = WRServices.WROpenConnection(Connection, True)
							If Answer = "MFA" Then
								Answer = WRServices.WROpenConnection(Connection, False)
							End If
							' This branch never assigns DConnection.Connection itself; the
							' WRServices calls handle the session from the schema.
							If Answer = "Success" Then
								m_SelectedConnection = Connection.ConnectionName 'used for the DBEngine
								' SelectedProduct is fetched before InitializeCommandsConnection,
								' so the command setup can see it.
								Connection.DConnection.SelectedProduct = WRServices.WRGetSelectPlatformType(Connection)
								Connection.InitializeCommandsConnection()
								GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & Connection.DConnection.Type & ".", False, "OpenConnection", "Success", 1, Connection, Nothing)
								GlobalVars.Usage.LoginSuccess += 1
								Connection.ConnectionError = ""
								GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
								Return True
							Else
								GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
								' A non-success answer string becomes ConnectionError as-is, so
								' the Finally will not open profiles.
								Connection.ConnectionError = Answer
								GlobalVars.Usage.LoginFailure += 1
								GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening connection - QuaneVo." & Answer, False, "OpenConnection", "Error", 2, Connection, Nothing)
							End If
						Catch ex As Exception
							GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
							Connection.ConnectionError = ex.Message
							GlobalVars.Usage.LoginFailure += 1
							GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening connection - QuaneVo." & ex.Message, False, "OpenConnection", "Error", 2, Connection, Nothing)
						End Try
					Case "InterSystems IRIS"
						' Same host:port handling as Caché, but with IRISConnection and an
						' optional data service connector path.
						Connection.DConnection.Connection = New IRISConnection()
						Try
							If InStr(Connection.DConnection.Server, ":") Then
								Dim sParts = Connection.DConnection.Server.Split(New String() {":"}, StringSplitOptions.RemoveEmptyEntries)
								Connection.DConnection.Server = sParts(0)
								Connection.DConnection.Port = sParts(1)
							Else
								If Connection.DConnection.Port = "" Then Connection.DConnection.Port = "1972"
							End If
							GlobalVars.DBconnection = "Server=" & Connection.DConnection.Server & "; Port=" & Connection.DConnection.Port & ";Namespace=" & Connection.DConnection.Database & "; SSL=" & Connection.DConnection.TLSSSL & "; Password=" & Connection.DConnection.Password & "; User ID=" & Connection.DConnection.UserName & ";"
							Connection.DConnection.ConnectionString = GlobalVars.EscapeConnectionString(GlobalVars.DBconnection, False)
							Connection.DConnection.Connection.ConnectionString = GlobalVars.EscapeConnectionString(GlobalVars.DBconnection, False)
							' As in MySQL, the connector path skips the local Open and trusts the
							' "Success" message from DataServiceConnectionOpen.
							If Connection.DConnection.UseDataServiceConnector Then
								Dim Answer As StandardQueryResult = GlobalVars.DataServiceConnectionOpen(Connection)
								If Answer.Message = "Success" Then
									m_SelectedConnection = Connection.ConnectionName 'used for the DBEngine
									Connection.InitializeCommandsConnection()
									GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & Connection.DConnection.Type & ".", False, "OpenConnection", "Success", 1, Connection, Nothing)
									GlobalVars.Usage.LoginSuccess += 1
									Connection.ConnectionError = ""
									GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
									Return True
								Else
									GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
									Connection.ConnectionError = Answer.Message
									GlobalVars.Usage.LoginFailure += 1
									GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening connection - Cache." & Answer.Message, False, "OpenConnection", "Error", 2, Connection, Nothing)
								End If
							Else
								Connection.DConnection.Connection.Open()
								m_SelectedConnection = Connection.ConnectionName 'used for the DBEngine
								Connection.InitializeCommandsConnection()
								GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & Connection.DConnection.Type & ".", False, "OpenConnection", "Success", 1, Connection, Nothing)
								GlobalVars.Usage.LoginSuccess += 1
								Connection.ConnectionError = ""
								GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
								Return True
							End If
						Catch ex As Exception
							GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
							Connection.ConnectionError = ex.Message
							GlobalVars.Usage.LoginFailure += 1
							GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening connection - Cache." & ex.Message, False, "OpenConnection", "Error", 2, Connection, Nothing)
						End Try
					Case "InterSystems IRIS for Health"
						' Same as the plain Caché branch but with IRISConnection. There is no data
						' service connector option here.
						Connection.DConnection.Connection = New IRISConnection()
						Dim cacheConnInfo = New IRISConnection()
						Try
							If InStr(Connection.DConnection.Server, ":") Then
								Dim sParts = Connection.DConnection.Server.Split(New String() {":"}, StringSplitOptions.RemoveEmptyEntries)
								Connection.DConnection.Server = sParts(0)
								Connection.DConnection.Port = sParts(1)
							Else
								If Connection.DConnection.Port = "" Then Connection.DConnection.Port = "1972"
							End If
							GlobalVars.DBconnection = "Server=" & Connection.DConnection.Server & "; Port=" & Connection.DConnection.Port & ";Namespace=" & Connection.DConnection.Database & "; SSL=" & Connection.DConnection.TLSSSL & "; Password=" & Connection.DConnection.Password & "; User ID=" & Connection.DConnection.UserName & ";"
							Connection.DConnection.ConnectionString = GlobalVars.EscapeConnectionString(GlobalVars.DBconnection, False)
							Connection.DConnection.Connection.ConnectionString = GlobalVars.EscapeConnectionString(GlobalVars.DBconnection, False)
							Connection.DConnection.Connection.Open()
							m_SelectedConnection = Connection.ConnectionName 'used for the DBEngine
							Connection.InitializeCommandsConnection()
							GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & Connection.DConnection.Type & ".", False, "OpenConnection", "Success", 1, Connection, Nothing)
							GlobalVars.Usage.LoginSuccess += 1
							Connection.ConnectionError = ""
							GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
							Return True
						Catch ex As Exception
							GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
							Connection.ConnectionError = ex.Message
							GlobalVars.Usage.LoginFailure += 1
							GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening connection - Cache." & ex.Message, False, "OpenConnection", "Error", 2, Connection, Nothing)
						End Try
					Case "OLEDB"
						' Builds an OleDbConnection with the string set below. Whether Open
						' succeeds depends entirely on the provider.
						Connection.DConnection.Connection = New System.Data.OleDb.OleDbConnection()
						Try
							Dim ConStr As String = ""
							Connection.DConnection.ConnectionString = ConStr
							Connection.DConnection.Connection.ConnectionString = ConStr
							Connection.DConnection.Connection.Open()
							m_SelectedConnection = Connection.ConnectionName 'used for the DBEngine
							Connection.InitializeCommandsConnection()
							GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & Connection.DConnection.Type & ".", False, "OpenConnection", "Success", 1, Connection, Nothing)
							GlobalVars.Usage.LoginSuccess += 1
							Connection.ConnectionError = ""
							GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
							Return True
						Catch ex As Exception
							GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
							Connection.ConnectionError = ex.Message
							GlobalVars.Usage.LoginFailure += 1
							GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening connection - OLEDB." & ex.Message, False, "OpenConnection", "Error", 2, Connection, Nothing)
						End Try
					Case "MS Access"
						Connection.DConnection.Connection = New System.Data.OleDb.OleDbConnection()
						Try
							Dim ConStr As String = ""
							' The extension test is done on an upper-cased copy, so "x.accdb" and
							' "X.ACCDB" both pick the ACE provider. Any other file name uses JET.
							If Connection.DConnection.Database.ToString.ToUpper.EndsWith(".ACCDB") Then
								ConStr = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & Connection.DConnection.Database & ";"
							Else
								ConStr = "Provider=Microsoft.JET.OLEDB.4.0;Data Source=" & Connection.DConnection.Database & ";"
							End If
							Connection.DConnection.ConnectionString = ConStr
							Connection.DConnection.Connection.ConnectionString = ConStr
							Connection.DConnection.Connection.Open()
							m_SelectedConnection = Connection.ConnectionName 'used for the DBEngine
							Connection.InitializeCommandsConnection()
							GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & Connection.DConnection.Type & ".", False, "OpenConnection", "Success", 1, Connection, Nothing)
							GlobalVars.Usage.LoginSuccess += 1
							Connection.ConnectionError = ""
							GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
							Return True
						Catch ex As Exception
							GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
							Connection.ConnectionError = ex.Message
							GlobalVars.Usage.LoginFailure += 1
							GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening connection - OLEDB." & ex.Message, False, "OpenConnection", "Error", 2, Connection, Nothing)
						End Try
					Case "Microsoft OLE DB for ODBC"
						' Nothing is built or opened for this type. The schema is only taken off
						' the mid-open list, and the function goes on to the next schema and
						' finally returns False.
						GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
					Case "RevQ SaaS"
						Connection.DConnection.Connection = New RevQReportService.RevQCon
						Try
							' ChangeUrl and TestCredentials validate the stored server URL, user
							' name, password and DSN against the service. A Status of 0 is treated
							' as success.
							Connection.DConnection.Connection.ChangeUrl(Connection.DConnection.Server)
							Dim Answer = CType(Connection.DConnection.Connection, RevQCon).TestCredentials(Connection.DConnection.UserName, Connection.DConnection.Password, Connection.DConnection.DSN)
							If Answer.Status = 0 Then
								' Unlike the database branches, InitializeCommandsConnection is
								' not called here.
								m_SelectedConnection = Connection.ConnectionName 'used for the DBEngine
								GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & Connection.DConnection.Type & ".", False, "OpenConnection", "Success", 1, Connection, Nothing)
								GlobalVars.Usage.LoginSuccess += 1
								Connection.ConnectionError = ""
								GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
								Return True
							Else
								GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
								Connection.ConnectionError = Answer.Message
								GlobalVars.Usage.LoginFailure += 1
								' A non-zero Status puts the service's message into
								' ConnectionError and counts a failed login.
								GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening connection - RevQ Web Service." & Answer.Message, False, "OpenConnection", "Error", 2, Connection, Nothing)
							End If
						Catch ex As Exception
							GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
							Connection.ConnectionError = ex.Message
							GlobalVars.Usage.LoginFailure += 1
							GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening connection - RevQ Web Service." & ex.Message, False, "OpenConnection", "Error", 2, Connection, Nothing)
						End Try
					Case "InterProse ACE"
						' Like Datasent, this stores a UTF-8 WebClient and reports success without
						' contacting any server.
						Connection.DConnection.Connection = New WebClient()
						CType(Connection.DConnection.Connection, WebClient).Encoding = System.Text.Encoding.UTF8
						GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & Connection.DConnection.Type & ".", False, "OpenConnection", "Success", 1, Connection, Nothing)
						GlobalVars.Usage.LoginSuccess += 1
						Connection.ConnectionError = ""
						GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
						Return True
					Case "InterSystems DeepSee"
						' TimeoutWebClient carries HTTP Basic credentials on every request: the
						' header is "Basic " plus the Base64 of ASCII "user:password". Example:
						' user "a" and password "b" give "a:b", which encodes to "YTpi".
						Connection.DConnection.Connection = New TimeoutWebClient() With {.Encoding = System.Text.Encoding.UTF8}
						CType(Connection.DConnection.Connection, WebClient).Headers.Add(HttpRequestHeader.Authorization, "Basic " + Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(Connection.DConnection.UserName + ":" + Connection.DConnection.Password)))
						GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & Connection.DConnection.Type & ".", False, "OpenConnection", "Success", 1, Connection, Nothing)
						GlobalVars.Usage.LoginSuccess += 1
						Connection.ConnectionError = ""
						GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
						' DeepSeeEngaged is set on the shared AppConnections after the connection
						' is registered as open.
						GlobalVars.AppConnections.DeepSeeEngaged = True
						Return True
					Case "InterSystems IRIS BI"
						' IRIS BI is prepared exactly like DeepSee, with the same Basic header and
						' the same DeepSeeEngaged flag.
						Connection.DConnection.Connection = New TimeoutWebClient() With {.Encoding = System.Text.Encoding.UTF8}
						CType(Connection.DConnection.Connection, WebClient).Headers.Add(HttpRequestHeader.Authorization, "Basic " + Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(Connection.DConnection.UserName + ":" + Connection.DConnection.Password)))
						GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & Connection.DConnection.Type & ".", False, "OpenConnection", "Success", 1, Connection, Nothing)
						GlobalVars.Usage.LoginSuccess += 1
						Connection.ConnectionError = ""
						GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
						GlobalVars.AppConnections.DeepSeeEngaged = True
						Return True
					Case "InterSystems IRIS BI"
						Connection.DConnection.Connection = New TimeoutWebClient() With {.Encoding = System.Text.Encoding.UTF8}
						CType(Connection.DConnection.Connection, WebClient).Headers.Add(HttpRequestHeader.Authorization, "Basic " + Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(Connection.DConnection.UserName + ":" + Connection.DConnection.Password)))
						GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & Connection.DConnection.Type & ".", False, "OpenConnection", "Success", 1, Connection, Nothing)
						GlobalVars.Usage.LoginSuccess += 1
						Connection.ConnectionError = ""
						GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
						GlobalVars.AppConnections.DeepSeeEngaged = True
						Return True
					Case "Rocket U2"
						Connection.DConnection.Connection = New U2.Data.Client.U2Connection
						Try
							' The builder sets the server type to UNIVERSE and turns pooling off.
							' With pooling off, opening and later closing this connection works on
							' a real session rather than a pooled one.
							Dim u2ConStringBuilder As New U2ConnectionStringBuilder()
							u2ConStringBuilder.UserID = Connection.DConnection.UserName
							u2ConStringBuilder.Password = Connection.DConnection.Password
							u2ConStringBuilder.Server = Connection.DConnection.Server
							u2ConStringBuilder.Database = Connection.DConnection.Database
							u2ConStringBuilder.ServerType = "UNIVERSE"
							'Removes pooling from connection string
							u2ConStringBuilder.Pooling = False
							' The U2 string is taken from the builder's ToString rather than from
							' a ConnectionString property.
							GlobalVars.DBconnection = u2ConStringBuilder.ToString()
							Connection.DConnection.ConnectionString = GlobalVars.DBconnection
							Connection.DConnection.Connection.ConnectionString = GlobalVars.DBconnection
							Connection.DConnection.Connection.Open()
							m_SelectedConnection = Connection.ConnectionName 'used for the DBEngine
							Connection.InitializeCommandsConnection()
							GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & Connection.DConnection.Type & ".", False, "OpenConnection", "Success", 1, Connection, Nothing)
							GlobalVars.Usage.LoginSuccess += 1
							Connection.ConnectionError = ""
							GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
							Return True
						Catch ex As Exception
							GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
							Connection.ConnectionError = ex.Message
							GlobalVars.Usage.LoginFailure += 1
							GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening connection - Rocket U2." & ex.Message, False, "OpenConnection", "Error", 2, Connection, Nothing)
						End Try
					Case Else : 'ODBC
						' Fallback for every Type not matched above. The string is a DSN entry
						' with UID and PWD built from the schema.
						Connection.DConnection.Connection = New Odbc.OdbcConnection()
						Try
							' Example: DSN Reports, user u and password p give "DSN=Reports;
							' UID=u;PWD=p;".
							GlobalVars.DBconnection = "DSN=" & Connection.DConnection.DSN & "; UID=" & Connection.DConnection.UserName & ";PWD=" & Connection.DConnection.Password & ";"
							Connection.DConnection.ConnectionString = GlobalVars.DBconnection
							Connection.DConnection.Connection.ConnectionString = GlobalVars.DBconnection
							Connection.DConnection.Connection.Open()
							m_SelectedConnection = Connection.ConnectionName 'used for the DBEngine
							Connection.InitializeCommandsConnection()
							GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & Connection.DConnection.Type & ".", False, "OpenConnection", "Success", 1, Connection, Nothing)
							GlobalVars.Usage.LoginSuccess += 1
							Connection.ConnectionError = ""
							GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
							Return True
						Catch ex As Exception
							GlobalVars.AppConnections.ConnectionsTryingToOpen.Remove(Connection)
							Connection.ConnectionError = ex.Message
							GlobalVars.Usage.LoginFailure += 1
							GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening connection - ODBC." & ex.Message, False, "OpenConnection", "Error", 2, Connection, Nothing)
						End Try
				End Select
				Finally

				'Newly opened connection is passed here to open any additional stored connections
				If Connection.ConnectionError = "" Then
					' Each profile entry is passed back into OpenConnection as a name, so it goes
					' through the same wait, branch selection and profile step. That recursive
					' call also overwrites GlobalVars.DBconnection and m_SelectedConnection when
					' it succeeds.
					For i = 0 To Connection.DConnection.Profiles.Count - 1
						Try
							' The nested call's True or False result is discarded. Only an
							' exception that escapes it is caught and logged.
							OpenConnection(Connection.DConnection.Profiles(i))
						Catch ex As Exception
							' Code 3987 marks a failure while opening an extra profile. The loop
							' continues with the next profile, and the outer result is unchanged.
							GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening additional connection. " & ex.Message, False, "OpenConnection", "Error", 3987, Connection, Nothing)
						End Try
					Next
				End If
				End Try

			End If
		Next
	End Function

#End Region

End Class
