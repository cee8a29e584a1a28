' Runs a registration form that reads machine details and asks a remote service, through NextApp,
' what is already registered for the stored company ID. From that reply it picks the register
' button's caption, and the click handler uses the caption to register, update or upgrade. The
' edition combo sets GetLicense and the company, key and password boxes, and the click handler
' sends them together with BypassIP, which Load fills first. A successful register or upgrade
' writes the license returned by NextApp.CreateLicense to VDM.txt under VDMSettings.AppData. It
' then stores the company ID and distributor in VDMSettings, makes sure Upgrade.txt exists,
' re-enables the application and closes the form. Text comparison mode makes every string =, <>
' and Select Case here case-insensitive, so a service reply such as "ok" still matches its case.
Option Compare Text

Imports System.IO
Imports DevExpress.XtraEditors

Namespace VDM
Public Class RegisterVDM

    Dim UpgradeUserName As String = ""
    Dim UprdagePWD As String = ""
    Public TestPermissions As Boolean = False

    ''' <summary>
    ''' Edition code sent to RegisterVDM and UpgradeFromExpress: the edition handler sets 2 for
    ''' EXPRESS, 1 for DEVELOPER and 0 for VIEW ONLY, and it stays 0 if no edition change ever
    ''' reaches the handler.
    ''' </summary>
    Dim GetLicense As Integer = 0


#Region "Form Declarations"

    ''' <summary>
    ''' Product label used in the success messages; Load replaces it only when
    ''' Application.ProductName matches one of its two named cases, otherwise the initial value
    ''' stays.
    ''' </summary>
    Dim ProductName As String = "VDM"

