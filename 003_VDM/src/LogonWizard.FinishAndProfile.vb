' Turns the logon wizard's final page into a saved connection profile. When Finish is clicked, the
' handler copies the fields for the chosen connection type into LogonConnection, then builds a
' fresh VDMConnectionProfile. It fills that profile through PasswordEncodingProfiles, which
' encrypts text values with a key made from the machine name (or roaming seed) and stores flag
' values as plain Booleans. WriteProfile then serialises VDMConnectionProfile plus the checked
' schemas and additional profiles to a .vdmcp file of "!!Key!!value" lines. Any failure cancels
' the wizard's finish, so the user stays on the page. Option Compare Text makes every string
' comparison here case-insensitive, including the Select Case on connection type and the
' self-reference checks in WriteProfile.
Option Compare Text
Imports CoreWCF.Primitives
Imports DevExpress.Data.Filtering.ExpressionAnalysis
Imports DevExpress.XtraBars.ToolbarForm
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Security
Imports System.Text
Imports System.Windows.Forms.Design
Partial Public Class LogonWizard
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Finish handler: setting e.Cancel to True keeps the wizard open, and every validation or save
    ''' failure below relies on this. LogonConnection and VDMConnectionProfile are shared state that
    ''' WriteProfile later reads.
    ''' </summary>
    Private Sub WizardControl1_FinishClick(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles WizardControl1.FinishClick
        Try


            ' Only the SQL Client branch sets this. SetServerName receives it when it builds the
            ' stored server string.
            Dim MsSQL As Boolean = False

            ' Drives the Select Case below. Because of Option Compare Text, a value such as "sql
            ' client" still matches "SQL Client". A type that matches no Case changes only
            ' ConnectionType, and every other LogonConnection field keeps its earlier value.
            LogonConnection.ConnectionType = CType(cmbConnectionType, DevExpress.XtraEditors.TextEdit).Text

            'UPDATE SERVER AND DATABASE DETAILS!
            Select Case LogonConnection.ConnectionType

                ' Each branch sets only the fields its platform uses. Fields it does not touch
                ' (for example Port and Database under Oracle) keep whatever LogonConnection held
                ' before and are still encoded into the profile.
                Case "InterSystems Caché" 'Might be pointless having 3 seperate Ifs if they all do the same thing, but so as to allow easily expansion later on.

                    LogonConnection.Server = txtServerSQLOracleCache.Text
                    LogonConnection.Instance = txtInstanceSQLOracleCache.Text
                    Dim Port As String = txtPortSQLOracleCache.Text
                    ' A blank port box defaults to 1972 for the three InterSystems SQL types. For
                    ' example, Server "db1" with an empty port is stored with Port "1972".
                    If Port = "" Then Port = "1972"
                    LogonConnection.Port = Port
                    LogonConnection.Database = txtDatabaseSQLOracleCache.Text
                    LogonConnection.Username = txtUsernameSQLOracleCache.Text
                    LogonConnection.Password = txtPasswordSQLOracleCache.Text
                    LogonConnection.Trusted = chkTrusted.Checked
                    LogonConnection.Quicklogon = chkQuickLogon.Checked
                    LogonConnection.Prefix = chkPrefix.Checked
                    LogonConnection.TLSSSL = ChkSSLTLS.Checked

                Case "InterSystems IRIS"

                    LogonConnection.Server = txtServerSQLOracleCache.Text
                    LogonConnection.Instance = txtInstanceSQLOracleCache.Text
                    Dim Port As String = txtPortSQLOracleCache.Text
                    If Port = "" Then Port = "1972"
                    LogonConnection.Port = Port
                    LogonConnection.Database = txtDatabaseSQLOracleCache.Text
                    LogonConnection.Username = txtUsernameSQLOracleCache.Text
                    LogonConnection.Password = txtPasswordSQLOracleCache.Text
                    LogonConnection.Trusted = chkTrusted.Checked
                    LogonConnection.Quicklogon = chkQuickLogon.Checked
                    LogonConnection.Prefix = chkPrefix.Checked
                    LogonConnection.TLSSSL = ChkSSLTLS.Checked

                Case "InterSystems IRIS for Health"

                    LogonConnection.Server = txtServerSQLOracleCache.Text
                    LogonConnection.Instance = txtInstanceSQLOracleCache.Text
                    Dim Port As String = txtPortSQLOracleCache.Text
                    If Port = "" Then Port = "1972"
                    LogonConnection.Port = Port
                    LogonConnection.Database = txtDatabaseSQLOracleCache.Text
                    LogonConnection.Username = txtUsernameSQLOracleCache.Text
                    LogonConnection.Password = txtPasswordSQLOracleCache.Text
                    LogonConnection.Trusted = chkTrusted.Checked
                    LogonConnection.Quicklogon = chkQuickLogon.Checked
                    LogonConnection.Prefix = chkPrefix.Checked
                    LogonConnection.TLSSSL = ChkSSLTLS.Checked

                Case "SQL Client" 'Microsoft SQL Server

                    LogonConnection.Server = txtServerSQLOracleCache.Text
                    LogonConnection.Instance = txtInstanceSQLOracleCache.Text
                    ' Unlike the InterSystems branches, the port is taken as typed, so an empty
                    ' box stays empty.
                    LogonConnection.Port = txtPortSQLOracleCache.Text
                    LogonConnection.Database = txtDatabaseSQLOracleCache.Text
                    LogonConnection.Username = txtUsernameSQLOracleCache.Text
                    LogonConnection.Password = txtPasswordSQLOracleCache.Text
                    LogonConnection.Trusted = chkTrusted.Checked
                    LogonConnection.Quicklogon = chkQuickLogon.Checked
                    LogonConnection.Prefix = chkPrefix.Checked
                    LogonConnection.Encrypted = ChkSQLEncryptConnection.Checked
                    LogonConnection.TrustServerCertificate = ChkTrustServerCertificate.Checked
                    ' Marks this as the only branch where SetServerName is told the target is SQL
                    ' Server.
                    MsSQL = True

                Case "Oracle" 'Oracle

                    LogonConnection.Server = TxtDataSourceOracle.Text
                    LogonConnection.Username = TxtUserNameOracle.Text
                    LogonConnection.Password = TxtPasswordOracle.Text
                    LogonConnection.Trusted = chkTrusted.Checked
                    LogonConnection.Quicklogon = chkQuickLogon.Checked
                    LogonConnection.Prefix = chkPrefix.Checked

                Case "Standard ODBC" 'Standard ODBC

                    LogonConnection.Username = txtUsernameODBC.Text
                    LogonConnection.Password = txtPasswordODBC.Text
                    LogonConnection.Quicklogon = chkQuickLogon.Checked
                    LogonConnection.Prefix = chkPrefix.Checked
                    ' The DSN combo is read through its TextEdit text, so a typed value not in the
                    ' list is also kept.
                    LogonConnection.DSN = CType(cmbDSN, DevExpress.XtraEditors.TextEdit).Text

                Case "Rocket U2"

                    LogonConnection.Username = TxtUsernameRocketU2.Text
                    LogonConnection.Password = TxtPasswordRocketU2.Text
                    LogonConnection.Quicklogon = chkQuickLogon.Checked
                    LogonConnection.Prefix = chkPrefix.Checked
                    LogonConnection.Database = TxtDatabaseRocketU2.Text
                    LogonConnection.Server = TxtServerRocketU2.Text
                    ' For this platform, SelectProduct carries the chosen platform name rather
                    ' than a product filter.
                    LogonConnection.SelectProduct = CType(CmbPlatformRocketU2, DevExpress.XtraEditors.TextEdit).Text

                Case "Snowflake"

                    LogonConnection.Username = TxtUsernameSnowflake.Text
                    LogonConnection.Password = TxtPasswordSnowflake.Text
                    LogonConnection.Quicklogon = chkQuickLogon.Checked
                    LogonConnection.Prefix = chkPrefix.Checked
                    LogonConnection.DSN = CType(CmbDSNSnowflake, DevExpress.XtraEditors.TextEdit).Text

                Case "Select Platform"
                    LogonConnection.Username = txtUsernameSelectPlatform.Text
                    LogonConnection.Password = txtPasswordSelectPlatform.Text
                    LogonConnection.Quicklogon = chkQuickLogon.Checked
                    LogonConnection.Server = txtServerNameSelectPlatform.Text
                    LogonConnection.DSN = CType(cmbDSNSelectPlatform, DevExpress.XtraEditors.TextEdit).Text
                    LogonConnection.SelectProduct = CType(cmbPlatform, DevExpress.XtraEditors.TextEdit).Text

                Case "Standard OLEDB"

                    LogonConnection.Username = txtUserNameOLEDB.Text
                    LogonConnection.Password = txtPasswordOLEDB.Text
                    LogonConnection.Quicklogon = chkQuickLogon.Checked
                    LogonConnection.Prefix = chkPrefix.Checked
                    ' Under Standard OLEDB, the provider name is carried in the DSN field.
                    LogonConnection.DSN = CType(cmbProvider, DevExpress.XtraEditors.TextEdit).Text

                Case "MS Access"

                    LogonConnection.Username = txtUsernameAccess.Text
                    LogonConnection.Password = txtPasswordAccess.Text
                    LogonConnection.Quicklogon = chkQuickLogon.Checked
                    LogonConnection.Prefix = chkPrefix.Checked
                    LogonConnection.Database = txtDatabaseAccess.Text

                Case "Microsoft OLE DB for ODBC"
                    LogonConnection.Username = txtUsernameADO.Text
                    LogonConnection.Password = txtPasswordADO.Text
                    LogonConnection.Quicklogon = chkQuickLogon.Checked
                    LogonConnection.Prefix = chkPrefix.Checked
                    LogonConnection.DSN = CType(cmbDSNAdo, DevExpress.XtraEditors.TextEdit).Text

                Case "RevQ SaaS"

                    LogonConnection.Username = TxtRevQUsername.Text
                    LogonConnection.Server = TxtRevQServer.Text
                    LogonConnection.Password = TxtRevQPassword.Text
                    ' For this connection type, the organisation is kept in the DSN field.
                    LogonConnection.DSN = TxtRevQOrganization.Text
                    LogonConnection.Quicklogon = chkQuickLogon.Checked
                    LogonConnection.Prefix = chkPrefix.Checked

                Case "InterProse ACE"

                    ' The API key is stored as Username, the report name as Password, the
                    ' parameter as SelectProduct and the customer ID as DSN. WriteProfile and the
                    ' encoding step treat them under those names.
                    LogonConnection.Username = TxtACEAPIKey.Text
                    LogonConnection.Password = TxtACEReportName.Text
                    LogonConnection.Server = TxtACEServer.Text

                    LogonConnection.SelectProduct = TxtParameter.Text
                    LogonConnection.DSN = TxtACECustomerID.Text
                    LogonConnection.Prefix = chkPrefix.Checked
                    LogonConnection.Quicklogon = chkQuickLogon.Checked


                Case "InterSystems DeepSee"

                    LogonConnection.Server = TxtDeepSeeServer.Text

                    LogonConnection.Quicklogon = chkQuickLogon.Checked

                    If LogonConnection.Server.EndsWith("/") = False Then
                        LogonConnection.Server = LogonConnection.Server & "/"
                    End If

                    LogonConnection.Username = TxtDeepSeeUserName.Text

                    LogonConnection.Password = TxtDeepSeePassword.Text

                Case "InterSystems IRIS BI"

                    LogonConnection.Server = TxtDeepSeeServer.Text

                    LogonConnection.Quicklogon = chkQuickLogon.Checked

                    If LogonConnection.Server.EndsWith("/") = False Then
                        LogonConnection.Server = LogonConnection.Server & "/"
                    End If

                    LogonConnection.Username = TxtDeepSeeUserName.Text

                    LogonConnection.Password = TxtDeepSeePassword.Text

                Case "QuaneVo"
                    LogonConnection.Server = TxtWRURL.Text
                    LogonConnection.Prefix = chkPrefix.Checked
                    ' Stores the use-API-key checkbox state in SelectProduct. The real key value
                    ' goes to APIKey, which is saved under the "DSCXValue" entry.
                    LogonConnection.SelectProduct = ChkWRUseAPIKey.Checked
                    LogonConnection.Username = TxtWRUsername.Text

                    LogonConnection.Password = TxtWRPassword.Text
                    LogonConnection.Database = CmbWRConnections.EditValue
                    LogonConnection.APIKey = TxtQuaneVoValue.EditValue
                    LogonConnection.Trusted = ChkWRAD.Checked
                    ' QuaneVo, Datasent and MySQL force quick logon on, whatever chkQuickLogon
                    ' shows.
                    LogonConnection.Quicklogon = True

                Case "Datasent"

                    LogonConnection.Server = TxtDatasentServer.Text

                    LogonConnection.Username = TxtDatasentUsername.Text

                    LogonConnection.Password = TxtDatasentPassword.Text
                    LogonConnection.Quicklogon = True

                Case "MySQL" 'Katabat MySQL 

                    LogonConnection.Server = txtServerKatabat.Text
                    LogonConnection.Port = txtPortKatabat.Text
                    LogonConnection.Database = txtDatabaseKatabat.Text
                    LogonConnection.Username = txtUsernameKatabat.Text
                    LogonConnection.Password = txtPasswordKatabat.Text
                    LogonConnection.Prefix = chkPrefix.Checked
                    LogonConnection.Quicklogon = True

            End Select

            If CType(cmbConnectionType, DevExpress.XtraEditors.TextEdit).Text = "QuaneVo" Then
                If LogonConnection.Server.EndsWith("/") Then
                    LogonConnection.Server = LogonConnection.Server.Substring(0, LogonConnection.Server.Length - 1)
                End If
            End If

            'New Connection Properties VDMConnectionProfile when connection created
            VDMConnectionProfile = New ConnectionProfile

            ' The key material for every encoded value. A machine-specific name, or the roaming
            ' seed when roaming is ticked, is joined with the fixed suffix passed in each call
            ' below. A roaming profile therefore depends on GetRoamingSeed returning the same
            ' value wherever the profile is read.
            Dim ServerName As String = System.Environment.MachineName
            If ChkRoaming.Checked Then
                ServerName = GetRoamingSeed()
            End If

            ' NOTE WE NEED TO ENCODE ALL PROPERTIES, IF ANYONE IS SAVED AS A PLAIN STRING ALL OTHER PASSWORDS FOLLOWING A PLAIN STRING ARE ALSO LEFT AS PLAIN TEXT
            ' Then I create a concatenation of gathered during this runtime, the current Systems name and a Salt.
            ' If the profile is later shared it cannot be decrypted on another machine
            PasswordEncodingProfiles(SetServerName(LogonConnection.Server, LogonConnection.Instance, LogonConnection.Port, MsSQL), ServerName & "-XrO0VtQa*$2", "Server")
            ' Each call converts or encodes one LogonConnection value and stores it on
            ' VDMConnectionProfile under the property chosen by its third argument. That name must
            ' match a Case in PasswordEncodingProfiles, or the value is dropped.
            PasswordEncodingProfiles(LogonConnection.Database, ServerName & "-XrO0VtQa*$2", "Database")
            PasswordEncodingProfiles(LogonConnection.Username, ServerName & "-XrO0VtQa*$2", "DatabaseLoginUserName")
            PasswordEncodingProfiles(LogonConnection.Password, ServerName & "-XrO0VtQa*$2", "DatabaseLoginPassword")
            ' Flag values go through ToString so that PasswordEncodingProfiles can convert them
            ' back with CBool. They end up stored as Booleans, not as encrypted text.
            PasswordEncodingProfiles(LogonConnection.Trusted.ToString, ServerName & "-XrO0VtQa*$2", "TrustedConnection")
            PasswordEncodingProfiles(LogonConnection.ConnectionType, ServerName & "-XrO0VtQa*$2", "ConnectionType")
            PasswordEncodingProfiles(LogonConnection.TLSSSL, ServerName & "-XrO0VtQa*$2", "TLSSSL")
            PasswordEncodingProfiles(LogonConnection.UseDataServiceConnector, ServerName & "-XrO0VtQa*$2", "UseDataServiceConnector")
            PasswordEncodingProfiles(LogonConnection.DataServiceConnector, ServerName & "-XrO0VtQa*$2", "DataServiceConnector")
            PasswordEncodingProfiles(LogonConnection.APIKey, ServerName & "-XrO0VtQa*$2", "DSCXValue")
            PasswordEncodingProfiles(LogonConnection.DSN, ServerName & "-XrO0VtQa*$2", "DSN")
            PasswordEncodingProfiles(LogonConnection.SelectProduct, ServerName & "-XrO0VtQa*$2", "SelectProduct")
            PasswordEncodingProfiles(LogonConnection.Prefix.ToString, ServerName & "-XrO0VtQa*$2", "PrefixSchema")
            PasswordEncodingProfiles(LogonConnection.Quicklogon.ToString, ServerName & "-XrO0VtQa*$2", "QuickLogon")
            ' Encrypted and TrustServerCertificate are set only in the SQL Client branch. For
            ' other types they carry over from whatever LogonConnection already held.
            PasswordEncodingProfiles(LogonConnection.Encrypted.ToString, ServerName & "-XrO0VtQa*$2", "Encrypted")
            PasswordEncodingProfiles(LogonConnection.TrustServerCertificate.ToString, ServerName & "-XrO0VtQa*$2", "TrustServerCertificate")


            ' Named-save path: the name is trimmed, and a blank name turns the label red, marks it
            ' with "*" and cancels Finish.
            If chkSaveAsConnectionProfile.Checked Then
                If TxtConnectionProfileName.Text.Trim <> "" Then
                    ' The existence check builds the same path that WriteProfile will build from
                    ' the trimmed name.
                    If File.Exists(GlobalVars.VDMSettings.ProfilesDirectory & "Connections\" & TxtConnectionProfileName.Text.Trim & ".vdmcp") = False Then
                        LblProfileConnectionName.ForeColor = Color.Black
                        LblProfileConnectionName.Text = "Profile Name"
                        WriteProfile(TxtConnectionProfileName.Text.Trim)
                    Else

                        ' Only Yes overwrites the existing file. No and Cancel both reset the
                        ' label and keep the wizard open without writing anything.
                        Select Case ShowDevExpressYesNoCancelPrompt("This profile already exists, would you like to overwrite it?", "Overwrite Profile")
                            Case DialogResult.Yes
                                LblProfileConnectionName.ForeColor = Color.Black
                                LblProfileConnectionName.Text = "Profile Name"
                                WriteProfile(TxtConnectionProfileName.Text.Trim)
                            Case DialogResult.Cancel
                                LblProfileConnectionName.ForeColor = Color.Black
                                LblProfileConnectionName.Text = "Profile Name"
                                e.Cancel = True
                            Case DialogResult.No
                                LblProfileConnectionName.ForeColor = Color.Black
                                LblProfileConnectionName.Text = "Profile Name"
                                e.Cancel = True
                        End Select

                    End If
                Else
                    LblProfileConnectionName.ForeColor = Color.Red
                    LblProfileConnectionName.Text = "*Profile Name"
                    e.Cancel = True
                End If
            Else

                ' Without a chosen profile name, ConnectionName is passed. If it is empty,
                ' WriteProfile shows a save dialog instead.
                WriteProfile(ConnectionName)
            End If

            ' WriteProfile resets Canceled to False only when it has a file name to write, so a
            ' True value still present here cancels Finish.
            If Canceled = True Then e.Cancel = True

        Catch ex As Exception
            ' Any exception from field copying, encoding (such as CBool on text that is not a
            ' Boolean) or writing ends up here. The finish is cancelled and the message is shown
            ' to the user.
            e.Cancel = True
            DevExpress.XtraEditors.XtraMessageBox.Show("Error saving Connection profile. " & ex.Message, "Connection Profile", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Writes VDMConnectionProfile to disk, so it must run after the encoding calls have filled
    ''' that profile. The Name argument is either a bare profile name or empty.
    ''' </summary>
    Private Sub WriteProfile(Name As String)
        Try

            Try

                If Name <> "" Then
                    ' A bare name is placed in the Connections folder with the .vdmcp extension.
                    ' For example, "Live" becomes ProfilesDirectory & "Connections\Live.vdmcp".
                    ' The direct concatenation requires ProfilesDirectory to end with a path
                    ' separator.
                    Name = GlobalVars.VDMSettings.ProfilesDirectory & "Connections\" & Name & ".vdmcp"


                Else
                    sfdProfile.InitialDirectory = GlobalVars.VDMSettings.ProfilesDirectory & "Connections"
                    sfdProfile.Filter = "Connection Profiles (*.vdmcp)|*.vdmcp"

                    ' The dialog's result is not checked. Only the FileName it leaves behind
                    ' decides whether anything is written.
                    sfdProfile.ShowDialog()
                    Name = sfdProfile.FileName
                End If
                ' An empty name at this point writes nothing and leaves Canceled unchanged.
                If Name <> "" Then


                    Canceled = False

                    Name = Name.Trim

                    ' The StreamWriter(path) constructor creates the file or replaces an existing
                    ' one, so choosing Yes on the overwrite prompt fully replaces the old profile.
                    Dim sw As New StreamWriter(Name)
                    ' Each entry is one "!!Key!!value" line ending in CRLF. The version comes
                    ' first, followed by the fixed set of connection keys in this order. Text
                    ' values are written in their encoded form, and flags as True/False.
                    sw.Write("!!Version!!" & AppVersion.ToString & vbCrLf)
                    sw.Write("!!Server!!" & VDMConnectionProfile.LoginServer & vbCrLf)
                    sw.Write("!!Database!!" & VDMConnectionProfile.LoginDatabase & vbCrLf)
                    sw.Write("!!DatabaseLoginUserName!!" & VDMConnectionProfile.LoginUserName & vbCrLf)
                    sw.Write("!!DatabaseLoginPassword!!" & VDMConnectionProfile.LoginPassword & vbCrLf)
                    sw.Write("!!TrustedConnection!!" & VDMConnectionProfile.LoginTrustedConnection & vbCrLf)
                    sw.Write("!!ConnectionType!!" & VDMConnectionProfile.LoginConnectionType & vbCrLf)
                    sw.Write("!!TLSSSL!!" & VDMConnectionProfile.TLSSSL & vbCrLf)
                    sw.Write("!!UseDataServiceConnector!!" & VDMConnectionProfile.UseDataServiceConnector & vbCrLf)
                    sw.Write("!!DataServiceConnector!!" & VDMConnectionProfile.DataServiceConnector & vbCrLf)
                    sw.Write("!!DSCXValue!!" & VDMConnectionProfile.APIKey & vbCrLf)
                    sw.Write("!!DSN!!" & VDMConnectionProfile.LoginDSN & vbCrLf)
                    sw.Write("!!SelectProduct!!" & VDMConnectionProfile.LoginSelectProduct & vbCrLf)
                    sw.Write("!!PrefixSchema!!" & VDMConnectionProfile.LoginPrefixSchema & vbCrLf)
                    sw.Write("!!QuickLogon!!" & VDMConnectionProfile.LoginQuickLogon & vbCrLf)
                    sw.Write("!!Encrypted!!" & VDMConnectionProfile.Encrypted & vbCrLf)
                    sw.Write("!!TrustServerCertificate!!" & VDMConnectionProfile.TrustServerCertificate & vbCrLf)


                    ' Each checked schema is written as its own "!!Schema!!" line. A schema whose
                    ' value equals this profile's own file name (compared case-insensitively) is
                    ' skipped.
                    For SchemaCount As Integer = 0 To CmbSchemas.Properties.Items.Count - 1

                        If CmbSchemas.Properties.Items.Item(SchemaCount).CheckState = CheckState.Checked Then
                            ' Compares against the file name without folder or extension. For
                            ' example, when saving "C:\P\Connections\Sales.vdmcp", a checked entry
                            ' "sales" is skipped.
                            If CmbSchemas.Properties.Items.Item(SchemaCount).Value <> Path.GetFileNameWithoutExtension(Name) Then

                                sw.Write("!!Schema!!" & CmbSchemas.Properties.Items.Item(SchemaCount).Value & vbCrLf)

                            End If
                        End If
                    Next

                    ' Checked additional profiles are listed as "!!Profile!!" lines. The profile
                    ' being saved is left out so that it does not refer to itself.
                    For ProfileCount As Integer = 0 To CmbAdditionalProfiles.Properties.Items.Count - 1

                        If CmbAdditionalProfiles.Properties.Items.Item(ProfileCount).CheckState = CheckState.Checked Then
                            If CmbAdditionalProfiles.Properties.Items.Item(ProfileCount).Value <> Path.GetFileNameWithoutExtension(Name) Then

                                sw.Write("!!Profile!!" & CmbAdditionalProfiles.Properties.Items.Item(ProfileCount).Value & vbCrLf)

                            End If
                        End If

                    Next

                    sw.Close()

                End If

            Catch ex As Exception

                ' Logs the failure with event number 3254 against the currently selected
                ' application connection, then rethrows so that the Finish handler cancels and
                ' reports it.
                WriteLog(ProcessID, RunInfo.View.ViewName, "Error saving Connection profile. " & ex.Message, False, "", "Error", 3254, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                Throw
            End Try


        Catch ex As Exception
            ' The outer handler only rethrows, so errors still reach the caller with their
            ' original stack.
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Stores one LogonConnection value on VDMConnectionProfile, using VariableName to choose the
    ''' property. A new Simple3Des is built from Password on every call, so each value is encrypted
    ''' with the same machine-derived key.
    ''' </summary>
    Private Sub PasswordEncodingProfiles(PlainText As String, Password As String, VariableName As String)
        ' A value never set (Nothing) stays unset and is written blank.
        If PlainText Is Nothing Then Exit Sub
        Try
            Dim Encoder As New Simple3Des(Password)
            ' Encryption runs for every value, including flags. For flag names the encrypted
            ' result is discarded and the Boolean is stored instead.
            Dim EncodedText As String = Encoder.EncryptData(PlainText)

            Select Case VariableName
                Case "Server"
                    VDMConnectionProfile.LoginServer = EncodedText
                Case "Database"
                    VDMConnectionProfile.LoginDatabase = EncodedText
                Case "DatabaseLoginUserName"
                    VDMConnectionProfile.LoginUserName = EncodedText
                Case "DatabaseLoginPassword"
                    VDMConnectionProfile.LoginPassword = EncodedText
                Case "TrustedConnection"
                    ' CBool accepts "True" or "False" from the ToString calls in the Finish
                    ' handler. Any other text throws, and the exception propagates to the caller.
                    VDMConnectionProfile.LoginTrustedConnection = CBool(PlainText)
                Case "TLSSSL"
                    VDMConnectionProfile.TLSSSL = CBool(PlainText)
                Case "UseDataServiceConnector"
                    VDMConnectionProfile.UseDataServiceConnector = CBool(PlainText)
                Case "DataServiceConnector"
                    VDMConnectionProfile.DataServiceConnector = EncodedText
                Case "DSCXValue"
                    VDMConnectionProfile.APIKey = EncodedText
                Case "ConnectionType"
                    ' The connection type is stored encrypted like the other text fields, so
                    ' reading it back requires the same key.
                    VDMConnectionProfile.LoginConnectionType = EncodedText
                Case "DSN"
                    VDMConnectionProfile.LoginDSN = EncodedText
                Case "SelectProduct"
                    VDMConnectionProfile.LoginSelectProduct = EncodedText
                Case "PrefixSchema"
                    VDMConnectionProfile.LoginPrefixSchema = CBool(PlainText)
                Case "QuickLogon"
                    VDMConnectionProfile.LoginQuickLogon = CBool(PlainText)
                Case "Encrypted"
                    VDMConnectionProfile.Encrypted = CBool(PlainText)
                Case "TrustServerCertificate"
                    VDMConnectionProfile.TrustServerCertificate = CBool(PlainText)
            End Select

        Catch ex As Exception
            Throw
        End Try
    End Sub
End Class
