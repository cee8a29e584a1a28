' Connection-test handlers for a logon wizard form. Each builds a connection or request from the
' wizard's fields, tries it, and shows either success or the error text in a message box. Most
' handlers put a fresh ConnectionSchema into the shared CurrentConnection field before testing.
' The RevQ and host-resolve handlers instead write into whatever CurrentConnection already holds,
' so their values stay there afterwards. The QuaneVo handlers use a local schema and retry the
' username lookup with the flag False when the first call returns "NotAuthorized". Option Compare
' Text makes every plain string "=" here case-insensitive, including that "NotAuthorized" check.
Option Compare Text

Imports System.Data.Odbc
Imports DevExpress.XtraEditors
Imports System.IO
Imports System.Data.OleDb
Imports System.Net
Imports System.Text
Imports VDM.Web_Integration
Imports System.ComponentModel
Imports VDM.ConfigFile
Imports VDM.ValidationExceptions
Imports VDM.EMAIL
Imports VDM.Generate_Scheduler
Imports VDM.FTP_Setup
Imports System.IO.Path
Imports System.Environment
Imports VDM.RevQService

Namespace VDM
Partial Public Class LogonWizard
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Tests an ODBC DSN by opening and at once closing a new OdbcConnection. The platform
    ''' selection only gates the test; its value is not part of the connection string.
    ''' </summary>
    Private Sub btnTestConnectionSelectPlatform_Click(sender As Object, e As EventArgs)
        CurrentConnection = New ConnectionSchema
        CurrentConnection.DConnection.Connection = New OdbcConnection
        Try
            ' An empty platform stops the test before any connection string is built, and focus
            ' returns to the combo.
            If cmbPlatform.Text = "" Then
                Dim dr As DialogResult = XtraMessageBox.Show("Please select a platform")
                cmbPlatform.Focus()
                Exit Sub
            End If
            ' The string is also stored in the shared ConnectionString field, so it stays there
            ' even when Open fails. For example, DSN "Sales", user "u" and password "p" give
            ' "DSN=Sales;UID=u;PWD=p;".
            ConnectionString = "DSN=" & cmbDSNSelectPlatform.Text & ";" & "UID=" & txtUsernameSelectPlatform.Text & ";" & "PWD=" & txtPasswordSelectPlatform.Text & ";"
            CurrentConnection.DConnection.Connection.ConnectionString = ConnectionString
            ' Success only means the driver accepted the DSN and credentials; no connection is
            ' left open.
            CurrentConnection.DConnection.Connection.Open()
            CurrentConnection.DConnection.Connection.Close()
            XtraMessageBox.Show("Connection Succeeded")


        Catch ex As Exception
            Dim dr As DialogResult = XtraMessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Tests an Access file with a provider chosen by extension. The check upper-cases the path
    ''' first, so "C:\data\a.Accdb" uses ACE 12.0, while ".mdb" or any other ending falls back to
    ''' Jet 4.0.
    ''' </summary>
    Private Sub btnTestConnectionAccess_Click(sender As Object, e As EventArgs)
        Try
            CurrentConnection = New ConnectionSchema
            CurrentConnection.DConnection.Connection = New OleDbConnection
            If txtDatabaseAccess.Text.ToString.ToUpper().EndsWith(".ACCDB") Then
                CurrentConnection.DConnection.Connection.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & txtDatabaseAccess.Text & ";"
            Else
                CurrentConnection.DConnection.Connection.ConnectionString = "PROVIDER=Microsoft.Jet.OLEDB.4.0;DATA SOURCE=" & txtDatabaseAccess.Text & ";"
            End If
            CurrentConnection.DConnection.Connection.Open()
            CurrentConnection.DConnection.Connection.Close()
            XtraMessageBox.Show("Connection Succeeded")
        Catch ex As Exception
            Dim dr As DialogResult = XtraMessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' ADO takes the DSN, user and password as three separate Open arguments rather than one
    ''' connection string.
    ''' </summary>
    Private Sub btnTestConnectionADO_Click(sender As Object, e As EventArgs)
        CurrentConnection = New ConnectionSchema
        CurrentConnection.DConnection.Connection = New ADODB.Connection
        Try
            CurrentConnection.DConnection.Connection.Open(cmbDSNAdo.Text, txtUsernameADO.Text, txtPasswordADO.Text)
            CurrentConnection.DConnection.Connection.Close()
            XtraMessageBox.Show("Connection Succeeded")
        Catch ex As Exception
            Dim dr As DialogResult = XtraMessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the installed data sources, for example after a DSN is added through the ODBC
    ''' administrator.
    ''' </summary>
    Private Sub btnRefreshListADO_Click(sender As Object, e As EventArgs)
        GetInstalledDataSources()
    End Sub

    ''' <summary>
    ''' Starts odbcad32.exe from the Windows System folder so the user can create a DSN. Any failure
    ''' to start it is swallowed without a message.
    ''' </summary>
    Private Sub btnNewDSNAdo_Click(sender As Object, e As EventArgs)
        Try
            Dim AppFolderList() As String = Split(Application.ExecutablePath, "\", -1, CompareMethod.Text)
            Dim appfolder As String = AppFolderList(AppFolderList.Count - 1)
            Dim p1 As Process
            p1 = Process.Start(Environment.GetFolderPath(SpecialFolder.System) & "\odbcad32.exe")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Rejects a profile name whose base name contains "backup" in any case. Only the file name
    ''' without extension is checked, so "MyBackup1.xml" is refused but a folder named "backups" is
    ''' not. Setting e.Cancel keeps the save dialog open.
    ''' </summary>
    Private Sub sfdProfile_FileOk(sender As Object, e As CancelEventArgs) Handles sfdProfile.FileOk
        If (GetFileNameWithoutExtension(sfdProfile.FileName).IndexOf("backup", StringComparison.OrdinalIgnoreCase) >= 0) Then
            Dim re As DialogResult = XtraMessageBox.Show("Don't use the term 'backup' as part of your file name")
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Tests RevQ credentials through the web service's TestCredentials call. A non-success status
    ''' shows the service's own message instead of an exception.
    ''' </summary>
    Private Sub BtnTestRevQ_Click(sender As Object, e As EventArgs)
        Try
            ' Unlike the other tests, no new ConnectionSchema is created here, so this needs
            ' CurrentConnection to already hold one; otherwise the Catch shows the resulting
            ' error.
            CurrentConnection.DConnection.Connection = New RevQWebService
            ' ServicePointManager's callback is process-wide, so this certificate check also
            ' applies to later HTTPS requests from this process.
            ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf Web_Utilities.ValidateServerCertificate)
            CurrentConnection.DConnection.Connection.Url = TxtRevQServer.Text
            Dim response As WebServiceResponse = CType(CurrentConnection.DConnection.Connection, RevQWebService).TestCredentials(TxtRevQUsername.Text, TxtRevQPassword.Text, TxtRevQOrganization.Text)
            If (response.Status = StatusCode.Success) Then
                Dim re As DialogResult = XtraMessageBox.Show("Connection Succeeded")
            Else
                Dim re As DialogResult = XtraMessageBox.Show(response.Message)
            End If


        Catch ex As Exception
            Dim re As DialogResult = XtraMessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub BtnDeepSeeTestConnection_Click(sender As Object, e As EventArgs)
        Try
            ' Posts to a fixed DeepSee endpoint under the entered server. Basic auth is built by
            ' hand as base64 of "user:password" in ASCII; "u:p" becomes "Basic dTpw".
            Dim request As WebRequest = HttpWebRequest.Create(TxtDeepSeeServer.Text & "/api/deepsee/v1/AAAA/multidimensional/BBBB")
            request.Method = "POST"
            request.Headers.Add(HttpRequestHeader.Authorization, "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(TxtDeepSeeUserName.Text & ":" & TxtDeepSeePassword.Text)))
            Dim postdata As String = "{""Nora"":""Vale"",""Tess"":""Ford"",""jsonNotationMultidimensionalSource"":{""mdProperties"":{""provider"":""DeepSee""}}}"
            ' ContentLength must be the UTF-8 byte count, not the character count, or the request
            ' body would be cut short or rejected.
            Dim postreqstream() As Byte = System.Text.Encoding.UTF8.GetBytes(postdata)
            request.ContentType = "application/json"
            request.ContentLength = postreqstream.Length
            Dim requestStream As Stream = request.GetRequestStream()
            requestStream.Write(postreqstream, 0, postreqstream.Length)
            requestStream.Close()

            ' GetResponse throws on an HTTP error status, so a failed login ends in the Catch. The
            ' body read below is discarded; receiving it is enough for success.
            Dim response As WebResponse = request.GetResponse()

            requestStream = response.GetResponseStream()
            Dim reader As StreamReader = New StreamReader(requestStream)
            Dim responseFromServer As String = reader.ReadToEnd()
            reader.Close()
            requestStream.Close()
            response.Close()
            XtraMessageBox.Show("Connection Succeeded")
        Catch ex As Exception
            XtraMessageBox.Show(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Tests through the data service connector. The field values are written onto the shared
    ''' CurrentConnection and stay there after the test.
    ''' </summary>
    Private Sub BtnResolveHostIP_Click(sender As Object, e As EventArgs) Handles BtnResolveHostIP.Click
        Try
            Dim port As String = txtPortSQLOracleCache.Text
            ' A blank port falls back to 1972.
            If port = "" Then
                port = "1972"
            End If
            CurrentConnection.DConnection.Server = txtServerSQLOracleCache.Text
            CurrentConnection.DConnection.Port = port
            CurrentConnection.DConnection.Database = txtDatabaseSQLOracleCache.Text
            CurrentConnection.DConnection.TLSSSL = ChkSSLTLS.Checked
            CurrentConnection.DConnection.UserName = txtUsernameSQLOracleCache.Text
            CurrentConnection.DConnection.Password = txtPasswordSQLOracleCache.Text
            ' This test always goes through the connector, whatever that flag held before.
            CurrentConnection.DConnection.UseDataServiceConnector = True
            CurrentConnection.DConnection.DataServiceConnector = TxtDataServiceConnector.Text
            CurrentConnection.DConnection.APIKey = TxtDataServiceAPIKey.Text
            Dim Response As StandardQueryResult = TestConnection(CurrentConnection)
            ' Success is recognised only by an exact, case-insensitive match with
            ' StandardSuccessMessage; any other text is shown as the error.
            If Response.Message = StandardSuccessMessage Then
                XtraMessageBox.Show("Connection Succeeded")
            Else
                XtraMessageBox.Show(Response.Message)
            End If
        Catch ex As Exception
            XtraMessageBox.Show(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Fills the QuaneVo connection combo with the usernames the server returns. The combo is
    ''' cleared first, so it stays empty after any failure.
    ''' </summary>
    Private Sub BtnRefreshWRConnections_Click(sender As Object, e As EventArgs) Handles BtnRefreshWRConnections.Click
        Dim CSTemp As New ConnectionSchema
        Try
            CmbWRConnections.Properties.Items.Clear()
            CSTemp.ConnectionName = ConnectionName
            ' A failure while copying the fields is only logged, and the lookup still runs with
            ' whatever was set before the error.
            Try
                CSTemp.DConnection.APIKey = TxtQuaneVoValue.EditValue
                CSTemp.DConnection.Server = TxtWRURL.EditValue
                CSTemp.DConnection.UserName = TxtWRUsername.EditValue
                CSTemp.DConnection.Password = TxtWRPassword.EditValue
                CSTemp.DConnection.Trusted = ChkWRAD.Checked
                CSTemp.DConnection.SelectedProduct = ChkWRUseAPIKey.Checked
            Catch ex As Exception
                Gen_WriteEventLogEntry(EventLog_Sources.VDM_Application, "", "There was an error setting the connection properties to retrieve Quanevo Connections Error: " & ex.Message, False, EventLog_Categories.VDM, "Error", Exception_EventIDs.Security_Error, CSTemp)
            End Try
            If CSTemp.DConnection.Server.EndsWith("/") Then
                CSTemp.DConnection.Server = CSTemp.DConnection.Server.Substring(0, CSTemp.DConnection.Server.Length - 1)
            End If
            ' The first lookup passes True. A "NotAuthorized" reply triggers one retry with False,
            ' and the list is fetched with GetUsernames only when the result is the success
            ' message.
            Dim wr_temp As String = GetUsernamesList(CSTemp, True)
            If wr_temp = "NotAuthorized" Then
                wr_temp = GetUsernamesList(CSTemp, False)
            End If

            If wr_temp = StandardSuccessMessage Then
                Gen_WriteEventLogEntry(EventLog_Sources.VDM_Application, EventLog_EventIDs.Connection_Validated, "Quanevo Connection is valid.", False, EventLog_Categories.VDM, StandardSuccessMessage, Exception_EventIDs.Success, CSTemp)
                Dim users As List(Of String) = GetUsernames(CSTemp)
                For Each user As String In users
                    CmbWRConnections.Properties.Items.Add(user)
                Next
            Else
                Dim dr As DialogResult = XtraMessageBox.Show(wr_temp)
            End If


        Catch ex As Exception
            Gen_WriteEventLogEntry(EventLog_Sources.VDM_Application, EventLog_EventIDs.Connection_Validated, "There was an error validating the Quanevo Connection. Error: " & ex.Message, False, EventLog_Categories.VDM, "Error", Exception_EventIDs.Error, CSTemp)
            Dim dr As DialogResult = XtraMessageBox.Show("There was an error validating the Quanevo Connection. Error: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the same lookup sequence as the refresh handler but only reports the outcome. Both
    ''' branches show the returned text, whether it is success or an error.
    ''' </summary>
    Private Sub TxtWRTestConnection_Click(sender As Object, e As EventArgs) Handles TxtWRTestConnection.Click
        Dim CSTemp As New ConnectionSchema
        Try
            CSTemp.ConnectionName = ConnectionName
            Dim wr_temp As String
            Try
                CSTemp.DConnection.APIKey = TxtQuaneVoValue.EditValue
                CSTemp.DConnection.Server = TxtWRURL.EditValue
                CSTemp.DConnection.UserName = TxtWRUsername.EditValue
                CSTemp.DConnection.Password = TxtWRPassword.EditValue
                CSTemp.DConnection.Trusted = ChkWRAD.Checked
                CSTemp.DConnection.SelectedProduct = ChkWRUseAPIKey.Checked

            Catch ex As Exception
                Gen_WriteEventLogEntry(EventLog_Sources.VDM_Application, "", "There was an error setting the connection properties to retrieve Quanevo Connections Error: " & ex.Message, False, EventLog_Categories.VDM, "Error", Exception_EventIDs.Security_Error, CSTemp)
            End Try
            If CSTemp.DConnection.Server.EndsWith("/") Then
                CSTemp.DConnection.Server = CSTemp.DConnection.Server.Substring(0, CSTemp.DConnection.Server.Length - 1)
            End If
            wr_temp = GetUsernamesList(CSTemp, True)
            If wr_temp = "NotAuthorized" Then
                wr_temp = GetUsernamesList(CSTemp, False)
            End If
            If wr_temp = StandardSuccessMessage Then
                Dim dr As DialogResult = XtraMessageBox.Show(wr_temp)
            Else
                XtraMessageBox.Show(wr_temp)
            End If
        Catch ex As Exception
            Dim ErrorMessage As String = ex.Message
            ' The inner exception's message is added after a space, so an outer "A" wrapping "B"
            ' is logged and shown as "A B".
            If ex.InnerException IsNot Nothing Then
                ErrorMessage = ErrorMessage & " " & ex.InnerException.Message
            End If
            Gen_WriteEventLogEntry(EventLog_Sources.VDM_Application, EventLog_EventIDs.Connection_Validated, "There was an error validating the Quanevo Connection. Error: " & ErrorMessage, False, EventLog_Categories.VDM, "Error", Exception_EventIDs.Error, CSTemp)
            XtraMessageBox.Show("There was an error validating the Quanevo Connection. Error: " & ErrorMessage)

        End Try
    End Sub

    ''' <summary>
    ''' Checking the AD box disables the username and password fields, and unchecking it enables
    ''' them again.
    ''' </summary>
    Private Sub ChkWRAD_CheckedChanged(sender As Object, e As EventArgs) Handles ChkWRAD.CheckedChanged
        Try
            If ChkWRAD.Checked Then
                ' Disabling the fields keeps their values, and the QuaneVo handlers still copy
                ' them into the schema.
                TxtWRUsername.Enabled = False
                TxtWRPassword.Enabled = False
            Else
                TxtWRUsername.Enabled = True
                TxtWRPassword.Enabled = True
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class
End Namespace
