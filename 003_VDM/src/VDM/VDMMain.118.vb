' Decides what closing the main scheduler form does, driven by shared flags on ClsGbl.Gbl. In a
' service run it records run history on the matching appointments in SchedulerDataStorage1, then
' logs and exits the application. In the interactive case it either resets a finished master job
' and reruns calendars, exits for web export or task runs, or hands off to CleanUpVarsonClose.
' Option Compare Text makes every string comparison here ignore letter case, including the Select
' Case on CalendarStatus.
Option Compare Text

Imports My.Resources

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Chooses one of three outcomes from the global flags: service bookkeeping then exit,
    ''' master-job reset, or a plain close. WC1 is used only as the argument to CleanUpVarsonClose.
    ''' </summary>
    Private Sub CloseExecute(WC1 As Boolean)
        If ClsGbl.Gbl.SS = True Or ClsGbl.Gbl.ServiceProcess = True Then
            ' Bookkeeping runs only for a service process with SS false; when SS is true the
            ' method goes straight to the end log and exits.
            If ClsGbl.Gbl.ServiceProcess = True AndAlso ClsGbl.Gbl.SS = False Then
                ClsGbl.WriteToLog(ClsGbl.ServiceLogFile, "", L_UserWindowsAccountName2091, False, "", L_System, 6085, DBConnections.ReturnConnection(DBConnections.SelectedConnection))
                EmailActivity(True)
                ' Held true across both bookkeeping loops and cleared only after them and their
                ' catches.
                ClsGbl.Gbl.SingleExportCalendar = True
                ' ScheduleIndx pairs each entry of SchedulesThatRan with the ScheduleTimes entry
                ' at the same position, so ScheduleTimes must hold an entry at each position; e.g.
                ' the third schedule uses ScheduleTimes(2).
                Dim ScheduleIndx As Integer = 0
                ' One Try wraps the whole loop, so an exception on any schedule stops all
                ' remaining schedules, and the catch logs the time at the index reached.
                Try
                    ClsGbl.WriteToLog(ClsGbl.ServiceLogFile, "", L_CancelAppointment, False, "", L_System, 9253, DBConnections.ReturnConnection(DBConnections.SelectedConnection))
                    For Each Schedule In ClsGbl.Gbl.SchedulesThatRan
                        ' Count minus one is the last valid index; an empty store gives -1, the
                        ' inner loop does not run and the schedule is left unrecorded.
                        Dim ApmntCnt = SchedulerDataStorage1.Appointments.Items.Count - 1
                        For ApmntIndx = 0 To ApmntCnt
                            ' A recurring schedule is matched through its recurrence Id, a single
                            ' one through its appointment Id.
                            If Schedule.IsRecurring Then
                                'Cancel Recursive Appointment
                                If SchedulerDataStorage1.Appointments.Items(ApmntIndx).RecurrenceInfo IsNot Nothing Then
                                    If SchedulerDataStorage1.Appointments.Items(ApmntIndx).RecurrenceInfo.Id = Schedule.RecurrenceInfo.Id Then
                                        SchedulerDataStorage1.Appointments.Items(ApmntIndx).CustomFields(L_Ran) = Date.Now
                                        Dim RunTimes As List(Of Date) = SchedulerInfo.ReadCustomField(SchedulerDataStorage1.Appointments.Items(ApmntIndx).CustomFields(L_Runtimes))
                                        Dim SysTimes As List(Of Date) = SchedulerInfo.ReadCustomField(SchedulerDataStorage1.Appointments.Items(ApmntIndx).CustomFields(L_SysRunTimes))
                                        ' A Nothing result becomes an empty list, so the first
                                        ' recorded run on an appointment starts both histories.
                                        If RunTimes Is Nothing Then
                                            RunTimes = New List(Of Date)
                                        End If
                                        If SysTimes Is Nothing Then
                                            SysTimes = New List(Of Date)
                                        End If
                                        ' SysRunTimes gets the planned time for this schedule and
                                        ' Runtimes the actual clock time, so both lists gain one
                                        ' entry per recorded run.
                                        SysTimes.Add(ClsGbl.Gbl.ScheduleTimes(ScheduleIndx))
                                        RunTimes.Add(Date.Now)

                                        ' Both lists go back through SetCustomField, the
                                        ' counterpart of ReadCustomField above.
                                        SchedulerDataStorage1.Appointments.Items(ApmntIndx).CustomFields(L_Runtimes) = SchedulerInfo.SetCustomField(RunTimes)
                                        SchedulerDataStorage1.Appointments.Items(ApmntIndx).CustomFields(L_SysRunTimes) = SchedulerInfo.SetCustomField(SysTimes)

                                        ClsGbl.WriteToLog(ClsGbl.ServiceLogFile, "", L_CancelSchedule & Schedule.Subject & " Time: " & ClsGbl.Gbl.ScheduleTimes(ScheduleIndx), False, "", L_System, 9052, DBConnections.ReturnConnection(DBConnections.SelectedConnection))
                                        ' Leaves the appointment scan at the first match, so at
                                        ' most one appointment is updated per schedule.
                                        Exit For
                                    End If
                                End If

                            Else
                                If SchedulerDataStorage1.Appointments.Items(ApmntIndx).Id = Schedule.Id Then
                                    SchedulerDataStorage1.Appointments.Items(ApmntIndx).CustomFields(L_Ran) = Date.Now
                                    Dim RunTimes As List(Of Date) = SchedulerInfo.ReadCustomField(SchedulerDataStorage1.Appointments.Items(ApmntIndx).CustomFields(L_Runtimes))
                                    Dim SysTimes As List(Of Date) = SchedulerInfo.ReadCustomField(SchedulerDataStorage1.Appointments.Items(ApmntIndx).CustomFields(L_SysRunTimes))
                                    If RunTimes Is Nothing Then
                                        RunTimes = New List(Of Date)
                                    End If
                                    If SysTimes Is Nothing Then
                                        SysTimes = New List(Of Date)
                                    End If
                                    SysTimes.Add(ClsGbl.Gbl.ScheduleTimes(ScheduleIndx))
                                    RunTimes.Add(Date.Now)

                                    SchedulerDataStorage1.Appointments.Items(ApmntIndx).CustomFields(L_Runtimes) = SchedulerInfo.SetCustomField(RunTimes)
                                    SchedulerDataStorage1.Appointments.Items(ApmntIndx).CustomFields(L_SysRunTimes) = SchedulerInfo.SetCustomField(SysTimes)
                                    ClsGbl.WriteToLog(ClsGbl.ServiceLogFile, "", L_CancelSchedule & Schedule.Subject & " Time: " & ClsGbl.Gbl.ScheduleTimes(ScheduleIndx), False, "", L_System, 9052, DBConnections.ReturnConnection(DBConnections.SelectedConnection))
                                    Exit For
                                End If
                            End If

                        Next
                        ' Advanced after every scan, matched or not, keeping the pairing with
                        ' ScheduleTimes intact.
                        ScheduleIndx = ScheduleIndx + 1
                    Next
                Catch ex As Exception
                    ClsGbl.WriteToLog(ClsGbl.ServiceLogFile, "", L_HasErrorMessage & ClsGbl.Gbl.ScheduleTimes(ScheduleIndx) & ", Message= " & ex.Message, False, "", L_ErrorAppointment, 9251, DBConnections.ReturnConnection(DBConnections.SelectedConnection))
                End Try
                ClsGbl.WriteToLog(ClsGbl.ServiceLogFile, "", L_Cancel, False, "", L_System, 9254, DBConnections.ReturnConnection(DBConnections.SelectedConnection))
                ' Reset so ServiceApmnts is paired with ScheduleTimes from position 0, the same
                ' list the first loop indexed.
                ScheduleIndx = 0
                Try
                    For Each Schedule In ClsGbl.Gbl.ServiceApmnts

                        Dim ApmntCnt = SchedulerDataStorage1.Appointments.Items.Count - 1
                        For ApmntIndx = 0 To ApmntCnt
                            ' Recurring here means the item has recurrence info and is not an
                            ' exception occurrence; an exception occurrence is matched by its own
                            ' Id instead.
                            Dim Recurrsive As Boolean = False
                            If Schedule.RecurrenceInfo IsNot Nothing AndAlso Schedule.IsException = False Then
                                Recurrsive = True
                            End If
                            If Recurrsive Then
                                'Cancel Recursive Appointment
                                If SchedulerDataStorage1.Appointments.Items(ApmntIndx).RecurrenceInfo IsNot Nothing Then
                                    If SchedulerDataStorage1.Appointments.Items(ApmntIndx).RecurrenceInfo.Id = Schedule.RecurrenceInfo.Id Then
                                        ClsGbl.WriteToLog(ClsGbl.ServiceLogFile, "", L_DeleteRecurring & SchedulerDataStorage1.Appointments.Items(ApmntIndx).Subject, False, "", L_System, 6086, DBConnections.ReturnConnection(DBConnections.SelectedConnection))
                                        ' Works on the L_SysTimes field, a different custom field
                                        ' from the L_SysRunTimes field updated in the first loop.
                                        Dim SysTimes As List(Of Date) = SchedulerInfo.ReadCustomField(SchedulerDataStorage1.Appointments.Items(ApmntIndx).CustomFields(L_SysTimes))
                                        If SysTimes Is Nothing Then
                                            SysTimes = New List(Of Date)
                                        Else
                                            ' List.Remove deletes only the first entry equal to
                                            ' the time and returns False, changing nothing, when
                                            ' none matches; e.g. a list holding the same time
                                            ' twice keeps one copy.
                                            Dim Removed As Boolean = SysTimes.Remove(ClsGbl.Gbl.ScheduleTimes(ScheduleIndx))
                                            ClsGbl.WriteToLog(ClsGbl.ServiceLogFile, "", L_RemoveScheduleTime & Schedule.Subject & " Time: " & ClsGbl.Gbl.ScheduleTimes(ScheduleIndx), False, "", L_System, 9051, DBConnections.ReturnConnection(DBConnections.SelectedConnection))
                                        End If
                                        ' Written back in both branches, so a field that read as
                                        ' Nothing is stored as an empty list.
                                        SchedulerDataStorage1.Appointments.Items(ApmntIndx).CustomFields(L_SysTimes) = SchedulerInfo.SetCustomField(SysTimes)
                                        Exit For
                                    End If
                                End If
                            Else
                                ' Single appointments and exception occurrences are matched by
                                ' appointment Id.
                                If SchedulerDataStorage1.Appointments.Items(ApmntIndx).Id = Schedule.Id Then
                                    ClsGbl.WriteToLog(ClsGbl.ServiceLogFile, "", L_DeleteRecurring & SchedulerDataStorage1.Appointments.Items(ApmntIndx).Subject, False, "", L_System, 6086, DBConnections.ReturnConnection(DBConnections.SelectedConnection))
                                    Dim SysTimes As List(Of Date) = SchedulerInfo.ReadCustomField(SchedulerDataStorage1.Appointments.Items(ApmntIndx).CustomFields(L_SysTimes))
                                    If SysTimes Is Nothing Then
                                        SysTimes = New List(Of Date)
                                    Else
                                        Dim Removed As Boolean = SysTimes.Remove(ClsGbl.Gbl.ScheduleTimes(ScheduleIndx))
                                        ClsGbl.WriteToLog(ClsGbl.ServiceLogFile, "", L_RemoveScheduleTime & Schedule.Subject & " Time: " & ClsGbl.Gbl.ScheduleTimes(ScheduleIndx), False, "", L_System, 9051, DBConnections.ReturnConnection(DBConnections.SelectedConnection))
                                    End If
                                    SchedulerDataStorage1.Appointments.Items(ApmntIndx).CustomFields(L_SysTimes) = SchedulerInfo.SetCustomField(SysTimes)
                                    Exit For
                                End If
                            End If
                        Next
                        ' Advanced per service appointment, matched or not, to stay aligned with
                        ' ScheduleTimes.
                        ScheduleIndx = ScheduleIndx + 1
                    Next

                Catch ex As Exception
                    ClsGbl.WriteToLog(ClsGbl.ServiceLogFile, "", L_HasErrorMessageService & ClsGbl.Gbl.ScheduleTimes(ScheduleIndx) & ", Message= " & ex.Message, False, "", L_ErrorAppointment, 9252, DBConnections.ReturnConnection(DBConnections.SelectedConnection))
                End Try
                ' Cleared before the read-only check and the scheduler refresh that follow.
                ClsGbl.Gbl.SingleExportCalendar = False
                CheckforReadOnly()
                ASScheduler.Refresh()
                ASScheduler.RefreshData()
            End If
            ' Reached on every service or SS path, whether or not the bookkeeping ran.
            ClsGbl.WriteToLog(ClsGbl.ServiceLogFile, "", L_EndTime, False, "", L_System, 9255, DBConnections.ReturnConnection(DBConnections.SelectedConnection))
            ' Set before Application.Exit, which raises closing events on open forms, so handlers
            ' already see the flag.
            ClsGbl.Exiting = True
            Application.Exit()
        Else
            ' A master job that finished is reset here instead of closing the application.
            If ClsGbl.Gbl.MasterJob = True Then
                ClsGbl.Gbl.MasterJob = False
                ' A new empty ASQueueJob and a blank Type replace the finished job before
                ' LoadQueue reloads the queue.
                ClsGbl.Gbl.SchedulerJob = New ASQueueJob
                ClsGbl.Gbl.Type = ""
                LoadQueue()
                LblASInfo.Caption = ""
                ' Only the three listed statuses are shown and start RunCalendars; any other
                ' status leaves the caption blank and runs nothing.
                Select Case ClsGbl.Gbl.CalendarStatus
                    Case L_ScheduleRan
                        LblASInfo.Caption = ClsGbl.Gbl.CalendarStatus
                        RunCalendars()
                    Case L_ScheduleCancel
                        LblASInfo.Caption = ClsGbl.Gbl.CalendarStatus
                        RunCalendars()
                    Case L_CalendarCancel
                        LblASInfo.Caption = ClsGbl.Gbl.CalendarStatus
                        RunCalendars()
                End Select

            Else
                ' Application.Exit returns to the caller rather than ending the process at once,
                ' so Exit Sub ends this method straight away for web export and task runs.
                If ClsGbl.Gbl.WebExport = True Then
                    ClsGbl.Exiting = True
                    Application.Exit()
                    Exit Sub
                ElseIf ClsGbl.Gbl.TaskProcess = True Then
                    ClsGbl.Exiting = True
                    Application.Exit()
                    Exit Sub
                Else
                    ' Every other interactive close ends in CleanUpVarsonClose.
                    CleanUpVarsonClose(WC1)
                End If
            End If
        End If
    End Sub

End Class
End Namespace
