' Backs the main form's service settings panel and its controls for the scheduler Windows service.
' Edits in the service property grid are adjusted first: directory rows gain a trailing backslash,
' and the event-log row registers event sources. The whole service options set is then written
' out. The start, stop and restart buttons drive the service named by ReturnServiceName, and each
' hands the file-based calendar between this session and the service. DisableScheduleEdit drops
' the write handle and reloads the calendar read-only, while EnableScheduleEdit tries to take the
' write handle back and unlock editing; SchedulerVariables carries that ownership state between
' calls. Option Compare Text makes every = and Select Case string test here case-insensitive.
Option Compare Text
Imports System.IO
Imports DevExpress.XtraEditors

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Runs once per edited cell. Each If tests the row name on its own, so only the block for the
    ''' edited row does any work. Every edit, including one to a row not tested here, ends with
    ''' WriteServiceOptions saving the full settings.
    ''' </summary>
    Private Sub PropertyGridServiceSettings_CellValueChanged(sender As Object, e As DevExpress.XtraVerticalGrid.Events.CellValueChangedEventArgs) Handles PropertyGridServiceSettings.CellValueChanged
        ' Turning on event-log writing needs an event source under the Application log for this
        ' program and one for its scheduler service. If either cannot be registered, the option is
        ' forced back to False before the settings are saved below.
        If e.Row.Name = "rowWriteLogsToEvents" Then
            Dim SourceName As String = ""

            ' Two known product names map to their own source names, and any other product falls
            ' back to the default. The match is case-insensitive because of Option Compare Text.
            Select Case Application.ProductName
                Case "Ontario Reports™"
                    SourceName = "Ontario Reports"
                Case "Analytics"
                    SourceName = "Analytics"
                Case Else
                    SourceName = "NorvaVel VDM"
            End Select
            Try
                ' Check for administrator privileges
                Dim IsAdmin As Boolean
                ' With UAC on, IsInRole(Administrator) is only True when the process runs
                ' elevated, so an admin account started normally still takes the non-admin branch.
                Dim identity As System.Security.Principal.WindowsIdentity = System.Security.Principal.WindowsIdentity.GetCurrent()
                Dim principal As New System.Security.Principal.WindowsPrincipal(identity)
                IsAdmin = principal.IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator)

                Dim LogName As String = "Application"
                ' The upper bound is 1, so the array holds two entries: the program's source and
                ' the service name from ReturnServiceName, which doubles as its event source name.
                Dim EventSources(1) As String
                EventSources(0) = SourceName
                EventSources(1) = ReturnServiceName()
                For Each CurrentSource As String In EventSources
                    ' Sources that already exist are skipped, so a second toggle of the option
                    ' with both sources present does nothing here.
                    If EventLog.SourceExists(CurrentSource) = False Then
                        If IsAdmin = True Then
                            Try
                                ' If creation fails, the option is turned off but the loop goes on
                                ' to the next source, so the message can appear once per failing
                                ' source.
                                EventLog.CreateEventSource(New EventSourceCreationData(CurrentSource, LogName))
                            Catch ex As Exception
                                XtraMessageBox.Show("Creating an Event Source for " & CurrentSource & "requires Administrator privlages.  Please close " & CurrentSource & " and 'Run as Administrator'.")
                                GlobalVars.ServiceVDMSettings.WriteLogsToEvents = False
                            End Try
                        Else
                            ' Without elevation the first missing source ends the loop through
                            ' Exit For. The second source is then not checked, and only one
                            ' message is shown.
                            XtraMessageBox.Show("Creating an Event Source for " & CurrentSource & "requires Administrator privlages.  Please close " & CurrentSource & " and 'Run as Administrator'.")
                            GlobalVars.ServiceVDMSettings.WriteLogsToEvents = False
                            Exit For
                        End If
                    End If
                Next

            Catch ex As Exception
                ' Any other exception, including one thrown by the SourceExists lookup, lands here
                ' and switches the option off the same way.
                XtraMessageBox.Show("Creating an Event Source for " & SourceName & "requires Administrator privlages.  Please close " & SourceName & " and 'Run as Administrator'.")
                GlobalVars.ServiceVDMSettings.WriteLogsToEvents = False
            End Try
        End If

        ' Directory rows are stored with a trailing backslash, because other code appends file
        ' names straight onto them. For example, an entry of C:\Data becomes C:\Data\. A value
        ' that already ends in a backslash is not reassigned here. EndsWith is a method call, so
        ' Option Compare Text does not affect it.
        If e.Row.Name = "rowDefaultViewDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.ServiceVDMSettings.DefaultViewDirectoryRaw = e.Value & "\"

            End If
        End If
        If e.Row.Name = "rowDefaultDashboardDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.ServiceVDMSettings.DefaultDashboardDirectoryRaw = e.Value & "\"

            End If
        End If
        If e.Row.Name = "rowDefaultFormulasDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.ServiceVDMSettings.DefaultFormulasDirectoryRaw = e.Value & "\"

            End If
        End If
        If e.Row.Name = "rowDefaultParametersDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.ServiceVDMSettings.DefaultParametersDirectoryRaw = e.Value & "\"

            End If
        End If
        If e.Row.Name = "rowDefaultFormatDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.ServiceVDMSettings.DefaultFormatDirectoryRaw = e.Value & "\"

            End If
        End If
        ' The same trailing-backslash rule applies to every directory row below, one block per
        ' settings property.
        If e.Row.Name = "rowAutoSchedulerDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.ServiceVDMSettings.AutoSchedulerDirectoryRaw = e.Value & "\"

            End If
        End If
        If e.Row.Name = "rowLinkingDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.ServiceVDMSettings.LinkingDirectoryRaw = e.Value & "\"

            End If
        End If
        If e.Row.Name = "rowListsDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.ServiceVDMSettings.ListsDirectoryRaw = e.Value & "\"

            End If
        End If
        If e.Row.Name = "rowProfilesDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.ServiceVDMSettings.ProfilesDirectoryRaw = e.Value & "\"

            End If
        End If
        If e.Row.Name = "rowKnowledgeDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.ServiceVDMSettings.KnowledgeDirectoryRaw = e.Value & "\"

            End If
        End If
        If e.Row.Name = "rowLogsDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.ServiceVDMSettings.LogsDirectoryRaw = e.Value & "\"

            End If
        End If
        If e.Row.Name = "rowMapsDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.ServiceVDMSettings.MapsDirectoryRaw = e.Value & "\"

            End If
        End If
        If e.Row.Name = "rowUpdatesDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.ServiceVDMSettings.UpdatesDirectoryRaw = e.Value & "\"

            End If
        End If
        If e.Row.Name = "rowTemplatesDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.ServiceVDMSettings.TemplatesDirectoryRaw = e.Value & "\"

            End If
        End If
        If e.Row.Name = "rowCommandTablesDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.ServiceVDMSettings.CommandTablesDirectoryRaw = e.Value & "\"

            End If
        End If
        If e.Row.Name = "rowInsightsDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.ServiceVDMSettings.InsightsDirectoryRaw = e.Value & "\"

            End If
        End If
        If e.Row.Name = "rowInsightsLayoutDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.ServiceVDMSettings.InsightsLayoutDirectoryRaw = e.Value & "\"

            End If
        End If
        ' The two calendar location rows follow the same rule as the directory rows.
        If e.Row.Name = "rowCalendarLocationRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.ServiceVDMSettings.CalendarLocationRaw = e.Value & "\"

            End If
        End If
        If e.Row.Name = "rowServiceCalendarlocationRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.ServiceVDMSettings.ServiceCalendarlocationRaw = e.Value & "\"

            End If
        End If


        ' This is reached for every row, so the options file is rewritten even when none of the
        ' blocks above changed anything.
        UpdateOptionsFile.WriteServiceOptions()
    End Sub
    ''' <summary>
    ''' Writes the global options file on demand. Unlike the grid handler, it does not depend on any
    ''' row edit.
    ''' </summary>
    Private Sub BtnCreateGlobalOptions_Click(sender As Object, e As EventArgs) Handles BtnCreateGlobalOptions.Click
        UpdateOptionsFile.WriteGlobalOptions()
    End Sub

    ''' <summary>
    ''' Starts the service, then switches this session to read-only calendar use so the service can
    ''' own the calendar file.
    ''' </summary>
    Private Sub BtnStartService_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnStartService.ItemClick
        Try
            Dim ServiceName As String = ReturnServiceName()
            ' Using disposes the controller once Start returns. Start only issues the request and
            ' does not wait for the Running status.
            Using sc As New ServiceProcess.ServiceController(ServiceName)
                sc.Start()
            End Using
            ' Skipped when Start throws, so a failed start leaves the edit state as it was and
            ' only logs error 9016.
            DisableScheduleEdit()
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Error starting Service: " & ex.Message, False, "", "Error", 9016, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Hands the calendar over to whoever writes it next. The write handle is dropped, the calendar
    ''' is reloaded through a shared read stream, and every editing option and ribbon group is
    ''' switched off. With SQL scheduling there is no file to release, so only the label and
    ''' checkbox react to a running service.
    ''' </summary>
    Private Sub DisableScheduleEdit()
        If GlobalVars.VDMSettings.SchedulerUseSQL = False Then
            ' Closing the write handle releases this session's edit lock, so a later write open
            ' elsewhere is no longer refused on its account. It goes before the read open below:
            ' under Mono a handle opened beside it keeps its FileShare.Read for the file.
            If Not SchedulerVariables.SchedulerWriteFile Is Nothing Then
                SchedulerVariables.SchedulerWriteFile.Close()
                SchedulerVariables.SchedulerWriteFile = Nothing
            End If
            SchedulerVariables.SchedulerFile?.Close()
            ' FileShare.ReadWrite on this read stream lets the service or another session open the
            ' same file for writing while this one stays open. FileMode.Open throws if the
            ' CALENDAR file is missing.
            SchedulerVariables.SchedulerFile = New FileStream(GlobalVars.VDMSettings.CalendarLocation & "CALENDAR", FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            ' The storage is rebuilt from scratch rather than reloaded. The seven custom field
            ' mappings must be added before LoadFromXml so the extra appointment fields in the XML
            ' map to DataFieldOne through DataFieldSeven.
            SchedulerDataStorage1.Dispose()
            SchedulerDataStorage1 = New DevExpress.XtraScheduler.SchedulerDataStorage()
            SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("Jobs", "DataFieldOne"))
            SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("Failed", "DataFieldTwo"))
            SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("LastRun", "DataFieldThree"))
            SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("FailedExecutions", "DataFieldFour"))
            SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("RunningFromService", "DataFieldFive"))
            SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("CompletedTimes", "DataFieldSix"))
            SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("CompletedStartTimes", "DataFieldSeven"))
            SchedulerDataStorage1.Appointments.LoadFromXml(SchedulerVariables.SchedulerFile)
            ASScheduler.DataStorage = SchedulerDataStorage1
            ASScheduler.Refresh()
            ASScheduler.RefreshData()
            ' Setting SchedulerInUse to True marks the calendar as owned elsewhere.
            ' EnableScheduleEdit clears it only when it gets the write handle.
            SchedulerVariables.SchedulerInUse = True
            ASScheduler.OptionsCustomization.AllowAppointmentEdit = DevExpress.XtraScheduler.UsedAppointmentType.None
            ASScheduler.OptionsCustomization.AllowAppointmentCopy = DevExpress.XtraScheduler.UsedAppointmentType.None
            ASScheduler.OptionsCustomization.AllowAppointmentCreate = DevExpress.XtraScheduler.UsedAppointmentType.None
            ASScheduler.OptionsCustomization.AllowAppointmentDelete = DevExpress.XtraScheduler.UsedAppointmentType.None
            ASScheduler.OptionsCustomization.AllowAppointmentDrag = DevExpress.XtraScheduler.UsedAppointmentType.None
            ASScheduler.OptionsCustomization.AllowAppointmentResize = DevExpress.XtraScheduler.UsedAppointmentType.None
            chkAutoSchedulerEnable.Enabled = False
            AppointmentRibbonPageGroup1.Visible = False
            ActionsRibbonPageGroup1.Visible = False
            OptionsRibbonPageGroup1.Visible = False
            ' The thread pauses for two seconds before the running flag is read, so the label
            ' reflects the flag as it stands after that wait.
            Threading.Thread.Sleep(2000)
            If GlobalVars.RunInfo.ServiceRunning = True Then
                LblASInfo.Caption = "Calendar is Read Only (Service)"
            Else
                LblASInfo.Caption = "Calendar is Read Only (User)"
            End If
        Else
            ' In SQL mode the label and checkbox change only when the service is reported running;
            ' otherwise they keep their current state.
            Threading.Thread.Sleep(2000)
            If GlobalVars.RunInfo.ServiceRunning = True Then
                LblASInfo.Caption = "Scheduler Service is Running"
                chkAutoSchedulerEnable.Enabled = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Reloads the file calendar into a fresh storage without touching edit permissions or the
    ''' write handle, so it works in either ownership state. In SQL mode it does nothing.
    ''' </summary>
    Private Sub RefreshCalendar()
        If GlobalVars.VDMSettings.SchedulerUseSQL = False Then
            SchedulerVariables.SchedulerFile?.Close()
            SchedulerVariables.SchedulerFile = New FileStream(GlobalVars.VDMSettings.CalendarLocation & "CALENDAR", FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            SchedulerDataStorage1.Dispose()
            SchedulerDataStorage1 = New DevExpress.XtraScheduler.SchedulerDataStorage()
            SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("Jobs", "DataFieldOne"))
            SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("Failed", "DataFieldTwo"))
            SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("LastRun", "DataFieldThree"))
            SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("FailedExecutions", "DataFieldFour"))
            SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("RunningFromService", "DataFieldFive"))
            SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("CompletedTimes", "DataFieldSix"))
            SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("CompletedStartTimes", "DataFieldSeven"))
            SchedulerDataStorage1.Appointments.LoadFromXml(SchedulerVariables.SchedulerFile)
            ASScheduler.DataStorage = SchedulerDataStorage1
            ASScheduler.Refresh()
            ASScheduler.RefreshData()
        End If

    End Sub
    ''' <summary>
    ''' Tries to give this session ownership of the calendar file. The read stream is reopened
    ''' first, then a write stream is opened as a lock. Editing is unlocked only if that lock is
    ''' obtained.
    ''' </summary>
    Private Sub EnableScheduleEdit()
        If GlobalVars.VDMSettings.SchedulerUseSQL = False Then
            Try
                ' A failure here is logged as 6047, and the method still goes on to try the write
                ' open below.
                SchedulerVariables.SchedulerFile?.Close()
                SchedulerVariables.SchedulerFile = New FileStream(GlobalVars.VDMSettings.CalendarLocation & "CALENDAR", FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Catch ex As Exception
                GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Error loading calendar", False, "", "Error", 6047, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            End Try

            Try
                ' FileShare.Read lets the existing read streams, this session's included, coexist
                ' with this handle. The open fails if any other handle already has write access,
                ' such as the service or another session holding its own write lock. The handle
                ' stays open until DisableScheduleEdit or a restart closes it.
                SchedulerVariables.SchedulerWriteFile = New FileStream(GlobalVars.VDMSettings.CalendarLocation & "CALENDAR", FileMode.Open, FileAccess.Write, FileShare.Read)
                ' False here means this session owns the calendar and may save edits to it.
                SchedulerVariables.SchedulerInUse = False

                ASScheduler.OptionsCustomization.AllowAppointmentEdit = DevExpress.XtraScheduler.UsedAppointmentType.All
                ASScheduler.OptionsCustomization.AllowAppointmentCopy = DevExpress.XtraScheduler.UsedAppointmentType.All
                ASScheduler.OptionsCustomization.AllowAppointmentCreate = DevExpress.XtraScheduler.UsedAppointmentType.All
                ASScheduler.OptionsCustomization.AllowAppointmentDelete = DevExpress.XtraScheduler.UsedAppointmentType.All
                ASScheduler.OptionsCustomization.AllowAppointmentDrag = DevExpress.XtraScheduler.UsedAppointmentType.All
                ASScheduler.OptionsCustomization.AllowAppointmentResize = DevExpress.XtraScheduler.UsedAppointmentType.All


                ' The calendar is reloaded after the lock is taken, so the view shows the file as
                ' it stood when ownership was gained.
                SchedulerDataStorage1.Dispose()
                SchedulerDataStorage1 = New DevExpress.XtraScheduler.SchedulerDataStorage()
                SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("Jobs", "DataFieldOne"))
                SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("Failed", "DataFieldTwo"))
                SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("LastRun", "DataFieldThree"))
                SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("FailedExecutions", "DataFieldFour"))
                SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("RunningFromService", "DataFieldFive"))
                SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("CompletedTimes", "DataFieldSix"))
                SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("CompletedStartTimes", "DataFieldSeven"))
                SchedulerDataStorage1.Appointments.LoadFromXml(SchedulerVariables.SchedulerFile)
                ASScheduler.DataStorage = SchedulerDataStorage1
                ASScheduler.Refresh()
                ASScheduler.RefreshData()

                chkAutoSchedulerEnable.Enabled = True
                AppointmentRibbonPageGroup1.Visible = True
                ActionsRibbonPageGroup1.Visible = True
                OptionsRibbonPageGroup1.Visible = True
                GlobalVars.WriteLog(GlobalVars.ProcessID, "", "This session can now edit the schedule.", False, "", "Info", 6070, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                LblASInfo.Caption = ""
                chkAutoSchedulerEnable.Enabled = True
            Catch ex As Exception
                ' If the write open fails, the storage is not reloaded and the edit options and
                ' ribbon groups keep their previous state. Only the in-use flag and the 6071 log
                ' record the refusal.
                GlobalVars.WriteLog(GlobalVars.ProcessID, "", "The schedule is already being edited by another process.", False, "", "Error", 6071, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                SchedulerVariables.SchedulerInUse = True

            End Try
        Else
            ' With SQL scheduling there is no file lock to take, so editing is unlocked at once.
            ' Only the auto-scheduler checkbox stays disabled while the service is running.
            ASScheduler.OptionsCustomization.AllowAppointmentEdit = DevExpress.XtraScheduler.UsedAppointmentType.All
            ASScheduler.OptionsCustomization.AllowAppointmentCopy = DevExpress.XtraScheduler.UsedAppointmentType.All
            ASScheduler.OptionsCustomization.AllowAppointmentCreate = DevExpress.XtraScheduler.UsedAppointmentType.All
            ASScheduler.OptionsCustomization.AllowAppointmentDelete = DevExpress.XtraScheduler.UsedAppointmentType.All
            ASScheduler.OptionsCustomization.AllowAppointmentDrag = DevExpress.XtraScheduler.UsedAppointmentType.All
            ASScheduler.OptionsCustomization.AllowAppointmentResize = DevExpress.XtraScheduler.UsedAppointmentType.All


            chkAutoSchedulerEnable.Enabled = True
            AppointmentRibbonPageGroup1.Visible = True
            ActionsRibbonPageGroup1.Visible = True
            OptionsRibbonPageGroup1.Visible = True
            If GlobalVars.RunInfo.ServiceRunning = True Then
                LblASInfo.Caption = "Scheduler Service is Running"
                chkAutoSchedulerEnable.Enabled = False
            Else
                LblASInfo.Caption = ""
                chkAutoSchedulerEnable.Enabled = True
            End If
        End If

    End Sub


    ''' <summary>
    ''' Asks the service to stop, then tries to reclaim the calendar for editing. Stop does not wait
    ''' for the Stopped status, so EnableScheduleEdit may still find the file held and take its
    ''' logged in-use path.
    ''' </summary>
    Private Sub BtnStopService_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnStopService.ItemClick
        Try
            Dim ServiceName As String = ReturnServiceName()
            Using sc As New ServiceProcess.ServiceController(ServiceName)
                sc.Stop()
            End Using
            EnableScheduleEdit()
        Catch ex As Exception
            ' Stop throws when the service is not running or cannot be found. The exception is
            ' shown to the user, and EnableScheduleEdit is not called.
            XtraMessageBox.Show("Error stopping Service: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Maps the product name to the Windows service name. Two known products have their own names,
    ''' and any other product gets the default. The same name is used for the service controller
    ''' calls and as an event source.
    ''' </summary>
    Private Function ReturnServiceName() As String
        Select Case Application.ProductName
            Case "Ontario Reports™"
                Return "Ontario Reports Scheduler Service"
            Case "Analytics"
                Return "Analytics Scheduler Service"
            Case Else
                Return "NorvaVel VDM Scheduler Service"
        End Select
    End Function
    ''' <summary>
    ''' Stops the service and polls for the Stopped status before starting it again. Polling happens
    ''' on the calling thread.
    ''' </summary>
    Private Sub BtnRestartService_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnRestartService.ItemClick
        Try
            Dim ServiceName As String = ReturnServiceName()
            Using sc As New ServiceProcess.ServiceController(ServiceName)
                sc.Stop()
                Dim StopChecks As Integer = 0
                ' There are at most five checks, one second apart. If Stopped appears on the third
                ' check, Start runs after about two seconds. If it never appears, the loop ends
                ' after five checks and about five seconds, Start is never called, and no message
                ' is shown.
                Do Until StopChecks = 5
                    sc.Refresh()
                    If sc.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                        ' Start is only called once Stopped is seen. Exit Do then skips the final
                        ' sleep. This session's write handle is released first, so the service can
                        ' write the calendar.
                        If Not SchedulerVariables.SchedulerWriteFile Is Nothing Then
                            SchedulerVariables.SchedulerWriteFile.Close()
                            SchedulerVariables.SchedulerWriteFile = Nothing
                        End If
                        sc.Start()
                        ' Only the edit permissions are switched off. The storage is not reloaded,
                        ' and the ribbon groups and label keep their previous state, unlike in
                        ' DisableScheduleEdit.
                        SchedulerVariables.SchedulerInUse = True
                        ASScheduler.OptionsCustomization.AllowAppointmentEdit = DevExpress.XtraScheduler.UsedAppointmentType.None
                        ASScheduler.OptionsCustomization.AllowAppointmentCopy = DevExpress.XtraScheduler.UsedAppointmentType.None
                        ASScheduler.OptionsCustomization.AllowAppointmentCreate = DevExpress.XtraScheduler.UsedAppointmentType.None
                        ASScheduler.OptionsCustomization.AllowAppointmentDelete = DevExpress.XtraScheduler.UsedAppointmentType.None
                        ASScheduler.OptionsCustomization.AllowAppointmentDrag = DevExpress.XtraScheduler.UsedAppointmentType.None
                        ASScheduler.OptionsCustomization.AllowAppointmentResize = DevExpress.XtraScheduler.UsedAppointmentType.None
                        Exit Do
                    End If
                    StopChecks += 1
                    ' The sleep runs only after a check that did not see Stopped.
                    Threading.Thread.Sleep(1000)
                Loop
            End Using
        Catch ex As Exception
            ' Covers Stop or Start throwing, for example when the service is not installed or not
            ' running.
            XtraMessageBox.Show("Error restarting Service: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the service options file on demand, the same save the grid handler performs after
    ''' every edit.
    ''' </summary>
    Private Sub BtnCreateServiceOptions_Click(sender As Object, e As EventArgs) Handles BtnCreateServiceOptions.Click
        UpdateOptionsFile.WriteServiceOptions()
    End Sub
End Class
