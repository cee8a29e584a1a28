' Chooses how the main ribbon form starts up from the command-line arguments, keeps scheduler
' appointments in step with their backing table, and works out DPI scaling for layout.
' CommandCheck reads GlobalVars.CommandLineArgs, where index 1 selects a mode. The "AS" mode finds
' the appointments due at a given minute, stamps them as running from the service, queues their
' enabled executions into GlobalVars.RunInfo.SchedulerQueue, then exports the calendar and calls
' ProcASJob. OnLoad sets the DPI scale before MainFormLoading runs, and OnDpiChanged clears the
' cached factor before re-deriving the scale. Option Compare Text makes every string "=" and
' Select Case test in this file case-insensitive.
Option Compare Text

Imports System
Imports Microsoft.VisualBasic.CompilerServices
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraPivotGrid
Imports System.Drawing
Imports DevExpress.Utils.Drawing
Imports DevExpress.XtraEditors
Imports DevExpress.XtraPivotGrid.Export
Imports Microsoft.Win32
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraPivotGrid.Data
Imports VDM.Models.Scheduler

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Holds the appointment adapter and dataset that the insert, change and delete handlers below
    ''' write back through.
    ''' </summary>
    Public SchedulerInfo As New SchedulerModel


#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
    ''' <summary>
    ''' Set by RefreshCurrentDpiScale to a SizeF whose width and height are both 96 times the
    ''' current scale.
    ''' </summary>
    Private cd As Object
    ''' <summary>
    ''' Set to 0.0 in OnDpiChanged before the layout-refresh calls run.
    ''' </summary>
    Private cachedDpiScalingFactor As Single

    ''' <summary>
    ''' The arguments are read by position: index 0 is a view name when OpenCommandView is set,
    ''' index 1 is the mode, and the "AS" mode reads a time from index 3. The "SS" mode checks the
    ''' last argument for "True".
    ''' </summary>
    Private Sub CommandCheck()
        ' With no arguments, all connections are loaded as in Case Else, except that this path
        ' returns as soon as Insights is shown and never calls OpenCommandLineView.
        If GlobalVars.CommandLineArgs.Count() = 0 Then
            WindowState = FormWindowState.Maximized
            GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Default Load All Connections is enabled.  Loading all connections.", False, "", "Info", 10021, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            GlobalVars.VDMSettings.MultipleDatabase = True
            GlobalVars.AppConnections.Clear()
            tvFiles.Nodes.Clear()
            PrepareToPopulateTablesAndFields()
            l.SelectedPage = homeRibbonPage
            RibbonPageGroupTablesAndFields.Visible = False
            EnableTimers()
            If GlobalVars.VDMSettings.LoadInsights Then
                Me.Hide()
                My.Forms.Insights.Show()
                My.Forms.Insights.BringToFront()
                Exit Sub
            End If
        Else
            ' Inside this Else the count is always above zero, so OpenCommandView alone decides
            ' whether the first argument is opened as a view and the mode switch is skipped.
            If GlobalVars.CommandLineArgs.Count() > 0 And GlobalVars.OpenCommandView Then
                GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Initializing Commands", False, "", "Info", 10020, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                PrepareToPopulateTablesAndFields()
                OpenView(GlobalVars.CommandLineArgs(0), False)
                Exit Sub
            End If
            GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Initializing Commands", False, "", "Info", 10005, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            ' Index 1 is read here, so at least two arguments are needed to reach this point.
            ' Because of Option Compare Text, "ss" selects the same branch as "SS".
            Select Case GlobalVars.CommandLineArgs(1)
                Case "SS"
                    ' The last argument is compared case-insensitively, so a trailing "true" or
                    ' "TRUE" also marks this as a service process.
                    If GlobalVars.CommandLineArgs(GlobalVars.CommandLineArgs.Count() - 1) = "True" Then
                        GlobalVars.RunInfo.ServiceProcess = True
                    End If
                    WindowState = FormWindowState.Maximized
                    Me.BringToFront()
                    ExecuteCommandView()
                Case "MS"
                    WindowState = FormWindowState.Maximized
                    Me.BringToFront()
                    ExecuteCommandViewMS()
                ' Runs the same executor as "MS", but flags a task process and does not maximize
                ' or raise the window.
                Case "JOB"
                    GlobalVars.RunInfo.TaskProcess = True
                    ExecuteCommandViewMS()
                ' These web and API modes, like the two that follow, hide the form before running,
                ' so no main window appears.
                Case "API", "WEB-API", "WEB-VIEW"
                    Me.Visible = False
                    ExecuteAPIView()
                Case "WEB-EXPORT"
                    Me.Visible = False
                    ExecuteAPIASView()
                Case "API-KEY"
                    Me.Visible = False
                    ExecuteAPIKeyView()
                ' Scheduler service run: it queues every appointment due at the given minute, then
                ' processes the queue.
                Case "AS"
                    WindowState = FormWindowState.Maximized
                    Me.BringToFront()
                    PrepareToPopulateTablesAndFields()
                    GlobalVars.RunInfo.ServiceProcess = True
                    GlobalVars.RunInfo.Schedule = True
                    ' The backup is taken before any RunningFromService field changes.
                    ' ExportCalendar is called only after the loop has finished.
                    SchedulerVariables.BackupCalendar()
                    ' The interval starts at the time parsed from argument index 3 and lasts one
                    ' minute, so only appointments that overlap that minute are returned.
                    Dim appointments As AppointmentBaseCollection = ASScheduler.DataStorage.GetAppointments(New TimeInterval(CDate(GlobalVars.CommandLineArgs(3)), New TimeSpan(0, 1, 0)))
                    ' Stays True for the whole loop and is cleared just before the final
                    ' ExportCalendar call.
                    GlobalVars.RunInfo.SingleExportCalendar = True
                    For Each appt As Appointment In appointments
                        Dim isRecurring As Boolean = False
                        ' A series occurrence, meaning it has a pattern and is not an exception,
                        ' takes LastRun, FailedExecutions, the running state and Jobs from the
                        ' pattern below. An exception keeps its own Jobs and running state.
                        If appt.RecurrencePattern IsNot Nothing AndAlso Not appt.IsException Then
                            isRecurring = True
                        End If
                        Dim lastRun As DateTime = CDate(appt.CustomFields("LastRun"))
                        Dim failedExecutions As List(Of String) = SchedulerCustomFieldReader.ReadCustomField(Of List(Of String))(appt.CustomFields("FailedExecutions"))
                        Dim isRunning As Boolean = ScheduleRunning(appt)
                        Dim jobs As String = CStr(appt.CustomFields("Jobs"))
                        If isRecurring Then
                            lastRun = CDate(appt.RecurrencePattern.CustomFields("LastRun"))
                            failedExecutions = SchedulerCustomFieldReader.ReadCustomField(Of List(Of String))(appt.RecurrencePattern.CustomFields("FailedExecutions"))
                            isRunning = ScheduleRunning(appt.RecurrencePattern, appt)
                            jobs = CStr(appt.RecurrencePattern.CustomFields("Jobs"))
                        ElseIf appt.IsException AndAlso appt.RecurrencePattern IsNot Nothing Then
                            Dim patternLastRun As Object = appt.RecurrencePattern.CustomFields("LastRun")
                            Dim parsedLastRun As DateTime
                            If patternLastRun IsNot Nothing AndAlso Not IsDBNull(patternLastRun) AndAlso DateTime.TryParse(patternLastRun.ToString(), parsedLastRun) AndAlso parsedLastRun >= appt.Start AndAlso parsedLastRun <= appt.End Then
                                lastRun = parsedLastRun
                            End If
                            failedExecutions = SchedulerCustomFieldReader.ReadCustomField(Of List(Of String))(appt.RecurrencePattern.CustomFields("FailedExecutions"))
                        End If
                        ' An appointment with no Jobs value is only logged as a warning and never
                        ' queued.
                        If jobs IsNot Nothing Then
                            ' A full run happens when LastRun is outside this appointment's window
                            ' and nothing is running. For example, with a window of 09:00–10:00, a
                            ' LastRun of 09:00 on the same day means it has already run, so
                            ' control falls to the retry branch.
                            If Not IsDBNull(lastRun) AndAlso Not (lastRun >= appt.Start And lastRun <= appt.End) AndAlso Not isRunning Then
                                ' This one timestamp is written both to RunningFromService and to
                                ' RunInfo.ScheduleTimes, so the two stay equal.
                                Dim runTime As DateTime = DateTime.Now
                                If Not isRecurring Then
                                    ' The serialized list is appended on the appointment taken
                                    ' from ASScheduler's storage, and the same list is copied to
                                    ' the first item in SchedulerDataStorage1 with a matching Id.
                                    ' If no item has that Id, only the ASScheduler copy changes.
                                    Dim runningTimes As List(Of DateTime) = SchedulerCustomFieldReader.ReadCustomField(Of List(Of DateTime))(appt.CustomFields("RunningFromService"))
                                    If runningTimes Is Nothing Then
                                        runningTimes = New List(Of DateTime)
                                    End If
                                    runningTimes.Add(runTime)
                                    appt.CustomFields("RunningFromService") = SchedulerCustomFieldWriter.WriteCustomField(Of List(Of DateTime))(runningTimes)
                                    For index As Integer = 0 To SchedulerDataStorage1.Appointments.Items.Count - 1
                                        If SchedulerDataStorage1.Appointments.Items(index).Id = appt.Id Then
                                            SchedulerDataStorage1.Appointments.Items(index).CustomFields("RunningFromService") = SchedulerCustomFieldWriter.WriteCustomField(Of List(Of DateTime))(runningTimes)
                                            Exit For
                                        End If
                                    Next
                                    GlobalVars.RunInfo.ServiceApmnts.Add(appt)
                                Else
                                    ' Recurring schedules store their running times on the
                                    ' pattern. The mirror in SchedulerDataStorage1 is found by
                                    ' RecurrenceInfo.Id, and items without RecurrenceInfo are
                                    ' skipped.
                                    Dim patternRunningTimes As List(Of DateTime) = SchedulerCustomFieldReader.ReadCustomField(Of List(Of DateTime))(appt.RecurrencePattern.CustomFields("RunningFromService"))
                                    If patternRunningTimes Is Nothing Then
                                        patternRunningTimes = New List(Of DateTime)
                                    End If
                                    patternRunningTimes.Add(runTime)
                                    appt.RecurrencePattern.CustomFields("RunningFromService") = SchedulerCustomFieldWriter.WriteCustomField(Of List(Of DateTime))(patternRunningTimes)
                                    For index As Integer = 0 To SchedulerDataStorage1.Appointments.Items.Count - 1
                                        If SchedulerDataStorage1.Appointments.Items(index).RecurrenceInfo IsNot Nothing AndAlso SchedulerDataStorage1.Appointments.Items(index).RecurrenceInfo.Id = appt.RecurrenceInfo.Id Then
                                            SchedulerDataStorage1.Appointments.Items(index).CustomFields("RunningFromService") = SchedulerCustomFieldWriter.WriteCustomField(Of List(Of DateTime))(patternRunningTimes)
                                            Exit For
                                        End If
                                    Next
                                    ' The pattern, not the single occurrence, is what gets
                                    ' recorded as the service appointment for a series.
                                    GlobalVars.RunInfo.ServiceApmnts.Add(appt.RecurrencePattern)
                                End If
                                GlobalVars.RunInfo.ScheduleTimes.Add(runTime)
                                GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Adding RunningFromService Runtime: " & appt.Subject & ", " & runTime, False, "", "Info", 9050, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                                ' Jobs holds pipe-separated job names. For example, "A|B" opens
                                ' two jobs, and each one adds its own master email and executions.
                                For Each jobName As String In jobs.Split("|"c)
                                    Dim schedulerJob As New SchedulerJob
                                    schedulerJob.Open(jobName)
                                    If schedulerJob.SendMasterEmail Then
                                        GlobalVars.RunInfo.AddMasterEmail(jobName, schedulerJob.Email, schedulerJob.EmailTo, schedulerJob.EmailCC, schedulerJob.MailSubject, schedulerJob.MailBody, schedulerJob.AnalysisBridgitSettings, schedulerJob.AIAnalysis)
                                    End If
                                    ' A full run queues every enabled execution of every enabled
                                    ' view. Disabled views are skipped together with all their
                                    ' executions.
                                    For Each view As SchedulerView In schedulerJob.Views
                                        If view.Enabled Then
                                            For Each execution As SchedulerExecution In view.Executions
                                                If execution.Enabled Then
                                                    Dim queueJob As New ASQueueJob
                                                    queueJob.Job = execution
                                                    queueJob.Job.SSJobName = jobName
                                                    ' For a series, the queue entry points at the
                                                    ' pattern and is marked as a recurrence, so the
                                                    ' schedule name comes from the pattern's subject.
                                                    If isRecurring Then
                                                        queueJob.Job.ScheduleName = appt.RecurrencePattern.Subject
                                                        queueJob.Schedule = appt.RecurrencePattern
                                                        queueJob.IsRecurrence = True
                                                    Else
                                                        queueJob.Job.ScheduleName = appt.Subject
                                                        queueJob.Schedule = appt
                                                    End If
                                                    GlobalVars.RunInfo.SchedulerQueue.Jobs.Add(queueJob)
                                                    GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Adding Execution to Queue: " & execution.JobName, False, "", "Info", 6021, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                                                End If
                                            Next
                                        End If
                                    Next
                                Next
                            ElseIf failedExecutions IsNot Nothing AndAlso failedExecutions.Count > 0 AndAlso Not isRunning Then
                                For failedIndex As Integer = 0 To failedExecutions.Count - 1
                                    ' Each entry is read as view, execution name and failure time,
                                    ' separated by "||". The split ignores case, and index 2 is
                                    ' parsed as the time.
                                    Dim failedParts As String() = Split(failedExecutions(failedIndex), "||", -1, CompareMethod.Text)
                                    If failedParts.Count() > 0 Then
                                        Dim failedTime As DateTime = CDate(failedParts(2))
                                        ' Only failures that fall inside this occurrence are
                                        ' retried. For example, with a window of 09:00–10:00, a
                                        ' failure logged at 09:15 is requeued and one at 08:50 is
                                        ' not.
                                        If failedTime <= appt.End AndAlso failedTime >= appt.Start Then
                                            ' Each matching failed entry appends its own retry
                                            ' time, so two failures in the window add two entries
                                            ' to RunningFromService and to ScheduleTimes.
                                            Dim retryTime As DateTime = DateTime.Now
                                            If Not isRecurring Then
                                                Dim runningTimes As List(Of DateTime) = SchedulerCustomFieldReader.ReadCustomField(Of List(Of DateTime))(appt.CustomFields("RunningFromService"))
                                                If runningTimes Is Nothing Then
                                                    runningTimes = New List(Of DateTime)
                                                End If
                                                runningTimes.Add(retryTime)
                                                appt.CustomFields("RunningFromService") = SchedulerCustomFieldWriter.WriteCustomField(Of List(Of DateTime))(runningTimes)
                                                For index As Integer = 0 To SchedulerDataStorage1.Appointments.Items.Count - 1
                                                    If SchedulerDataStorage1.Appointments.Items(index).Id = appt.Id Then
                                                        SchedulerDataStorage1.Appointments.Items(index).CustomFields("RunningFromService") = SchedulerCustomFieldWriter.WriteCustomField(Of List(Of DateTime))(runningTimes)
                                                        Exit For
                                                    End If
                                                Next
                                                GlobalVars.RunInfo.ServiceApmnts.Add(appt)
                                            Else
                                                Dim patternRunningTimes As List(Of DateTime) = SchedulerCustomFieldReader.ReadCustomField(Of List(Of DateTime))(appt.RecurrencePattern.CustomFields("RunningFromService"))
                                                If patternRunningTimes Is Nothing Then
                                                    patternRunningTimes = New List(Of DateTime)
                                                End If
                                                patternRunningTimes.Add(retryTime)
                                                appt.RecurrencePattern.CustomFields("RunningFromService") = SchedulerCustomFieldWriter.WriteCustomField(Of List(Of DateTime))(patternRunningTimes)
                                                For index As Integer = 0 To SchedulerDataStorage1.Appointments.Items.Count - 1
                                                    If SchedulerDataStorage1.Appointments.Items(index).RecurrenceInfo IsNot Nothing AndAlso SchedulerDataStorage1.Appointments.Items(index).RecurrenceInfo.Id = appt.RecurrenceInfo.Id Then
                                                        SchedulerDataStorage1.Appointments.Items(index).CustomFields("RunningFromService") = SchedulerCustomFieldWriter.WriteCustomField(Of List(Of DateTime))(patternRunningTimes)
                                                        Exit For
                                                    End If
                                                Next
                                                GlobalVars.RunInfo.ServiceApmnts.Add(appt.RecurrencePattern)
                                            End If
                                            GlobalVars.RunInfo.ScheduleTimes.Add(retryTime)
                                            ' Every job named in Jobs is opened again, but only
                                            ' the view and execution named in this failed entry
                                            ' are queued.
                                            For Each jobName As String In jobs.Split("|"c)
                                                Dim schedulerJob As New SchedulerJob
                                                schedulerJob.Open(jobName)
                                                If schedulerJob.SendMasterEmail Then
                                                    GlobalVars.RunInfo.AddMasterEmail(jobName, schedulerJob.Email, schedulerJob.EmailTo, schedulerJob.EmailCC, schedulerJob.MailSubject, schedulerJob.MailBody, schedulerJob.AnalysisBridgitSettings, schedulerJob.AIAnalysis)
                                                End If
                                                For Each view As SchedulerView In schedulerJob.Views
                                                    ' Option Compare Text makes this view-name match
                                                    ' case-insensitive, and the same holds for the
                                                    ' execution-name match below.
                                                    If view.Enabled AndAlso view.View = failedParts(0) Then
                                                        For Each execution As SchedulerExecution In view.Executions
                                                            If execution.Enabled AndAlso execution.JobName = failedParts(1) Then
                                                                Dim queueJob As New ASQueueJob
                                                                queueJob.Job = execution
                                                                queueJob.Job.SSJobName = jobName
                                                                If isRecurring Then
                                                                    queueJob.Job.ScheduleName = appt.RecurrencePattern.Subject
                                                                    queueJob.Schedule = appt.RecurrencePattern
                                                                    queueJob.IsRecurrence = True
                                                                Else
                                                                    queueJob.Job.ScheduleName = appt.Subject
                                                                    queueJob.Schedule = appt
                                                                End If
                                                                ' The raw failed entry travels with the queued job,
                                                                ' so the queue processor can tell a retry apart from
                                                                ' a normal run.
                                                                queueJob.FailedJobValue = failedExecutions(failedIndex)
                                                                GlobalVars.RunInfo.SchedulerQueue.Jobs.Add(queueJob)
                                                                GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Adding Execution to Queue: " & execution.JobName, False, "", "Info", 6022, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                                                                ' Once the first matching execution in this view is
                                                                ' queued, the remaining executions of that view are
                                                                ' skipped.
                                                                Exit For
                                                            End If
                                                        Next
                                                    End If
                                                Next
                                            Next
                                        End If
                                    End If
                                Next
                            End If
                        Else
                            GlobalVars.WriteLog(GlobalVars.ProcessID, "", appt.Subject & " does not have any jobs selected.", False, "", "Warning", 9152, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                        End If
                    Next
                    ' The flag is cleared before the export, so the export call sees that the
                    ' single-run loop has ended.
                    GlobalVars.RunInfo.SingleExportCalendar = False
                    SchedulerVariables.ExportCalendar()
                    ' The queue is processed only after every due appointment has been added and
                    ' the calendar exported.
                    ProcASJob(False)
                ' Loads tables and timers without clearing connections or showing Insights.
                Case "NL"
                    WindowState = FormWindowState.Maximized
                    Me.BringToFront()
                    PrepareToPopulateTablesAndFields()
                    EnableTimers()
                ' Starts the timers before the API view runs, unlike the hidden "API" modes.
                Case "RV"
                    WindowState = FormWindowState.Maximized
                    Me.BringToFront()
                    EnableTimers()
                    ExecuteAPIView()
                ' Only prepares tables and fields. The window is not maximized and no timers are
                ' started.
                Case "DASHBOARD"
                    PrepareToPopulateTablesAndFields()
                ' An unrecognized mode loads all connections like the no-argument path. Unlike
                ' that path, it goes on to OpenCommandLineView even when Insights has been shown.
                Case Else
                    WindowState = FormWindowState.Maximized
                    GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Default Load All Connections is enabled.  Loading all connections.", False, "", "Info", 10021, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                    GlobalVars.VDMSettings.MultipleDatabase = True
                    GlobalVars.AppConnections.Clear()
                    tvFiles.Nodes.Clear()
                    PrepareToPopulateTablesAndFields()
                    l.SelectedPage = homeRibbonPage
                    RibbonPageGroupTablesAndFields.Visible = False
                    EnableTimers()
                    If GlobalVars.VDMSettings.LoadInsights Then
                        Me.Hide()
                        My.Forms.Insights.Show()
                        My.Forms.Insights.BringToFront()
                    End If
                    OpenCommandLineView()
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Opts the form out of the advanced title painting that the base RibbonForm supports.
    ''' </summary>
    Protected Overrides ReadOnly Property SupportAdvancedTitlePainting As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Saves pending Appointments table changes through the adapter and accepts them. It then sets
    ''' each affected appointment's Id from its bound row's UniqueID, which is read after the
    ''' update.
    ''' </summary>
    Private Sub OnApptChangedInserted(sender As Object, e As PersistentObjectsEventArgs)
        SchedulerInfo.AppointmentAdaptor.Update(SchedulerInfo.SchedulerData.Tables("Appointments"))
        SchedulerInfo.SchedulerData.AcceptChanges()
        Dim appointments As AppointmentBaseCollection = TryCast(e.Objects, AppointmentBaseCollection)
        For Each appt As Appointment In appointments
            ' Appointments that have no DataRowView source, or whose row is missing, keep their
            ' current Id.
            Dim rowView As DataRowView = TryCast(appt.GetSourceObject(SchedulerDataStorage1), DataRowView)
            If rowView IsNot Nothing AndAlso rowView.Row IsNot Nothing Then
                SchedulerDataStorage1.SetAppointmentId(appt, rowView.Row("UniqueID"))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Deletions only need the table pushed back through the adapter, because there is no new key
    ''' to copy back.
    ''' </summary>
    Private Sub OnApptChangedDeleted(sender As Object, e As PersistentObjectsEventArgs)
        SchedulerInfo.AppointmentAdaptor.Update(SchedulerInfo.SchedulerData.Tables("Appointments"))
        SchedulerInfo.SchedulerData.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Binds appointment properties to columns of the appointments table. The custom field names
    ''' registered here (Jobs, LastRun, FailedExecutions, RunningFromService) are the keys that
    ''' CommandCheck reads and writes.
    ''' </summary>
    Private Sub MapAppointmentData()
        SchedulerDataStorage1.Appointments.Mappings.AllDay = "AllDay"
        SchedulerDataStorage1.Appointments.Mappings.Description = "Description"
        SchedulerDataStorage1.Appointments.Mappings.End = "EndDate"
        SchedulerDataStorage1.Appointments.Mappings.Label = "Label"
        SchedulerDataStorage1.Appointments.Mappings.Location = "Location"
        SchedulerDataStorage1.Appointments.Mappings.RecurrenceInfo = "RecurrenceInfo"
        SchedulerDataStorage1.Appointments.Mappings.ReminderInfo = "ReminderInfo"
        SchedulerDataStorage1.Appointments.Mappings.Start = "StartDate"
        SchedulerDataStorage1.Appointments.Mappings.Status = "Status"
        SchedulerDataStorage1.Appointments.Mappings.TimeZoneId = "TimeZoneId"
        SchedulerDataStorage1.Appointments.Mappings.Subject = "Subject"
        SchedulerDataStorage1.Appointments.Mappings.Type = "Type"
        SchedulerDataStorage1.Appointments.Mappings.ResourceId = "ResourceIDs"
        ' Custom fields are stored in generic columns, DataFieldOne through DataFieldSeven, so
        ' renaming either side of a mapping breaks the link between the field and its stored data.
        SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("Jobs", "DataFieldOne"))
        SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("Failed", "DataFieldTwo"))
        SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("LastRun", "DataFieldThree"))
        SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("FailedExecutions", "DataFieldFour"))
        SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("RunningFromService", "DataFieldFive"))
        SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("CompletedTimes", "DataFieldSix"))
        SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("CompletedStartTimes", "DataFieldSeven"))
    End Sub

    ''' <summary>
    ''' The DPI scale is computed first, so GlobalVars.widthscale and heightscale are already set
    ''' when MainFormLoading runs. Skins are registered before that call as well.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        RefreshCurrentDpiScale()
        InitializeRichedit()
        InitializeRicheditFilter()
        ' Sets the global script mode for XtraReports to Deny, so report scripts are not executed.
        DevExpress.XtraReports.Security.ScriptPermissionManager.GlobalInstance = New DevExpress.XtraReports.Security.ScriptPermissionManager(DevExpress.XtraReports.Security.ExecutionMode.Deny)
        DevExpress.UserSkins.BonusSkins.Register()
        DevExpress.Skins.SkinManager.EnableFormSkins()
        MainFormLoading()
    End Sub

    ''' <summary>
    ''' The cached factor is cleared before the layouts are refreshed. The scale is then recomputed
    ''' before the linking-table layout is redone.
    ''' </summary>
    Protected Overrides Sub OnDpiChanged(e As DpiChangedEventArgs)
        MyBase.OnDpiChanged(e)
        cachedDpiScalingFactor = 0.0F
        RefreshParameterPagesHeaderLayout()
        RefreshCurrentDpiScale()
        RefreshLinkingTableLayoutAfterDpiChange()
    End Sub

    ''' <summary>
    ''' For example, at 144 DPI the scale is 1.5, cd becomes 144×144, and both global scales become
    ''' 1.5.
    ''' </summary>
    Private Sub RefreshCurrentDpiScale()
        Dim scale As Single = CurrentDpiScale(Me)
        cd = New SizeF(96.0F * scale, 96.0F * scale)
        GlobalVars.widthscale = scale
        GlobalVars.heightscale = scale
    End Sub

    ''' <summary>
    ''' Forwards to the shared GlobalVars helper, always passing True as its second argument.
    ''' </summary>
    Private Function GetFontSizeDelta(scale As Double) As Integer
        Return GlobalVars.GetFontSizeDelta(scale, True)
    End Function

    ''' <summary>
    ''' Tries the given control's DPI, then the form's DPI, then the form's auto-scale width, and
    ''' falls back to 1.0. Exceptions are swallowed so that each later source still gets tried. For
    ''' example, 120 DPI gives 1.25.
    ''' </summary>
    Private Function CurrentDpiScale(Optional sourceControl As Control = Nothing) As Single
        Try
            If sourceControl IsNot Nothing AndAlso Net48.DeviceDpi(sourceControl) > 0 Then
                Return Net48.DeviceDpi(sourceControl) / 96.0F
            End If
        Catch ex As Exception
        End Try
        Try
            If Net48.DeviceDpi(Me) > 0 Then
                Return Net48.DeviceDpi(Me) / 96.0F
            End If
        Catch ex As Exception
        End Try
        Try
            ' This width equals the DPI only when the form's AutoScaleMode is Dpi. Under Font
            ' scaling it reflects font size instead.
            If Me.CurrentAutoScaleDimensions.Width > 0.0F Then
                Return Me.CurrentAutoScaleDimensions.Width / 96.0F
            End If
        Catch ex As Exception
        End Try
        Return 1.0F
    End Function

    ''' <summary>
    ''' Scales a pixel value and never returns less than 1. CInt rounds halves to even, so 10 at a
    ''' scale of 1.25 gives 12, and 0 at any scale gives 1.
    ''' </summary>
    Private Function DpiPx(value As Integer, Optional sourceControl As Control = Nothing) As Integer
        Return Math.Max(1, CInt(value * CurrentDpiScale(sourceControl)))
    End Function

    ''' <summary>
    ''' Reuses the single default RegisterVDM instance. If it is already visible, it is only raised
    ''' and activated; otherwise it is shown owned by this form. TopMost is cleared on every call.
    ''' </summary>
    Private Sub ShowRegisterVDMForm()
        My.Forms.RegisterVDM.TopMost = False
        If My.Forms.RegisterVDM.Visible Then
            My.Forms.RegisterVDM.BringToFront()
            My.Forms.RegisterVDM.Activate()
            Exit Sub
        End If
        My.Forms.RegisterVDM.Show(Me)
    End Sub

End Class
