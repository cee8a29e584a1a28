' Reloads scheduler appointments from an XML cache file when SQL storage is off, and, after
' scheduled appointments run, records their run times and arms a delay timer for the next whole
' minute. LoadAutoScheduler replaces the scheduler control's storage with a freshly mapped
' instance filled from the cache stream. WriteLastPrimaryAutoscheduleRun stamps each appointment
' in SchedulesThatRan, empties that list, can reset the job, and moves the UI to the automation
' page. Both methods log their outcome and catch exceptions into the log instead of raising them.
Imports System.IO
Imports DevExpress.XtraScheduler
Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' When PreventOpeningCache is True, the separate ScheduleCacheWriteLock stream is also
    ''' reopened on the same cache file after the reload.
    ''' </summary>
    Private Sub LoadAutoScheduler(Optional ByVal PreventOpeningCache As Boolean = False)

        ' With SQL storage enabled the method does nothing, since appointments do not come from
        ' the cache file.
        If Not SchedulerUseSQL Then
            Try

                WriteToLogFile(LogEvents, "", "Scheduler appointments are stored in Non-SQL, reloading now.", False, "", 12980, 6081, Common.ReturnConnection(Common.SelectedConnection))

                ' The previous cache stream is released and the cache opened again before the old
                ' storage is disposed, so a missing or locked cache leaves the control on its
                ' storage. The new storage is built from scratch each time.
                SchedulerCache.Close()
                SchedulerCache = New IO.FileStream(CalendarLocation & "ScheduleCache.xml", FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                SchedulerDataStorage1.Dispose()
                SchedulerDataStorage1 = New DevExpress.XtraScheduler.SchedulerDataStorage
                ' Each mapping ties an appointment custom field name to a data member in the XML.
                ' They are added before LoadFromXml so those values are read in.
                Dim CreatedDateMap = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("dtCreated", "dtStart"))
                Dim RunCountMap = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("iRepeatCount", "RunCount"))
                Dim CalendarMap = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("sCalendar", "CalendarName"))
                SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("sReturnString", "Return"))
                Dim StoredProcedureMap = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("sStoredProcedure", "StoredProcedure"))
                Dim FolderMap = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("sFolder", "Folder"))
                Dim AllowMultipleMap = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("sAllowMultiple", "AllowMultiple"))

                ' The stream is rewound so LoadFromXml reads the whole file from its start.
                SchedulerCache.Position = 0
                SchedulerDataStorage1.Appointments.LoadFromXml(SchedulerCache)

                ' The control is pointed at the new storage instance. Refresh redraws the view and
                ' RefreshData reloads its data.
                Me.ASScheduler.DataStorage = SchedulerDataStorage1
                Me.ASScheduler.Refresh()
                Me.ASScheduler.RefreshData()

                If PreventOpeningCache Then

                    ' The previous lock stream is closed before a new one is opened.
                    ' FileShare.ReadWrite lets it share the file with SchedulerCache.
                    ScheduleCacheWriteLock.Close()

                    ScheduleCacheWriteLock = New IO.FileStream(CalendarLocation & "ScheduleCache.xml", FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)

                End If

            Catch ex As Exception
                ' Any failure in the reload is logged and not rethrown.
                WriteToLogFile(LogEvents, "", "Error reloading scheduler appointments: " & ex.Message, False, "", 1749, 6080, Common.ReturnConnection(Common.SelectedConnection))
            End Try

        End If

    End Sub

    Private Sub WriteLastPrimaryAutoscheduleRun(ByVal ReturnNewSchedule As Boolean)

        Try
            'Below code will write the last run time of ran appointments
            For Each apt In SchedulesThatRan
                ' Each appointment that ran gets the current local time as LastRun.
                apt.CustomFields.Item("LastRun") = Date.Now
                ' CompletedTimes holds a serialized list of dates. Nothing means none is stored
                ' yet, so a new list is started; both branches append now and write the list back.
                Dim dateList As List(Of Date) = SchedulerInfo.ReadCustomField(apt.CustomFields("CompletedTimes"))
                If dateList Is Nothing Then
                    dateList = New List(Of Date)
                    dateList.Add(Date.Now)
                    apt.CustomFields("CompletedTimes") = SchedulerInfo.SetCustomField(dateList)
                Else
                    dateList.Add(Date.Now)
                    apt.CustomFields("CompletedTimes") = SchedulerInfo.SetCustomField(dateList)
                End If
            Next

            ' A fresh list lets the next cycle start empty.
            SchedulesThatRan = New List(Of Appointment)

            ' When set, the queued job and [Type] are reset before the auto-schedule timer
            ' restarts.
            If ReturnNewSchedule Then
                SchedulerJob = New ASQueueJob
                [Type] = ""
                StartAutoScheduleTimer()
            End If

            ' The time is cut to the minute and then moved one minute on. For example, 10:42:37.5
            ' becomes 10:42:00 and then 10:43:00, so the timer fires on the next whole minute.
            Dim NextRunTime As New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, DateTime.Now.Hour, DateTime.Now.Minute, 0)
            NextRunTime = NextRunTime.AddMinutes(1)
            ' If the target is not in the future, the next minute is computed again from the
            ' current time.
            If (New DevExpress.XtraScheduler.TimeInterval(DateTime.Now, NextRunTime).Duration.TotalMilliseconds <= 0) Then
                If NextRunTime < DateTime.Now Then
                    WriteToLogFile(LogEvents, "", "AUTO:    Next run time '" & NextRunTime.ToString & "' has already passed.  Skipping to next run time.", False, "", 15591, 6061, Common.ReturnConnection(Common.SelectedConnection))

                    NextRunTime = New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, DateTime.Now.Hour, DateTime.Now.Minute, 0).AddMinutes(1)
                End If
            End If

            LblASInfo.Caption = "AUTO:    Primary AutoScheduler Timer started: " & NextRunTime.ToString
            ' The interval is the milliseconds left until NextRunTime, about 22500 in the example
            ' above.
            TmrASDelay.Interval = CInt(New DevExpress.XtraScheduler.TimeInterval(DateTime.Now, NextRunTime).Duration.TotalMilliseconds)
            TmrASDelay.Start()

            ' Shows the AutoScheduler page and bolds its navigation item.
            NavigationFrameMain.SelectedPage = NavPageAutoScheduler
            NavBarMain.SelectedItem = NavBarItemAutomation
            nbiAutoScheduler.Appearance.Font = New System.Drawing.Font(NbiScheduleJob.Appearance.Font, System.Drawing.FontStyle.Bold)
            NavFrameAS.SelectedPage = NavPaneASSetup

            WriteToLogFile(LogEvents, "", "AUTO:    Primary AutoScheduler Timer started: " & NextRunTime.ToString, False, "", 12980, 6060, Common.ReturnConnection(Common.SelectedConnection))

        Catch ex As Exception
            ' Errors are logged with a hint to restart the service and are not rethrown.
            WriteToLogFile(LogEvents, "", "AUTO:    " & "Error in primary timer: " & ex.Message, False, "AUTO:	" & "Try stopping and restarting the AS service.", 1749, 6040, Common.ReturnConnection(Common.SelectedConnection))
        End Try
    End Sub

End Class
End Namespace
