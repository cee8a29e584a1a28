' Runs the whole start-up of the main ribbon form, and Option Compare Text makes every string test
' below case-insensitive, so "selfpay" matches "SELFPAY". The load handler first gathers machine
' details, makes folders and splits the command line into gArgv. It then reads the setup file into
' goProgress before any goProgress setting is used, and prepares the scheduler from a SQL store or
' a locked Appointments.xml file. After that it checks the license and its expiry, offers to
' import or pick an OPTIONS.VDM file when none exists, and finally sets up the log, settings and
' data-warehouse controls. The calendar streams opened here stay open in CalendarFile and
' CalendarFileWrite after the handler returns.
Option Compare Text

Imports VB = Microsoft.VisualBasic
Imports System.Text.RegularExpressions
Imports Oracle.ManagedDataAccess.Client
Imports DevExpress.XtraScheduler
Imports System.IO
Imports Newtonsoft.Json
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraTreeList.Columns
Imports DevExpress.Utils.Extensions
Imports System.Security.Principal
Imports System.Net.Mail
Imports InterSystems.Data
Imports InterSystems.Data.CacheClient
Imports DevExpress.XtraNavBar
Imports System.ComponentModel
Imports DevExpress.Spreadsheet
Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm


#Region "Events"
    ''' <summary>
    ''' The order of steps matters: LoadConnections runs before the first LogError, and every
    ''' LogError call passes goConnections.ReturnConnection(goConnections.SelectedConnection).
    ''' ReadSetupFile runs before any goProgress value is read, and it runs again after a license
    ''' registration or an OPTIONS import so that the new values take effect.
    ''' </summary>
    Private Sub VDMMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' bStartup is never changed, so "Case bStartup" in the license Select Case below is the
        ' same as Case True.
        Dim bStartup As Boolean = True

        Dim strOptionsType As String = ""

        Dim strDBKey As String = ReturnUnmanagedConnectionName()

        LoadConnections()

        Dim svcSQLServer As ServiceProcess.ServiceController
        svcSQLServer = New ServiceProcess.ServiceController(strDBKey)

        Dim vdmSvc As Boolean

        ' The service state is read once, here at the start. The Appointments.xml branch below
        ' uses this stored value to decide whether to refuse to start.
        vdmSvc = goVDM.ServiceRunning()

        ' Any failure while filling moCompInfo is swallowed, so a missing value here does not stop
        ' start-up.
        Try

            moCompInfo.Version = Application.ProductVersion
            moCompInfo.OperatingSystem = Environment.OSVersion.VersionString
            moCompInfo.WorkstationName = Environment.MachineName
            moCompInfo.WorkstationDomain = Environment.UserDomainName

        Catch ex As Exception

        End Try

        Try

            If Not Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)) Then
                Dim dtCreated As DirectoryInfo = Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
            End If

        Catch ex As Exception

            LogError(gErrorLevel, "", "VDM Unable to create user profile folder: " & ex.Message, False, "", "", 7021, goConnections.ReturnConnection(goConnections.SelectedConnection))

        End Try

        Dim currentIdentity As WindowsIdentity = Nothing
        Dim currentPrincipal As WindowsPrincipal = Nothing
        Dim bIsAdminCurrent As Boolean

        ' Only a user in the Administrators role gets the service ribbon page and the ProgramData
        ' and Logs folders. For other users, and for any exception here, nothing is created and
        ' nothing is logged.
        Try

            currentIdentity = WindowsIdentity.GetCurrent()
            currentPrincipal = New WindowsPrincipal(currentIdentity)
            bIsAdminCurrent = currentPrincipal.IsInRole(WindowsBuiltInRole.Administrator)

            If Not bIsAdminCurrent Then

            Else

                RbnPageASService.Visible = True

                'create ProgramData folder for VDM logs
                If Not Directory.Exists(goProgress.ProgramData) Then

                    Dim dtLogsCreated As DirectoryInfo = Directory.CreateDirectory(goProgress.ProgramData)

                End If

                ' goProgress.ProgramData is joined to "\Logs" with its own separator, so
                ' ProgramData must not end in a backslash. AppData, by contrast, is joined
                ' straight to "OPTIONS.VDM" and must end in one.
                If Not Directory.Exists(goProgress.ProgramData & "\Logs") Then
                    Directory.CreateDirectory(goProgress.ProgramData & "\Logs")
                End If

            End If

        Catch ex As Exception

        End Try

        Dim strCommandLine As String


        ' Command() returns the raw argument text. It is split on CR/LF pairs, and any lone
        ' carriage return (Chr(Keys.Enter), which is Chr(13)) left inside a piece is then
        ' stripped.
        strCommandLine = Microsoft.VisualBasic.Command()

        If strCommandLine <> "" Then

            Dim r As Regex = New Regex(ControlChars.NewLine, RegexOptions.Multiline)

            gArgv = r.Split(strCommandLine)

            For i As Integer = 0 To gArgv.Count - 1
                gArgv(i) = gArgv(i).Replace(Chr(Keys.Enter), "")
            Next
        Else
            ReDim gArgv(-1) 'no args, so we don't want proc args to loop.
        End If

        ' A single argument is padded to five elements so that later code can read gArgv(1) to
        ' gArgv(4) without an index error. For example, {"job.vdm"} becomes
        ' {"job.vdm","","","",""}. An empty command line keeps Count = 0 and is not padded.
        If gArgv.Count = 1 Then
            gArgv = New String() {gArgv(0), "", "", "", ""}
        End If

        ReadSetupFile()


        ' Because comparison is case-insensitive, "True" or "true" also chooses the pivot grid as
        ' the report designer's default cross-tab control. Any other value, including an empty
        ' one, chooses XRCrossTab.
        If goProgress.FinishedReportingPivotOrCrossTab = "TRUE" Then
            DevExpress.XtraReports.Configuration.Settings.Default.UserDesignerOptions.DefaultCrossTabControl = DevExpress.XtraReports.UI.DefaultCrossTabControl.XRPivotGrid
        Else
            DevExpress.XtraReports.Configuration.Settings.Default.UserDesignerOptions.DefaultCrossTabControl = DevExpress.XtraReports.UI.DefaultCrossTabControl.XRCrossTab
        End If

        tvFiles.OptionsFilter.FilterMode = DevExpress.XtraTreeList.FilterMode.Extended

        NavBarControlMain.Appearance.ItemHotTracked.FontSizeDelta = mfFontSize
        NavBarControlMain.Appearance.ItemActive.FontSizeDelta = mfFontSize

        ' The top padding is the ceiling of mfHeightRatio and the bottom padding is the ceiling of
        ' mfFontSize. For example, a ratio of 1.25 gives a top padding of 2 pixels.
        lstReportFields.ItemPadding = New System.Windows.Forms.Padding(0, CInt(Math.Ceiling(mfHeightRatio)), 0, CInt(Math.Ceiling(mfFontSize)))

        'add scheduler settings

        ASScheduler.OptionsBehavior.UseAsyncMode = False

        ' With SQL storage, a True result from CheckForDB leads to creating both the database and
        ' its tables. Otherwise, a True result from CheckForTables leads to creating only the
        ' tables, and the appointments are then loaded from SQL.
        If goProgress.SchedulerUseSQL Then
            Try
                SchedulerInfo.LoadConnection(goProgress.SchedulerConnection, False)
                If SchedulerInfo.CheckForDB() Then

                    SchedulerInfo.CreateDB()
                    SchedulerInfo.CreateTables()

                Else

                    If SchedulerInfo.CheckForTables() Then
                        SchedulerInfo.CreateTables()
                    End If

                End If

                ' Any failure in this SQL block is logged, and the scheduler then starts with no
                ' appointments.
                LoadSchedulerDataFromSQL()

            Catch ex As Exception

                LogError(gErrorLevel, "", "VDM Unable to open scheduler database: " & ex.Message, False, "", "", 7021, goConnections.ReturnConnection(goConnections.SelectedConnection))

            End Try
        Else
            ' With XML storage, these custom field mappings are registered before any LoadFromXml
            ' call below. The indexes returned by Add are kept in locals that nothing else in this
            ' method reads.
            SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("ID", "ID"))

            Dim indx As Integer
            indx = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("OwnerID", "CustomOwnerID"))

            Dim indxLabel As Integer
            indxLabel = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("Label", ""))

            SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("Attendees", "CustomAttendees"))

            Dim indxContact As Integer

            indxContact = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("ContactInfo", "ContactInfo2"))

            SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("ReminderInfo", "CustomReminder"))

            Dim indxCheck As Integer

            indxCheck = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("HappyFace", "CustomHappyFace"))


            ' Three cases follow. If the file exists and this is the service process, both streams
            ' open with ReadWrite sharing. If the file exists and the service is running
            ' elsewhere, start-up exits. In every other case the file is opened or created for a
            ' single writer.
            If File.Exists(goProgress.CalendarLocation & "\Appointments.xml") Then

                'If it was XML storage, and process was running, then the process did a shutdown when
                'the schedules were being initialized and when the DB and Tables were being checked for
                'At this time, there is nothing to be done with the schedulerstorage1 object until the
                'main process has initialized them.


                If goVDM.ServiceProcess = True Then

                    ' Both handles share ReadWrite, so the second open does not conflict with the
                    ' first. If either open fails, gbCancel is set and the application exits.
                    Try

                        CalendarFile = New FileStream(goProgress.CalendarLocation & "\Appointments.xml", IO.FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                        Me.SchedulerDataStorage1.Appointments.LoadFromXml(CalendarFile)

                        CalendarFileWrite = New FileStream(goProgress.CalendarLocation & "\Appointments.xml", IO.FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)


                    Catch ex As Exception

                        LogError(gErrorLevel, "", "VDM Unable to open file: " & ex.Message, False, "", "", 7021, goConnections.ReturnConnection(goConnections.SelectedConnection))

                        gbCancel = True
                        Application.Exit()

                    End Try

                Else

                    ' vdmSvc was captured at the top of the handler. When it is True, and this
                    ' process is not the service process, the user is told to close other
                    ' scheduler boards and ExitAll ends the program.
                    If vdmSvc Then
                        'Tell user that they must close the program in order to open.
                        LogError(gErrorLevel, "", "Please exit any of the active scheduler boards in the main program or inside VB.NET in order to start VDM.", False, "", "", 6047, goConnections.ReturnConnection(goConnections.SelectedConnection))

                        Call ExitAll()

                    Else

                        Try

                            ' The read handle allows ReadWrite sharing, which is what lets the
                            ' write handle below open the same file. A failed read is logged but
                            ' start-up continues.
                            CalendarFile = New FileStream(goProgress.CalendarLocation & "\Appointments.xml", IO.FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                            Me.SchedulerDataStorage1.Appointments.LoadFromXml(CalendarFile)


                        Catch ex As Exception

                            LogError(gErrorLevel, "", "VDM Unable to open file: ", False, "", "", 6047, goConnections.ReturnConnection(goConnections.SelectedConnection))

                        End Try


                        Try
                            'If not open by main program, then don't lock.
                            CalendarFileWrite = New FileStream(goProgress.CalendarLocation & "\Appointments.xml", IO.FileMode.Open, FileAccess.Write, FileShare.Read)

                        Catch ex As Exception

                            LogError(gErrorLevel, "", "VDM Unable to open file: ", False, "", "", 6046, goConnections.ReturnConnection(goConnections.SelectedConnection))
                            Call ExitAll()

                        End Try

                    End If

                End If


            Else

                Try
                    ' FileMode.Create makes a new, empty Appointments.xml, and the write stream is
                    ' closed straight away. The file is then reopened for reading and loaded, and
                    ' failures in either step are only logged.
                    CalendarFileWrite = New FileStream(goProgress.CalendarLocation & "\Appointments.xml", IO.FileMode.Create, FileAccess.Write, FileShare.Read)
                    CloseCalendarFileWrite()

                Catch ex As Exception

                    LogError(gErrorLevel, "", "VDM Unable to open file: " & ex.Message, False, "", "", 7021, goConnections.ReturnConnection(goConnections.SelectedConnection))

                End Try

                Try

                    CalendarFile = New FileStream(goProgress.CalendarLocation & "\Appointments.xml", IO.FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Me.SchedulerDataStorage1.Appointments.LoadFromXml(CalendarFile)

                Catch ex As Exception

                    LogError(gErrorLevel, "", "VDM Unable to open file: " & ex.Message, False, "", "", 7021, goConnections.ReturnConnection(goConnections.SelectedConnection))

                End Try


            End If

            ' When the calendar is not writable, every loaded appointment that has no Id gets one,
            ' built from its Subject followed by Date.Now formatted with the "yyyymmdd" pattern.
            If Not CalendarFileCanWrite Then
                Dim indxAppt As Integer
                For indxAppt = 0 To SchedulerDataStorage1.Appointments.Count - 1
                    If SchedulerDataStorage1.Appointments.Item(indxAppt).Id Is Nothing Then
                        CType(SchedulerDataStorage1.Appointments.Item(indxAppt), IIdProvider).SetId(SchedulerDataStorage1.Appointments.Item(indxAppt).Subject & Date.Now.ToString("yyyymmdd"))
                    End If
                Next
            End If

        End If

        ' The scheduler view is moved to the current date.
        ASScheduler.GoToDate(DateTime.Now)

        LogError(gErrorLevel, "", "VDM start", False, "", "", 10004, goConnections.ReturnConnection(goConnections.SelectedConnection))

        UpdateTableToolTips()

        ' In silent mode the form is hidden, but the rest of the start-up still runs.
        If goSilent = True Then
            Me.Visible = False
        End If

        LogError(gErrorLevel, "", "Invoke DataEvents", False, "", "", 10001, goConnections.ReturnConnection(goConnections.SelectedConnection))

        ' MainLoading is set True here, and nothing in this handler sets it back.
        goConnections.MainLoading = True

        LogError(gErrorLevel, "", "VDM start load config files", False, "", "", 10006, goConnections.ReturnConnection(goConnections.SelectedConnection))

        LogError(gErrorLevel, "", "", False, "", "", 10007, goConnections.ReturnConnection(goConnections.SelectedConnection))

        'setup toolstrips for systems
        SetToolStrips()

        ' When the license is valid but Now is not earlier than ExpDate (for example, ExpDate is
        ' today at 00:00 and it is now 09:00), code 40012 is logged and LoadConfig runs. When the
        ' license is bad and AppData has no OPTIONS.VDM, AskForOPTIONS is set, which turns on the
        ' import prompts further down.
        Select Case goProgress.VDMLicense.BadLicense
            Case False
                If Not (Date.Now < goProgress.VDMLicense.ExpDate) Then
                    LogError(gErrorLevel, "", "", False, "", "", 40012, goConnections.ReturnConnection(goConnections.SelectedConnection))
                    LoadConfig()
                End If
            Case bStartup
                If Not System.IO.File.Exists(goProgress.AppData & "OPTIONS.VDM") Then
                    goVDM.AskForOPTIONS = True
                End If
        End Select

        LogError(gErrorLevel, "", "", False, "", "", 10003, goConnections.ReturnConnection(goConnections.SelectedConnection))

        SetupNavBar()

        Me.Refresh()

        SetupRibbon()

        Dim strOptionsValue As String = goProgress.ManageMedOption

        ' Only the three listed values tick a menu item, matched without regard to case. Any other
        ' value leaves all three unticked.
        Select Case strOptionsValue
            Case "SELFPAY"
                SelfpayToolStripMenuItem.Checked = True
            Case "INSURANCE"
                InsuranceToolStripMenuItem.Checked = True
            Case "BOTH"
                BothToolStripMenuItem.Checked = True
        End Select

        ChkEmbeddedCTs.Checked = goProgress.EmbeddedCommandTables

        SetupGrids()

        SetupLayout()

        ' The splitter position scales a base of 500 by the height ratio and rounds up. For
        ' example, a ratio of 1.5 gives 750.
        splitContainerTablesFields.SplitterPosition = CInt(Math.Ceiling(500 * mfHeightRatio))

        ' The promotion badge appears only when DisplayCommunity is on and Promotion holds some
        ' text.
        If goProgress.DisplayCommunity Then
            If goProgress.Promotion <> "" Then
                BadgePromoteCommunity.Properties.Text = goProgress.Promotion
                BadgePromoteCommunity.Visible = True
            End If
        End If

        If goConnections.DeepSeeEngaged = True Then
            Me.BtnSendToPivotTab.Visible = True
            Me.TxtNullValueText.Visible = True
            Me.LblNullValueText.Visible = True
        End If

        ' The product name picks the options type, which is used to build both the license decode
        ' key and the default options path. For example, "VDMSQL" leads to
        ' C:\VDM\DEFVDMSQLOPTIONS.VDM.
        Select Case Application.ProductName

            Case "VDMDICOM"
                strOptionsType = "IMAGEMANAGER"
            Case "VDMSQL"
                strOptionsType = "VDMSQL"
            Case Else
                strOptionsType = "VDM"
        End Select

        'Load license
        Try

            If goProgress.VDMLicense.BadLicense = True Then

                If System.IO.File.Exists(goProgress.ProgramData & "\VDMLicence.txt") Then
                    'We have detected a "VDMLicence.txt" file found in PROGRAMDATA

                    ' Read in the other 'relevant' entries neeed in the key file
                    Dim linesLicense() As String = System.IO.File.ReadAllLines(goProgress.ProgramData & "\VDMLicence.txt")
                    ' Attempt to register VDM with the following details ...
                    goProgress.VDMLicense.Register(linesLicense(0), linesLicense(1), DecodeItem(linesLicense(2), strOptionsType & ".LIC"), linesLicense(3), linesLicense(4), linesLicense(5), linesLicense(6), linesLicense(7), linesLicense(8))

                    ReadSetupFile()

                    ApplyLicense()
                End If
            End If

        Catch ex As Exception

        End Try

        ' Look for 'OPTIONS' file ... 
        If Not System.IO.File.Exists(goProgress.AppData & "OPTIONS.VDM") Then

            ' The prompts appear only when AppData has no OPTIONS.VDM and AskForOPTIONS is set.
            ' File.Copy here does not overwrite, which is why the missing-file check comes first.
            If goVDM.AskForOPTIONS Then

                If System.IO.File.Exists("C:\VDM\DEF" & strOptionsType & "OPTIONS.VDM") Then

                    ' Answering yes copies the default file into AppData, reloads the setup and
                    ' config, and rebinds the property grid. Setting SelectedObject to Nothing
                    ' first forces the grid to rebuild from goProgress.
                    Dim ymb As VDMYesNoMessageBox = New VDMYesNoMessageBox
                    ymb.LabelControl1.Text = gsMessagePrefix & "We have detected an '" & strOptionsType & "_OPTIONS.VDM' file, present on your computer.  The " _
                                           & "contents of this file may contain usefull configuration information that can be used to 'pre-populate' " _
                                           & "the OPTIONS screens of this version.  Whenever this file is present, " _
                                           & "you will also be asked if you want to import its contents into OPTIONS." & vbCrLf & vbCrLf _
                                           & "Do you want to import the contents of this file into the OPTIONS screen?"
                    ymb.YesNoType = "RfmOptions"
                    ymb.ShowDialog()


                    If ymb.Response = "YES" Then

                        System.IO.File.Copy("C:\VDM\DEF" & strOptionsType & "OPTIONS.VDM", goProgress.AppData & "OPTIONS.VDM")

                        ReadSetupFile()
                        LoadConfig()

                        EnableContents()
                        Me.PropertyGridSettings.SelectedObject = Nothing
                        Me.PropertyGridSettings.SelectedObject = goProgress
                        Call Me.PropertyGridSettings.Refresh()


                        ' With a valid license, the View item is selected and a click on Load All
                        ' Connections is simulated. With a bad license, the registration form is
                        ' shown on top and this form is sent back.
                        If goProgress.VDMLicense.BadLicense = False Then
                            Me.NavBarMain.SelectedItem = NavBarItemView
                            Call Me.BtnLoadAllConnections.PerformClick()
                        Else
                            My.Forms.RegisterVDM.Show()
                            My.Forms.RegisterVDM.TopMost = True
                            Me.SendToBack()
                        End If

                    Else

                        ' After the default file is declined, a second prompt offers to pick any
                        ' options file. Every path that ends without a successful copy and a valid
                        ' license shows the registration form.
                        Dim ymb_Options As VDMYesNoMessageBox = New VDMYesNoMessageBox
                        ymb_Options.LabelControl1.Text = "Since you do not wish to import the OPTIONS.VDM file, " _
                                               & "would you like to create a new OPTIONS file ?"
                        ymb_Options.YesNoType = "RfmOptions"
                        ymb_Options.ShowDialog()

                        If ymb_Options.Response = "YES" Then

                            Dim dlg As OpenFileDialog = New OpenFileDialog


                            dlg.FileName = ""
                            dlg.InitialDirectory = ""
                            Dim result As DialogResult = dlg.ShowDialog()
                            ' Cancelling the dialog, or ending with an empty file name, goes
                            ' straight to the registration form without copying anything.
                            If Not dlg.FileName = "" AndAlso Not result = Windows.Forms.DialogResult.Cancel Then
                                Try
                                    System.IO.File.Copy(dlg.FileName, goProgress.AppData & "OPTIONS.VDM")

                                    ReadSetupFile()
                                    LoadConfig()

                                    EnableContents()
                                    Me.PropertyGridSettings.SelectedObject = Nothing
                                    Me.PropertyGridSettings.SelectedObject = goProgress
                                    Call Me.PropertyGridSettings.Refresh()


                                    If goProgress.VDMLicense.BadLicense = False Then
                                        Me.NavBarMain.SelectedItem = NavBarItemView
                                        Call Me.BtnLoadAllConnections.PerformClick()
                                    Else
                                        My.Forms.RegisterVDM.Show()
                                        My.Forms.RegisterVDM.TopMost = True
                                        Me.SendToBack()
                                    End If
                                Catch ex As Exception

                                    LogError(gErrorLevel, "", "VDM Unable to open file: " & ex.Message, False, "", "", 7021, goConnections.ReturnConnection(goConnections.SelectedConnection))
                                    My.Forms.RegisterVDM.Show()
                                    My.Forms.RegisterVDM.TopMost = True
                                    Me.SendToBack()

                                End Try

                            Else
                                My.Forms.RegisterVDM.Show()
                                My.Forms.RegisterVDM.TopMost = True
                                Me.SendToBack()
                            End If

                        Else

                            My.Forms.RegisterVDM.Show()
                            My.Forms.RegisterVDM.TopMost = True
                            Me.SendToBack()

                        End If

                    End If

                Else

                    ' This branch is reached when no default options file exists. It asks the same
                    ' second question and follows the same steps as the branch above.
                    Dim ymb_Options As VDMYesNoMessageBox = New VDMYesNoMessageBox
                    ymb_Options.LabelControl1.Text = "Since you do not wish to import the OPTIONS.VDM file, " _
                                           & "would you like to create a new OPTIONS file ?"
                    ymb_Options.YesNoType = "RfmOptions"
                    ymb_Options.ShowDialog()

                    If ymb_Options.Response = "YES" Then
                        Dim dlg As OpenFileDialog = New OpenFileDialog

                        dlg.FileName = ""
                        dlg.InitialDirectory = ""
                        Dim result As DialogResult = dlg.ShowDialog()
                        If Not dlg.FileName = "" AndAlso Not result = Windows.Forms.DialogResult.Cancel Then
                            Try
                                System.IO.File.Copy(dlg.FileName, goProgress.AppData & "OPTIONS.VDM")

                                ReadSetupFile()
                                LoadConfig()

                                EnableContents()
                                Me.PropertyGridSettings.SelectedObject = Nothing
                                Me.PropertyGridSettings.SelectedObject = goProgress
                                Call Me.PropertyGridSettings.Refresh()


                                If goProgress.VDMLicense.BadLicense = False Then
                                    Me.NavBarMain.SelectedItem = NavBarItemView
                                    Call Me.BtnLoadAllConnections.PerformClick()
                                Else
                                    My.Forms.RegisterVDM.Show()
                                    My.Forms.RegisterVDM.TopMost = True
                                    Me.SendToBack()
                                End If
                            Catch ex As Exception

                                LogError(gErrorLevel, "", "VDM Unable to open file: " & ex.Message, False, "", "", 7021, goConnections.ReturnConnection(goConnections.SelectedConnection))
                                My.Forms.RegisterVDM.Show()
                                My.Forms.RegisterVDM.TopMost = True
                                Me.SendToBack()

                            End Try

                        Else
                            My.Forms.RegisterVDM.Show()
                            My.Forms.RegisterVDM.TopMost = True
                            Me.SendToBack()
                        End If

                    Else

                        My.Forms.RegisterVDM.Show()
                        My.Forms.RegisterVDM.TopMost = True
                        Me.SendToBack()

                    End If
                End If

            End If

        End If


        ' Because comparison is case-insensitive, any casing of this CompanyID makes the Save
        ' Template button visible.
        If goProgress.CompanyID = "PEDIATRICS" Then
            BtnSaveTemplate.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
        End If

        ' Only a numeric CompanyID goes through CInt; other text is skipped.
        If goProgress.CompanyID <> "" AndAlso IsNumeric(goProgress.CompanyID) Then
            ' CInt rounds a fractional numeric text such as "12.5" to an even whole number, so the
            ' stored CompanyID would be 12.
            moCompInfo.CompanyID = CInt(goProgress.CompanyID)
        End If

        ' The log view is filled for a two-day window, from 24 hours before now to 24 hours after,
        ' before the settings are loaded.
        DTPLogStartDate.EditValue = System.DateTime.Now.AddDays(-1)
        DTPLogEndDate.EditValue = System.DateTime.Now.AddDays(1)
        LoadLogs()
        LoadSettings()


        ' Spell checking is turned off on the SQL and filter text boxes.
        Me.txtSQLAdvancedDetails.SpellChecker = Nothing
        Me.txtFilterStatement.SpellChecker = Nothing
        Me.txtDataSetFilter.SpellChecker = Nothing

        ChkDataWarehouseAppendDetails.Checked = False
        ChkDatawarehouseAppendSummary.Checked = False
        ChkDataWarehouseDetails.Checked = False
        ChkDatawarehouseSummary.Checked = False
        EditItemDataWarehouseDetailsConnection.EditValue = ""
        EditItemDatawarehouseDetailsTable.EditValue = ""
        EditItemDatawarehouseSummaryConnection.EditValue = ""
        EditItemDatawarehouseSummaryTable.EditValue = ""

        ' The data-warehouse checkboxes and edit values are reset, and both connection combos are
        ' cleared before colConnections is added. Clearing first means running this code again
        ' does not list any connection twice.
        CmbDatawarehouseDetailsConnection.Items.Clear()
        CmbDatawarehouseSummaryConnection.Items.Clear()

        Me.CmbDatawarehouseDetailsConnection.Items.AddRange(colConnections)
        Me.CmbDatawarehouseSummaryConnection.Items.AddRange(colConnections)


    End Sub


#End Region

End Class
End Namespace
