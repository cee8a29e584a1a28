' Imports legacy scheduler job files, logs appointment edits, deletions and inserts, and sets up a
' background service from the main ribbon form. The legacy import first loads every selected file
' through FMain.SelectedScheduler. For each job it then finds or creates a SchedulerView, makes it
' FMain.CurrentView, and adds one SchedulerExecution built from the job and from that view's
' LegacyInfoView. The change and delete handlers may first save the view to local XML. All three
' appointment handlers then log the first affected appointment, or log a fixed fallback entry if
' building the log entry throws. Option Compare Text makes every = and Select Case string test
' here case-insensitive, which affects view matching, legacy parameter matching and config setting
' names.
Option Compare Text

Imports Newtonsoft.Json.Linq
Imports System.Configuration
Imports System.Runtime.InteropServices
Imports PELLANIA.Classes
Imports DevExpress.XtraSplashScreen
Imports DevExpress.XtraPrinting

Namespace PELLANIA
Partial Public Class PELLANIAMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' The dialog is reused across clicks, so the import resets its filter, file name and
    ''' multiselect flag before each ShowDialog.
    ''' </summary>
    Friend WithEvents OFDLegacyASJobs As OpenFileDialog

    ''' <summary>
    ''' Imports the selected legacy job files. Each job goes under a scheduler view keyed by the
    ''' job's file name, and each job becomes one execution in that view. Any exception ends the
    ''' import and its message is shown; views and executions added before the failure stay in place.
    ''' </summary>
    Private Sub BtnAddLegacyJobs_ItemClick(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAddLegacyJobs.ItemClick
        Try
            OFDLegacyASJobs.Filter = AllFilesFilter & GetString(408218)
            OFDLegacyASJobs.FileName = ""
            OFDLegacyASJobs.Multiselect = True
            Dim result As DialogResult = OFDLegacyASJobs.ShowDialog
            ' Only Cancel stops the import; any other dialog result goes on to read FileNames.
            If result = DialogResult.Cancel Then Return

            ' Declared outside the inner Try so the Finally can reach it; it is still Nothing if
            ' ShowProgressPanel itself throws.
            Dim overlayHandle As IOverlaySplashScreenHandle = Nothing
            Try
                overlayHandle = ShowProgressPanel()
                Dim LegacyJobs As New List(Of AutoSchedulerJob)
                Dim Views As New List(Of ViewInfo)
                ' All files are loaded before any view is touched. If the second of three files
                ' fails to load, no view or execution is added at all.
                For Each legacyfile As String In Me.OFDLegacyASJobs.FileNames
                    LegacyJobs.Add(FMain.SelectedScheduler.LoadASJobLegacy(legacyfile))
                Next

                For Each LegacyJob As AutoSchedulerJob In LegacyJobs
                    Dim alreadyloaded As Boolean = False

                    ' Views are matched to the job by file name, case-insensitively, and the first
                    ' match wins. Importing a file whose view already exists adds another
                    ' execution to that view and keeps its existing LegacyInfoView.
                    For Each view As SchedulerView In FMain.SelectedScheduler.Views
                        If view.View = LegacyJob.FileName Then
                            alreadyloaded = True
                            FMain.CurrentView = view

                            Exit For
                        End If
                    Next
                    If alreadyloaded = False Then
                        'Add new Group
                        Dim NewView As New SchedulerView

                        NewView.View = LegacyJob.FileName

                        FMain.SelectedScheduler.Views.Add(NewView)

                        ' The new view is added to the list as a checked item, then selected and
                        ' shown in the property grid.
                        LstSchedulerViews.Items.Add(NewView.View, True)

                        LstSchedulerViews.SelectedItem = NewView.View

                        FMain.CurrentView = NewView

                        PropertyGridAll.SelectedObject = NewView

                        'Load layout info
                        If System.IO.File.Exists(LegacyJob.FileName) Then
                            ' The job file is also read as a view layout, and the returned
                            ' ViewInfo becomes the source of the parameters copied into the
                            ' execution below.
                            FMain.CurrentView.LegacyInfoView = MnuImportViewLayout_Click(LegacyJob.FileName, False, True, Nothing)
                        Else
                            ' Without a layout file the view still gets a LegacyInfoView, so the
                            ' parameter copy below reads a fresh ViewInfo.
                            FMain.CurrentView.LegacyInfoView = New ViewInfo
                        End If
                    End If


                    ' One execution is created per legacy job and is attached to whichever view is
                    ' current after the lookup above.
                    Dim NewExecution As New SchedulerExecution
                    NewExecution.JobName = LegacyJob.JobName
                    NewExecution.ConnectionProfileName = LegacyJob.ConnectionProfile
                    NewExecution.SeparateSession = LegacyJob.SeparateInstance
                    NewExecution.EmailOnFailure = LegacyJob.EmailOnFailure
                    NewExecution.FailureEmailProfile = LegacyJob.EmailFailureProfile

                    NewExecution.EmailOnSuccess = LegacyJob.EmailOnSuccess
                    NewExecution.SuccessEmailProfile = LegacyJob.EmailProfile

                    NewExecution.EmailAttachments = LegacyJob.EmailDelivery
                    NewExecution.EmailAttachmentsProfile = LegacyJob.SelectedEmailProfile

                    NewExecution.EmailTo = LegacyJob.MailTo
                    NewExecution.EmailCC = LegacyJob.MailCC
                    NewExecution.MailBody = LegacyJob.MailBody
                    NewExecution.MailSubject = LegacyJob.MailSubject
                    NewExecution.NoDataNoExport = LegacyJob.NoDataNoExport


                    ' The six output blocks (Details, Summary, Pivot, Chart, Gauge,
                    ' FinishedReport) are filled the same way. Each takes its own enable flag from
                    ' the job and gets a date suffix when OverWrite is False. Each also gets a
                    ' common date format, a file name of JobName plus a block-specific suffix, the
                    ' shared export location, and the same format flags and text delimiter.
                    NewExecution.Details.Enabled = LegacyJob.Details
                    ' AddDateAfter is only ever set to True here. When OverWrite is True, the
                    ' block keeps whatever default SchedulerExecution gives it.
                    If LegacyJob.OverWrite = False Then
                        NewExecution.Details.AddDateAfter = True
                    End If
                    NewExecution.Details.DateFormat = GetString(408281)
                    NewExecution.Details.FileName = LegacyJob.JobName & GetString(355769)
                    NewExecution.Details.ExportLocation = LegacyJob.ExportLocation
                    NewExecution.Details.PDF.Enabled = LegacyJob.AdvPDF
                    NewExecution.Details.CSV.Enabled = LegacyJob.AdvCSV
                    NewExecution.Details.XLS.Enabled = LegacyJob.AdvXLS
                    NewExecution.Details.XLSX.Enabled = LegacyJob.AdvXLSX
                    NewExecution.Details.Image.Enabled = LegacyJob.AdvPNG
                    NewExecution.Details.Text.Enabled = LegacyJob.AdvText
                    ' DirectCast throws InvalidCastException if the text options object is not a
                    ' TextExportOptionsBase, and that exception ends the import.
                    DirectCast(NewExecution.Details.Text.Options, TextExportOptionsBase).Separator = LegacyJob.Delimiter
                    NewExecution.Details.RTF.Enabled = LegacyJob.AdvRTF
                    NewExecution.Details.HTML.Enabled = LegacyJob.AdvHTML


                    ' The Summary block is enabled by the job's Summary flag. The format flags,
                    ' delimiter and export location are the same ones used for Details.
                    NewExecution.Summary.Enabled = LegacyJob.Summary
                    If LegacyJob.OverWrite = False Then
                        NewExecution.Summary.AddDateAfter = True
                    End If
                    NewExecution.Summary.DateFormat = GetString(408281)
                    NewExecution.Summary.FileName = LegacyJob.JobName & GetString(355790)
                    NewExecution.Summary.ExportLocation = LegacyJob.ExportLocation
                    NewExecution.Summary.PDF.Enabled = LegacyJob.AdvPDF
                    NewExecution.Summary.CSV.Enabled = LegacyJob.AdvCSV
                    NewExecution.Summary.XLS.Enabled = LegacyJob.AdvXLS
                    NewExecution.Summary.XLSX.Enabled = LegacyJob.AdvXLSX
                    NewExecution.Summary.Image.Enabled = LegacyJob.AdvPNG
                    NewExecution.Summary.Text.Enabled = LegacyJob.AdvText
                    DirectCast(NewExecution.Summary.Text.Options, TextExportOptionsBase).Separator = LegacyJob.Delimiter
                    NewExecution.Summary.RTF.Enabled = LegacyJob.AdvRTF
                    NewExecution.Summary.HTML.Enabled = LegacyJob.AdvHTML

                    ' Pivot is enabled by AdvPivot, unlike Details and Summary, which use plain
                    ' flags.
                    NewExecution.Pivot.Enabled = LegacyJob.AdvPivot
                    If LegacyJob.OverWrite = False Then
                        NewExecution.Pivot.AddDateAfter = True
                    End If
                    NewExecution.Pivot.DateFormat = GetString(408281)
                    NewExecution.Pivot.FileName = LegacyJob.JobName & GetString(355813)
                    NewExecution.Pivot.ExportLocation = LegacyJob.ExportLocation
                    NewExecution.Pivot.PDF.Enabled = LegacyJob.AdvPDF
                    NewExecution.Pivot.CSV.Enabled = LegacyJob.AdvCSV
                    NewExecution.Pivot.XLS.Enabled = LegacyJob.AdvXLS
                    NewExecution.Pivot.XLSX.Enabled = LegacyJob.AdvXLSX
                    NewExecution.Pivot.Image.Enabled = LegacyJob.AdvPNG
                    NewExecution.Pivot.Text.Enabled = LegacyJob.AdvText
                    DirectCast(NewExecution.Pivot.Text.Options, TextExportOptionsBase).Separator = LegacyJob.Delimiter
                    NewExecution.Pivot.RTF.Enabled = LegacyJob.AdvRTF
                    NewExecution.Pivot.HTML.Enabled = LegacyJob.AdvHTML

                    ' Chart is enabled by AdvChart. The rest mirrors the other blocks.
                    NewExecution.Chart.Enabled = LegacyJob.AdvChart
                    If LegacyJob.OverWrite = False Then
                        NewExecution.Chart.AddDateAfter = True
                    End If
                    NewExecution.Chart.DateFormat = GetString(408281)
                    NewExecution.Chart.FileName = LegacyJob.JobName & GetString(355832)
                    NewExecution.Chart.ExportLocation = LegacyJob.ExportLocation
                    NewExecution.Chart.PDF.Enabled = LegacyJob.AdvPDF
                    NewExecution.Chart.CSV.Enabled = LegacyJob.AdvCSV
                    NewExecution.Chart.XLS.Enabled = LegacyJob.AdvXLS
                    NewExecution.Chart.XLSX.Enabled = LegacyJob.AdvXLSX
                    NewExecution.Chart.Image.Enabled = LegacyJob.AdvPNG
                    NewExecution.Chart.Text.Enabled = LegacyJob.AdvText
                    DirectCast(NewExecution.Chart.Text.Options, TextExportOptionsBase).Separator = LegacyJob.Delimiter
                    NewExecution.Chart.RTF.Enabled = LegacyJob.AdvRTF
                    NewExecution.Chart.HTML.Enabled = LegacyJob.AdvHTML

                    ' Gauge is enabled by the job's Gauge flag.
                    NewExecution.Gauge.Enabled = LegacyJob.Gauge
                    If LegacyJob.OverWrite = False Then
                        NewExecution.Gauge.AddDateAfter = True
                    End If
                    NewExecution.Gauge.DateFormat = GetString(408281)
                    NewExecution.Gauge.FileName = LegacyJob.JobName & GetString(355845)
                    NewExecution.Gauge.ExportLocation = LegacyJob.ExportLocation
                    NewExecution.Gauge.PDF.Enabled = LegacyJob.AdvPDF
                    NewExecution.Gauge.CSV.Enabled = LegacyJob.AdvCSV
                    NewExecution.Gauge.XLS.Enabled = LegacyJob.AdvXLS
                    NewExecution.Gauge.XLSX.Enabled = LegacyJob.AdvXLSX
                    NewExecution.Gauge.Image.Enabled = LegacyJob.AdvPNG
                    NewExecution.Gauge.Text.Enabled = LegacyJob.AdvText
                    DirectCast(NewExecution.Gauge.Text.Options, TextExportOptionsBase).Separator = LegacyJob.Delimiter
                    NewExecution.Gauge.RTF.Enabled = LegacyJob.AdvRTF
                    NewExecution.Gauge.HTML.Enabled = LegacyJob.AdvHTML

                    ' FinishedReport is the only block that also receives printer settings, set
                    ' just below.
                    NewExecution.FinishedReport.Enabled = LegacyJob.FinishedReport
                    If LegacyJob.OverWrite = False Then
                        NewExecution.FinishedReport.AddDateAfter = True
                    End If
                    NewExecution.FinishedReport.DateFormat = GetString(408281)
                    NewExecution.FinishedReport.FileName = LegacyJob.JobName & GetString(355858)
                    NewExecution.FinishedReport.ExportLocation = LegacyJob.ExportLocation
                    NewExecution.FinishedReport.PDF.Enabled = LegacyJob.AdvPDF
                    NewExecution.FinishedReport.CSV.Enabled = LegacyJob.AdvCSV
                    NewExecution.FinishedReport.XLS.Enabled = LegacyJob.AdvXLS
                    NewExecution.FinishedReport.XLSX.Enabled = LegacyJob.AdvXLSX
                    NewExecution.FinishedReport.Image.Enabled = LegacyJob.AdvPNG
                    NewExecution.FinishedReport.Text.Enabled = LegacyJob.AdvText
                    DirectCast(NewExecution.FinishedReport.Text.Options, TextExportOptionsBase).Separator = LegacyJob.Delimiter
                    NewExecution.FinishedReport.RTF.Enabled = LegacyJob.AdvRTF
                    NewExecution.FinishedReport.HTML.Enabled = LegacyJob.AdvHTML

                    ' AdvPrinter and AdvPrint are copied only into FinishedReport. The other
                    ' blocks get no print settings from the job.
                    NewExecution.FinishedReport.Printer = LegacyJob.AdvPrinter
                    NewExecution.FinishedReport.EnablePrint = LegacyJob.AdvPrint

                    ' Seeds the execution with Clone of each parameter in the current view's
                    ' layout. The loop below then sets values for parameters named in the legacy
                    ' job.
                    For Each param As ViewParameter In FMain.CurrentView.LegacyInfoView.Parameters
                        NewExecution.Parameters.Add(param.Clone)
                    Next

                    For Each legacyParam As String In LegacyJob.LegacyParameters
                        ' Each legacy entry is split on a resource separator, and empty pieces are
                        ' dropped. The first piece is never used; the second is the name and the
                        ' third the value. With three pieces A, B and C, parameter B gets value C.
                        ' With two pieces, the parameter gets an empty value. Any other count
                        ' leaves ParamName empty.
                        Dim paramvalues() As String = legacyParam.Split(New String() {GetString(14727)}, StringSplitOptions.RemoveEmptyEntries)
                        Dim ParamName As String = ""
                        Dim ParamValue As String = ""
                        Select Case paramvalues.Count
                            Case 2
                                ParamName = paramvalues(1)
                            Case 3
                                ParamName = paramvalues(1)
                                ParamValue = paramvalues(2)
                        End Select
                        ' Names are compared case-insensitively, and only the first matching
                        ' parameter is updated. A legacy entry with no matching parameter changes
                        ' nothing.
                        For Each param As ViewParameter In NewExecution.Parameters
                            If param.Name = ParamName Then
                                param.Value = ParamValue
                                Exit For
                            End If
                        Next
                    Next

                    ' Adds the execution to CurrentView, which is the view found or created for
                    ' this job in this iteration.
                    FMain.CurrentView.Executions.Add(NewExecution)

                    ' The execution list shows the job name as a checked item. Executions imported
                    ' into an existing view are listed here too.
                    Me.LstExecutions.Items.Add(NewExecution.JobName, True)


                    ' After the loop, the property grid shows the execution of the last imported
                    ' job.
                    PropertyGridAll.SelectedObject = NewExecution
                Next

            Finally
                ' Runs whether or not the import threw, so the progress panel is closed before the
                ' outer Catch shows the message.
                CloseProgressPanel(overlayHandle)
            End Try


            ' Reached only when nothing threw. It selects the first view in the list, not
            ' necessarily one created by this import.
            If Me.LstSchedulerViews.Items.Count > 0 Then
                Me.LstSchedulerViews.SelectedIndex = 0
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the local view XML only when the scheduler is not using SQL and SingleExportCalendar
    ''' is off, then writes a log entry for the changed appointment.
    ''' </summary>
    Private Sub PELLANIADataStorage_AppointmentsChanged(sender As System.Object, e As DevExpress.XtraScheduler.PersistentObjectsEventArgs) Handles SchedulerDataStorage1.AppointmentsChanged
        If QuickSettings.SchedulerUseSQL = False Then
            If LocalSettings.SingleExportCalendar = False Then
                FMain.SaveViewLocalXML()
            End If
        End If
        Try

            ' Only the first appointment in the event is logged, even when several change at once.
            ' Anything thrown while building the entry, including reading e.Objects(0), is caught
            ' and replaced by the fixed fallback log entry.
            Dim SelectedAppointment As DevExpress.XtraScheduler.Appointment = e.Objects(0)

            Dim schedID As String = ""

            ' String.Format fills this template in order with: the recurring or single label, the
            ' recurrence id with its prefix (empty for non-recurring appointments), the subject,
            ' and the current appointment total.
            Dim logsql As String = GetString(408306)

            ' RecurrenceInfo.Id is read only when IsRecurring is True, because VB's If operator
            ' evaluates just the chosen branch.
            AddToLog(LogIndex,
                                        schedID,
                                        String.Format(logsql,
                                                        If(SelectedAppointment.IsRecurring = True, GetString(156101), GetString(156078)),
                                                        If(SelectedAppointment.IsRecurring = True, GetString(156144) & SelectedAppointment.RecurrenceInfo.Id.ToString, ""),
                                                        SelectedAppointment.Subject,
                                                        GetTotalAppointments),
                                        False,
                                        GetString(405568),
                                        GetString(12980), 8055,
                                        MainPELLANIAConnectionManager.ReturnConnection(MainPELLANIAConnectionManager.SelectedConnection))

        Catch ex As Exception
            ' The fallback entry uses fixed resource text and carries no appointment details, so
            ' the caught exception itself is not recorded.
            AddToLog(LogIndex,
                                        "",
                                        GetString(408423),
                                        False,
                                        GetString(408506),
                                        GetString(12980), 8056,
                                        MainPELLANIAConnectionManager.ReturnConnection(MainPELLANIAConnectionManager.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the change handler, this saves the local XML whenever SQL is not used, without
    ''' checking SingleExportCalendar.
    ''' </summary>
    Private Sub PELLANIADataStorage_AppointmentsDeleted(sender As System.Object, e As DevExpress.XtraScheduler.PersistentObjectsEventArgs) Handles SchedulerDataStorage1.AppointmentsDeleted
        If QuickSettings.SchedulerUseSQL = False Then
            FMain.SaveViewLocalXML()
        End If
        Try

            ' As in the change handler, only the first deleted appointment is described in the
            ' log.
            Dim SelectedAppointment As DevExpress.XtraScheduler.Appointment = e.Objects(0)

            Dim schedID As String = ""


            Dim logsql As String = GetString(408545)

            AddToLog(LogIndex,
                                        schedID,
                                        String.Format(logsql,
                                                        If(SelectedAppointment.IsRecurring = True, GetString(156101), GetString(156078)),
                                                        If(SelectedAppointment.IsRecurring = True, GetString(156144) & SelectedAppointment.RecurrenceInfo.Id.ToString, ""),
                                                        SelectedAppointment.Subject,
                                                        GetTotalAppointments),
                                        False,
                                        GetString(405568),
                                        GetString(12980), 8054,
                                        MainPELLANIAConnectionManager.ReturnConnection(MainPELLANIAConnectionManager.SelectedConnection))

        Catch ex As Exception
            ' Logged when building the delete entry fails, with its own code distinct from the
            ' success path.
            AddToLog(LogIndex,
                                        "",
                                        GetString(408662),
                                        False,
                                        GetString(408745),
                                        GetString(12980), 8053,
                                        MainPELLANIAConnectionManager.ReturnConnection(MainPELLANIAConnectionManager.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Renames the first inserted appointment's id before logging it. No local save happens here,
    ''' because the SQL check has an empty body.
    ''' </summary>
    Private Sub PELLANIADataStorage_AppointmentsInserted(sender As System.Object, e As DevExpress.XtraScheduler.PersistentObjectsEventArgs) Handles SchedulerDataStorage1.AppointmentsInserted
        If QuickSettings.SchedulerUseSQL = False Then
        End If
        'new definition dont want duplicate sched id
        If e.Objects.Count > 0 Then
            Dim NewSchedRecord As DevExpress.XtraScheduler.Appointment = e.Objects(0)
            ' The new id is the subject followed by the current time, formatted with a resource
            ' format string. Only the first appointment of a multi-appointment insert is renamed.
            NewSchedRecord.SetId(CType(e.Objects(0), DevExpress.XtraScheduler.Appointment).Subject & Now.ToString(GetString(355082)))

        End If


        Try
            ' This is the same appointment renamed above, so the logged details come after the id
            ' change.
            Dim SelectedAppointment As DevExpress.XtraScheduler.Appointment = e.Objects(0)

            Dim schedID As String = ""

            Dim logsql As String = GetString(408784)

            AddToLog(LogIndex,
                                        schedID,
                                        String.Format(logsql,
                                                        If(SelectedAppointment.IsRecurring = True, GetString(156101), GetString(156078)),
                                                        If(SelectedAppointment.IsRecurring = True, GetString(156144) & SelectedAppointment.RecurrenceInfo.Id.ToString, ""),
                                                        SelectedAppointment.Subject,
                                                        GetTotalAppointments),
                                        False,
                                        GetString(405568),
                                        GetString(12980), 8057,
                                        MainPELLANIAConnectionManager.ReturnConnection(MainPELLANIAConnectionManager.SelectedConnection))

        Catch ex As Exception
            ' Logged when building the insert entry fails.
            AddToLog(LogIndex,
                                        "",
                                        GetString(408903),
                                        False,
                                        GetString(408988),
                                        GetString(12980), 8058,
                                        MainPELLANIAConnectionManager.ReturnConnection(MainPELLANIAConnectionManager.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Starts the service setup process, then writes two path settings into the service's config
    ''' file under ProgramData. Any failure is shown to the user.
    ''' </summary>
    Private Sub BtnInstallASService_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnInstallASService.ItemClick
        ' Everything before the Try only builds the start info. Failures from here on are reported
        ' by the MessageBox in the Catch.
        Dim psi As New ProcessStartInfo

        psi.Verb = GetString(409029)

        psi.FileName = GetString(217401)

        ' The arguments depend only on process bitness. Both variants embed the ProgramData path
        ' and end with the same resource suffix.
        If Environment.Is64BitProcess = True Then
            psi.Arguments = GetString(409040) & QuickSettings.ProgramData & GetString(409178)
        Else
            psi.Arguments = GetString(409233) & QuickSettings.ProgramData & GetString(409178)
        End If

        Try
            ' Process.Start returns without waiting for the started process to exit, and the
            ' config edits below begin straight away.
            Dim p As Process = Process.Start(psi)
            '//open a temp connection to local service file
            Dim settings As New System.Configuration.ExeConfigurationFileMap()

            ' The service's config file is opened from the ProgramData folder as a mapped exe
            ' configuration, not as this application's own config.
            settings.ExeConfigFilename = QuickSettings.ProgramData & GetString(409367)

            Dim conf As System.Configuration.Configuration = ConfigurationManager.OpenMappedExeConfiguration(settings, ConfigurationUserLevel.None)
            ' GetSection returns Nothing when the section is absent. The For Each below then
            ' throws, and the Catch shows that message.
            Dim clientSection As ClientSettingsSection = conf.GetSection(GetString(117765))

            ' Only two settings are rewritten, matched by name case-insensitively. All other
            ' settings keep their values.
            For Each setting As SettingElement In clientSection.Settings
                Dim sUserSQL As String = ""

                Select Case setting.Name

                    Case GetString(117846)
                        ' The value is written to the setting's serialized XML text. This setting
                        ' points to a path under ProgramData.
                        setting.Value.ValueXml.InnerText = QuickSettings.ProgramData & GetString(111627)

                    Case GetString(32985)
                        ' This setting points to a path under the application's startup folder.
                        setting.Value.ValueXml.InnerText = Application.StartupPath & GetString(409434)


                End Select
            Next


            ' UpdateService is called before conf.Save, so these edits reach the file only after
            ' it returns.
            UpdateService()
            ' The True argument forces the save even when the configuration system detects no
            ' modified sections.
            conf.Save(ConfigurationSaveMode.Modified, True)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub
End Class

End Namespace
