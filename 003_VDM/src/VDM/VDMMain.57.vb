Option Compare Text

Imports System.IO

Namespace VDM
Partial Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents txtProfileMailServer As DevExpress.XtraEditors.TextEdit
    Friend WithEvents chkEmailProfileSSL As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents txtProfileMailServerPort As DevExpress.XtraEditors.TextEdit
    Friend WithEvents txtProfileMailServerUserName As DevExpress.XtraEditors.TextEdit
    Friend WithEvents txtProfileRecipient As DevExpress.XtraEditors.MemoEdit
    Friend WithEvents txtProfileMailServerPassword As DevExpress.XtraEditors.TextEdit
    Friend WithEvents txtProfileFrom As DevExpress.XtraEditors.TextEdit

    ''' <summary>
    ''' Path of the last master view opened through the dialog. It is only set when a file was
    ''' actually chosen.
    ''' </summary>
    Dim selectedOVFilePath As String

    Public Function CheckVersion() As Boolean
        Dim mainView As ViewInfo
        mainView = oMainView.ReturnView
        Dim viewVersion As New System.Version(mainView.Version.ToString())
        Dim minimumVersion As New System.Version(7, 1, 0, 0)
        If viewVersion < minimumVersion Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function CheckFRVersion()
        Dim mainView As ViewInfo
        mainView = oMainView.ReturnView
        Dim viewVersion As New System.Version(mainView.Version.ToString())
        Dim minimumVersion As New System.Version(7, 1, 0, 0)
        Dim maximumVersion As New System.Version(7, 1, 0, 3)
        If viewVersion >= minimumVersion And viewVersion <= maximumVersion Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub CreateViewBackup(FileName As String)
        Try
            If Not Directory.Exists(Path.Combine(oGlobal.DefaultViewDirectory, "Backup")) Then
                Dim di As DirectoryInfo = Directory.CreateDirectory(Path.Combine(oGlobal.DefaultViewDirectory, "Backup"))
            End If
            Dim Version As System.Version = oMainView.View.Version
            ' For a view of views the backup name carries the master view's version, not the
            ' version of the loaded view.
            If oMainView.IsVoV Then
                Version = oMainView.VoV.Version
            End If

            If oGlobal.DefaultViewDirectory.EndsWith("\") Then
                File.Copy(FileName, oGlobal.DefaultViewDirectory & "Backup\" & Version.ToString.Replace(".", " ") & " " & Date.Now.ToString("dd-MM-yyyy") & " " & Path.GetFileName(FileName), True)
            Else
                File.Copy(FileName, oGlobal.DefaultViewDirectory & "\Backup\" & Version.ToString.Replace(".", " ") & " " & Date.Now.ToString("dd-MM-yyyy") & " " & Path.GetFileName(FileName), True)
            End If
        Catch ex As Exception
            ' Failures are only logged under code 3102 and not rethrown, so the caller carries on
            ' as if the backup had been made.
            LogError(sErrorFileName, oMainView.View.ViewName, "Create View Backup: " & ex.Message, False, , , 3102, Dbase.ReturnConnection(Dbase.SelectedConnection))
        End Try
    End Sub

    Private Sub ResetNavToTaF()
        NavBarMain.SelectedItem = NavBarItemView
        ' Field replace mode returns to the details page; otherwise the tables and fields page is
        ' shown.
        If bFieldReplace Then
            Me.NavigationFrameMain.SelectedPage = Me.NavPageDetails
            Me.NavBarMain.SelectedItem = Me.NavBarItemView
        Else
            Me.NavigationFrameMain.SelectedPage = Me.NavPageTablesAndFields
            Me.NavBarMain.SelectedItem = Me.NavBarItemView
        End If
        ' Drops all view of views state so the next open starts as a single view.
        oMainView.IsVoV = False
        oMainView.VoV = New VDM.ViewInfo      'Reset the Master Views Information
        oMainView.Type = Nothing      'The type of view we are creating
        clsVoV.ResetoScemaOV()
        Me.ResetForm()
        Me.ribbonPageExportNoPreview.Enabled = True
        sCurrentFileName = ""
        NotAutoSaving = False
        TaFs.Clear()
        ' Runs last, after ResetForm, so nothing in this reset undoes it. It is skipped in field
        ' replace mode, which shows the details page instead.
        If bContentsEncrypted And Not bFieldReplace Then
            Me.EnableContentsEncrypted()
        End If
    End Sub

    Private Sub OpenVoVNew()

        ResetForm()     'Reset the current form
        btnSearch.Enabled = False      'No searching on master views
        ClearVersionInfo()   'Clear view version information
        Me.OpenFileDialogVoV.Filter = ViewFileExtensions & "VDM View Files (*.vvf)|*.vvf"    'Set the file type for the resource browser
        Me.OpenFileDialogVoV.InitialDirectory = oGlobal.DefaultViewDirectory         'Set the default open directory for the resource browser
        ' Cleared before showing the dialog so that Cancel leaves it empty and the load below is
        ' skipped. The form is still reset and switched to the view of views page either way.
        Me.OpenFileDialogVoV.FileName = ""
        Dim result As DialogResult = Me.OpenFileDialogVoV.ShowDialog     'Display the resource browser
        Me.lblSelectedPage.Text = "View of Views"
        PopulateVoVReferencedViews()        'Get the referenced views and add to the view of views object
        nbiViewOfViews.Appearance.Font = New Font(nbiViewOfViews.Appearance.Font, FontStyle.Bold)       'Make the view of views page button bold
        BtnClearVoVLinks.Visible = True
        BtnRebuildVoV.Visible = True
        BtnAddVoVView.Visible = True
        ' Stays "Master" when no file is picked.
        ViewName = "Master"
        If OpenFileDialogVoV.FileName <> "" Then     'If we have selected a view
            ' Kept so ReloadSelectedView can open the same master view again later.
            selectedOVFilePath = OpenFileDialogVoV.FileName    'Set the selected Master View Path
            ViewName = Path.GetFileNameWithoutExtension(OpenFileDialogVoV.FileName)      ' Set the selected view name
            oView = LoadView(OpenFileDialogVoV.FileName, False, False, Nothing)    'Open the view
            UpdateNavTaF()
            Me.iSaveAs.Enabled = True
            sFileName = ViewName
            Me.Text = ViewFileExtensions & " Designer - " & ViewName
        End If

    End Sub

    Private Sub ReloadSelectedView()
        ' Taken into a local before the reset steps run, so the reload uses the path chosen before
        ' them whatever they do to the field.
        Dim sLocalSelectedOVFilePath = selectedOVFilePath
        ResetForm()     'Reset the current form
        btnSearch.Enabled = False      'No searching on master views
        ClearVersionInfo()   'Clear view version information
        Me.lblSelectedPage.Text = "View of Views"
        PopulateVoVReferencedViews()        'Get the referenced views and add to the view of views object
        nbiViewOfViews.Appearance.Font = New Font(nbiViewOfViews.Appearance.Font, FontStyle.Bold)       'Make the view of views page button bold
        BtnClearVoVLinks.Visible = True
        BtnRebuildVoV.Visible = True
        BtnAddVoVView.Visible = True
        ViewName = "Master"
        ' Under VB string comparison Nothing equals "", so a path that was never set also skips
        ' loading and only the page layout is rebuilt.
        If sLocalSelectedOVFilePath <> "" Then     'If we have selected a view
            selectedOVFilePath = sLocalSelectedOVFilePath    'Set the selected Master View Path
            ViewName = Path.GetFileNameWithoutExtension(sLocalSelectedOVFilePath)      ' Set the selected view name
            oView = LoadView(sLocalSelectedOVFilePath, False, False, Nothing)    'Open the view
            UpdateNavTaF()
            Me.iSaveAs.Enabled = True
            sFileName = ViewName
            Me.Text = ViewFileExtensions & " Designer - " & ViewName
        End If

    End Sub

    Private Sub iOpen_ItemClick(sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles iOpen.ItemClick
        ' What Open does depends on the page shown: view of views, master job, profiles or
        ' formulas. Any other page opens a regular view, and the auto scheduler page does nothing.
        If Me.NavigationFrameMain.SelectedPage Is Me.NavPageViewOfViews Then        ' If the current view is the view of Views
            If bChangesMade Then     'If changes have been made
                Dim saveChanges As New VDMYesNoCancel    'Display the yes/no/cancel form
                If sFileName = "" Then    'If there is no filename set for the current view
                    saveChanges.LabelControl1.Text = SaveTemplateMessage    ' No view name
                Else
                    saveChanges.LabelControl1.Text = SaveTemplateMessageParam1 & Path.GetFileName(sFileName) & SaveTemplateMessageParam3   'The current view has not been saved
                End If
                saveChanges.YesNoType = "Message"   'Don't display the You are Offline label
                Dim result = saveChanges.ShowDialog     ' Show the yes/no/cancel form
                ' Cancel leaves the current view and its unsaved changes untouched.
                Select Case saveChanges.Response    ' If the user has selected yes
                    Case "Yes"
                        iSave.PerformClick()    ' Save the current changes
                        ' After a Yes, the file dialog appears only when bSavedView is False once
                        ' the save has run.
                        If Not bSavedView Then
                            OpenVoVNew()    'Open the existing view
                        End If
                    Case "No"
                        OpenVoVNew()    'Open the existing view
                    Case "Cancel"
                End Select
            Else
                OpenVoVNew()    ' Open the exsiting view
            End If
        ElseIf Me.NavigationFrameMain.SelectedPage Is Me.NavPageMasterJob Then  ' If we have mastter job selected
            ClearAllPointers()   'Clear all pointers
            Me.OpenFileDialogMasterJob.Filter = ViewFileExtensions & "VDM Master Job File (*.vmjf)|*.vmjf"  'Set master job filter
            Me.OpenFileDialogMasterJob.InitialDirectory = oGlobal.AutoSchedulerDirectory      'Set master job directory
            ' Cleared before the dialog, so Cancel leaves the master job file name empty.
            Me.OpenFileDialogMasterJob.FileName = ""
            Dim result As DialogResult = Me.OpenFileDialogMasterJob.ShowDialog     ' Display dialog
            sFileNameMasterJob = Me.OpenFileDialogMasterJob.FileName        ' Set the filename
            Me.Text = Path.GetFileNameWithoutExtension(sFileNameMasterJob)
            OpenExistingMasterJob()             ''Open the existing master job
            ' Counted for licence usage on every pass through this branch.
            VDMLicenseUsage.MasterJobsOpened += 1 'Update vdm usage for licensing validation
            Me.btnSearch.Enabled = True      ' Enable the search button
        ElseIf Me.NavigationFrameMain.SelectedPage Is Me.NavPageAutoScheduler Then
        ElseIf Me.NavigationFrameMain.SelectedPage Is Me.NavPageProfiles Then
            If Me.NavFrameProfiles.SelectedPage Is Me.NavPageEmail Then
                Me.ofdProfile.InitialDirectory = oGlobal.ProfilesDirectory & "Email"
                Me.ofdProfile.Filter = "EML Files|*.eml"
                Me.ofdProfile.FileName = ""
                Dim result As DialogResult = Me.ofdProfile.ShowDialog     ' Display dialog
                If Me.ofdProfile.FileName <> "" Then        ' If we have selected an email profile
                    ' Example: a file named Alerts.eml is looked up as "ALERTS". Every ".EML" in
                    ' the path is removed, in any letter case, because the path is upper-cased
                    ' first.
                    Dim CurrentProfile As EmailProfile = Me.GetEmailProfile(Path.GetFileName(Me.ofdProfile.FileName.ToUpper.Replace(".EML", "")))
                    ' Pointing the save dialog at the opened file makes a later save default to
                    ' it.
                    Me.sfdProfile.FileName = Me.ofdProfile.FileName
                    Me.txtProfileMailServer.Text = CurrentProfile.MailServer
                    Me.txtProfileMailServerPassword.Text = CurrentProfile.Password
                    Me.txtProfileMailServerPort.Text = CurrentProfile.Port
                    Me.txtProfileMailServerUserName.Text = CurrentProfile.UserName
                    Me.txtProfileRecipient.Text = CurrentProfile.Recipient
                    Me.txtProfileFrom.Text = CurrentProfile.From
                    Me.chkEmailProfileSSL.Checked = CurrentProfile.SSL
                End If
            ElseIf Me.NavFrameProfiles.SelectedPage Is Me.NavPageSchedulerConnection Then
                Me.ofdProfile.InitialDirectory = oGlobal.ProfilesDirectory & "Scheduler Connections"
                Me.ofdProfile.Filter = "XML Files|*.xml"
                Me.ofdProfile.FileName = ""
                Me.ofdProfile.ShowDialog()     ' Display dialog
                If Me.ofdProfile.FileName <> "" Then
                    Dim CurrentProfile As New SchedulerModel
                    ' Only the file name without its extension is passed, so the folder chosen in
                    ' the dialog is not.
                    CurrentProfile.ReadCon(Path.GetFileNameWithoutExtension(Me.ofdProfile.FileName))
                    Me.txtServerSQLScheduler.Text = CurrentProfile.SchedulerCon.Server
                    Me.txtPortSQLScheduler.Text = CurrentProfile.SchedulerCon.Port
                    Me.txtDatabaseSQLScheduler.Text = CurrentProfile.SchedulerCon.Database
                    Me.chkTrustedScheduler.Checked = CurrentProfile.SchedulerCon.Trusted
                    Me.txtUsernameSQLScheduler.Text = CurrentProfile.SchedulerCon.UserName
                    Me.txtPasswordSQLScheduler.Text = CurrentProfile.SchedulerCon.Password
                    Me.ChkSSLTLSScheduler.Checked = CurrentProfile.SchedulerCon.TLSSSL
                    Me.ChkSQLEncryptConnectionScheduler.Checked = CurrentProfile.SchedulerCon.Encrypted
                    Me.ChkTrustServerCertificateScheduler.Checked = CurrentProfile.SchedulerCon.TrustServerCertificate
                End If
            End If
        ElseIf Me.NavigationFrameMain.SelectedPage Is Me.NavPageFormulas Then
            Me.OpenFileDialog1.Filter = "Formulas Files (*.frmf)|*.frmf"
            ' Formula files are kept per database. For a connection whose database is Sales, the
            ' dialog starts in DefaultFormulasDirectory & "Sales\".
            Me.OpenFileDialog1.InitialDirectory = oGlobal.DefaultFormulasDirectory & Dbase.ReturnDatabase(Dbase.SelectedConnection) & "\"
            Me.OpenFileDialog1.FileName = ""
            Dim result As DialogResult = Me.OpenFileDialog1.ShowDialog     ' Display the dialog
            Dim SomeString As String = Me.OpenFileDialog1.FileName
            ' Only the bare file name reaches ViewFormula. A cancelled dialog passes an empty
            ' string.
            SomeString = Path.GetFileName(SomeString)
            oFormulaClass.ViewFormula(SomeString, "Formulas")
        Else        ' If the selected page is not the view of views do the regular stuff
            OpenMainView()
        End If


    End Sub
End Class
End Namespace
