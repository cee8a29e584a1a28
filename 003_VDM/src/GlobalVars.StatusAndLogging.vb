' Keeps the main window's status-bar caption in step with the current connection, and writes the
' application's log entries. The status path starts in SetConnectionStatusAndInfo, which works out
' a status word and the global ConnectionVersion text. It then calls SetCaption, which shows one
' of three prebuilt status labels and sets its text, posting the text to the UI thread when
' needed. The log path runs from WriteLog, which builds one pipe-separated line and takes job
' context from GetSchedulerLogJob, into WriteRawLogEntry for the daily file, and optionally into
' WriteEvent for the Windows event log. Event-log failures are written back to the file through
' WriteEventLogFailureToRawLog. Option Compare Text makes the =, <> and Select Case string tests
' here case-insensitive, so a Type of "error" takes the "Error" branch.
Option Compare Text

Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports Newtonsoft.Json
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Web
Imports Newtonsoft.Json.Linq
Imports System.Security.Policy
Imports System.Runtime.InteropServices
Imports DevExpress.XtraEditors
Imports System.Reflection
Imports Microsoft.Win32
Imports System.Net.WebSockets
Imports CoreWCF.Channels
Imports WinForms = System.Windows.Forms
Imports System.IO

Partial Module GlobalVars

    ''' <summary>
    ''' Sets the status word ("Active" or "Disconnected") and the shared ConnectionVersion, then
    ''' picks a caption wording by edition and view version. Version details are fetched only when
    ''' UpdateDatabaseInfo is True, so a caller passing False keeps whatever ConnectionVersion
    ''' already holds for an open connection.
    ''' </summary>
    Public Sub SetConnectionStatusAndInfo(Con As ConnectionSchema, UpdateDatabaseInfo As Boolean)
        Dim ConnectionOpen As String = ""
        Try
            Try
                If Con Is Nothing Then
                    ConnectionOpen = "Disconnected"
                    ConnectionVersion = ""
                ElseIf AppConnections.ConnectionOpen(Con.ConnectionName) Then
                    ConnectionOpen = "Active"
                    If UpdateDatabaseInfo = True Then
                        ' Connection types in this list, and the connection named "Database
                        ' Files", get an empty version string instead of a product lookup. Because
                        ' of Option Compare Text, these comparisons ignore case.
                        If Con.DConnection.Type <> "Microsoft OLE DB for ODBC" And Con.DConnection.Type <> "RevQ SaaS" And Con.DConnection.Type <> "InterSystems DeepSee" And Con.DConnection.Type <> "InterSystems IRIS BI" And Con.ConnectionName <> "Database Files" And Con.DConnection.Type <> "InterProse ACE" And Con.DConnection.Type <> "Datasent" Then
                            If Con.DConnection.UseDataServiceConnector Then
                                ' The data service returns JSON that deserializes to the same
                                ' layout as ADO.NET's DataSourceInformation schema, where column 1
                                ' is the product name and column 2 the product version. Only row 0
                                ' is read, so an empty table throws and the outer Catch reports
                                ' the connection as Disconnected.
                                Dim InfoTable As DataTable = JsonConvert.DeserializeObject(Of DataTable)(DataServiceDataSourceInformation(Con).Result)
                                Dim ProductName As String = CStr(InfoTable.Rows(0)(1))
                                Dim ProductVersion As String = CStr(InfoTable.Rows(0)(2))
                                ' For example, product "Db" and version "15.0" give "(Db - 15.0)",
                                ' the same shape the GetSchema branch produces.
                                ConnectionVersion = "(" & ProductName & " - " & ProductVersion & ")"
                                If ProductName.ToUpper.Contains("POSTGRESQL") Then
                                    ' The flag is set on the connection returned for
                                    ' SelectedConnection, not through Con.
                                    AppConnections.ReturnConnection(AppConnections.SelectedConnection).DConnection.PostgreSQL = True
                                End If
                            Else
                                If Con.DConnection.Type = "QuaneVo" Then
                                    ' QuaneVo needs two calls. The inner Try keeps a
                                    ' database-info failure from skipping the QuaneVo version
                                    ' lookup below.
                                    Try
                                        ' Two calls are made for this type: one for database
                                        ' details and one for the service's own version.
                                        ' ConnectionVersion is cleared first so that text from an
                                        ' earlier connection never survives a failed lookup.
                                        Dim DBInfo As TableResult = WRServices.WRGetDatabaseInformation(Con)
                                        ConnectionVersion = ""
                                        Try
                                            ' A "Permission Denied" reply leaves the database part
                                            ' empty. A Nothing reply puts in placeholder text
                                            ' instead. Parse errors are swallowed by the inner
                                            ' Catch so that the version call below still runs.
                                            If DBInfo Is Nothing OrElse DBInfo.Message <> "Permission Denied" Then
                                                If DBInfo IsNot Nothing Then
                                                    Dim DBTable As DataTable = JsonConvert.DeserializeObject(Of DataTable)(DBInfo.Result)
                                                    Dim DBName As String = CStr(DBTable.Rows(0)(1))
                                                    Dim DBVersion As String = CStr(DBTable.Rows(0)(2))
                                                    ConnectionVersion = "(" & DBName & " - " & DBVersion & ")"
                                                Else
                                                    ConnectionVersion = "(QuaneVo DB Info Here)"
                                                End If
                                            End If
                                        Catch ex As Exception
                                        End Try
                                        DBInfo = WRServices.WRGetWRInformation(Con)
                                        If DBInfo IsNot Nothing Then
                                            Dim WRVersion As String = CStr(JsonConvert.DeserializeObject(Of DataTable)(DBInfo.Result).Rows(0)(0))
                                            ' The QuaneVo version is prefixed to the database
                                            ' part. For example, "5.2.1" and "(Db - 15.0)" give
                                            ' "QuaneVo:5.2.1 (Db - 15.0)".
                                            ConnectionVersion = "QuaneVo:" & WRVersion & " " & ConnectionVersion
                                            ' If WRVersion is not a dotted number, New Version
                                            ' throws after ConnectionVersion was already built.
                                            ' The Catch below then replaces the whole text with
                                            ' the placeholder.
                                            QuaneVoVersion = New Version(WRVersion)
                                        End If
                                    Catch ex As Exception
                                        ConnectionVersion = "(QuaneVo DB Info Here)"
                                    End Try
                                Else
                                    ' For directly held ADO.NET connections, the provider's own
                                    ' DataSourceInformation schema supplies the product name and
                                    ' version from columns 1 and 2 of row 0.
                                    Dim SchemaTable As DataTable = Con.DConnection.Connection.GetSchema("DataSourceInformation")
                                    Dim SchemaProduct As String = CStr(SchemaTable.Rows(0)(1))
                                    Dim SchemaVersion As String = CStr(SchemaTable.Rows(0)(2))
                                    ConnectionVersion = "(" & SchemaProduct & " - " & SchemaVersion & ")"
                                    If SchemaProduct.ToUpper.Contains("POSTGRESQL") Then
                                        AppConnections.ReturnConnection(AppConnections.SelectedConnection).DConnection.PostgreSQL = True
                                    End If
                                End If
                            End If
                        Else
                            ConnectionVersion = ""
                        End If
                    End If
                Else
                    ConnectionOpen = "Disconnected"
                    ConnectionVersion = ""
                End If
            Catch ex As Exception
                ' Any failure while checking the connection or reading its version is reported as
                ' Disconnected with no version. The caption is still updated below.
                ConnectionOpen = "Disconnected"
                ConnectionVersion = ""
            End Try

            ' With no connection at all, the caption is left untouched, even though the status was
            ' set to Disconnected above.
            If Con IsNot Nothing Then
                Dim ViewVersion As Version = RunInfo.ReturnView().Version
                ' A view with a major version other than zero adds " View Version: x.y.z" to the
                ' caption. Otherwise, the shorter wordings further down are used.
                If ViewVersion.Major <> "0" Then
                    If ExpressFullTrial Then
                        ' The trial caption appears only within seven days of ExpressRegisterDate.
                        ' A DaysLeft of 0 uses the "ends today" wording, and any other count is
                        ' shown as "ends in N Days". Once the window has passed, this branch sets
                        ' no caption.
                        If Now <= ExpressRegisterDate.AddDays(7) Then
                            Dim DaysLeft As Integer = CInt(DateDiff(DateInterval.Day, Now, ExpressRegisterDate.AddDays(7)))
                            If DaysLeft = 0 Then
                                SetCaption(ApplicationName & "Developer Trial ends today. Connection: " & Con.ConnectionName & " (" & ConnectionOpen & "): " & ConnectionVersion & " View Version: " & ViewVersion.ToString, ConnectionOpen, Con)
                            Else
                                SetCaption(ApplicationName & "Developer Trial ends in " & CStr(DaysLeft) & " Days. Connection: " & Con.ConnectionName & " (" & ConnectionOpen & "): " & ConnectionVersion & " View Version: " & ViewVersion.ToString, ConnectionOpen, Con)
                            End If
                        End If
                    ElseIf Express Then
                        SetCaption(ApplicationName & "Express: Connection: " & Con.ConnectionName & " (" & ConnectionOpen & "): " & ConnectionVersion & " View Version: " & ViewVersion.ToString, ConnectionOpen, Con)
                    Else
                        SetCaption("Connection: " & Con.ConnectionName & " (" & ConnectionOpen & "): " & ConnectionVersion & " View Version: " & ViewVersion.ToString, ConnectionOpen, Con)
                    End If
                ElseIf ExpressFullTrial Then
                    If Now <= ExpressRegisterDate.AddDays(7) Then
                        Dim DaysLeft As Integer = CInt(DateDiff(DateInterval.Day, Now, ExpressRegisterDate.AddDays(7)))
                        If DaysLeft = 0 Then
                            SetCaption(ApplicationName & "Developer Trial ends today. Connection: " & Con.ConnectionName & " (" & ConnectionOpen & "): " & ConnectionVersion, ConnectionOpen, Con)
                        Else
                            SetCaption(ApplicationName & "Developer Trial ends in " & CStr(DaysLeft) & " Days. Connection: " & Con.ConnectionName & " (" & ConnectionOpen & "): " & ConnectionVersion, ConnectionOpen, Con)
                        End If
                    End If
                ElseIf Express Then
                    ' Without a view version, the Express wording shows the connection's database
                    ' name from ReturnDatabase instead of the connection name.
                    SetCaption(ApplicationName & "Express: Connection (" & ConnectionOpen & ") : " & AppConnections.ReturnDatabase(Con.ConnectionName) & " " & ConnectionVersion, ConnectionOpen, Con)
                Else
                    SetCaption("Connection: " & Con.ConnectionName & " (" & ConnectionOpen & "): " & ConnectionVersion, ConnectionOpen, Con)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Hides all three status labels, then shows only the one that matches ConnectionOpen, so
    ''' exactly one is visible afterwards when the word is recognised. An unrecognised word leaves
    ''' all three hidden and sends the caption to a detached new BarStaticItem.
    ''' </summary>
    Private Sub SetCaption(Caption As String, ConnectionOpen As String, Con As ConnectionSchema)
        Dim StatusLabel As BarStaticItem = New BarStaticItem
        My.Forms.VDMMain.lblConnected.Visibility = BarItemVisibility.Never
        My.Forms.VDMMain.lblConnecting.Visibility = BarItemVisibility.Never
        My.Forms.VDMMain.lblDisconnected.Visibility = BarItemVisibility.Never
        Select Case ConnectionOpen
            Case "Active"
                StatusLabel = My.Forms.VDMMain.lblConnected
            Case "Connecting"
                StatusLabel = My.Forms.VDMMain.lblConnecting
            Case "Disconnected"
                StatusLabel = My.Forms.VDMMain.lblDisconnected
                ' Con is read only in the Disconnected case. In that case, a stored connection
                ' error is appended, for example "... Connection Error: login failed".
                If Con.ConnectionError <> "" Then
                    Caption = Caption & " Connection Error: " & Con.ConnectionError
                End If
        End Select
        StatusLabel.Visibility = BarItemVisibility.Always
        ' Off the UI thread, the caption assignment is queued with BeginInvoke and the method
        ' returns at once, so the text may appear after the caller continues. On the UI thread, it
        ' is set directly.
        If My.Forms.VDMMain.RibbonStatusBar.InvokeRequired Then
            My.Forms.VDMMain.RibbonStatusBar.BeginInvoke(New MethodInvoker(Sub() StatusLabel.Caption = Caption))
            Return
        End If
        StatusLabel.Caption = Caption
    End Sub

    ''' <summary>
    ''' Shows the in-progress state before a connection completes. Because the status word is
    ''' "Connecting", SetCaption never reads the connection passed in, so the caption depends only
    ''' on Name and the view version.
    ''' </summary>
    Public Sub SetConnectionStatusAndInfo(Name As String)
        Dim ConnectionOpen As String = ""
        Try
            ConnectionOpen = "Connecting"
            Dim ViewVersion As Version = RunInfo.ReturnView().Version
            If ViewVersion.Major <> "0" Then
                SetCaption("Connecting To: " & Name & " View Version: " & ViewVersion.ToString, ConnectionOpen, AppConnections.ReturnConnection(Name))
            Else
                SetCaption("Connecting To: " & Name, ConnectionOpen, AppConnections.ReturnConnection(Name))
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Makes a value fit in one pipe-separated log field. Line breaks become spaces and "|" becomes
    ''' "/", so "a|b" followed by a new line and "c" gives "a/b c". Null or blank input gives "".
    ''' </summary>
    Private Function CleanLogJobPart(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return ""
        End If
        Return value.Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ").Replace("|", "/").Trim
    End Function

    ''' <summary>
    ''' Builds the Job field of a log line. When the run has scheduler context, it produces a
    ''' breadcrumb; otherwise it falls back to the cleaned caller text. An explicit
    ''' SchedulerJobContext takes precedence over RunInfo.SchedulerJob.
    ''' </summary>
    Private Function GetSchedulerLogJob(currentJob As String, Optional SchedulerJobContext As ASQueueJob = Nothing) As String
        Try
            Dim CleanJob As String = CleanLogJobPart(currentJob)
            If RunInfo Is Nothing Then
                Return CleanJob
            End If
            Dim QueueJob As ASQueueJob = If(SchedulerJobContext, RunInfo.SchedulerJob)
            If QueueJob Is Nothing OrElse QueueJob.Job Is Nothing Then
                Return CleanJob
            End If
            Dim Execution As SchedulerExecution = QueueJob.Job
            Dim ScheduleName As String = CleanLogJobPart(Execution.ScheduleName)
            ' Only the file name without its extension is kept, so an SSJobName of "Sales.job"
            ' shows as "Sales".
            Dim JobName As String = CleanLogJobPart(Path.GetFileNameWithoutExtension(Execution.SSJobName))
            Dim ExecutionName As String = CleanLogJobPart(Execution.JobName)
            Dim ViewName As String = CleanLogJobPart(Execution.View)
            Dim WindowText As String = ""
            Dim MasterJobName As String = ""
            ' Every blank part falls back to the caller's cleaned text, so the breadcrumb never
            ' has empty segments.
            If String.IsNullOrWhiteSpace(ExecutionName) Then
                ExecutionName = CleanJob
            End If
            If RunInfo.MasterJob Then
                MasterJobName = CleanLogJobPart(Path.GetFileNameWithoutExtension(SelectedMasterJob))
            End If
            If String.IsNullOrWhiteSpace(JobName) Then
                JobName = CleanJob
            End If
            If String.IsNullOrWhiteSpace(ViewName) Then
                ViewName = CleanJob
            End If
            If QueueJob.Schedule IsNot Nothing Then
                ' The window shows the schedule's start and end in the general date/time format of
                ' the current culture.
                WindowText = CleanLogJobPart(String.Format("{0:g} - {1:g}", QueueJob.Schedule.Start, QueueJob.Schedule.End))
            End If
            ' A named appointment takes precedence over a master job. For example, ScheduleName
            ' "Nightly" with no window gives "Appointment: Nightly > Job: Sales > View: Main >
            ' Execution: Run1".
            If Not String.IsNullOrWhiteSpace(ScheduleName) Then
                Dim LogJob As String = String.Format("Appointment: {0}", ScheduleName)
                If Not String.IsNullOrWhiteSpace(WindowText) Then
                    LogJob &= String.Format(" > Window: {0}", WindowText)
                End If
                LogJob &= String.Format(" > Job: {0} > View: {1} > Execution: {2}", JobName, ViewName, ExecutionName)
                Return LogJob
            End If
            ' The master-job breadcrumb is used only when no appointment name exists and the
            ' selected master job yields a non-blank name.
            If RunInfo.MasterJob AndAlso Not String.IsNullOrWhiteSpace(MasterJobName) Then
                Return String.Format("Master Job: {0} > Job: {1} > View: {2} > Execution: {3}", MasterJobName, JobName, ViewName, ExecutionName)
            End If
            Return CleanJob
        Catch ex As Exception
            ' Any failure while reading scheduler state still returns the cleaned caller text, so
            ' a log line is never lost to missing context.
            Return CleanLogJobPart(currentJob)
        End Try
    End Function

    ''' <summary>
    ''' Writes one log line to the daily file and, when the setting is on, the same entry to the
    ''' Windows event log. Type selects the field label and updates the error counters. The default
    ''' type is "Info".
    ''' </summary>
    Public Sub WriteLog(ProcessID As Integer, Optional Job As String = "", Optional Message As String = "", Optional ASError As Boolean = False, Optional Location As String = "", Optional Type As String = "Info", Optional ID As Integer = 0, Optional Connection As ConnectionSchema = Nothing, Optional SchedulerJobContext As ASQueueJob = Nothing)
        Dim EventSource As String
        Dim TypeDescription As String
        Dim LogEntry As String
        Dim CurrentProcess As Process
        Dim EntryType As EventLogEntryType
        Try
            If Not Directory.Exists(VDMSettings.LogsDirectory) Then
                Directory.CreateDirectory(VDMSettings.LogsDirectory)
            End If
            ' The message is made single-line so the entry stays on one line of the text file.
            Message = Message.Replace(vbCrLf, " ")
            EventSource = GetEventLogSource()
            TypeDescription = RunInfo.TypeDescription
            ' The description is built from the run mode. A schedule takes precedence over a
            ' master job, which takes precedence over VoV. The "Service " and "Task " prefixes
            ' then stack in front, so a schedule task run in a service reads "Task Service
            ' Schedule".
            If RunInfo.Schedule Then
                If RunInfo.TypeDescription = "" Then
                    TypeDescription = "Schedule"
                Else
                    TypeDescription = RunInfo.TypeDescription & " - Schedule"
                End If
            ElseIf RunInfo.MasterJob Then
                If RunInfo.TypeDescription = "" Then
                    TypeDescription = "Master Job"
                Else
                    TypeDescription = RunInfo.TypeDescription & " - Master Job"
                End If
            ElseIf RunInfo.IsVoV Then
                TypeDescription = "VoV"
            End If
            If RunInfo.ServiceProcess Then
                TypeDescription = "Service " & TypeDescription
            End If
            If RunInfo.TaskProcess Then
                TypeDescription = "Task " & TypeDescription
            End If

            LogEntry = ""
            LogEntry = "Log Type: " & Type & " | Version: " & AppVersion().ToString & " | "
            If WebAPISessionID <> "" Then
                LogEntry &= "Web API Request | "
                LogEntry &= "Session: " & WebAPISessionID & " | "
            End If
            CurrentProcess = Process.GetCurrentProcess
            LogEntry &= "Process ID: " & CStr(ProcessID) & " | "
            LogEntry &= "Sessions Open: " & CStr(ApplicationCount) & " | "
            ' Byte counts are divided twice by 1024 and rounded to whole megabytes. For example,
            ' 157286400 bytes logs as 150.
            LogEntry &= "Mem Usage: " & CStr(Math.Round(CurrentProcess.WorkingSet64 / 1024 / 1024)) & " | "
            LogEntry &= "Available Memory: " & CStr(Math.Round(My.Computer.Info.AvailablePhysicalMemory / 1024 / 1024)) & " | "
            LogEntry &= "Total Memory: " & CStr(Math.Round(My.Computer.Info.TotalPhysicalMemory / 1024 / 1024)) & " | "
            LogEntry &= "User: " & Environment.UserName & " | "
            LogEntry &= "Workstation: " & Environment.MachineName & " | "
            LogEntry &= "Log ID: " & CStr(ID) & " | "
            LogEntry &= "Type: " & TypeDescription
            ' The formatted job breadcrumb replaces Job here, so the event-log entry below
            ' receives the same text as the file line.
            Job = GetSchedulerLogJob(Job, SchedulerJobContext)
            If Job <> "" Then
                LogEntry &= " | Job: " & Job
            End If
            LogEntry &= " | Connection Information | "
            If Connection IsNot Nothing Then
                LogEntry &= "Name: " & Connection.ConnectionName & ", "
                If Connection.DConnection.Server <> "" Then
                    LogEntry &= "Server: " & Connection.DConnection.Server & ", "
                End If
                If Connection.DConnection.Database <> "" Then
                    LogEntry &= "Database: " & Connection.DConnection.Database
                End If
                If Connection.DConnection.DSN <> "" Then
                    LogEntry &= "Database: " & Connection.DConnection.DSN
                End If
            End If

            Select Case Type
                Case "Error"
                    LogEntry &= " | Error: " & Message
                    If Location <> "" Then
                        LogEntry &= " | Location: " & Location
                    End If
                    ' Errors raise MajorErrors and warnings raise MinorErrors. In a Scheduler run,
                    ' the error also flags the current scheduler job and adds the message to its
                    ' error list.
                    AppConnections.MajorErrors += 1
                    If RunInfo.Type = "Scheduler" Then
                        RunInfo.SchedulerJob.HadErrors = True
                        RunInfo.SchedulerJob.ErrorList.Add(Message)
                    End If
                Case "Info"
                    LogEntry &= " | Message: " & Message
                Case "Success"
                    LogEntry &= " | Message: " & Message
                Case "Warning"
                    LogEntry &= " | Message: " & Message
                    AppConnections.MinorErrors += 1
            End Select

            ' The file line is written before any event-log work, so it is kept even when
            ' event-log setup or writing fails.
            WriteRawLogEntry(LogEntry)

            If Connection IsNot Nothing Then
                AppConnections.ReturnDatabase(Connection.ConnectionName)
            End If

            If VDMSettings.WriteLogsToEvents Then
                Try
                    Dim LogName As String
                    ' Checking for or creating an event source can need administrator rights. Any
                    ' exception here is recorded in the file log under ID 5000, together with the
                    ' recovery instruction.
                    If Not EventLog.SourceExists(EventSource) Then
                        LogName = "Application"
                        EventLog.CreateEventSource(New EventSourceCreationData(EventSource, LogName))
                    End If
                    ' Maps the text type onto the event-log entry type. "Success" is written as a
                    ' success audit.
                    Select Case Type
                        Case "Success"
                            EntryType = EventLogEntryType.SuccessAudit
                        Case "Error"
                            EntryType = EventLogEntryType.Error
                        Case "Info"
                            EntryType = EventLogEntryType.Information
                        Case "Warning"
                            EntryType = EventLogEntryType.Warning
                    End Select
                    WriteEvent(ProcessID, Job, Message, ASError, Location, EntryType, ID, Connection)
                Catch ex As Exception
                    ' ID 5000 marks a failure during source setup in WriteLog. Failures inside
                    ' WriteEvent itself are logged under 5001.
                    WriteEventLogFailureToRawLog(ProcessID, Job, Message, Location, ID, 5000, "Error writing to event log. " & ex.Message & " " & GetEventLogRecoveryInstruction())
                End Try
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Appends one line to a daily file named VDMJobLog_ with a yyyyMMdd stamp, so entries roll
    ''' over to a new file at midnight. FileShare.ReadWrite lets other processes open the file while
    ''' this write is in progress. Errors are swallowed so that logging never interrupts the caller.
    ''' </summary>
    Private Sub WriteRawLogEntry(sEvent As String)
        Try
            If Not Directory.Exists(VDMSettings.LogsDirectory) Then
                Directory.CreateDirectory(VDMSettings.LogsDirectory)
            End If
            Dim LogsDirectory As String = VDMSettings.LogsDirectory
            Dim FilePrefix As String = "\VDMJobLog_"
            Dim LogDate As Date = Now
            LogDate = LogDate.Date
            Using LogStream As New FileStream(LogsDirectory & FilePrefix & LogDate.ToString("yyyyMMdd") & ".txt", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                Using Writer As New StreamWriter(LogStream)
                    ' Each line starts with the current time in the culture's default date/time
                    ' format, followed by " | ".
                    Writer.Write(CStr(Now) & " | " & sEvent & vbCrLf)
                End Using
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds an Error-typed file line that describes the event-log failure and carries the
    ''' original entry's ID, job, message and location. This way, the original entry's details still
    ''' reach the file log next to the failure.
    ''' </summary>
    Private Sub WriteEventLogFailureToRawLog(ProcessID As Integer, Job As String, OriginalMessage As String, Location As String, OriginalID As Integer, FailureLogID As Integer, EventLogFailureMessage As String)
        Try
            ' Null failure or original message text becomes "" before line breaks are flattened.
            Dim FailureMessage As String = If(EventLogFailureMessage, "").Replace(vbCrLf, " ").Replace(vbLf, " ")
            Dim CleanMessage As String = If(OriginalMessage, "").Replace(vbCrLf, " ").Replace(vbLf, " ")
            Dim CurrentProcess As Process = Process.GetCurrentProcess
            Dim LogEntry As String = "Log Type: Error | Version: " & AppVersion().ToString & " | "
            If WebAPISessionID <> "" Then
                LogEntry &= "Web API Request | "
                LogEntry &= "Session: " & WebAPISessionID & " | "
            End If
            LogEntry &= "Process ID: " & CStr(ProcessID) & " | "
            LogEntry &= "Sessions Open: " & CStr(ApplicationCount) & " | "
            LogEntry &= "Mem Usage: " & CStr(Math.Round(CurrentProcess.WorkingSet64 / 1024 / 1024)) & " | "
            LogEntry &= "Available Memory: " & CStr(Math.Round(My.Computer.Info.AvailablePhysicalMemory / 1024 / 1024)) & " | "
            LogEntry &= "Total Memory: " & CStr(Math.Round(My.Computer.Info.TotalPhysicalMemory / 1024 / 1024)) & " | "
            LogEntry &= "User: " & Environment.UserName & " | "
            LogEntry &= "Workstation: " & Environment.MachineName & " | "
            ' The empty "Connection Information" section keeps the same field order as WriteLog's
            ' lines.
            LogEntry &= "Log ID: " & CStr(FailureLogID) & " | Type: Event Log Failure | Connection Information | "
            LogEntry &= "Error: " & FailureMessage & " | Original Log ID: " & CStr(OriginalID)
            If Job <> "" Then
                LogEntry &= " | Original Job: " & Job
            End If
            If CleanMessage <> "" Then
                LogEntry &= " | Original Message: " & CleanMessage
            End If
            If Location <> "" Then
                LogEntry &= " | Original Location: " & Location
            End If
            WriteRawLogEntry(LogEntry)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Picks the event-log source from the application's product name. Two names map to fixed
    ''' sources, one of them dropping the trademark sign, and any other name falls back to the
    ''' default source.
    ''' </summary>
    Private Function GetEventLogSource() As String
        Select Case Application.ProductName
            Case "Elreria Reports™"
                Return "Elreria Reports"
            Case "Analytics"
                Return "Analytics"
            Case Else
                Return "NorvaVel VDM"
        End Select
    End Function

    Private Function GetEventLogRecoveryInstruction() As String
        Return "Action: Launch " & GetEventLogSource() & " as Administrator, then toggle Write to Event Logs off and back on to recreate the Windows Event Log source."
    End Function

    ''' <summary>
    ''' Writes a multi-line entry to the Application log on the local machine, under the source from
    ''' GetEventLogSource. The run type is always recorded as "Manual". Any failure is redirected to
    ''' the file log under ID 5001.
    ''' </summary>
    Public Sub WriteEvent(ProcessID As Integer, Job As String, Message As String, ASError As Boolean, Location As String, Type As EventLogEntryType, ID As Integer, Connection As ConnectionSchema)
        Try
            Dim EventSource As String = GetEventLogSource()
            Dim RunType As String = "Manual"
            Dim LogName As String = "Application"
            Dim EventText As String = ""
            Dim MachineName As String = Environment.MachineName
            EventText = "Version: " & AppVersion().ToString & vbCrLf
            If WebAPISessionID <> "" Then
                EventText &= "Web API Request" & vbCrLf
                EventText &= "Session: " & WebAPISessionID & vbCrLf
            End If
            EventText &= "Process ID: " & CStr(ProcessID) & vbCrLf
            EventText &= "Sessions Open: " & CStr(ApplicationCount) & vbCrLf
            EventText &= "User: " & Environment.UserName & vbCrLf
            EventText &= "Type: " & RunType & vbCrLf
            If Job <> "" Then
                EventText &= "Job: " & Job & vbCrLf
            End If
            Select Case Type
                Case EventLogEntryType.Error
                    EventText &= "Error: " & Message & vbCrLf
                    If Location <> "" Then
                        EventText &= "Location: " & Location & vbCrLf
                    End If
                Case EventLogEntryType.FailureAudit
                    EventText &= "Error: " & Message & vbCrLf
                    If Location <> "" Then
                        EventText &= "Location: " & Location & vbCrLf
                    End If
                Case EventLogEntryType.Information
                    ' Information, success and warning messages follow a blank line. Error and
                    ' failure-audit messages get labelled "Error:" and "Location:" lines.
                    EventText &= vbCrLf & Message
                Case EventLogEntryType.SuccessAudit
                    EventText &= vbCrLf & Message
                Case EventLogEntryType.Warning
                    EventText &= vbCrLf & Message
            End Select
            If Connection Is Nothing Then
                ' With no connection, this note is appended straight after the message text, with
                ' no line break before it.
                EventText &= "No Connection Selected."
            Else
                EventText &= vbCrLf & vbCrLf & "Connection Information " & vbCrLf
                EventText &= "Name: " & Connection.ConnectionName & vbCrLf
                If Connection.DConnection.Server <> "" Then
                    EventText &= "Server: " & Connection.DConnection.Server & vbCrLf
                End If
                If Connection.DConnection.Database <> "" Then
                    EventText &= "Database: " & Connection.DConnection.Database & vbCrLf
                End If
                If Connection.DConnection.DSN <> "" Then
                    EventText &= "Database: " & Connection.DConnection.DSN & vbCrLf
                End If
            End If
            Using EventLogWriter As New EventLog(LogName, MachineName, EventSource)
                EventLogWriter.WriteEntry(EventText, Type, ID)
            End Using
        Catch ex As Exception
            WriteEventLogFailureToRawLog(ProcessID, Job, Message, Location, ID, 5001, "Error writing to event log. " & ex.Message & " " & GetEventLogRecoveryInstruction())
        End Try
    End Sub

    ''' <summary>
    ''' Moves the scheduler context columns to sit directly after "Connection", in the listed order.
    ''' Absent columns are skipped without leaving gaps, so with Connection at ordinal 3 and only
    ''' "Job" and "View" present, they land at 4 and 5. A null table, or one without a "Connection"
    ''' column, is left unchanged.
    ''' </summary>
    Private Sub ArrangeSchedulerLogColumns(table As DataTable)
        If table IsNot Nothing AndAlso table.Columns.Contains("Connection") Then
            Dim NextOrdinal As Integer = table.Columns("Connection").Ordinal + 1
            Dim ColumnNames As String() = New String() {"Appointment/Master Job", "Appointment Window", "Job", "View", "Execution"}
            For Each ColumnName As String In ColumnNames
                If table.Columns.Contains(ColumnName) Then
                    table.Columns(ColumnName).SetOrdinal(NextOrdinal)
                    NextOrdinal += 1
                End If
            Next
        End If
    End Sub

End Module
