' Handles the main form's switching between the scheduler, master job and profile pages, and the
' writing and testing of email and connection profiles. It also covers the filter page toggle and
' the date-token buttons. Page switches share the ribbon items iSave, iOpen, iSaveAs and
' ResetToolStripMenuItem, and each switch rewrites their enabled state and hints.
' PasswordEncodingProfiles runs each value through Simple3Des and stores the result in form-level
' fields. WriteProfile later writes those fields to disk as "!!Key!!value" lines, so fields must
' be populated before a save. Option Compare Text makes every "=" and Select Case string test here
' case-insensitive, so "yes" matches "Yes".
Option Compare Text

#Region "Imports"

Imports System.Security.Cryptography
Imports System.IO
Imports CoreWCF
Imports DevExpress.Utils
Imports DevExpress.Utils.CommonDialogs
Imports DevExpress.XtraBars
Imports DevExpress.XtraCharts
Imports DevExpress.XtraEditors.Container
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraSplashScreen
Imports Microsoft
Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json
Imports VDMService.GlobalSQL

#End Region

Partial Public Class VDMMain
	Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

#Region "Main Form Events"

    ''' <summary>
    ''' Switches the form to the scheduler layout with open and save available and save-with-data
    ''' disabled. The navigation items are rebuilt, hidden and reset first, and this item is made
    ''' bold last so the earlier calls are done before its look is set.
    ''' </summary>
    Private Sub BtnAutoScheduler_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAutoScheduler.ItemClick
        iSaveAs.Visibility = BarItemVisibility.Always
        iSave.Visibility = BarItemVisibility.Always
        iSave.Enabled = True
        iOpen.Enabled = True
        iSaveAs.Enabled = True
        iSaveWithData.Enabled = False
        RecentToolStripMenuItem.Enabled = True
        ApplyNavigationBarItems("Automation") 'Change Navigation Bar items
        HideButtons()
        ResetNavBarItems()
        lblSelectedPage.Text = "Scheduler"
        RbnPageCategoryCalendar.Visible = True
        NavFrameAS.SelectedPage = NavPaneASSetup
        l.SelectedPage = RbnPageCalendarOptions
        NavBarMain.SelectedItem = NavBarItemAutomation
        ' The size delta is cleared, a bold font is built from the current font, and the delta is
        ' then reapplied from heightscale through GetFontSizeDelta, so the item ends up bold at
        ' the scaled size.
        nbiAutoScheduler.Appearance.FontSizeDelta = 0
        nbiAutoScheduler.Appearance.Font = New Font(nbiAutoScheduler.Appearance.Font, FontStyle.Bold)
        nbiAutoScheduler.Appearance.FontSizeDelta = GetFontSizeDelta(CDbl(heightscale))
    End Sub
    ''' <summary>
    ''' Opens the master job page, which resets the current view, so unsaved changes are offered for
    ''' saving first. "Yes" saves, then switches unless the save dialog was cancelled. "No" switches
    ''' without saving. "Cancel", or any other response, leaves everything as it is. With no pending
    ''' changes the form switches directly. The same page-switch block appears three times, and all
    ''' three copies need the same edits so the page looks the same on every path.
    ''' </summary>
    Private Sub BtnMasterJob_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnMasterJob.ItemClick
        If ViewChangesMade Then
            Dim yesno As New VDMYesNoMessageBox()
            ' An empty CQVFileName means the view has never been saved, so the prompt cannot name
            ' a file.
            If CQVFileName = "" Then
                yesno.LabelControl1.Text = "Want to save your changes to the new view? Running a MasterJob will reset the opened view."
            Else
                yesno.LabelControl1.Text = "Want to save your changes to " & System.IO.Path.GetFileName(CQVFileName) & "? Running a MasterJob will reset the opened view."
            End If

            yesno.YesNoType = "Save Changes"
            yesno.ShowDialog()

            Dim answer As String

            answer = yesno.Response

            Select Case answer
                Case "Yes"
                    ' The flag is reset so the encrypted-file and existing-file paths, which never
                    ' show a dialog, still reach the page switch below.
                    SaveFileDialogCanceled = False
                    ' tempview is the object written for .vdmv files and is stamped with the
                    ' application version after the save.
                    Dim tempview As ViewInfo = RunInfo.ReturnView
                    ' Names ending in VDME or VDMVE, such as "sales.vdme", are refused with a
                    ' message. Because SaveFileDialogCanceled is False, the page switch still runs
                    ' and the changes are dropped. ToUpper is needed because EndsWith is not
                    ' affected by Option Compare Text.
                    If CQVFileName.ToUpper.EndsWith("VDME") Or CQVFileName.ToUpper.EndsWith("VDMVE") Then
                        DevExpress.XtraEditors.XtraMessageBox.Show("Cannot save an encrypted view.")
                    Else
                        ' The view already has a file, so it is backed up and overwritten in
                        ' place. ".vdm" goes through SaveCustomQuery with RunInfo.View, and
                        ' ".vdmv" through SaveVoVQuery with tempview. LastCQVFileName was just set
                        ' to CQVFileName, so both extension tests look at the same name.
                        If CQVFileName <> "" Then
                            SaveFileDialog1.Filter = ApplicationName & "Queries (*.vdm; *.vdmv)|*.vdm; *.vdmv"
                            SaveFileDialog1.InitialDirectory = VDMSettings.DefaultViewDirectory
                            LastCQVFileName = CQVFileName
                            CreateViewBackup(CQVFileName)
                            If System.IO.Path.GetExtension(CQVFileName).ToUpper = ".VDM" Then
                                CustomView.SaveCustomQuery(RunInfo.View, False)
                            ElseIf System.IO.Path.GetExtension(LastCQVFileName).ToUpper = ".VDMV" Then
                                CustomView.SaveVoVQuery(tempview, False, False)
                            End If

                            tempview.Version = New Version(AppVersion.ToString())
                            SetConnectionStatusAndInfo(AppConnections.ReturnConnection(AppConnections.SelectedConnection), False)
                            ViewChangesMade = False
                            Me.Text = GetFormText(CQVFileName)
                            Usage.ViewsSaved += 1
                            iOpen.Enabled = True
                            ResetToolStripMenuItem.Enabled = True
                        Else
                            SaveFileDialog1.Filter = ApplicationName & "Queries (*.vdm; *.vdmv)|*.vdm; *.vdmv"
                            SaveFileDialog1.InitialDirectory = VDMSettings.DefaultViewDirectory
                            SaveFileDialog1.DefaultExt = ".vdm"
                            LastCQVFileName = CQVFileName
                            SaveFileDialog1.FileName = CQVFileName
                            Dim result As DialogResult = SaveFileDialog1.ShowDialog()
                            CQVFileName = SaveFileDialog1.FileName
                            If result = DialogResult.Cancel Then
                                ' Cancelling the dialog keeps the user on the current page with
                                ' the changes still pending.
                                SaveFileDialogCanceled = True
                            Else
                                If System.IO.Path.GetExtension(CQVFileName).ToUpper = ".VDM" Then
                                    CustomView.SaveCustomQuery(RunInfo.View, False)
                                ElseIf System.IO.Path.GetExtension(CQVFileName).ToUpper = ".VDMV" Then
                                    CustomView.SaveVoVQuery(tempview, False, False)
                                End If
                                ViewChangesMade = False
                                Me.Text = GetFormText(CQVFileName)
                                Usage.ViewsSaved += 1
                                tempview.Version = New Version(AppVersion.ToString())
                                iOpen.Enabled = True
                                ResetToolStripMenuItem.Enabled = True
                            End If
                        End If
                    End If
                    ' The page switch for the "Yes" path only runs when a save was not abandoned
                    ' in the dialog.
                    If Not SaveFileDialogCanceled Then
                        ResetForm()
                        HideButtons()
                        NavBarMain.SelectedItem = NavBarItemAutomation
                        NavigationFrameMain.SelectedPage = NavPageMasterJob
                        lblSelectedPage.Text = "Master Job"
                        ResetNavBarItems()
                        nbiMasterJob.Appearance.FontSizeDelta = 0
                        nbiMasterJob.Appearance.Font = New Font(nbiMasterJob.Appearance.Font, FontStyle.Bold)
                        nbiMasterJob.Appearance.FontSizeDelta = GetFontSizeDelta(CDbl(heightscale))
                        btnAddItems.Visible = True
                        iSave.Enabled = True
                        iSaveAs.Enabled = True
                        iOpen.Hint = "Open Master Job"
                        iSave.Hint = "Save Master Job"
                        iSaveAs.Hint = "Save Master Job with a different name"
                        ResetToolStripMenuItem.Hint = "Reset Master Job"
                        btnSearch.Caption = "Run Master Job"
                        iOpen.Enabled = True
                        ResetToolStripMenuItem.Enabled = True
                    End If


                Case "No"
                    ResetForm()
                    HideButtons()
                    NavBarMain.SelectedItem = NavBarItemAutomation
                    NavigationFrameMain.SelectedPage = NavPageMasterJob
                    lblSelectedPage.Text = "Master Job"
                    ResetNavBarItems()
                    nbiMasterJob.Appearance.FontSizeDelta = 0
                    nbiMasterJob.Appearance.Font = New Font(nbiMasterJob.Appearance.Font, FontStyle.Bold)
                    nbiMasterJob.Appearance.FontSizeDelta = GetFontSizeDelta(CDbl(heightscale))
                    btnAddItems.Visible = True
                    iSave.Enabled = True
                    iSaveAs.Enabled = True
                    iOpen.Hint = "Open Master Job"
                    iSave.Hint = "Save Master Job"
                    iSaveAs.Hint = "Save Master Job with a different name"
                    ResetToolStripMenuItem.Hint = "Reset Master Job"
                    btnSearch.Caption = "Run Master Job"
                    iOpen.Enabled = True
                    ResetToolStripMenuItem.Enabled = True

                Case "Cancel"

            End Select
        Else
            ResetForm()
            HideButtons()
            NavBarMain.SelectedItem = NavBarItemAutomation
            NavigationFrameMain.SelectedPage = NavPageMasterJob
            lblSelectedPage.Text = "Master Job"
            ResetNavBarItems()
            nbiMasterJob.Appearance.FontSizeDelta = 0
            nbiMasterJob.Appearance.Font = New Font(nbiMasterJob.Appearance.Font, FontStyle.Bold)
            nbiMasterJob.Appearance.FontSizeDelta = GetFontSizeDelta(CDbl(heightscale))
            btnAddItems.Visible = True
            iSave.Enabled = True
            iSaveAs.Enabled = True
            iOpen.Hint = "Open Master Job"
            iSave.Hint = "Save Master Job"
            iSaveAs.Hint = "Save Master Job with a different name"
            ResetToolStripMenuItem.Hint = "Reset Master Job"
            btnSearch.Caption = "Run Master Job"
            iOpen.Enabled = True
            ResetToolStripMenuItem.Enabled = True
        End If

    End Sub
    ''' <summary>
    ''' Swaps the profiles frame between the email page and the scheduler connection page and
    ''' relabels the ribbon commands for that page. Any other selected item leaves the frame and
    ''' ribbon unchanged.
    ''' </summary>
    Private Sub NavBarProfiles_SelectedItemChanged(sender As Object, e As DevExpress.XtraBars.Navigation.NavigationBarItemEventArgs) Handles NavBarProfiles.SelectedItemChanged
        If Me.NavBarProfiles.SelectedItem Is Me.NavBarItemEmail Then
            iSave.Enabled = True
            iOpen.Enabled = True
            iSaveAs.Enabled = True
            RecentToolStripMenuItem.Enabled = True
            Me.NavFrameProfiles.SelectedPage = Me.NavPageEmail
            iOpen.Hint = "Open Email Profile"
            iSave.Hint = "Save Email Profile"
            iSaveAs.Hint = "Save Email Profile with a different name"
            ResetToolStripMenuItem.Hint = "Reset Profiles"
            btnSearch.Caption = "Run View"
        ElseIf Me.NavBarProfiles.SelectedItem Is Me.NavBarItemSchedulerSQL Then
            iSave.Enabled = True
            iOpen.Enabled = True
            iSaveAs.Enabled = True
            RecentToolStripMenuItem.Enabled = True
            Me.NavFrameProfiles.SelectedPage = Me.NavPageSchedulerConnection
            iOpen.Hint = "Open Scheduler Connection"
            iSave.Hint = "Save Scheduler Connection"
            iSaveAs.Hint = "Save Scheduler Connection with a different name"
            ResetToolStripMenuItem.Hint = "Reset Scheduler Connection"
            btnSearch.Caption = "Run View"
        End If
    End Sub
    ''' <summary>
    ''' Builds a new Simple3Des keyed by Password on each call and returns what EncryptData produces
    ''' for PlainText.
    ''' </summary>
    Public Function EncodeItem(PlainText As String, Password As String) As String
        Dim Temp As New Simple3Des(Password)
        Return Temp.EncryptData(PlainText)
    End Function
    ''' <summary>
    ''' Encodes PlainText with Password and stores the result in the field that VariableName names,
    ''' matched without regard to case. These fields are what WriteProfile writes out. A
    ''' VariableName not listed here is ignored, and its encoded value is discarded.
    ''' </summary>
    Private Sub PasswordEncodingProfiles(ByVal PlainText As String, Password As String, VariableName As String)
        Dim tmpPassword As New Simple3Des(Password)
        Dim tmpPasword As String = tmpPassword.EncryptData(PlainText)
        Select Case VariableName
            Case "MailServerPassword"
                ProfileMailServerPassword = tmpPasword
            Case "MailServer"
                MailServer = tmpPasword
            Case "MailServerPort"
                Port = tmpPasword
            Case "MailServerUsername"
                UserName = tmpPasword
            Case "MailRecipient"
                MailRecipient = tmpPasword
            Case "MailFrom"
                MailFrom = tmpPasword
            Case "MailSSL"
                MailSSL = tmpPasword
            Case "EmailTransport"
                ProfileEmailTransport = tmpPasword
            Case "GraphTenantId"
                ProfileGraphTenantId = tmpPasword
            Case "GraphClientId"
                ProfileGraphClientId = tmpPasword
            Case "GraphClientSecret"
                ProfileGraphClientSecret = tmpPasword
            Case "Server"
                VDMConnectionProfile.LoginServer = tmpPasword
            Case "Database"
                VDMConnectionProfile.LoginDatabase = tmpPasword
            Case "DatabaseLoginUserName"
                VDMConnectionProfile.LoginUserName = tmpPasword
            Case "DatabaseLoginPassword"
                VDMConnectionProfile.LoginPassword = tmpPasword
            ' The three Boolean settings store CBool(PlainText) rather than the encoded text. They
            ' accept "True", "False" or numeric text such as "0", and any other text throws
            ' InvalidCastException to the caller.
            Case "TrustedConnection"
                VDMConnectionProfile.LoginTrustedConnection = CBool(PlainText)
            Case "ConnectionType"
                VDMConnectionProfile.LoginConnectionType = tmpPasword
            Case "DSN"
                VDMConnectionProfile.LoginDSN = tmpPasword
            Case "SelectProduct"
                VDMConnectionProfile.LoginSelectProduct = tmpPasword
            Case "PrefixSchema"
                VDMConnectionProfile.LoginPrefixSchema = CBool(PlainText)
            Case "QuickLogon"
                VDMConnectionProfile.LoginQuickLogon = CBool(PlainText)

        End Select
    End Sub
    ''' <summary>
    ''' Asks for a file name and writes either the email profile or the connection profile, chosen
    ''' by EmailOrConnection. Each value goes on its own CRLF-terminated line as "!!Key!!value". A
    ''' cancelled dialog or an empty file name writes nothing, and errors are only logged, never
    ''' shown to the user.
    ''' </summary>
    Private Sub WriteProfile(EmailOrConnection As String)
        Select Case EmailOrConnection
            Case "Email"
                'Write Email Profile
                Try
                    ' The subfolder name is appended directly, so ProfilesDirectory must end with
                    ' a path separator. For example, "Profiles\" gives "Profiles\Email".
                    sfdProfile.InitialDirectory = VDMSettings.ProfilesDirectory & "Email"
                    sfdProfile.Filter = "Email Profiles (*.vdmem)|*.vdmem"

                    Dim sResult As DialogResult = sfdProfile.ShowDialog()
                    ' Comparison binds tighter than Not, so this reads "not (result = Cancel)".
                    ' Any dialog result except Cancel goes on to write the file.
                    If Not (sResult = DialogResult.Cancel) = True Then

                        If Not sfdProfile.FileName = "" Then
                            ' StreamWriter creates the file or overwrites an existing one at the
                            ' chosen path.
                            Dim outfile As New StreamWriter(sfdProfile.FileName)
                            outfile.Write("!!MailServer!!" & MailServer & Chr(13) & Chr(10))
                            outfile.Write("!!MailServerPort!!" & Port & Chr(13) & Chr(10))
                            outfile.Write("!!MailServerUserName!!" & UserName & Chr(13) & Chr(10))
                            outfile.Write("!!MailServerPassword!!" & ProfileMailServerPassword & Chr(13) & Chr(10))
                            outfile.Write("!!MailRecipient!!" & MailRecipient & Chr(13) & Chr(10))
                            outfile.Write("!!MailFrom!!" & MailFrom & Chr(13) & Chr(10))
                            outfile.Write("!!MailSSL!!" & MailSSL & Chr(13) & Chr(10))
                            outfile.Write("!!EmailTransport!!" & ProfileEmailTransport & Chr(13) & Chr(10))
                            outfile.Write("!!GraphTenantId!!" & ProfileGraphTenantId & Chr(13) & Chr(10))
                            outfile.Write("!!GraphClientId!!" & ProfileGraphClientId & Chr(13) & Chr(10))
                            outfile.Write("!!GraphClientSecret!!" & ProfileGraphClientSecret & Chr(13) & Chr(10))

                            outfile.Close()
                        End If


                    End If

                Catch ex As Exception
                    ' The view name from RunInfo is included in the log entry, so RunInfo.View
                    ' must exist when this runs.
                    WriteLog(ProcessID, RunInfo.View.ViewName, "Error saving Email profile. " & ex.Message, False, "", "Error", 3146, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                End Try

            Case "Connection"
                'Write Connection Profile
                Try


                    sfdProfile.InitialDirectory = VDMSettings.ProfilesDirectory & "Connections"
                    sfdProfile.Filter = "Connection Profiles (*.vdmcp)|*.vdmcp"

                    Dim sResult As DialogResult = sfdProfile.ShowDialog()
                    If Not (sResult = DialogResult.Cancel) = True Then

                        If Not sfdProfile.FileName = "" Then
                            Dim outfile As New StreamWriter(sfdProfile.FileName)
                            ' The ServiceAccount line is written first and only when
                            ' ServiceAccount is True. Otherwise the key is absent from the file.
                            If ServiceAccount = True Then
                                outfile.Write("!!ServiceAccount!!True" & Chr(13) & Chr(10))
                            End If
                            outfile.Write("!!Server!!" & VDMConnectionProfile.LoginServer & Chr(13) & Chr(10))
                            outfile.Write("!!Database!!" & VDMConnectionProfile.LoginDatabase & Chr(13) & Chr(10))
                            outfile.Write("!!DatabaseLoginUserName!!" & VDMConnectionProfile.LoginUserName & Chr(13) & Chr(10))
                            outfile.Write("!!DatabaseLoginPassword!!" & VDMConnectionProfile.LoginPassword & Chr(13) & Chr(10))
                            ' CStr on a Boolean writes "True" or "False", which CBool in
                            ' PasswordEncodingProfiles reads back.
                            outfile.Write("!!TrustedConnection!!" & CStr(VDMConnectionProfile.LoginTrustedConnection) & Chr(13) & Chr(10))
                            outfile.Write("!!ConnectionType!!" & VDMConnectionProfile.LoginConnectionType & Chr(13) & Chr(10))
                            outfile.Write("!!DSN!!" & VDMConnectionProfile.LoginDSN & Chr(13) & Chr(10))
                            outfile.Write("!!SelectProduct!!" & VDMConnectionProfile.LoginSelectProduct & Chr(13) & Chr(10))
                            outfile.Write("!!PrefixSchema!!" & CStr(VDMConnectionProfile.LoginPrefixSchema) & Chr(13) & Chr(10))
                            outfile.Write("!!QuickLogon!!" & CStr(VDMConnectionProfile.LoginQuickLogon) & Chr(13) & Chr(10))

                            outfile.Close()
                        End If
                    End If

                Catch ex As Exception
                    WriteLog(ProcessID, RunInfo.View.ViewName, "Error saving Connection profile. " & ex.Message, False, "", "Error", 3147, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                End Try


        End Select
    End Sub

#End Region

#Region "Email Methods"
    ''' <summary>
    ''' Clears every email profile editor and sets the transport list to its first entry.
    ''' UpdateEmailTransportEditor is called after the index is set so the editor matches that
    ''' transport. Focus then returns to the server box.
    ''' </summary>
    Private Sub ResetEmailForm()
        txtProfileMailServerPassword.Text = ""
        txtProfileMailServerPort.Text = ""
        txtProfileMailServerUserName.Text = ""
        txtProfileMailServer.Text = ""
        SetEmailProfileRecipientsValue("")
        txtProfileFrom.Text = ""
        chkEmailProfileSSL.Checked = False
        cmbEmailTransport.SelectedIndex = 0
        txtGraphTenantId.Text = ""
        txtGraphClientId.Text = ""
        txtGraphClientSecret.Text = ""
        UpdateEmailTransportEditor()
        txtProfileMailServer.Focus()
    End Sub
    ''' <summary>
    ''' Marks Enter as handled so the recipient box does not process the key any further.
    ''' </summary>
    Private Sub TxtProfileRecipient_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtProfileRecipient.KeyPress
        If e.KeyChar = Convert.ToChar(Keys.Return) Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Sends a one-line test message with the settings currently in the editor, without saving
    ''' them. Validation runs first and returns silently on failure. The profile is built from the
    ''' editor and handed to EmailDeliveryService together with the message. Any exception,
    ''' including a malformed From or recipient address, is logged and shown in a message box.
    ''' </summary>
    Private Sub BtnSendTestEmail_Click(sender As Object, e As EventArgs) Handles btnSendTestEmail.Click
        Try
            If Not ValidateEmailProfileEditor() Then
                Return
            End If
            Dim mail As New System.Net.Mail.MailMessage()
            Dim profile As EmailProfile = CreateEmailProfileFromEditor()
            Dim fromAddress As New System.Net.Mail.MailAddress(txtProfileFrom.Text)
            Dim recipients As String = GetEmailProfileRecipientsValue()
            Dim plainView As System.Net.Mail.AlternateView
            Dim productTitle As String = ""
            Dim htmlView As System.Net.Mail.AlternateView
            ' Picks the product title used in the message body from Application.ProductName, with
            ' a default title for any other name.
            Select Case Application.ProductName
                Case "Elreria Reports™"
                    productTitle = "Elreria Reports"
                Case "Analytics"
                    productTitle = "Analytics"
                Case Else
                    productTitle = "NorvaVel VDM"
            End Select
            ' Plain and HTML alternate views carry the same text, so the client can display either
            ' one.
            plainView = System.Net.Mail.AlternateView.CreateAlternateViewFromString("Test email notification from " & productTitle & ".", Nothing, "text/plain")
            htmlView = System.Net.Mail.AlternateView.CreateAlternateViewFromString("Test email notification from " & productTitle & ".", Nothing, "text/html")
            mail.AlternateViews.Add(plainView)
            mail.AlternateViews.Add(htmlView)
            mail.From = fromAddress
            ' Text with a semicolon is split, and blank pieces are skipped. For example,
            ' "first;second;" yields "first" and "second", and the trailing empty piece is
            ' dropped. Text without a semicolon is added whole, so an empty recipient value throws
            ' here and is reported by the Catch.
            If InStr(recipients, ";", CompareMethod.Text) <> 0 Then
                For Each recipient As String In recipients.Split(";")
                    If recipient.Trim() <> "" Then
                        mail.To.Add(recipient)
                    End If
                Next
            Else
                mail.To.Add(recipients)
            End If
            ' ApplicationName is joined directly to "Test Email", so any space between them has to
            ' come from ApplicationName.
            mail.Subject = ApplicationName & "Test Email"
            mail.IsBodyHtml = True
            mail.BodyEncoding = System.Text.Encoding.UTF8
            EmailDeliveryService.Send(profile, mail, Nothing)
            DevExpress.XtraEditors.XtraMessageBox.Show("Test message sent using the email configuration below.", "Test Message Sent")
        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error Sending Email. " & ex.Message, False, "", "Error", 3148, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message, "Error Sending Email")
        End Try
    End Sub

#End Region

#Region "Filters/Summary/Groups"
    ''' <summary>
    ''' Turns on advanced filtering. It clears the expression filters, calls AdvancedFiltering,
    ''' turns off implied AND in both the setting and its menu check, and clears the current view's
    ''' parameters.
    ''' </summary>
    Private Sub NavPageFSGS_CustomButtonChecked(sender As Object, e As DevExpress.XtraBars.Docking2010.ButtonEventArgs) Handles NavPageFSGS.CustomButtonChecked
        ExpressionFilters.Clear()
        AdvancedFiltering()
        VDMSettings.ImpliedandOption = False
        ImpliedANDToolStripMenuItem.Checked = False
        RunInfo.ReturnView.Parameters.Clear()
    End Sub
    ''' <summary>
    ''' Turns advanced filtering off. PopulateExpressionAndFormulaParameters runs while
    ''' ExpressionFilters still holds its entries, and only after that are the filters and the
    ''' view's parameters cleared. Implied AND is switched back on in both the setting and the menu.
    ''' </summary>
    Private Sub NavPageFSGS_CustomButtonUnchecked(sender As Object, e As DevExpress.XtraBars.Docking2010.ButtonEventArgs) Handles NavPageFSGS.CustomButtonUnchecked
        Dim v As ViewInfo = RunInfo.ReturnView
        PopulateExpressionAndFormulaParameters(v)
        ExpressionFilters.Clear()
        RunInfo.View.AdvancedFilteringOption = False
        VDMSettings.ImpliedandOption = True
        ImpliedANDToolStripMenuItem.Checked = True
        txtFilterStatement.SendToBack()
        v.Parameters.Clear()
    End Sub
    ''' <summary>
    ''' Each date-token button writes its token into column index 2 of the focused filter row and
    ''' returns focus to the tree. The empty Catch makes a click do nothing when no row is focused
    ''' or the value cannot be set.
    ''' </summary>
    Private Sub BtnAtDate_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtDate.ItemClick
        Try
            ' The token is stored as literal text, such as "@Date", and other code that reads the
            ' filter is left to interpret it.
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@Date")
            TLFilter.Focus()
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnAtLastDayofLastMonth_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtLastDayofLastMonth.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@LastDayofLastMonth")
            TLFilter.Focus()
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnAtLastMonth_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtLastMonth.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@LastMonth")
            TLFilter.Focus()
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnAtThisMonth_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtThisMonth.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@ThisMonth")
            TLFilter.Focus()
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnAtWeeksAgo_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtWeeksAgo.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@XWeeksAgo")
            TLFilter.Focus()
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnAtWeeksOut_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtWeeksOut.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@XWeeksOut")
            TLFilter.Focus()
        Catch ex As Exception
        End Try
    End Sub

#End Region


End Class
