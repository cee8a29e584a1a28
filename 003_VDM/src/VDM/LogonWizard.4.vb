' Saves the connection settings to a line-based profile file and restores them one setting at a
' time, and also joins server, user and password into one login string. SaveProfile reads the
' settings from ForteConnection and the checked items in CmbSchemas and CmbAdditionalProfiles,
' then writes one "key value" line for each. LoadFortePreferencesIntoConnection takes one key and
' value and puts it back on ForteConnection, so the key names in both methods must stay the same.
' Option Compare Text makes every string comparison here ignore case, including the Select Case
' keys and the profile-name checks.
Option Compare Text

Imports VDM.Classes
Imports VDM.Base
Imports VDMDataAccess
Imports VDMResources
Imports DevExpress.XtraEditors

Namespace VDM
Partial Public Class LogonWizard
    Inherits DevExpress.XtraEditors.XtraForm

    Private changeLoginHistory As Boolean
    Friend WithEvents CmbAdditionalProfiles As DevExpress.XtraEditors.CheckedComboBoxEdit
    Friend WithEvents CmbSchemas As DevExpress.XtraEditors.CheckedComboBoxEdit

    Private Sub SaveProfile(profileFileName As String)
        Try
            Try
                ' A name that is passed in is treated as a bare profile name, so "Work" becomes
                ' ProfilesDirectory & "Profiles\Work.prf" and no dialog appears.
                If profileFileName <> "" Then
                    profileFileName = SharedFunctions.ProfilesDirectory & "Profiles\" & profileFileName & ".prf"
                Else
                    ' Only show the folder path, if we don't have a file name.
                    sfdProfile.InitialDirectory = SharedFunctions.ProfilesDirectory & "Profiles\"
                    sfdProfile.Filter = "Profile files (*.prf)|*.prf"
                    Dim result As DialogResult = sfdProfile.ShowDialog()
                    ' If the dialog is cancelled, profileFileName stays empty and the check below
                    ' skips writing altogether.
                    If result = DialogResult.OK Then
                        profileFileName = sfdProfile.FileName
                    End If
                End If

                If profileFileName <> "" Then

                    ' The flag is cleared as soon as a target file is known, before anything is
                    ' written, so it is already False even if writing fails later.
                    changeLoginHistory = False

                    profileFileName = profileFileName.Trim
                    ' Save a file version.
                    Dim versionwriter As New IO.StreamWriter(profileFileName)
                    ' The version line comes first, and every line after it is a key, one space
                    ' and a value. Boolean settings are joined as "True" or "False", which the
                    ' CBool calls in LoadFortePreferencesIntoConnection turn back into Booleans.
                    versionwriter.Write("version 2" & vbCrLf)

                    versionwriter.Write("user_defined_server " & ForteConnection.LoginServer & vbCrLf)
                    versionwriter.Write("user_defined_database " & ForteConnection.LoginDatabase & vbCrLf)
                    versionwriter.Write("user_defined_username " & ForteConnection.LoginUserName & vbCrLf)
                    versionwriter.Write("user_defined_password " & ForteConnection.LoginPassword & vbCrLf)
                    versionwriter.Write("user_defined_win_security " & ForteConnection.LoginTrustedConnection & vbCrLf)
                    versionwriter.Write("previous_profile " & ForteConnection.LoginConnectionType & vbCrLf)
                    versionwriter.Write("TLSSSL " & ForteConnection.TLSSSL & vbCrLf)
                    versionwriter.Write("UseDataServiceConnector " & ForteConnection.UseDataServiceConnector & vbCrLf)
                    versionwriter.Write("DataServiceConnector " & ForteConnection.DataServiceConnector & vbCrLf)
                    versionwriter.Write("APIKey " & ForteConnection.APIKey & vbCrLf)

                    versionwriter.Write("previous_user_defined_ODBC " & ForteConnection.LoginDSN & vbCrLf)
                    versionwriter.Write("SelectProduct " & ForteConnection.LoginSelectProduct & vbCrLf)
                    versionwriter.Write("PrefixSchema " & ForteConnection.LoginPrefixSchema & vbCrLf)
                    versionwriter.Write("Quicklogon " & ForteConnection.LoginQuickLogon & vbCrLf)
                    versionwriter.Write("Encrypted " & ForteConnection.Encrypted & vbCrLf)
                    versionwriter.Write("TrustServerCertificate " & ForteConnection.TrustServerCertificate & vbCrLf)

                    ' Each checked schema is written as its own extra_DB_Selected line, except one
                    ' whose value matches the profile's own file name without extension, ignoring
                    ' case. Saving Sales.prf with "SALES" and "HR" checked writes only HR.
                    For t = 0 To CmbSchemas.Properties.Items.Count - 1
                        If CmbSchemas.Properties.Items(t).CheckState = CheckState.Checked Then
                            If CmbSchemas.Properties.Items(t).Value <> IO.Path.GetFileNameWithoutExtension(profileFileName) Then
                                versionwriter.Write("extra_DB_Selected " & CmbSchemas.Properties.Items(t).Value & vbCrLf)
                            End If
                        End If
                    Next t

                    ' Additional profiles follow the same rule, so a profile never lists itself as
                    ' an extra_Profile.
                    For i = 0 To CmbAdditionalProfiles.Properties.Items.Count - 1
                        If CmbAdditionalProfiles.Properties.Items(i).CheckState = CheckState.Checked Then
                            If CmbAdditionalProfiles.Properties.Items(i).Value <> IO.Path.GetFileNameWithoutExtension(profileFileName) Then
                                versionwriter.Write("extra_Profile " & CmbAdditionalProfiles.Properties.Items(i).Value & vbCrLf)
                            End If
                        End If
                    Next i

                    versionwriter.Close()
                End If
            Catch ex As Exception
                ' Errors from building the path, showing the dialog or writing are reported here,
                ' and the outer Catch silently drops any exception thrown while reporting.
                ApplicationAlert(MainForm, owner.View.ViewName, "Save profile form error. " & ex.Message, False, "", "LogonWizard", 3254, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
            End Try
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' String settings store the result of Simple3Des.EncryptData(preferenceValue), with
    ''' preferenceSQLValue passed to the Simple3Des constructor. Boolean settings use CBool on the
    ''' raw preferenceValue. Keys that match no Case, such as version, extra_DB_Selected and
    ''' extra_Profile, change nothing.
    ''' </summary>
    Private Sub LoadFortePreferencesIntoConnection(preferenceValue As String, preferenceSQLValue As String, preferenceType As String)
        Try

            ' Simple3Des is built before the Select, so if it throws, the Catch swallows the error
            ' and even a Boolean key leaves ForteConnection unchanged.
            Dim Simple3Des As New Simple3Des(preferenceSQLValue)
            Dim currentValue As String = Simple3Des.EncryptData(preferenceValue)

            ' Because of Option Compare Text, keys match without regard to case, so "quicklogon"
            ' sets LoginQuickLogon.
            Select Case preferenceType

                Case "user_defined_server"
                    ForteConnection.LoginServer = currentValue

                Case "user_defined_database"
                    ForteConnection.LoginDatabase = currentValue

                Case "user_defined_username"
                    ForteConnection.LoginUserName = currentValue

                Case "user_defined_password"
                    ForteConnection.LoginPassword = currentValue

                Case "user_defined_win_security"
                    ' A value CBool cannot parse, such as "yes", throws and is swallowed, so the
                    ' earlier value of the setting is kept.
                    ForteConnection.LoginTrustedConnection = CBool(preferenceValue)

                Case "TLSSSL"
                    ForteConnection.TLSSSL = CBool(preferenceValue)

                Case "UseDataServiceConnector"
                    ForteConnection.UseDataServiceConnector = CBool(preferenceValue)

                Case "DataServiceConnector"
                    ForteConnection.DataServiceConnector = currentValue

                Case "APIKey"
                    ForteConnection.APIKey = currentValue

                Case "previous_profile"
                    ForteConnection.LoginConnectionType = currentValue

                Case "previous_user_defined_ODBC"
                    ForteConnection.LoginDSN = currentValue

                Case "SelectProduct"
                    ForteConnection.LoginSelectProduct = currentValue

                Case "PrefixSchema"
                    ForteConnection.LoginPrefixSchema = CBool(preferenceValue)

                Case "Quicklogon"
                    ForteConnection.LoginQuickLogon = CBool(preferenceValue)

                Case "Encrypted"
                    ForteConnection.Encrypted = CBool(preferenceValue)

                Case "TrustServerCertificate"
                    ForteConnection.TrustServerCertificate = CBool(preferenceValue)

            End Select
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Always returns a String, even though the return type is Object. A user name goes on a new
    ''' line after ServerOrDatabase, and a password is joined after the separator. A Nothing
    ''' argument counts as empty, because VB treats Nothing as equal to "".
    ''' </summary>
    Private Function M_CombinedLogin(ServerOrDatabase As String, UserName As String, Password As String, DB2IPassword As Boolean) As Object
        Dim newCombinedLogin As String = ""
        Dim passwordSeparator As String = "Δ"
        ' With DB2IPassword False, ("srv","bob","pw") gives "srv" & vbCrLf & "bobΔpw". With
        ' DB2IPassword True it gives "srv" & vbCrLf & "bob_pw".
        If DB2IPassword = True Then
            passwordSeparator = "_"
        End If
        If UserName = "" And Password = "" Then
            newCombinedLogin = ServerOrDatabase
        ElseIf UserName <> "" And Password <> "" Then
            newCombinedLogin = ServerOrDatabase & vbCrLf & UserName & passwordSeparator & Password
        ElseIf UserName <> "" And Password = "" Then
            newCombinedLogin = ServerOrDatabase & vbCrLf & UserName
        ElseIf UserName = "" And Password <> "" Then
            newCombinedLogin = ServerOrDatabase & passwordSeparator & Password
        End If
        Return newCombinedLogin
    End Function

End Class
End Namespace
