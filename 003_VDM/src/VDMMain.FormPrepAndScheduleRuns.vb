' Option Compare Text makes the string comparisons below, such as the product-name Select Case and
' the tests against "", ignore case. The code prepares the main form at startup and reads
' scheduler appointments. PrepForm copies application settings, the active connection and the
' recent-items file onto the form's controls. The scheduler helpers read the run times the service
' stores on an appointment, group occurrences by the recurrence series they belong to, and look
' ahead through the data storage for a series' next start.
Option Compare Text

Imports System.ComponentModel
Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraVerticalGrid
Imports VDM.Models.Scheduler

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private Culture As Globalization.CultureInfo
    ''' <summary>
    ''' Holds the schema that was selected when PrepForm ran.
    ''' </summary>
    Private PreviousSchema As String

    ''' <summary>
    ''' Runs the setup steps in order, and a failure at any step skips the rest. Most optional steps
    ''' have their own empty Try blocks so a missing file or connection does not stop the remaining
    ''' setup. Any other exception is logged against the selected connection.
    ''' </summary>
    Private Sub PrepForm()
        Try
            ' The base size is multiplied by the global scale factors. For example, a widthscale
            ' of 1.5 gives a width of 1282 × 1.5 = 1923.
            Width = 1282 * GlobalVars.widthscale
            Height = 773 * GlobalVars.heightscale

            ' Settings are in minutes and the timers take milliseconds. For example, an
            ' IdleTimeOut of 15 gives 15 × 60000 = 900000.
            TmrIdleTimeout.Interval = GlobalVars.VDMSettings.IdleTimeOut * 60000
            TmrHeartbeat.Interval = GlobalVars.VDMSettings.HeartbeatDuration * 60000
            DevExpress.XtraEditors.WindowsFormsSettings.ColumnFilterPopupMode = ColumnFilterPopupMode.Excel
            ' DoubleBuffered is a protected property, so it is set on PanelLinking through
            ' reflection instead of directly.
            GetType(PanelControl).InvokeMember("DoubleBuffered", Reflection.BindingFlags.SetProperty Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic, Nothing, PanelLinking, New Object() {True})
            ConfigureLinkingSurfacePaint(PanelLinking)
            EnsureLinkingAutoArrangeButton()

            lstReportFields.ImageList = SVGCollectionDatatypes

            PropertyGridTable.SelectedObject = New VDMTable
            PropertyGridTable.SelectedObject = Nothing

            ResetTLFilter(True)
            ResetTLGroup(True)
            ResetTLSummary(True)
            ResetTLSort(True)

            'Can't directly edit collections, so creating a string editor to allow it.
            TypeDescriptor.AddAttributes(GetType(System.Collections.Specialized.StringCollection),
                    New Attribute() {New System.ComponentModel.EditorAttribute(
                    "System.Windows.Forms.Design.StringCollectionEditor, System.Design, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a",
                    GetType(System.Drawing.Design.UITypeEditor)
                )}
            )

            'Force initialize procedures during load in order to avoid uncessary delays throughout the application
            Try
                ' An initialization failure is ignored so that form preparation continues.
                dvgReportResults.ForceInitialize()
            Catch ex As Exception
            End Try

            ' Both branches select NavBarItemView and differ only in the page shown: view-only
            ' users land on the details page, others on tables and fields.
            If GlobalVars.ViewOnly = True Then
                NavigationFrameMain.SelectedPage = NavPageDetails
                NavBarMain.SelectedItem = NavBarItemView
            Else
                NavigationFrameMain.SelectedPage = NavPageTablesAndFields
                NavBarMain.SelectedItem = NavBarItemView
            End If
            NavBarMain.SelectedItem = NavBarItemView
            NavBarProfiles.SelectedItem = NavBarItemEmail
            iOpen.Hint = "Open a View"
            iSave.Hint = "Save the Current View"
            iSaveAs.Hint = "Save View with a different name"
            ResetToolStripMenuItem.Hint = "Reset " & GlobalVars.ApplicationName
            btnSearch.Caption = "Run View"

            If GlobalVars.VDMSettings.UpdateAvailable = True Then
                UpdateCategory.Visible = True
            End If

            ' Because of Option Compare Text, these product names match regardless of case. Any
            ' other name gets the default VDMv7 icon.
            Select Case Application.ProductName
                Case "Summit Insight™"
                    Icon = AppResources.zaldatro_blue_white_Y37_icon
                Case "Analytics"
                    Icon = AppResources.zaldatro_blue_white_Y37_icon
                Case Else
                    Icon = AppResources.VDMv7
            End Select

            PreviousSchema = GlobalVars.SelectedSchema

            ' When implied AND is off, AdvancedFiltering is applied at startup and the setting is
            ' written back as False.
            If GlobalVars.VDMSettings.ImpliedandOption = True Then
                ImpliedANDToolStripMenuItem.Checked = True
            Else
                ImpliedANDToolStripMenuItem.Checked = False
                AdvancedFiltering()
                GlobalVars.VDMSettings.ImpliedandOption = False
            End If

            rbnMMOptions.Visible = True

            ' The checkbox and its status caption are kept in step, so the caption always reflects
            ' the stored setting.
            If GlobalVars.VDMSettings.CSG = True Then
                chkClientSideGrouping.Checked = True
                tssClientSideGrouping.Caption = "CSG Enabled"
            Else
                chkClientSideGrouping.Checked = False
                tssClientSideGrouping.Caption = "CSG Disabled"
            End If

            If GlobalVars.VDMSettings.CSS = True Then
                chkClientSideSorting.Checked = True
                tssClientSideSorting.Caption = "CSS Enabled"
            Else
                chkClientSideSorting.Checked = False
                tssClientSideSorting.Caption = "CSS Disabled"
            End If

            ' The four speed-filter menu items are enabled or disabled together from a single
            ' setting.
            If GlobalVars.VDMSettings.SmartFiltering = True Then
                AddEqualSpeedFilterToolStripMenuItem.Enabled = True
                AddNotEqualSpeedFilterToolStripMenuItem.Enabled = True
                SummaryAddEqualSpeedFilterToolStripMenuItem.Enabled = True
                SummaryAddNotEqualSpeedFilterToolStripMenuItem.Enabled = True
            Else
                AddEqualSpeedFilterToolStripMenuItem.Enabled = False
                AddNotEqualSpeedFilterToolStripMenuItem.Enabled = False
                SummaryAddEqualSpeedFilterToolStripMenuItem.Enabled = False
                SummaryAddNotEqualSpeedFilterToolStripMenuItem.Enabled = False
            End If

            ' A value of 0 is treated as unset and replaced by 2500.
            If GlobalVars.VDMSettings.MaxListSize = 0 Then
                GlobalVars.VDMSettings.MaxListSize = 2500
            End If

            Try
                If GlobalVars.AppConnections.SelectedConnection <> "" Then
                    ' The standard ADO.NET DataSourceInformation collection has one row. Columns 1
                    ' and 2 are the product name and product version, so ConnectionVersion becomes
                    ' "(name - version)". If no connection is selected or the lookup fails,
                    ' ConnectionVersion keeps its previous value.
                    Dim dt As DataTable = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.Connection.GetSchema("DataSourceInformation")

                    Dim SName As String = dt.Rows(0)(1)
                    Dim SVer As String = dt.Rows(0)(2)
                    GlobalVars.ConnectionVersion = "(" & SName & " - " & SVer & ")"

                End If
            Catch ex As Exception
            End Try

            Try
                ' RECENT is read one entry per line and added in file order. If the file is
                ' missing or unreadable, the recent list is simply left empty.
                Dim lines As String() = System.IO.File.ReadAllLines(GlobalVars.VDMSettings.AppData & "\RECENT")
                Dim sbig As Integer = lines.Count() - 1
                For s As Integer = 0 To sbig
                    RecentToolStripMenuItem.Strings.Add(lines(s))
                Next
            Catch ex As Exception
            End Try
            SetDefaultControl(GlobalVars.RunInfo.View)
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Error prepping form. " & ex.Message, False, "PrepForm", "Error", 10, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try


    End Sub

    ''' <summary>
    ''' The RunningFromService custom field is read first as a String only to test whether it is
    ''' present, then read again as a list of run times. The result is True when any run time lies
    ''' within the appointment's own Start to End, inclusive. For example, for a 09:00–09:30
    ''' appointment, a run at 09:10 gives True and a run at 09:31 gives False. No match, an absent
    ''' field, or any exception leaves the default False.
    ''' </summary>
    Private Function ScheduleRunning(Apmt As Appointment) As Boolean
        Try
            If Apmt Is Nothing Then
                ScheduleRunning = False
                Exit Function
            End If

            Dim RunInfoString As String
            RunInfoString = SchedulerCustomFieldReader.ReadCustomField(Of String)(Apmt.CustomFields("RunningFromService"))

            If RunInfoString Is Nothing Then
                ScheduleRunning = False
                Exit Function
            End If

            Dim RunningTimes As List(Of DateTime)
            RunningTimes = SchedulerCustomFieldReader.ReadCustomField(Of List(Of DateTime))(Apmt.CustomFields("RunningFromService"))

            For s As Integer = 0 To RunningTimes.Count - 1
                If RunningTimes(s) <= Apmt.End AndAlso RunningTimes(s) >= Apmt.Start Then
                    ScheduleRunning = True
                    Exit Function
                End If
            Next

        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Works like the single-argument overload, except that the run times come from Apmt while the
    ''' time window comes from CallingApmt. This lets a run recorded on one appointment be checked
    ''' against another occurrence's slot. If CallingApmt is Nothing, the exception is swallowed and
    ''' the result is False.
    ''' </summary>
    Private Function ScheduleRunning(Apmt As Appointment, CallingApmt As Appointment) As Boolean
        Try
            If Apmt Is Nothing Then
                ScheduleRunning = False
                Exit Function
            End If

            Dim RunInfoString As String
            RunInfoString = SchedulerCustomFieldReader.ReadCustomField(Of String)(Apmt.CustomFields("RunningFromService"))

            If RunInfoString Is Nothing Then
                ScheduleRunning = False
                Exit Function
            End If

            Dim RunningTimes As List(Of DateTime)
            RunningTimes = SchedulerCustomFieldReader.ReadCustomField(Of List(Of DateTime))(Apmt.CustomFields("RunningFromService"))

            For s As Integer = 0 To RunningTimes.Count - 1
                If RunningTimes(s) <= CallingApmt.End AndAlso RunningTimes(s) >= CallingApmt.Start Then
                    ScheduleRunning = True
                    Exit Function
                End If
            Next

        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Builds a key shared by every occurrence of a series. An occurrence is resolved to its
    ''' pattern, and the pattern's RecurrenceInfo Id is used. Otherwise the appointment's own
    ''' RecurrenceInfo Id is used, then its Id, and finally "" when none exists or an exception
    ''' occurs.
    ''' </summary>
    Private Function GetAppointmentSeriesKey(appt As Appointment) As String
        Try
            If appt Is Nothing Then
                Return ""
            End If

            Dim sourceAppt As Appointment = appt

            If appt.RecurrencePattern IsNot Nothing Then
                sourceAppt = appt.RecurrencePattern
            End If

            If sourceAppt IsNot Nothing AndAlso sourceAppt.RecurrenceInfo IsNot Nothing Then
                Return sourceAppt.RecurrenceInfo.Id.ToString()
            End If

            ' This differs from the previous check only when a pattern exists but has no
            ' RecurrenceInfo of its own.
            If appt.RecurrenceInfo IsNot Nothing Then
                Return appt.RecurrenceInfo.Id.ToString()
            End If

            If appt.Id IsNot Nothing Then
                Return appt.Id.ToString()
            End If
        Catch ex As Exception
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' When both keys are non-empty they are compared ignoring case. Otherwise the comparison falls
    ''' back to the raw Ids, and a missing appointment or Id gives False.
    ''' </summary>
    Private Function IsSameAppointmentSeries(sourceAppt As Appointment, candidateAppt As Appointment) As Boolean
        Dim sourceSeriesKey As String = GetAppointmentSeriesKey(sourceAppt)
        Dim candidateSeriesKey As String = GetAppointmentSeriesKey(candidateAppt)

        If sourceSeriesKey <> "" AndAlso candidateSeriesKey <> "" Then
            Return String.Equals(sourceSeriesKey, candidateSeriesKey, StringComparison.OrdinalIgnoreCase)
        End If

        If sourceAppt Is Nothing OrElse candidateAppt Is Nothing OrElse sourceAppt.Id Is Nothing OrElse candidateAppt.Id Is Nothing Then
            Return False
        End If


        Return String.Equals(sourceAppt.Id.ToString(), candidateAppt.Id.ToString(), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns the next start strictly after now, or Nothing. A non-recurring appointment yields
    ''' its Start only if that is still in the future. For a recurring one, the storage is queried
    ''' over growing windows and the first occurrence of the same series that starts after now is
    ''' returned. No occurrence, an ended series, or an exception gives Nothing.
    ''' </summary>
    Private Function GetNextRuntime(appt As Appointment) As DateTime?
        Try
            If appt Is Nothing Then
                Return Nothing
            End If

            Dim currentTime As DateTime = DateTime.Now

            If Not appt.IsRecurring Then
                Return If(appt.Start > currentTime, appt.Start, CType(Nothing, DateTime?))
            End If

            ' Series without an end date, or ending after a count of occurrences, are searched up
            ' to ten years ahead.
            Dim scanEnd As DateTime = currentTime.AddYears(10)
            If appt.RecurrenceInfo IsNot Nothing AndAlso appt.RecurrenceInfo.Range = RecurrenceRange.EndByDate Then
                ' If End is midnight of day D, the series still counts as live until midnight of
                ' D+1, so occurrences on D itself are found.
                If appt.RecurrenceInfo.End.AddDays(1) <= currentTime Then
                    Return Nothing
                End If
                ' RecurrenceInfo.End appears to be normalized to midnight; pad one day so selected-date series are included.
                scanEnd = appt.RecurrenceInfo.End.AddDays(1)
            End If

            Dim scanStart As DateTime = currentTime.AddSeconds(1)

            ' Each window is measured from scanStart, so the 366-day and 3660-day passes also
            ' rescan the earlier range. The nearby months are checked cheaply first, and the wider
            ' ranges are searched only when needed.
            For Each scanWindowDays As Integer In New Integer() {32, 366, 3660}
                Dim scanWindowEnd As DateTime = scanStart.AddDays(scanWindowDays)
                If scanWindowEnd > scanEnd Then
                    scanWindowEnd = scanEnd
                End If

                ' The window collapses when the series end is already at or before scanStart.
                If scanWindowEnd <= scanStart Then
                    Exit For
                End If

                ' GetAppointments expands recurring series into their individual occurrences
                ' within the interval, which lets them be matched against appt's series.
                Dim occurrences As AppointmentBaseCollection = SchedulerDataStorage1.GetAppointments(New TimeInterval(scanStart, scanWindowEnd - scanStart))
                For Each occurrence As Appointment In occurrences
                    If occurrence.Start > currentTime AndAlso IsSameAppointmentSeries(appt, occurrence) Then
                        Return occurrence.Start
                    End If
                Next

                ' Once a window has reached scanEnd, wider windows would find nothing new.
                If scanWindowEnd >= scanEnd Then
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try

        Return Nothing
    End Function

End Class
