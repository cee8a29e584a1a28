' Handles the wizard's Finish click. It reads the chosen connection type, copies the matching
' input controls into the shared Application.CurrentConnectionProfile, then writes each profile
' field through EncryptAndSaveKey under one prefix built from the machine name or the account's
' domain SID. It then saves a connection profile through SaveConnectionProfile, asking before it
' overwrites an existing .json file. A missing profile name, a declined overwrite,
' ConnectionTypeChanged and any exception all set e.Cancel, which keeps the wizard open. Option
' Compare Text makes every = and Select Case string comparison in the file case-insensitive.
Option Compare Text

Imports DevExpress.XtraEditors

Namespace VDM
Partial Public Class LogonWizard
    Inherits XtraForm

    ''' <summary>
    ''' Finish handler: copies the fields for the chosen connection type into
    ''' CurrentConnectionProfile, writes each setting encrypted, then saves a connection profile.
    ''' Setting e.Cancel to True keeps the wizard open instead of finishing.
    ''' </summary>
    Private Sub c936136cb51ded207460f3e398509cbf1(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles WizardControl1.FinishClick

        ' Any exception thrown below ends up in the Catch, whether from a translation lookup, the
        ' SID lookup, EncryptAndSaveKey or SaveConnectionProfile. Keys written before the failure
        ' stay written and the later ones are skipped.
        Try
            ' This is a local, so it starts as False on every Finish click; a True from an earlier
            ' click never carries over to a different type.
            Dim ExcludeMachineName As Boolean = False

            ' ConnectionType is set first because the Select Case below branches on it, and it is
            ' saved later as one of the encrypted settings.
            Application.CurrentConnectionProfile.ConnectionType = CType(Me.cmbConnectionType, TextEdit).Text

            ' The Case values are translated strings, compared case-insensitively because of
            ' Option Compare Text. A type that matches no Case changes no fields. Fields a branch
            ' does not set keep whatever CurrentConnectionProfile already held, and they are still
            ' written out below.
            Select Case Application.CurrentConnectionProfile.ConnectionType

                ' The first three Case branches read the same txt*SQLOracleCache boxes and set the
                ' same fields, so they yield identical profiles apart from ConnectionType itself;
                ' a change to one usually has to be repeated in the other two.
                Case Languages.Translation("110757")
                    Application.CurrentConnectionProfile.Server = Me.txtServerSQLOracleCache.Text
                    Application.CurrentConnectionProfile.Instance = Me.txtInstanceSQLOracleCache.Text
                    ' Only an exactly empty box triggers the fallback below; a port of one or more
                    ' spaces is not equal to "" and is stored as typed.
                    Dim portValue As String = Me.txtPortSQLOracleCache.Text
                    ' An empty port falls back to the value of translation "126243". Only the
                    ' first three types do this; the "110725" and "122688" branches store an empty
                    ' port as entered.
                    If portValue = "" Then
                        portValue = Languages.Translation("126243")
                    End If
                    Application.CurrentConnectionProfile.Port = portValue
                    Application.CurrentConnectionProfile.Database = Me.txtDatabaseSQLOracleCache.Text
                    Application.CurrentConnectionProfile.Username = Me.txtUsernameSQLOracleCache.Text
                    Application.CurrentConnectionProfile.Password = Me.txtPasswordSQLOracleCache.Text
                    Application.CurrentConnectionProfile.Trusted = Me.chkTrusted.Checked
                    Application.CurrentConnectionProfile.Quicklogon = Me.chkQuickLogon.Checked
                    Application.CurrentConnectionProfile.Prefix = Me.chkPrefix.Checked
                    ' TLSSSL is assigned only in the first three branches; every other type keeps
                    ' the previous TLSSSL value and still writes it out below.
                    Application.CurrentConnectionProfile.TLSSSL = Me.ChkSSLTLS.Checked
                    ' The three data-service fields are assigned only here, in the next two
                    ' branches and in the "122688" branch.
                    Application.CurrentConnectionProfile.UseDataServiceConnector = ChkUseDataServiceConnector.Checked
                    Application.CurrentConnectionProfile.DataServiceConnector = TxtDataServiceConnector.Text
                    Application.CurrentConnectionProfile.APIKey = TxtDataServiceAPIKey.Text
                Case Languages.Translation("122552")
                    Application.CurrentConnectionProfile.Server = Me.txtServerSQLOracleCache.Text
                    Application.CurrentConnectionProfile.Instance = Me.txtInstanceSQLOracleCache.Text
                    Dim portValue As String = Me.txtPortSQLOracleCache.Text
                    If portValue = "" Then
                        portValue = Languages.Translation("126243")
                    End If
                    Application.CurrentConnectionProfile.Port = portValue
                    Application.CurrentConnectionProfile.Database = Me.txtDatabaseSQLOracleCache.Text
                    Application.CurrentConnectionProfile.Username = Me.txtUsernameSQLOracleCache.Text
                    Application.CurrentConnectionProfile.Password = Me.txtPasswordSQLOracleCache.Text
                    Application.CurrentConnectionProfile.Trusted = Me.chkTrusted.Checked
                    Application.CurrentConnectionProfile.Quicklogon = Me.chkQuickLogon.Checked
                    Application.CurrentConnectionProfile.Prefix = Me.chkPrefix.Checked
                    Application.CurrentConnectionProfile.TLSSSL = Me.ChkSSLTLS.Checked
                    Application.CurrentConnectionProfile.UseDataServiceConnector = ChkUseDataServiceConnector.Checked
                    Application.CurrentConnectionProfile.DataServiceConnector = TxtDataServiceConnector.Text
                    Application.CurrentConnectionProfile.APIKey = TxtDataServiceAPIKey.Text
                Case Languages.Translation("122813")
                    Application.CurrentConnectionProfile.Server = Me.txtServerSQLOracleCache.Text
                    Application.CurrentConnectionProfile.Instance = Me.txtInstanceSQLOracleCache.Text
                    Dim SQLPortValue As String = Me.txtPortSQLOracleCache.Text
                    If SQLPortValue = "" Then
                        SQLPortValue = Languages.Translation("126243")
                    End If
                    Application.CurrentConnectionProfile.Port = SQLPortValue
                    Application.CurrentConnectionProfile.Database = Me.txtDatabaseSQLOracleCache.Text
                    Application.CurrentConnectionProfile.Username = Me.txtUsernameSQLOracleCache.Text
                    Application.CurrentConnectionProfile.Password = Me.txtPasswordSQLOracleCache.Text
                    Application.CurrentConnectionProfile.Trusted = Me.chkTrusted.Checked
                    Application.CurrentConnectionProfile.Quicklogon = Me.chkQuickLogon.Checked
                    Application.CurrentConnectionProfile.Prefix = Me.chkPrefix.Checked
                    Application.CurrentConnectionProfile.TLSSSL = Me.ChkSSLTLS.Checked
                    Application.CurrentConnectionProfile.UseDataServiceConnector = ChkUseDataServiceConnector.Checked
                    Application.CurrentConnectionProfile.DataServiceConnector = TxtDataServiceConnector.Text
                    Application.CurrentConnectionProfile.APIKey = TxtDataServiceAPIKey.Text
                ' This branch reads the same boxes as the first three, but it stores Port as
                ' typed. It is the only branch that sets Encrypted and TrustServerCertificate, and
                ' it leaves TLSSSL and the data-service fields as they were.
                Case Languages.Translation("110725")

                    Application.CurrentConnectionProfile.Server = Me.txtServerSQLOracleCache.Text
                    Application.CurrentConnectionProfile.Instance = Me.txtInstanceSQLOracleCache.Text
                    Application.CurrentConnectionProfile.Port = Me.txtPortSQLOracleCache.Text
                    Application.CurrentConnectionProfile.Database = Me.txtDatabaseSQLOracleCache.Text
                    Application.CurrentConnectionProfile.Username = Me.txtUsernameSQLOracleCache.Text
                    Application.CurrentConnectionProfile.Password = Me.txtPasswordSQLOracleCache.Text
                    Application.CurrentConnectionProfile.Trusted = Me.chkTrusted.Checked
                    Application.CurrentConnectionProfile.Quicklogon = Me.chkQuickLogon.Checked
                    Application.CurrentConnectionProfile.Prefix = Me.chkPrefix.Checked
                    Application.CurrentConnectionProfile.Encrypted = Me.ChkSQLEncryptConnection.Checked
                    Application.CurrentConnectionProfile.TrustServerCertificate = Me.ChkTrustServerCertificate.Checked
                    ' Only this branch sets ExcludeMachineName to True. It is passed to
                    ' GetKeyRegistryName when the server entry is built.
                    ExcludeMachineName = True

                ' This branch sets only Server (taken from TxtDataSourceOracle), Username,
                ' Password and three flags. Instance, Port, Database and DSN keep their earlier
                ' values and are still written below.
                Case Languages.Translation("122728")
                    Application.CurrentConnectionProfile.Server = Me.TxtDataSourceOracle.Text
                    Application.CurrentConnectionProfile.Username = Me.TxtUserNameOracle.Text
                    Application.CurrentConnectionProfile.Password = Me.TxtPasswordOracle.Text
                    Application.CurrentConnectionProfile.Trusted = Me.chkTrusted.Checked
                    Application.CurrentConnectionProfile.Quicklogon = Me.chkQuickLogon.Checked
                    Application.CurrentConnectionProfile.Prefix = Me.chkPrefix.Checked
                ' DSN is set at the end of this branch from the combo's text. Server, Instance,
                ' Port and Database are not touched, so they keep the previous profile's values.
                Case Languages.Translation("110861")
                    Application.CurrentConnectionProfile.Username = Me.txtUsernameODBC.Text
                    Application.CurrentConnectionProfile.Password = Me.txtPasswordODBC.Text
                    Application.CurrentConnectionProfile.Quicklogon = Me.chkQuickLogon.Checked
                    Application.CurrentConnectionProfile.Prefix = Me.chkPrefix.Checked

                    ' The combo is read through its TextEdit Text property, so the displayed text
                    ' is what gets stored in DSN.
                    Application.CurrentConnectionProfile.DSN = CType(Me.cmbDSN, TextEdit).Text
                ' SelectProduct stores the platform combo's text here. Other types reuse
                ' SelectProduct for unrelated values, so its meaning depends on ConnectionType.
                Case Languages.Translation("121986")
                    Application.CurrentConnectionProfile.Username = Me.TxtUsernameRocketU2.Text
                    Application.CurrentConnectionProfile.Password = Me.TxtPasswordRocketU2.Text
                    Application.CurrentConnectionProfile.Quicklogon = Me.chkQuickLogon.Checked
                    Application.CurrentConnectionProfile.Prefix = Me.chkPrefix.Checked
                    Application.CurrentConnectionProfile.Database = Me.TxtDatabaseRocketU2.Text
                    Application.CurrentConnectionProfile.Server = Me.TxtServerRocketU2.Text
                    Application.CurrentConnectionProfile.SelectProduct = CType(Me.CmbPlatformRocketU2, TextEdit).Text
                ' This branch has the same shape as the "110861" branch but takes DSN from
                ' CmbDSNSnowflake.
                Case Languages.Translation("122741")
                    Application.CurrentConnectionProfile.Username = Me.TxtUsernameSnowflake.Text
                    Application.CurrentConnectionProfile.Password = Me.TxtPasswordSnowflake.Text
                    Application.CurrentConnectionProfile.Quicklogon = Me.chkQuickLogon.Checked
                    Application.CurrentConnectionProfile.Prefix = Me.chkPrefix.Checked
                    Application.CurrentConnectionProfile.DSN = CType(Me.CmbDSNSnowflake, TextEdit).Text
                ' Unlike most branches, this one does not set Prefix, so Prefix keeps its previous
                ' value.
                Case Languages.Translation("110821")
                    Application.CurrentConnectionProfile.Username = Me.txtUsernameSelectPlatform.Text
                    Application.CurrentConnectionProfile.Password = Me.txtPasswordSelectPlatform.Text
                    Application.CurrentConnectionProfile.Quicklogon = Me.chkQuickLogon.Checked
                    Application.CurrentConnectionProfile.Server = Me.txtServerNameSelectPlatform.Text
                    Application.CurrentConnectionProfile.DSN = CType(Me.cmbDSNSelectPlatform, TextEdit).Text
                    Application.CurrentConnectionProfile.SelectProduct = CType(Me.cmbPlatform, TextEdit).Text
                ' DSN holds the provider combo's text for this type, not a data source name.
                Case Languages.Translation("143297")
                    Application.CurrentConnectionProfile.Username = Me.txtUserNameOLEDB.Text
                    Application.CurrentConnectionProfile.Password = Me.txtPasswordOLEDB.Text
                    Application.CurrentConnectionProfile.Quicklogon = Me.chkQuickLogon.Checked
                    Application.CurrentConnectionProfile.Prefix = Me.chkPrefix.Checked
                    Application.CurrentConnectionProfile.DSN = CType(Me.cmbProvider, TextEdit).Text
                ' This branch sets Database from txtDatabaseAccess and does not set Server or DSN.
                Case Languages.Translation("110921")
                    Application.CurrentConnectionProfile.Username = Me.txtUsernameAccess.Text
                    Application.CurrentConnectionProfile.Password = Me.txtPasswordAccess.Text
                    Application.CurrentConnectionProfile.Quicklogon = Me.chkQuickLogon.Checked
                    Application.CurrentConnectionProfile.Prefix = Me.chkPrefix.Checked
                    Application.CurrentConnectionProfile.Database = Me.txtDatabaseAccess.Text
                Case Languages.Translation("103277")
                    Application.CurrentConnectionProfile.Username = Me.txtUsernameADO.Text
                    Application.CurrentConnectionProfile.Password = Me.txtPasswordADO.Text
                    Application.CurrentConnectionProfile.Quicklogon = Me.chkQuickLogon.Checked
                    Application.CurrentConnectionProfile.Prefix = Me.chkPrefix.Checked
                    Application.CurrentConnectionProfile.DSN = CType(Me.cmbDSNAdo, TextEdit).Text
                ' The organization box goes into DSN. Prefix is not set, so it keeps its previous
                ' value.
                Case Languages.Translation("103328")
                    Application.CurrentConnectionProfile.Username = Me.TxtRevQUsername.Text
                    Application.CurrentConnectionProfile.Server = Me.TxtRevQServer.Text
                    Application.CurrentConnectionProfile.Password = Me.TxtRevQPassword.Text
                    Application.CurrentConnectionProfile.DSN = Me.TxtRevQOrganization.Text
                    Application.CurrentConnectionProfile.Quicklogon = Me.chkQuickLogon.Checked
                ' The fields are reused for other content. Username holds the API key box,
                ' Password holds the report name, SelectProduct holds the parameter and DSN holds
                ' the customer ID. Anything that reads these settings back has to map them by
                ' ConnectionType.
                Case Languages.Translation("103429")
                    Application.CurrentConnectionProfile.Username = Me.TxtACEAPIKey.Text
                    Application.CurrentConnectionProfile.Password = Me.TxtACEReportName.Text
                    Application.CurrentConnectionProfile.Server = Me.TxtACEServer.Text
                    Application.CurrentConnectionProfile.SelectProduct = Me.TxtParameter.Text
                    Application.CurrentConnectionProfile.DSN = Me.TxtACECustomerID.Text
                    Application.CurrentConnectionProfile.Prefix = Me.chkPrefix.Checked
                    Application.CurrentConnectionProfile.Quicklogon = Me.chkQuickLogon.Checked

                ' Server is assigned first, so the suffix check below tests the newly entered text
                ' rather than the value left from a previous profile.
                Case Languages.Translation("103347")
                    Application.CurrentConnectionProfile.Server = Me.TxtDeepSeeServer.Text

                    Application.CurrentConnectionProfile.Quicklogon = Me.chkQuickLogon.Checked

                    ' The suffix is appended only when missing, so pressing Finish again or
                    ' entering it by hand does not double it.
                    If Not Application.CurrentConnectionProfile.Server.EndsWith(Languages.Translation("106616")) Then
                        ' String.EndsWith is a .NET call, so Option Compare Text does not apply to
                        ' it. The check is case-sensitive, and the suffix is appended again when
                        ' the box already ends with it in different letter case.
                        Application.CurrentConnectionProfile.Server &= Languages.Translation("106616")
                    End If

                    ' These assignments come after the suffix step, and it does not depend on
                    ' them.
                    Application.CurrentConnectionProfile.Username = Me.TxtDeepSeeUserName.Text
                    Application.CurrentConnectionProfile.Password = Me.TxtDeepSeePassword.Text
                ' This branch matches the "103347" branch exactly and reads the same TxtDeepSee
                ' controls.
                Case Languages.Translation("103388")
                    Application.CurrentConnectionProfile.Server = Me.TxtDeepSeeServer.Text

                    Application.CurrentConnectionProfile.Quicklogon = Me.chkQuickLogon.Checked

                    If Not Application.CurrentConnectionProfile.Server.EndsWith(Languages.Translation("106616")) Then
                        Application.CurrentConnectionProfile.Server &= Languages.Translation("106616")
                    End If

                    Application.CurrentConnectionProfile.Username = Me.TxtDeepSeeUserName.Text
                    Application.CurrentConnectionProfile.Password = Me.TxtDeepSeePassword.Text
                ' Server comes from TxtWRURL. The suffix trim after the Select applies only to
                ' this type.
                Case Languages.Translation("103503")
                    Application.CurrentConnectionProfile.Server = Me.TxtWRURL.Text
                    Application.CurrentConnectionProfile.Prefix = Me.chkPrefix.Checked
                    ' SelectProduct receives the check box's Boolean state here, while other
                    ' branches store text in it.
                    Application.CurrentConnectionProfile.SelectProduct = Me.ChkWRUseAPIKey.Checked

                    Application.CurrentConnectionProfile.Username = Me.TxtWRUsername.Text
                    Application.CurrentConnectionProfile.Password = Me.TxtWRPassword.Text
                    ' Database and APIKey take the editors' EditValue rather than their Text, so
                    ' the editor's underlying value is stored, not the displayed text.
                    Application.CurrentConnectionProfile.Database = Me.CmbWRConnections.EditValue
                    Application.CurrentConnectionProfile.APIKey = Me.TxtQuaneVoValue.EditValue
                    Application.CurrentConnectionProfile.Trusted = Me.ChkWRAD.Checked
                    ' These web-service types always store Quicklogon as True, whatever
                    ' chkQuickLogon shows.
                    Application.CurrentConnectionProfile.Quicklogon = True

                ' Only Server, Username and Password come from controls. Database, Port, DSN and
                ' Prefix keep their earlier values.
                Case Languages.Translation("103458")
                    Application.CurrentConnectionProfile.Server = Me.TxtDatasentServer.Text
                    Application.CurrentConnectionProfile.Username = Me.TxtDatasentUsername.Text
                    Application.CurrentConnectionProfile.Password = Me.TxtDatasentPassword.Text

                    Application.CurrentConnectionProfile.Quicklogon = True
                ' This type has its own txt*Katabat boxes but shares the data-service controls
                ' with the first three branches.
                Case Languages.Translation("122688")
                    Application.CurrentConnectionProfile.Server = Me.txtServerKatabat.Text
                    Application.CurrentConnectionProfile.Port = Me.txtPortKatabat.Text
                    Application.CurrentConnectionProfile.Database = Me.txtDatabaseKatabat.Text
                    Application.CurrentConnectionProfile.Username = Me.txtUsernameKatabat.Text
                    Application.CurrentConnectionProfile.Password = Me.txtPasswordKatabat.Text
                    Application.CurrentConnectionProfile.Prefix = Me.chkPrefix.Checked
                    Application.CurrentConnectionProfile.Quicklogon = True
                    Application.CurrentConnectionProfile.UseDataServiceConnector = ChkUseDataServiceConnector.Checked
                    Application.CurrentConnectionProfile.DataServiceConnector = TxtDataServiceConnector.Text
                    Application.CurrentConnectionProfile.APIKey = TxtDataServiceAPIKey.Text

            End Select

            ' The "103503" URL drops its last character when it ends with the "106616" suffix.
            ' This runs after the Select so it sees the final Server value.
            If Me.cmbConnectionType.Text = Languages.Translation("103503") Then
                ' This condition tests the combo's text directly, which matches ConnectionType
                ' because ConnectionType was copied from the combo at the top.
                If Application.CurrentConnectionProfile.Server.EndsWith(Languages.Translation("106616")) Then
                    ' Substring(0, Length - 1) removes exactly one character, whatever the
                    ' suffix's length. For example, a 20-character Server ending with the suffix
                    ' becomes its first 19 characters.
                    Application.CurrentConnectionProfile.Server = Application.CurrentConnectionProfile.Server.Substring(0, Application.CurrentConnectionProfile.Server.Length - 1)
                End If
            End If

            ' NewConnectionProfile is replaced by a fresh instance before the settings are
            ' written.
            Application.NewConnectionProfile = New ConnectionProfile

            ' computerName is used only as the prefix of the storage location passed to each
            ' EncryptAndSaveKey call.
            Dim computerName As String
            computerName = Environment.MachineName
            ' With roaming on, the key prefix is the current account's domain SID instead of
            ' Environment.MachineName. Every account in the same domain therefore yields the same
            ' prefix, whichever machine it runs on.
            If ChkRoaming.Checked Then
                ' GetCurrent returns the identity the process runs under, and AccountDomainSid is
                ' the domain part of that account's SID.
                Dim currentUser As System.Security.Principal.WindowsIdentity = System.Security.Principal.WindowsIdentity.GetCurrent()
                ' For a SID that is not a Windows account SID, AccountDomainSid is Nothing.
                ' ToString then throws, and the Catch cancels Finish before any key has been
                ' written.
                Dim userSID As String = currentUser.User.AccountDomainSid.ToString()
                computerName = userSID
            End If

            ' Every setting is saved under the same prefix (computer name or SID plus translation
            ' "11528"), each with its own entry name. Any code that reads these back must build
            ' the same prefix and names. The server entry combines server, instance and port
            ' through GetKeyRegistryName.
            EncryptAndSaveKey(GetKeyRegistryName(Application.CurrentConnectionProfile.Server, Application.CurrentConnectionProfile.Instance, Application.CurrentConnectionProfile.Port, ExcludeMachineName), computerName & Languages.Translation("11528"), Languages.Translation("110599"))

            ' Each EncryptAndSaveKey call is independent. If one throws, the earlier keys remain
            ' saved and the later ones are not written.
            EncryptAndSaveKey(Application.CurrentConnectionProfile.Database, computerName & Languages.Translation("11528"), Languages.Translation("110612"))

            EncryptAndSaveKey(Application.CurrentConnectionProfile.Username, computerName & Languages.Translation("11528"), Languages.Translation("127287"))

            EncryptAndSaveKey(Application.CurrentConnectionProfile.Password, computerName & Languages.Translation("11528"), Languages.Translation("127330"))

            ' Boolean flags are stored via ToString, giving "True" or "False".
            EncryptAndSaveKey(Application.CurrentConnectionProfile.Trusted.ToString, computerName & Languages.Translation("11528"), Languages.Translation("110654"))

            ' ConnectionType is saved as the translated text that the Select matched on, so the
            ' stored value follows the language in use at save time.
            EncryptAndSaveKey(Application.CurrentConnectionProfile.ConnectionType, computerName & Languages.Translation("11528"), Languages.Translation("110689"))

            ' TLSSSL and UseDataServiceConnector are passed without ToString, unlike the other
            ' flags, so they rely on implicit conversion to EncryptAndSaveKey's parameter type.
            EncryptAndSaveKey(Application.CurrentConnectionProfile.TLSSSL, computerName & Languages.Translation("11528"), Languages.Translation("129340"))
            EncryptAndSaveKey(Application.CurrentConnectionProfile.UseDataServiceConnector, computerName & Languages.Translation("11528"), Languages.Translation("129417"))
            EncryptAndSaveKey(Application.CurrentConnectionProfile.DataServiceConnector, computerName & Languages.Translation("11528"), Languages.Translation("129464"))
            EncryptAndSaveKey(Application.CurrentConnectionProfile.APIKey, computerName & Languages.Translation("11528"), Languages.Translation("129505"))

            ' DSN and SelectProduct are written for every type even though their content varies by
            ' type, as set in the branches above.
            EncryptAndSaveKey(Application.CurrentConnectionProfile.DSN, computerName & Languages.Translation("11528"), Languages.Translation("110940"))

            EncryptAndSaveKey(Application.CurrentConnectionProfile.SelectProduct, computerName & Languages.Translation("11528"), Languages.Translation("110794"))

            EncryptAndSaveKey(Application.CurrentConnectionProfile.Prefix.ToString, computerName & Languages.Translation("11528"), Languages.Translation("110629"))

            EncryptAndSaveKey(Application.CurrentConnectionProfile.Quicklogon.ToString, computerName & Languages.Translation("11528"), Languages.Translation("127373"))

            ' Encrypted and TrustServerCertificate are written for every type, but only the
            ' "110725" branch assigns them; for any other type the stored values are whatever the
            ' profile already held.
            EncryptAndSaveKey(Application.CurrentConnectionProfile.Encrypted.ToString, computerName & Languages.Translation("11528"), Languages.Translation("129353"))

            EncryptAndSaveKey(Application.CurrentConnectionProfile.TrustServerCertificate.ToString, computerName & Languages.Translation("11528"), Languages.Translation("129372"))

            ' The encrypted settings above are already written at this point, so cancelling here
            ' keeps the wizard open but does not undo them.
            If chkSaveAsConnectionProfile.Checked Then
                ' The profile name is trimmed before the check and the save. A blank or all-space
                ' name shows a red prompt and keeps the wizard open.
                If Not TxtConnectionProfileName.Text.Trim = "" Then
                    ' The check and both save paths use the same trimmed name, so the existence
                    ' test looks at the file that SaveConnectionProfile is then asked to write.
                    Dim fileExists As Boolean
                    ' The profile file path is ProfilesDirectory\<name>.json. For example, "Sales
                    ' " becomes Sales.json.
                    fileExists = System.IO.File.Exists(Application.ProfileSettings.ProfilesDirectory & "\" & TxtConnectionProfileName.Text.Trim & ".json")
                    'preliminary check
                    If fileExists = False Then
                        ' The label is reset to black and empty in every non-error path, which
                        ' clears an earlier missing-name prompt.
                        Me.LblProfileConnectionName.ForeColor = System.Drawing.Color.Black
                        ' Clearing the label removes an earlier red missing-name prompt before the
                        ' save.
                        Me.LblProfileConnectionName.Text = ""
                        SaveConnectionProfile(TxtConnectionProfileName.Text.Trim)
                    Else
                        ' The Yes and No captions use the same translation keys that the Response
                        ' is compared against below, so a caption and its Case value always agree.
                        Dim warningMessage = New VDMYesNoCancel()
                        warningMessage.LabelControl1.Text = "A profile with that name already exists. Overwrite it?"
                        warningMessage.YesNoType = "ProfileSave"
                        warningMessage.btnYes.Text = Languages.Translation("9300")
                        warningMessage.btnNo.Text = Languages.Translation("9307")
                        Dim result As DialogResult = warningMessage.ShowDialog()
                        ' The choice is read from the dialog's Response text, compared against the
                        ' translated button captions, rather than from the returned DialogResult.
                        ' A response matching none of the three cases neither saves nor cancels,
                        ' so the wizard finishes without saving a profile.
                        Dim warningResponse As String = warningMessage.Response
                        ' Each case resets the label to black and empty before it acts, so an
                        ' earlier red prompt never survives a choice.
                        Select Case warningResponse
                            ' Yes overwrites the existing .json file through SaveConnectionProfile
                            ' under the same trimmed name.
                            Case Languages.Translation("9300")
                                Me.LblProfileConnectionName.ForeColor = System.Drawing.Color.Black
                                Me.LblProfileConnectionName.Text = ""
                                SaveConnectionProfile(TxtConnectionProfileName.Text.Trim)
                            ' No leaves the existing file untouched and keeps the wizard open with
                            ' the name box as entered.
                            Case Languages.Translation("9307")
                                Me.LblProfileConnectionName.ForeColor = System.Drawing.Color.Black
                                Me.LblProfileConnectionName.Text = ""
                                e.Cancel = True
                            ' Cancel on the dialog acts like No: nothing is saved and the wizard
                            ' stays open.
                            Case Languages.Translation("9312")
                                Me.LblProfileConnectionName.ForeColor = System.Drawing.Color.Black
                                Me.LblProfileConnectionName.Text = ""
                                e.Cancel = True
                        End Select
                    End If
                Else
                    ' The red text stays until a later Finish reaches one of the branches that
                    ' reset the label to black and empty.
                    Me.LblProfileConnectionName.ForeColor = System.Drawing.Color.Red
                    Me.LblProfileConnectionName.Text = "Please ensure that you assign a name to your new connection profile."
                    e.Cancel = True
                End If
            Else
                ' Without the save-as option, the profile is saved under the existing
                ' ConnectionName.
                SaveConnectionProfile(ConnectionName)
            End If
            ' When ConnectionTypeChanged is True, the wizard stays open even after the settings
            ' and profile have been saved.
            If ConnectionTypeChanged = True Then
                ' This check runs after every save path and only ever sets Cancel to True, so it
                ' never undoes a cancel set earlier in the method.
                e.Cancel = True
            End If
        Catch ex As Exception
            ' Cancelling on any error keeps the wizard open with the user's entries intact, even
            ' if some keys were already written.
            e.Cancel = True
            ' Only the exception's Message is shown; the exception type and stack trace are not
            ' displayed.
            XtraMessageBox.Show(ex.Message)
        End Try
    End Sub


End Class

End Namespace
