' Runs the main form's startup sequence from top to bottom, with each stage reading state left by
' the ones before it. It records usage details, makes sure the data folders exist, and splits the
' command line into CommandLineArgs. It then loads options and libraries and opens scheduler
' storage, either from a SQL database or from an XML calendar file whose read and write streams
' depend on whether a service holds the schedule. Next it runs command-line and licence handling,
' prepares the UI, and may prompt for an OPTIONS file. Option Compare Text makes every string
' comparison here case-insensitive, including the Select Case tests and the "Yes" dialog checks.
Option Compare Text

Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports DevExpress.AIIntegration
Imports DevExpress.Utils
Imports DevExpress.Utils.Drawing
Imports DevExpress.Utils.Extensions
Imports DevExpress.Utils.Frames
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraScheduler.Utils
Imports DevExpress.XtraTreeList
Imports System.IO
Imports System.Security.Principal
Imports System.ServiceProcess
Imports Microsoft.Identity.Client
Imports System.Configuration
Imports DevExpress.XtraCharts
Imports System.Runtime.InteropServices

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Declared WithEvents so Handles clauses elsewhere can attach to it; startup makes it visible
    ''' only when AppConnections.DeepSeeEngaged is True.
    ''' </summary>
    Friend WithEvents BtnSendToPivotTab As DevExpress.XtraEditors.SimpleButton

    ''' <summary>
    ''' Order matters: CommandLineArgs is parsed before ProcessCommandLines, options load before
    ''' VDMSettings scheduler fields are read, and AppConnections.MainLoading is True from the first
    ''' initialisation logs until the method's last line.
    ''' </summary>
    Private Sub MainFormLoading()
        Dim FirstTime = True
        Dim ServiceName As String
        Dim TitleMessage As String = ""
        ServiceName = ReturnServiceName()
        SetProcessID()
        Dim ServiceController As New System.ServiceProcess.ServiceController(ServiceName)
        ' Captured once at startup; used further down, when this process is not the service
        ' itself, to decide whether calendar editing must be disabled.
        Dim ServiceProcess = RunInfo.ServiceRunning
        ' A failure filling Usage is ignored so startup carries on.
        Try
            Usage.Version = AppVersion.ToString
            Usage.OperatingSystem = System.Environment.OSVersion.VersionString
        Catch ex As Exception
        End Try
        ' If the folder can't be created, the failure is logged with code 7021 and loading
        ' continues.
        Try 'Writing to app data.  
            If Not Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)) Then
                System.IO.Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
            End If
        Catch ex As Exception
            WriteLog(ProcessID, "", "Could not create app data" & ex.Message,,, "Error", 7021, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try
        Dim Identity As WindowsIdentity
        Dim Principal As WindowsPrincipal
        Dim Status As Boolean
        ' Only a caller in the Administrators role gets the service ribbon page and the
        ' ProgramData and Service folders; any exception skips the rest of the block silently.
        Try
            Identity = WindowsIdentity.GetCurrent
            Principal = New Security.Principal.WindowsPrincipal(Identity)
            Status = Principal.IsInRole(WindowsBuiltInRole.Administrator)
            If Status = True Then
                RbnPageASService.Visible = True
                If Not Directory.Exists(VDMSettings.ProgramData) Then
                    Directory.CreateDirectory(VDMSettings.ProgramData)
                End If
                If Not Directory.Exists(VDMSettings.ProgramData & "\Service") Then
                    Directory.CreateDirectory(VDMSettings.ProgramData & "\Service")
                End If
            End If
        Catch ex As Exception
        End Try
        ' Command() returns everything after the executable name as one string, so it has to be
        ' split here.
        Dim DelimitString As String = Command()
        If DelimitString <> "" Then
            ' Splits on a space only when an even number of quotes follows it, so spaces inside
            ' quotes survive: run "My Report" x gives run, "My Report", x, and the loop then
            ' strips the quotes to leave My Report.
            Dim t As Regex = New Regex("[ ](?=(?:[^""]*""[^""]*"")*[^""]*$)", RegexOptions.Multiline)
            CommandLineArgs = t.Split(DelimitString)
            Dim i As Integer
            For i = 0 To CommandLineArgs.Count - 1 'Loop to remove quotes from command line
                CommandLineArgs(i) = CommandLineArgs(i).Replace("""", "")
            Next
        Else
            ' An empty array gives Count = 0, which the single-argument padding and the
            ' bad-licence check below rely on.
            ReDim CommandLineArgs(-1)
        End If
        ' A lone argument is padded to five slots, so "a" becomes a, "", "", "", "", and later
        ' code can index positions 1 to 4 without a range error.
        If CommandLineArgs.Count = 1 Then
            Dim tempCommandLineArgs As String
            tempCommandLineArgs = CommandLineArgs(0)
            ReDim CommandLineArgs(4)
            CommandLineArgs(0) = tempCommandLineArgs
            CommandLineArgs(1) = ""
            CommandLineArgs(2) = ""
            CommandLineArgs(3) = ""
            CommandLineArgs(4) = ""
        End If
        ' Options must load before VDMSettings is read below; the same three calls are repeated
        ' whenever registration or a new OPTIONS file changes the settings.
        GetVDMOptions()
        RefreshParameterLibraryFromStorage() 'This is call to move XML parameters to working library initially
        RefreshVariableFilterLibraryFromStorage()
        ' Because of Option Compare Text, "pivot" also selects the pivot grid; any other value
        ' selects the cross-tab control.
        If VDMSettings.FinishedReportingPivotOrCrossTab = "Pivot" Then
            DevExpress.XtraReports.Configuration.Settings.Default.UserDesignerOptions.DefaultCrossTabControl =
                DevExpress.XtraReports.UI.DefaultCrossTabControl.PivotGridControl
        Else
            DevExpress.XtraReports.Configuration.Settings.Default.UserDesignerOptions.DefaultCrossTabControl =
                DevExpress.XtraReports.UI.DefaultCrossTabControl.CrossTabControl
        End If
        tvFiles.OptionsFilter.FilterMode = DevExpress.XtraTreeList.FilterMode.ContainsOrdinal
        ' Font deltas and item padding are scaled by the form's heightscale and widthscale
        ' factors; Math.Round converts the padding to whole pixels.
        NavBarControlMain.Appearance.ItemHotTracked.FontSizeDelta = GetFontSizeDelta(heightscale)
        NavBarControlMain.Appearance.ItemActive.FontSizeDelta = GetFontSizeDelta(heightscale)
        lstReportFields.ItemPadding = New System.Windows.Forms.Padding(0, Math.Round(widthscale), 0, Math.Round(heightscale))
        ASScheduler.OptionsBehavior.UseAsyncMode = False
        ' SQL mode skips the file-based calendar entirely, including the custom field mappings and
        ' the Id assignment loop.
        If VDMSettings.SchedulerUseSQL Then
            Try
                SchedulerInfo.LoadConnection(VDMSettings.SchedulerConnection, False)
                ' A True result from CheckForDB creates both the database and the tables.
                ' Otherwise a True from CheckForTables creates only the tables. Any failure is
                ' logged and the scheduler stays unloaded.
                If SchedulerInfo.CheckForDB Then
                    SchedulerInfo.CreateDB()
                    SchedulerInfo.CreateTables()
                ElseIf SchedulerInfo.CheckForTables Then
                    SchedulerInfo.CreateTables()
                End If
                UpdateSchedulerSQL()
            Catch ex As Exception
                WriteLog(ProcessID, "", "Unable to open scheduler database: " & ex.Message,,, "Error", 7021, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
            End Try
        Else
            ' Seven custom appointment fields are mapped to storage data fields before any
            ' LoadFromXml call below.
            SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("Jobs", "DataFieldOne"))
            SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("Failed", "DataFieldTwo"))
            SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("LastRun", "DataFieldThree"))
            SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("FailedExecutions", "DataFieldFour"))
            SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("RunningFromService", "DataFieldFive"))
            SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("CompletedTimes", "DataFieldSix"))
            SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("CompletedStartTimes", "DataFieldSeven"))
            ' Three cases follow. A service process opens both streams read/write. A desktop
            ' process disables editing when the service is running. Otherwise it reads the file
            ' and tries to take the write handle.
            If System.IO.File.Exists(VDMSettings.CalendarLocation & "CALENDAR") OrElse RunInfo.ServiceProcess Then
                If RunInfo.ServiceProcess Then
                    Try
                        SchedulerFile = New FileStream(VDMSettings.CalendarLocation & "CALENDAR", FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                        SchedulerDataStorage1.Appointments.LoadFromXml(SchedulerFile)
                        SchedulerWriteFile = New FileStream(VDMSettings.CalendarLocation & "CALENDAR", FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                    Catch ex As Exception
                        WriteLog(ProcessID, "", "Scheduler locked, could not read schedule: " & ex.Message,,, "Error", 7021, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                        ' CloseVDM is set before Application.Exit, and Exit Sub stops the
                        ' remaining startup, because a service cannot work without its schedule.
                        CloseVDM = True
                        Application.Exit()
                        Exit Sub
                    End Try
                Else
                    If ServiceProcess = True Then
                        WriteLog(ProcessID, "", "Scheduler service is currently running.  Editing calendar is disabled.",,, "Warning", 6047, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                        DisableScheduleEdit()
                    Else
                        Try
                            ' The read stream shares ReadWrite, so it still opens while another
                            ' process holds the write handle.
                            SchedulerFile = New FileStream(VDMSettings.CalendarLocation & "CALENDAR", FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                            SchedulerDataStorage1.Appointments.LoadFromXml(SchedulerFile)
                        Catch ex As Exception
                            WriteLog(ProcessID, "", "Error loading calendar",,, "Error", 6047, AppConnections.ReturnConnection(AppConnections.SelectedConnection))

                        End Try
                        Try
                            ' FileShare.Read on the write stream lets only one process hold write
                            ' access; a second instance fails here and falls back to read-only.
                            SchedulerWriteFile = New FileStream(VDMSettings.CalendarLocation & "CALENDAR", FileMode.Open, FileAccess.Write, FileShare.Read)
                        Catch ex As Exception
                            WriteLog(ProcessID, "", "Scheduler in use by another process.  Read Only set",,, "Info", 6046, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                            DisableScheduleEdit()
                        End Try
                    End If
                End If
            Else
                ' With no calendar file, FileMode.Create makes one and ExportCalendar writes the
                ' current storage into it. The file is then reopened and loaded. Errors in either
                ' step are logged.
                Try
                    ' FileMode.Create makes the missing file, and ExportCalendar fills it from the
                    ' current storage so the reopen below has something to load.
                    SchedulerWriteFile = New FileStream(VDMSettings.CalendarLocation & "CALENDAR", FileMode.Create, FileAccess.Write, FileShare.Read)
                    ExportCalendar()
                Catch ex As Exception
                    WriteLog(ProcessID, "", "Unable to create calendar: " & ex.Message,,, "Error", 7021, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                End Try
                Try
                    SchedulerFile = New FileStream(VDMSettings.CalendarLocation & "CALENDAR", FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    SchedulerDataStorage1.Appointments.LoadFromXml(SchedulerFile)
                Catch ex As Exception
                    WriteLog(ProcessID, "", "Error loading calendar: " & ex.Message,,, "Error", 7021, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                End Try
            End If
            ' Appointments without an Id get one built from the subject plus the current time
            ' text, so "Nightly" becomes "Nightly" followed by the timestamp digits.
            If SchedulerInUse = False Then
                Dim i As Integer
                For i = 0 To SchedulerDataStorage1.Appointments.Count - 1
                    If SchedulerDataStorage1.Appointments(i).Id Is Nothing Then
                        SchedulerDataStorage1.Appointments(i).SetId(SchedulerDataStorage1.Appointments(i).Subject & Date.Now.ToString("yyyyMMddhhssmmSSS"))

                    End If
                Next
            End If
        End If
        ' Moves the scheduler view to today once storage is filled.
        ASScheduler.GoToDate(Date.Now)
        WriteLog(ProcessID, "", "Reading Command Lines",,, "Info", 10004, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        ' Command lines are processed after the scheduler loads; in API mode the form is hidden.
        ProcessCommandLines()
        If RunningAPI = True Then
            Visible = False
        End If
        WriteLog(ProcessID, "", "Form loading",,, "Info", 10001, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        ' Reset to False at the end of this method.
        AppConnections.MainLoading = True
        WriteLog(ProcessID, "", "Retrieving Process ID",,, "Info", 10006, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        WriteLog(ProcessID, "", "Initializing",,, "Info", 10007, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        LaunchInitialize()
        ' FirstTime never changes, so the inner test holds whenever the outer one does. A bad
        ' licence with no AppData OPTIONS file flags the prompt further down; a good licence past
        ' ExpDate triggers CheckRegistration.
        If VDMSettings.VDMLicense.BadLicense = True Then
            If VDMSettings.VDMLicense.BadLicense = FirstTime Then
                If Not File.Exists(VDMSettings.AppData & "\OPTIONS") Then
                    RunInfo.AskForOPTIONS = True
                End If
            End If
        Else
            If DateTime.Now >= VDMSettings.VDMLicense.ExpDate Then
                WriteLog(ProcessID, "", "Check Registration",,, "Info", 40012, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                CheckRegistration()
            End If
        End If
        WriteLog(ProcessID, "", "Preparing Form",,, "Info", 10003, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        PrepForm()
        Refresh()
        ResetFormFormulas()
        ' Any other value leaves all three menu items unchecked.
        Select Case VDMSettings.ManageMedOption
            Case Is = "Selfpay"
                SelfpayToolStripMenuItem.Checked = True
            Case Is = "Insurance"
                InsuranceToolStripMenuItem.Checked = True
            Case Is = "Both"
                BothToolStripMenuItem.Checked = True
        End Select
        ChkEmbeddedCTs.Checked = VDMSettings.EmbeddedCommandTables
        ' With a bad licence the arguments are dropped so CommandCheck runs nothing, and API mode
        ' is cancelled so the form becomes visible again.
        If VDMSettings.VDMLicense.BadLicense AndAlso CommandLineArgs.Count > 0 Then
            WriteLog(ProcessID, "", "Bad License file. Command line not run: " & String.Join(" ", CommandLineArgs), False, "", "Warning", 10017, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
            ReDim CommandLineArgs(-1)
            If RunningAPI Then RunningAPI = False : Visible = True
        End If
        CommandCheck()
        ' CommandCheck can close the form; stopping here avoids touching disposed controls.
        If IsDisposed Then Exit Sub
        DisableContents()
        ' The splitter base of 500 is scaled by widthscale, so a factor of 1.5 gives 750.
        splitContainerTablesFields.SplitterPosition = Math.Round(500 * widthscale)
        If VDMSettings.DisplayCommunity = True Then
            If VDMSettings.Promotion <> "" Then
                BadgePromoteCommunity.Properties.Text = VDMSettings.Promotion
                BadgePromoteCommunity.Visible = True
            End If
        End If
        If AppConnections.DeepSeeEngaged = True Then
            BtnSendToPivotTab.Visible = True
            TxtNullValueText.Visible = True
            LblNullValueText.Visible = True
        End If
        ' TitleMessage is used below both as part of the decode key and as the folder name
        ' searched for an OPTIONS file; unknown product names get the default title.
        Select Case Application.ProductName
            Case Is = "Ontario Reports™"
                TitleMessage = "Ontario Reports"
            Case Is = "Analytics"
                TitleMessage = "Analytics"
            Case Else
                TitleMessage = "NorvaVel VDM"
        End Select
        Try
            ' Registration.txt must hold at least nine lines, with line three decoded using a key
            ' built from TitleMessage. A shorter file throws, the empty Catch swallows it, and the
            ' licence state stays as it was.
            If VDMSettings.VDMLicense.BadLicense = True Then
                If File.Exists(VDMSettings.ProgramData & "\Registration.txt") Then
                    Dim RegInfo As String()
                    RegInfo = File.ReadAllLines(VDMSettings.ProgramData & "\Registration.txt")
                    VDMSettings.VDMLicense.Register(RegInfo(0), RegInfo(1), DecodeItem(RegInfo(2), TitleMessage & "<REGISTRATION_KEY_SUFFIX>"), RegInfo(3), RegInfo(4), RegInfo(5), RegInfo(6), RegInfo(7), RegInfo(8))
                    GetVDMOptions()
                    RefreshParameterLibraryFromStorage()
                    RefreshVariableFilterLibraryFromStorage()
                    EnableLicButtons()
                End If
            End If
        Catch ex As Exception
        End Try
        ' Prompts only when no OPTIONS file exists in AppData and AskForOPTIONS was set above. A
        ' successful copy reloads options and checks registration; every decline, cancel or copy
        ' failure ends at ShowRegisterVDMForm.
        If Not File.Exists(VDMSettings.AppData & "\OPTIONS") AndAlso RunInfo.AskForOPTIONS = True Then
            If File.Exists("C:\Program Files (x86)\" & TitleMessage & "\OPTIONS") Then
                Dim Response As New VDMYesNoMessageBox
                ' Text and TitleMessage are joined without a space, so the message reads exactly
                ' as concatenated.
                Response.LabelControl1.Text = ApplicationName & "has detected an OPTIONS file(C:\Program Files (x86)\" & TitleMessage & "\OPTIONS). Would you like to use this OPTIONS file?"
                Response.YesNoType = "Options"
                Response.ShowDialog(Me)
                If Response.Response = "Yes" Then
                    File.Copy("C:\Program Files (x86)\" & TitleMessage & "\OPTIONS", VDMSettings.AppData & "\OPTIONS")
                    GetVDMOptions()
                    RefreshParameterLibraryFromStorage()
                    RefreshVariableFilterLibraryFromStorage()
                    CheckRegistration()
                    EnableContents()
                    ' Clearing SelectedObject first makes the grid rebuild from the reloaded
                    ' VDMSettings instead of keeping its old rows.
                    PropertyGridSettings.SelectedObject = Nothing
                    PropertyGridSettings.SelectedObject = VDMSettings
                    PropertyGridSettings.Refresh()
                    ' With a valid licence the view page is selected and all connections load;
                    ' otherwise the registration form opens.
                    If VDMSettings.VDMLicense.BadLicense = False Then
                        NavBarMain.SelectedItem = NavBarItemView
                        BtnLoadAllConnections.PerformClick()
                    Else
                        ShowRegisterVDMForm()
                    End If
                Else
                    Dim Response2 As New VDMYesNoMessageBox
                    Response2.LabelControl1.Text = "Would you like to import an OPTIONS file?"
                    Response2.YesNoType = "Options"
                    Response2.ShowDialog(Me)
                    If Response2.Response = "Yes" Then
                        ' This local named File hides System.IO.File, which is why the copy below
                        ' uses the full namespace.
                        Dim File As New OpenFileDialog()
                        Dim ImportResult As Windows.Forms.DialogResult
                        File.FileName = ""
                        File.InitialDirectory = ""
                        ImportResult = File.ShowDialog(Me)
                        ' An empty file name or a Cancel result is treated as a decline and opens
                        ' the registration form.
                        If File.FileName <> "" AndAlso ImportResult <> Windows.Forms.DialogResult.Cancel Then
                            Try
                                System.IO.File.Copy(File.FileName, VDMSettings.AppData & "\OPTIONS")
                                GetVDMOptions()
                                RefreshParameterLibraryFromStorage()
                                RefreshVariableFilterLibraryFromStorage()
                                CheckRegistration()
                                EnableContents()
                                PropertyGridSettings.SelectedObject = Nothing
                                PropertyGridSettings.SelectedObject = VDMSettings
                                PropertyGridSettings.Refresh()
                                If VDMSettings.VDMLicense.BadLicense = False Then
                                    NavBarMain.SelectedItem = NavBarItemView
                                    BtnLoadAllConnections.PerformClick()
                                Else
                                    ShowRegisterVDMForm()
                                End If
                            Catch ex As Exception
                                WriteLog(ProcessID, "", "Unable to import OPTIONS file: " & ex.Message,,, "Error", 7021, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                                ShowRegisterVDMForm()
                            End Try
                        Else
                            ShowRegisterVDMForm()
                        End If
                    Else
                        ShowRegisterVDMForm()
                    End If
                End If
            Else
                ' No file was found in the program folder, so the only offer is to import one
                ' through a file dialog.
                Dim Response As New VDMYesNoMessageBox
                Response.LabelControl1.Text = "Would you like to import an OPTIONS file?"
                Response.YesNoType = "Options"
                Response.ShowDialog(Me)
                If Response.Response = "Yes" Then
                    Dim File As New OpenFileDialog()
                    Dim ImportResult As Windows.Forms.DialogResult
                    File.FileName = ""
                    File.InitialDirectory = ""
                    ImportResult = File.ShowDialog(Me)
                    If File.FileName <> "" AndAlso ImportResult <> Windows.Forms.DialogResult.Cancel Then
                        Try
                            ' The destination was checked as missing above, so File.Copy does not
                            ' hit an existing target on this path.
                            System.IO.File.Copy(File.FileName, VDMSettings.AppData & "\OPTIONS")
                            GetVDMOptions()
                            RefreshParameterLibraryFromStorage()
                            RefreshVariableFilterLibraryFromStorage()
                            CheckRegistration()
                            EnableContents()
                            PropertyGridSettings.SelectedObject = Nothing
                            PropertyGridSettings.SelectedObject = VDMSettings
                            PropertyGridSettings.Refresh()
                            If VDMSettings.VDMLicense.BadLicense = False Then
                                NavBarMain.SelectedItem = NavBarItemView
                                BtnLoadAllConnections.PerformClick()
                            Else
                                ShowRegisterVDMForm()
                            End If
                        Catch ex As Exception
                            WriteLog(ProcessID, "", "Unable to import OPTIONS file: " & ex.Message,,, "Error", 7021, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                            ShowRegisterVDMForm()
                        End Try
                    Else
                        ShowRegisterVDMForm()
                    End If
                Else
                    ShowRegisterVDMForm()
                End If
            End If
        End If
        ' The template button is shown only for this one company ID.
        If VDMSettings.CompanyID = "7777" Then
            BtnSaveTemplate.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
        End If
        ' The log filter starts as a two-day window from yesterday to tomorrow around the current
        ' time.
        DTPLogStartDate.EditValue = Date.Now.AddDays(-1)
        DTPLogEndDate.EditValue = Date.Now.AddDays(1)
        SetParameterSplitter()
        SetASJobSplitter()
        ' Spell checking is detached from the SQL and filter text editors.
        txtSQLAdvancedDetails.SpellChecker = Nothing
        txtFilterStatement.SpellChecker = Nothing
        txtDataSetFilter.SpellChecker = Nothing

        ' Data warehouse choices always start unchecked and empty at startup, whatever the options
        ' hold.
        ChkDataWarehouseAppendDetails.Checked = False
        ChkDatawarehouseAppendSummary.Checked = False
        ChkDataWarehouseDetails.Checked = False
        ChkDatawarehouseSummary.Checked = False
        EditItemDataWarehouseDetailsConnection.EditValue = ""
        EditItemDatawarehouseDetailsTable.EditValue = ""
        EditItemDatawarehouseSummaryConnection.EditValue = ""
        EditItemDatawarehouseSummaryTable.EditValue = ""

        ' The combos are cleared before AddRange, so repeated calls don't add duplicate connection
        ' entries.
        CmbDatawarehouseDetailsConnection.Items.Clear()
        CmbDatawarehouseSummaryConnection.Items.Clear()
        CmbDatawarehouseDetailsConnection.Items.AddRange(AvailableSQLConnections)
        CmbDatawarehouseSummaryConnection.Items.AddRange(AvailableSQLConnections)
        ' A failure registering the default chat client is ignored, and startup goes on without
        ' it.
        Try
            BridgitModelResolver.RegisterDefaultChatClient()
        Catch ex As Exception

        End Try
        ' Sharing starts once the options and profiles are loaded, when the saved MCP settings ask for it.
        VdmMcpDesktopSharing.StartSavedAsync(mcpServer, mcpSettingsDirectory).ContinueWith(Sub(t) mcpStartupMessage = If(t.IsFaulted, "MCP did not start with VDM. " & t.Exception.GetBaseException().Message, ""))

        ' The saved sharing startup is not awaited, so this flag can clear before it finishes. Its
        ' continuation leaves mcpStartupMessage empty on success or sets it to the base exception
        ' text on failure.
        AppConnections.MainLoading = False
    End Sub
End Class
