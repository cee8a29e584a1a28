' Tests and prepares the logon wizard's database and service connections from the values typed on
' the form: it starts the ODBC Data Source Administrator, lets the user browse for Access files,
' and tests SQL Server, InterSystems Caché and IRIS, ODBC DSN, Access, RevQ, DeepSee and QuaneVo
' connections. Most test handlers put a new ConnectionSchema in the shared Con field and a client
' object in Con.DConnection.Connection. They build a connection string in DBconnection, open and
' close the connection, and show either "Connection Passed" or the exception text. The RevQ and
' host-resolve tests reuse the current Con instead, and the QuaneVo handlers pass a local
' ConnectionSchema to WRServices. Option Compare Text makes the = and Select Case string
' comparisons below case-insensitive.
Option Compare Text
#Region "Imports"

Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.IO
Imports System.Data.OleDb
Imports System.ComponentModel
Imports Microsoft.Data.SqlClient
Imports System.Threading
Imports System.Data
Imports System.Text
Imports System.Net
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository


#End Region

#Disable Warning IDE1006 ' Naming Styles
Partial Public Class LogonWizard
#Enable Warning IDE1006 ' Naming Styles
    Inherits DevExpress.XtraEditors.XtraForm
#Region "Connections"


    ''' <summary>
    ''' Starts odbcad32.exe from the Windows system folder so the user can create a DSN outside the
    ''' wizard. Any exception from locating or starting it is caught, and no message is shown.
    ''' </summary>
    Private Sub BtnAddDSN_Click(sender As Object, e As EventArgs) Handles btnAddDSN.Click
        Try
            Dim AppName As String
            Dim SA As String() = Split(Application.ExecutablePath, "\")
            AppName = SA(SA.Count - 1)
            Dim sysFolder As String =
        Environment.GetFolderPath(Environment.SpecialFolder.System)
            Dim ODBCCMD As String = sysFolder & "\odbcad32.exe"
            Process.Start(ODBCCMD)

        Catch ex As Exception
        End Try
    End Sub

    Private Sub SimpleButton1_Click(sender As Object, e As EventArgs) Handles SimpleButton1.Click
        DsnLookup()
    End Sub

    ''' <summary>
    ''' Starts the same ODBC administrator as BtnAddDSN_Click, from the platform-selection page.
    ''' </summary>
    Private Sub BtnNewDSNSelectPlatform_Click(sender As Object, e As EventArgs) Handles btnNewDSNSelectPlatform.Click
        Try
            Dim AppName As String
            Dim SA As String() = Split(Application.ExecutablePath, "\")
            AppName = SA(SA.Count - 1)
            Dim sysFolder As String =
        Environment.GetFolderPath(Environment.SpecialFolder.System)
            Dim ODBCCMD As String = sysFolder & "\odbcad32.exe"
            Process.Start(ODBCCMD)

        Catch ex As Exception
        End Try

    End Sub

    Private Sub BtnRefreshDSNSelectPlatform_Click(sender As Object, e As EventArgs) Handles btnRefreshDSNSelectPlatform.Click
        DsnLookup()
    End Sub

    Private Sub BtnRefreshOLEDB_Click(sender As Object, e As EventArgs) Handles btnRefreshOLEDB.Click
        LoadProviderList()
    End Sub

    Private Sub BtnOpenAccessDatabase_Click(sender As Object, e As EventArgs) Handles btnOpenAccessDatabase.Click
        Try
            OpenFileDialog1.Filter = "MS Access (*.mdb; *.accdb)|*.mdb; *.accdb"
            OpenFileDialog1.InitialDirectory = GlobalVars.VDMSettings.DefaultViewDirectory
            ' FileName is reset first. A cancelled dialog leaves txtDatabaseAccess as it was.
            OpenFileDialog1.FileName = ""
            If OpenFileDialog1.ShowDialog() = DialogResult.OK Then txtDatabaseAccess.Text = OpenFileDialog1.FileName

        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnDownloadAccessDatabaseEngine_Click(sender As Object, e As EventArgs) Handles btnDownloadAccessDatabaseEngine.Click
        Try
            ' The installer name follows the bitness of this process, because an in-process OLE DB
            ' provider loads only into a process of the same bitness. A 64-bit process gets the
            ' _x64 package.
            Dim accessEngine As New Acces64BitInstall
            If Environment.Is64BitProcess Then
                accessEngine.fileName = "AccessDatabaseEngine_x64.exe"
            Else
                accessEngine.fileName = "AccessDatabaseEngine.exe"
            End If

            accessEngine.ShowDialog()

        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnTestConnectionSQLOracleCache_Click(sender As Object, e As EventArgs) Handles btnTestConnectionSQLOracleCache.Click
        Try
            ' A fresh ConnectionSchema is created for each test, so no client object from an
            ' earlier test is reused.
            Con = New ConnectionSchema
            ' The comparison is case-insensitive under Option Compare Text. A connection type that
            ' matches no case falls to Case Else, and nothing is tested or shown.
            Select Case cmbConnectionType.Text
                Case "SQL Client"
                    Con.DConnection.Connection = New SqlConnection
                    Try
                        If chkTrusted.Checked = True Then
                            ' With trusted login the Windows identity is used (SSPI) and the
                            ' server has 30 seconds to answer. Otherwise SqlLoginConnectionString
                            ' builds the user and password form from the same server name.
                            DBconnection = "Data Source=" & SetServerName(txtServerSQLOracleCache.Text, txtInstanceSQLOracleCache.Text, txtPortSQLOracleCache.Text, True) & ";Initial Catalog=" & txtDatabaseSQLOracleCache.Text & ";Integrated Security=SSPI;Connect Timeout=30"
                        Else
                            DBconnection = SqlLoginConnectionString(txtUsernameSQLOracleCache.Text, txtPasswordSQLOracleCache.Text, SetServerName(txtServerSQLOracleCache.Text, txtInstanceSQLOracleCache.Text, txtPortSQLOracleCache.Text, True), txtDatabaseSQLOracleCache.Text)

                        End If
                        ' The two flags are appended after the base string. With both boxes
                        ' checked it ends in ";Encrypt=Yes;TrustServerCertificate=Yes".
                        If ChkSQLEncryptConnection.Checked = True Then
                            DBconnection = DBconnection & ";Encrypt=Yes"
                        End If
                        If ChkTrustServerCertificate.Checked = True Then
                            DBconnection = DBconnection & ";TrustServerCertificate=Yes"
                        End If

                        ' The string built in DBconnection is read back through
                        ' GlobalVars.DBconnection when it is applied to the connection.
                        Con.DConnection.Connection.ConnectionString = GlobalVars.DBconnection
                        ' Open raises an exception on any failure. The inner Try shows that
                        ' message, so "Connection Passed" appears only after a successful open and
                        ' close.
                        Con.DConnection.Connection.Open()

                        Con.DConnection.Connection.Close()
                        DevExpress.XtraEditors.XtraMessageBox.Show("Connection Passed")

                    Catch ex As Exception
                        DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
                    End Try
                Case "InterSystems Caché"

                    Con.DConnection.Connection = New InterSystems.Data.CacheClient.CacheConnection
                    Try
                        Dim port As String
                        port = txtPortSQLOracleCache.Text
                        ' An empty port box falls back to 1972 for the connection string.
                        If port = "" Then port = "1972"

                        Dim serverinstance() As String = CStr(SetServerName(txtServerSQLOracleCache.Text, txtInstanceSQLOracleCache.Text, port, False)).Split({":"}, StringSplitOptions.RemoveEmptyEntries)

                        ' The server box text goes in as typed. The Boolean SSL checkbox is
                        ' concatenated as its text, giving "SSL=True" or "SSL=False".
                        DBconnection = "Server=" & txtServerSQLOracleCache.Text & "; Port=" & port & ";Namespace=" & txtDatabaseSQLOracleCache.Text & "; SSL=" & ChkSSLTLS.Checked & "; Password=" & txtPasswordSQLOracleCache.Text & "; User ID=" & txtUsernameSQLOracleCache.Text & ";"
                        ' The assembled string goes through GlobalVars.EscapeConnectionString with
                        ' False before it is assigned to the Caché client.
                        Con.DConnection.Connection.ConnectionString = GlobalVars.EscapeConnectionString(GlobalVars.DBconnection, False)
                        Con.DConnection.Connection.Open()
                        Con.DConnection.Connection.Close()
                        DevExpress.XtraEditors.XtraMessageBox.Show("Connection Passed")

                    Catch ex As Exception
                        DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
                    End Try

                Case "InterSystems IRIS"
                    ' IRIS uses the IRISConnection client with a string built the same way as for
                    ' Caché.
                    Con.DConnection.Connection = New InterSystems.Data.IRISClient.IRISConnection
                    Try
                        Dim port As String
                        port = txtPortSQLOracleCache.Text
                        If port = "" Then port = "1972"
                        Dim serverinstance() As String = CStr(SetServerName(txtServerSQLOracleCache.Text, txtInstanceSQLOracleCache.Text, port, False)).Split({":"}, StringSplitOptions.RemoveEmptyEntries)
                        DBconnection = "Server=" & txtServerSQLOracleCache.Text & "; Port=" & port & ";Namespace=" & txtDatabaseSQLOracleCache.Text & "; SSL=" & ChkSSLTLS.Checked & "; Password=" & txtPasswordSQLOracleCache.Text & "; User ID=" & txtUsernameSQLOracleCache.Text & ";"
                        Con.DConnection.Connection.ConnectionString = GlobalVars.EscapeConnectionString(GlobalVars.DBconnection, False)
                        Con.DConnection.Connection.Open()
                        Con.DConnection.Connection.Close()
                        DevExpress.XtraEditors.XtraMessageBox.Show("Connection Passed")
                    Catch ex As Exception
                        DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
                    End Try
                Case "InterSystems IRIS for Health"
                    ' IRIS for Health uses the same IRISConnection client and the same string as
                    ' plain IRIS.
                    Con.DConnection.Connection = New InterSystems.Data.IRISClient.IRISConnection
                    Try
                        Dim port As String
                        port = txtPortSQLOracleCache.Text
                        If port = "" Then port = "1972"
                        Dim serverinstance() As String = CStr(SetServerName(txtServerSQLOracleCache.Text, txtInstanceSQLOracleCache.Text, port, False)).Split({":"}, StringSplitOptions.RemoveEmptyEntries)
                        DBconnection = "Server=" & txtServerSQLOracleCache.Text & "; Port=" & port & ";Namespace=" & txtDatabaseSQLOracleCache.Text & "; SSL=" & ChkSSLTLS.Checked & "; Password=" & txtPasswordSQLOracleCache.Text & "; User ID=" & txtUsernameSQLOracleCache.Text & ";"
                        Con.DConnection.Connection.ConnectionString = GlobalVars.EscapeConnectionString(GlobalVars.DBconnection, False)
                        Con.DConnection.Connection.Open()
                        Con.DConnection.Connection.Close()
                        DevExpress.XtraEditors.XtraMessageBox.Show("Connection Passed")
                    Catch ex As Exception
                        DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
                    End Try

                Case Else
            End Select
        Catch ex As Exception
            ' Catches failures that occur outside the per-case Try blocks, such as creating
            ' ConnectionSchema.
            DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
        End Try


    End Sub

    Private Sub BtnTestConnectionODBC_Click(sender As Object, e As EventArgs) Handles btnTestConnectionODBC.Click
        Con = New ConnectionSchema
        Con.DConnection.Connection = New Odbc.OdbcConnection
        Try
            ' A DSN "Sales" with user "user1" and password "pw" gives "DSN=Sales;
            ' UID=user1;PWD=pw;". The driver settings stored in the DSN supply everything else.
            DBconnection = "DSN=" & cmbDSN.Text & "; UID=" & txtUsernameODBC.Text & ";PWD=" & txtPasswordODBC.Text & ";"
            Con.DConnection.Connection.ConnectionString = GlobalVars.DBconnection
            Con.DConnection.Connection.Open()
            Con.DConnection.Connection.Close()
            DevExpress.XtraEditors.XtraMessageBox.Show("Connection Passed")
        Catch ex As Exception
            DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
        End Try

    End Sub
    Private Sub BtnTestConnectionSelectPlatform_Click(sender As Object, e As EventArgs) Handles btnTestConnectionSelectPlatform.Click
        Con = New ConnectionSchema
        Con.DConnection.Connection = New Odbc.OdbcConnection
        Try

            ' The platform must be chosen before any connection is tried. When it is empty, focus
            ' moves to the platform box and the handler returns without opening anything.
            If cmbPlatform.Text = "" Then
                DevExpress.XtraEditors.XtraMessageBox.Show("Please select your platform.")
                cmbPlatform.Focus()
                Exit Sub
            End If

            DBconnection = "DSN=" & cmbDSNSelectPlatform.Text & "; UID=" & txtUsernameSelectPlatform.Text & ";PWD=" & txtPasswordSelectPlatform.Text & ";"
            Con.DConnection.Connection.ConnectionString = GlobalVars.DBconnection
            Con.DConnection.Connection.Open()
            Con.DConnection.Connection.Close()
            DevExpress.XtraEditors.XtraMessageBox.Show("Connection Passed")
        Catch ex As Exception
            DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub BtnTestConnectionAccess_Click(sender As Object, e As EventArgs) Handles btnTestConnectionAccess.Click
        Try
            Con = New ConnectionSchema
            Con.DConnection.Connection = New OleDbConnection

            ' The extension check is case-insensitive because the text is upper-cased first.
            ' "Sales.AccDb" uses the ACE 12.0 provider, and any other name, including .mdb, uses
            ' JET 4.0.
            If txtDatabaseAccess.Text.ToString.ToUpper.EndsWith(".ACCDB") Then
                Con.DConnection.Connection.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & txtDatabaseAccess.Text & ";"
            Else
                Con.DConnection.Connection.ConnectionString = "Provider=Microsoft.JET.OLEDB.4.0;Data Source=" & txtDatabaseAccess.Text & ";"
            End If

            Con.DConnection.Connection.Open()
            Con.DConnection.Connection.Close()
            DevExpress.XtraEditors.XtraMessageBox.Show("Connection Passed")

        Catch ex As Exception
            DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
        End Try


    End Sub

    Private Sub BtnTestConnectionADO_Click(sender As Object, e As EventArgs) Handles btnTestConnectionADO.Click


    End Sub

    Private Sub BtnRefreshListADO_Click(sender As Object, e As EventArgs) Handles btnRefreshListADO.Click
        DsnLookup()

    End Sub

    Private Sub BtnNewDSNAdo_Click(sender As Object, e As EventArgs) Handles btnNewDSNAdo.Click
        'create new dsn
        Try
            Dim AppName As String
            Dim SA As String() = Split(Application.ExecutablePath, "\")
            AppName = SA(SA.Count - 1)
            Dim sysFolder As String =
        Environment.GetFolderPath(Environment.SpecialFolder.System)
            Dim ODBCCMD As String = sysFolder & "\odbcad32.exe"
            Process.Start(ODBCCMD)

        Catch ex As Exception
        End Try
    End Sub

    Private Sub SfdProfile_FileOk(sender As Object, e As CancelEventArgs) Handles sfdProfile.FileOk
        ' Only the file name without its extension is checked. A hyphen in a folder name is
        ' accepted, but "Sales-2.xml" is rejected. Setting e.Cancel keeps the save dialog open so
        ' the user can pick another name.
        If Path.GetFileNameWithoutExtension(sfdProfile.FileName).Contains("-") Then
            XtraMessageBox.Show("Invalid Character ""-""")
            e.Cancel = True
        End If
    End Sub

    Private Sub BtnTestRevQ_Click(sender As Object, e As EventArgs) Handles BtnTestRevQ.Click
        Try
            ' Unlike the other tests, this one reuses the current Con and replaces only its
            ' connection object with a RevQCon.
            Con.DConnection.Connection = New RevQCon
            ' The server URL is set with ChangeUrl before TestCredentials, so the credentials are
            ' checked against the typed server.
            DirectCast(Con.DConnection.Connection, RevQCon).ChangeUrl(TxtRevQServer.Text)
            Dim resp As RevQWebServiceResponse = DirectCast(Con.DConnection.Connection, RevQCon).TestCredentials(TxtRevQUsername.Text, TxtRevQPassword.Text, TxtRevQOrganization.Text)
            ' Only the OK status counts as a pass. Any other status shows the message returned by
            ' the service.
            If resp.Status = RevQWebServiceResponse.StatusEnum.OK Then
                XtraMessageBox.Show("Connection Passed")
            Else
                XtraMessageBox.Show(resp.Message)
            End If
        Catch ex As Exception
            DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub BtnDeepSeeTestConnection_Click(sender As Object, e As EventArgs) Handles BtnDeepSeeTestConnection.Click
        Try
            ' The server text is joined directly to "Info/Cubes" with no separator, so the server
            ' box must end with a slash for the path to form correctly.
            Dim request As WebRequest = WebRequest.Create(TxtDeepSeeServer.Text & "Info/Cubes")
            ' Set the Method property of the request to POST.
            request.Method = "POST"

            ' Basic authentication sends "user:password" as ASCII bytes encoded in Base64. ASCII
            ' encoding turns non-ASCII characters into '?', so credentials containing them will
            ' not match.
            request.Headers.Add(HttpRequestHeader.Authorization, "Basic " &
        Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(TxtDeepSeeUserName.Text & ":" & TxtDeepSeePassword.Text)))

            ' Create POST data and convert it to a byte array.
            Dim postData As String = "This is a test that posts this string to a Web server."
            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(postData)
            ' Set the ContentType property of the WebRequest.
            request.ContentType = "application/x-www-form-urlencoded"

            ' Set the ContentLength property of the WebRequest.
            request.ContentLength = byteArray.Length
            ' The Using blocks close each stream and the response.
            Using dataStream As Stream = request.GetRequestStream()
                ' Write the data to the request stream.
                dataStream.Write(byteArray, 0, byteArray.Length)
            End Using
            ' Get the response.
            Using response As WebResponse = request.GetResponse()

                ' Get the stream containing content returned by the server.
                Using dataStream As Stream = response.GetResponseStream()
                    ' Open the stream using a StreamReader for easy access.
                    Using reader As New StreamReader(dataStream)
                        ' Read the content.
                        Dim responseFromServer As String = reader.ReadToEnd()
                    End Using
                End Using
            End Using
            ' A pass only requires the request and response to complete without an exception. The
            ' body that was read is not checked.
            XtraMessageBox.Show("Connection Passed")
        Catch ex As Exception
            XtraMessageBox.Show(ex.Message)
        End Try


    End Sub

    Private Sub BtnResolveHostIP_Click(sender As Object, e As EventArgs) Handles BtnResolveHostIP.Click
        Dim port As String
        Try
            port = txtPortSQLOracleCache.Text
            If port = "" Then port = "1972"
            ' The form values are copied into the existing Con.DConnection, with the same 1972
            ' port default used by the InterSystems tests.
            Con.DConnection.Server = txtServerSQLOracleCache.Text
            Con.DConnection.Port = port
            Con.DConnection.Database = txtDatabaseSQLOracleCache.Text
            Con.DConnection.TLSSSL = ChkSSLTLS.Checked
            Con.DConnection.UserName = txtUsernameSQLOracleCache.Text
            Con.DConnection.Password = txtPasswordSQLOracleCache.Text
            ' UseDataServiceConnector is turned on so that DataServiceResolveHost receives a
            ' connection marked for the data service connector.
            Con.DConnection.UseDataServiceConnector = True


            Dim result As StandardQueryResult
            result = DataServiceResolveHost(Con)
            ' Only a result message equal to "Success" (case-insensitive here) counts as a pass.
            ' Any other message is shown as it is.
            If result.Message = "Success" Then
                XtraMessageBox.Show("Connection Passed")
            Else
                XtraMessageBox.Show(result.Message)
            End If

        Catch ex As Exception
            XtraMessageBox.Show(ex.Message)
        End Try


    End Sub

#End Region
    REM quanevo connections
#Region "QuaneVo"
    Private Sub BtnRefreshWRConnections_Click(sender As Object, e As EventArgs) Handles BtnRefreshWRConnections.Click
        Dim wrConnection As New ConnectionSchema
        Try
            ' The list is cleared first, so a failed refresh leaves the combo empty rather than
            ' showing profiles from an earlier server.
            CmbWRConnections.Properties.Items.Clear()
            wrConnection.ConnectionName = ConnectionName
            Dim response As String
            Try
                ' Errors while copying the form values are logged with code 14160, and the handler
                ' still goes on to try the connection with whatever values were set.
                wrConnection.DConnection.APIKey = TxtQuaneVoValue.EditValue
                wrConnection.DConnection.Server = TxtWRURL.EditValue
                wrConnection.DConnection.UserName = TxtWRUsername.EditValue
                wrConnection.DConnection.Password = TxtWRPassword.EditValue
                wrConnection.DConnection.Trusted = ChkWRAD.Checked
                ' SelectedProduct records whether the API key box is checked.
                wrConnection.DConnection.SelectedProduct = ChkWRUseAPIKey.Checked
            Catch ex As Exception
                GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Error creating connection. " & ex.Message, False, "BtnRefreshWRConnections", "Error", 14160, wrConnection, Nothing)
            End Try


            ' One trailing slash is removed, so "srv/" becomes "srv" and "srv//" becomes "srv/".
            If wrConnection.DConnection.Server.EndsWith("/") Then
                wrConnection.DConnection.Server = wrConnection.DConnection.Server.Substring(0, wrConnection.DConnection.Server.Length - 1)
            End If

            ' The first call passes True. If the service answers "MFA", the call is repeated once
            ' with False, and the second answer is the one reported.
            response = WRServices.WROpenConnection(wrConnection, True)
            If response = "MFA" Then
                response = WRServices.WROpenConnection(wrConnection, False)
            End If


            ' On success the open is logged with code 1, and every profile name from
            ' WRViewConnections is added to the combo in the order returned.
            If response = "Success" Then
                WriteLog(ProcessID, CQVFileName, "Opened Connection To QuaneVo.", False, "OpenConnection", "Success", 1, wrConnection, Nothing)
                Dim profiles As List(Of String) = WRServices.WRViewConnections(wrConnection)

                For Each iProfile In profiles
                    CmbWRConnections.Properties.Items.Add(iProfile)
                Next


            Else
                XtraMessageBox.Show(response)

            End If
        Catch ex As Exception
            ' Any later failure, including opening the connection or listing profiles, is logged
            ' with code 14161 and shown to the user.
            WriteLog(ProcessID, CQVFileName, "Error retriving connection profiles: " & ex.Message, False, "OpenConnection", "Error", 14161, wrConnection, Nothing)
            XtraMessageBox.Show("Error retriving connection profiles: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Prepares the connection exactly as the refresh handler does, but only reports the service
    ''' response and does not load profiles.
    ''' </summary>
    Private Sub TxtWRTestConnection_Click(sender As Object, e As EventArgs) Handles TxtWRTestConnection.Click
        Dim wrConnection As New ConnectionSchema
        Try
            wrConnection.ConnectionName = ConnectionName
            Dim response As String
            Try
                wrConnection.DConnection.APIKey = TxtQuaneVoValue.EditValue
                wrConnection.DConnection.Server = TxtWRURL.EditValue
                wrConnection.DConnection.UserName = TxtWRUsername.EditValue
                wrConnection.DConnection.Password = TxtWRPassword.EditValue
                wrConnection.DConnection.Trusted = ChkWRAD.Checked
                wrConnection.DConnection.SelectedProduct = ChkWRUseAPIKey.Checked
            Catch ex As Exception
                GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Error creating connection. " & ex.Message, False, "TxtWRTestConnection", "Error", 14160, wrConnection, Nothing)
            End Try


            If wrConnection.DConnection.Server.EndsWith("/") Then
                wrConnection.DConnection.Server = wrConnection.DConnection.Server.Substring(0, wrConnection.DConnection.Server.Length - 1)
            End If

            response = WRServices.WROpenConnection(wrConnection, True)
            If response = "MFA" Then
                response = WRServices.WROpenConnection(wrConnection, False)
            End If


            ' Both branches show the response text, so success appears as "Success" rather than
            ' "Connection Passed".
            If response = "Success" Then

                XtraMessageBox.Show(response)


            Else
                XtraMessageBox.Show(response)

            End If
        Catch ex As Exception
            ' The inner exception message is appended because the outer message alone often lacks
            ' the cause of a failed service call.
            Dim msg As String = ex.Message
            If ex.InnerException IsNot Nothing Then
                msg = msg & " " & ex.InnerException.Message
            End If
            WriteLog(ProcessID, CQVFileName, "Error: " & msg, False, "OpenConnection", "Error", 14161, wrConnection, Nothing)
            XtraMessageBox.Show("Error: " & msg)
        End Try
    End Sub

    Private Sub ChkWRAD_CheckedChanged(sender As Object, e As EventArgs) Handles ChkWRAD.CheckedChanged

        Try
            ' Checking the box disables the username and password boxes. Their values are still
            ' read by the QuaneVo handlers, with Trusted set from this box.
            If ChkWRAD.Checked = True Then
                TxtWRUsername.Enabled = False
                TxtWRPassword.Enabled = False
            Else
                TxtWRUsername.Enabled = True
                TxtWRPassword.Enabled = True
            End If
        Catch ex As Exception

        End Try

    End Sub
#End Region

End Class
