' Installs and removes the scheduler Windows service through elevated command shells, colours
' scheduler appointments by their run history, and responds to edits in the global settings grid.
' Installing runs InstallUtil against the service executable under ProgramData, then rewrites two
' user settings in that service's own config file and writes the service options file. Appointment
' colouring has two paths: RebuildAppointmentDisplayCache fills _appointmentDisplayCache with one
' state per series or appointment from CalculateStoredAppointmentState, while the draw handler
' works out the state of each visible occurrence through GetDisplayStateForVisibleAppointment.
' Settings edits append a trailing backslash to directory rows and then write the global options
' file. Option Compare Text makes the string equality and Select Case tests below
' case-insensitive.
Option Compare Text

Imports System.ComponentModel
Imports System.Configuration
Imports DevExpress.Data.Filtering
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports VDM.Models
Imports VDM.Models.Scheduler
Imports System.ComponentModel.DataAnnotations
Imports VDM.Models.Settings
Imports VDM.Models.DefaultSettings
Imports VDM.Models.SQL
Imports DX = DevExpress.XtraEditors.Controls
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraScheduler.Drawing
Imports VDM.Models.Insights
Imports System.IO
Imports VDM
Imports DevExpress.XtraEditors
Imports System.Security.Principal

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Process.Start returns as soon as cmd.exe is launched, so the config edits below run without
    ''' waiting for InstallUtil to finish.
    ''' </summary>
    Private Sub BtnInstallASService_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnInstallASService.ItemClick
        Dim psi As New ProcessStartInfo
        ' The runas verb asks Windows for elevation; if the user declines the prompt,
        ' Process.Start throws, the Catch shows the message, and the config file is not touched.
        psi.Verb = "runas"
        psi.FileName = "cmd.exe"
        ' The bitness of this process picks the Framework64 or Framework copy of InstallUtil, so
        ' the service is registered with the matching bitness.
        If Environment.Is64BitProcess Then
            ' /c makes cmd exit after the command, and the doubled quotes keep a ProgramData path
            ' containing spaces together as one argument.
            psi.Arguments = "/c C:\Windows\Microsoft.NET\Framework64\v4.0.30319\InstallUtil.exe """ & GlobalVars.VDMSettings.ProgramData & "\Service\AutoScheduler.exe"""
        Else
            psi.Arguments = "/c C:\Windows\Microsoft.NET\Framework\v4.0.30319\InstallUtil.exe """ & GlobalVars.VDMSettings.ProgramData & "\Service\AutoScheduler.exe"""
        End If

        Try
            System.Diagnostics.Process.Start(psi)

            'Update ASS config file values
            Dim ExeConfiguration As System.Configuration.Configuration = ConfigurationManager.OpenMappedExeConfiguration(New ExeConfigurationFileMap With {.ExeConfigFilename = GlobalVars.VDMSettings.ProgramData & "\Service\AutoScheduler.exe.config"}, ConfigurationUserLevel.None)
            ' This is the service's own config file, not this application's. If the section is
            ' missing, settings is Nothing and the loop throws into the Catch, so neither
            ' WriteServiceOptions nor Save runs.
            Dim settings As ClientSettingsSection = ExeConfiguration.GetSection("userSettings/AutoScheduler.My.MySettings")
            ' Only the two settings matched by name are overwritten, and every other setting in
            ' the section keeps its value.
            For Each Setting As SettingElement In settings.Settings
                Select Case Setting.Name
                    Case "OPTIONS"
                        ' Points the service at a SERVICEOPTIONS path inside the same ProgramData
                        ' folder that holds the service executable.
                        Setting.Value.ValueXml.InnerText = GlobalVars.VDMSettings.ProgramData & "\SERVICEOPTIONS"
                    Case "Name"
                        ' Points the service at the executable in this application's startup
                        ' folder, so the path follows wherever the application is installed.
                        Setting.Value.ValueXml.InnerText = Application.StartupPath & "\BRATAREX.exe"

                End Select
            Next
            ' The service options are written before the config is saved, so if
            ' WriteServiceOptions throws, Save is skipped and the config edits are lost.
            UpdateOptionsFile.WriteServiceOptions()
            ' forceSaveAll is True, so the InnerText edits made in place are written out even if
            ' the section is not flagged as modified.
            ExeConfiguration.Save(ConfigurationSaveMode.Modified, True)


        Catch ex As Exception
            XtraMessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Uninstalling stops the service under the name from ReturnServiceName and then unregisters
    ''' the same executable that install registered.
    ''' </summary>
    Private Sub BtnUninstallASService_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnUninstallASService.ItemClick
        Dim ServiceName As String = ReturnServiceName()
        Dim psi As New ProcessStartInfo
        psi.Verb = "runas"
        psi.FileName = "cmd.exe"
        If Environment.Is64BitProcess Then
            ' The single & in cmd runs InstallUtil /u whatever net stop returns, so uninstalling
            ' still goes ahead when the service is already stopped.
            psi.Arguments = "/c net stop """ & ServiceName & """ & C:\Windows\Microsoft.NET\Framework64\v4.0.30319\InstallUtil.exe /u """ & GlobalVars.VDMSettings.ProgramData & "\Service\AutoScheduler.exe"""
        Else
            psi.Arguments = "/c net stop """ & ServiceName & """ & C:\Windows\Microsoft.NET\Framework\v4.0.30319\InstallUtil.exe /u """ & GlobalVars.VDMSettings.ProgramData & "\Service\AutoScheduler.exe"""
        End If
        ' Launch failures, including a declined elevation prompt, end here without any message,
        ' unlike the install handler.
        Try
            System.Diagnostics.Process.Start(psi)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Builds the key used for _appointmentDisplayCache: an occurrence of a series with
    ''' RecurrenceInfo.Id 42 gives "R|42", and a standalone appointment with Id 7 gives "A|7".
    ''' Nothing gives an empty string, which the rebuild skips.
    ''' </summary>
    Private Function GetAppointmentCacheKey(appt As Appointment) As String
        If appt Is Nothing Then Return String.Empty

        ' Occurrences of a recurring series: keyed by RecurrenceInfo.Id.
        ' Occurrence-level exceptions also have a RecurrencePattern but IsException is True,
        ' so they fall through to the individual branch keyed by their own Id.
        If appt.RecurrencePattern IsNot Nothing AndAlso Not appt.IsException Then
            Return "R|" & Convert.ToString(appt.RecurrencePattern.RecurrenceInfo.Id)
        End If

        Return "A|" & Convert.ToString(CType(appt, IPersistentObject).Id)
    End Function

    Private Sub RebuildAppointmentDisplayCache()
        Try
            ' Clearing first means an appointment that has been deleted from storage does not keep
            ' an old entry.
            _appointmentDisplayCache.Clear()

            For i As Integer = 0 To SchedulerDataStorage1.Appointments.Items.Count - 1
                Dim appt As Appointment = SchedulerDataStorage1.Appointments.Items(i)
                Dim state As AppointmentDisplayState = CalculateStoredAppointmentState(appt)
                Dim key As String = GetAppointmentCacheKey(appt)

                If Not String.IsNullOrWhiteSpace(key) Then
                    ' The indexer overwrites an existing key, so when two items share a key, the
                    ' later item's state wins.
                    _appointmentDisplayCache(key) = state
                End If
            Next
        Catch ex As Exception
            ' An exception ends the loop and leaves the cache holding only the entries added so
            ' far; the error is logged, not shown to the user.
            GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Error rebuilding appointment display cache. " & ex.Message, False, "", "Error", 15267, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Works out a state from stored data alone: any recorded failure or completion counts,
    ''' whatever its time. Priority runs FailedAndRunning, Failed, Running, Completed, None; for
    ''' example, one failure while not running gives Failed.
    ''' </summary>
    Private Function CalculateStoredAppointmentState(appt As Appointment) As AppointmentDisplayState
        Try
            Dim failedExecutions As List(Of String) = SchedulerCustomFieldReader.ReadCustomField(Of List(Of String))(CType(appt, IPersistentObject).CustomFields("FailedExecutions"))
            Dim completedStartTimes As List(Of Date) = SchedulerCustomFieldReader.ReadCustomField(Of List(Of Date))(CType(appt, IPersistentObject).CustomFields("CompletedStartTimes"))

            Dim hasFailures As Boolean = failedExecutions IsNot Nothing AndAlso failedExecutions.Count > 0
            Dim isRunning As Boolean = ScheduleRunning(appt)
            Dim hasCompleted As Boolean = completedStartTimes IsNot Nothing AndAlso completedStartTimes.Count > 0

            If hasFailures AndAlso isRunning Then Return AppointmentDisplayState.FailedAndRunning
            If hasFailures Then Return AppointmentDisplayState.Failed
            If isRunning Then Return AppointmentDisplayState.Running
            If hasCompleted Then Return AppointmentDisplayState.Completed

            Return AppointmentDisplayState.None
        Catch
            Return AppointmentDisplayState.None
        End Try
    End Function

    ''' <summary>
    ''' Unlike the stored state, failures and completions count here only if their time falls inside
    ''' this occurrence's Start to End span, so each occurrence of a series can show its own colour.
    ''' </summary>
    Private Function GetDisplayStateForVisibleAppointment(appt As Appointment) As AppointmentDisplayState
        Try
            If appt Is Nothing Then Return AppointmentDisplayState.None

            Dim infoSource As Appointment
            Dim isRunning As Boolean

            ' A series occurrence has no history of its own, so the fields are read from its
            ' pattern, and running is checked with the two-argument ScheduleRunning overload that
            ' also receives the occurrence.
            If appt.RecurrencePattern IsNot Nothing AndAlso Not appt.IsException Then
                infoSource = appt.RecurrencePattern
                isRunning = ScheduleRunning(appt.RecurrencePattern, appt)
            Else
                infoSource = appt
                isRunning = ScheduleRunning(appt)
            End If

            Dim failedExecutions As List(Of String) = SchedulerCustomFieldReader.ReadCustomField(Of List(Of String))(CType(infoSource, IPersistentObject).CustomFields("FailedExecutions"))
            Dim completedStartTimes As List(Of Date) = SchedulerCustomFieldReader.ReadCustomField(Of List(Of Date))(CType(infoSource, IPersistentObject).CustomFields("CompletedStartTimes"))

            Dim hasFailure As Boolean = False
            If failedExecutions IsNot Nothing AndAlso failedExecutions.Count > 0 Then
                For Each failure As String In failedExecutions
                    Dim failureStart As Date
                    ' Each failure entry is split on "||", and the third part is parsed as the
                    ' run's start time. Entries with fewer than three parts, or with a third part
                    ' that is not a date, are ignored.
                    Dim failureParts As String() = Split(failure, "||")
                    If failureParts.Length > 2 AndAlso Date.TryParse(failureParts(2), failureStart) Then
                        ' Both ends are inclusive, so a time exactly equal to one occurrence's End
                        ' and the next one's Start marks both occurrences.
                        If failureStart >= appt.Start AndAlso failureStart <= appt.End Then
                            hasFailure = True
                            Exit For
                        End If
                    End If
                Next
            End If

            Dim hasCompleted As Boolean = False
            If completedStartTimes IsNot Nothing AndAlso completedStartTimes.Count > 0 Then
                ' Completed start times are matched against the same inclusive span as the
                ' failures above.
                For Each completedStart As Date In completedStartTimes
                    If completedStart >= appt.Start AndAlso completedStart <= appt.End Then
                        hasCompleted = True
                        Exit For
                    End If
                Next
            End If

            ' Uses the same priority as CalculateStoredAppointmentState, so the two paths rank
            ' states the same way.
            If hasFailure AndAlso isRunning Then Return AppointmentDisplayState.FailedAndRunning
            If hasFailure Then Return AppointmentDisplayState.Failed
            If isRunning Then Return AppointmentDisplayState.Running
            If hasCompleted Then Return AppointmentDisplayState.Completed

            Return AppointmentDisplayState.None
        Catch
            Return AppointmentDisplayState.None
        End Try
    End Function

    ''' <summary>
    ''' Paints a coloured background for appointments that have a run state and leaves all others to
    ''' the scheduler's default drawing.
    ''' </summary>
    Private Sub ASScheduler_CustomDrawAppointmentBackground(sender As Object, e As DevExpress.XtraScheduler.CustomDrawObjectEventArgs) Handles ASScheduler.CustomDrawAppointmentBackground
        Try
            Dim vi As AppointmentViewInfo = TryCast(e.ObjectInfo, AppointmentViewInfo)
            If vi Is Nothing OrElse vi.Appointment Is Nothing Then
                Exit Sub
            End If

            Dim displayState As AppointmentDisplayState = GetDisplayStateForVisibleAppointment(vi.Appointment)
            ' Exiting without setting e.Handled lets the scheduler draw the appointment normally.
            If displayState = AppointmentDisplayState.None Then
                Exit Sub
            End If

            Dim background As Brush = Nothing
            Select Case displayState
                Case AppointmentDisplayState.Running
                    background = Brushes.LightGreen
                Case AppointmentDisplayState.Completed
                    background = Brushes.LightBlue
                Case AppointmentDisplayState.Failed
                    background = Brushes.OrangeRed
                Case AppointmentDisplayState.FailedAndRunning
                    background = Brushes.YellowGreen
            End Select

            ' Guards against a state value that the Select Case does not map to a brush, which
            ' would otherwise be drawn as Nothing.
            If background Is Nothing Then
                Exit Sub
            End If

            ' The default appearance is drawn first, and the coloured background is then painted
            ' over the whole appointment area from CalculateEntireAppointmentBounds.
            e.DrawDefault()
            Dim bounds As Rectangle = CalculateEntireAppointmentBounds(vi)
            DrawBackGroundCore(background, e.Cache, bounds, 25.0R)
            ' Marking the event handled stops the scheduler from drawing the default appearance a
            ' second time over the custom background.
            e.Handled = True

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Handles edits in the global settings grid: it registers an event-log source when event
    ''' logging is edited, normalises directory paths, and then persists every change.
    ''' </summary>
    Private Sub PropertyGridGlobalSettings_CellValueChanged(sender As Object, e As DevExpress.XtraVerticalGrid.Events.CellValueChangedEventArgs) Handles PropertyGridGlobalSettings.CellValueChanged
        If e.Row.Name = "rowWriteLogsToEvents" Then
            Dim eventSource As String = ""
            ' The event source name depends on the running product's name, and any unknown product
            ' name falls through to the Case Else name.
            Select Case System.Windows.Forms.Application.ProductName
                Case "Ontario Reports™"
                    eventSource = "Ontario Reports"
                Case "Analytics"
                    eventSource = "Analytics"
                Case Else
                    eventSource = "NorvaVel VDM"
            End Select
            Try
                'Check Admin Level
                Dim identity As WindowsIdentity = WindowsIdentity.GetCurrent()
                Dim principal As New WindowsPrincipal(identity)
                ' Under UAC, IsInRole reports Administrator only when the process runs with an
                ' elevated token, not just when the user is in the Administrators group.
                Dim IsElevated As Boolean = principal.IsInRole(WindowsBuiltInRole.Administrator)

                Dim logName As String = "Application"

                ' SourceExists can itself throw for a non-administrator, because it searches every
                ' event log; the outer Catch then turns event logging off.
                If Not System.Diagnostics.EventLog.SourceExists(eventSource) Then
                    If IsElevated Then
                        Try
                            ' Creating a source registers it in the Application log; the source is
                            ' normally usable only after this call succeeds.
                            System.Diagnostics.EventLog.CreateEventSource(New EventSourceCreationData(eventSource, logName))
                        Catch ex As Exception
                            XtraMessageBox.Show("Creating an Event Source for " & eventSource & "requires Administrator privlages.  Please close " & eventSource & " and 'Run as Administrator'.")
                            GlobalVars.GlobalVDMSettings.WriteLogsToEvents = False
                        End Try
                    Else
                        ' Without administrator rights the source cannot be created, so logging to
                        ' events is switched back off, as after a creation failure while elevated.
                        XtraMessageBox.Show("Creating an Event Source for " & eventSource & "requires Administrator privlages.  Please close " & eventSource & " and 'Run as Administrator'.")
                        GlobalVars.GlobalVDMSettings.WriteLogsToEvents = False
                    End If
                End If
            Catch ex As Exception
                XtraMessageBox.Show("Creating an Event Source for " & eventSource & "requires Administrator privlages.  Please close " & eventSource & " and 'Run as Administrator'.")
                GlobalVars.GlobalVDMSettings.WriteLogsToEvents = False
            End Try

        End If
        ' Each directory row gets a trailing backslash, so "C:\Views" is stored as "C:\Views\",
        ' while a value that already ends in a backslash is left as the grid set it.
        If e.Row.Name = "rowDefaultViewDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.GlobalVDMSettings.DefaultViewDirectoryRaw = e.Value & "\"
            End If
        End If
        If e.Row.Name = "rowDefaultDashboardDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.GlobalVDMSettings.DefaultDashboardDirectoryRaw = e.Value & "\"
            End If
        End If
        If e.Row.Name = "rowDefaultFormulasDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.GlobalVDMSettings.DefaultFormulasDirectoryRaw = e.Value & "\"
            End If
        End If
        If e.Row.Name = "rowDefaultParametersDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.GlobalVDMSettings.DefaultParametersDirectoryRaw = e.Value & "\"
            End If
        End If
        If e.Row.Name = "rowDefaultFormatDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.GlobalVDMSettings.DefaultFormatDirectoryRaw = e.Value & "\"
            End If
        End If
        If e.Row.Name = "rowAutoSchedulerDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.GlobalVDMSettings.AutoSchedulerDirectoryRaw = e.Value & "\"
            End If
        End If
        If e.Row.Name = "rowLinkingDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.GlobalVDMSettings.LinkingDirectoryRaw = e.Value & "\"
            End If
        End If
        If e.Row.Name = "rowListsDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.GlobalVDMSettings.ListsDirectoryRaw = e.Value & "\"
            End If
        End If
        If e.Row.Name = "rowProfilesDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.GlobalVDMSettings.ProfilesDirectoryRaw = e.Value & "\"
            End If
        End If
        If e.Row.Name = "rowKnowledgeDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.GlobalVDMSettings.KnowledgeDirectoryRaw = e.Value & "\"
            End If
        End If
        If e.Row.Name = "rowLogsDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.GlobalVDMSettings.LogsDirectoryRaw = e.Value & "\"
            End If
        End If
        If e.Row.Name = "rowMapsDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.GlobalVDMSettings.MapsDirectoryRaw = e.Value & "\"
            End If
        End If
        If e.Row.Name = "rowUpdatesDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.GlobalVDMSettings.UpdatesDirectoryRaw = e.Value & "\"
            End If
        End If
        If e.Row.Name = "rowTemplatesDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.GlobalVDMSettings.TemplatesDirectoryRaw = e.Value & "\"
            End If
        End If
        If e.Row.Name = "rowCommandTablesDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.GlobalVDMSettings.CommandTablesDirectoryRaw = e.Value & "\"
            End If
        End If
        If e.Row.Name = "rowInsightsDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.GlobalVDMSettings.InsightsDirectoryRaw = e.Value & "\"
            End If
        End If
        If e.Row.Name = "rowInsightsLayoutDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.GlobalVDMSettings.InsightsLayoutDirectoryRaw = e.Value & "\"
            End If
        End If
        If e.Row.Name = "rowCalendarLocationRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.GlobalVDMSettings.CalendarLocationRaw = e.Value & "\"
            End If
        End If
        ' This row writes to GlobalVars.VDMSettings, while every other directory row writes to
        ' GlobalVDMSettings.
        If e.Row.Name = "rowServiceCalendarlocationRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.VDMSettings.ServiceCalendarlocationRaw = e.Value & "\"
            End If
        End If
        ' Runs after every cell change, so the options file also records WriteLogsToEvents after
        ' it has been reset to False above.
        UpdateOptionsFile.WriteGlobalOptions()
    End Sub

End Class
