' Builds SQL Server connection strings from a stored profile, hands them out as SqlConnection
' objects, and writes an encoded snapshot profile to disk. Each builder loads the profile with
' OpenProfileCon and picks Windows or SQL login from its Trusted flag. It then appends Encrypt and
' TrustServerCertificate when set, and stores the finished string in both GlobalVars.DBconnection
' and the DatabaseConnection, so the global holds whatever the most recent builder produced.
' CreateSnapShotConnection fills a new GlobalVars.VDMConnectionProfile through
' PasswordEncodingProfiles, then persists it with WriteProfile. Option Compare Text makes every
' string test and Select Case match here case-insensitive.
Option Compare Text

Imports System.Data.Common
Imports System.IO
Imports System.Configuration.ConfigurationManager
Imports System.Xml.Serialization
Imports Microsoft.Data.SqlClient
Imports System.Security.Principal
Imports System.Security.AccessControl
Imports System.Security


Partial Public Class ApplicationConnections

#Region "Global Variables"

#End Region

#Region "Public Functions"

#Region "MDS Connection"

    ''' <summary> Sets MDS Connection settings in Global.DBconnection </summary>
    Public Sub SetMDSConnection()
        ' With no SQLDatabase name set, nothing is built and m_MDSConnection and
        ' m_MDSDatabaseConnection keep their earlier values.
        If Not (GlobalVars.VDMSettings.SQLDatabase = "") Then
            Dim DBConnection As DatabaseConnection
            DBConnection = OpenProfileCon(GlobalVars.VDMSettings.SQLDatabase)
            DBConnection.Connection = New SqlConnection
            If DBConnection.Trusted = True Then
                ' Neither branch gives an Initial Catalog, so this connection opens in the login's
                ' default database.
                GlobalVars.DBconnection = "Data Source=" & DBConnection.Server & ";Integrated Security=SSPI;Connect Timeout=30"
            Else
                GlobalVars.DBconnection = (New SqlConnectionStringBuilder With {.PersistSecurityInfo = False, .UserID = DBConnection.UserName, .Password = DBConnection.Password, .DataSource = DBConnection.Server, .PacketSize = 4096, .ConnectTimeout = 30}).ConnectionString
            End If
            ' The builder's ConnectionString has no trailing semicolon, so prefixing the appended
            ' keyword with one keeps the string well formed; SqlClient accepts Yes as a boolean
            ' value.
            If DBConnection.Encrypted = True Then
                GlobalVars.DBconnection = GlobalVars.DBconnection & ";Encrypt=Yes"
            End If
            If DBConnection.TrustServerCertificate = True Then
                GlobalVars.DBconnection = GlobalVars.DBconnection & ";TrustServerCertificate=Yes"
            End If
            DBConnection.ConnectionString = GlobalVars.DBconnection
            DBConnection.Connection.ConnectionString = GlobalVars.DBconnection
            ' The connection is only configured here, not opened; the class fields keep it and its
            ' profile for later use.
            m_MDSConnection = DBConnection.Connection
            m_MDSDatabaseConnection = DBConnection
        End If

    End Sub

    ''' <summary>Returns the data warehouse SqlConnection of the named profile</summary>
    Public Function SetDWConnection(ByVal Name As String) As SqlConnection
        ' Unlike SetMDSConnection, this uses the profile's own Database as the Initial Catalog,
        ' stores nothing in the class fields, and hands the unopened connection to the caller, yet
        ' still overwrites GlobalVars.DBconnection.
        Dim DBConnection As DatabaseConnection
        DBConnection = OpenProfileCon(Name)
        DBConnection.Connection = New SqlConnection
        If DBConnection.Trusted = True Then
            GlobalVars.DBconnection = "Initial Catalog=" & DBConnection.Database & ";Data Source=" & DBConnection.Server & ";Integrated Security=SSPI;Connect Timeout=30"
        Else
            GlobalVars.DBconnection = (New SqlConnectionStringBuilder With {.PersistSecurityInfo = False, .UserID = DBConnection.UserName, .Password = DBConnection.Password, .InitialCatalog = DBConnection.Database, .DataSource = DBConnection.Server, .PacketSize = 4096, .ConnectTimeout = 30}).ConnectionString
        End If
        If DBConnection.Encrypted = True Then
            GlobalVars.DBconnection = GlobalVars.DBconnection & ";Encrypt=Yes"
        End If
        If DBConnection.TrustServerCertificate = True Then
            GlobalVars.DBconnection = GlobalVars.DBconnection & ";TrustServerCertificate=Yes"
        End If
        DBConnection.ConnectionString = GlobalVars.DBconnection
        DBConnection.Connection.ConnectionString = GlobalVars.DBconnection
        SetDWConnection = DBConnection.Connection
    End Function


    ''' <summary>
    ''' Connects to the database-files catalog on the same server and login as the SQLDatabase
    ''' profile, and registers that connection in GlobalVars.AppConnections under the name Database
    ''' Files.
    ''' </summary>
    Public Sub SetMDSDBFileConnection()

        Dim DBConnection As DatabaseConnection
        DBConnection = OpenProfileCon(GlobalVars.VDMSettings.SQLDatabase)
        DBConnection.Connection = New SqlConnection
        Dim DatabaseFiles As String = ""
        ' The two listed product names get their own catalogs; any other product name falls back
        ' to VDMDatabaseFiles.
        Select Case Application.ProductName
            Case "Ontario Reports™"
                DatabaseFiles = "ORDatabaseFiles"
            Case "Analytics"
                DatabaseFiles = "AnalyticsDatabaseFiles"
            Case Else
                DatabaseFiles = "VDMDatabaseFiles"
        End Select
        If DBConnection.Trusted = True Then
            GlobalVars.DBconnection = "Data Source=" & DBConnection.Server & ";Initial Catalog=" & DatabaseFiles & ";Integrated Security=SSPI;Connect Timeout=30"
        Else
            GlobalVars.DBconnection = (New SqlConnectionStringBuilder With {.PersistSecurityInfo = False, .UserID = DBConnection.UserName, .Password = DBConnection.Password, .InitialCatalog = DatabaseFiles, .DataSource = DBConnection.Server, .PacketSize = 4096, .ConnectTimeout = 30}).ConnectionString
        End If
        If DBConnection.Encrypted = True Then
            GlobalVars.DBconnection = GlobalVars.DBconnection & ";Encrypt=Yes"
        End If
        If DBConnection.TrustServerCertificate = True Then
            GlobalVars.DBconnection = GlobalVars.DBconnection & ";TrustServerCertificate=Yes"
        End If
        ' Database is overwritten so the stored DatabaseConnection names the catalog actually used
        ' in the string, not the one from the profile.
        DBConnection.Database = DatabaseFiles
        DBConnection.ConnectionString = GlobalVars.DBconnection
        DBConnection.Connection.ConnectionString = GlobalVars.DBconnection

        DBConnection.PrefixSchema = False
        m_MDSDBFilesConnection = DBConnection.Connection

        ' Registration happens only on the first call. Later calls swap in the new
        ' DatabaseConnection only through m_DBFileConnection, so if the entry exists but that
        ' field is Nothing, the registered connection is left unchanged.
        If Not GlobalVars.AppConnections.Exists("Database Files") Then
            m_DBFileConnection = New ConnectionSchema
            m_DBFileConnection.DConnection = DBConnection
            m_DBFileConnection.ConnectionName = "Database Files"
            GlobalVars.AppConnections.AddConnection(m_DBFileConnection)
        ElseIf m_DBFileConnection IsNot Nothing Then
            m_DBFileConnection.DConnection = DBConnection
        End If

    End Sub

#End Region

#Region "SnapShot Connections"
    ''' <summary>
    ''' Writes a Snapshots profile that points at the snapshot catalog, reusing the server and login
    ''' from the SQLDatabase profile.
    ''' </summary>
    Public Sub CreateSnapShotConnection()
        Dim DBConnection As DatabaseConnection
        DBConnection = OpenProfileCon(GlobalVars.VDMSettings.SQLDatabase)
        Dim DatabaseFiles As String = ""
        Select Case Application.ProductName
            Case "Ontario Reports™"
                DatabaseFiles = "ORSnapshots"
            Case "Analytics"
                DatabaseFiles = "AnalyticsSnapshots"
            Case Else
                DatabaseFiles = "VDMSnapshots"
        End Select
        ' The new profile must exist before the calls below, which each fill one of its fields;
        ' WriteProfile then reads all of them.
        GlobalVars.VDMConnectionProfile = New ConnectionProfile

        ' Every value is encoded with a key built from the machine name, so the written profile is
        ' tied to this machine's name. SetServerName gets an empty instance, so the server is
        ' saved alone or as server:port.
        PasswordEncodingProfiles(SetServerName(DBConnection.Server, "", DBConnection.Port), Environment.MachineName & "-PROFILE_KEY_PLACEHOLDER", "Server")
        PasswordEncodingProfiles(DatabaseFiles, Environment.MachineName & "-PROFILE_KEY_PLACEHOLDER", "Database")
        PasswordEncodingProfiles(DBConnection.UserName, Environment.MachineName & "-PROFILE_KEY_PLACEHOLDER", "DatabaseLoginUserName")
        PasswordEncodingProfiles(DBConnection.Password, Environment.MachineName & "-PROFILE_KEY_PLACEHOLDER", "DatabaseLoginPassword")
        PasswordEncodingProfiles(DBConnection.Trusted.ToString, Environment.MachineName & "-PROFILE_KEY_PLACEHOLDER", "TrustedConnection")
        PasswordEncodingProfiles(DBConnection.Type, Environment.MachineName & "-PROFILE_KEY_PLACEHOLDER", "ConnectionType")
        PasswordEncodingProfiles(DBConnection.DSN, Environment.MachineName & "-PROFILE_KEY_PLACEHOLDER", "DSN")
        PasswordEncodingProfiles(DBConnection.SelectedProduct, Environment.MachineName & "-PROFILE_KEY_PLACEHOLDER", "SelectProduct")
        PasswordEncodingProfiles(DBConnection.PrefixSchema, Environment.MachineName & "-PROFILE_KEY_PLACEHOLDER", "PrefixSchema")
        ' QuickLogon is always saved as True for snapshot profiles.
        PasswordEncodingProfiles("True", Environment.MachineName & "-PROFILE_KEY_PLACEHOLDER", "QuickLogon")

        ' Replaces the Snapshots file with the profile just filled.
        WriteProfile("Snapshots")
    End Sub
#End Region

#End Region

#Region "Private Functions"
    ''' <summary>
    ''' Encodes PlainText with a Simple3Des built from Password, then stores the result in the
    ''' VDMConnectionProfile field chosen by VariableName; an unmatched VariableName stores nothing.
    ''' </summary>
    Private Sub PasswordEncodingProfiles(PlainText As String, Password As String, VariableName As String)
        ' Any exception, whether from the encryptor or from CBool on text other than True or
        ' False, is ignored, and that field keeps its default from the new ConnectionProfile.
        Try

            Dim Encryptor As New Simple3Des(Password)
            Dim CipherText As String = Encryptor.EncryptData(PlainText)
            Select Case VariableName
                Case "Server"
                    GlobalVars.VDMConnectionProfile.LoginServer = CipherText
                Case "Database"
                    GlobalVars.VDMConnectionProfile.LoginDatabase = CipherText
                Case "DatabaseLoginUserName"
                    GlobalVars.VDMConnectionProfile.LoginUserName = CipherText
                Case "DatabaseLoginPassword"
                    GlobalVars.VDMConnectionProfile.LoginPassword = CipherText
                Case "TrustedConnection"
                    ' Boolean fields store CBool of the plain text and discard the encoded string,
                    ' so they are written out as True or False.
                    GlobalVars.VDMConnectionProfile.LoginTrustedConnection = CBool(PlainText)
                Case "ConnectionType"
                    GlobalVars.VDMConnectionProfile.LoginConnectionType = CipherText
                Case "DSN"
                    GlobalVars.VDMConnectionProfile.LoginDSN = CipherText
                Case "SelectProduct"
                    GlobalVars.VDMConnectionProfile.LoginSelectProduct = CipherText
                Case "PrefixSchema"
                    GlobalVars.VDMConnectionProfile.LoginPrefixSchema = CBool(PlainText)
                Case "QuickLogon"
                    GlobalVars.VDMConnectionProfile.LoginQuickLogon = CBool(PlainText)
            End Select
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Joins the parts as Server\Instance:Port, leaving out each empty part; for example db1 with
    ''' an empty instance and port 1433 gives db1:1433. With no As clause, the result is typed
    ''' Object.
    ''' </summary>
    Private Function SetServerName(ByVal Server As String, ByVal Instance As String, ByVal Port As String)
        Dim ServerName As String = ""

        ' The four branches cover every empty and non-empty combination, so ServerName ends up
        ' empty only when all three inputs are empty.
        If Instance = "" And Port = "" Then
            ServerName = Server
        ElseIf Not Instance = "" And Not Port = "" Then
            ServerName = Server & "\" & Instance & ":" & Port
        ElseIf Not Instance = "" And Port = "" Then
            ServerName = Server & "\" & Instance
        ElseIf Instance = "" And Not Port = "" Then
            ServerName = Server & ":" & Port
        End If

        Return ServerName
    End Function

    ''' <summary>
    ''' Writes GlobalVars.VDMConnectionProfile as one !!Key!!value line per field to a .vdmcp file
    ''' named after Name.
    ''' </summary>
    Private Sub WriteProfile(ByVal Name As String)

        Try

            Dim Profile As StreamWriter = Nothing
            Try
                ' ProfilesDirectory is joined directly, so it must end with a path separator; for
                ' Name Snapshots the file is Connections\Snapshots.vdmcp inside it.
                Name = GlobalVars.VDMSettings.ProfilesDirectory & "Connections\" & Name & ".vdmcp"

                ' This StreamWriter constructor replaces any existing file rather than appending
                ' to it.
                Profile = New StreamWriter(Name)
                Profile.Write("!!Server!!" & GlobalVars.VDMConnectionProfile.LoginServer & ControlChars.NewLine)
                Profile.Write("!!Database!!" & GlobalVars.VDMConnectionProfile.LoginDatabase & ControlChars.NewLine)
                Profile.Write("!!DatabaseLoginUserName!!" & GlobalVars.VDMConnectionProfile.LoginUserName & ControlChars.NewLine)
                Profile.Write("!!DatabaseLoginPassword!!" & GlobalVars.VDMConnectionProfile.LoginPassword & ControlChars.NewLine)
                ' Boolean fields are concatenated as True or False.
                Profile.Write("!!TrustedConnection!!" & GlobalVars.VDMConnectionProfile.LoginTrustedConnection & ControlChars.NewLine)
                Profile.Write("!!ConnectionType!!" & GlobalVars.VDMConnectionProfile.LoginConnectionType & ControlChars.NewLine)
                Profile.Write("!!DSN!!" & GlobalVars.VDMConnectionProfile.LoginDSN & ControlChars.NewLine)
                Profile.Write("!!SelectProduct!!" & GlobalVars.VDMConnectionProfile.LoginSelectProduct & ControlChars.NewLine)
                Profile.Write("!!PrefixSchema!!" & GlobalVars.VDMConnectionProfile.LoginPrefixSchema & ControlChars.NewLine)
                Profile.Write("!!QuickLogon!!" & GlobalVars.VDMConnectionProfile.LoginQuickLogon & ControlChars.NewLine)
                Profile.Close()
            Catch ex As Exception
                ' Write failures are logged under code 19567, against the current view and the
                ' selected connection; the outer Try ignores anything the logging itself throws.
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error saving Snapshot profile. " & ex.Message, False, "", "Error", 19567, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            Finally
                ' Closing in Finally releases the file even when a Write throws, and closing a
                ' writer that is already closed does nothing.
                If Profile IsNot Nothing Then Profile.Close()
            End Try

        Catch ex As Exception

        End Try

    End Sub

#End Region


End Class
