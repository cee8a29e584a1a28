' Finishes a search run and opens view files for the main ribbon form, working through the shared
' VDMUserCurrent session object and VDMDatabaseConnection. When a run ends, the tick handler
' re-enables the search controls and clears SearchInProgress. For a scheduler run it also exports
' the job, records usage and keeps a per-schedule list of failed-email entries, which the service
' process copies onto the matching stored appointment. For a VoVQ run it restarts the queue.
' OpenView decides by file extension whether to load a plain view or a view-of-views, and updates
' the recent-files list and the visible navigation page. Option Compare Text makes every string
' comparison here case-insensitive, including the Select Case matches, the product-name checks and
' the recent-list lookups.
Option Compare Text

Imports System.IO
Imports DevExpress.DashboardCommon
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraScheduler
Imports NAudio.Wave
Imports System.Net.Mail
Imports System.ServiceProcess
Imports VB = Microsoft.VisualBasic
Imports DevExpress.XtraPivotGrid
Imports System.Data.SqlClient
Imports Oracle.ManagedDataAccess.Client
Imports System.Net.Http

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Completion handler for a search: restores the UI to its idle state, then does post-run work
    ''' chosen by VDMUserCurrent.Type. Any other Type value only gets the UI reset and the sound.
    ''' </summary>
    Private Sub tmrVDM_Tick()

        Try
            btnSearch.Enabled = True
            btnViewSqlQuery.Enabled = True
            iOpen.Enabled = True
            RecentToolStripMenuItem.Enabled = True

            btnAbortSearch.Visibility = BarItemVisibility.Always
            ResetToolStripMenuItem.Enabled = True

            ProgressBar1.EditValue = 0
            ProgressBar1.Visibility = BarItemVisibility.Never
            ' Turning the timer off here makes the completion work run once per search rather than
            ' on every tick.
            tmrVDM.Enabled = False
            tmrSearch.Stop()
            ' SearchInProgress is shared state, so clearing it is what lets another search start.
            VDMDatabaseConnection.SearchInProgress = False

            PlayCompilationSound()

            Select Case VDMUserCurrent.Type

                Case "Scheduler"

                    VDMUserCurrent.SchedulerJob.Job.Export()
                    ShowAppointmentsInScheduler()

                    ' SchedulesThatRan holds each schedule already counted, so SchedulesRan grows
                    ' by one per distinct schedule however often that schedule runs while it stays
                    ' in the list.
                    If VDMUserCurrent.SchedulesThatRan.Contains(VDMUserCurrent.SchedulerJob.Schedule) = False Then
                        VDMLicensingUsage.SchedulesRan += 1
                        VDMUserCurrent.SchedulesThatRan.Add(VDMUserCurrent.SchedulerJob.Schedule)
                    End If


                    ' The schedule's "CustomList" custom field stores the entry list in serialized
                    ' form; an unreadable or absent field gives Nothing, which becomes an empty
                    ' list so the Contains and Add calls below work.
                    Dim CustomList As List(Of String) = SchedulerInfo.ReadCustomField(CType(VDMUserCurrent.SchedulerJob.Schedule, DevExpress.XtraScheduler.IPersistentObject).CustomFields("CustomList"))
                    If IsNothing(CustomList) Then CustomList = New List(Of String)

                    ' The key has the form "View - JobName - timestamp", with the timestamp to the
                    ' second on a 12-hour clock with an AM/PM marker, so the same job can be
                    ' recorded only once within the same second.
                    Dim JobInfo() As String = {VDMUserCurrent.SchedulerJob.Job.View, " - ", VDMUserCurrent.SchedulerJob.Job.JobName, " - ", Date.Now.ToString("yyyy-MM-dd hh:mm:ss tt")}
                    If CustomList.Contains(String.Concat(JobInfo)) = False Then

                        ' An empty FailedJobValue leads to the ExecutionsFailed count, a 9040 log
                        ' entry and a new key in the list; a non-empty value is handled separately
                        ' below with a 9041 entry.
                        If VDMUserCurrent.SchedulerJob.FailedJobValue = "" Then

                            VDMLicensingUsage.ExecutionsFailed += 1
                            Dim MessageData() As String = {"The following job had some data and it was exported but the Email condition failed. Job: ", VDMUserCurrent.SchedulerJob.Job.View, " - ", VDMUserCurrent.SchedulerJob.Job.JobName, " - ", Date.Now.ToString("yyyy-MM-dd hh:mm:ss tt")}
                            WriteToLog(LogType:=LogClients, SubjectData:=VDMUserCurrent.View.ViewName,
                                MessageData:=String.Concat(MessageData), Show:=False, Caption:="", Cursor:=vbNullString,
                                  MessageNumber:=9040, Connection:=VDMDatabaseConnection.ReturnConnection(VDMDatabaseConnection.SelectedConnection))

                            CustomList.Add(String.Concat({VDMUserCurrent.SchedulerJob.Job.View, " - ", VDMUserCurrent.SchedulerJob.Job.JobName, " - ", Date.Now.ToString("yyyy-MM-dd hh:mm:ss tt")}))
                            ' Writing the list back through SetCustomField keeps the stored field
                            ' in the same serialized form that ReadCustomField expects.
                            CType(VDMUserCurrent.SchedulerJob.Schedule, DevExpress.XtraScheduler.IPersistentObject).CustomFields.Item("CustomList") = SchedulerInfo.SetCustomField(CustomList)

                            ' In the service process the updated list must also reach the matching
                            ' appointment in SchedulerDataStorage1; otherwise
                            ' ScheduleDataGridviewData is called instead.
                            If VDMUserCurrent.ServiceProcess Then
                                SetSchedulerInfoForAllAppointments(True)

                                For AppointmentCounter = 0 To SchedulerDataStorage1.Appointments.Items.Count - 1
                                    ' The recurring check depends only on the current schedule,
                                    ' not on the loop item, so it gives the same answer on every
                                    ' pass.
                                    Dim RecurringEvent As Boolean = False

                                    'Attempt to speed it up if it is not a recurring event 
                                    If VDMUserCurrent.SchedulerJob.Schedule.RecurrenceInfo IsNot Nothing Then
                                        If VDMUserCurrent.SchedulerJob.Schedule.IsException = False Then
                                            RecurringEvent = True
                                        End If
                                    End If

                                    ' Occurrences of one recurring series share RecurrenceInfo.Id,
                                    ' so a series is matched on that value; a single or exception
                                    ' appointment is matched on its persistent Id instead.
                                    If RecurringEvent Then

                                        If SchedulerDataStorage1.Appointments.Items(AppointmentCounter).RecurrenceInfo IsNot Nothing Then
                                            If SchedulerDataStorage1.Appointments.Items(AppointmentCounter).RecurrenceInfo.Id = VDMUserCurrent.SchedulerJob.Schedule.RecurrenceInfo.Id Then
                                                ' The list is read again from the schedule and
                                                ' serialized again, so the appointment gets exactly
                                                ' what was just stored on the schedule; Exit For
                                                ' stops at the first match.
                                                CType(SchedulerDataStorage1.Appointments.Items(AppointmentCounter), IPersistentObject).CustomFields("CustomList") = SchedulerInfo.SetCustomField(SchedulerInfo.ReadCustomField(CType(VDMUserCurrent.SchedulerJob.Schedule, IPersistentObject).CustomFields("CustomList")))
                                                Exit For
                                            End If
                                        End If
                                    Else
                                        If CType(SchedulerDataStorage1.Appointments.Items(AppointmentCounter), IPersistentObject).Id = CType(VDMUserCurrent.SchedulerJob.Schedule, IPersistentObject).Id Then
                                            CType(SchedulerDataStorage1.Appointments.Items(AppointmentCounter), IPersistentObject).CustomFields("CustomList") = SchedulerInfo.SetCustomField(SchedulerInfo.ReadCustomField(CType(VDMUserCurrent.SchedulerJob.Schedule, IPersistentObject).CustomFields("CustomList")))
                                            Exit For
                                        End If
                                    End If
                                Next

                            Else
                                ScheduleDataGridviewData()
                            End If

                        End If
                    End If

                    ' A non-empty FailedJobValue carries the job details, which go into the 9041
                    ' log text with blank lines around them.
                    If VDMUserCurrent.SchedulerJob.FailedJobValue <> "" Then
                        WriteToLog(LogType:=LogClients, SubjectData:=VDMUserCurrent.View.ViewName,
                                MessageData:="The following job had some data and it was exported. Job: " & vbCrLf & VDMUserCurrent.SchedulerJob.FailedJobValue & vbCrLf & vbCrLf & "Email condition failed.", Show:=False, Caption:="", Cursor:=vbNullString, MessageNumber:=9041, Connection:=VDMDatabaseConnection.ReturnConnection(VDMDatabaseConnection.SelectedConnection))
                    End If

                    ' Usage is saved for every scheduler run, whether or not a failure entry was
                    ' added.
                    SaveScheduleUsage(True)

                Case "VoVQ"
                    ' The VoVQ job list is emptied before StartVoVQ so that no jobs from the
                    ' earlier run are left in it.
                    VDMUserCurrent.VoVQ.Jobs = New List(Of String)
                    StartVoVQ()

            End Select


        Catch ex As Exception
            ' Any exception is logged as 6086 without showing the user, and every later step is
            ' skipped; for example, if Export throws, the usage is not saved.
            WriteToLog(LogType:=LogClients, SubjectData:=VDMUserCurrent.View.ViewName,
                       MessageData:=ex.Message, Show:=False, Caption:="", Cursor:=vbNullString, MessageNumber:=6086, Connection:=VDMDatabaseConnection.ReturnConnection(VDMDatabaseConnection.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Builds the window title from the running product name; an empty JobName gives the bare
    ''' product title, and any other value is appended after three spaces. Any unlisted product name
    ''' falls to the Desktop title.
    ''' </summary>
    Function GetFormText(JobName As String) As String
        Dim FormText As String = ""

        If JobName = "" Then
            Select Case Application.ProductName
                Case "Garnonor Data Manager"
                    FormText = "Garnonor Data Manager"
                Case "Garnonor Data Manager 2"
                    FormText = "Garnonor Data Manager 2"
                Case Else
                    FormText = "Garnonor Data Manager Desktop"
            End Select
        Else
            Select Case Application.ProductName
                Case "Garnonor Data Manager"
                    FormText = "Garnonor Data Manager   " & JobName
                Case "Garnonor Data Manager 2"
                    FormText = "Garnonor Data Manager 2   " & JobName
                Case Else
                    FormText = "Garnonor Data Manager Desktop   " & JobName
            End Select
        End If

        Return FormText
    End Function

    ''' <summary>
    ''' Loads a view file into the form. With Reset set, a new view is created and the form is
    ''' cleared before loading, so nothing from the previous view is left behind.
    ''' </summary>
    Public Sub OpenView(FileName As String, Reset As Boolean)

        If Reset = True Then
            CreateNewView()
            ResetForm()
            VDMUserCurrent.IsVoV = False
        End If

        SaveFile = FileName

        ' The extension is upper-cased before the check, so ".vdmx" and ".VDMX" both take this
        ' branch; a name with any other extension loads nothing but still reaches the navigation
        ' code below.
        If SaveFile.ToUpper.EndsWith(".VDM") Or SaveFile.ToUpper.EndsWith(".VDMX") Then

            VoVName = ""

            ' The statement is rebuilt after the load so that it matches the loaded view's
            ' settings before connections are set up.
            VDMUserCurrent.View = LoadVDMView(FileName, False, False, Nothing)

            'Re-create statement
            SetAndCreateStatement()

            SetupConnections(VDMDatabaseConnection.ReturnConnection(VDMDatabaseConnection.SelectedConnection), False)
            ribbonPageExportNoPreview.Enabled = True

            Me.Text = GetFormText(SaveFile)

            IsView = True

            Try
                'code added into increment MRU if View exists... Does NOT add file if it is removed. and MRU list is not increased
                'in case file has been removed in list and it cannot be added, it errors out to avoid duplicate updates to registry
                For i = 0 To RecentToolStripMenuItem.Strings.Count - 1
                    ' A path already in the recent list is removed so it can be re-added at the
                    ' end as the newest. Setting i to Count pushes the counter past the loop's
                    ' fixed upper bound, which ends the loop after the first removal and avoids
                    ' reading indexes that the removal has shifted.
                    If RecentToolStripMenuItem.Strings.Item(i).ToString = SaveFile Then
                        RecentToolStripMenuItem.Strings.RemoveAt(i)
                        i = RecentToolStripMenuItem.Strings.Count
                    End If
                Next
                'code updates MRU list
                If RecentToolStripMenuItem.Strings.Count > 9 Then
                    RecentToolStripMenuItem.Strings.RemoveAt(0)
                    RecentToolStripMenuItem.Strings.Add(SaveFile)
                Else
                    RecentToolStripMenuItem.Strings.Add(SaveFile)
                End If
            Catch ex As Exception

            End Try

            'Ask to run the view
            If AskToRunView Then
                Dim YesNo As New VDMYesNoMessageBox
                YesNo.LabelControl1.Text = CurrentViewName & " executed automatically when it was opened. Would you like to execute it again this time?"
                YesNo.YesNoType = "YesNo"
                YesNo.ShowDialog()

                If YesNo.Response = "Yes" Then
                    btnSearch.PerformClick()
                Else
                    AskToRunView = False
                    VDMUserCurrent.View.SavedDetailData = New DataTable
                End If

            End If

            'Also allow for the compatability with *.vqm and *.vov
        ElseIf SaveFile.ToUpper.EndsWith(".VQM") Or SaveFile.ToUpper.EndsWith(".VOV") Then

            Me.Text = GetFormText(SaveFile)
            VoVName = SaveFile

            Try
                'code added into increment MRU if View exists... Does NOT add file if it is removed. and MRU list is not increased
                'in case file has been removed in list and it cannot be added, it errors out to avoid duplicate updates to registry
                For i = 0 To RecentToolStripMenuItem.Strings.Count - 1
                    If RecentToolStripMenuItem.Strings.Item(i).ToString = SaveFile Then
                        RecentToolStripMenuItem.Strings.RemoveAt(i)
                        i = RecentToolStripMenuItem.Strings.Count
                    End If
                Next
                'code updates MRU list
                If RecentToolStripMenuItem.Strings.Count > 9 Then
                    RecentToolStripMenuItem.Strings.RemoveAt(0)
                    RecentToolStripMenuItem.Strings.Add(SaveFile)
                Else
                    RecentToolStripMenuItem.Strings.Add(SaveFile)
                End If
            Catch ex As Exception

            End Try

            VDMUserCurrent.VoV = LoadVDMView(SaveFile, False, False, Nothing)

            VDMUserCurrent.IsVoV = True

            SetupConnections(VDMDatabaseConnection.ReturnConnection(VDMDatabaseConnection.SelectedConnection), False)

            ' The filter and group-by settings are cleared so that none from a previously loaded
            ' single view carry over to the view-of-views.
            ResetTLFilter(True)
            ResetTLGroup(True)

            ClearFilterFields(True)
            ClearGroupByFields(True)

            txtFilterStatement.Text = ""

        End If

        ' ViewIsLoading is set on every path through this method, whichever branch ran.
        ViewIsLoading = True

        ' With ConnectToDatabase or IsVoV set, the Details page is shown; otherwise the Tables and
        ' Fields page is shown, but only for a view that does not use an advanced query, and in
        ' that case the page stays as it was.
        If ConnectToDatabase Or IsVoV Then

            lblSelectedPage.Text = Me.nbiDetails.Text
            NavigationFrameMain.SelectedPage = NavPageDetails
            NavBarMain.SelectedItem = NavBarItemView
            nbiDetails.Appearance.Font = New System.Drawing.Font(nbiTablesAndFields.Appearance.Font, FontStyle.Bold)

        Else
            If VDMUserCurrent.View.UseAdvancedQuery = False Then

                lblSelectedPage.Text = Me.nbiTablesAndFields.Text
                NavigationFrameMain.SelectedPage = NavPageTablesAndFields

                nbiTablesAndFields.Appearance.Font = New System.Drawing.Font(nbiTablesAndFields.Appearance.Font, FontStyle.Bold)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resets the chart by emptying the stored chart layout stream and replacing the chart control
    ''' with a new, hidden one docked to fill its page, so no series or settings from the old chart
    ''' remain.
    ''' </summary>
    Private Sub ClearChartData()

        Try

            VDMUserCurrent.View.ChartInfo = New MemoryStream

            Me.ChartControl1.Dispose()
            Me.ChartControl1 = New DevExpress.XtraCharts.ChartControl

            Me.NavPageAdvChart.Controls.Add(Me.ChartControl1)
            ChartControl1.Dock = DockStyle.Fill
            ChartControl1.Visible = False
            NavPageAdvChart.Refresh()

        Catch ex As Exception

            ' A failure is logged as 1400 and also shown to the user, because a half-replaced
            ' control may leave the chart page unusable.
            WriteToLog(LogType:=LogClients, SubjectData:=VDMUserCurrent.View.ViewName,
                                MessageData:="Chart could not be cleared: " & ex.Message, Show:=False, Caption:="Clear Chart Data Exception", Cursor:=vbNullString, MessageNumber:=1400, Connection:=VDMDatabaseConnection.ReturnConnection(VDMDatabaseConnection.SelectedConnection))

            DevExpress.XtraEditors.XtraMessageBox.Show("Chart could not be cleared.  The application may require that you restart", "Unable to Clear Chart")
        End Try

    End Sub

End Class
End Namespace
