' Opens saved work from the ribbon Open command, imports Crystal Reports files as views, and
' copies a saved view into a backup folder. IOpen_ItemClick picks a path from the selected
' navigation page: VoV files, master jobs, email or scheduler profiles, formulas, or otherwise
' OpenStandardViewProcess. For a standard view, the user may save pending changes, then
' ResetFormAll clears the form and a file dialog chooses either a view for OpenView or a .rpt file
' for ImportCrystalReportFile. A Crystal import runs the bridge, applies the query metadata, and
' can then load and rebind a Finished Report layout through NormalizeCrystalImportedFinishedReport
' and the layout text helpers. The state these steps share lives in GlobalVars, mainly RunInfo,
' CQVFileName, ViewChangesMade and the settings directories. Option Compare Text makes every
' string comparison here ignore case, so ".RPT" matches ".rpt" and "yes" matches "Yes".
Option Compare Text

Imports CoreWCF
Imports DevExpress.XtraEditors.Controls
Imports System.Text
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.Utils
Imports System.ComponentModel
Imports DevExpress.XtraVerticalGrid.Editors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.Data
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports System.IO
Imports System.Drawing
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports DevExpress.XtraTreeList.Nodes
Imports System.Security
Imports System.IO.Compression
Imports System.Linq.Expressions
Imports DevExpress.XtraReports
Imports Microsoft.SqlServer.TransactSql.ScriptDom
Imports Newtonsoft.Json
Imports DevExpress.XtraEditors
Imports DevExpress.XtraBars
Imports System.IO.Packaging
Imports System.Xml
Imports DevExpress.XtraVerticalGrid.Rows
Imports System.Windows.Forms
Imports DevExpress.AIIntegration
Imports System.Web
Imports DevExpress.XtraNavBar
Imports DevExpress.XtraSplashScreen

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Check if user has older FR version
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function CheckFRVersion()
        Dim view As ViewInfo = GlobalVars.RunInfo.ReturnView
        Dim viewVersion As Version = New Version(view.Version.ToString())
        Dim olderVersion As New Version(7, 1, 0, 0)
        Dim newVersion As New Version(7, 1, 0, 3)
        If viewVersion >= olderVersion And viewVersion <= newVersion Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Backup view AsOff the previous save
    ''' </summary>
    ''' <param name="FileName"></param>
    ''' <remarks></remarks>
    Sub CreateViewBackup(ByVal FileName As String)
        Try
            ' The backup folder is created on demand, so the File.Copy calls below always have an
            ' existing target folder.
            If Not Directory.Exists(GlobalVars.VDMSettings.DefaultViewDirectory + "\AutoSaveBackups") Then
                Directory.CreateDirectory(GlobalVars.VDMSettings.DefaultViewDirectory + "\AutoSaveBackups")
            End If

            ' The backup name starts with the view's version, or with the VoV's version when a VoV
            ' is loaded.
            Dim FileVersion As Version = GlobalVars.RunInfo.View.Version()

            If GlobalVars.RunInfo.IsVoV Then
                FileVersion = GlobalVars.RunInfo.VoV.Version
            End If

            If GlobalVars.VDMSettings.DefaultViewDirectory.EndsWith("\") = True Then
                File.Copy(FileName, GlobalVars.VDMSettings.DefaultViewDirectory + "AutoSaveBackups\" + FileVersion.ToString().Replace(".", "_") + "_" + DateTime.Now.ToString("MMddyyyy_HHmmss") + "_" + System.IO.Path.GetFileName(FileName), True)
            Else
                File.Copy(FileName, GlobalVars.VDMSettings.DefaultViewDirectory + "\AutoSaveBackups\" + FileVersion.ToString().Replace(".", "_") + "_" + DateTime.Now.ToString("MMddyyyy_HHmmss") + "_" + System.IO.Path.GetFileName(FileName), True)
            End If
        Catch ex As Exception
            ' A failed backup is only logged and is not rethrown, so the caller's save continues
            ' either way.
            WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error creating View Backup. " + ex.Message, False, "ISave", "Error", 3102, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
        End Try
    End Sub
    ''' <summary>
    ''' Returns the whole form to a no-view state. It picks the start page by ViewOnly, clears the
    ''' VoV and run-type state, resets both builders, clears the loaded-view markers and group
    ''' totals, and finally refreshes the builder chat, tagged with boundaryReason.
    ''' </summary>
    Private Sub ResetFormAll(Optional ByVal boundaryReason As String = "report_form_reset")
        NavBarMain.SelectedItem = NavBarItemView
        If GlobalVars.ViewOnly Then
            NavigationFrameMain.SelectedPage = NavPageDetails
            NavBarMain.SelectedItem = NavBarItemView
        Else
            NavigationFrameMain.SelectedPage = NavPageTablesAndFields
            NavBarMain.SelectedItem = NavBarItemView
        End If
        ' The VoV flags and ViewInfo are cleared before VoVResetForm and ResetForm run, so both
        ' resets see a plain-view context.
        GlobalVars.RunInfo.IsVoV = False
        GlobalVars.RunInfo.VoV = New ViewInfo
        GlobalVars.RunInfo.Type = Nothing
        VoVResetForm()
        ResetForm()
        ribbonPageExportNoPreview.Enabled = True
        GlobalVars.LoadedView = ""
        GlobalVars.OpenedVDMFile = False
        GlobalVars.GroupTotalsInfo.Clear()
        If GlobalVars.EncryptedView And GlobalVars.ViewOnly = False Then 'if a view is encrypted, enable the contents of encrypted views like view tables and i option
            EnableContentsEncrypted()
        End If
        RefreshBuilderChatForCurrentContext(True, boundaryReason)
    End Sub

    ''' <summary>
    ''' Resets the builder and shows the VoV open dialog. The dialog's result is not checked;
    ''' clearing FileName first means a cancelled dialog leaves it empty, which the check below
    ''' relies on.
    ''' </summary>
    Private Sub OpenVoVProc()
        ResetForm()
        btnSearch.Enabled = False
        ResetFormVoVBuilder()

        OpenFileDialogVoV.Filter = GlobalVars.ApplicationName + "VoVs (*.vdmv)|*.vdmv"
        OpenFileDialogVoV.InitialDirectory = GlobalVars.VDMSettings.DefaultViewDirectory
        OpenFileDialogVoV.FileName = ""
        OpenFileDialogVoV.ShowDialog()
        ' The VoV Builder label, bold nav item and VoV buttons are applied even when the dialog
        ' was cancelled, so the page is left as an empty builder.
        lblSelectedPage.Text = "VoV Builder"
        ResetNavBarItems()
        nbiViewOfViews.Appearance.FontSizeDelta = 0
        ' FontSizeDelta is zeroed before the bold font is built and then set again from
        ' heightscale, so the scaled delta is applied on top of the new font.
        nbiViewOfViews.Appearance.Font = New System.Drawing.Font(nbiViewOfViews.Appearance.Font, FontStyle.Bold)
        nbiViewOfViews.Appearance.FontSizeDelta = GetFontSizeDelta(GlobalVars.heightscale)
        BtnClearVoVLinks.Visible = True
        BtnRebuildVoV.Visible = True
        BtnAddVoVView.Visible = True
        GlobalVars.VoVJobName = "VoV (View of Views) Builder"
        'set CQVFileName with the newly opened vdmv
        If OpenFileDialogVoV.FileName <> "" Then
            ' SelectedVoV is kept so that ReOpenVoVProc can later reload the same file without a
            ' dialog.
            SelectedVoV = OpenFileDialogVoV.FileName
            GlobalVars.VoVJobName = Path.GetFileNameWithoutExtension(OpenFileDialogVoV.FileName)
            GlobalVars.CurrentVoVBuilder = CustomView.LoadView(OpenFileDialogVoV.FileName, False, False)
            PopulateViewOfViewsForm()
            iSaveAs.Enabled = True
            GlobalVars.CQVFileName = GlobalVars.VoVJobName
            Me.Text = GlobalVars.ApplicationName + "- " + GlobalVars.VoVJobName
        End If
    End Sub
    ''' <summary>
    ''' Does the same as OpenVoVProc but reloads the file stored in SelectedVoV instead of asking
    ''' for one.
    ''' </summary>
    Private Sub ReOpenVoVProc()
        ' SelectedVoV is copied to a local before the resets run, so the reload uses the value as
        ' it stood on entry.
        Dim VoVToReopen As String = SelectedVoV
        ResetForm()
        btnSearch.Enabled = False
        ResetFormVoVBuilder()

        lblSelectedPage.Text = "VoV Builder"
        ResetNavBarItems()
        nbiViewOfViews.Appearance.FontSizeDelta = 0
        nbiViewOfViews.Appearance.Font = New System.Drawing.Font(nbiViewOfViews.Appearance.Font, FontStyle.Bold)
        nbiViewOfViews.Appearance.FontSizeDelta = GetFontSizeDelta(GlobalVars.heightscale)
        BtnClearVoVLinks.Visible = True
        BtnRebuildVoV.Visible = True
        BtnAddVoVView.Visible = True
        GlobalVars.VoVJobName = "VoV (View of Views) Builder"
        'set CQVFileName with the reopened vdmv
        If VoVToReopen <> "" Then
            SelectedVoV = VoVToReopen
            GlobalVars.VoVJobName = Path.GetFileNameWithoutExtension(VoVToReopen)
            GlobalVars.CurrentVoVBuilder = CustomView.LoadView(VoVToReopen, False, False)
            PopulateViewOfViewsForm()
            iSaveAs.Enabled = True
            GlobalVars.CQVFileName = GlobalVars.VoVJobName
            Me.Text = GlobalVars.ApplicationName + "- " + GlobalVars.VoVJobName
        End If
    End Sub

    'handle open procedures for VoV, Master Jobs, Profiles, and standard views
    Private Sub IOpen_ItemClick(sender As Object, e As ItemClickEventArgs) _
    Handles iOpen.ItemClick

        'if current navigationFrame is VoV builder
        If NavigationFrameMain.SelectedPage Is NavPageViewOfViews Then

            'if user has made changes to view of views, prompt them to save
            If GlobalVars.ViewChangesMade Then
                ' Cancel and OK do nothing and leave the VoV as it is. No drops the changes and
                ' opens another VoV. Yes runs the normal save handler first.
                Select Case ShowSaveChangesPrompt(True)
                    Case DialogResult.Cancel
                    Case DialogResult.No
                        'name this page VoV Builder
                        OpenVoVProc()

                    Case DialogResult.Yes
                        iSave.PerformClick()
                        ' The save handler sets SaveFileDialogCanceled when the user backs out of
                        ' Save As. In that case nothing is opened, so unsaved work is kept.
                        If GlobalVars.SaveFileDialogCanceled = True Then Exit Sub
                        OpenVoVProc()

                    Case DialogResult.OK
                End Select

            Else 'no changes made to view of views
                OpenVoVProc()
            End If

        ElseIf NavigationFrameMain.SelectedPage Is NavPageMasterJob Then
            ' The master job form is cleared before the dialog opens, so a cancelled dialog still
            ' leaves it empty.
            ResetFormMasterJob()
            OpenFileDialogMasterJob.Filter = GlobalVars.ApplicationName + "Master Jobs (*.vdmmj)|*.vdmmj"
            OpenFileDialogMasterJob.InitialDirectory = GlobalVars.VDMSettings.AutoSchedulerDirectory
            OpenFileDialogMasterJob.FileName = ""
            OpenFileDialogMasterJob.ShowDialog()
            If OpenFileDialogMasterJob.FileName <> "" Then
                GlobalVars.SelectedMasterJob = OpenFileDialogMasterJob.FileName
                ' For master jobs the window title is just the file name, without the application
                ' name prefix used for views.
                Me.Text = Path.GetFileNameWithoutExtension(GlobalVars.SelectedMasterJob)
                PopulateMasterJobForm()
                GlobalVars.Usage.MasterJobsOpened += 1
            End If
            ' Search is re-enabled whether or not a master job was chosen.
            btnSearch.Enabled = True
        ElseIf NavigationFrameMain.SelectedPage Is NavPageAutoScheduler Then
        ElseIf NavigationFrameMain.SelectedPage Is NavPageProfiles Then
            If NavFrameProfiles.SelectedPage Is NavPageEmail Then
                ' The subfolder name is appended directly, so ProfilesDirectory is expected to end
                ' with a path separator.
                ofdProfile.InitialDirectory = GlobalVars.VDMSettings.ProfilesDirectory & "Email"
                ofdProfile.Filter = "Email Profiles (*.vdmem)|*.vdmem"
                ofdProfile.FileName = ""
                ofdProfile.ShowDialog()
                If ofdProfile.FileName <> "" Then
                    ' The profile name is the file name, upper-cased, with ".VDMEM" removed. For
                    ' example, C:\P\Email\Ops.vdmem becomes OPS.
                    Dim ep As EmailProfile = GetEmailProfile(System.IO.Path.GetFileName(ofdProfile.FileName.ToUpper.Replace(".VDMEM", "")))
                    ' The save dialog is pointed at the opened file, so a later save of this
                    ' profile writes back to the same file.
                    sfdProfile.FileName = ofdProfile.FileName
                    txtProfileMailServer.Text = ep.MailServer
                    txtProfileMailServerPassword.Text = ep.Password
                    txtProfileMailServerPort.Text = ep.Port
                    txtProfileMailServerUserName.Text = ep.UserName
                    SetEmailProfileRecipientsValue(ep.Recipient)
                    txtProfileFrom.Text = ep.From
                    chkEmailProfileSSL.Checked = ep.SSL
                    ' Index 1 of the transport combo stands for Microsoft Graph; every other
                    ' transport maps to index 0.
                    cmbEmailTransport.SelectedIndex = If(ep.Transport = EmailTransport.MicrosoftGraph, 1, 0)
                    txtGraphTenantId.Text = ep.GraphTenantId
                    txtGraphClientId.Text = ep.GraphClientId
                    txtGraphClientSecret.Text = ep.GraphClientSecret
                    ' Runs after every field is filled, so the editor state matches the loaded
                    ' transport.
                    UpdateEmailTransportEditor()
                End If
            ElseIf NavFrameProfiles.SelectedPage Is NavPageSchedulerConnection Then
                ofdProfile.InitialDirectory = GlobalVars.VDMSettings.ProfilesDirectory & "Scheduler_Connections"
                ofdProfile.Filter = "Scheduler Profiles (*.vdmsp)|*.vdmsp"
                ofdProfile.FileName = ""
                ofdProfile.ShowDialog()
                If ofdProfile.FileName <> "" Then
                    Dim sp As New SchedulerModel
                    ' ReadCon takes the profile name without its extension; for example,
                    ' Prod.vdmsp is read as Prod.
                    sp.ReadCon(System.IO.Path.GetFileNameWithoutExtension(ofdProfile.FileName))
                    txtServerSQLScheduler.Text = sp.SchedulerCon.Server
                    txtPortSQLScheduler.Text = sp.SchedulerCon.Port
                    txtDatabaseSQLScheduler.Text = sp.SchedulerCon.Database
                    chkTrustedScheduler.Checked = sp.SchedulerCon.Trusted
                    txtUsernameSQLScheduler.Text = sp.SchedulerCon.UserName
                    txtPasswordSQLScheduler.Text = sp.SchedulerCon.Password
                    ChkSSLTLSScheduler.Checked = sp.SchedulerCon.TLSSSL
                    ChkSQLEncryptConnectionScheduler.Checked = sp.SchedulerCon.Encrypted
                    ChkTrustServerCertificateScheduler.Checked = sp.SchedulerCon.TrustServerCertificate
                End If
            End If
        ElseIf NavigationFrameMain.SelectedPage Is NavPageFormulas Then
            ' Formulas are looked up in a subfolder named after the selected connection's
            ' database.
            OpenFileDialog1.Filter = "Formulas (*.*)|*.*"
            OpenFileDialog1.InitialDirectory = GlobalVars.VDMSettings.DefaultFormulasDirectory & _
            GlobalVars.AppConnections.ReturnDatabase(GlobalVars.AppConnections.SelectedConnection) & "\"
            OpenFileDialog1.FileName = ""
            OpenFileDialog1.ShowDialog()
            ' Called whether or not a file was chosen. On cancel, FileName stays empty, so an
            ' empty name is passed.
            GetFormulas(System.IO.Path.GetFileName(OpenFileDialog1.FileName), "PopulateFormulaForm")
        Else 'current navigationframe is not a VoV builder
            OpenStandardViewProcess()
        End If
    End Sub

    ''' <summary>
    ''' Opens a view or a Crystal report after three guards: at least one connection exists, and
    ''' neither Finished Reports nor Visualize is showing. With pending changes, Cancel and OK leave
    ''' the current view in place. No resets and opens, and Yes saves first and opens only if the
    ''' save was not cancelled.
    ''' </summary>
    Private Sub OpenStandardViewProcess()
        'if user does not have a connection selected, don't let them proceed to open a view
        If GlobalVars.AppConnections.Connections.Count = 0 Then
            XtraMessageBox.Show("Please select a connection before opening a view.")
            Exit Sub
        End If

        'if user is in the middle of finished reports do not let them proceed to open another view
        If FinishedReporting.Visible = True Then
            XtraMessageBox.Show("Please close Finished Reports before opening another view.")
            Exit Sub
        End If

        'if user is in the middle of visualize do not let them proceed to open another view
        If Visualize.Visible = True Then
            XtraMessageBox.Show("Please close Visualize before opening another view.")
            Exit Sub
        End If

        'if user has open view that has unsaved changes prompt them to save
        If GlobalVars.ViewChangesMade Then
            '21.1 updated to add option to save into current encrypted view
            Dim addSaveInto As Boolean = False
            ' addSaveInto is always False here, so the prompt never offers saving into the current
            ' encrypted view.
            Select Case ShowSaveChangesPrompt(addSaveInto)
                Case DialogResult.Cancel
                Case DialogResult.No
                    ResetFormAll()

                    'set prompt information for opening a view
                    OpenFileDialog1.Filter = GlobalVars.ApplicationName + "Queries (*.vdm; *.vdmv; *.vdmve; *.vdme; *.rpt)|*.vdm; *.vdmv; *.vdmve; *.vdme; *.rpt"
                    ' The default view directory is used only on the first open in a session.
                    ' After that, InitialDirectory follows the folder of the last file chosen.
                    If GlobalVars.FirstOpenView = False Then
                        OpenFileDialog1.InitialDirectory = GlobalVars.VDMSettings.DefaultViewDirectory
                        GlobalVars.FirstOpenView = True
                    End If
                    OpenFileDialog1.FileName = ""
                    Dim result As DialogResult = OpenFileDialog1.ShowDialog()
                    ' CQVFileName is set even when the dialog is cancelled. The form has already
                    ' been reset, so on cancel it becomes empty.
                    GlobalVars.CQVFileName = OpenFileDialog1.FileName

                    'if user clicks cancel in open file prompt, skip opening
                    If result <> DialogResult.Cancel Then
                        'open selected file
                        OpenFileDialog1.InitialDirectory = System.IO.Path.GetDirectoryName(OpenFileDialog1.FileName)
                        ' Option Compare Text makes this extension test ignore case. Only non-.rpt
                        ' opens add to the ViewsOpened count.
                        If Path.GetExtension(GlobalVars.CQVFileName) = ".rpt" Then
                            ImportCrystalReportFile(GlobalVars.CQVFileName)
                        Else
                            OpenView(GlobalVars.CQVFileName, False)
                            GlobalVars.Usage.ViewsOpened += 1
                        End If
                    End If
                Case DialogResult.Yes 'save changes
                    iSave.PerformClick()
                    ' The form is reset and a file opened only when the save went through, so
                    ' unsaved work is never lost.
                    If GlobalVars.SaveFileDialogCanceled = False Then

                        ResetFormAll()

                        'set prompt information for opening a view
                        OpenFileDialog1.Filter = GlobalVars.ApplicationName + "Queries (*.vdm; *.vdmv; *.vdmve; *.vdme; *.rpt)|*.vdm; *.vdmv; *.vdmve; *.vdme; *.rpt"
                        If GlobalVars.FirstOpenView = False Then
                            OpenFileDialog1.InitialDirectory = GlobalVars.VDMSettings.DefaultViewDirectory
                            GlobalVars.FirstOpenView = True
                        End If
                        OpenFileDialog1.FileName = ""
                        Dim result As DialogResult = OpenFileDialog1.ShowDialog()
                        GlobalVars.CQVFileName = OpenFileDialog1.FileName

                        'if user clicks cancel in open file prompt, skip opening
                        If result <> DialogResult.Cancel Then
                            'open selected file
                            OpenFileDialog1.InitialDirectory = System.IO.Path.GetDirectoryName(OpenFileDialog1.FileName)
                            If Path.GetExtension(GlobalVars.CQVFileName) = ".rpt" Then
                                ImportCrystalReportFile(GlobalVars.CQVFileName)
                            Else
                                OpenView(GlobalVars.CQVFileName, False)
                                GlobalVars.Usage.ViewsOpened += 1
                            End If
                        End If
                    End If
                Case DialogResult.OK
            End Select
        Else 'no changes were made to opened view; open other view
            'reset form
            ResetFormAll()

            'set prompt information for opening a view
            OpenFileDialog1.Filter = GlobalVars.ApplicationName + "Queries (*.vdm; *.vdmv; *.vdmve; *.vdme; *.rpt)|*.vdm; *.vdmv; *.vdmve; *.vdme; *.rpt"
            If GlobalVars.FirstOpenView = False Then
                OpenFileDialog1.InitialDirectory = GlobalVars.VDMSettings.DefaultViewDirectory
                GlobalVars.FirstOpenView = True
            End If
            OpenFileDialog1.FileName = ""
            Dim result As DialogResult = OpenFileDialog1.ShowDialog()
            GlobalVars.CQVFileName = OpenFileDialog1.FileName

            'if user clicks cancel in open file prompt, skip opening
            If result <> DialogResult.Cancel Then
                'open selected file
                OpenFileDialog1.InitialDirectory = System.IO.Path.GetDirectoryName(OpenFileDialog1.FileName)
                If Path.GetExtension(GlobalVars.CQVFileName) = ".rpt" Then
                    ImportCrystalReportFile(GlobalVars.CQVFileName)
                Else
                    OpenView(GlobalVars.CQVFileName, False)
                    GlobalVars.Usage.ViewsOpened += 1
                End If
            End If
        End If
        ' These steps run on every path through this method, including Cancel and a cancelled file
        ' dialog.
        If GlobalVars.VDMSettings.MultipleDatabase Then
            ResetTVFilesImages() 'sets TV Files Images for display under connection node
        End If
        PrepBadges()
    End Sub

    ''' <summary>
    ''' Imports a Crystal .rpt file in two phases, each shown under a progress panel. First the
    ''' bridge reads the report. Then its metadata is applied to the view and, if the user asked,
    ''' its Finished Report layout is imported from a temp file. Afterwards CQVFileName points at a
    ''' .vdm beside the source and the view is marked as changed.
    ''' </summary>
    Private Sub ImportCrystalReportFile(ByVal crystalReportPath As String)

        ' When deserializedFile stays Nothing, the bridge is given no layout output path, so only
        ' query metadata is imported.
        Dim deserializedFile As String = Nothing
        Dim createFinishedReportLayout As Boolean = False
        Dim forMigration = New VDMYesNoMessageBox
        forMigration.LabelControl1.Text = "Would you like to import the Finished Report?"
        forMigration.YesNoType = "Import"
        forMigration.ShowDialog(Me)
        ' Only a Yes answer requests the Finished Report. A temp file is then prepared under
        ' AppData\MigrationFiles.
        If forMigration.Response = "Yes" Then
            Dim migrationPath2 As String = System.IO.Path.Combine(GlobalVars.VDMSettings.AppData, "MigrationFiles")
            If Not System.IO.Directory.Exists(migrationPath2) Then
                System.IO.Directory.CreateDirectory(migrationPath2)
            End If
            ' The temp name includes ProcessID, so each process writes to its own file.
            deserializedFile = Path.Combine(migrationPath2, "TMP" & GlobalVars.ProcessID & ".txt")
            createFinishedReportLayout = True
        End If

        Try
            ' One handle serves both progress phases. Each Finally closes it, even when the step
            ' inside throws, and the error then reaches the outer Catch.
            Dim importOverlay As IOverlaySplashScreenHandle = Nothing
            Dim importResult As CrystalImportResult
            Try
                importOverlay = ShowProgressPanel()
                importResult = CrystalReportImportBridge.ImportReport(crystalReportPath, deserializedFile)
            Finally
                CloseProgressPanel(importOverlay)
            End Try

            ' Pending UI messages are processed after the panel closes and before the form is
            ' brought back to the front.
            Application.DoEvents()

            'when import is complete, bring user back to the main form in case they moved away
            Me.Activate()

            Dim importSubreportsAsMulti As Boolean = False
            ' The Multi prompt appears only when a layout was requested and the bridge found at
            ' least one subreport. So importSubreportsAsMulti can only be True in that case.
            If createFinishedReportLayout AndAlso CrystalImportHasSubreports(importResult) Then
                importSubreportsAsMulti = PromptSetCrystalSubreportsAsMulti()
            End If

            Dim finishedReportLayoutImported As Boolean = False
            Try
                importOverlay = ShowProgressPanel()
                ' The query metadata is applied whether or not a layout was requested.
                ApplyCrystalImportResult(importResult, importSubreportsAsMulti)

                ' The layout steps run only if the bridge actually wrote the temp file. Otherwise
                ' finishedReportLayoutImported stays False and the warning below is considered.
                If createFinishedReportLayout AndAlso File.Exists(deserializedFile) Then
                    UpdateFRArray(deserializedFile)
                    ' Subreports are applied to the loaded layout before it is normalized.
                    ' NormalizeCrystalImportedFinishedReport applies them again twice, so each run
                    ' must leave the same result.
                    ApplyCrystalImportedSubreports(importResult, GlobalVars.RunInfo.ReturnView(), importSubreportsAsMulti)
                    NormalizeCrystalImportedFinishedReport(importResult, importSubreportsAsMulti)
                    File.Delete(deserializedFile)
                    finishedReportLayoutImported = True
                End If
            Finally
                CloseProgressPanel(importOverlay)
            End Try

            ' The warning appears only when a layout was requested, not imported, and the bridge
            ' gave a LayoutImportError. A missing layout with no error text passes silently.
            If createFinishedReportLayout AndAlso Not finishedReportLayoutImported AndAlso Not String.IsNullOrWhiteSpace(importResult.LayoutImportError) Then
                WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Crystal Report metadata imported, but Finished Report layout import failed. " & importResult.LayoutImportError, False, "ImportCrystalReport", "Warning", 3102, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                XtraMessageBox.Show("The Crystal Report query metadata was imported, but the Finished Report layout could not be imported." & Environment.NewLine & Environment.NewLine & importResult.LayoutImportError, "Crystal Report Import", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If

            ' The result is named after the source with a .vdm extension. For example,
            ' C:\R\Sales.rpt becomes C:\R\Sales.vdm.
            GlobalVars.CQVFileName = Path.ChangeExtension(crystalReportPath, ".vdm")
            ' Marks the view as changed, so leaving it prompts the user to save.
            ChangesMade()
        Catch importEx As Exception
            ' Errors from the bridge, the metadata step or the layout load end up here. Rebinding
            ' errors inside NormalizeCrystalImportedFinishedReport are caught there and never
            ' arrive.
            WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error importing Crystal Report. " & importEx.Message, False, "ImportCrystalReport", "Error", 3102, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
            XtraMessageBox.Show("Unable to import the Crystal Report." & Environment.NewLine & importEx.Message, "Crystal Report Import", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Rewrites the imported layout so that it runs against this application's data. The layout
    ''' text is normalized and stored first. Then an XtraReport is loaded from it, imported data
    ''' sources, parameters and bindings are replaced, the report is bound to a dataset built from
    ''' the view, and the result is saved back. It does nothing when the view has no layout lines.
    ''' </summary>
    Private Sub NormalizeCrystalImportedFinishedReport(ByVal importResult As CrystalImportResult, ByVal importSubreportsAsMulti As Boolean)
        Dim currentView As ViewInfo = GlobalVars.RunInfo.ReturnView
        If currentView Is Nothing OrElse currentView.FinishedReport Is Nothing OrElse currentView.FinishedReport.Count = 0 Then Exit Sub

        Try
            Dim hasSubreports As Boolean = importResult IsNot Nothing AndAlso importResult.SubReports IsNot Nothing AndAlso importResult.SubReports.Count > 0
            ' Table name "Details" is passed only for a Multi conversion; otherwise Nothing is
            ' passed.
            Dim normalizedLayoutXml As String = NormalizeCrystalFinishedReportLayoutXml(GetCrystalReportLayoutXml(currentView.FinishedReport), currentView, If(importSubreportsAsMulti, "Details", Nothing))
            ReplaceCrystalFinishedReportLayout(currentView, normalizedLayoutXml)

            ' The report is loaded from the layout lines just written, so it reflects the
            ' normalized XML rather than the bridge's raw output.
            Dim reportForBinding As DevExpress.XtraReports.UI.XtraReport = ReportLayoutLoader.LoadReportXtraReport(currentView.FinishedReport)
            ApplyCrystalMainReportDisplayName(reportForBinding, importResult, currentView)
            RemoveImportedCrystalReportDataSources(reportForBinding)
            NormalizeImportedCrystalReportParameters(reportForBinding, currentView)
            NormalizeImportedCrystalReportBindings(reportForBinding, currentView)
            ApplyCrystalImportedSubreports(importResult, currentView, importSubreportsAsMulti)
            Dim reportDataSet As System.Data.DataSet = BuildCrystalImportFinishedReportDataSet(currentView, importResult)
            ' A Multi conversion sets the data table to Multi and wraps the report around Details.
            ' Otherwise Details becomes the default only when no table name is set.
            If hasSubreports AndAlso importSubreportsAsMulti Then
                currentView.FinishedReportDatatable = "Multi"
                WrapCrystalImportedReportForMulti(reportForBinding, "Details")
            ElseIf String.IsNullOrWhiteSpace(currentView.FinishedReportDatatable) Then
                currentView.FinishedReportDatatable = "Details"
            End If

            ' With no subreports, stray subreport controls are removed both before and after
            ' binding.
            If Not hasSubreports Then
                RemoveCrystalImportedSubreportControls(reportForBinding)
            End If
            ' Binding can bring data sources, parameters and bindings back onto the report, so the
            ' same cleanup runs again below before saving.
            FinishedReporting.UpdateReportDatasources(reportDataSet, currentView.FinishedReportDatatable, reportForBinding, currentView)
            AttachCrystalImportedSubreportSources(reportForBinding, currentView, reportDataSet)
            RemoveImportedCrystalReportDataSources(reportForBinding)
            NormalizeImportedCrystalReportParameters(reportForBinding, currentView)
            NormalizeImportedCrystalReportBindings(reportForBinding, currentView)
            If Not hasSubreports Then
                RemoveCrystalImportedSubreportControls(reportForBinding)
            End If
            ' The rebound report replaces the view's layout. Subreports are applied once more
            ' afterwards, against the saved layout.
            SaveFinishedReportLayoutToView(reportForBinding, currentView)
            ApplyCrystalImportedSubreports(importResult, currentView, importSubreportsAsMulti)
        Catch ex As Exception
            ' A failure is logged as a warning with the full exception text and is not rethrown.
            ' The normalized layout stored above stays in the view.
            WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Crystal Report Finished Report layout was imported, but VDM datasource rebinding failed. " & ex.ToString(), False, "NormalizeCrystalImportedFinishedReport", "Warning", 3104, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try
    End Sub
    Private Function CrystalImportHasSubreports(ByVal importResult As CrystalImportResult) As Boolean
        ' Returns False for a null result or subreport list, and True only when at least one
        ' subreport is present.
        Return importResult IsNot Nothing AndAlso importResult.SubReports IsNot Nothing AndAlso importResult.SubReports.Count > 0
    End Function
    Private Function PromptSetCrystalSubreportsAsMulti() As Boolean
        Dim createMultiLayout = New VDMYesNoMessageBox
        createMultiLayout.LabelControl1.Text = "Would you like to convert the Finished Report to Multi Data source? This will attempt to update the Finished Report to work with Multi."
        createMultiLayout.YesNoType = "Import"
        createMultiLayout.ShowDialog(Me)
        ' Only a Yes answer converts to Multi; closing the box any other way keeps the
        ' single-table layout.
        Return createMultiLayout.Response = "Yes"
    End Function
    Private Sub ApplyCrystalMainReportDisplayName(ByVal report As DevExpress.XtraReports.UI.XtraReport, ByVal importResult As CrystalImportResult, ByVal currentReport As ViewInfo)
        If report Is Nothing Then Exit Sub

        ' The display name comes from the first non-blank of three sources: the trimmed Crystal
        ' report name, the view's file name without its extension, then "Finished Report". For
        ' example, a blank ReportName and ViewName C:\V\Sales.vdm give Sales. The ?. operator
        ' handles a null importResult.
        Dim reportName As String = If(importResult?.ReportName, "").Trim()
        If String.IsNullOrWhiteSpace(reportName) AndAlso currentReport IsNot Nothing Then
            reportName = System.IO.Path.GetFileNameWithoutExtension(currentReport.ViewName)
        End If
        If String.IsNullOrWhiteSpace(reportName) Then
            reportName = "Finished Report"
        End If

        report.DisplayName = reportName
    End Sub
    Private Function GetCrystalReportLayoutXml(ByVal reportLayout As ArrayList) As String
        ' A null or empty layout gives an empty string, not Nothing.
        If reportLayout Is Nothing OrElse reportLayout.Count = 0 Then Return ""

        Dim layoutXml As New System.Text.StringBuilder
        ' Each list entry becomes one line, and a null entry becomes an empty line. AppendLine
        ' puts a line break after every entry, including the last one.
        For Each line In reportLayout
            layoutXml.AppendLine(If(line, "").ToString())
        Next

        Return layoutXml.ToString()
    End Function
    Private Sub ReplaceCrystalFinishedReportLayout(ByVal currentReport As ViewInfo, ByVal xmlText As String)
        If currentReport Is Nothing Then Exit Sub
        ' If a list already exists, it is cleared and refilled rather than replaced. Code holding
        ' the same ArrayList sees the new content.
        If currentReport.FinishedReport Is Nothing Then currentReport.FinishedReport = New ArrayList
        currentReport.FinishedReport.Clear()

        ' CRLF and lone CR are turned into LF before splitting, so "a<CRLF>b<CR>c" gives three
        ' entries: a, b and c. A trailing line break gives a final empty entry, because empty
        ' parts are kept.
        For Each xmlLine In (If(xmlText, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split({vbLf}, StringSplitOptions.None))
            currentReport.FinishedReport.Add(xmlLine)
        Next
    End Sub
End Class
