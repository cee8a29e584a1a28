' Event handlers for the logon wizard's connection-test buttons and a few input controls. Each
' database test builds a connection string from that platform's text boxes and assigns it to a new
' provider connection held in Con.DConnection. It then opens and at once closes the connection,
' and shows either "Connection Passed" or the exception message. The MySQL, ODBC and U2 tests also
' keep the string in DBconnection, while the Oracle test does not. The two web-based tests count
' the rows or sources a request returns, and the rest of the handlers relabel credential fields
' and control the profile-name box.
Option Compare Text
Imports System.Net
Imports DevExpress.XtraEditors

Partial Public Class LogonWizard
    Inherits DevExpress.XtraEditors.XtraForm


#Region " Private Data "
#End Region


#Region " Events "
    Private Sub BtnTestConnectionKatabat_Click(sender As Object, e As EventArgs) Handles btnTestConnectionKatabat.Click
        ' Only the connection object is replaced here, so the existing Con instance is reused,
        ' unlike the other database tests, which create a new ConnectionSchema first.
        Con.DConnection.Connection = New MySql.Data.MySqlClient.MySqlConnection
        Try
            ' An empty port box falls back to 3306, and "3307" becomes 3307. A non-numeric entry
            ' such as "abc" makes CUInt throw, which lands in the Catch and shows the cast error.
            DBconnection = (New MySql.Data.MySqlClient.MySqlConnectionStringBuilder With {.Server = txtServerKatabat.Text, .Port = If(txtPortKatabat.Text = "", 3306UI, CUInt(txtPortKatabat.Text)), .Database = txtDatabaseKatabat.Text, .Password = txtPasswordKatabat.Text, .UserID = txtUsernameKatabat.Text}).ConnectionString
            Con.DConnection.Connection.ConnectionString = DBconnection
            ' A successful Open proves the server, port, database and credentials are accepted.
            ' Close follows at once, so no session stays open after the test.
            Con.DConnection.Connection.Open()
            Con.DConnection.Connection.Close()
            XtraMessageBox.Show("Connection Passed")
        Catch ex As Exception
            Dim ExM As String = ex.Message
            ' Driver errors often carry the useful detail in the inner exception, so its message
            ' is appended after a space.
            If Not ex.InnerException Is Nothing Then
                ExM &= " " & ex.InnerException.Message
            End If
            XtraMessageBox.Show(ExM)
        End Try
    End Sub


    Private Sub BtnRefreshListSnowflake_Click(sender As Object, e As EventArgs) Handles BtnRefreshListSnowflake.Click
        DsnLookup()
    End Sub

    Private Sub BtnNewDSNSnowflake_Click(sender As Object, e As EventArgs) Handles BtnNewDSNSnowflake.Click
        Try
            ' The split path and appPath are computed but not used by the launch below.
            Dim strApplicationPath() As String = Split(Application.ExecutablePath, "\")
            Dim appPath As String = strApplicationPath(strApplicationPath.Count - 1)

            ' This starts the Windows ODBC Data Source Administrator from the system folder so the
            ' user can add a DSN. Any launch failure is swallowed silently.
            Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.System) & "\odbcad32.exe")
        Catch ex As Exception

        End Try
    End Sub


    Private Sub BtnTestConnectionSnowflake_Click(sender As Object, e As EventArgs) Handles BtnTestConnectionSnowflake.Click
        Con = New ConnectionSchema
        Con.DConnection.Connection = New System.Data.Odbc.OdbcConnection
        Try
            ' The DSN name comes from the combo box, and the DSN's driver settings supply
            ' everything else, so only the credentials are added here.
            DBconnection = "DSN=" & CmbDSNSnowflake.Text & "; UID=" & TxtUsernameSnowflake.Text & ";PWD=" & TxtPasswordSnowflake.Text & ";"
            Con.DConnection.Connection.ConnectionString = DBconnection
            Con.DConnection.Connection.Open()
            Con.DConnection.Connection.Close()
            XtraMessageBox.Show("Connection Passed")
        Catch ex As Exception
            XtraMessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub BtnTestConnectionRocketU2_Click(sender As Object, e As EventArgs) Handles BtnTestConnectionRocketU2.Click
        Con = New ConnectionSchema
        Con.DConnection.Connection = New U2.Data.Client.U2Connection
        Try
            Dim builder As New U2.Data.Client.U2ConnectionStringBuilder() With {
                .UserID = TxtUsernameRocketU2.Text,
                .Password = TxtPasswordRocketU2.Text,
                .Server = TxtServerRocketU2.Text,
                .Database = TxtDatabaseRocketU2.Text,
                .ServerType = "UNIVERSE",
                .Pooling = False
            }
            DBconnection = builder.ToString()

            Con.DConnection.Connection.ConnectionString = DBconnection
            Con.DConnection.Connection.Open()
            Con.DConnection.Connection.Close()
            XtraMessageBox.Show("Connection Passed")
        Catch ex As Exception
            XtraMessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub BtnTestConnectionOracle_Click(sender As Object, e As EventArgs) Handles BtnTestConnectionOracle.Click
        Con = New ConnectionSchema
        Con.DConnection.Connection = New Oracle.ManagedDataAccess.Client.OracleConnection
        Try
            Dim builder As New Oracle.ManagedDataAccess.Client.OracleConnectionStringBuilder()
            ' Open waits at most 30 seconds before failing with a timeout.
            builder.ConnectionTimeout = 30
            builder.UserID = TxtUserNameOracle.Text
            builder.Password = TxtPasswordOracle.Text
            builder.DataSource = TxtDataSourceOracle.Text
            Con.DConnection.Connection.ConnectionString = builder.ConnectionString
            Con.DConnection.Connection.Open()
            Con.DConnection.Connection.Close()
            XtraMessageBox.Show("Connection Passed")
        Catch ex As Exception
            XtraMessageBox.Show(ex.Message)
        End Try
    End Sub
    Private Sub ChkWRUseAPIKey_CheckedChanged(sender As Object, e As EventArgs) Handles ChkWRUseAPIKey.CheckedChanged
        ' In API-key mode, the same two boxes hold an application name and a key instead of a
        ' username and password.
        If ChkWRUseAPIKey.Checked = True Then
            LblWRUserName.Text = "Application Name"

            LblWRPassword.Text = "API Key"
        Else
            LblWRUserName.Text = "Username"

            LblWRPassword.Text = "Password"
        End If
    End Sub
    Private Sub BtnACETestConnection_Click(sender As Object, e As EventArgs) Handles BtnACETestConnection.Click
        Try
            Using client As New System.Net.WebClient
            client.Encoding = System.Text.Encoding.UTF8
            client.QueryString = New System.Collections.Specialized.NameValueCollection()
            ' WebClient appends these entries as the query string of the request. The request asks
            ' the report service to generate a custom report that lists base tables through the
            ' user's parameter name.
            client.QueryString.Add("identifier", TxtACEReportName.Text)
            client.QueryString.Add("apiKey", TxtACEAPIKey.Text)
            client.QueryString.Add("customerID", TxtACECustomerID.Text)
            client.QueryString.Add("type", "CUSTOM")
            client.QueryString.Add("generate", "true")
            client.QueryString.Add("params", "%5B{""name"":""" & TxtParameter.Text & """,""value"":""SELECT TABLE_SCHEMA, TABLE_NAME, TABLE_TYPE FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE = 'BASE TABLE'""}%5D")

            Dim response As Byte() = client.UploadData(TxtACEServer.Text, "POST", System.Text.Encoding.UTF8.GetBytes(client.QueryString.ToString()))
            Dim myJsonData As String = client.Encoding.GetString(response)
            ' The response is parsed without a fixed type, and "rows" is read from the resulting
            ' JSON object through late binding.
            Dim ACEReportsResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(myJsonData)
            Dim results = ACEReportsResponse("rows")
            Dim CustomDT As New DataTable
            ' Column names come only from the property names of the first row, and Exit For stops
            ' after it. If there are no rows, the table has no columns.
            For Each k In results.Children
                For Each v In k.Children
                    CustomDT.Columns.Add(v.Name)
                Next
                Exit For
            Next
            For Each item In results.Children()
                Dim CustomRow As DataRow
                CustomRow = CustomDT.NewRow
                Dim h As Integer = 0
                ' Values are written by position, so each row's properties are assumed to follow
                ' the first row's order. A row with extra properties throws and is reported as an
                ' error.
                For Each i In item.Children
                    CustomRow(h) = i.First.Value
                    h += 1
                Next
                CustomDT.Rows.Add(CustomRow)
            Next

            ' A successful call with no rows still counts as reachable, but it gets its own
            ' message so an empty report isn't taken as a pass.
            If CustomDT.Rows.Count > 0 Then
                XtraMessageBox.Show("Connection Passed")
            Else
                XtraMessageBox.Show("Connection recieved no errors, but returned 0 test results.")
            End If
            End Using
        Catch ex As Exception
            XtraMessageBox.Show(ex.Message)
        End Try
    End Sub
    Private Sub BtnDatasentTestConnection_Click(sender As Object, e As EventArgs) Handles BtnDatasentTestConnection.Click
        Try
            ' Only the count of returned sources matters here, and the list itself is discarded.
            Dim DataSources As List(Of DataSent_M.SourceInfo) = DataSent_M.GetSources(TxtDatasentServer.Text)
            If DataSources.Count > 0 Then
                XtraMessageBox.Show("Connection Passed")
            Else
                XtraMessageBox.Show("Connection recieved no errors, but returned 0 test results.")
            End If
        Catch ex As Exception
            XtraMessageBox.Show(ex.Message)
        End Try
    End Sub

#End Region

    Private Sub chkSaveAsConnectionProfile_CheckedChanged(sender As Object, e As EventArgs) Handles chkSaveAsConnectionProfile.CheckedChanged
        ' The profile name can only be typed while saving as a profile is checked.
        If chkSaveAsConnectionProfile.Checked Then
            TxtConnectionProfileName.Enabled = True
        Else
            TxtConnectionProfileName.Enabled = False
        End If
    End Sub
    Private Sub TxtConnectionProfileName_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TxtConnectionProfileName.KeyPress
        ' Only letters, digits, underscore and control keys such as Backspace get through. For
        ' example, "-" or a space is swallowed.
        If Char.IsLetterOrDigit(e.KeyChar) = False AndAlso e.KeyChar <> "_"c AndAlso Char.IsControl(e.KeyChar) = False Then
            e.Handled = True
        End If
    End Sub
End Class
