' Backs the logon wizard's connection-test buttons and a few input toggles for MySQL, ODBC DSN, U2
' UniVerse, Oracle and two web services. Each database test builds a connection string from the
' form's text boxes, opens and then closes a connection held in MyConnectionSchema.DConnection,
' and shows either "Connection Successful" or the exception message. The MySQL, ODBC and U2 tests
' also leave their string in MyConnectionString, which this partial class shares with other code.
' The two web-service tests count as successful only once a response has been parsed, and they
' report separately when it holds no rows.
Imports System.Diagnostics
Imports DevExpress.XtraEditors
Imports Newtonsoft.Json
Imports System.Data.Odbc
Imports VDM

Namespace VDM
Partial Public Class LogonWizard : Inherits XtraForm

    ''' <summary>
    ''' Holds the connection being tested; the ODBC, U2 and Oracle handlers replace it with a new
    ''' ConnectionSchema on each click.
    ''' </summary>
    Dim MyConnectionSchema As ConnectionSchema

    Friend WithEvents TxtACEServer As DevExpress.XtraEditors.TextEdit
    Friend WithEvents TxtACECustomerID As DevExpress.XtraEditors.TextEdit

#Region "Button Events --------------------------------------------------------------------"


    Private Sub BtnTestConnectionKatabat_Click(sender As Object, e As EventArgs) Handles btnTestConnectionKatabat.Click
        ' This handler reuses the existing MyConnectionSchema rather than creating one, so the
        ' field must already be assigned; this line also runs before the Try.
        MyConnectionSchema.DConnection.Connection = New MySql.Data.MySqlClient.MySqlConnection

        Try

            ' An empty port falls back to 3306; "3307" becomes 3307UI. Non-numeric text makes
            ' CUInt throw, which the Catch shows as a message.
            MyConnectionString = (New MySql.Data.MySqlClient.MySqlConnectionStringBuilder With {.UserID = txtUsernameKatabat.Text, .Password = txtPasswordKatabat.Text, .Database = txtDatabaseKatabat.Text, .Server = txtServerKatabat.Text, .Port = If(txtPortKatabat.Text = "", 3306UI, CUInt(txtPortKatabat.Text))}).ConnectionString
            MyConnectionSchema.DConnection.Connection.ConnectionString = MyConnectionString
            MyConnectionSchema.DConnection.Connection.Open()
            MyConnectionSchema.DConnection.Connection.Close()

            Dim result = XtraMessageBox.Show("Connection Successful")
        Catch ex As Exception
            Dim errorMsg As String = ex.Message
            ' Adds the inner exception's message on a new line, because the outer message alone
            ' may not give the cause.
            If ex.InnerException IsNot Nothing Then errorMsg += vbCrLf & ex.InnerException.Message
            Dim result = XtraMessageBox.Show(errorMsg)
        End Try
    End Sub

    Private Sub BtnRefreshListSnowflake_Click(sender As Object, e As EventArgs) Handles BtnRefreshListSnowflake.Click
        ' Reloads the DSN choices so that a data source added in the ODBC administrator can be
        ' picked without reopening the form.
        PopulateDSN()

    End Sub

    Private Sub BtnNewDSNSnowflake_Click(sender As Object, e As EventArgs) Handles BtnNewDSNSnowflake.Click

        Try


            ' Takes the last backslash-separated segment of the executable path, so
            ' "C:\Apps\VDM.exe" gives "VDM.exe".
            Dim arr As String() = Split(Application.ExecutablePath, "\", -1, CompareMethod.Text)
            Dim ShortAppPath As String = arr(arr.Count - 1)

            ' Starts the Windows ODBC Data Source Administrator from the system folder; any
            ' exception raised here is ignored by the empty Catch.
            Dim proc = Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.System) & "\odbcad32.exe")

        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnTestConnectionSnowflake_Click(sender As Object, e As EventArgs) Handles BtnTestConnectionSnowflake.Click
        MyConnectionSchema = New ConnectionSchema
        MyConnectionSchema.DConnection.Connection = New Odbc.OdbcConnection

        Try

            ' The string is assembled from the form's values; DSN "SF", user "a" and password "b"
            ' give "DSN=SF;Uid=a;Pwd=b;".
            MyConnectionString = "DSN=" & CmbDSNSnowflake.Text & ";Uid=" & TxtUsernameSnowflake.Text & ";Pwd=" & TxtPasswordSnowflake.Text & ";"
            MyConnectionSchema.DConnection.Connection.ConnectionString = MyConnectionString
            MyConnectionSchema.DConnection.Connection.Open()
            MyConnectionSchema.DConnection.Connection.Close()

            Dim result = XtraMessageBox.Show("Connection Successful")
        Catch ex As Exception
            XtraMessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub BtnTestConnectionRocketU2_Click(sender As Object, e As EventArgs) Handles BtnTestConnectionRocketU2.Click
        MyConnectionSchema = New ConnectionSchema
        MyConnectionSchema.DConnection.Connection = New U2.Data.Client.U2Connection

        Try
            Dim RocketConnection As New U2.Data.Client.U2ConnectionStringBuilder

            RocketConnection.UserID = TxtUsernameRocketU2.Text
            RocketConnection.Password = TxtPasswordRocketU2.Text
            RocketConnection.Server = TxtServerRocketU2.Text
            RocketConnection.Database = TxtDatabaseRocketU2.Text
            ' The server type is fixed to UNIVERSE. With pooling off, Open makes a real new
            ' connection instead of taking one from a pool.
            RocketConnection.ServerType = "UNIVERSE"
            RocketConnection.Pooling = False

            MyConnectionString = RocketConnection.ToString

            MyConnectionSchema.DConnection.Connection.ConnectionString = MyConnectionString
            MyConnectionSchema.DConnection.Connection.Open()
            MyConnectionSchema.DConnection.Connection.Close()

            Dim result = XtraMessageBox.Show("Connection Successful")
        Catch ex As Exception
            XtraMessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub BtnTestConnectionOracle_Click(sender As Object, e As EventArgs) Handles BtnTestConnectionOracle.Click
        MyConnectionSchema = New ConnectionSchema

        MyConnectionSchema.DConnection.Connection = New Oracle.ManagedDataAccess.Client.OracleConnection

        Try

            Dim OracleConnectionString As New Oracle.ManagedDataAccess.Client.OracleConnectionStringBuilder

            ' Waits up to 30 seconds before the open attempt fails.
            OracleConnectionString.ConnectionTimeout = 30
            OracleConnectionString.UserID = TxtUserNameOracle.Text
            OracleConnectionString.Password = TxtPasswordOracle.Text
            OracleConnectionString.DataSource = TxtDataSourceOracle.Text
            ' The Oracle string is passed straight to the connection and, unlike the other tests,
            ' is not stored in MyConnectionString.
            MyConnectionSchema.DConnection.Connection.ConnectionString = OracleConnectionString.ConnectionString
            MyConnectionSchema.DConnection.Connection.Open()
            MyConnectionSchema.DConnection.Connection.Close()

            Dim result = XtraMessageBox.Show("Connection Successful")
        Catch ex As Exception
            XtraMessageBox.Show(ex.Message)
        End Try
    End Sub

