' Opens one named connection from ConnectionList, picking the client library by the entry's Type:
' SQL Server, Oracle, MySQL, InterSystems Cache or IRIS, OleDb, ADODB, U2, a web-service proxy,
' plain WebClient objects, or ODBC as the fallback. OpenConnection first waits for the entry to be
' released and registers it in _Database.ConnectionsTryingToOpen. It then builds and stores a
' connection string, opens or tests the connection, and for most types calls
' InitializeCommandsConnection. Each outcome is reported through PushStatus, counted in
' LicenseUsage and recorded in ConnectionError. A Finally block then opens every profile named by
' a successful entry by calling OpenConnection again. Option Compare Text makes every string = and
' Select Case test here case-insensitive.
Option Compare Text

Imports System.Net
Imports System.Data.SqlClient
Imports System.ServiceProcess
Imports DevExpress.Pdf.Native.BouncyCastle.Asn1.X509
Imports DVOperator
Imports System.Net.Security
Imports System.Threading
Imports System.Security.Cryptography.X509Certificates
Imports System.Data.Odbc
Imports MySql.Data.MySqlClient
Imports VDM.RevQService
Imports System.Net.Http.Headers
Imports System.Net.Http
Imports InterSystems.Data.CacheClient
Imports System.Text.Json
Imports System.Text
Imports Newtonsoft.Json
Imports System.Runtime.CompilerServices
Imports InterSystems.Data.IRISClient
Imports System.Security.Policy
Imports U2.Data.Client
Imports System.Runtime.InteropServices
Imports VDM_Utility
Imports DevExpress.XtraEditors.Mask.KnownExpressions
Namespace VDM
Partial Public Class ApplicationConnections

    ''' <summary>
    ''' Returns True at the first matching entry that opens or tests successfully. If no entry has
    ''' this name, or every matching entry fails, control reaches End Function and the Boolean
    ''' default False is returned. The call blocks the calling thread, both in the Thread.Sleep wait
    ''' loop and in the synchronous Open and test calls below.
    ''' </summary>
    Public Function OpenConnection(Name As String) As Boolean
        ' Moves through all connections and tries to open a database connection. 
        ' If the database connection is already open, it returns true.
        ' If the database connection is not open, it tries to open it. 
        ' If it can't open, it retruns false and there is an error on the

        For Each DBConnection In ConnectionList
            ' Under Option Compare Text, names that differ only in case still match. A failed
            ' attempt does not return, so the loop goes on to any later entry with the same name
            ' and tries it as well.
            If DBConnection.ConnectionName = Name Then
                Dim counter As Integer = 0
                Dim TimedOut As Boolean = False
                ' Polls ConnectionInUse every 2 seconds. For example, if the entry stays busy,
                ' counter runs from 0 to 29 with 30 status pushes and 30 sleeps, about 60 seconds.
                ' On the next check counter is 30 and the wait gives up; if the entry frees
                ' earlier, the loop ends and opening proceeds.
                Do While _Database.ConnectionInUse(DBConnection)
                    If counter = 30 Then
                        TimedOut = True
                        Exit Do
                    Else
                        ' A waiting status is pushed on each poll. It takes the view name from
                        ' _Globals.Application.View rather than CurrentViewName, which the other
                        ' status calls use.
                        PushStatus(appname, _Globals.Application.View.ViewName, Language.Translate(127854), False, "", Language.Translate(12980), 90, DBConnection)
                    End If

                    counter += 1
                    Threading.Thread.Sleep(2000)
                Loop

                ' The timeout path returns before the entry is added to ConnectionsTryingToOpen
                ' and before the Try, so no cleanup, profile opening or ConnectionError change
                ' happens here.
                If TimedOut Then
                    PushStatus(appname, CurrentViewName, DBConnection.ConnectionName & Language.Translate(128014), False, Language.Translate(125294), Language.Translate(12980), 18421, DBConnection)
                    Return False
                End If

                ' The entry is listed as opening from here on. The success and failure paths below
                ' remove it again, so code that reads this list sees it only while an attempt is
                ' in progress.
                _Database.ConnectionsTryingToOpen.Add(DBConnection)

                ' Try/Finally wraps the whole Select so the profile loop in Finally still runs
                ' after a branch has executed Return True.
                Try
                ' The Type is compared with translated text, case-insensitively, and the first
                ' matching Case wins. Any Type that matches none of them, including an empty one,
                ' falls to the ODBC Case Else.
                Select Case DBConnection.DConnection.Type
                    ' No request is made here, so success is reported without contacting any
                    ' server. The UTF8 Encoding governs how WebClient string downloads and uploads
                    ' are decoded and encoded later.
                    Case Language.Translate(103458)
                        ' This is Webservice Connection]
                        DBConnection.DConnection.Connection = New WebClient()
                        CType(DBConnection.DConnection.Connection, WebClient).Encoding = System.Text.Encoding.UTF8
                        PushStatus(appname, CurrentViewName, Language.Translate(125251) & DBConnection.DConnection.Type & Language.Translate(16185), False, Language.Translate(125294), Language.Translate(104827), 1, DBConnection)
                        LicenseUsage.LoginSuccess += 1
                        DBConnection.ConnectionError = ""
                        _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                        Return True

                    Case Language.Translate(110725)
                        DBConnection.DConnection.Connection = New SqlConnection()
                        Try
                            ' A trusted connection puts only server and database into the string.
                            ' Otherwise user name and password are embedded as well, in a
                            ' different order of parts.
                            If DBConnection.DConnection.Trusted Then
                                ConnectionString = Language.Translate(125323) & DBConnection.DConnection.Server & Language.Translate(125348) & DBConnection.DConnection.Database & Language.Translate(127092)
                            Else
                                ConnectionString = Language.Translate(125470) & DBConnection.DConnection.UserName + Language.Translate(125543) & DBConnection.DConnection.Password + Language.Translate(125348) & DBConnection.DConnection.Database & Language.Translate(125564) & DBConnection.DConnection.Server & Language.Translate(127181)
                            End If

                            ' The encryption and certificate fragments are appended independently,
                            ' so either, both or neither can end up in the string.
                            If DBConnection.DConnection.Encrypted Then
                                ConnectionString = ConnectionString & Language.Translate(125662)
                            End If
                            If DBConnection.DConnection.TrustServerCertificate Then
                                ConnectionString = ConnectionString & Language.Translate(125687)
                            End If
                            ' The string is kept on DConnection and also set on the live
                            ' connection before Open, which reads it from there.
                            DBConnection.DConnection.ConnectionString = ConnectionString

                            DBConnection.DConnection.Connection.ConnectionString = ConnectionString
                            DBConnection.DConnection.Connection.Open()
                            ' ConnectionInstance is a shared field overwritten by each successful
                            ' open. Profile connections opened in Finally run after this line, so
                            ' after opening "A" with profile "B", ConnectionInstance ends as "B"
                            ' if B opens.
                            ConnectionInstance = DBConnection.ConnectionName
                            ' This runs only after Open returns. If Open throws, it is skipped and
                            ' the Catch records the failure instead.
                            DBConnection.InitializeCommandsConnection()

                            PushStatus(appname, CurrentViewName, Language.Translate(125251) & DBConnection.DConnection.Type & Language.Translate(16185), False, Language.Translate(125294), Language.Translate(104827), 1, DBConnection)
                            LicenseUsage.LoginSuccess += 1
                            DBConnection.ConnectionError = ""
                            _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                            Return True
                        Catch ex As Exception
                            _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                            ' On failure the message is kept in ConnectionError. A non-empty value
                            ' also makes the Finally block skip the profiles, and control leaves
                            ' the Select without returning so the outer loop continues.
                            DBConnection.ConnectionError = ex.Message
                            LicenseUsage.LoginFailure += 1
                            PushStatus(appname, CurrentViewName, Language.Translate(128133) & ex.Message, False, Language.Translate(125294), Language.Translate(1749), 2, DBConnection)
                        End Try
                    Case Language.Translate(122728)
                        ' Oracle Client is required for this connection
                        DBConnection.DConnection.Connection = New Oracle.ManagedDataAccess.Client.OracleConnection()
                        Try
                            Dim OraConStr As New Oracle.ManagedDataAccess.Client.OracleConnectionStringBuilder()
                            ' The builder produces the Oracle string, with a 30-second connection
                            ' timeout, from user, password and data source only; the Database
                            ' field is not used for Oracle.
                            OraConStr.ConnectionTimeout = 30
                            OraConStr.UserID = DBConnection.DConnection.UserName
                            OraConStr.Password = DBConnection.DConnection.Password
                            OraConStr.DataSource = DBConnection.DConnection.Server
                            ConnectionString = OraConStr.ConnectionString
                            DBConnection.DConnection.ConnectionString = ConnectionString
                            DBConnection.DConnection.Connection.ConnectionString = ConnectionString
                            DBConnection.DConnection.Connection.Open()
                            ConnectionInstance = DBConnection.ConnectionName
                            DBConnection.InitializeCommandsConnection()
                            ' Only the Oracle branch calls SetNLSFormat. It runs on the freshly
                            ' opened session after InitializeCommandsConnection.
                            DBConnection.SetNLSFormat()

                            PushStatus(appname, CurrentViewName, Language.Translate(125251) & DBConnection.DConnection.Type & Language.Translate(16185), False, Language.Translate(125294), Language.Translate(104827), 1, DBConnection)
                            LicenseUsage.LoginSuccess += 1
                            DBConnection.ConnectionError = ""
                            _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                            Return True

                        Catch ex As Exception
                            _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                            DBConnection.ConnectionError = ex.Message
                            LicenseUsage.LoginFailure += 1
                            PushStatus(appname, CurrentViewName, Language.Translate(128210) & ex.Message, False, Language.Translate(125294), Language.Translate(1749), 2, DBConnection)

                        End Try
                    Case Language.Translate(122688)
                        DBConnection.DConnection.Connection = New MySqlConnection()
                        ' The default port is written back into DConnection.Port, so the change
                        ' persists on the entry. It is applied before the Try and only when Port
                        ' is the empty string.
                        If DBConnection.DConnection.Port = "" Then DBConnection.DConnection.Port = Language.Translate(125982)
                        Try
                            ConnectionString = Language.Translate(125991) & DBConnection.DConnection.UserName & Language.Translate(126000) & DBConnection.DConnection.Password & Language.Translate(126011) & DBConnection.DConnection.Database & Language.Translate(126032) & DBConnection.DConnection.Server & Language.Translate(126049) & DBConnection.DConnection.Port & Language.Translate(8708)

                            DBConnection.DConnection.ConnectionString = ConnectionString

                            DBConnection.DConnection.Connection.ConnectionString = ConnectionString
                            ' With the data-service connector, the MySqlConnection is given its
                            ' string but never opened; TestMVconnectivity alone decides the
                            ' outcome. Success means its Message equals the same translated text
                            ' passed as the success status in every success push.
                            If DBConnection.DConnection.UseDataServiceConnector Then
                                Dim result As StandardQueryResult = TestMVconnectivity(DBConnection)
                                If result.Message = Language.Translate(104827) Then
                                    ConnectionInstance = DBConnection.ConnectionName
                                    DBConnection.InitializeCommandsConnection()

                                    PushStatus(appname, CurrentViewName, Language.Translate(125251) & DBConnection.DConnection.Type & Language.Translate(16185), False, Language.Translate(125294), Language.Translate(104827), 1, DBConnection)
                                    LicenseUsage.LoginSuccess += 1
                                    DBConnection.ConnectionError = ""
                                    _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                                    Return True
                                Else
                                    _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                                    DBConnection.ConnectionError = result.Message
                                    LicenseUsage.LoginFailure += 1
                                    PushStatus(appname, CurrentViewName, Language.Translate(128279) & result.Message, False, Language.Translate(125294), Language.Translate(1749), 2, DBConnection)
                                End If

                            Else
                                ' Without the connector, the MySqlConnection is opened directly,
                                ' and any exception from Open goes to the shared Catch below.
                                DBConnection.DConnection.Connection.Open()
                                ConnectionInstance = DBConnection.ConnectionName
                                DBConnection.InitializeCommandsConnection()
                                PushStatus(appname, CurrentViewName, Language.Translate(125251) & DBConnection.DConnection.Type & Language.Translate(16185), False, Language.Translate(125294), Language.Translate(104827), 1, DBConnection)
                                LicenseUsage.LoginSuccess += 1
                                DBConnection.ConnectionError = ""
                                _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                                Return True
                            End If
                        Catch ex As Exception
                            _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                            DBConnection.ConnectionError = ex.Message
                            LicenseUsage.LoginFailure += 1
                            PushStatus(appname, CurrentViewName, Language.Translate(128346) & ex.Message, False, Language.Translate(125294), Language.Translate(1749), 2, DBConnection)
                        End Try

                    Case Language.Translate(110757)
                        ' This is a MV Connection
                        DBConnection.DConnection.Connection = New CacheConnection()
                        Dim con As CacheConnection = New CacheConnection()
                        Try
                            ' A host:port Server is split and both halves are written back to the
                            ' entry. For example, "dbhost:5000" becomes Server "dbhost" and Port
                            ' "5000", so a later call sees no colon and keeps that port. With
                            ' RemoveEmptyEntries, ":5000" yields one part and parts(1) throws,
                            ' which the Catch reports as a failure. "a:b:c" keeps only a and b.
                            If InStr(DBConnection.DConnection.Server, ":") <> 0 Then
                                Dim parts() As String = DBConnection.DConnection.Server.Split(New String() {":"}, System.StringSplitOptions.RemoveEmptyEntries)
                                DBConnection.DConnection.Server = parts(0)
                                DBConnection.DConnection.Port = parts(1)
                            Else
                                ' The default port applies only when Server has no colon and Port
                                ' is empty.
                                If DBConnection.DConnection.Port = "" Then DBConnection.DConnection.Port = Language.Translate(126243)
                            End If

                            ConnectionString = Language.Translate(126252) & DBConnection.DConnection.Server & Language.Translate(126267) & DBConnection.DConnection.Port & Language.Translate(126282) & DBConnection.DConnection.Database & Language.Translate(126305) & DBConnection.DConnection.TLSSSL & Language.Translate(126318) & DBConnection.DConnection.Password & Language.Translate(126341) & DBConnection.DConnection.UserName & Language.Translate(8708)

                            DBConnection.DConnection.ConnectionString = ModifyMVconnectionString(ConnectionString, False)


                            DBConnection.DConnection.Connection.ConnectionString = ModifyMVconnectionString(ConnectionString, False)
                            DBConnection.DConnection.Connection.Open()

                            ConnectionInstance = DBConnection.ConnectionName
                            DBConnection.InitializeCommandsConnection()

                            PushStatus(appname, CurrentViewName, Language.Translate(125251) & DBConnection.DConnection.Type & Language.Translate(16185), False, Language.Translate(125294), Language.Translate(104827), 1, DBConnection)
                            LicenseUsage.LoginSuccess += 1
                            DBConnection.ConnectionError = ""
                            _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                            Return True

                        Catch ex As Exception
                            _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                            DBConnection.ConnectionError = ex.Message
                            LicenseUsage.LoginFailure += 1
                            PushStatus(appname, CurrentViewName, Language.Translate(128279) & ex.Message, False, Language.Translate(125294), Language.Translate(1749), 2, DBConnection)


                        End Try
                    ' This branch creates no connection object. The outcome comes entirely from
                    ' the string that TestProductConnection returns.
                    Case Language.Translate(103503)
                        Try
                            ' The first test runs with True. Only when it returns the specific
                            ' translated text 126435 is it repeated with False; any other
                            ' non-success text goes straight to the failure path.
                            Dim result As String = TestProductConnection(DBConnection, True)
                            If result = Language.Translate(126435) Then result = TestProductConnection(DBConnection, False)
                            If result = Language.Translate(104827) Then
                                ConnectionInstance = DBConnection.ConnectionName
                                ' SelectedProduct is filled only after a successful test and
                                ' before InitializeCommandsConnection runs.
                                DBConnection.DConnection.SelectedProduct = GetSelectedProduct(DBConnection)
                                DBConnection.InitializeCommandsConnection()

                                PushStatus(appname, CurrentViewName, Language.Translate(125251) & DBConnection.DConnection.Type & Language.Translate(16185), False, Language.Translate(125294), Language.Translate(104827), 1, DBConnection)
                                LicenseUsage.LoginSuccess += 1
                                DBConnection.ConnectionError = ""
                                _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                                Return True
                            Else
                                _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                                DBConnection.ConnectionError = result
                                LicenseUsage.LoginFailure += 1
                                PushStatus(appname, CurrentViewName, Language.Translate(128413) & result, False, Language.Translate(125294), Language.Translate(1749), 2, DBConnection)
                            End If

                        Catch ex As Exception
                            _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                            DBConnection.ConnectionError = ex.Message
                            LicenseUsage.LoginFailure += 1
                            PushStatus(appname, CurrentViewName, Language.Translate(128413) & ex.Message, False, Language.Translate(125294), Language.Translate(1749), 2, DBConnection)

                        End Try
                    ' This IRIS branch handles host:port and the default port like the Cache
                    ' branch. It adds the same optional data-service connector path as the MySQL
                    ' branch, where the connection is never opened.
                    Case Language.Translate(122552)
                        ' This is MultiDimensional Connection
                        DBConnection.DConnection.Connection = New IRISConnection()
                        Try
                            If InStr(DBConnection.DConnection.Server, ":") <> 0 Then
                                Dim parts() As String = DBConnection.DConnection.Server.Split(New String() {":"}, System.StringSplitOptions.RemoveEmptyEntries)
                                DBConnection.DConnection.Server = parts(0)
                                DBConnection.DConnection.Port = parts(1)
                            Else
                                If DBConnection.DConnection.Port = "" Then DBConnection.DConnection.Port = Language.Translate(126243)
                            End If

                            ConnectionString = Language.Translate(126252) & DBConnection.DConnection.Server & Language.Translate(126267) & DBConnection.DConnection.Port & Language.Translate(126282) & DBConnection.DConnection.Database & Language.Translate(126305) & DBConnection.DConnection.TLSSSL & Language.Translate(126318) & DBConnection.DConnection.Password & Language.Translate(126341) & DBConnection.DConnection.UserName & Language.Translate(8708)

                            DBConnection.DConnection.ConnectionString = ModifyMVconnectionString(ConnectionString, False)


                            DBConnection.DConnection.Connection.ConnectionString = ModifyMVconnectionString(ConnectionString, False)
                            ' With the connector, success again depends on TestMVconnectivity's
                            ' Message matching the translated success text; the IRISConnection
                            ' stays unopened.
                            If DBConnection.DConnection.UseDataServiceConnector Then
                                Dim result As StandardQueryResult = TestMVconnectivity(DBConnection)
                                If result.Message = Language.Translate(104827) Then
                                    ConnectionInstance = DBConnection.ConnectionName
                                    DBConnection.InitializeCommandsConnection()

                                    PushStatus(appname, CurrentViewName, Language.Translate(125251) & DBConnection.DConnection.Type & Language.Translate(16185), False, Language.Translate(125294), Language.Translate(104827), 1, DBConnection)
                                    LicenseUsage.LoginSuccess += 1
                                    DBConnection.ConnectionError = ""
                                    _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                                    Return True
                                Else
                                    _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                                    DBConnection.ConnectionError = result.Message
                                    LicenseUsage.LoginFailure += 1
                                    PushStatus(appname, CurrentViewName, Language.Translate(128279) & result.Message, False, Language.Translate(125294), Language.Translate(1749), 2, DBConnection)
                                End If

                            Else
                                DBConnection.DConnection.Connection.Open()

                                ConnectionInstance = DBConnection.ConnectionName
                                DBConnection.InitializeCommandsConnection()

                                PushStatus(appname, CurrentViewName, Language.Translate(125251) & DBConnection.DConnection.Type & Language.Translate(16185), False, Language.Translate(125294), Language.Translate(104827), 1, DBConnection)
                                LicenseUsage.LoginSuccess += 1
                                DBConnection.ConnectionError = ""
                                _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                                Return True
                            End If

                        Catch ex As Exception
                            _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                            DBConnection.ConnectionError = ex.Message
                            LicenseUsage.LoginFailure += 1
                            PushStatus(appname, CurrentViewName, Language.Translate(128279) & ex.Message, False, Language.Translate(125294), Language.Translate(1749), 2, DBConnection)


                        End Try
                    ' This second IRIS type has no connector option and always opens the
                    ' connection directly after the same host:port handling.
                    Case Language.Translate(122813)
                        ' This is MultiDimensional Connection
                        DBConnection.DConnection.Connection = New IRISConnection()
                        Dim con As IRISConnection = New IRISConnection()
                        Try
                            If InStr(DBConnection.DConnection.Server, ":") <> 0 Then
                                Dim parts() As String = DBConnection.DConnection.Server.Split(New String() {":"}, System.StringSplitOptions.RemoveEmptyEntries)
                                DBConnection.DConnection.Server = parts(0)
                                DBConnection.DConnection.Port = parts(1)
                            Else
                                If DBConnection.DConnection.Port = "" Then DBConnection.DConnection.Port = Language.Translate(126243)
                            End If

                            ConnectionString = Language.Translate(126252) & DBConnection.DConnection.Server & Language.Translate(126267) & DBConnection.DConnection.Port & Language.Translate(126282) & DBConnection.DConnection.Database & Language.Translate(126305) & DBConnection.DConnection.TLSSSL & Language.Translate(126318) & DBConnection.DConnection.Password & Language.Translate(126341) & DBConnection.DConnection.UserName & Language.Translate(8708)

                            DBConnection.DConnection.ConnectionString = ModifyMVconnectionString(ConnectionString, False)


                            DBConnection.DConnection.Connection.ConnectionString = ModifyMVconnectionString(ConnectionString, False)
                            DBConnection.DConnection.Connection.Open()

                            ConnectionInstance = DBConnection.ConnectionName
                            DBConnection.InitializeCommandsConnection()

                            PushStatus(appname, CurrentViewName, Language.Translate(125251) & DBConnection.DConnection.Type & Language.Translate(16185), False, Language.Translate(125294), Language.Translate(104827), 1, DBConnection)
                            LicenseUsage.LoginSuccess += 1
                            DBConnection.ConnectionError = ""
                            _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                            Return True

                        Catch ex As Exception
                            _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                            DBConnection.ConnectionError = ex.Message
                            LicenseUsage.LoginFailure += 1
                            PushStatus(appname, CurrentViewName, Language.Translate(128279) & ex.Message, False, Language.Translate(125294), Language.Translate(1749), 2, DBConnection)


                        End Try
                    Case Language.Translate(110888)

                        DBConnection.DConnection.Connection = New OleDb.OleDbConnection()
                        Try
                            Dim oleDbConString As String = ""
                            DBConnection.DConnection.ConnectionString = oleDbConString
                            DBConnection.DConnection.Connection.ConnectionString = oleDbConString
                            DBConnection.DConnection.Connection.Open()

                            ConnectionInstance = DBConnection.ConnectionName
                            DBConnection.InitializeCommandsConnection()

                            PushStatus(appname, CurrentViewName, Language.Translate(125251) & DBConnection.DConnection.Type & Language.Translate(16185), False, Language.Translate(125294), Language.Translate(104827), 1, DBConnection)
                            LicenseUsage.LoginSuccess += 1
                            DBConnection.ConnectionError = ""
                            _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                            Return True

                        Catch ex As Exception
                            _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                            DBConnection.ConnectionError = ex.Message
                            LicenseUsage.LoginFailure += 1
                            PushStatus(appname, CurrentViewName, Language.Translate(128492) & ex.Message, False, Language.Translate(125294), Language.Translate(1749), 2, DBConnection)

                        End Try
                    Case Language.Translate(110921)

                        DBConnection.DConnection.Connection = New OleDb.OleDbConnection()
                        Try
                            Dim oleDbConString As String = ""
                            ' EndsWith is a .NET string method and is not governed by Option
                            ' Compare Text. The database path is upper-cased first so its case
                            ' does not affect which provider prefix is chosen.
                            If DBConnection.DConnection.Database.ToString.ToUpper.EndsWith(Language.Translate(110899)) Then
                                oleDbConString = Language.Translate(105474) & DBConnection.DConnection.Database & Language.Translate(8708)
                            Else
                                oleDbConString = Language.Translate(105567) & DBConnection.DConnection.Database & Language.Translate(8708)
                            End If

                            DBConnection.DConnection.ConnectionString = oleDbConString
                            DBConnection.DConnection.Connection.ConnectionString = oleDbConString
                            DBConnection.DConnection.Connection.Open()

                            ConnectionInstance = DBConnection.ConnectionName
                            DBConnection.InitializeCommandsConnection()

                            PushStatus(appname, CurrentViewName, Language.Translate(125251) & DBConnection.DConnection.Type & Language.Translate(16185), False, Language.Translate(125294), Language.Translate(104827), 1, DBConnection)
                            LicenseUsage.LoginSuccess += 1
                            DBConnection.ConnectionError = ""
                            _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                            Return True

                        Catch ex As Exception
                            _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                            DBConnection.ConnectionError = ex.Message
                            LicenseUsage.LoginFailure += 1
                            PushStatus(appname, CurrentViewName, Language.Translate(128492) & ex.Message, False, Language.Translate(125294), Language.Translate(1749), 2, DBConnection)

                        End Try
                    ' The ADODB branch passes DSN, user and password straight to Open. It never
                    ' assigns DConnection.ConnectionString, so that field keeps whatever value it
                    ' held before.
                    Case Language.Translate(103277)
                        DBConnection.DConnection.Connection = New ADODB.Connection

                        Try
                            DBConnection.DConnection.Connection.Open(DBConnection.DConnection.DSN, DBConnection.DConnection.UserName, DBConnection.DConnection.Password)
                            ConnectionInstance = DBConnection.ConnectionName
                            DBConnection.InitializeCommandsConnection()

                            PushStatus(appname, CurrentViewName, Language.Translate(125251) & DBConnection.DConnection.Type & Language.Translate(16185), False, Language.Translate(125294), Language.Translate(104827), 1, DBConnection)
                            LicenseUsage.LoginSuccess += 1
                            DBConnection.ConnectionError = ""
                            _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                            Return True

                        Catch ex As Exception
                            _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                            DBConnection.ConnectionError = ex.Message
                            LicenseUsage.LoginFailure += 1
                            PushStatus(appname, CurrentViewName, Language.Translate(128559) & ex.Message, False, Language.Translate(125294), Language.Translate(1749), 2, DBConnection)

                        End Try
                    Case Language.Translate(103328)
                        ' This is REST/U2 Web Services Connection
                        DBConnection.DConnection.Connection = New RevQWebService()
                        ' The certificate callback is assigned before the Try each time this type
                        ' opens. ServicePointManager holds it process-wide, so it also applies to
                        ' later HTTPS calls made through that class.
                        ServicePointManager.ServerCertificateValidationCallback = AddressOf MyCertValidationCb
                        Try
                            ' Read as milliseconds, 86400000 gives the proxy a 24-hour timeout for
                            ' each call.
                            CType(DBConnection.DConnection.Connection, RevQWebService).Timeout = 86400000
                            DBConnection.DConnection.Connection.Url = DBConnection.DConnection.Server
                            ' The Server field is used as the service URL. The credential test
                            ' sends user name, password and DSN in a single call.
                            Dim Response As RevQService.WebServiceResponse = CType(DBConnection.DConnection.Connection, RevQWebService).TestCredentials(DBConnection.DConnection.UserName, DBConnection.DConnection.Password, DBConnection.DConnection.DSN)
                            ' Only StatusCode.Success counts as connected; any other status stores
                            ' Response.Message as the error. This branch does not call
                            ' InitializeCommandsConnection.
                            If Response.Status = RevQService.StatusCode.Success Then
                                ConnectionInstance = DBConnection.ConnectionName
                                PushStatus(appname, CurrentViewName, Language.Translate(125251) & DBConnection.DConnection.Type & Language.Translate(16185), False, Language.Translate(125294), Language.Translate(104827), 1, DBConnection)
                                LicenseUsage.LoginSuccess += 1
                                DBConnection.ConnectionError = ""
                                _Database.ConnectionsTryingToOpen.Remove(DBConnection)

                                Return True
                            Else
                                _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                                DBConnection.ConnectionError = Response.Message
                                LicenseUsage.LoginFailure += 1
                                PushStatus(appname, CurrentViewName, Language.Translate(128666) & Response.Message, False, Language.Translate(125294), Language.Translate(1749), 2, DBConnection)
                            End If
                        Catch ex As Exception
                            _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                            DBConnection.ConnectionError = ex.Message
                            LicenseUsage.LoginFailure += 1
                            PushStatus(appname, CurrentViewName, Language.Translate(128666) & ex.Message, False, Language.Translate(125294), Language.Translate(1749), 2, DBConnection)

                        End Try


                    ' Like the first WebClient branch, this one makes no request, so it always
                    ' reports success as soon as the client object exists.
                    Case Language.Translate(103429)
                        DBConnection.DConnection.Connection = New WebClient()
                        CType(DBConnection.DConnection.Connection, WebClient).Encoding = System.Text.Encoding.UTF8
                        PushStatus(appname, CurrentViewName, Language.Translate(125251) & DBConnection.DConnection.Type & Language.Translate(16185), False, Language.Translate(125294), Language.Translate(104827), 1, DBConnection)
                        LicenseUsage.LoginSuccess += 1
                        DBConnection.ConnectionError = ""
                        _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                        Return True


                    Case Language.Translate(103347)
                        DBConnection.DConnection.Connection = New WebClient()
                        ' The Basic header is built once here and stays on this WebClient for
                        ' every later request. For example, user "user1" with password "pw"
                        ' encodes the ASCII bytes of "user1:pw" in Base64. ASCII encoding turns
                        ' any non-ASCII character into '?' before encoding.
                        CType(DBConnection.DConnection.Connection, WebClient).Headers.Add(HttpRequestHeader.Authorization, "Basic " + Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(DBConnection.DConnection.UserName + ":" + DBConnection.DConnection.Password)))

                        PushStatus(appname, CurrentViewName, Language.Translate(125251) & DBConnection.DConnection.Type & Language.Translate(16185), False, Language.Translate(125294), Language.Translate(104827), 1, DBConnection)

                        LicenseUsage.LoginSuccess += 1
                        DBConnection.ConnectionError = ""
                        _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                        ' This branch and the next set _Database.DeepSeeEngaged after reporting
                        ' success; no request is made before returning True.
                        _Database.DeepSeeEngaged = True
                        Return True

                    Case Language.Translate(103388)
                        DBConnection.DConnection.Connection = New WebClient()
                        CType(DBConnection.DConnection.Connection, WebClient).Headers.Add(HttpRequestHeader.Authorization, "Basic " + Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(DBConnection.DConnection.UserName + ":" + DBConnection.DConnection.Password)))

                        PushStatus(appname, CurrentViewName, Language.Translate(125251) & DBConnection.DConnection.Type & Language.Translate(16185), False, Language.Translate(125294), Language.Translate(104827), 1, DBConnection)

                        LicenseUsage.LoginSuccess += 1
                        DBConnection.ConnectionError = ""
                        _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                        _Database.DeepSeeEngaged = True
                        Return True

                    Case Language.Translate(103388)
                        DBConnection.DConnection.Connection = New WebClient()
                        CType(DBConnection.DConnection.Connection, WebClient).Headers.Add(HttpRequestHeader.Authorization, "Basic " + Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(DBConnection.DConnection.UserName + ":" + DBConnection.DConnection.Password)))

                        PushStatus(appname, CurrentViewName, Language.Translate(125251) & DBConnection.DConnection.Type & Language.Translate(16185), False, Language.Translate(125294), Language.Translate(104827), 1, DBConnection)

                        LicenseUsage.LoginSuccess += 1
                        DBConnection.ConnectionError = ""
                        _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                        _Database.DeepSeeEngaged = True
                        Return True
                    ' The U2 string is assembled by U2ConnectionStringBuilder from user, password,
                    ' server and database, with the server type fixed.
                    Case Language.Translate(121986)
                        DBConnection.DConnection.Connection = New U2Connection()
                        Try
                            Dim connectionStringBuilder As New U2ConnectionStringBuilder
                            connectionStringBuilder.UserID = DBConnection.DConnection.UserName
                            connectionStringBuilder.Password = DBConnection.DConnection.Password
                            connectionStringBuilder.Server = DBConnection.DConnection.Server
                            connectionStringBuilder.Database = DBConnection.DConnection.Database
                            connectionStringBuilder.ServerType = "UNIVERSE"
                            ' With pooling off, each Open creates its own physical connection
                            ' instead of reusing one from a pool.
                            connectionStringBuilder.Pooling = False
                            ConnectionString = connectionStringBuilder.ToString
                            DBConnection.DConnection.ConnectionString = ConnectionString
                            DBConnection.DConnection.Connection.ConnectionString = ConnectionString
                            DBConnection.DConnection.Connection.Open()
                            ConnectionInstance = DBConnection.ConnectionName
                            DBConnection.InitializeCommandsConnection()

                            PushStatus(appname, CurrentViewName, Language.Translate(125251) & DBConnection.DConnection.Type & Language.Translate(16185), False, Language.Translate(125294), Language.Translate(104827), 1, DBConnection)
                            LicenseUsage.LoginSuccess += 1
                            DBConnection.ConnectionError = ""
                            _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                            Return True

                        Catch ex As Exception
                            _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                            DBConnection.ConnectionError = ex.Message
                            LicenseUsage.LoginFailure += 1
                            PushStatus(appname, CurrentViewName, Language.Translate(128755) & ex.Message, False, Language.Translate(125294), Language.Translate(1749), 2, DBConnection)

                        End Try
                    ' Types not matched above are treated as ODBC. The string is built from DSN,
                    ' user and password, so Server and Database are not used here.
                    Case Else
                        ' All ODBC connections.
                        DBConnection.DConnection.Connection = New OdbcConnection()
                        Try
                            ConnectionString = Language.Translate(126840) & DBConnection.DConnection.DSN & Language.Translate(126849) & DBConnection.DConnection.UserName & Language.Translate(126862) & DBConnection.DConnection.Password & Language.Translate(8708)
                            DBConnection.DConnection.ConnectionString = ConnectionString
                            DBConnection.DConnection.Connection.ConnectionString = ConnectionString
                            DBConnection.DConnection.Connection.Open()
                            ConnectionInstance = DBConnection.ConnectionName
                            DBConnection.InitializeCommandsConnection()

                            PushStatus(appname, CurrentViewName, Language.Translate(125251) & DBConnection.DConnection.Type & Language.Translate(16185), False, Language.Translate(125294), Language.Translate(104827), 1, DBConnection)
                            LicenseUsage.LoginSuccess += 1
                            DBConnection.ConnectionError = ""
                            _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                            Return True
                        Catch ex As Exception
                            _Database.ConnectionsTryingToOpen.Remove(DBConnection)
                            DBConnection.ConnectionError = ex.Message
                            LicenseUsage.LoginFailure += 1
                            PushStatus(appname, CurrentViewName, Language.Translate(128830) & ex.Message, False, Language.Translate(125294), Language.Translate(1749), 2, DBConnection)

                        End Try
                End Select
                Finally

                ' depending on what is a good depth coding allows, we can comment this Loop 11/2006
                If DBConnection.ConnectionError = "" Then
                ' The loop runs only when the attempt left ConnectionError empty, i.e. after a
                ' success. By then Return True has already fixed the result, so profile failures
                ' never change what this call returns. The timeout path never reaches this block.
                For p As Integer = 0 To DBConnection.DConnection.Profiles.Count - 1
                    ' This runs after a successful open, on its way out of the Return above.
                    Try
                        ' Each profile entry is passed as a connection name and goes through this
                        ' whole method. That includes the wait loop of up to about 60 seconds, its
                        ' own profiles, and any duplicate-name entries.
                        Dim ProfileConnected As Boolean = OpenConnection(DBConnection.DConnection.Profiles(p))
                    Catch ex As Exception
                        ' This catches only exceptions that escape the nested call. Ordinary
                        ' failures inside it are already recorded and reported by that call
                        ' itself.
                        PushStatus(appname, CurrentViewName, Language.Translate(128895) & ex.Message, False, Language.Translate(125294), Language.Translate(1749), 3987, DBConnection)
                    End Try
                Next
                End If
                End Try
            End If
        Next
    End Function


End Class
End Namespace
