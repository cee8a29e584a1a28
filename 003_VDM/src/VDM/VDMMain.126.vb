' Builds a read-only report of what the scheduler will run and shows it in a `CalendarDetail`
' grid. The report has one row for each combination of appointment, job, view and execution. For
' each appointment in `SchedulerDataStorage1`, it reads the job list from the appointment's custom
' fields. For each job name it opens a `SchedulerJob` and walks that job's views and executions.
' Each row combines appointment timing and recurrence text with the execution's email and export
' settings. A second handler moves the executions list's selection to whichever item is being
' checked.
Imports System.IO
Imports DevExpress.Data.Linq.Helpers
Imports DevExpress.XtraCharts.Native
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraScheduler.Drawing
Imports DevExpress.XtraSpellChecker.Forms
Imports Newtonsoft.Json
Imports VDM.Stats

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Only executions produce rows. An appointment with no `jobName`, or whose jobs have no views
    ''' or executions, adds nothing to the table. Any exception aborts the whole report, so no
    ''' window opens and the partly built table is dropped.
    ''' </summary>
    Private Sub BtnCalendarDetail_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnCalendarDetail.ItemClick
        Try

            ' Rows are later filled by position, `rowNew(0)` to `rowNew(23)`, and the grid formats
            ' `Columns(6)` and `Columns(7)` as dates. The 24 columns must therefore stay in this
            ' order, with Start Date and Expiration at indexes 6 and 7.
            Dim dtResults As New DataTable

            Dim colAppointmentName As DataColumn = dtResults.Columns.Add("Appointment Name", GetType(String))
            Dim colAppointmentDescription As DataColumn = dtResults.Columns.Add("Description", GetType(String))
            Dim colRecur As DataColumn = dtResults.Columns.Add("Recurring", GetType(Boolean))
            Dim colRecurType As DataColumn = dtResults.Columns.Add("Recurrence Type", GetType(String))
            Dim colRecurPattern As DataColumn = dtResults.Columns.Add("Pattern", GetType(String))
            Dim colException As DataColumn = dtResults.Columns.Add("Exception", GetType(Boolean))
            Dim colScheduledDate As DataColumn = dtResults.Columns.Add("Start Date", GetType(DateTime))
            Dim colScheduledEnd As DataColumn = dtResults.Columns.Add("Expiration", GetType(DateTime))
            Dim colData As DataColumn = dtResults.Columns.Add("Data Warehouse", GetType(String))
            Dim colView As DataColumn = dtResults.Columns.Add("View", GetType(String))
            Dim colViewEnabled As DataColumn = dtResults.Columns.Add("View Enabled", GetType(Boolean))
            Dim colJobName As DataColumn = dtResults.Columns.Add("Excecution", GetType(String))
            Dim colJobEnabled As DataColumn = dtResults.Columns.Add("Enabled", GetType(Boolean))
            Dim colEmailProblem As DataColumn = dtResults.Columns.Add("Email if Error",
                                                                      GetType(Boolean))
            Dim colProfileProblem As DataColumn = dtResults.Columns.Add("Email Profile if Error", GetType(String))
            Dim colEmailComplete As DataColumn =
                    dtResults.Columns.Add("Email if Complete", GetType(Boolean))
            Dim colProfileComplete As DataColumn = dtResults.Columns.Add("Email Profile if Complete", GetType(String))
            Dim colAttachment As DataColumn =
                    dtResults.Columns.Add("Attachments Emailed", GetType(Boolean))
            Dim colEmailTo As DataColumn = dtResults.Columns.Add("Recipients", GetType(String))
            Dim colEmailCC As DataColumn = dtResults.Columns.Add("CC", GetType(String))
            Dim colInsights As DataColumn = dtResults.Columns.Add("Insights", GetType(Boolean))
            Dim colNDNE As DataColumn = dtResults.Columns.Add("Don't Export No Data",
                                                          GetType(Boolean))
            Dim colPath As DataColumn =
                    dtResults.Columns.Add("Export Folder", GetType(String))
            Dim colFileName As DataColumn =
                    dtResults.Columns.Add("Export File Name", GetType(String))
            ' `Items` is walked by index, and each row re-reads `Items(i)` for its appointment
            ' columns.
            For i As Integer = 0 To SchedulerDataStorage1.Appointments.Items.Count - 1
                Dim recurinstance As Boolean = False
                ' An item that has a `RecurrencePattern` and is not an exception is an occurrence
                ' tied to a pattern. Its view and job settings are taken from the pattern below,
                ' while exception items keep their own values.
                If SchedulerDataStorage1.Appointments.Items(i).RecurrencePattern IsNot Nothing AndAlso Not SchedulerDataStorage1.Appointments.Items(i).IsException Then
                    recurinstance = True
                End If
                Dim AppData As Date = SchedulerDataStorage1.Appointments.Items(i).CustomFields("AppointmentData")
                Dim Appviews As List(Of String) =
                    SchedulerInfo.ReadCustomField(SchedulerDataStorage1.Appointments.Items(i).CustomFields("ViewAssignments"))
                ' `jobName` holds one or more job names joined by `|`. When it is Nothing, the
                ' appointment is skipped entirely.
                Dim Appjobs As String = SchedulerDataStorage1.Appointments.Items(i).CustomFields("jobName")
                If recurinstance Then
                    AppData = SchedulerDataStorage1.Appointments.Items(i).RecurrencePattern.CustomFields("AppointmentData")
                    Appviews = SchedulerInfo.ReadCustomField(SchedulerDataStorage1.Appointments.Items(i).RecurrencePattern.CustomFields("ViewAssignments"))
                    Appjobs = SchedulerDataStorage1.Appointments.Items(i).RecurrencePattern.CustomFields("jobName")
                End If
                If Appjobs IsNot Nothing Then
                    ' For example, "A|B" splits into two names. Each one is opened separately and
                    ' adds its own set of rows.
                    Dim appjobsarray = Appjobs.Split("|"c)
                    For Each appjob As String In appjobsarray


                        Dim thisjob As New SchedulerJob
                        ' The opened job's `Views` and their `Executions` decide the row count.
                        ' For example, two views with three executions each give six rows, all
                        ' repeating the same appointment columns.
                        thisjob.Open(appjob)
                        For Each thisview As SchedulerView In thisjob.Views

                            For Each thisjobExec As SchedulerExecution In thisview.Executions
                                Dim rowNew As DataRow = dtResults.NewRow()


                                ' Columns 0 to 7 describe the appointment itself, so they repeat
                                ' on every row produced for it.
                                rowNew(0) = (SchedulerDataStorage1.Appointments.Items(i).Subject)
                                rowNew(1) = (SchedulerDataStorage1.Appointments.Items(i).Description)
                                rowNew(2) = (SchedulerDataStorage1.Appointments.Items(i).IsRecurring)
                                ' Recurrence Type and Pattern are filled only for recurring items
                                ' with a `RecurrenceInfo`. Otherwise they stay DBNull, and a
                                ' recurrence type not matched below leaves Pattern empty.
                                If SchedulerDataStorage1.Appointments.Items(i).IsRecurring Then


                                    If SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo IsNot Nothing Then
                                        rowNew(3) = SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.Type.ToString

                                        Select Case SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.Type
                                            Case DevExpress.XtraScheduler.RecurrenceType.Minutely
                                                rowNew(4) = "Recurrence every: " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.Periodicity & " minute(s)"

                                            Case DevExpress.XtraScheduler.RecurrenceType.Hourly
                                                rowNew(4) = "Recurrence every: " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.Periodicity & " hour(s)"
                                            Case DevExpress.XtraScheduler.RecurrenceType.Daily
                                                ' Daily recurrence whose `WeekDays` is exactly
                                                ' `WorkDays` gets a fixed text with no period. Any
                                                ' other day set shows the period, so Periodicity 2
                                                ' gives "Recurrence every: 2 day(s)".
                                                Select Case SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.WeekDays
                                                    Case DevExpress.XtraScheduler.WeekDays.WorkDays
                                                        rowNew(4) = "Daily Reccurence"
                                                    Case Else
                                                        rowNew(4) = "Recurrence every: " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.Periodicity & " day(s)"


                                                End Select


                                            Case DevExpress.XtraScheduler.RecurrenceType.Weekly
                                                ' The weekday text comes from the enum's `ToString`,
                                                ' so several flagged days appear as their names
                                                ' joined in one string.
                                                rowNew(4) = "Weekly Recurrence every " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.Periodicity & " week(s) on " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.WeekDays.ToString

                                            Case DevExpress.XtraScheduler.RecurrenceType.Yearly
                                                ' Yearly with `WeekOfMonth.None` is a fixed calendar
                                                ' date built from `MonthName` and `DayNumber`. For
                                                ' example, Month 3 and DayNumber 15 read "March 15
                                                ' of every year". Any other `WeekOfMonth` is
                                                ' described as a weekday position within the named
                                                ' month.
                                                Select Case SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.WeekOfMonth
                                                    Case DevExpress.XtraScheduler.WeekOfMonth.None
                                                        rowNew(4) = "Monthly Yearly Recurrence on monthly " & MonthName(SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.Month) & " " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.DayNumber & " of every year"

                                                    Case Else
                                                        rowNew(4) = "Monthly Recurrence on  the " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.WeekOfMonth.ToString & " " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.WeekDays.ToString & " of " & MonthName(SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.Month)
                                                End Select


                                            Case DevExpress.XtraScheduler.RecurrenceType.Monthly
                                                ' Monthly follows the same split as yearly but ends
                                                ' with the period. For example, DayNumber 10 and
                                                ' Periodicity 2 give "... 10 every 2 month(s)".
                                                Select Case SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.WeekOfMonth
                                                    Case DevExpress.XtraScheduler.WeekOfMonth.None
                                                        rowNew(4) = "Monthly Recurrence on monthly " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.DayNumber & " every " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.Periodicity & " month(s)"

                                                    Case Else
                                                        rowNew(4) = "Monthly Recurrence on  the " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.WeekOfMonth.ToString & " " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.WeekDays.ToString & " every " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.Periodicity & " month(s)"
                                                End Select
                                        End Select

                                    End If
                                End If

                                ' From here each row takes settings from the current view and
                                ' execution rather than from the appointment.
                                rowNew(5) = (SchedulerDataStorage1.Appointments.Items(i).IsException)
                                rowNew(6) = (SchedulerDataStorage1.Appointments.Items(i).Start)
                                rowNew(7) = (SchedulerDataStorage1.Appointments.Items(i).End)
                                ' The warehouse column shows the job name with folder and
                                ' extension removed, so "Jobs\Sales.job" shows as "Sales".
                                rowNew(8) = (IO.Path.GetFileNameWithoutExtension(thisjob.Name))
                                rowNew(9) = (thisview.View)
                                rowNew(10) = (thisview.Enabled)
                                rowNew(11) = (thisjobExec.JobName)
                                rowNew(12) = (thisjobExec.Enabled)
                                rowNew(13) = (thisjobExec.EmailOnFailure)
                                rowNew(14) = (thisjobExec.FailureEmailProfile)
                                rowNew(15) = (thisjobExec.EmailOnSuccess)
                                rowNew(16) = (thisjobExec.SuccessEmailProfile)
                                rowNew(17) = (thisjobExec.EmailAttachments)
                                rowNew(18) = (thisjobExec.EmailTo)
                                rowNew(19) = (thisjobExec.EmailCC)
                                rowNew(20) = (thisjobExec.Insights)
                                rowNew(21) = (thisjobExec.NoDataNoExport)
                                ' Export folders and file names are collected only for enabled
                                ' outputs. They go in the fixed order Detail, Summary, Chart,
                                ' Pivot, Gauge, Report, each as "Label, value;".
                                Dim pathStr As String = ""
                                Dim fileStr As String = ""
                                If thisjobExec.Details.Enabled Then
                                    pathStr &= "Detail, " & thisjobExec.Details.ExportLocation & ";"
                                    fileStr &= "Detail, " & thisjobExec.Details.FileName & ";"
                                End If
                                ' For example, with only Detail and Chart enabled, the folder
                                ' column reads "Detail, X;Chart, Y;". With no output enabled, both
                                ' columns are empty strings.
                                If thisjobExec.Summary.Enabled Then
                                    pathStr &= "Summary, " & thisjobExec.Summary.ExportLocation & ";"
                                    fileStr &= "Summary, " & thisjobExec.Summary.FileName & ";"
                                End If
                                If thisjobExec.Chart.Enabled Then
                                    pathStr &= "Chart, " & thisjobExec.Chart.ExportLocation & ";"
                                    fileStr &= "Chart, " & thisjobExec.Chart.FileName & ";"
                                End If
                                If thisjobExec.Pivot.Enabled Then
                                    pathStr &= "Pivot, " & thisjobExec.Pivot.ExportLocation & ";"
                                    fileStr &= "Pivot, " & thisjobExec.Pivot.FileName & ";"
                                End If

                                If thisjobExec.Gauge.Enabled Then
                                    pathStr &= "Gauge, " & thisjobExec.Gauge.ExportLocation & ";"
                                    fileStr &= "Gauge, " & thisjobExec.Gauge.FileName & ";"
                                End If
                                ' The finished report output is labelled "Report" rather than by
                                ' its property name.
                                If thisjobExec.FinishedReport.Enabled Then
                                    pathStr &= "Report, " & thisjobExec.FinishedReport.ExportLocation & ";"
                                    fileStr &= "Report, " & thisjobExec.FinishedReport.FileName & ";"
                                End If
                                rowNew(22) = (pathStr)
                                rowNew(23) = (fileStr)
                                ' The row is added only after all 24 positions are set. Columns
                                ' not assigned, such as the pattern for non-recurring items,
                                ' remain DBNull.
                                dtResults.Rows.Add(rowNew)
                            Next
                        Next
                    Next
                End If
            Next
            ' The grid builds its columns from the table. The two date columns are then switched
            ' to the short date format "d", hiding the time of day.
            Dim ctl = New CalendarDetail
            ctl.dvgCalendarDetail.DataSource = dtResults
            CType(ctl.dvgCalendarDetail.MainView, ColumnView).Columns(6).DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime
            CType(ctl.dvgCalendarDetail.MainView, ColumnView).Columns(6).DisplayFormat.FormatString = "d"
            CType(ctl.dvgCalendarDetail.MainView, ColumnView).Columns(7).DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime
            CType(ctl.dvgCalendarDetail.MainView, ColumnView).Columns(7).DisplayFormat.FormatString = "d"
            ' Best-fit is applied after binding, so column widths match the generated report
            ' content.
            ctl.GridView1.BestFitColumns()
            ctl.Show()
        Catch ex As Exception
            ' The message shows only the exception text. The result of the dialog is not used
            ' further.
            Dim result As DialogResult = DevExpress.XtraEditors.XtraMessageBox.Show("Failure: " & ex.Message, "Error")

        End Try
    End Sub

    ''' <summary>
    ''' Toggling an item's check box first makes that item the selected one, so code that reads
    ''' `SelectedIndex` sees the item being checked.
    ''' </summary>
    Private Sub LstExecutions_ItemChecking(ByVal sender As Object, ByVal e As DevExpress.XtraEditors.Controls.ItemCheckingEventArgs) Handles LstExecutions.ItemChecking
        Try
            ' Any error while changing the selection is ignored, so the check itself still goes
            ' ahead.
            LstExecutions.SelectedIndex = e.Index
        Catch ex As Exception

        End Try

    End Sub
End Class
End Namespace
