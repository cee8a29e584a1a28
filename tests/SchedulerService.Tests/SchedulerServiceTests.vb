' The older VB service's timer pass over Calendar.xml, its "|" settings file and its stored custom fields.
Imports System.Reflection
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' Each test gets a fresh instance, so each has its own temporary folder and its own
''' SchedulerService. The constructor points the service's monitor program at a shell script that
''' records its arguments, then loads a settings file into the private oSettings through the private
''' FileToSettings. Pass writes a one-appointment Calendar.xml, runs a single OntTimer tick and
''' returns the first log file found anywhere under the folder. Private members are reached by
''' reflection through Field and Invoke, and Dispose removes the folder with everything the service
''' wrote there.
''' </summary>
Public Class SchedulerServiceTests
    Implements IDisposable

    ''' <summary>
    ''' A new GUID per instance keeps the calendar, logs and calls.txt of one test apart from every
    ''' other test's.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "schedsvc" & Guid.NewGuid().ToString("N"))
    Private ReadOnly service As New AutoScheduler.SchedulerService

    Public Sub New()
        Directory.CreateDirectory(dir)
        Dim script = Path.Combine(dir, "monitor.sh")
        File.WriteAllText(script, "#!/bin/sh" & vbLf & "printf '%s\n' ""$@"" > " & Path.Combine(dir, "calls.txt") & vbLf)
        ' The script is marked executable so the service can start it, which needs a host with
        ' chmod.
        Process.Start("chmod", "+x " & script).WaitForExit()
        ' Default is read by reflection, and the next line sets MonitorEventsLocation through the
        ' late-bound default indexer of that shared settings object.
        Dim settings = GetType(AutoScheduler.SchedulerService).Assembly.GetType("My.MySettings").GetProperty("Default").GetValue(Nothing)
        settings("MonitorEventsLocation") = script
        ' "many" is not a valid retention value, so reading stops there and SchedulerConnection
        ' after it stays Nothing, as TheSettingsFileIsReadUntilABadValue checks;
        ' ServiceCalendarlocation keeps its trailing "/".
        File.WriteAllText(Path.Combine(dir, "settings.sfx"), "VDM Settings" & vbLf & "|LogsDirectoryRaw|" & dir & "/logs" & vbLf &
            "|ServiceCalendarlocation|" & dir & "/" & vbLf & "|ServiceDefaultConnection|Conn A" & vbLf & "|SchedulerUseSQL|False" & vbLf &
            "|SchedulerHistoricalDataRetention|many" & vbLf & "|SchedulerConnection|never read" & vbLf)
        ' The service's own oSettings is passed in, so FileToSettings fills the object the service
        ' later reads.
        Invoke("FileToSettings", Field("oSettings"), Path.Combine(dir, "settings.sfx"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    Private Function Field(name As String) As Object
        ' A wrong name makes GetField return Nothing, and the call then fails with a
        ' NullReferenceException rather than an assertion.
        Return GetType(AutoScheduler.SchedulerService).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(service)
    End Function

    Private Sub Invoke(name As String, ParamArray args() As Object)
        GetType(AutoScheduler.SchedulerService).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(service, args)
    End Sub

    ' One timer pass over a calendar of one appointment; returns the service log.
    Private Function Pass(appointment As String) As String
        ' For example, at 12:00:58.4 this waits until 12:01:00, leaving at least two seconds of
        ' the same minute for the pass.
        While Date.Now.Second >= 58 ' the pass must see the same minute as the calendar
            Threading.Thread.Sleep(500)
        End While
        File.WriteAllText(Path.Combine(dir, "Calendar.xml"), "<Appointments>" & appointment & "</Appointments>")
        ' The timer handler is called directly with a new timer as sender and no event arguments,
        ' so the test does not wait for a real tick.
        service.OntTimer(New Timers.Timer(60000), Nothing)
        ' The log goes to LogsDirectory & "\SchedulerServiceLog...": inside logs/ where backslashes map to folders, beside it elsewhere.
        Return File.ReadAllText(Directory.GetFiles(dir, "*SchedulerServiceLog*", SearchOption.AllDirectories)(0))
    End Function

    Private Const EveryMinute As String = "<RecurrenceInfo Start=""01/01/2026 00:00:00"" Type=""4"" Periodicity=""1"" />"

    ''' <summary>
    ''' Serialises the value with BinaryFormatter and prefixes "~Xtra#Base64", the form the readonly
    ''' case puts into its ReadonlyDates attribute.
    ''' </summary>
    Private Shared Function Encoded(value As Object) As String
        Using ms As New MemoryStream
            Dim formatter As New BinaryFormatter()
            formatter.Serialize(ms, value)
            Return "~Xtra#Base64" & Convert.ToBase64String(ms.ToArray())
        End Using
    End Function

    <Fact>
    Public Sub ATimerPassStartsTheMonitorProgramForADueAppointment()
        Dim log = Pass("<Appointment Id=""1"" Type=""1"" StartDate=""01/01/2026 00:00:00"" EndDate=""01/01/2026 00:00:30"">" & EveryMinute & "</Appointment>")
        Assert.Contains("Calling External EXE", log)
        Dim calls = Path.Combine(dir, "calls.txt")
        ' Polls for up to 100 × 100 ms, which is 10 seconds, because calls.txt appears only once
        ' the started script has run.
        For i = 1 To 100
            If File.Exists(calls) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Dim args = File.ReadAllLines(calls)
        ' The first argument is the settings file's default connection, and the second is the
        ' current minute with its seconds set to zero.
        Assert.Equal("Conn A", args(0))
        Assert.Equal(New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, Date.Now.Hour, Date.Now.Minute, 0), CDate(args(1)))
    End Sub

    <Theory>
    <InlineData("past")>
    <InlineData("ran")>
    <InlineData("readonly")>
    Public Sub NothingStartsForAppointmentsThatAreNotDue(kind As String)
        ' Drops only the whole seconds, so 12:34:56.789 becomes 12:34:00.789; the later "HH:mm:ss"
        ' formatting drops the milliseconds.
        Dim minute = Date.Now.AddSeconds(-Date.Now.Second)
        Dim extra = ""
        Select Case kind
            ' A Date attribute 10 seconds into this minute marks the appointment as already run.
            Case "ran" : extra = " Date=""" & minute.AddSeconds(10).ToString("MM/dd/yyyy HH:mm:ss") & """"
            Case "readonly" : extra = " ReadonlyDates=""" & Encoded(New List(Of Date) From {minute.AddSeconds(10)}) & """"
        End Select
        ' "past" starts a day back; the other two cases start this minute but are blocked by their
        ' extra attribute.
        Dim start = If(kind = "past", minute.AddDays(-1), minute)
        Dim log = Pass("<Appointment Id=""1"" Type=""0"" StartDate=""" & start.ToString("MM/dd/yyyy HH:mm:ss") & """ EndDate=""" & start.AddSeconds(30).ToString("MM/dd/yyyy HH:mm:ss") & """" & extra & " />")
        Assert.Contains("No Executables Need to Be Triggered", log)
    End Sub

    <Fact>
    Public Sub TheStartedServiceLogsItsProcessID()
        While Date.Now.Second >= 50 ' the timer it starts fires at the next whole minute, after this run has ended
            Threading.Thread.Sleep(500)
        End While
        ' The String() is wrapped in an Object() because a bare String() would itself be taken as
        ' the ParamArray, giving OnStart no argument.
        Invoke("OnStart", New Object() {New String() {}})
        Dim log = File.ReadAllText(Directory.GetFiles(dir, "*SchedulerServiceLog*", SearchOption.AllDirectories)(0))
        ' The service runs inside the test process, so its logged ID is this process's ID.
        Assert.Contains("ProcessID: " & Process.GetCurrentProcess().Id & ",", log)
    End Sub

    <Fact>
    Public Sub AFailingEventLogIsNotedOnceInTheLogFile()
        DirectCast(Field("oSettings"), AutoScheduler.Settings).WriteLogsToEvents = True
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "win32") ' no Windows event log here: SourceExists throws
        Try
            service.WriteLog(1, "", "Hello", False, "", "Verbose", 1)
        Finally
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", Nothing)
        End Try
        Dim log = File.ReadAllText(Directory.GetFiles(dir, "*SchedulerServiceLog*", SearchOption.AllDirectories)(0))
        ' Exactly one match, so the event-log failure is written once and not repeated by the
        ' logging of the error itself.
        Assert.Single(Text.RegularExpressions.Regex.Matches(log, "Error during Write Event to System"))
    End Sub

    <Fact>
    Public Sub AStoredCustomFieldReadsBackOnlyAsATypeTheProgramWrites()
        Dim model As New AutoScheduler.SchedulerModel
        Dim dates As New List(Of Date) From {New Date(2026, 1, 2, 3, 4, 5)}
        ' A List(Of Date) goes through SetCustomField and comes back equal from ReadCustomField.
        Assert.Equal(dates, model.ReadCustomField(model.SetCustomField(dates)))
        Dim table = model.SetCustomField(New Collections.Hashtable From {{"Job", 1}})
        Assert.Same(table, model.ReadCustomField(table)) ' the stored bytes come back, no Hashtable is built
    End Sub

    <Fact>
    Public Sub TheSettingsFileIsReadUntilABadValue()
        Dim settings As AutoScheduler.Settings = Field("oSettings")
        Assert.Equal(dir & "/", settings.ServiceCalendarLocation)
        Assert.Equal("Conn A", settings.ServiceDefaultConnection)
        Assert.Null(settings.SchedulerConnection) ' reading stopped at "many"
    End Sub
End Class
