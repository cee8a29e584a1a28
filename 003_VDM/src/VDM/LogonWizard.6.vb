' Handlers for the logon wizard form that open the Windows ODBC administrator, reload the lists of
' DSNs and OLE DB providers, pick an Access file, offer the Access engine installer and test
' database connections. Each connection test puts a new ConnectionSchema into pConnectionSchema,
' builds a connection string from the form's text boxes into the shared
' LGV1.SecureConnectionString, and then opens and closes a connection or calls a service check.
' Each test replaces what the previous test left in both places. Results and errors go to a
' DevExpress message box, but the launcher handlers swallow their errors silently. Option Compare
' Text makes every string comparison here ignore case, including the Select Case on the connection
' type.
Option Compare Text

Imports DevExpress.XtraBars
Imports System.IO.IsolatedStorage
Imports DevExpress.XtraEditors
Imports System.Data.SqlClient
Imports System.Net.Sockets
Imports CrystalDecisions
Imports Intersystems.Data.CacheTypes
Imports System.ComponentModel

Namespace VDM
Partial Public Class LogonWizard
    Inherits DevExpress.XtraEditors.XtraForm

  ''' <summary>
  ''' Holds the schema from the most recent connection test, because each test handler creates a new
  ''' one before building its connection.
  ''' </summary>
  Private pConnectionSchema As ConnectionSchema

  Friend WithEvents txtDatabaseAccess As DevExpress.XtraEditors.TextEdit
  Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
  Friend WithEvents ChkSSLTLS As DevExpress.XtraEditors.CheckEdit

  ''' <summary>
  ''' Starts odbcad32.exe from the system folder so a DSN can be added; the user then presses a
  ''' refresh button to reload the list. A failure to launch is ignored.
  ''' </summary>
  Private Sub btnAddDSN_Click(sender As Object, e As EventArgs) Handles btnAddDSN.Click
    Try
      Dim seps() As String = Split(Application.ExecutablePath, "\")
      Dim executable As String = seps(seps.Count - 1)
      Dim proc As Process = Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.System) & "\odbcad32.exe")
    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' Reloads the DSN list, for example after a DSN was added through the ODBC administrator.
  ''' </summary>
  Private Sub SimpleButton1_Click(sender As Object, e As EventArgs) Handles SimpleButton1.Click
    ReadAvailableDSNs()
  End Sub

  Private Sub btnNewDSNSelectPlatform_Click(sender As Object, e As EventArgs) Handles btnNewDSNSelectPlatform.Click
    Try
      Dim seps() As String = Split(Application.ExecutablePath, "\")
      Dim executable As String = seps(seps.Count - 1)
      Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.System) & "\odbcad32.exe")
    Catch ex As Exception

    End Try
  End Sub

  Private Sub btnRefreshDSNSelectPlatform_Click(sender As Object, e As EventArgs) Handles btnRefreshDSNSelectPlatform.Click
    ReadAvailableDSNs()
  End Sub

  ''' <summary>
  ''' Reloads the OLE DB provider list.
  ''' </summary>
  Private Sub btnRefreshOLEDB_Click(sender As Object, e As EventArgs) Handles btnRefreshOLEDB.Click
    ReadAvailableProviders()
  End Sub

  ''' <summary>
  ''' Lists .accdb files first and keeps an All Files choice; the dialog starts in
  ''' LGV1.Globals.DefaultViewDirectory.
  ''' </summary>
  Private Sub btnOpenAccessDatabase_Click(sender As Object, e As EventArgs)
    Try
      OpenFileDialog1.Filter = "MS-ACCESS Files (*.accdb)|*.accdb|All Files|*.*"
      OpenFileDialog1.InitialDirectory = LGV1.Globals.DefaultViewDirectory
      ' FileName is reset before showing the dialog. A cancelled dialog leaves the Access path box
      ' as it was.
      OpenFileDialog1.FileName = ""
      Dim retVal = OpenFileDialog1.ShowDialog
      If retVal = System.Windows.Forms.DialogResult.OK Then txtDatabaseAccess.Text = OpenFileDialog1.FileName
    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' The installer address depends on Environment.Is64BitProcess, not on the bitness of Windows, so
  ''' a 32-bit build on 64-bit Windows gets the 32-bit package that its process can load.
  ''' </summary>
  Private Sub btnDownloadAccessDatabaseEngine_Click(sender As Object, e As EventArgs)
    Try
      Dim frm As New Acces64BitInstall
      If Environment.Is64BitProcess Then
        frm.fileName = "https://download.microsoft.com/download/9/3/D/93D31D24-53D4-40B8-8522-C12614B41215/accessdatabaseengine_X64_2.0_3211.exe"
      Else
        frm.fileName = "https://download.microsoft.com/download/action.aspx?id=13255"
      End If
      frm.ShowDialog()
    Catch ex As Exception

    End Try
  End Sub


  ''' <summary>
  ''' The branch depends on the text of cmbConnectionType, matched without regard to case. A type
  ''' that is not listed only leaves an empty new schema. Each branch has its own Try and shows its
  ''' own error, and the outer Catch handles anything thrown outside those blocks.
  ''' </summary>
  Private Sub btnTestConnectionSQLOracleCache_Click(sender As Object, e As EventArgs)
    Try
      pConnectionSchema = New ConnectionSchema
      Dim SelectedIndex = cmbConnectionType.Text
      Select Case SelectedIndex
        Case "Microsoft-SQL-Server"
          pConnectionSchema.DConnection.Connection = New System.Data.SqlClient.SqlConnection
          Try

            ' A trusted connection is built as a raw string with integrated security and
            ' ApplicationIntent=ReadOnly. The SQL-login path uses SqlConnectionStringBuilder,
            ' which quotes values such as passwords and adds no ReadOnly intent.
            If chkTrusted.Checked = True Then
              LGV1.SecureConnectionString = "data source=" & FormatInstanceAndPort(Me.txtServerSQLOracleCache.Text, Me.txtInstanceSQLOracleCache.Text, Me.txtPortSQLOracleCache.Text, True) & ";initial catalog=" & txtDatabaseSQLOracleCache.Text & ";integrated security=True;MultipleActiveResultSets=true;ApplicationIntent=ReadOnly;"
            Else
              LGV1.SecureConnectionString = (New SqlConnectionStringBuilder With {.UserID = txtUsernameSQLOracleCache.Text, .Password = txtPasswordSQLOracleCache.Text, .InitialCatalog = Me.txtDatabaseSQLOracleCache.Text, .DataSource = FormatInstanceAndPort(Me.txtServerSQLOracleCache.Text, Me.txtInstanceSQLOracleCache.Text, Me.txtPortSQLOracleCache.Text, True), .MultipleActiveResultSets = True}).ConnectionString
            End If
            ' Encrypt and TrustServerCertificate are added after either form of the string, so
            ' both options apply to trusted and SQL logins alike.
            If ChkSQLEncryptConnection.Checked Then
              LGV1.SecureConnectionString = LGV1.SecureConnectionString & ";Encrypt=true"
            End If
            If ChkTrustServerCertificate.Checked Then
              LGV1.SecureConnectionString = LGV1.SecureConnectionString & ";TrustServerCertificate=true"
            End If


            ' Opening and then closing right away checks the server, database and credentials
            ' without running a query.
            pConnectionSchema.DConnection.Connection.ConnectionString = LGV1.SecureConnectionString
            pConnectionSchema.DConnection.Connection.Open()
            pConnectionSchema.DConnection.Connection.Close()

            Dim result = DevExpress.XtraEditors.XtraMessageBox.Show("Connection Successful")
          Catch ex As Exception
            Dim result = DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
          End Try

        Case "Intersystems-SQL-Cache"


          pConnectionSchema.DConnection.Connection = New InterSystems.Data.CacheClient.CacheConnection
          Try
            ' An empty port box falls back to 1972. The string uses the server text and Port
            ' directly: server db1 with the port left empty gives Server=db1:1972, and Encrypt
            ' takes the Boolean as True or False.
            Dim Port$ = txtPortSQLOracleCache.Text
            If Port = "" Then Port = "1972"
            Dim FinalServer$ = FormatInstanceAndPort(Me.txtServerSQLOracleCache.Text, Me.txtInstanceSQLOracleCache.Text, Port, False)
            Dim seps() As String = FinalServer.Split(New String() {":/"}, StringSplitOptions.RemoveEmptyEntries)
            LGV1.SecureConnectionString = "Server=" & Me.txtServerSQLOracleCache.Text & ":" & Port & ";Namespace=" & Me.txtDatabaseSQLOracleCache.Text & ";Encrypt=" & ChkSSLTLS.Checked & ";Password=" & Me.txtPasswordSQLOracleCache.Text & ";Persist Security Info=True;User ID=" & Me.txtUsernameSQLOracleCache.Text & ";"
            pConnectionSchema.DConnection.Connection.ConnectionString = LGV1.Decrypt(LGV1.SecureConnectionString, False)
            pConnectionSchema.DConnection.Connection.Open()
            pConnectionSchema.DConnection.Connection.Close()
            Dim result = DevExpress.XtraEditors.XtraMessageBox.Show("Connection Successful")
          Catch ex As Exception
            Dim result = DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
          End Try
        Case "Intersystems-Data-Service"
          ' With the connector checked, no connection object is opened. The schema's fields are
          ' filled and LGV1.TestDCPDataServiceAPIConnection is asked to test them, and only a
          ' message equal to Query Success, in any case, counts as success. This branch has no
          ' inner Try, so its errors reach the outer Catch.
          If ChkUseDataServiceConnector.Checked Then
            Dim Port$ = txtPortSQLOracleCache.Text
            If Port = "" Then Port = "1972"

            pConnectionSchema.DConnection.Server = txtServerSQLOracleCache.Text
            pConnectionSchema.DConnection.Port = Port
            pConnectionSchema.DConnection.Database = txtDatabaseSQLOracleCache.Text
            pConnectionSchema.DConnection.TLSSSL = ChkSSLTLS.Checked
            pConnectionSchema.DConnection.UserName = txtUsernameSQLOracleCache.Text
            pConnectionSchema.DConnection.Password = txtPasswordSQLOracleCache.Text
            pConnectionSchema.DConnection.UseDataServiceConnector = True
            pConnectionSchema.DConnection.DataServiceConnector = TxtDataServiceConnector.Text
            pConnectionSchema.DConnection.APIKey = TxtDataServiceAPIKey.Text
            Dim ret As StandardQueryResult = LGV1.TestDCPDataServiceAPIConnection(pConnectionSchema)
            If ret.Message = "Query Success" Then
              Dim result = DevExpress.XtraEditors.XtraMessageBox.Show("Connection Successful")
            Else
              DevExpress.XtraEditors.XtraMessageBox.Show(ret.Message)
            End If
          Else
            ' Without the connector, an IRISConnection is opened with the same string layout as
            ' the Cache branch, and the string is assigned as built.
            pConnectionSchema.DConnection.Connection = New InterSystems.Data.IRISClient.IRISConnection
            Try
              Dim Port$ = txtPortSQLOracleCache.Text
              If Port = "" Then Port = "1972"
              Dim FinalServer$ = FormatInstanceAndPort(Me.txtServerSQLOracleCache.Text, Me.txtInstanceSQLOracleCache.Text, Port, False)
              Dim seps() As String = FinalServer.Split(New String() {":/"}, StringSplitOptions.RemoveEmptyEntries)
              LGV1.SecureConnectionString = "Server=" & Me.txtServerSQLOracleCache.Text & ":" & Port & ";Namespace=" & Me.txtDatabaseSQLOracleCache.Text & ";Encrypt=" & ChkSSLTLS.Checked & ";Password=" & Me.txtPasswordSQLOracleCache.Text & ";Persist Security Info=True;User ID=" & Me.txtUsernameSQLOracleCache.Text & ";"
              pConnectionSchema.DConnection.Connection.ConnectionString = LGV1.SecureConnectionString
              pConnectionSchema.DConnection.Connection.Open()
              pConnectionSchema.DConnection.Connection.Close()
              DevExpress.XtraEditors.XtraMessageBox.Show("Connection Successful")
            Catch ex As Exception
              Dim result = DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
            End Try
          End If
        ' This type also uses an IRISConnection and the same server, port and namespace string as
        ' the branches above.
        Case "Intersystems-Global-Cache"

          pConnectionSchema.DConnection.Connection = New InterSystems.Data.IRISClient.IRISConnection
          Try
            Dim Port$ = txtPortSQLOracleCache.Text
            If Port = "" Then Port = "1972"
            Dim FinalServer$ = FormatInstanceAndPort(Me.txtServerSQLOracleCache.Text, Me.txtInstanceSQLOracleCache.Text, Port, False)
            Dim seps() As String = FinalServer.Split(New String() {":/"}, StringSplitOptions.RemoveEmptyEntries)
            LGV1.SecureConnectionString = "Server=" & Me.txtServerSQLOracleCache.Text & ":" & Port & ";Namespace=" & Me.txtDatabaseSQLOracleCache.Text & ";Encrypt=" & ChkSSLTLS.Checked & ";Password=" & Me.txtPasswordSQLOracleCache.Text & ";Persist Security Info=True;User ID=" & Me.txtUsernameSQLOracleCache.Text & ";"
            pConnectionSchema.DConnection.Connection.ConnectionString = LGV1.Decrypt(LGV1.SecureConnectionString, False)
            pConnectionSchema.DConnection.Connection.Open()
            pConnectionSchema.DConnection.Connection.Close()
            DevExpress.XtraEditors.XtraMessageBox.Show("Connection Successful")
          Catch ex As Exception
            Dim result = DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
          End Try
      End Select
    Catch exx As Exception
      ' Shows any exception the inner handlers did not catch, such as one thrown by the data
      ' service test.
      Dim ret = DevExpress.XtraEditors.XtraMessageBox.Show(exx.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Tests the DSN chosen in cmbDSN with the ODBC user name and password. DSN Sales, user u and
  ''' password p give DSN=Sales;uid=u;pwd=p;, and empty boxes still add uid= and pwd= with no
  ''' values.
  ''' </summary>
  Private Sub btnTestConnectionODBC_Click(sender As Object, e As EventArgs)
    pConnectionSchema = New ConnectionSchema
    pConnectionSchema.DConnection.Connection = New System.Data.Odbc.OdbcConnection
    Try
      LGV1.SecureConnectionString = "DSN=" & Me.cmbDSN.Text & ";uid=" & txtUsernameODBC.Text & ";pwd=" & txtPasswordODBC.Text & ";"
      pConnectionSchema.DConnection.Connection.ConnectionString = LGV1.SecureConnectionString
      pConnectionSchema.DConnection.Connection.Open()
      pConnectionSchema.DConnection.Connection.Close()
      Dim result = DevExpress.XtraEditors.XtraMessageBox.Show("Connection Successful")
    Catch ex As Exception
      Dim result = DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
    End Try

  End Sub

End Class
End Namespace