#End Region

    Private Sub ChkWRUseAPIKey_CheckedChanged(sender As Object, e As EventArgs) Handles ChkWRUseAPIKey.CheckedChanged


        ' When an API key is used, the same two text boxes take the authorization code and the
        ' business partner ID, so only their labels change.
        If ChkWRUseAPIKey.Checked Then
            LblWRUserName.Text = "API Authorization Code"
            LblWRPassword.Text = "Business Partner ID"
        Else
            LblWRUserName.Text = "Username"
            LblWRPassword.Text = "Password"
        End If

    End Sub

    Private Sub BtnACETestConnection_Click(sender As Object, e As EventArgs) Handles BtnACETestConnection.Click
        Try

            Dim wc As New Net.WebClient()
            wc.Encoding = System.Text.Encoding.UTF8

            wc.QueryString = New System.Collections.Specialized.NameValueCollection

            wc.QueryString.Add("aceReport", TxtACEReportName.Text)
            wc.QueryString.Add("apiAuthorizationCode", TxtACEAPIKey.Text)
            wc.QueryString.Add("businessPartnerID", TxtACECustomerID.Text)
            wc.QueryString.Add("environment", "Test")
            wc.QueryString.Add("xmlString", "Test")
            ' Wraps the parameter text in XML with a space on each side, so "2020-01-01" is sent
            ' as "<from_date> 2020-01-01 </from_date>".
            wc.QueryString.Add("strParameter", "<parameter><from_date> " & TxtParameter.Text & " </from_date></parameter>")

            ' Sends a POST to the address typed in TxtACEServer, with the values above attached as
            ' the WebClient query string.
            Dim response = wc.UploadData(TxtACEServer.Text, "POST", System.Text.Encoding.UTF8.GetBytes(wc.QueryString.ToString))

            Dim jsondestring = wc.Encoding.GetString(response)

            ' ObjJson is typed Object, so the "data" lookup and the Children calls below are
            ' resolved by late binding at run time. A missing key or non-JSON text throws and ends
            ' up in the Catch.
            Dim ObjJson = JsonConvert.DeserializeObject(jsondestring)

            Dim ObjData = ObjJson("data")

            Dim dt As DataTable = New DataTable()
            'First Column
            For Each o1 In ObjData.Children
                For Each o2 In o1.Children
                    dt.Columns.Add(o2.Name)
                Next
                ' Column names come only from the first element of "data"; for example,
                ' [{"a":1,"b":2},{"a":3,"b":4}] gives columns a and b and two rows.
                Exit For
            Next

            For Each o1 In ObjData.Children
                Dim dr As DataRow = dt.NewRow()
                Dim i As Integer = 0
                For Each o2 In o1.Children
                    ' Values are placed by position rather than by name, so each element's
                    ' properties must follow the first element's order. An element with extra
                    ' properties throws when i goes past the last column.
                    dr(i) = o2.Value.Value
                    i = i + 1
                Next
                dt.Rows.Add(dr)
            Next

            ' A response with no rows still counts as reaching the service, but it gets a separate
            ' message.
            If dt.Rows.Count > 0 Then
                XtraMessageBox.Show("Connection Successful")
            Else
                Dim result = XtraMessageBox.Show("Connection Successful but no Data")
            End If

        Catch ex As Exception

            Dim result = XtraMessageBox.Show(ex.Message)

        End Try
    End Sub

    Private Sub BtnDatasentTestConnection_Click(sender As Object, e As EventArgs) Handles BtnDatasentTestConnection.Click

        Try
            ' Treats a result whose Count is zero as a working connection with no data.
            Dim result = DatasentWebservice.ValidateResponse(TxtDatasentServer.Text)

            If result.Count > 0 Then
                XtraMessageBox.Show("Connection Successful")
            Else
                Dim reply = XtraMessageBox.Show("Connection Successful but no Data")
            End If
        Catch ex As Exception
            Dim reply = XtraMessageBox.Show(ex.Message)
        End Try

    End Sub

    Private Sub ChkSaveAsConnectionProfile_CheckedChanged(sender As Object, e As EventArgs) Handles chkSaveAsConnectionProfile.CheckedChanged
        ' The profile name can only be edited while saving as a profile is checked.
        If chkSaveAsConnectionProfile.Checked Then
            TxtConnectionProfileName.Enabled = True
        Else
            TxtConnectionProfileName.Enabled = False
        End If
    End Sub

    Private Sub TxtConnectionProfileName_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TxtConnectionProfileName.KeyPress
        ' Lets through letters, digits, underscore and control keys such as Backspace; setting
        ' Handled discards any other typed character.
        If Not Char.IsLetterOrDigit(e.KeyChar) AndAlso Not e.KeyChar = "_"c AndAlso Not Char.IsControl(e.KeyChar) Then
            e.Handled = True
        End If
    End Sub

End Class
End Namespace