#End Region

    ''' <summary>
    ''' Closing acts as a two-step switch on the shared BypassCloseErr flag: when it is already True
    ''' the whole application exits, otherwise the flag is only set to True. The Me.Close calls in
    ''' the register and upgrade paths come through here too, so whether the application keeps
    ''' running afterwards depends on the flag at that moment, and the flag also changes what Load
    ''' and the edition handler do next time.
    ''' </summary>
    Private Sub RegisterVDM_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed

        If BypassCloseErr = True Then
            Application.Exit()
        Else
            BypassCloseErr = True
        End If
    End Sub


    ''' <summary>
    ''' Returns whatever NextApp.EchoIP reports; Load stores it in the shared BypassIP, which every
    ''' NextApp call in this form passes along.
    ''' </summary>
    Function GetIpAddress() As String
        Dim ipAddress As String = ""
        ipAddress = NextApp.EchoIP()
        Return ipAddress
    End Function


    ''' <summary>
    ''' Brands the form, fills the machine labels, then prefills the fields from the service and
    ''' sets the button caption that decides which branch the click handler takes.
    ''' </summary>
    Private Sub RegisterVDM_Load(sender As Object, e As EventArgs) Handles MyBase.Load


        ' Only the two named product cases change the caption, logo, contact line and ProductName
        ' field; any other product only gets a different icon.
        Select Case Application.ProductName
            Case "ZaldatroExpress"
                Me.Icon = My.Resources.zaldatro_blue_white_Y37_icon
                Me.LogoPictureBox.Image = My.Resources.Zaldatro_Registration
                Me.Text = "Register Zaldatro Express"
                Me.Label1.Text = "Contact Numbers: 1.555.010.0100 (USA & Canada) | 1.555.010.0101  (Mexico) | 1.555.010.0102 (Europe, Asia & Africa) | 1.555.010.0103 (Latin America & Caribbean) "
                ProductName = "ZaldatroExpress"


            Case "VDM"
                Me.Icon = My.Resources.zaldatro_blue_white_Y37_icon
                Me.LogoPictureBox.Image = My.Resources.Zaldatro_Registration
                Me.Text = "Register Zaldatro VDM"
                Me.Label1.Text = "Contact Numbers: 1.555.010.0100 (USA & Canada) | 1.555.010.0101  (Mexico) | 1.555.010.0102 (Europe, Asia & Africa) | 1.555.010.0103 (Latin America & Caribbean) "
                ProductName = "VDM"

            Case Else
                Me.Icon = My.Resources.VDMv7

        End Select

        ' These labels are read back by the click handler as the PC name, domain and version sent
        ' with each registration call.
        lblPCName.Text = Environment.MachineName
        lblDomain.Text = Environment.UserDomainName
        lblVersion.Text = Application.ProductVersion
        lblOperatingSystem.Text = Environment.OSVersion.VersionString
        lblCurrentUSer.Text = Environment.UserName
        ' The address is fetched only when none is cached and a company ID exists, and not for the
        ' product case with the empty branch; any failure is ignored and leaves BypassIP as it
        ' was, so later calls may send an empty address.
        Try

            If BypassIP = "" And VDMSettings.CompanyID <> "" Then
                Select Case Application.ProductName
                    Case "VDM"
                    Case Else
                        BypassIP = GetIpAddress()
                End Select

            End If
        Catch ex As Exception
        End Try

        ' The registered details are looked up only when a company ID exists and either
        ' BypassCloseErr is still False or the stored license is flagged bad; otherwise the form
        ' starts in EXPRESS.
        If (BypassCloseErr = False Or VDMSettings.VDMLicense.BadLicense) And VDMSettings.CompanyID <> "" Then

            Try
                Dim ConfignReturn As String = NextApp.GetRegisteredInfo(VDMSettings.CompanyID, My.Computer.Name, Environment.UserDomainName, BypassIP)
                ' The reply is pipe-separated: element 0 is the company ID, 2 the password, 3 the
                ' key, then 4 to 8 first name, last name, country, phone and email, and element 1
                ' is not read. For example "123|x|pw|K1|Ann|Lee|US|555|a@b" gives company 123,
                ' password pw and key K1. A reply with fewer than nine parts throws on indexing
                ' and ends in the Catch below, after some fields are already filled.
                Dim RetArry As Array = Split(ConfignReturn, "|")

                ' Assigned before the "No License" check, so on that reply the box holds the reply
                ' text itself unless a later step replaces it.
                txtCompanyID.Text = RetArry(0)
                If ConfignReturn <> "No License" Then


                    ' These two IDs are the ones the EXPRESS choice fills in, so a match means an
                    ' express registration and the new caption sends clicks to the upgrade branch.
                    If txtCompanyID.Text = "4538" Or txtCompanyID.Text = "40049581" Then
                        cmbVDMVersion.EditValue = "EXPRESS"
                        btnRegister.Text = "Upgrade to Full"
                    Else
                        ' Any other ID counts as an existing registration: the caption sends
                        ' clicks to UpdateUserInfo, developer and view-only licenses lock the
                        ' edition combo, and the company group is disabled.
                        btnRegister.Text = "Update VDM User"
                        If VDMSettings.VDMLicense.Developer Then
                            cmbVDMVersion.EditValue = "DEVELOPER"

                            cmbVDMVersion.Enabled = False
                        Else

                            If VDMSettings.VDMLicense.ViewOnly Then
                                cmbVDMVersion.EditValue = "VIEW ONLY"
                                cmbVDMVersion.Enabled = False
                            End If

                        End If


                        grpCompany.Enabled = False
                    End If


                    txtCompanyPassword.Text = RetArry(2)
                    txtLicenseKey.Text = RetArry(3)


                    txtFirstName.Text = RetArry(4)
                    txtLastName.Text = RetArry(5)
                    cmbCountry.Text = RetArry(6)
                    txtPrimaryPhone.Text = RetArry(7)
                    txtEmail.Text = RetArry(8)
                Else
                    ' Without a license, a stored non-empty, non-zero ID other than 40049581 is
                    ' offered as a developer registration with that ID; otherwise the form falls
                    ' back to EXPRESS.
                    If ((VDMSettings.CompanyID <> "" And VDMSettings.CompanyID <> 0)) And VDMSettings.CompanyID <> "40049581" Then
                        cmbVDMVersion.Text = "DEVELOPER"
                        txtCompanyID.Text = VDMSettings.CompanyID

                    Else
                        cmbVDMVersion.Text = "EXPRESS"


                    End If
                End If
            Catch ex As Exception

                ' Any failure in the lookup, including a short reply, is logged and shown, and the
                ' form stays open with whatever was filled so far.
                WriteLog(ProcessID, RunInfo.View.ViewName, "Post a Remark for Developer Mode if not working in 60 days unlicense: " & ex.Message, False, "", "Register Zaldatro VDM", 3298, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                Dim p As DialogResult = XtraMessageBox.Show(ex.Message, "Register Zaldatro VDM")

            End Try


        Else
            ' Reached when no company ID is stored, or when a previous close already set
            ' BypassCloseErr and the license is not flagged bad.
            cmbVDMVersion.Text = "EXPRESS"

        End If

    End Sub

    ''' <summary>
    ''' Validates the required fields, then dispatches on the caption Load chose: "Register" goes to
    ''' NextApp.RegisterVDM, the update caption to NextApp.UpdateUserInfo, and any other caption,
    ''' such as "Upgrade to Full", to NextApp.UpgradeFromExpress. Each branch acts on the string
    ''' reply, and an exception from any service call lands in the outer Catch.
    ''' </summary>
    Private Sub btnRegister_Click(sender As Object, e As EventArgs) Handles btnRegister.Click
        ' Upper-cased before sending, so the service receives the key in capitals whatever was
        ' typed; only the register and upgrade calls use it.
        Dim Key As String = txtLicenseKey.Text.ToUpper
        ' Only first name, last name and email are checked; an empty company ID, key or password
        ' passes through to the service.
        If txtFirstName.Text <> "" And txtLastName.Text <> "" And txtEmail.Text <> "" Then
            'do nothing
        Else
            ' For EXPRESS only the name and email labels turn red because the edition handler
            ' already fills the company fields; other editions also mark company, password and
            ' key.
            Select Case cmbVDMVersion.EditValue
                Case "EXPRESS"
                    lblFirstName.ForeColor = Color.Red
                    lblLastName.ForeColor = Color.Red
                    lblEmail.ForeColor = Color.Red
                Case Else
                    lblCompanyID.ForeColor = Color.Red
                    lblCompanyPassword.ForeColor = Color.Red
                    lblFirstName.ForeColor = Color.Red
                    lblLastName.ForeColor = Color.Red
                    lblEmail.ForeColor = Color.Red
                    lblKey.ForeColor = Color.Red
            End Select

            Dim p As DialogResult = XtraMessageBox.Show("All information is required. Fields in red are mandatory.", "Register Zaldatro VDM")

            Exit Sub
        End If
        Try
            ' Load never assigns this caption, so this branch is reachable only while the button
            ' keeps a caption set outside Load, as when the lookup is skipped, fails or finds no
            ' license.
            If btnRegister.Text = "Register" Then

                Dim retgister As String = NextApp.RegisterVDM(txtCompanyID.Text, Key, txtCompanyPassword.Text, lblPCName.Text,
                                                 lblDomain.Text, lblVersion.Text, txtFirstName.Text, txtLastName.Text,
                                                 txtEmail.Text, GetLicense, cmbCountry.Text, txtPrimaryPhone.Text, "", BypassIP)


                ' "OK" and "Good" both lead to writing the license and differ only in message and
                ' log number, while the other named replies just log and show a message.
                Select Case retgister
                    Case "OK"


                        ' The license comes from a second call; a reply containing "Try Again" is
                        ' a failure, and that marker is stripped before the rest is shown.
                        ' Contains and Replace are String methods, so unlike the Select Case they
                        ' are case-sensitive.
                        Dim NewKey As String = NextApp.CreateLicense(txtCompanyID.Text, lblPCName.Text, lblDomain.Text, ProductVersion(), BypassIP)

                        If NewKey.Contains("Try Again") Then
                            Dim p As DialogResult = XtraMessageBox.Show("Your License Key did not registered. Contact Zaldatro charts for TroubleShooting. " & NewKey.Replace("Try Again", ""), "Register Zaldatro VDM")
                        Else
                            ' Each pipe-separated piece becomes one line of VDM.txt, and the False
                            ' argument overwrites any earlier file; for example "A|B|C" is written
                            ' as three lines A, B and C.
                            Dim SplitKey() As String = Split(NewKey, "|")

                            Try


                                Dim FILE_NAME As String = VDMSettings.AppData & "VDM.txt"
                                Dim objWriter As New System.IO.StreamWriter(FILE_NAME, False)

                                For intCt = 0 To SplitKey.Count - 1
                                    Dim fg As String = SplitKey(intCt)
                                    objWriter.WriteLine(SplitKey(intCt))
                                Next
                                objWriter.Close()
                                Dim p As DialogResult = XtraMessageBox.Show("This " & ProductName & " version has been registered and working in developer mode.", "Register Zaldatro VDM")
                                ' Stored before GetDistributor, which receives it, so the
                                ' distributor is looked up for the newly registered ID rather than
                                ' the old one.
                                VDMSettings.CompanyID = txtCompanyID.Text
                                VDMSettings.InstallerID = NextApp.GetDistributor(VDMSettings.CompanyID)


                                ' An empty Upgrade.txt is created only when missing; an existing
                                ' file is left untouched.
                                If File.Exists(VDMSettings.AppData & "Upgrade.txt") = True Then
                                Else
                                    Dim sr As New StreamWriter(VDMSettings.AppData & "Upgrade.txt")  'Passing file path and creating file
                                    sr.Close()
                                End If


                                ' Unlike the upgrade branch, registering also sets
                                ' ImpliedandOption before re-enabling the settings and main form
                                ' and closing, which runs the FormClosed handler.
                                VDMSettings.ImpliedandOption = True
                                VDMSettings.EnableContents()
                                LaunchInitialize()
                                VDMMain.EnableContents()
                                Me.Close()
                            Catch ex As Exception
                                ' A failure after the write leaves VDM.txt already replaced; the
                                ' error is logged and shown, and the form stays open.
                                WriteLog(ProcessID, RunInfo.View.ViewName, "Error when Cheking New Installation: " & ex.Message, False, "", "Register Zaldatro VDM", 3299, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                                Dim p As DialogResult = XtraMessageBox.Show("Your VDM Developer Version has been upgraded successfully. " & ProductName & " will work in developer mode Validate with the RegisterVDM file or call zaldatro control center as soon as possible for technical support.  Error on the Configuration data.", "Register Zaldatro VDM")

                            End Try
                        End If


                    ' Same steps as "OK" with a different confirmation text and log number.
                    Case "Good"


                        Dim NewKey As String = NextApp.CreateLicense(txtCompanyID.Text, lblPCName.Text, lblDomain.Text, ProductVersion(), BypassIP)

                        If NewKey.Contains("Try Again") Then
                            Dim p As DialogResult = XtraMessageBox.Show("Your License Key did not registered. Contact Zaldatro charts for TroubleShooting. " & NewKey.Replace("Try Again", ""), "Register Zaldatro VDM")
                        Else
                            Dim SplitKey() As String = Split(NewKey, "|")

                            Try


                                Dim FILE_NAME As String = VDMSettings.AppData & "VDM.txt"
                                Dim objWriter As New System.IO.StreamWriter(FILE_NAME, False)

                                For intCt = 0 To SplitKey.Count - 1
                                    Dim fg As String = SplitKey(intCt)
                                    objWriter.WriteLine(SplitKey(intCt))
                                Next
                                objWriter.Close()
                                Dim p As DialogResult = XtraMessageBox.Show("This VDM version has been registered again and working in developer mode.", "Register Zaldatro VDM")
                                VDMSettings.CompanyID = txtCompanyID.Text
                                VDMSettings.InstallerID = NextApp.GetDistributor(VDMSettings.CompanyID)


                                If File.Exists(VDMSettings.AppData & "Upgrade.txt") = True Then
                                Else
                                    Dim sr As New StreamWriter(VDMSettings.AppData & "Upgrade.txt")  'Passing file path and creating file
                                    sr.Close()
                                End If


                                VDMSettings.ImpliedandOption = True
                                VDMSettings.EnableContents()
                                LaunchInitialize()
                                VDMMain.EnableContents()
                                Me.Close()
                            Catch ex As Exception
                                WriteLog(ProcessID, RunInfo.View.ViewName, "Error when Cheking New Installation: " & ex.Message, False, "", "Register Zaldatro VDM", 3300, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                                Dim p As DialogResult = XtraMessageBox.Show("Your VDM Developer Version has been upgraded successfully. " & ProductName & " will work in developer mode Validate with the RegisterVDM file or call zaldatro control center as soon as possible for technical support.  Error on the Configuration data.", "Register Zaldatro VDM")

                            End Try
                        End If


                    ' "Old" and "CID" replies are logged and shown verbatim, since the reply text
                    ' itself is the message.
                    Case "Old"

                        WriteLog(ProcessID, RunInfo.View.ViewName, retgister, False, "", "RegisterVDM", 3301, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                        Dim p As DialogResult = XtraMessageBox.Show(retgister, "Register Zaldatro VDM")

                    Case "CID"


                        WriteLog(ProcessID, RunInfo.View.ViewName, retgister, False, "", "RegisterVDM", 3302, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                        Dim p As DialogResult = XtraMessageBox.Show(retgister, "Register Zaldatro VDM")

                    Case "Bad"


                        ' "Bad", "Expired" and "Not Found" get fixed messages instead of the reply
                        ' text.
                        WriteLog(ProcessID, RunInfo.View.ViewName, "The License Key provided does not match this Appliance ID.", False, "", "RegisterVDM", 3303, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                        Dim p As DialogResult = XtraMessageBox.Show("The License Key provided does not match this Appliance ID.", "Register Zaldatro VDM")


                    Case "Expired"


                        WriteLog(ProcessID, RunInfo.View.ViewName, "The License for this Appliance ID has expired.", False, "", "RegisterVDM", 3304, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                        Dim p As DialogResult = XtraMessageBox.Show("The License for this Appliance ID has expired.", "Register Zaldatro VDM")

                    Case "Not Found"

                        WriteLog(ProcessID, RunInfo.View.ViewName, "The Appliance ID " & txtCompanyID.Text & " could not be found.", False, "", "RegisterVDM", 3305, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                        Dim p As DialogResult = XtraMessageBox.Show("The Appliance ID " & txtCompanyID.Text & " could not be found.", "Not Found")

                    Case Else

                        ' Unknown replies are shown with "Developers Mode" rewritten to "Express
                        ' Mode"; String.Replace is case-sensitive, so other spellings pass
                        ' unchanged.
                        WriteLog(ProcessID, RunInfo.View.ViewName, retgister.Replace("Developers Mode", "Express Mode"), False, "", "RegisterVDM", 3306, AppConnections.ReturnConnection(AppConnections.SelectedConnection))

                        XtraMessageBox.Show(retgister.ToString().Replace("Developers Mode", "Express Mode"), "Register Zaldatro VDM")
                End Select

            ElseIf btnRegister.Text = "Update VDM User" Then

                ' Updating sends only the user and machine details, not the key, password or
                ' GetLicense.
                Dim retgister As String = NextApp.UpdateUserInfo(txtCompanyID.Text, lblPCName.Text,
                                            lblDomain.Text, lblVersion.Text,
                                            txtFirstName.Text,
                                          txtLastName.Text, txtEmail.Text, cmbCountry.Text, txtPrimaryPhone.Text, BypassIP)

                ' "OK", "No Software ID" and "Nothin Failed" all store the company ID and
                ' distributor, ensure Upgrade.txt and re-enable the settings, differing only in
                ' the message; this branch never writes VDM.txt, reinitializes or closes the form.
                Select Case retgister
                    Case "OK"


                        Dim p As DialogResult = XtraMessageBox.Show("This VDM License has been updated successfully", "Register Zaldatro VDM")
                        VDMSettings.CompanyID = txtCompanyID.Text
                        VDMSettings.InstallerID = NextApp.GetDistributor(VDMSettings.CompanyID)


                        If File.Exists(VDMSettings.AppData & "Upgrade.txt") = True Then
                        Else
                            Dim sr As New StreamWriter(VDMSettings.AppData & "Upgrade.txt")  'Passing file path and creating file
                            sr.Close()
                        End If


                        VDMSettings.EnableContents()

                    Case "No Software ID"

                        XtraMessageBox.Show("This user is not configured for auto update. Contact Zaldatro IT Support for further assistance.", "Register Zaldatro VDM")


                        VDMSettings.CompanyID = txtCompanyID.Text
                        VDMSettings.InstallerID = NextApp.GetDistributor(VDMSettings.CompanyID)


                        If File.Exists(VDMSettings.AppData & "Upgrade.txt") = True Then
                        Else
                            Dim sr As New StreamWriter(VDMSettings.AppData & "Upgrade.txt")  'Passing file path and creating file
                            sr.Close()
                        End If


                        VDMSettings.EnableContents()

                    Case "Nothin Failed"

                        XtraMessageBox.Show("This VDM License informaition could not be updated. Check and Retyped information provided. Contact Zaldatro IT Support for further assistance.", "Register Zaldatro VDM")


                        VDMSettings.CompanyID = txtCompanyID.Text
                        VDMSettings.InstallerID = NextApp.GetDistributor(VDMSettings.CompanyID)


                        If File.Exists(VDMSettings.AppData & "Upgrade.txt") = True Then
                        Else
                            Dim sr As New StreamWriter(VDMSettings.AppData & "Upgrade.txt")  'Passing file path and creating file
                            sr.Close()
                        End If


                        VDMSettings.EnableContents()

                    Case Else
                        ' Any other reply changes nothing locally.
                        Dim p As DialogResult = XtraMessageBox.Show("This VDM License does not exist. No changes where consider. Check and Retyped information provided. Contact Zaldatro IT Support for further assistance.", "Register Zaldatro VDM")

                End Select

            Else

                ' Both the typed company ID and the currently stored VDMSettings.CompanyID are
                ' sent, the stored one as the last argument, so the previous ID goes along with
                ' the new one.
                Dim retgister As String = NextApp.UpgradeFromExpress(txtCompanyID.Text, Key, txtCompanyPassword.Text, lblPCName.Text,
                                                 lblDomain.Text, lblVersion.Text, txtFirstName.Text, txtLastName.Text,
                                                 txtEmail.Text, GetLicense, cmbCountry.Text, txtPrimaryPhone.Text, UprdagePWD, BypassIP, VDMSettings.CompanyID)

                Select Case retgister
                    Case "OK"

                        ' On success the license is fetched and written exactly as in the register
                        ' branch.
                        Dim NewKey As String = NextApp.CreateLicense(txtCompanyID.Text, lblPCName.Text, lblDomain.Text, ProductVersion(), BypassIP)

                        If NewKey.Contains("Try Again") Then
                            XtraMessageBox.Show("Your License Key did not registered. Contact Zaldatro charts for TroubleShooting. " & NewKey.Replace("Try Again", ""), "Register Zaldatro VDM")
                        Else
                            Dim SplitKey() As String = Split(NewKey, "|")

                            Try
                                Dim FILE_NAME As String = VDMSettings.AppData & "VDM.txt"
                                Dim objWriter As New System.IO.StreamWriter(FILE_NAME, False)

                                For intCt = 0 To SplitKey.Count - 1
                                    Dim fg As String = SplitKey(intCt)
                                    objWriter.WriteLine(SplitKey(intCt))
                                Next
                                objWriter.Close()
                                Dim p As DialogResult = XtraMessageBox.Show("Upgrade completed. This " & ProductName & " version has been registered and working in developer mode.", "Register Zaldatro VDM")

                                VDMSettings.CompanyID = txtCompanyID.Text
                                VDMSettings.InstallerID = NextApp.GetDistributor(VDMSettings.CompanyID)


                                If File.Exists(VDMSettings.AppData & "Upgrade.txt") = True Then
                                Else
                                    Dim sr As New StreamWriter(VDMSettings.AppData & "Upgrade.txt")  'Passing file path and creating file
                                    sr.Close()
                                End If


                                ' Unlike registration, ImpliedandOption is not set before
                                ' re-enabling and closing.
                                VDMSettings.EnableContents()
                                LaunchInitialize()
                                VDMMain.EnableContents()
                                Me.Close()
                            Catch ex As Exception
                                WriteLog(ProcessID, RunInfo.View.ViewName, "Error when Cheking Ready to Upgrade to Full: " & ex.Message, False, "", "Register Zaldatro VDM", 3307, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                                Dim p As DialogResult = XtraMessageBox.Show("Your VDM Developer Version has been upgraded successfully. " & ProductName & " will work in developer mode Validate with the RegisterVDM file or call zaldatro control center as soon as possible for technical support.  Error on the Configuration data.", "Register Zaldatro VDM")

                            End Try
                        End If


                    ' Both remaining cases show the reply with the same "Developers Mode" rewrite;
                    ' only the dialog title differs.
                    Case "Problem with Upgrading"

                        Dim p As DialogResult = XtraMessageBox.Show(retgister.ToString().Replace("Developers Mode", "Express Mode"), "Problem with Upgrading")


                    Case Else
                        Dim p As DialogResult = XtraMessageBox.Show(retgister.ToString().Replace("Developers Mode", "Express Mode"), "Register Zaldatro VDM")

                End Select

            End If



        Catch ex As Exception
            ' Catches failures of the service calls in all three branches, logs them and keeps the
            ' form open.
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error on Adding User Info: " & ex.Message, False, "", "Register Zaldatro VDM", 3308, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
            XtraMessageBox.Show("Error on Adding User Info: " & ex.Message & ".", "Register Zaldatro VDM")
        End Try

    End Sub

    ''' <summary>
    ''' Sets GetLicense and the company fields for the chosen edition. EXPRESS always fills a fixed
    ''' ID chosen by Application.ProductName plus a placeholder key and password, and locks the
    ''' three boxes; VIEW ONLY and DEVELOPER unlock them, but clear them and set GetLicense only
    ''' under the conditions below.
    ''' </summary>
    Private Sub cmbVDMVersion_SelectedValueChanged(sender As Object, e As EventArgs) Handles cmbVDMVersion.SelectedValueChanged
        Select Case cmbVDMVersion.EditValue
            Case "EXPRESS"
                GetLicense = 2
                ' Products other than the three named ones get the same ID as the first case.
                Select Case Application.ProductName
                    Case "ZaldatroExpress"
                        txtCompanyID.Text = "4538"
                    Case "VDM"
                        txtCompanyID.Text = "40049581"
                    Case "Melbevio"
                        txtCompanyID.Text = "40049581"
                    Case Else
                        txtCompanyID.Text = "4538"
                End Select

                ' Placeholder key and password; the click handler sends them as they stand, with
                ' the key upper-cased.
                txtLicenseKey.Text = "Register it as Developer this must change to SOON AS POSSIBLE."
                txtCompanyPassword.Text = "<express-appliance-password>"
                txtCompanyID.Enabled = False
                txtLicenseKey.Enabled = False
                txtCompanyPassword.Enabled = False



            Case "VIEW ONLY"
                ' Clearing happens when the stored ID is one of the express IDs, when Load's
                ' lookup condition is false, or when it is true and the license is flagged bad.
                ' For example, with stored ID 123, BypassCloseErr False and a good license, the
                ' outer test is True and the inner one False, so the fields loaded from the
                ' service and the current GetLicense stay as they are.
                If VDMSettings.CompanyID = "4538" Or VDMSettings.CompanyID = "40049581" Then
                    GetLicense = 0
                    txtCompanyID.Text = ""
                    txtLicenseKey.Text = ""
                    txtCompanyPassword.Text = ""

                Else

                    ' The same test Load uses to decide whether to fetch registered details, so a
                    ' looked-up registration with a good license is not wiped.
                    If (BypassCloseErr = False Or VDMSettings.VDMLicense.BadLicense) And VDMSettings.CompanyID <> "" Then
                        If VDMSettings.VDMLicense.BadLicense = True Then

                            GetLicense = 0
                            txtCompanyID.Text = ""
                            txtLicenseKey.Text = ""
                            txtCompanyPassword.Text = ""

                        End If

                    Else
                        GetLicense = 0
                        txtCompanyID.Text = ""
                        txtLicenseKey.Text = ""
                        txtCompanyPassword.Text = ""

                    End If

                End If
                ' The boxes are unlocked in every case, even when their contents were kept.
                txtCompanyID.Enabled = True
                txtLicenseKey.Enabled = True
                txtCompanyPassword.Enabled = True
            ' Mirrors VIEW ONLY with GetLicense 1 instead of 0.
            Case "DEVELOPER"
                If VDMSettings.CompanyID = "4538" Or VDMSettings.CompanyID = "40049581" Then
                    GetLicense = 1
                    txtCompanyID.Text = ""
                    txtLicenseKey.Text = ""
                    txtCompanyPassword.Text = ""

                Else
                    If (BypassCloseErr = False Or VDMSettings.VDMLicense.BadLicense) And VDMSettings.CompanyID <> "" Then
                        If VDMSettings.VDMLicense.BadLicense = True Then
                            GetLicense = 1
                            txtCompanyID.Text = ""
                            txtLicenseKey.Text = ""
                            txtCompanyPassword.Text = ""

                        End If

                    Else
                        GetLicense = 1
                        txtCompanyID.Text = ""
                        txtLicenseKey.Text = ""
                        txtCompanyPassword.Text = ""

                    End If
                End If
                txtCompanyID.Enabled = True
                txtLicenseKey.Enabled = True
                txtCompanyPassword.Enabled = True
        End Select
    End Sub

End Class
End Namespace
