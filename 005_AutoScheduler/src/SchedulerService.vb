' Runs as a Windows service that wakes once a minute and loads scheduler appointments, either from
' a SQL database or from a Calendar.xml file. It launches an external program when any appointment
' in the current minute needs work. OnStart reads a pipe-delimited settings file into the shared
' oSettings object and arms a timer for the next whole minute. OntTimer does each tick's work with
' that timer stopped, then re-arms it for the following minute. When the time held in nextHour is
' reached, a tick also trims old history lists on every appointment, re-adds a foreign key and
' deletes old .sql files. All logging goes through WriteLog, which appends to a daily text file
' and can mirror entries to the Windows event log.
Imports System.ServiceProcess
Imports System.Data.SqlClient
Imports System.IO
Imports System.Timers
Imports DevExpress.XtraScheduler

Namespace AutoScheduler
''' <summary>
''' The fields below hold state shared across timer ticks: the settings read once at start, the
''' scheduler model whose connection and data set are reused on each SQL-mode tick, and the time the
''' next maintenance pass is due.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public Class SchedulerService
    Inherits System.ServiceProcess.ServiceBase
    ''' <summary>
    ''' Process ID of this service, captured once by SetProcessID and written into every log record.
    ''' </summary>
    Dim pMyProc As Integer
    ''' <summary>
    ''' Count of running processes under two fixed names, taken once at start; it only appears in
    ''' log text.
    ''' </summary>
    Dim pTotalApps As Integer
    ''' <summary>
    ''' Filled by FileToSettings in OnStart; if the settings file is missing, every member keeps the
    ''' defaults of Settings itself.
    ''' </summary>
    Dim oSettings As New Settings
    ''' <summary>
    ''' Long-lived model holding the SQL connection, data set and adaptor; OntTimer reloads it on
    ''' each SQL-mode tick and Appointments_AppointmentsInserted writes through it.
    ''' </summary>
    Dim cSchedulerModel As New SchedulerModel
    ''' <summary>
    ''' Time at or after which the next maintenance pass runs; despite the name, each pass moves it
    ''' 24 hours ahead, not one.
    ''' </summary>
    Dim nextHour As DateTime
    ''' <summary>
    ''' Designer constructor; it only sets the service name through InitializeComponent, and all
    ''' real startup work waits for OnStart.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows.Forms Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    'UserService overrides dispose to clean up component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The base Dispose sits in Finally so it still runs if disposing the component container
        ' throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()>
    <System.Diagnostics.DebuggerNonUserCode()>
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one user service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New SchedulerService}

        ' Run blocks and hands control to the service control manager, which then calls OnStart
        ' and OnStop.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        '
        'SchedulerService
        '
        Me.ServiceName = "VALMEVEXSchedulerService"

    End Sub

    ''' <summary>
    ''' Order matters: the process ID is read first so every log line carries it, and settings load
    ''' before the first WriteLog so the log directory and flags come from the file. The timer is
    ''' armed last.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Add code here to start your service. This method should set things
        ' in motion so your service can do its work.
        SetProcessID()
        ' Settings are only read if the path held in the app settings points to an existing file;
        ' otherwise the service runs on Settings defaults, including the log directory and the SQL
        ' flag.
        If File.Exists(CStr(My.Settings("SFXLocation"))) Then
            FileToSettings(oSettings, CStr(My.Settings("SFXLocation")))
        End If
        ' Always written when logging works at all, because WriteLogs defaults to True here
        ' instead of following EnableServiceTimerLogging.
        WriteLog(pMyProc, "", "Service Started", False, "", "Verbose", 6056)
        Dim MyTimer As Timers.Timer = New Timers.Timer()
        ' The target is the next whole minute. Example: at 10:15:42.300 the seconds are zeroed to
        ' 10:15:00 and one minute is added to give 10:16:00, so the interval below is 17,700 ms.
        Dim TimeToSecondstoRun As DateTime = New DateTime(Date.Now.Year, Date.Now.Month, Date.Now.Day, Date.Now.Hour, Date.Now.Minute, 0).AddMinutes(1)
        Dim timeTargetTimer As New DevExpress.XtraScheduler.TimeInterval(Date.Now, TimeToSecondstoRun)
        ' The interval is the gap from now to that boundary, so the first tick lands on a minute
        ' start within the next sixty seconds.
        MyTimer.Interval = timeTargetTimer.Duration.TotalMilliseconds

        WriteLog(pMyProc, "", "Next Timer Fire Time: " & TimeToSecondstoRun.ToString, False, "", "Verbose", 6058, oSettings.EnableServiceTimerLogging)
        ' AutoReset is left at its default, so the handler stops the timer itself on entry and
        ' restarts it at the end.
        AddHandler MyTimer.Elapsed, AddressOf OntTimer
        MyTimer.Start()

        ' The first maintenance due time equals the first tick's minute, so the first tick already
        ' runs the maintenance pass; after that the time moves 24 hours ahead.
        nextHour = New DateTime(Date.Now.Year, Date.Now.Month, Date.Now.Day, Date.Now.Hour, Date.Now.Minute, 0).AddMinutes(1)
    End Sub

    ''' <summary>
    ''' Only logs a message; nothing else is torn down here.
    ''' </summary>
    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.
        WriteLog(pMyProc, "", "Service Stopped", False, "", "Verbose", 6058)
    End Sub

    ''' <summary>
    ''' Maps the storage's standard appointment properties to column names of the SchedulerData
    ''' table; these strings must match the columns of the table the model loads. OntTimer calls
    ''' this before assigning DataSource, so the binding uses these names.
    ''' </summary>
    Private Sub SetAppointmentMappings(ByVal Mydata As SchedulerDataStorage)
        '' Bind storage to data source
        Mydata.Appointments.Mappings.AllDay = "AllDay"
        Mydata.Appointments.Mappings.Description = "Description"
        Mydata.Appointments.Mappings.End = "EndTime"
        Mydata.Appointments.Mappings.Label = "Label"
        Mydata.Appointments.Mappings.Location = "Location"
        Mydata.Appointments.Mappings.RecurrenceInfo = "RecurrenceInfo"
        Mydata.Appointments.Mappings.ReminderInfo = "ReminderInfo"
        Mydata.Appointments.Mappings.Start = "StartTime"
        Mydata.Appointments.Mappings.Status = "Status"
        Mydata.Appointments.Mappings.Subject = "Subject"
        Mydata.Appointments.Mappings.Type = "EventType"
        Mydata.Appointments.Mappings.ResourceId = "ResourceID"

    End Sub

    ''' <summary>
    ''' Shared handler for the inserted, changed and deleted events in SQL mode. It pushes every
    ''' pending row change of SchedulerData to the database through the model's adaptor, then marks
    ''' the table clean. AcceptChanges comes only after Update, because rows marked unchanged would
    ''' carry no edits to send; if Update throws, the edits stay pending.
    ''' </summary>
    Private Sub Appointments_AppointmentsInserted(ByVal sender As Object, ByVal e As PersistentObjectsEventArgs)


        cSchedulerModel.AppointmentAdaptor.Update(cSchedulerModel.SchedulerData.Tables("SchedulerData"))

        cSchedulerModel.SchedulerData.AcceptChanges()

    End Sub

    ''' <summary>
    ''' Turns a stored custom-field value back into an object. In SQL mode the value is treated as a
    ''' byte array and deserialized with CustomFieldBinder as the binder; in XML mode it passes
    ''' through unchanged. Nothing returns Nothing in both modes.
    ''' </summary>
    Public Function ReadCustomField(ByVal value As Object) As Object
        If value Is Nothing Then Return value

        If oSettings.SchedulerUseSQL Then
            Dim ms As New MemoryStream()
            Dim bf As New Runtime.Serialization.Formatters.Binary.BinaryFormatter() With {.Binder = New CustomFieldBinder()}
            Using (ms)
                ' The bytes are copied into a fresh stream and rewound to position zero, because
                ' Deserialize reads from the current position.
                ms.Write(value, 0, value.Length)
                ms.Position = 0
                Return bf.Deserialize(ms)
            End Using
        Else
            Return value
        End If
    End Function

    ''' <summary>
    ''' Counterpart of ReadCustomField for writes: in SQL mode the object is serialized to a byte
    ''' array for storage. Any failure is logged and the original object is returned unconverted, so
    ''' callers get no exception from here.
    ''' </summary>
    Public Function SetCustomField(ByVal value As Object) As Object
        Try
            If value Is Nothing Then Return value
            If oSettings.SchedulerUseSQL Then
                Dim ms As New MemoryStream()
                Dim bf As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                Using (ms)
                    bf.Serialize(ms, value)
                    ' ToArray copies the stream's bytes, so the returned array stays valid after
                    ' the Using block disposes the stream.
                    Return ms.ToArray()
                End Using
            Else
                Return value
            End If
        Catch ex As Exception
            WriteLog(pMyProc, "", "Convert Custom Field - " & ex.Message, False, "", "Error", 6067, oSettings.EnableServiceTimerLogging)

        End Try
        Return value
    End Function


    ''' <summary>
    ''' Keeps only the entries of a pipe-delimited history list whose date part, the fifth field,
    ''' lies within the retention window in days. Example with retention 30: an entry dated 30 days
    ''' back is kept and one dated 31 days back is dropped. Entries with fewer than four fields are
    ''' dropped silently; any entry that throws while being split or parsed is logged and dropped
    ''' too, since only kept items reach the result.
    ''' </summary>
    Private Function RemoveOldHistoricate(ByVal Sender As String, ByVal VariableList As List(Of String)) As List(Of String)
        '' NameOfString | ID | Type | Name | Date
        Dim ReturnData As New List(Of String)
        For Each Item As String In VariableList
            Try
                Dim sa() As String = Item.Split("|")
                If sa.Length < 4 Then
                    Continue For
                End If
                Dim dd As Date = Date.Parse(sa(4))
                ' DateDiff counts days from the entry to now, so a future date gives a negative
                ' count and is kept for any retention of zero or more.
                If DateDiff(DateInterval.Day, dd, DateTime.Now) <= oSettings.SchedulerHistoricalDataRetention Then
                    ReturnData.Add(Item)
                End If
            Catch ex As Exception
                WriteLog(pMyProc, "", String.Format("Error during RemoveOldHistoricate for {0}. ", Sender) & ex.Message, False, "", "Error", 6072, True)
            End Try
        Next
        WriteLog(pMyProc, "", String.Format("RemoveOldHistoricate Data for {0}. we kept {1} data items", Sender, ReturnData.Count), False, "", "Verbose", 6067, oSettings.EnableServiceTimerLogging)
        ' Assigning to the function name sets the return value; Sender appears only in log text.
        RemoveOldHistoricate = ReturnData
    End Function

    ''' <summary>
    ''' Same retention rule applied to plain dates, as stored in the VAppsIDs field; no parsing is
    ''' needed, so each item is judged only by its age in days.
    ''' </summary>
    Private Function RemoveOldHistoricate(ByVal Sender As String, ByVal VariableList As List(Of Date)) As List(Of Date)
        Dim ReturnData As New List(Of Date)
        For Each Item As Date In VariableList
            Try
                Dim dd As Date = Item
                If DateDiff(DateInterval.Day, dd, DateTime.Now) <= oSettings.SchedulerHistoricalDataRetention Then
                    ReturnData.Add(Item)
                End If
            Catch ex As Exception
                WriteLog(pMyProc, "", String.Format("Error during RemoveOldHistoricate for {0}. ", Sender) & ex.Message, False, "", "Error", 6073, True)
            End Try
        Next
        WriteLog(pMyProc, "", String.Format("RemoveOldHistoricate Data for {0}. we kept {1} data items", Sender, ReturnData.Count), False, "", "Verbose", 6071, oSettings.EnableServiceTimerLogging)

        RemoveOldHistoricate = ReturnData
    End Function

    ''' <summary>
    ''' Timer tick that does one minute's work. It stops the timer, builds a throw-away storage and
    ''' control, and loads appointments. It then decides whether the external program must run for
    ''' the current minute and runs maintenance when due. Finally it re-arms the timer for the next
    ''' whole minute and disposes the per-tick objects. Any exception is logged and the timer is
    ''' still re-armed, so one bad tick does not end the schedule.
    ''' </summary>
    Public Sub OntTimer(sender As Object, args As ElapsedEventArgs)
        Try
            Dim MyTimer As Timers.Timer = CType(sender, Timers.Timer)
            ' Stopping first keeps a long tick from being re-entered by the same timer; the Start
            ' near the end resumes it.
            MyTimer.Stop()
            ' A fresh storage and control are made each tick, so only the model and settings
            ' fields carry over between minutes.
            Dim cSharedEventData As New SchedulerControl
            Dim Mydata As New SchedulerDataStorage
            ' Each mapping pairs the custom field name used in code with a source column name; for
            ' example CustomFields("CAppsIDs") reads column CAppIDs and CustomFields("Readonly")
            ' reads ReadonlyDates. Renaming either side breaks the reads in the loop below.
            Mydata.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("CAppsHistorical", "CAppNames"))
            Mydata.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("VAppsHistorical", "VAppNames"))
            Mydata.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("Date", "Date"))
            Mydata.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("CAppsIDs", "CAppIDs"))
            Mydata.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("Readonly", "ReadonlyDates"))
            Mydata.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("VAppsIDs", "VAppIDs"))
            Mydata.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("FAppsIDs", "FAppIDs"))


            If oSettings.SchedulerUseSQL Then
                ' The logged value is the profile name from settings, which
                ' GetSchedulerConnectionData also uses to find the profile file.
                WriteLog(pMyProc, "", "Loading Data from SQL Server Connection: " & oSettings.SchedulerConnection, False, "", "Verbose", 6151, oSettings.EnableServiceTimerLogging)

                ' The model is given the current settings object before it connects.
                cSchedulerModel.VDMSettings = oSettings

                Mydata.Appointments.ResourceSharing = True
                Mydata.Appointments.AutoReload = True
                ' All three storage events go to one handler, which writes the whole table back to
                ' the database whenever the storage raises any of them.
                AddHandler Mydata.AppointmentsInserted, AddressOf Appointments_AppointmentsInserted
                AddHandler Mydata.AppointmentsChanged, AddressOf Appointments_AppointmentsInserted
                AddHandler Mydata.AppointmentsDeleted, AddressOf Appointments_AppointmentsInserted
                ' Load order: connect, make sure the connection is open, load rows, then build
                ' commands, all before the storage is bound.
                cSchedulerModel.LoadConnection(oSettings.SchedulerConnection, True)
                ' Opens the connection only if LoadConnection left it in some other state, which
                ' avoids the error from opening an already open connection.
                If cSchedulerModel.SchedulerCon.Connection.State <> ConnectionState.Open Then cSchedulerModel.SchedulerCon.Connection.Open()
                cSchedulerModel.LoadData(False)
                cSchedulerModel.BuildCommands()

                ' Mappings are set before DataSource and DataMember, so the storage binds the
                ' SchedulerData table through those column names.
                SetAppointmentMappings(Mydata)
                Mydata.Appointments.DataSource = cSchedulerModel.SchedulerData
                Mydata.Appointments.DataMember = "SchedulerData"

            Else
                ' The XML path is ServiceCalendarLocation with Calendar.xml appended directly, so
                ' that setting must end with a path separator.
                WriteLog(pMyProc, "", "Loading Data from XML file: " & oSettings.ServiceCalendarLocation & "Calendar.xml", False, "", "Verbose", 6051, oSettings.EnableServiceTimerLogging)

                ' A missing file is not an error: the storage stays empty and no program is
                ' started this tick.
                If File.Exists(oSettings.ServiceCalendarLocation & "Calendar.xml") Then
                    ' FileShare.ReadWrite lets other processes keep the calendar open, or write to
                    ' it, while it is read here.
                    Dim xmlF As New FileStream(oSettings.ServiceCalendarLocation & "Calendar.xml", FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Mydata.Appointments.LoadFromXml(xmlF)
                    xmlF.Close()
                End If

            End If


            ' The storage is attached to the control before querying, and appointments are then
            ' read back through DataStorage.
            cSharedEventData.DataStorage = Mydata
            WriteLog(pMyProc, "", "Processing Appointments", False, "", "Verbose", 6053, oSettings.EnableServiceTimerLogging)

            ' Despite its name, this is the start of the current minute. Example: at 14:37:05 it
            ' is 14:37:00, and the interval covers 14:37:00 to 14:38:00.
            Dim StartOfHour As New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, DateTime.Now.Hour, DateTime.Now.Minute, 0)
            Dim Minute As New DevExpress.XtraScheduler.TimeInterval(StartOfHour, New TimeSpan(0, 1, 0))

            ' Gets the appointments that intersect that one-minute interval; the loop below
            ' expects occurrences of recurring series among them and checks their pattern.
            Dim InitialAppsTest As AppointmentBaseCollection = cSharedEventData.DataStorage.GetAppointments(Minute)

            WriteLog(pMyProc, "", "Current Period Being Processed: " & Minute.ToString, False, "", "Verbose", 6054, oSettings.EnableServiceTimerLogging)
            ' Stays False unless an appointment qualifies. One match is enough: the loop exits, so
            ' at most one external process starts per tick.
            Dim RunExeCall As Boolean
            For Each CalEvent As Appointment In InitialAppsTest
                Dim isOccur As Boolean = False
                Dim StartP As Date
                Dim VariableList As List(Of String)
                Dim isReadOnly As Boolean
                Dim VariableNameType As String
                ' An occurrence that is not an exception takes its data from its recurrence
                ' pattern; exceptions and plain appointments use their own fields.
                If CalEvent.RecurrencePattern IsNot Nothing Then
                    If Not CalEvent.IsException Then
                        isOccur = True
                    End If
                End If
                ' Values are first read from the appointment itself and replaced below by the
                ' pattern's values for occurrences; CAppsIDs is read through
                ' cSchedulerModel.ReadCustomField and used as a list of strings.
                StartP = CalEvent.CustomFields("Date")
                VariableList = cSchedulerModel.ReadCustomField(CalEvent.CustomFields("CAppsIDs"))
                isReadOnly = isReadOnlyAppointment(CalEvent)
                VariableNameType = CalEvent.CustomFields("CAppsHistorical")
                If isOccur Then
                    StartP = CalEvent.RecurrencePattern.CustomFields("Date")
                    VariableList = cSchedulerModel.ReadCustomField(CalEvent.RecurrencePattern.CustomFields("CAppsIDs"))
                    ' For an occurrence the read-only dates come from the pattern, but they are
                    ' compared against this occurrence's own Start and End.
                    isReadOnly = isReadOnlyAppointment(CalEvent.RecurrencePattern, CalEvent)
                    VariableNameType = CalEvent.RecurrencePattern.CustomFields("CAppsHistorical")
                End If
                ' There are two ways to trigger, and a read-only date within the appointment's
                ' span blocks both. First, the Date field lies outside Start..End, for example an
                ' appointment from 10:00 to 11:00 with Date 09:00. Second, the CAppsIDs list has
                ' at least one entry. An appointment whose Date is inside its span and whose list
                ' is empty or missing does not trigger.
                If (Not IsDBNull(StartP) AndAlso Not (StartP >= CalEvent.Start And StartP <= CalEvent.End)) AndAlso Not isReadOnly Then
                    RunExeCall = True
                    Exit For
                ElseIf VariableList IsNot Nothing AndAlso VariableList.Count > 0 AndAlso Not isReadOnly Then
                    RunExeCall = True
                    Exit For
                End If

            Next

            ' The external program is told only which connection and which minute to handle. It is
            ' started and not awaited, so the service never sees its result or exit code.
            If RunExeCall Then
                Dim sRunName As String = ""
                sRunName = CStr(My.Settings("MonitorEventsLocation"))
                Dim procSendEventsOut As New System.Diagnostics.Process
                procSendEventsOut.StartInfo.FileName = sRunName
                ' Both arguments are wrapped in double quotes, giving for example "ConnName"
                ' "<minute start>"; the minute start is turned into text with the current
                ' culture's date format.
                procSendEventsOut.StartInfo.Arguments = """" & oSettings.ServiceDefaultConnection & """ """ & StartOfHour & """"
                WriteLog(pMyProc, "", "Calling External EXE: " & procSendEventsOut.StartInfo.Arguments, False, "", "Verbose", 6056)
                procSendEventsOut.Start()
            Else
                WriteLog(pMyProc, "", "No Executables Need to Be Triggered", False, "", "Verbose", 6055, oSettings.EnableServiceTimerLogging)
            End If

            ' Maintenance pass: it runs on the first tick at or after nextHour. Each step has its
            ' own Try, so one failing step does not skip the others.
            If Date.Now >= nextHour Then
                Try
                    ' Re-adds the foreign key from RecurrenceInfo to SchedulerData; FixConstraint
                    ' logs its own SQL errors, so this Catch only sees failures outside that.
                    FixConstraint()
                Catch ex As Exception
                    WriteLog(pMyProc, "", String.Format("Added variable constraint due to: {0} ", ex.Message), False, "", "Verbose", 6076, oSettings.EnableServiceTimerLogging)
                End Try
                Try
                    ' Errors escaping the script cleanup are ignored here; errors for single files
                    ' are logged inside it.
                    RemoveOldScirptsFolder()
                Catch ex As Exception

                End Try

                ' The next due time is 24 hours after the current minute, so the pass stays at
                ' roughly the same minute each day while the service runs.
                nextHour = New DateTime(Date.Now.Year, Date.Now.Month, Date.Now.Day, Date.Now.Hour, Date.Now.Minute, 0).AddHours(24)

                WriteLog(pMyProc, "", String.Format("Number of events {0} Trimming data historical data to {1}.", cSharedEventData.DataStorage.Appointments.Items.Count, oSettings.SchedulerHistoricalDataRetention), False, "", "Verbose", 6068, oSettings.EnableServiceTimerLogging)
                Try
                    ' Trims every appointment in the storage, not only the current minute's. Each
                    ' history list is read back, replaced by an empty list if missing, filtered by
                    ' retention, and written back through SetCustomField, so SQL mode stores bytes
                    ' again.
                    For Each app As Appointment In cSharedEventData.DataStorage.Appointments.Items
                        Dim CAppsIDs As List(Of String) = cSchedulerModel.ReadCustomField(app.CustomFields("CAppsIDs"))
                        If CAppsIDs Is Nothing Then
                            CAppsIDs = New List(Of String)
                        End If
                        WriteLog(pMyProc, "", String.Format("Event {0} CAppsID Size {1}", app.Subject, CAppsIDs.Count), False, "", "Verbose", 6069, oSettings.EnableServiceTimerLogging)

                        app.CustomFields("CAppsIDs") = SetCustomField(RemoveOldHistoricate(app.Subject, CAppsIDs))

                        ' VAppsIDs hold plain dates, so the Date overload of RemoveOldHistoricate
                        ' is chosen here.
                        Dim VAppsIDs As List(Of Date) = cSchedulerModel.ReadCustomField(app.CustomFields("VAppsIDs"))
                        If VAppsIDs Is Nothing Then
                            VAppsIDs = New List(Of Date)
                        End If
                        WriteLog(pMyProc, "", String.Format("Event {0} VAppsIDs Size {1}", app.Subject, VAppsIDs.Count), False, "", "Verbose", 6069, oSettings.EnableServiceTimerLogging)
                        app.CustomFields("VAppsIDs") = SetCustomField(RemoveOldHistoricate(app.Subject, VAppsIDs))
                    Next
                Catch ex As Exception
                    WriteLog(pMyProc, "", "Error during RemoveOldHistoricate: " & ex.Message, False, "", "Error", 6070, True)
                End Try

            Else
                ' Logged on every tick that is not a maintenance tick, subject to the
                ' timer-logging flag.
                WriteLog(pMyProc, "", String.Format("Will trim historical when it hits next hour {0}.", nextHour), False, "", "Verbose", 6073, oSettings.EnableServiceTimerLogging)
            End If


            ' Re-arms the timer from the time the work finished, not from the previous target. A
            ' tick that overran a boundary therefore skips that minute instead of firing twice;
            ' for example, work ending at 10:17:05 sets the next tick for 10:18:00, so minute
            ' 10:17 is never processed.
            Dim TimeToSecondstoRun As DateTime = New DateTime(Date.Now.Year, Date.Now.Month, Date.Now.Day, Date.Now.Hour, Date.Now.Minute, 0).AddMinutes(1)
            Dim timeTargetTimer As New DevExpress.XtraScheduler.TimeInterval(Date.Now, TimeToSecondstoRun)

            MyTimer.Interval = timeTargetTimer.Duration.TotalMilliseconds

            WriteLog(pMyProc, "", "Next Timer Fire Time: " & TimeToSecondstoRun.ToString, False, "", "Verbose", 6059, oSettings.EnableServiceTimerLogging)
            MyTimer.Start()

            ' The per-tick storage and control are released after the timer restarts, and the
            ' forced collection then frees their memory before the next minute.
            Mydata.Dispose()
            cSharedEventData.Dispose()
            System.GC.Collect()

        Catch ex As Exception
            ' Failure path: log the error, re-arm the timer exactly as the normal path does, and
            ' try the SQL repairs for null-reference style messages.
            WriteLog(pMyProc, "", "Error in the Service: " & ex.Message, False, "", "Error", 6052, True)
            ' Fail to fix or start the services.  All we can do is kill the processes and try again.
            Dim MyTimer As Timers.Timer = CType(sender, Timers.Timer)
            Try
                Dim TimeToSecondstoRun = New DateTime(Date.Now.Year, Date.Now.Month, Date.Now.Day, Date.Now.Hour, Date.Now.Minute, 0).AddMinutes(1)

                Dim timeTargetTimer As New DevExpress.XtraScheduler.TimeInterval(Date.Now, TimeToSecondstoRun)
                MyTimer.Interval = timeTargetTimer.Duration.TotalMilliseconds

                WriteLog(pMyProc, "", "Next Timer Fire Time: " & TimeToSecondstoRun.ToString, False, "", "Verbose", 6059, oSettings.EnableServiceTimerLogging)

                MyTimer.Start()
            Catch e2 As Exception
                WriteLog(pMyProc, "", "Error in the Service (Double Catch): " & ex.Message, False, "", "Error", 6060, True)
            End Try
            Try
                ' The repair is chosen by message text, so it only runs when the exception message
                ' contains that English phrase; both repair steps act only in SQL mode.
                If ex.Message.Contains("Object reference") Then
                    FixConstraint()
                    CheckForUpdates()
                End If
            Catch e2 As Exception
                ' Logs the message of the original exception, not that of e2.
                WriteLog(pMyProc, "", "Error in the Service Fix Attempt (Triple Catch): " & ex.Message, False, "", "Error", 6178, True)
            End Try

        End Try

    End Sub

    ''' <summary>
    ''' Builds a new Simple3Des with the given key on every call and returns its decryption of the
    ''' text.
    ''' </summary>
    Private Function DecryptData(ByVal stringToDecrypt As String, ByVal key As String) As String
        Dim des As Simple3Des = New Simple3Des(key)
        Return des.DecryptData(stringToDecrypt)
    End Function

    ''' <summary>
    ''' Reads a connection profile named ProfileName from the profiles directory, one pipe-delimited
    ''' line per setting, with the name in the second field and the encrypted value in the third.
    ''' Unknown names are ignored. Any failure, such as a missing file or a short line, returns a
    ''' new empty SchedulerConnectionModel instead of throwing.
    ''' </summary>
    Private Function GetSchedulerConnectionData(ByVal ProfileName As String) As SchedulerConnectionModel

        Try
            Dim newProfile = New SchedulerConnectionModel
            Dim connList As String() = File.ReadAllLines(oSettings.ProfilesDirectory & "\" & ProfileName & ".Connection")
            Dim CurrentMachineName As String = System.Environment.MachineName
            For i As Integer = 0 To connList.Count - 1
                Dim swVariable() As String = Split(connList(i), "|")
                Select Case swVariable(1)

                    Case "Server"
                        ' Every value uses the same key: the current machine name followed by a
                        ' fixed suffix, so the key changes whenever the machine name changes.
                        newProfile.Server = DecryptData(swVariable(2), CurrentMachineName & "KEY_SUFFIX_PLACEHOLDER")
                    Case "Database"
                        newProfile.Database = DecryptData(swVariable(2), CurrentMachineName & "KEY_SUFFIX_PLACEHOLDER")
                    Case "UserName"
                        newProfile.UserName = DecryptData(swVariable(2), CurrentMachineName & "KEY_SUFFIX_PLACEHOLDER")
                    Case "Password"
                        newProfile.Password = DecryptData(swVariable(2), CurrentMachineName & "KEY_SUFFIX_PLACEHOLDER")
                    Case "TrustedConnection"
                        ' Flag settings are decrypted and then passed to CBool, so the decrypted
                        ' text must read as a Boolean or the whole profile falls back to an empty
                        ' one.
                        newProfile.Trusted = CBool(DecryptData(swVariable(2), CurrentMachineName & "KEY_SUFFIX_PLACEHOLDER"))
                    Case "TLSSSLing"
                        newProfile.TLSSSL = CBool(DecryptData(swVariable(2), CurrentMachineName & "KEY_SUFFIX_PLACEHOLDER"))
                    Case "Encrypt"
                        newProfile.Encrypted = CBool(DecryptData(swVariable(2), CurrentMachineName & "KEY_SUFFIX_PLACEHOLDER"))
                    Case "TrustServerCertificate"
                        newProfile.TrustServerCertificate = CBool(DecryptData(swVariable(2), CurrentMachineName & "KEY_SUFFIX_PLACEHOLDER"))
                End Select
            Next

            ' A server written as host:port is split. Example: dbhost:1433 gives Server dbhost and
            ' Port 1433; a value with more colons keeps only the first two parts.
            If newProfile.Server.Contains(":") Then
                Dim res() = Split(newProfile.Server, ":")
                If res.Count > 1 Then
                    newProfile.Server = res(0)
                    newProfile.Port = res(1)
                End If
            End If

            Return newProfile

        Catch ex As Exception

        End Try

        Return New SchedulerConnectionModel


    End Function

    ''' <summary>
    ''' In SQL mode only, deletes .sql files in the Scripts folder under ServiceCalendarLocation
    ''' whose age since creation reaches the retention in days. Example with retention 7: a file
    ''' created 7 days 3 hours ago has Days 7 and is deleted, while one 6 days 23 hours old is kept.
    ''' The history trimming keeps items that are exactly at the limit, but files at the limit are
    ''' deleted.
    ''' </summary>
    Private Sub RemoveOldScirptsFolder()
        If oSettings.SchedulerUseSQL Then
            Dim sScriptfolderLocation As String = oSettings.ServiceCalendarLocation & "Scripts"
            WriteLog(pMyProc, "", "Running Remove Old Scripts Folder.", False, "", "Verbose", 6077, oSettings.EnableServiceTimerLogging)

            If Directory.Exists(sScriptfolderLocation) Then
                Dim Files() As String = Directory.GetFiles(sScriptfolderLocation, "*.sql")
                ' Now is read once, so every file is aged against the same instant.
                Dim currentTime As DateTime = Date.Now
                For Each sFileName As String In Files
                    Dim fileAge As Integer
                    Try
                        Dim createTime As DateTime = System.IO.File.GetCreationTime(sFileName)
                        Dim TimeAge = currentTime.Subtract(createTime)
                        fileAge = TimeAge.Days
                        If fileAge >= oSettings.SchedulerHistoricalDataRetention Then
                            System.IO.File.Delete(sFileName)
                        End If
                    Catch ex As Exception
                        ' A file that cannot be read or deleted is logged, and the loop goes on
                        ' with the next one.
                        WriteLog(pMyProc, "", String.Format("Error Remoiving Old Scripts Data for {0}", ex.Message), False, "", "Error", 6078, oSettings.EnableServiceTimerLogging)
                    End Try
                Next
                WriteLog(pMyProc, "", "Done Remove Old Scripts Files.", False, "", "Verbose", 6079, oSettings.EnableServiceTimerLogging)
            End If

        End If
    End Sub

    ''' <summary>
    ''' In SQL mode, connects with the scheduler profile and adds an ON DELETE CASCADE foreign key
    ''' from RecurrenceInfo.AppointmentId to SchedulerData, so deleting an appointment row also
    ''' removes its recurrence rows. If a constraint with that name already exists, the statement
    ''' fails and the failure is only logged.
    ''' </summary>
    Private Sub FixConstraint()
        If oSettings.SchedulerUseSQL Then

            WriteLog(pMyProc, "", "Running FixConstraint.", False, "", "Verbose", 6075, oSettings.EnableServiceTimerLogging)

            Dim sqlProfileConnected As SchedulerConnectionModel = GetSchedulerConnectionData(oSettings.SchedulerConnection)
            Dim ConnectionString As String
            ' Trusted profiles use Windows authentication; the others go through
            ' SqlConnectionStringBuilder with user, password and an application name.
            If sqlProfileConnected.Trusted Then
                ConnectionString = "Data Source=" & sqlProfileConnected.Server & ";Initial Catalog=" & sqlProfileConnected.Database & ";Integrated Security=True"
            Else
                ConnectionString = (New SqlConnectionStringBuilder With {.UserID = sqlProfileConnected.UserName, .Password = sqlProfileConnected.Password, .InitialCatalog = sqlProfileConnected.Database, .DataSource = sqlProfileConnected.Server, .ApplicationName = "AutoScheduler"}).ConnectionString
            End If

            ' The encryption flags are appended as extra keywords after the base string.
            If sqlProfileConnected.Encrypted Then
                ConnectionString = ConnectionString & ";Encrypt=True"
            End If

            If sqlProfileConnected.TrustServerCertificate Then
                ConnectionString = ConnectionString & ";TrustServerCertificate=True"
            End If

            Dim SchedulerDatabase As String = sqlProfileConnected.Database
            ' An empty database name falls back to a fixed default, so the USE statement below
            ' still names a database.
            If SchedulerDatabase = "" Then
                SchedulerDatabase = "VisualDatabaseMaker"
            End If

            '' IF the Data Folder doesn't exist, create it!
            If Not (Directory.Exists(oSettings.ServiceCalendarLocation & "Scripts")) Then
                Directory.CreateDirectory(oSettings.ServiceCalendarLocation & "Scripts")
            End If

            Dim ScriptFilesDir As String
            ScriptFilesDir = oSettings.ServiceCalendarLocation & "Scripts"
            Dim sql_command As String
            ' The leading line is a T-SQL comment. The database name is bracket-quoted with any ]
            ' doubled, so a]b becomes [a]]b] and cannot end the identifier early. The batch
            ' switches database, adds the key, then enables checking of it.
            sql_command = "-- Drop Constraint script folder: " & ScriptFilesDir & "\" & SchedulerDatabase & "
Use [" & SchedulerDatabase.Replace("]", "]]") & "];
ALTER TABLE [dbo].[RecurrenceInfo]
ADD  CONSTRAINT [FK_RecurrenceInfo_SchedulerData] FOREIGN KEY([AppointmentId])
REFERENCES [dbo].[SchedulerData] ([AppointmentId]) ON DELETE CASCADE

ALTER TABLE [dbo].[RecurrenceInfo] CHECK CONSTRAINT [FK_RecurrenceInfo_SchedulerData]"
            ' The Using closes the connection even when the command throws; the inner Catch logs
            ' open and execute failures alike under the same message.
            Using connection As SqlConnection = New SqlConnection(ConnectionString)
                Try
                    connection.Open()
                    Using command As SqlCommand = New SqlCommand(sql_command, connection)
                        command.ExecuteNonQuery()
                        WriteLog(pMyProc, "", "Ran FixConstraint", False, "", "Verbose", 6076, oSettings.EnableServiceTimerLogging)

                    End Using
                Catch ex As Exception
                    WriteLog(pMyProc, "", String.Format("UnAuthorized Access {0}", ex.Message), False, "", "Error", 6074, oSettings.EnableServiceTimerLogging)
                End Try

            End Using

        End If

    End Sub
    ''' <summary>
    ''' SQL-mode helper reached only from the tick's failure path. It builds the same connection
    ''' string as FixConstraint and tries to create a stored procedure, CheckForUpdates, that lists
    ''' Updates rows with UPerform '0' by ascending UID; it does not run that procedure. When the
    ''' procedure already exists, the CREATE fails and the failure is logged.
    ''' </summary>
    Private Sub CheckForUpdates()
        If oSettings.SchedulerUseSQL Then

            WriteLog(pMyProc, "", "Running CheckForUpdates.", False, "", "Verbose", 6175, oSettings.EnableServiceTimerLogging)

            Dim sqlProfileConnected As SchedulerConnectionModel = GetSchedulerConnectionData(oSettings.SchedulerConnection)
            Dim ConnectionString As String
            If sqlProfileConnected.Trusted Then
                ConnectionString = "Data Source=" & sqlProfileConnected.Server & ";Initial Catalog=" & sqlProfileConnected.Database & ";Integrated Security=True"
            Else
                ConnectionString = (New SqlConnectionStringBuilder With {.UserID = sqlProfileConnected.UserName, .Password = sqlProfileConnected.Password, .InitialCatalog = sqlProfileConnected.Database, .DataSource = sqlProfileConnected.Server, .ApplicationName = "AutoScheduler"}).ConnectionString
            End If

            If sqlProfileConnected.Encrypted Then
                ConnectionString = ConnectionString & ";Encrypt=True"
            End If

            If sqlProfileConnected.TrustServerCertificate Then
                ConnectionString = ConnectionString & ";TrustServerCertificate=True"
            End If

            Dim SchedulerDatabase As String = sqlProfileConnected.Database
            If SchedulerDatabase = "" Then
                SchedulerDatabase = "VisualDatabaseMaker"
            End If

            Dim sqlNonQueryText As String
            ' CREATE PROCEDURE has to be the only statement in its batch, so this text is sent on
            ' its own.
            sqlNonQueryText = "CREATE PROCEDURE [dbo].[CheckForUpdates]
AS 

select UVerNumber, UVerDescription 
from Updates 
where UPerform = '0' order by UID asc
"

            Using connection As SqlConnection = New SqlConnection(ConnectionString)
                Try
                    connection.Open()
                    Using command As SqlCommand = New SqlCommand(sqlNonQueryText, connection)
                        command.ExecuteNonQuery()
                        WriteLog(pMyProc, "", "Ran CheckForUpdates", False, "", "Verbose", 6176, oSettings.EnableServiceTimerLogging)

                    End Using
                Catch ex As Exception
                    WriteLog(pMyProc, "", String.Format("Error Ran CheckForUpdates {0}", ex.Message), False, "", "Error", 6177, oSettings.EnableServiceTimerLogging)
                End Try

            End Using

        End If

    End Sub

    ''' <summary>
    ''' True when any date in the appointment's Readonly list falls within its Start..End, both ends
    ''' included. Example: for 10:00 to 11:00, a read-only date of 11:00 counts and 11:01 does not.
    ''' The field is used directly as a list of dates, and any exception, including a failed
    ''' conversion, yields False.
    ''' </summary>
    Private Function isReadOnlyAppointment(ByVal dApp As DevExpress.XtraScheduler.Appointment) As Boolean
        Try
            If dApp Is Nothing Then
                Return False
            End If

            If dApp.CustomFields("Readonly") Is Nothing Then
                Return False
            End If
            Dim CAppsIDs As List(Of Date) = dApp.CustomFields("Readonly")
            For js As Integer = 0 To CAppsIDs.Count - 1

                If CAppsIDs(js) <= dApp.End Then
                    If CAppsIDs(js) >= dApp.Start Then
                        Return True
                    End If
                End If
            Next
        Catch ex As Exception

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Variant for occurrences: the read-only dates come from dApp, the pattern, after
    ''' ReadCustomField converts them, while the window is the Start and End of AppRecColl, the
    ''' occurrence. Errors also yield False.
    ''' </summary>
    Private Function isReadOnlyAppointment(ByVal dApp As DevExpress.XtraScheduler.Appointment, ByVal AppRecColl As DevExpress.XtraScheduler.Appointment) As Boolean
        Try
            If dApp Is Nothing Then
                Return False
            End If

            If cSchedulerModel.ReadCustomField(dApp.CustomFields("Readonly")) Is Nothing Then
                Return False
            End If
            Dim CAppsIDs As List(Of Date) = cSchedulerModel.ReadCustomField(dApp.CustomFields("Readonly"))
            For js As Integer = 0 To CAppsIDs.Count - 1
                If CAppsIDs(js) <= AppRecColl.End Then
                    If CAppsIDs(js) >= AppRecColl.Start Then
                        Return True
                    End If
                End If
            Next
        Catch ex As Exception
        End Try

        Return False

    End Function



    ''' <summary>
    ''' Returns the last day of dDate's month at midnight. Example: a mid-April date gives April 1,
    ''' then May 1, then April 30; February gives the 28th or 29th as the year requires.
    ''' </summary>
    Private Function GetLastDayOfMonth(ByVal dDate As DateTime) As DateTime
        'set return value to the last day of the month
        'for any date passed in to the method

        'create a datetime variable set to the first day of the passed in date's month
        Dim fLastDayOfMonth As DateTime = New DateTime(dDate.Year, dDate.Month, 1)
        'overshoot the date by a month
        fLastDayOfMonth = fLastDayOfMonth.AddMonths(1)
        'remove all of the days in the next month
        'to get bumped down to the last day of the
        'previous month
        fLastDayOfMonth = fLastDayOfMonth.AddDays(-fLastDayOfMonth.Day)
        'return the last day of the month
        Return fLastDayOfMonth
    End Function

    ''' <summary>
    ''' Called once from OnStart; a failure leaves both values at zero, and the count is not
    ''' refreshed later.
    ''' </summary>
    Public Sub SetProcessID()
        Try
            pMyProc = Process.GetCurrentProcess.Id
            Dim processlistR() As Process = Process.GetProcessesByName("ResizeSovereign")
            Dim processlistH() As Process = Process.GetProcessesByName("MonitorEvents")
            pTotalApps = processlistR.Count + processlistH.Count
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Central logger. Nothing is written when WriteLogs is False, which is how callers tie routine
    ''' entries to EnableServiceTimerLogging while errors pass True. Each record goes to a per-day
    ''' text file and, if WriteLogsToEvents is set, also to the event log. Every exception is
    ''' swallowed, so logging cannot stop the service.
    ''' </summary>
    Public Sub WriteLog(ProcessID As Integer, Job As String, Message As String, ASError As Boolean, Location As String, Type As String, ID As Integer, Optional ByVal WriteLogs As Boolean = True)
        Dim Eventtype As EventLogEntryType
        Try
            If WriteLogs = True Then
                ' If the LogsDirectory directory doesn't exist, create it.
                If Not (Directory.Exists(oSettings.LogsDirectory)) Then
                    Directory.CreateDirectory(oSettings.LogsDirectory)
                End If

                ' Carriage returns are removed from the message before it is placed in the record.
                Message = Message.Replace(Chr(13), "")
                Dim OutMsg As String = ""
                Dim MsgTxt As String = ""
                MsgTxt = "Type: " & Type & ", Version: " & My.Application.Info.Version.ToString & ", "
                MsgTxt = MsgTxt & "Service: SchedulerService, "
                Dim myproc As Process = Process.GetCurrentProcess
                MsgTxt = MsgTxt & "ProcessID: " & ProcessID & ", "
                MsgTxt = MsgTxt & "Total Apps: " & pTotalApps & ", "

                ' Byte counts are divided twice by 1024 and rounded, so 536,870,912 bytes shows as
                ' 512.
                MsgTxt = MsgTxt & "Memory MB: " & Math.Round(myproc.WorkingSet64 / 1024 / 1024) & ", "
                MsgTxt = MsgTxt & "Available Memory MB: " & Math.Round(My.Computer.Info.AvailablePhysicalMemory / 1024 / 1024) & ", "
                MsgTxt = MsgTxt & "Total Physcial Memory MB: " & Math.Round(My.Computer.Info.TotalPhysicalMemory / 1024 / 1024) & ", "
                MsgTxt = MsgTxt & "Running as: " & System.Environment.UserName & ", "
                MsgTxt = MsgTxt & "Running on: " & System.Environment.MachineName & ", "
                MsgTxt = MsgTxt & "Message ID: " & ID & ", "
                MsgTxt = MsgTxt & "Message: " & OutMsg
                MsgTxt = MsgTxt & vbCrLf
                ' Only these four type strings add the message text; any other type writes the
                ' header without it.
                Select Case Type
                    Case "Error"
                        MsgTxt = MsgTxt & "Message: " & Message
                        If Not Location = "" Then
                            MsgTxt = MsgTxt & ", Location: " & Location
                        End If
                    Case "Verbose"
                        MsgTxt = MsgTxt & "Message: " & Message
                    Case "Audit"
                        MsgTxt = MsgTxt & "Message: " & Message
                    Case "Warning"
                        MsgTxt = MsgTxt & "Message: " & Message
                End Select
                ' Write to the log file by opening a file stream and writing to it using a stream writer.
                Dim fLogFile As New FileStream(oSettings.LogsDirectory & "\SchedulerServiceLog" & Date.Now.Date.ToString("MM_dd_yyyy") & ".txt", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                Dim swWriter As New StreamWriter(fLogFile)
                ' Records are separated by the <EOR /> marker, not by a newline, and each starts
                ' with the local time.
                swWriter.Write(Date.Now & ", " & MsgTxt & "<EOR />")
                swWriter.Close()
                If oSettings.WriteLogsToEvents Then

                    Try

                        Dim ServiceLogName As String
                        ' Creating an event source needs administrative rights; when that or the
                        ' write fails, the Catch below logs the failure to the file.
                        If Not EventLog.SourceExists("SchedulerService") Then  ' Check to see if the ServerLog source exists, if not create it.
                            ServiceLogName = "NORNEVEX Scheduler"    '' Create the ServerLog
                            Dim EventSourceObject As New EventSourceCreationData("SchedulerService", ServiceLogName)
                            EventLog.CreateEventSource(EventSourceObject)
                        End If
                        Select Case Type
                            Case "Audit"
                                Eventtype = EventLogEntryType.SuccessAudit
                            Case "Error"
                                Eventtype = EventLogEntryType.Error
                            Case "Verbose"
                                Eventtype = EventLogEntryType.Information
                            Case "Warning"
                                Eventtype = EventLogEntryType.Warning
                        End Select

                        WriteEvent(ProcessID, Job, Message, ASError, Location, Eventtype, ID)
                    Catch ex As Exception
                        ' Guard against recursion: the failure is logged with ID 6860, and a
                        ' failure while writing that entry is not logged again, so the chain stops
                        ' after one extra record.
                        If ID <> 6860 Then WriteLog(ProcessID, "", "Error during Write Event to System: " & ex.Message, False, "", "Error", 6860, True)
                    End Try
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes one event log entry. The message repeats version, process and user details; Error and
    ''' FailureAudit entries get a labeled message and location, and the other types append the
    ''' message after a blank line. Errors are swallowed.
    ''' </summary>
    Public Sub WriteEvent(ProcessID As Integer, Job As String, Message As String, ASError As Boolean, Location As String, Type As EventLogEntryType, ID As Integer)
        Try
            Dim ServiceLogSource As String
            ServiceLogSource = ""
            ' The source is SchedulerService during pre-installation, WatchdogService when
            ' ServiceName is SchedulerService, and an empty string otherwise.
            If ProjectInstaller.Stage = "PreInstallation" Then
                ServiceLogSource = "SchedulerService"
            Else
                Select Case ServiceName
                    Case "SchedulerService"
                        ServiceLogSource = "WatchdogService"
                End Select
            End If

            Dim OutMsg As String = ""
            Dim ServiceLogName As String
            ServiceLogName = "NORNEVEX Scheduler"
            Dim MsgTxt As String = ""
            Dim strComp As String = System.Environment.MachineName

            MsgTxt = "Version: " & My.Application.Info.Version.ToString & vbCrLf

            MsgTxt = MsgTxt & "ProcessID: " & ProcessID & vbCrLf
            MsgTxt = MsgTxt & "Total Apps: " & pTotalApps & vbCrLf
            MsgTxt = MsgTxt & "Running as: " & System.Environment.UserName & vbCrLf
            MsgTxt = MsgTxt & "Message: " & OutMsg & vbCrLf

            If Not Job = "" Then
                MsgTxt = MsgTxt & "Job Name: " & Job & vbCrLf
            End If
            Select Case Type
                Case EventLogEntryType.Error
                    MsgTxt = MsgTxt & "Message: " & Message & vbCrLf
                    If Not Location = "" Then
                        MsgTxt = MsgTxt & "Location: " & Location & vbCrLf
                    End If
                Case EventLogEntryType.FailureAudit
                    MsgTxt = MsgTxt & "Message: " & Message & vbCrLf
                    If Not Location = "" Then
                        MsgTxt = MsgTxt & "Location: " & Location & vbCrLf
                    End If
                Case EventLogEntryType.Information
                    MsgTxt = MsgTxt & vbCrLf & Message
                Case EventLogEntryType.SuccessAudit
                    MsgTxt = MsgTxt & vbCrLf & Message
                Case EventLogEntryType.Warning
                    MsgTxt = MsgTxt & vbCrLf & Message
            End Select
            ' The log, machine and source chosen above are passed to EventLog, and ID becomes the
            ' entry's event ID.
            Dim ServerLog As New EventLog(ServiceLogName, strComp, ServiceLogSource)
            ServerLog.WriteEntry(MsgTxt, Type, ID)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Parses a pipe-delimited settings file into the given Settings object; the parameter shadows
    ''' the field of the same name, and OnStart passes that field. Each line is split on |, the
    ''' second field selects a setting and the third is its value; unknown names are ignored.
    ''' </summary>
    Private Sub FileToSettings(ByVal oSettings As Settings, ByVal fPath As String)
        Dim i As Integer
        If File.Exists(fPath) Then
            Try
                Dim fileReader() As String
                fileReader = File.ReadAllLines(fPath)
                ' The loop reads fileReader(i + 1), so the first line is never parsed and the last
                ' one is. Example: a three-line file parses lines two and three.
                Do While i < fileReader.Count - 1
                    Dim swVariable() As String = Split(fileReader(i + 1), "|")
                    ' The first exception, such as a line without a third field or a value CBool
                    ' or CInt cannot convert, ends parsing. Settings set before it keep their
                    ' values, and the rest keep their defaults.
                    Select Case swVariable(1)
                        Case "ImpliedandOption"
                            If swVariable(2) = "1" Then
                                oSettings.ImpliedandOption = True
                            Else
                                oSettings.ImpliedandOption = False
                            End If
                        Case "ManageMedOption"
                            oSettings.ManageMedOption = swVariable(2)
                        Case "NLSDates"
                            oSettings.NLSDates = CBool(swVariable(2))
                        Case "CSG"
                            oSettings.CSG = CBool(swVariable(2))
                        Case "CSS"
                            oSettings.CSS = CBool(swVariable(2))
                        Case "CompanyID"
                            oSettings.CompanyID = swVariable(2)
                        Case "SpecialCharacterSupport"
                            oSettings.SpecialCharacterSupport = CBool(swVariable(2))
                        Case "SCSBrackets"
                            oSettings.SCSBrackets = CBool(swVariable(2))
                        Case "SmartFiltering"
                            oSettings.SmartFiltering = CBool(swVariable(2))
                        Case "MaxListSize"
                            oSettings.MaxListSize = CInt(swVariable(2))
                        Case "BestFitAllOnSearch"
                            oSettings.BestFitAllOnSearch = CBool(swVariable(2))
                        Case "DefaultViewDirectoryRaw"
                            ' Empty directory values fall back to a subfolder of MyDoc; a
                            ' non-empty value is used as given.
                            If swVariable(2) = "" Then
                                oSettings.DefaultViewDirectoryRaw = oSettings.MyDoc & "\Results"
                            Else
                                oSettings.DefaultViewDirectoryRaw = swVariable(2)
                            End If
                        Case "DefaultDashboardDirectoryRaw"
                            If swVariable(2) = "" Then
                                oSettings.DefaultDashboardDirectoryRaw = oSettings.MyDoc & "\Dashboards"
                            Else
                                oSettings.DefaultDashboardDirectoryRaw = swVariable(2)
                            End If
                        Case "DefaultFormulasDirectoryRaw"
                            If swVariable(2) = "" Then
                                oSettings.DefaultFormulasDirectoryRaw = oSettings.MyDoc & "\Formulas"
                            Else
                                oSettings.DefaultFormulasDirectoryRaw = swVariable(2)
                            End If
                        Case "DefaultFormatDirectoryRaw"
                            If swVariable(2) = "" Then
                                oSettings.DefaultFormatDirectoryRaw = oSettings.MyDoc & "\Formats"
                            Else
                                oSettings.DefaultFormatDirectoryRaw = swVariable(2)
                            End If
                        Case "AutoSchedulerDirectoryRaw"
                            If swVariable(2) = "" Then
                                oSettings.AutoSchedulerDirectoryRaw = oSettings.MyDoc & "\AutoScheduler"
                            Else
                                oSettings.AutoSchedulerDirectoryRaw = swVariable(2)
                            End If
                        Case "LinkingDirectoryRaw"
                            If swVariable(2) = "" Then
                                oSettings.LinkingDirectoryRaw = oSettings.MyDoc & "\Links"
                            Else
                                oSettings.LinkingDirectoryRaw = swVariable(2)
                            End If
                        Case "ListsDirectoryRaw"
                            If swVariable(2) = "" Then
                                oSettings.ListsDirectoryRaw = oSettings.MyDoc & "\Lists"
                            Else
                                oSettings.ListsDirectoryRaw = swVariable(2)
                            End If
                        Case "ProfilesDirectoryRaw"
                            If swVariable(2) = "" Then
                                oSettings.ProfilesDirectoryRaw = oSettings.MyDoc & "\Profiles"
                            Else
                                oSettings.ProfilesDirectoryRaw = swVariable(2)
                            End If
                        Case "LogsDirectoryRaw"
                            If swVariable(2) = "" Then
                                oSettings.LogsDirectoryRaw = oSettings.MyDoc & "\Logs"
                            Else
                                oSettings.LogsDirectoryRaw = swVariable(2)
                            End If
                        Case "FavoriteTablesDirectoryRaw"
                            If swVariable(2) = "" Then
                                oSettings.FavoriteTablesDirectoryRaw = oSettings.MyDoc & "\Favorite Tables"
                            Else
                                oSettings.FavoriteTablesDirectoryRaw = swVariable(2)
                            End If
                        Case "InsightsDirectoryRaw"
                            If swVariable(2) = "" Then
                                oSettings.InsightsDirectoryRaw = oSettings.MyDoc & "\Insights"
                            Else
                                oSettings.InsightsDirectoryRaw = swVariable(2)
                            End If
                        Case "CalendarLocationRaw"
                            If swVariable(2) = "" Then
                                oSettings.CalendarLocationRaw = oSettings.MyDoc
                            Else
                                oSettings.CalendarLocationRaw = swVariable(2)
                            End If
                        Case "LoadInsights"
                            oSettings.LoadInsights = CBool(swVariable(2))
                        Case "InsightsLayoutDirectoryRaw"
                            If swVariable(2) = "" Then
                                oSettings.InsightsLayoutDirectoryRaw = oSettings.MyDoc & "\Insights"
                            Else
                                oSettings.InsightsLayoutDirectoryRaw = swVariable(2)
                            End If
                        Case "DefaultInsightsLayoutFileRaw"
                            If swVariable(2) = "" Then
                                oSettings.DefaultInsightsLayoutFileRaw = oSettings.MyDoc & "\Insights"
                            Else
                                oSettings.DefaultInsightsLayoutFileRaw = swVariable(2)
                            End If
                        Case "TemplatesDirectoryRaw"
                            If swVariable(2) = "" Then
                                oSettings.TemplatesDirectoryRaw = oSettings.MyDoc & "\Templates"
                            Else
                                oSettings.TemplatesDirectoryRaw = swVariable(2)
                            End If
                        Case "MapsDirectoryRaw"
                            If swVariable(2) = "" Then
                                oSettings.MapsDirectoryRaw = oSettings.MyDoc & "\Logs"
                            Else
                                oSettings.MapsDirectoryRaw = swVariable(2)
                            End If
                        Case "WebOptionsFile"
                            oSettings.WebOptionsFile = swVariable(2)
                        Case "PersistentConnection"
                            oSettings.PersistentConnection = CBool(swVariable(2))
                        Case "IsSiteLicense"
                            oSettings.IsSiteLicense = CBool(swVariable(2))
                        Case "LoggingLevel"
                            Select Case swVariable(2)
                                Case "Maximum"
                                    swVariable(2) = "LoggingLevels.Maximum"
                            End Select
                        Case "VerboseLogging"
                            If swVariable(2) = "1" Then
                                oSettings.VerboseLogging = True
                            Else
                                oSettings.VerboseLogging = False
                            End If
                        Case "UpdatesAvailable"
                            oSettings.UpdateAvailable = CBool(swVariable(2))
                        Case "UpdatesDirectoryRaw"
                            oSettings.UpdatesDirectoryRaw = swVariable(2)
                        Case "AutoComplete"
                            oSettings.AutoComplete = CBool(swVariable(2))
                        Case "AdvQueryFilterType"
                            oSettings.AdvQueryFilterType = swVariable(2)
                        Case "QueryDelay"
                            oSettings.QueryDelay = CInt(swVariable(2))
                        Case "UseChartWizard"
                            oSettings.UseChartWizard = CBool(swVariable(2))
                        ' Both spellings of this key, here and in the next case, are accepted and
                        ' set the same setting.
                        Case "IdleTimeOut"

                            oSettings.IdleTimeOut = CInt(swVariable(2))

                        Case "IdleTimeout"
                            oSettings.IdleTimeOut = CInt(swVariable(2))
                        Case "WriteLogsToEvents"
                            oSettings.WriteLogsToEvents = CBool(swVariable(2))
                        Case "SQLDatabase"
                            oSettings.SQLDatabase = swVariable(2)
                        Case "DefaultConnection"
                            oSettings.DefaultConnection = swVariable(2)
                        Case "LoadAllConnections"
                            oSettings.LoadAllConnections = CBool(swVariable(2))
                        Case "WriteHeartBeat"
                            oSettings.WriteHeartBeat = CBool(swVariable(2))
                        Case "HeartbeatDuration"
                            oSettings.HeartbeatDuration = CInt(swVariable(2))
                        Case "ConnectionAttemptLimit"
                            oSettings.ConnectionAttemptLimit = CInt(swVariable(2))
                        Case "DisplayCommunity"
                            oSettings.DisplayCommunity = CBool(swVariable(2))
                        Case "Promotion"
                            oSettings.Promotion = swVariable(2)
                        Case "CommandTablesDirectoryRaw"
                            oSettings.CommandTablesDirectoryRaw = swVariable(2)
                        Case "ServiceCalendarlocation"
                            oSettings.ServiceCalendarlocationRaw = swVariable(2)
                        Case "ServiceDefaultConnection"
                            oSettings.ServiceDefaultConnection = swVariable(2)
                        ' The file's SchedulerCustomLogging key controls
                        ' EnableServiceTimerLogging, the flag most routine WriteLog calls pass.
                        Case "SchedulerCustomLogging"
                            oSettings.EnableServiceTimerLogging = CBool(swVariable(2))
                        Case "SchedulerConnection"
                            oSettings.SchedulerConnection = swVariable(2)
                        Case "SchedulerUseSQL"
                            oSettings.SchedulerUseSQL = CBool(swVariable(2))
                        Case "SchedulerHistoricalDataRetention"
                            ' Retention in days, shared by the history trimming and the script
                            ' cleanup.
                            oSettings.SchedulerHistoricalDataRetention = CInt(swVariable(2))
                    End Select
                    i = i + 1
                Loop
            Catch ex As Exception
                WriteLog(pMyProc, "", "Loading Setup Problem" & ex.Message, False, "", "Error", 6050, True)
            End Try
        End If
    End Sub
End Class
End Namespace
