' Builds SQL Server connections from the connection profile named by the MDS SQL Database setting,
' and writes an encoded snapshot profile to disk. OpenProfileCon supplies each profile;
' SetMDSConnection, SetDWConnection and SetMDSDBFileConnection assemble a connection string by
' hand, store it in the shared GlobalVars.DBconnection and on the profile, and attach it to a new
' unopened SqlConnection. CreateMDSSqlConnection instead checks the setting first and builds its
' string with SqlConnectionStringBuilder. CreateSnapShotConnection fills the shared
' GlobalVars.VDMConnectionProfile field by field and then has WriteProfile save it, so those steps
' must run in that order. Option Compare Text makes every string comparison and Select Case here
' case-insensitive.
Option Compare Text

Imports System.IO
Imports Microsoft.Data.SqlClient


Partial Public Class ApplicationConnections
    Private m_MDSDatabaseConnection As DatabaseConnection
    ''' <summary>
    ''' Kept so that later calls to SetMDSDBFileConnection can repoint the already registered
    ''' "Database Files" entry at a fresh profile.
    ''' </summary>
    Private m_DBFileConnection As ConnectionSchema

    ''' <summary>
    ''' Does nothing when no MDS profile is set, so both fields keep their previous values.
    ''' </summary>
    Public Sub SetMDSConnection()
        If GlobalVars.VDMSettings.SQLDatabase <> "" Then
            Dim Con As DatabaseConnection = OpenProfileCon(GlobalVars.VDMSettings.SQLDatabase)

            Con.Connection = New SqlConnection
            ' Neither branch sets a catalog for the MDS string, so the server's default database
            ' for the login applies.
            If Con.Trusted = True Then
                GlobalVars.DBconnection = "Data Source=" & Con.Server & ";Integrated Security=SSPI;Connect Timeout=30"
            Else
                GlobalVars.DBconnection = SqlLoginConnectionString(Con.UserName, Con.Password, Con.Server, Nothing)
            End If
            ' These options are appended only after the base string is complete, so they come
            ' after any Connect Timeout or credentials.
            If Con.Encrypted Then
                GlobalVars.DBconnection += ";Encrypt=Yes"
            End If
            If Con.TrustServerCertificate Then
                GlobalVars.DBconnection += ";TrustServerCertificate=Yes"
            End If
            ' The same string is kept on the profile and on the connection, and it also stays in
            ' GlobalVars.DBconnection until another method here overwrites it.
            Con.ConnectionString = GlobalVars.DBconnection
            Con.Connection.ConnectionString = GlobalVars.DBconnection
            m_MDSConnection = Con.Connection

            m_MDSDatabaseConnection = Con
        End If
    End Sub

    ''' <summary>
    ''' Returns a new, unopened connection owned by the caller, and throws a descriptive
    ''' InvalidOperationException instead of failing later on a bad configuration.
    ''' </summary>
    Public Function CreateMDSSqlConnection() As SqlConnection
        ' If() turns a Nothing setting into "", and Trim makes a whitespace-only name count as
        ' unset.
        Dim ProfileName As String = If(GlobalVars.VDMSettings.SQLDatabase, "").Trim
        If ProfileName = "" Then
            Throw New InvalidOperationException("No MDS SQL Database is configured. Select one in Settings > MDS > SQL Database.")
        End If

        If Not ProfileExists(ProfileName) Then
            Throw New InvalidOperationException("The MDS SQL Database profile '" & ProfileName & "' does not exist. Select a valid profile in Settings > MDS > SQL Database.")
        End If

        Dim connectionProfile As DatabaseConnection = OpenProfileCon(ProfileName)
        If connectionProfile Is Nothing Then
            Throw New InvalidOperationException("The MDS SQL Database profile '" & ProfileName & "' could not be loaded.")
        End If

        Return New SqlConnection(MDSSqlConnectionString(connectionProfile))
    End Function

    ''' <summary>
    ''' Shared and free of global state, so it can build a string from any profile; unlike the
    ''' hand-built strings it escapes values, sets no catalog and turns pooling off, so each opened
    ''' connection is a new physical one.
    ''' </summary>
    Friend Shared Function MDSSqlConnectionString(Con As DatabaseConnection) As String
        Dim connStringBuilder As New SqlConnectionStringBuilder With {
    .DataSource = Con.Server,
    .ConnectTimeout = 30,
    .Pooling = False
}

        If Con.Trusted Then
            connStringBuilder.IntegratedSecurity = True
        Else
            ' Keeps the password out of the ConnectionString that an opened connection reports.
            connStringBuilder.PersistSecurityInfo = False
            connStringBuilder.UserID = Con.UserName
            connStringBuilder.Password = Con.Password
            connStringBuilder.PacketSize = 4096
        End If

        If Con.Encrypted Then
            ' The builder's indexer is used with keyword names, so the value "Yes" goes through
            ' the same keyword handling as the other properties.
            connStringBuilder("Encrypt") = "Yes"
        End If
        If Con.TrustServerCertificate Then
            connStringBuilder("TrustServerCertificate") = "Yes"
        End If

        Return connStringBuilder.ConnectionString
    End Function
    ''' <summary>
    ''' Unlike the MDS connection it includes the profile's own database as Initial Catalog; the
    ''' returned connection is not opened and is not stored in a field.
    ''' </summary>
    Public Function SetDWConnection(ByVal Name As String) As SqlConnection
        Dim Con As DatabaseConnection = OpenProfileCon(Name)

        Con.Connection = New SqlConnection
        If Con.Trusted = True Then
            GlobalVars.DBconnection = "Initial Catalog=" & Con.Database & ";Data Source=" & Con.Server & ";Integrated Security=SSPI;Connect Timeout=30"
        Else
            GlobalVars.DBconnection = SqlLoginConnectionString(Con.UserName, Con.Password, Con.Server, Con.Database)
        End If
        If Con.Encrypted Then
            GlobalVars.DBconnection += ";Encrypt=Yes"
        End If
        If Con.TrustServerCertificate Then
            GlobalVars.DBconnection += ";TrustServerCertificate=Yes"
        End If
        Con.ConnectionString = GlobalVars.DBconnection
        Con.Connection.ConnectionString = GlobalVars.DBconnection

        Return Con.Connection
    End Function
    ''' <summary>
    ''' Connects to the same server and credentials as the MDS profile but to a catalog chosen by
    ''' the running product.
    ''' </summary>
    Public Sub SetMDSDBFileConnection()
        Dim Con As DatabaseConnection = OpenProfileCon(GlobalVars.VDMSettings.SQLDatabase)
        Con.Connection = New SqlConnection
        Dim Name As String = ""

        ' check application type
        Select Case Application.ProductName
            Case "Ontario Reports™"
                Name = "ORDatabaseFiles"
            Case "Analytics"
                Name = "AnalyticsDatabaseFiles"
            Case Else
                Name = "VDMDatabaseFiles"
        End Select

        If Con.Trusted = True Then
            GlobalVars.DBconnection = "Data Source=" & Con.Server & ";Initial Catalog=" & Name & ";Integrated Security=SSPI;Connect Timeout=30"
        Else
            GlobalVars.DBconnection = SqlLoginConnectionString(Con.UserName, Con.Password, Con.Server, Name)
        End If
        If Con.Encrypted Then
            GlobalVars.DBconnection += ";Encrypt=Yes"
        End If
        If Con.TrustServerCertificate Then
            GlobalVars.DBconnection += ";TrustServerCertificate=Yes"
        End If

        ' Database is set to match the Initial Catalog so the profile describes the connection it
        ' actually holds.
        Con.Database = Name
        Con.ConnectionString = GlobalVars.DBconnection
        Con.Connection.ConnectionString = GlobalVars.DBconnection
        Con.PrefixSchema = False

        m_MDSDBFilesConnection = Con.Connection

        ' The connection is registered only on the first call. Later calls replace
        ' m_MDSDBFilesConnection and point the registered entry at the new Con object.
        If Not GlobalVars.AppConnections.Exists("Database Files") Then
            m_DBFileConnection = New ConnectionSchema
            m_DBFileConnection.DConnection = Con
            m_DBFileConnection.ConnectionName = "Database Files"
            GlobalVars.AppConnections.AddConnection(m_DBFileConnection)
        ElseIf m_DBFileConnection IsNot Nothing Then
            m_DBFileConnection.DConnection = Con
        End If
    End Sub

    ''' <summary>
    ''' Writes the MDS server and credentials, with a product-specific snapshot catalog, to a
    ''' profile file named "Snapshots".
    ''' </summary>
    Public Sub CreateSnapShotConnection()
        Dim Con As DatabaseConnection = OpenProfileCon(GlobalVars.VDMSettings.SQLDatabase)

        Dim Name As String = ""

        ' check application type
        Select Case Application.ProductName
            Case "Ontario Reports™"
                Name = "ORSnapshots"
            Case "Analytics"
                Name = "AnalyticsSnapshots"
            Case Else
                Name = "VDMSnapshots"
        End Select

        ' encrypt and save snapshot connection profile
        GlobalVars.VDMConnectionProfile = New ConnectionProfile
        ' Instance is passed as "", so the server is stored as Server alone or as Server:Port.
        PasswordEncodingProfiles(SetServerName(Con.Server, "", Con.Port), Environment.MachineName & "-XrO0VtQa*$2", "Server")
        PasswordEncodingProfiles(Name, Environment.MachineName & "-XrO0VtQa*$2", "Database")
        PasswordEncodingProfiles(Con.UserName, Environment.MachineName & "-XrO0VtQa*$2", "DatabaseLoginUserName")
        PasswordEncodingProfiles(Con.Password, Environment.MachineName & "-XrO0VtQa*$2", "DatabaseLoginPassword")
        PasswordEncodingProfiles(Con.Trusted.ToString, Environment.MachineName & "-XrO0VtQa*$2", "TrustedConnection")
        PasswordEncodingProfiles(Con.Type, Environment.MachineName & "-XrO0VtQa*$2", "ConnectionType")
        PasswordEncodingProfiles(Con.DSN, Environment.MachineName & "-XrO0VtQa*$2", "DSN")
        PasswordEncodingProfiles(Con.SelectedProduct, Environment.MachineName & "-XrO0VtQa*$2", "SelectProduct")
        ' The Boolean PrefixSchema is converted implicitly to the text "True" or "False" to fit
        ' the String parameter.
        PasswordEncodingProfiles(Con.PrefixSchema, Environment.MachineName & "-XrO0VtQa*$2", "PrefixSchema")
        PasswordEncodingProfiles("True", Environment.MachineName & "-XrO0VtQa*$2", "QuickLogon")

        WriteProfile("Snapshots")
    End Sub

    ''' <summary>
    ''' Each field is encoded with Simple3Des keyed by the given password, except TrustedConnection,
    ''' PrefixSchema and QuickLogon, which are stored as plain text.
    ''' </summary>
    Private Sub PasswordEncodingProfiles(ByVal PlainText As String, ByVal Password As String, ByVal VariableName As String)
        Try
            ' encode password
            Dim Simp As New Simple3Des(Password)
            Dim EncodedText As String = Simp.EncryptData(PlainText)

            'assign encoded value to connection profile varable
            Select Case VariableName
                Case "Server"
                    GlobalVars.VDMConnectionProfile.LoginServer = EncodedText
                Case "Database"
                    GlobalVars.VDMConnectionProfile.LoginDatabase = EncodedText
                Case "DatabaseLoginUserName"
                    GlobalVars.VDMConnectionProfile.LoginUserName = EncodedText
                Case "DatabaseLoginPassword"
                    GlobalVars.VDMConnectionProfile.LoginPassword = EncodedText
                Case "TrustedConnection"
                    GlobalVars.VDMConnectionProfile.LoginTrustedConnection = PlainText
                Case "ConnectionType"
                    GlobalVars.VDMConnectionProfile.LoginConnectionType = EncodedText
                Case "DSN"
                    GlobalVars.VDMConnectionProfile.LoginDSN = EncodedText
                Case "SelectProduct"
                    GlobalVars.VDMConnectionProfile.LoginSelectProduct = EncodedText
                Case "PrefixSchema"
                    GlobalVars.VDMConnectionProfile.LoginPrefixSchema = PlainText
                Case "QuickLogon"
                    GlobalVars.VDMConnectionProfile.LoginQuickLogon = PlainText
            End Select

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Example: Server "db1", Instance "", Port "1433" gives "db1:1433"; Instance "sql" with an
    ''' empty Port gives "db1\sql".
    ''' </summary>
    Private Function SetServerName(ByVal Server As String, ByVal Instance As String, ByVal Port As String)
        Dim ConServer As String = ""
        If Instance = "" And Port = "" Then
            ConServer = Server
        ElseIf Instance <> "" And Port <> "" Then
            ConServer = Server & "\" & Instance & ":" & Port
        ElseIf Instance <> "" And Port = "" Then
            ConServer = Server & "\" & Instance
        ElseIf Instance = "" And Port <> "" Then
            ConServer = Server & ":" & Port
        End If
        Return ConServer
    End Function

    Private Sub WriteProfile(ByVal Name As String)
        Try
            Try
                ' ProfilesDirectory is expected to end with a path separator, since the parts are
                ' joined by plain concatenation, for example ending in
                ' Connections\Snapshots.vdmcp.
                Name = GlobalVars.VDMSettings.ProfilesDirectory & "Connections\" & Name & ".vdmcp"
                ' StreamWriter with only a path replaces an existing file, so each call rewrites
                ' the whole profile.
                Using sw As StreamWriter = New StreamWriter(Name)
                ' Each line is a "!!Key!!" marker followed by the stored value, in a fixed order.
                sw.Write("!!Server!!" & GlobalVars.VDMConnectionProfile.LoginServer & vbNewLine)
                sw.Write("!!Database!!" & GlobalVars.VDMConnectionProfile.LoginDatabase & vbNewLine)
                sw.Write("!!DatabaseLoginUserName!!" & GlobalVars.VDMConnectionProfile.LoginUserName & vbNewLine)
                sw.Write("!!DatabaseLoginPassword!!" & GlobalVars.VDMConnectionProfile.LoginPassword & vbNewLine)
                sw.Write("!!TrustedConnection!!" & GlobalVars.VDMConnectionProfile.LoginTrustedConnection & vbNewLine)
                sw.Write("!!ConnectionType!!" & GlobalVars.VDMConnectionProfile.LoginConnectionType & vbNewLine)
                sw.Write("!!DSN!!" & GlobalVars.VDMConnectionProfile.LoginDSN & vbNewLine)
                sw.Write("!!SelectProduct!!" & GlobalVars.VDMConnectionProfile.LoginSelectProduct & vbNewLine)
                sw.Write("!!PrefixSchema!!" & GlobalVars.VDMConnectionProfile.LoginPrefixSchema & vbNewLine)
                sw.Write("!!QuickLogon!!" & GlobalVars.VDMConnectionProfile.LoginQuickLogon & vbNewLine)

                End Using
            Catch ex As Exception
                ' A failure while saving is logged under code 19567 against the selected
                ' application connection.
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error saving Snapshot profile. " & ex.Message, False, "", "Error", 19567, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            End Try
        Catch ex As Exception

        End Try
    End Sub

End Class
