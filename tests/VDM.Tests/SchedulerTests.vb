' The scheduler, command-line runs and timers through the program's own classes, and the licence gate
' of a command-line start through the program's own start.
Public Class SchedulerTests
    Implements IDisposable

    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "vdm-sched-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly savedArgs As String() = GlobalVars.CommandLineArgs
    Private ReadOnly savedRunInfo As CurrentInfo = GlobalVars.RunInfo

    Public Sub New()
        Directory.CreateDirectory(dir)
        GlobalVars.RunInfo = New CurrentInfo()
        ' The file calendar as the page's load leaves it: CALENDAR in the calendar folder, held for writing.
        GlobalVars.VDMSettings.CalendarLocation = dir & Path.DirectorySeparatorChar
        SchedulerVariables.SchedulerWriteFile = New FileStream(Path.Combine(dir, "CALENDAR"), FileMode.Create)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        GlobalVars.CommandLineArgs = savedArgs
        GlobalVars.RunInfo = savedRunInfo
        SchedulerVariables.SchedulerWriteFile?.Close()
        Directory.Delete(dir, True)
    End Sub

    Private Shared Sub CallPrivate(form As VDMMain, name As String)
        Dim method = GetType(VDMMain).GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        method.Invoke(form, method.GetParameters().Select(Function(p) p.DefaultValue).ToArray())
    End Sub

    ' A job as the execution screens build it: a view and an execution added by Add Execution.
    Private Function SaveJob(name As String) As String
        Dim file = Path.Combine(dir, name & ".vdmj")
        Dim job As New SchedulerJob With {.Name = file}
        Dim view As New SchedulerView With {.View = Path.Combine(dir, "Orders.vdm"), .Enabled = True}
        view.Executions.Add(New SchedulerExecution With {.JobName = "Execution1", .View = view.View, .SeparateSession = True, .ConnectionProfileName = "Database Files"})
        job.Views.Add(view)
        job.Save()
        Return file
    End Function

    <Fact>
    Public Sub AJobWithANewExecutionIsSavedAndReadBack()
        Dim back As New SchedulerJob
        back.Open(SaveJob("Nightly"))

        Dim execution = back.Views.Single().Executions.Single()
        Assert.Equal("Execution1", execution.JobName)
        Assert.Equal("", execution.MailBody)
        ' The lists and the grids a job is made in stand on the pane the Scheduler Job page shows. Opened from its ribbon tab
        ' in a 1600x1000 window (its native windows made from the window down), the four lie on the window, inside the
        ' pane, wide and tall enough to use, and none overlaps another.
        Dim form As New VDMMain() With {.Bounds = New Drawing.Rectangle(0, 0, 1600, 1000)}
        Dim controls As Control() = {form.LstSchedulerViews, form.LstExecutions, form.PropertyGridAll, form.PropertyGridASJob}
        Array.ForEach(controls, AddressOf ViewRunTests.MakeWindows)
        form.RibbonControl.SelectedPage = form.RbnPageSchedulerJob
        Assert.True(controls.All(Function(c) form.NavFrameAS.SelectedPage.Contains(c)))
        Dim onScreen = Function(c As Control) ViewRunTests.OnScreen(c)
        For Each c In controls
            Assert.True(onScreen(form).Contains(onScreen(form.NavPaneParameters)) AndAlso onScreen(form.NavPaneParameters).Contains(onScreen(c)) AndAlso c.Width >= 40 AndAlso c.Height >= 40, c.Name & " at " & onScreen(c).ToString() & " on the pane at " & onScreen(form.NavPaneParameters).ToString())
        Next
        Assert.False(controls.Any(Function(a) controls.Any(Function(b) a IsNot b AndAlso onScreen(a).IntersectsWith(onScreen(b)))))
    End Sub

    ' A job's e-mail subject and body that hold two exclamation marks in a row are read back whole.
    <Fact>
    Public Sub AJobsMailSubjectWithTwoExclamationMarksIsReadBackWhole()
        Dim file = Path.Combine(dir, "Alert.vdmj")
        Dim job As New SchedulerJob With {.Name = file, .MailSubject = "Sales!!Q1", .MailBody = "Hello!! see the file"}
        job.Save()

        Dim back As New SchedulerJob
        back.Open(file)

        Assert.Equal("Sales!!Q1", back.MailSubject)
        Assert.Equal("Hello!! see the file", back.MailBody)
    End Sub

    ' A job file that fails to open (a bad yes/no value) is not saved over: the job has no file name, so Save asks for one.
    <Fact>
    Public Sub AJobThatFailsToOpenHasNoFileToSaveOver()
        Dim file = SaveJob("Broken")
        IO.File.WriteAllText(file, IO.File.ReadAllText(file).Replace("!!SendMasterEmail!!False", "!!SendMasterEmail!!maybe"))

        Dim back As New SchedulerJob
        back.Open(file)

        Assert.Null(back.Name)
    End Sub

    ' An export file name with its date both before and after the name and no format gives each date its own default.
    <Fact>
    Public Sub AFileNameDatedBeforeAndAfterGivesEachDateItsDefaultFormat()
        Dim execution As New SchedulerExecution

        Dim name = execution.CreateFileName("Sales", dir, True, True, "", ".csv", "2026-01-15")

        Assert.Equal(dir & "\01152026_Sales_01152026.csv", name)
    End Sub

    ' A copied execution (Copy Execution) has its own combined export order: adding to the copy's leaves the original's as it was.
    <Fact>
    Public Sub ACopiedExecutionHasItsOwnCombinedExportOrder()
        Dim original As New SchedulerExecution
        original.CombinedExport.Order.Add("Details")
        Dim copy = original.Clone()
        copy.CombinedExport.Order.Add("Summary")
        Assert.Equal({"Details"}, original.CombinedExport.Order)
    End Sub

    ' A job's command that names an exported file in another letter case is processed and run, not looped on for ever.
    <Fact>
    Public Sub ACommandNamingAnExportInLowerCaseIsRun()
        Dim execution As New SchedulerExecution With {.EnableCommandPostProcess = True, .CommandText = "copy details.pdf.fullname"}
        Assert.True(Threading.Tasks.Task.Run(AddressOf execution.PostCommandProcessing).Wait(30000))
    End Sub

    ' An execution added after another was removed gets a name no other execution of the view has.
    <Fact>
    Public Sub AnExecutionAddedAfterARemovalHasAnOwnName()
        SchedulerVariables.SelectedASView = New SchedulerView
        Using form As New SchedulerExecutionForm
            form.Values.AddRange({"Execution1", "Execution2", "Execution3"}.Select(Function(n) New SchedulerExecution With {.JobName = n}))
            form.Show()
            form.LstValues.SelectedIndex = 0
            form.BtnRemove.PerformClick()

            form.BtnAdd.PerformClick()

            Assert.Equal(3, form.Values.Select(Function(v) v.JobName).Distinct().Count())
        End Using
    End Sub

    ' Next on the execution wizard's first page goes to the page of the export ticked there, past the unticked ones.
    <Fact>
    Public Sub TheExecutionWizardGoesToThePageOfTheTickedExport()
        VdmMcpQueryViewStore.Save(dir, "Database Files", "SELECT 1", "Orders.vdm", "2026.11.10.0")
        SchedulerVariables.SelectedASView = New SchedulerView With {.View = Path.Combine(dir, "Orders.vdm")}
        Using wizard As New SchedulerWizard
            wizard.Show()
            wizard.TxtJobName.Text = "Nightly"
            wizard.CmbConnection.Text = "Database Files"
            wizard.ChkExportDetails.Checked = True

            wizard.WizardControl1.ClickNext()

            Assert.Same(wizard.WizardPageDetails, wizard.WizardControl1.SelectedPage)
        End Using
    End Sub

    ' Cancelling the date format editor of an export keeps the format the execution had.
    <Fact>
    Public Sub CancellingTheDateFormatEditorKeepsTheExportsDateFormat()
        VdmMcpQueryViewStore.Save(dir, "Database Files", "SELECT 1", "Orders.vdm", "2026.11.10.0")
        SchedulerVariables.SelectedASView = New SchedulerView With {.View = Path.Combine(dir, "Orders.vdm")}
        Using wizard As New SchedulerWizard, closer As New Timer With {.Interval = 100, .Enabled = True}
            wizard.Show()
            wizard.TxtJobName.Text = "Nightly"
            wizard.CmbConnection.Text = "Database Files"
            wizard.ChkExportDetails.Checked = True
            wizard.WizardControl1.ClickNext()
            wizard.TxtDetailsDateFormat.EditValue = "yyyyMMdd"
            AddHandler closer.Tick, Sub() Application.OpenForms.OfType(Of DevExpress.XtraReports.Design.XRFormatStringEditorForm)().FirstOrDefault()?.Close()

            wizard.BtnDetailsDateFormat.PerformClick()

            Assert.Equal("yyyyMMdd", wizard.ASJob.Details.DateFormat)
        End Using
    End Sub

    ' A date parameter whose panel was cleared loses the value an earlier Finish gave it, so its required check runs.
    <Fact>
    Public Sub AClearedDateParameterIsMissingAgain()
        Using wizard As New SchedulerWizard, panel As New DevExpress.XtraEditors.PanelControl
            Dim param As New ViewParameter With {.Name = "Since", .Required = True, .Value = "'2026-01-31'"}
            panel.Tag = param
            panel.Controls.Add(New DevExpress.XtraEditors.DateEdit With {.Name = "DateValue"})
            panel.Controls.Add(New DevExpress.XtraEditors.ComboBoxEdit With {.Name = "ReservedWordValue"})
            Dim flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
            GetType(SchedulerWizard).GetMethod("SetDateReservedEditorMode", flags).Invoke(wizard, {panel, "Date"})

            GetType(SchedulerWizard).GetMethod("SetDateReservedParameterValue", flags).Invoke(wizard, {panel})

            Assert.Equal("", param.Value)
            Assert.True(CBool(GetType(SchedulerWizard).GetField("RequiredParameterMissing", flags).GetValue(wizard)))
        End Using
    End Sub

    ' A date parameter with a default shows the date saved with the job, not its default.
    <Fact>
    Public Sub ADateParameterShowsItsSavedDateOverItsDefault()
        Using wizard As New SchedulerWizard, page As New DevExpress.XtraWizard.WizardPage
            page.Controls.Add(New DevExpress.XtraEditors.XtraScrollableControl With {.Name = "ScrollControl"})
            Dim param As New ViewParameter With {.Name = "?Since?", .Type = "Date Time Picker", .DataType = "DateTime", .ObjectIdentifier = "'", .DefaultValue = "2025-01-01", .Value = "'2026-01-31'"}

            GetType(SchedulerWizard).GetMethod("CreateParameter", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(wizard, {param, page})

            Assert.Equal("2026-01-31", CStr(page.Controls.Find("DateValue", True).Single().Text))
        End Using
    End Sub

    ' A required list parameter left with no item and no default query value is missing.
    <Fact>
    Public Sub ARequiredListWithNothingSelectedIsMissing()
        Using wizard As New SchedulerWizard, group As New DevExpress.XtraEditors.GroupControl With {.Name = "Regions"}
            group.Controls.Add(New DevExpress.XtraEditors.ListBoxControl With {.Name = "SelectedList"})
            Dim report As New ViewInfo
            report.Parameters.Add(New ViewParameter With {.Name = "?Regions?", .Required = True, .DataType = "String", .ObjectIdentifier = "'"})
            Dim flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
            GetType(SchedulerWizard).GetField("Report", flags).SetValue(wizard, report)

            GetType(SchedulerWizard).GetMethod("SetGroupControlParameterValue", flags).Invoke(wizard, {group})

            Assert.True(CBool(GetType(SchedulerWizard).GetField("RequiredParameterMissing", flags).GetValue(wizard)))
        End Using
    End Sub

    ' A start typed into the appointment form key by key is the appointment's start.
    <Fact>
    Public Sub AStartTypedIntoTheAppointmentFormIsTheAppointmentsStart()
        Dim form As New VDMMain()
        Dim appointment = form.SchedulerDataStorage1.CreateAppointment(DevExpress.XtraScheduler.AppointmentType.Normal, Date.Today, Date.Today.AddMinutes(10), "Nightly")
        Dim start = Date.Today.AddMinutes(5)
        Using editor As New OutlookAppointmentForm(form.ASScheduler, appointment, False)
            editor.Show()
            editor.dteStart.Text = ""
            For Each key In start.ToString("g")
                editor.dteStart.Text &= key
            Next

            editor.btnOK.PerformClick()
        End Using

        Assert.Equal(start, appointment.Start)
    End Sub

    ' The job e-mail dialog, taller than the screen, keeps its ribbon (Save and Close) on the screen.
    <Fact>
    Public Sub TheJobEmailDialogsRibbonStandsOnTheScreen()
        Using form As New ASJobEmailForm
            form.Show()

            Assert.True(form.RibbonControl1.RectangleToScreen(form.RibbonControl1.ClientRectangle).Top >= Screen.FromControl(form).WorkingArea.Top, form.Bounds.ToString())
        End Using
    End Sub

    ' A job e-mail's reserved words: one without a [format] and next month's range are filled in.
    <Fact>
    Public Sub AJobEmailFillsInThisYearAndNextMonth()
        Dim year = Date.Today.Year, nextMonth = Date.Today.AddMonths(1)
        Dim first = New Date(nextMonth.Year, nextMonth.Month, 1)
        Assert.Equal($"Sales {New Date(year, 1, 1).ToString("")} to {New Date(year, 12, 31).ToString("")}, due {first:yyyy-MM-dd} to {first.AddMonths(1).AddDays(-1):yyyy-MM-dd}",
                     GlobalVars.CheckEmailItemForFormat("Sales {@THISYEAR}, due {@NEXTMONTH[yyyy-MM-dd]}"))
    End Sub

    <Fact>
    Public Sub TheSchedulerCheckQueuesTheJobOfADueAppointment()
        Dim form As New VDMMain()
        Dim appointment = form.SchedulerDataStorage1.CreateAppointment(DevExpress.XtraScheduler.AppointmentType.Normal, Date.Now.AddMinutes(-1), Date.Now.AddMinutes(5), "Every morning")
        appointment.CustomFields("Jobs") = SaveJob("Morning")
        form.SchedulerDataStorage1.Appointments.Add(appointment)
        GlobalVars.RunInfo.SchedulerLastRun = Date.Now

        CallPrivate(form, "SchedulerProc")
        form.TmrASDelay.Stop() ' the run re-armed the next minute's check (ResumeSchedulerTimer): left on, it ran this appointment again in a later test, over its job

        ' The job's separate-session execution was queued and handed to its own process, and the
        ' appointment stamped as run.
        Assert.NotNull(appointment.CustomFields("CompletedTimes"))
    End Sub

    <Fact>
    Public Sub AnAppointmentMadeWithItsFormTakesItsJobsToTheCalendar()
        Dim form = ViewRunTests.DefaultMain()
        form.SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("Jobs", "DataFieldOne"))
        Dim job = SaveJob("Morning")
        ' The appointment form the page opens for a new appointment: a job added, then OK.
        Dim fill As New Timer With {.Interval = 100, .Enabled = True}
        AddHandler fill.Tick, Sub()
                                  Dim editor = Application.OpenForms.OfType(Of OutlookAppointmentForm)().FirstOrDefault()
                                  If editor Is Nothing Then Return
                                  fill.Stop()
                                  editor.lstJobs.Items.Add(job)
                                  editor.btnOK.PerformClick()
                              End Sub

        form.ASScheduler.CreateNewAppointment(Date.Now)

        Assert.Contains(job, File.ReadAllText(Path.Combine(dir, "CALENDAR")))
    End Sub

    <Fact>
    Public Sub TheCalendarTheProgramSavesIsReadByTheMcpCalendarStore()
        Dim form = ViewRunTests.DefaultMain()
        form.SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("Jobs", "DataFieldOne"))
        Dim job = SaveJob("Morning")
        Dim appointment = form.SchedulerDataStorage1.CreateAppointment(DevExpress.XtraScheduler.AppointmentType.Normal, Date.Today.AddHours(9), Date.Today.AddHours(10), "Every morning")
        appointment.CustomFields("Jobs") = job

        ' Added to the page's storage, the program writes CALENDAR (its insert handler).
        form.SchedulerDataStorage1.Appointments.Add(appointment)

        ' MCP's calendar tools read CALENDAR through this store, as sharing captures it from the settings.
        Dim store As New VdmMcpCalendarStore(VdmMcpRuntimeConfiguration.Capture({}, calendarAccess:=VdmMcpCalendarAccess.Browse))
        Dim row = store.Read().Rows.Single(Function(r) CStr(r("Subject")) = "Every morning")
        Assert.Equal(job, row("DataFieldOne"))
        ' Its saved-appointment tools read the times of a file entry.
        Dim saved = store.ReadSaved().Entries.Single(Function(entry) VdmMcpSavedCalendarNative.Value(entry, "Subject") = "Every morning")
        Assert.Equal(Date.Today.AddHours(9), VdmMcpSavedCalendarNative.Time(saved, "StartDate"))
    End Sub

    <Fact>
    Public Sub TheCalendarIsEditableAgainWhenTheServiceStopsAfterThePageWasOpened()
        Dim form As New VDMMain()
        form.SchedulerDataStorage1.Appointments.SaveToXml(SchedulerVariables.SchedulerWriteFile)
        CallPrivate(form, "DisableScheduleEdit")   ' Start Service
        ' The read handle the page's refresh replaces, kept here so the collector can't close it.
        Dim replaced = SchedulerVariables.SchedulerFile
        CallPrivate(form, "RefreshCalendar")   ' the Scheduler page while the service runs

        CallPrivate(form, "EnableScheduleEdit")   ' Stop Service

        GC.KeepAlive(replaced)
        Assert.False(SchedulerVariables.SchedulerInUse)
    End Sub

    <Fact>
    Public Sub McpCanWriteTheCalendarOnceStartServiceMadeItReadOnly()
        Dim form As New VDMMain()
        form.SchedulerDataStorage1.Appointments.SaveToXml(SchedulerVariables.SchedulerWriteFile)
        CallPrivate(form, "DisableScheduleEdit")   ' Start Service

        ' save_calendar_appointment writes CALENDAR through this store where it can take the file for writing.
        Assert.True(New VdmMcpCalendarStore(VdmMcpRuntimeConfiguration.Capture({}, calendarAccess:=VdmMcpCalendarAccess.Manage)).Writable())
    End Sub

    ' save_calendar_appointment on a full file calendar refuses the 10001st appointment, which no later read would take.
    <Fact>
    Public Sub McpSavesNoAppointmentPastTheCalendarLimit()
        SchedulerVariables.SchedulerWriteFile.Close()
        Dim full As New Xml.Linq.XElement("Items", Enumerable.Range(1, 10000).Select(Function(i) New Xml.Linq.XElement("Appointment", New Xml.Linq.XAttribute("Subject", "Job " & i))))
        File.WriteAllText(Path.Combine(dir, "CALENDAR"), full.ToString())
        Dim store As New VdmMcpCalendarStore(VdmMcpRuntimeConfiguration.Capture({}, calendarAccess:=VdmMcpCalendarAccess.Manage))
        Dim generated As New Xml.Linq.XDocument(New Xml.Linq.XElement("Items", New Xml.Linq.XElement("Appointment", New Xml.Linq.XAttribute("Subject", "One more"))))

        Assert.Throws(Of ModelContextProtocol.McpException)(Sub() store.Save(New DevExpress.XtraScheduler.Appointment() With {.Id = Guid.NewGuid()}, generated, store.Read().Revision, Sub()
                                                                                                                      End Sub, Threading.CancellationToken.None))
        Assert.Equal(10000, store.Read().Xml.Root.Elements().Count())
    End Sub

    ' Unticking an execution other than the selected one disables that execution, not the selected one.
    <Fact>
    Public Sub UntickingAnExecutionDisablesThatExecution()
        Dim form As New VDMMain()
        SchedulerVariables.SelectedASView = New SchedulerView
        For Each name In {"Execution1", "Execution2"}
            SchedulerVariables.SelectedASView.Executions.Add(New SchedulerExecution With {.JobName = name, .Enabled = True})
            form.LstExecutions.Items.Add(name, True)
        Next
        form.LstExecutions.SelectedIndex = 0

        form.LstExecutions.SetItemChecked(1, False)

        Assert.Equal({True, False}, SchedulerVariables.SelectedASView.Executions.Select(Function(x) x.Enabled))
    End Sub

    ' Bulk creation puts a row's cell into a parameter once, even where that cell names another column.
    <Fact>
    Public Sub ABulkParameterTakesItsRowsCellOnce()
        Dim form As New VDMMain()
        SchedulerVariables.SelectedASView = New SchedulerView
        Dim table As New DataTable
        table.Columns.Add("Region") : table.Columns.Add("Country")
        table.Rows.Add("Country", "US")
        Dim template As New SchedulerExecution With {.JobName = "Bulk"}
        template.Parameters.Add(New ViewParameter With {.Name = "Area", .Value = "'Region"})

        GetType(VDMMain).GetMethod("CreateBulkExecutions", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form, {template, table})

        Assert.Equal("Country", SchedulerVariables.SelectedASView.Executions.Single().Parameters.Single().Value)
    End Sub

    ' Bulk creation makes a job for each row, also for a row whose cell in a named column is empty.
    <Fact>
    Public Sub BulkCreationMakesAJobForARowWithAnEmptyCell()
        Dim form As New VDMMain()
        SchedulerVariables.SelectedASView = New SchedulerView
        Dim table As New DataTable
        table.Columns.Add("Region") : table.Columns.Add("Mail")
        table.Rows.Add("East", DBNull.Value)
        table.Rows.Add("West", "west@example.com")
        Dim template As New SchedulerExecution With {.JobName = "Region", .EmailTo = "Mail"}

        GetType(VDMMain).GetMethod("CreateBulkExecutions", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form, {template, table})

        Assert.Equal({"East", "West"}, SchedulerVariables.SelectedASView.Executions.Select(Function(x) x.JobName))
    End Sub

    ' Restart Service while the calendar is being edited leaves the calendar to the started service, which opens it for writing.
    <Fact>
    Public Sub TheRestartedServiceCanWriteTheCalendar()
        Dim form As New VDMMain()
        Dim flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim table = Path.Combine(dir, "services.tsv")
        File.WriteAllText(table, CStr(GetType(VDMMain).GetMethod("ReturnServiceName", flags).Invoke(form, Nothing)) & vbTab & "Running" & vbTab & "AutoScheduler.exe" & vbTab & "Auto" & vbLf)
        Environment.SetEnvironmentVariable("SERVICE_TABLE", table)
        Try
            GetType(VDMMain).GetMethod("BtnRestartService_ItemClick", flags).Invoke(form, {Nothing, Nothing})
        Finally
            Environment.SetEnvironmentVariable("SERVICE_TABLE", Nothing)
            SchedulerVariables.SchedulerInUse = False ' the restart marked the calendar in use for the started service
        End Try

        ' The service opens CALENDAR this way (VDMMain.MainFormLoading.vb, a service process).
        Using New FileStream(Path.Combine(dir, "CALENDAR"), FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
        End Using
    End Sub

    <Fact>
    Public Sub WebExportOnTheCommandLineReachesItsHandler()
        Dim form As New VDMMain()
        GlobalVars.CommandLineArgs = {"Demo", "WEB-EXPORT", "View", "session"}

        CallPrivate(form, "CommandCheck")

        ' ExecuteAPIASView ran the (empty) master-job queue to its end, which resets the job.
        Assert.NotNull(GlobalVars.RunInfo.SchedulerJob)
    End Sub

    ' A WEB-EXPORT run ends its process once its queue is done; run in a domain of its own, as the process it ends.
    <Fact>
    Public Sub AWebExportRunEndsItsProcessOnceItsQueueIsDone()
        Dim domain = AppDomain.CreateDomain("web-export", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            domain.DoCallBack(AddressOf RunWebExport)
            Assert.True(CBool(domain.GetData("closed")))
        Finally
            AppDomain.Unload(domain)
        End Try
    End Sub

    Private Shared Sub RunWebExport()
        Dim form As New VDMMain()
        GlobalVars.RunInfo.WebExport = True ' as ProcessCommandLines sets it for WEB-EXPORT
        GlobalVars.CommandLineArgs = {"Demo", "WEB-EXPORT", "View", "session"}
        GlobalVars.CloseVDM = False
        CallPrivate(form, "CommandCheck")
        AppDomain.CurrentDomain.SetData("closed", GlobalVars.CloseVDM)
    End Sub

    <Fact>
    Public Sub ABadLicenceRunsNoCommandLineJob()
        Dim home = Path.Combine(dir, "home")
        For Each folder In {Path.Combine(home, ".config", "NorvaVel VDM"), Path.Combine(home, "NorvaVel VDM")}
            Directory.CreateDirectory(folder)
            File.WriteAllText(Path.Combine(folder, "OPTIONS"), "VDM Options" & vbCrLf)
        Next
        Dim exe = New Uri(GetType(VDMMain).Assembly.CodeBase).LocalPath
        Dim start As New ProcessStartInfo("mono", $"""{exe}"" ""Execution1||Separate.vdmj||Orders.vdm"" SS") With {.UseShellExecute = False, .WorkingDirectory = dir}
        start.EnvironmentVariables("HOME") = home
        start.EnvironmentVariables("XDG_CONFIG_HOME") = Path.Combine(home, ".config")
        start.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(dir, "registry")
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim logs = Path.Combine(home, "NorvaVel VDM", "Logs")
        Dim readLog = Function() If(Directory.Exists(logs), String.Concat(Directory.GetFiles(logs).Select(AddressOf File.ReadAllText)), "")
        Using vdm = Process.Start(start)
            ' The licence check and the command line come a moment after the form is prepared.
            Dim until = Date.Now.AddSeconds(90)
            While Date.Now < until AndAlso Not readLog().Contains("Preparing Form")
                Threading.Thread.Sleep(500)
            End While
            Threading.Thread.Sleep(5000)
            If Not vdm.HasExited Then vdm.Kill()
        End Using
        Dim log = readLog()

        Assert.Contains("Bad License file. Command line not run", log)
        Assert.DoesNotContain("Initializing Commands", log)
    End Sub

    ' The AS jobs chosen before come back checked, though their folder's name holds a space.
    <Fact>
    Public Sub ChosenAsJobsInAFolderWithASpaceComeBackChecked()
        Dim jobs = Path.Combine(dir, "my jobs")
        Directory.CreateDirectory(jobs)
        File.WriteAllText(Path.Combine(jobs, "a.xml"), "")
        File.WriteAllText(Path.Combine(jobs, "b.xml"), "")
        Dim saved = GlobalVars.VDMSettings.AutoSchedulerDirectoryRaw
        GlobalVars.VDMSettings.AutoSchedulerDirectoryRaw = jobs
        Try
            Using form As New VDM.SelectASJobs With {.Jobs = Path.Combine(jobs, "b.xml")}
                form.Show()
                Assert.Equal({Path.Combine(jobs, "b.xml")}, form.LstASJobs.CheckedItems.Select(Function(i) i.ToString()))
            End Using
        Finally
            GlobalVars.VDMSettings.AutoSchedulerDirectoryRaw = saved
        End Try
    End Sub

    ' A multi-table job's report with a cross tab and a pivot placed straight on a band keeps the tables they were designed on.
    <Fact>
    Public Sub ACrossTabAndPivotOnABandKeepTheirDesignedTableInAMultiReport()
        Dim data As New DataSet()
        data.Tables.Add("Orders") : data.Tables.Add("Stock")
        Dim cross As New DevExpress.XtraReports.UI.XRCrossTab() With {.Name = "crossOrders", .DataMember = "Orders"}
        Dim pivot As New DevExpress.XtraReports.UI.XRPivotGrid() With {.Name = "pivotStock", .DataMember = "Stock"}
        Dim detail As New DevExpress.XtraReports.UI.DetailBand() With {.Name = "Detail"}
        detail.Controls.Add(cross) : detail.Controls.Add(pivot)
        Using report As New DevExpress.XtraReports.UI.XtraReport()
            report.Bands.Add(detail)

            GetType(SchedulerExecution).GetMethod("UpdateReportDatasources", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(New SchedulerExecution, {data, "Multi", report, New ViewInfo()})

            Assert.Equal({"Orders", "Stock"}, {cross.DataMember, pivot.DataMember})
        End Using
    End Sub

    ' A custom field holding an array of numeric strings or of small integers is read back as those values.
    <Fact>
    Public Sub ACustomFieldArrayOfSmallNumbersIsReadBackAsItsValues()
        Assert.Equal({"1", "2"}, PELLANIA.Models.Scheduler.SchedulerCustomFieldReader.ReadCustomField(Of Collections.Generic.List(Of String))(New String() {"1", "2"}))
        Assert.Equal({1, 2}, PELLANIA.Models.Scheduler.SchedulerCustomFieldReader.ReadCustomField(Of Integer())(New Integer() {1, 2}))
    End Sub

End Class
