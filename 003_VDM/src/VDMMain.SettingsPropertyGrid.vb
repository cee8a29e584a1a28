' Handles edits in the main form's settings property grid. The grid is bound to
' GlobalVars.VDMSettings, and the handler reads values such as HeartbeatDuration straight from
' that object, relying on the grid having written the new value first. One handler runs a series
' of independent If blocks keyed on the changed row's name. Those blocks normalize or revert
' stored values, re-register the chat client, reset timers, rebuild scheduler storage from the
' calendar file or SQL, or restart the application, and then all settings are written to the
' options file. Option Compare Text makes every string = and Select Case comparison here
' case-insensitive, so row names and setting values match regardless of letter case.
Option Compare Text

Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Net.Mail
Imports System.Drawing.Printing
Imports System.Data.SqlClient
Imports Bridgit
Imports DevExpress.Data
Imports DevExpress.Utils.Menu
Imports DevExpress.Utils.Svg
Imports DevExpress.XtraBars.Ribbon.Customization
Imports System.ComponentModel.Design.ObjectSelectorEditor
Imports System.Runtime.Versioning
Imports System.Text.Json
Imports BRATAREX.ResultVisualizer
Imports ExtensionsPackage
Imports SignalRComponents
Imports System.Linq
Imports Microsoft.Extensions.AI
Imports System.ComponentModel
Imports DevExpress.AIIntegration.WinForms.Chat
Imports System.Windows.Forms
Imports DevExpress.AIIntegration.Blazor.Chat
Imports DevExpress.AIIntegration.Blazor.Chat.WebView
Imports DevExpress.XtraEditors
Imports DevExpress.Internal.WinApi.Windows.UI.Notifications
Imports DevExpress.AIIntegration
Imports DevExpress.AIIntegration.DocumentProcessing
Imports System.Web
Imports Microsoft.Win32
Imports DevExpress.XtraPivotGrid.Data

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm


    REM Property Grid
    Private Sub PropertyGridSettings_CellValueChanged(sender As Object, e As DevExpress.XtraVerticalGrid.Events.CellValueChangedEventArgs) Handles PropertyGridSettings.CellValueChanged
        ' An event source must be registered before entries can be written under it, and
        ' registering one needs administrator rights. That is why the check runs as soon as this
        ' row changes.
        If e.Row.Name = "rowWriteLogsToEvents" Then
            Dim AppName As String = ""
            ' The product name is mapped to the event source name. Any unrecognized name falls to
            ' the default branch, so AppName is never left empty.
            Select Case Application.ProductName
                Case Is = "Ontario Reports™"
                    AppName = "Ontario Reports"
                Case Is = "Analytics"
                    AppName = "Analytics"
                Case Else
                    AppName = "NorvaVel VDM"
            End Select
            Try
                ' Check for Administrator privileges
                Dim Identity = System.Security.Principal.WindowsIdentity.GetCurrent()
                ' Creation of the source is attempted only when this is True. Otherwise the user
                ' is only told to restart elevated.
                Dim IsAdmin As Boolean = New System.Security.Principal.WindowsPrincipal(Identity) _
                                              .IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator)

                ' New sources are registered under the standard Application log.
                Dim Log As String = "Application"

                ' Check for event log
                Dim SourceExists As Boolean = EventLog.SourceExists(AppName)

                ' Create source if it does not exist
                If Not SourceExists Then
                    ' A non-administrator only sees a message, and WriteLogsToEvents stays as
                    ' entered. When creation is attempted and throws, the setting is switched back
                    ' off instead.
                    If IsAdmin Then
                        Try
                            ' Attempt to create the event source
                            EventLog.CreateEventSource(New EventSourceCreationData(AppName, Log))
                        Catch ex As Exception
                            ' Handle any exceptions during creation
                            XtraMessageBox.Show("Creating an Event Source for " & AppName & " requires Administrator privlages.  Please close " & AppName & " and 'Run as Administrator'.")
                            ' The setting is turned back off so the saved options do not enable
                            ' event logging without a registered source.
                            GlobalVars.VDMSettings.WriteLogsToEvents = False
                        End Try
                    Else
                        ' Notify user if not running as administrator
                        XtraMessageBox.Show("Creating an Event Source for " & AppName & " requires Administrator privlages.  Please close " & AppName & " and 'Run as Administrator'.")
                    End If

                End If
            Catch ex As Exception
                ' Handle any exceptions during the initial checks
                XtraMessageBox.Show("Creating an Event Source for " & AppName & " requires Administrator privlages.  Please close " & AppName & " and 'Run as Administrator'.")
                ' SourceExists searches every log, including ones a non-administrator may be
                ' unable to read, so it can throw here. That case shows the same message and also
                ' turns the setting off.
                GlobalVars.VDMSettings.WriteLogsToEvents = False
            End Try
        End If


        ' A change to any model choice or to the API key re-registers the default chat client so
        ' it picks up the new values. Errors are swallowed, so a bad key or model cannot stop the
        ' rest of the handler, including the save at the end.
        If e.Row.Name = "rowBridgit_model" OrElse e.Row.Name = "rowBridgit_ChatModel" OrElse e.Row.Name = "rowBridgit_AnalysisModel" _
            OrElse e.Row.Name = "rowBridgit_QueryModel" OrElse e.Row.Name = "rowBridgit_FinishedReportsDesignerModel" _
            OrElse e.Row.Name = "rowBridgit_VisualizeDesignerModel" OrElse e.Row.Name = "rowBridgit_APIKey" Then
            Try
                BridgitModelResolver.RegisterDefaultChatClient()

            Catch ex As Exception
            End Try
        End If

        If e.Row.Name = "rowBridgit_Streaming" Then
            ' Each viewer gets its own Try, so a failure in one viewer still lets the streaming
            ' setting reach the others.
            Try
                BridgeIt_Form.ApplyBridgitStreamingSetting()
            Catch
            End Try
            ' Same isolation for the finished reporting viewer.
            Try
                FinishedReportingViewer.ApplyBridgitStreamingSetting()
            Catch
            End Try
            ' Same isolation for the visualize viewer.
            Try
                VisualizeViewer.ApplyBridgitStreamingSetting()
            Catch
            End Try
            ' Same isolation for the builder.
            Try
                ApplyBuilderBridgitStreamingSetting()
            Catch
            End Try
        End If

        If e.Row.Name = "rowShowServiceCommands" Then
            ' e.Value is an Object compared by late binding. The service ribbon page is shown or
            ' hidden to match the checkbox.
            If e.Value = True Then
                RbnPageASService.Visible = True
            Else
                RbnPageASService.Visible = False
            End If
        End If

        If e.Row.Name = "rowHeartbeatDuration" Then
            ' The setting is in minutes and Interval is in milliseconds, so 5 becomes 5 × 60000 =
            ' 300000. EnableTimers runs after the new interval is in place.
            TmrHeartbeat.Interval = GlobalVars.VDMSettings.HeartbeatDuration * 60000
            EnableTimers()
        End If

        If e.Row.Name = "rowIdleTimeOut" Then
            ' Same minutes-to-milliseconds conversion: an idle timeout of 30 gives 1800000.
            ' EnableTimers then runs with the new interval set.
            TmrIdleTimeout.Interval = GlobalVars.VDMSettings.IdleTimeOut * 60000
            EnableTimers()
        End If

        If e.Row.Name = "rowPersistentConnection" Then
            ' Only EnableTimers reruns here, and no interval is changed.
            EnableTimers()
        End If

        If e.Row.Name = "rowDefaultViewDirectoryRaw" Then
            ' The grid has already stored the typed text, and this appends a trailing backslash
            ' when one is missing. For example, "D:\Views" is stored as "D:\Views\", while a value
            ' already ending in "\" is left alone. An empty entry becomes "\". The same pattern
            ' repeats for every directory row below.
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.VDMSettings.DefaultViewDirectoryRaw = e.Value & "\"
            End If
        End If

        If e.Row.Name = "rowDefaultDashboardDirectoryRaw" Then
            ' Same trailing-backslash rule for the dashboard directory.
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.VDMSettings.DefaultDashboardDirectoryRaw = e.Value & "\"
            End If
        End If

        If e.Row.Name = "rowDefaultFormulasDirectoryRaw" Then
            ' Same trailing-backslash rule for the formulas directory.
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.VDMSettings.DefaultFormulasDirectoryRaw = e.Value & "\"
            End If
        End If

        If e.Row.Name = "rowDefaultParametersDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.VDMSettings.DefaultParametersDirectoryRaw = e.Value & "\"
            End If
            ' The parameter library reload runs after the path has been normalized. It runs
            ' whether or not a backslash was added.
            RefreshParameterLibraryFromStorage()
        End If

        If e.Row.Name = "rowDefaultVariableFiltersDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.VDMSettings.DefaultVariableFiltersDirectoryRaw = e.Value & "\"
            End If
            ' The variable filter library reload likewise runs after normalization, on every
            ' change of this row.
            RefreshVariableFilterLibraryFromStorage()
        End If

        If e.Row.Name = "rowDefaultFormatDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.VDMSettings.DefaultFormatDirectoryRaw = e.Value & "\"
            End If
        End If

        If e.Row.Name = "rowAutoSchedulerDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.VDMSettings.AutoSchedulerDirectoryRaw = e.Value & "\"
            End If
        End If

        If e.Row.Name = "rowLinkingDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.VDMSettings.LinkingDirectoryRaw = e.Value & "\"
            End If
        End If

        If e.Row.Name = "rowListsDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.VDMSettings.ListsDirectoryRaw = e.Value & "\"
            End If
        End If

        If e.Row.Name = "rowProfilesDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.VDMSettings.ProfilesDirectoryRaw = e.Value & "\"
            End If
        End If

        If e.Row.Name = "rowKnowledgeDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.VDMSettings.KnowledgeDirectoryRaw = e.Value & "\"
            End If
        End If

        If e.Row.Name = "rowLogsDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.VDMSettings.LogsDirectoryRaw = e.Value & "\"
            End If
        End If

        If e.Row.Name = "rowMapsDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.VDMSettings.MapsDirectoryRaw = e.Value & "\"
            End If
        End If

        If e.Row.Name = "rowUpdatesDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.VDMSettings.UpdatesDirectoryRaw = e.Value & "\"
            End If
        End If

        If e.Row.Name = "rowTemplatesDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.VDMSettings.TemplatesDirectoryRaw = e.Value & "\"
            End If
        End If

        If e.Row.Name = "rowCommandTablesDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.VDMSettings.CommandTablesDirectoryRaw = e.Value & "\"
            End If
        End If

        If e.Row.Name = "rowInsightsDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.VDMSettings.InsightsDirectoryRaw = e.Value & "\"
            End If
        End If

        If e.Row.Name = "rowInsightsLayoutDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.VDMSettings.InsightsLayoutDirectoryRaw = e.Value & "\"
            End If
        End If

        If e.Row.Name = "rowCalendarLocationRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.VDMSettings.CalendarLocationRaw = e.Value & "\"
            End If
        End If

        If e.Row.Name = "rowServiceCalendarlocationRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                GlobalVars.VDMSettings.ServiceCalendarlocationRaw = e.Value & "\"
            End If
        End If

        If e.Row.Name = "rowSchedulerUseSQL" Then
            ' SchedulerUseSQL already holds the new value. True moves the scheduler to SQL
            ' storage, and False moves it back to the calendar file.
            If GlobalVars.VDMSettings.SchedulerUseSQL Then
                Try
                    ' The calendar file streams are closed before switching to SQL so this process
                    ' stops holding the file. Streams that were never opened are skipped.
                    SchedulerVariables.SchedulerFile?.Close()
                    ' The null-conditional calls skip streams that were never opened, and any
                    ' close error is ignored so the switch continues.
                    SchedulerVariables.SchedulerWriteFile?.Close()
                Catch ex As Exception

                End Try
                ' With an empty connection string the file streams are still closed, but no new
                ' storage is built or bound.
                If GlobalVars.VDMSettings.SchedulerConnection <> "" Then
                    ' A fresh storage is created, so the SQL-backed scheduler starts without
                    ' appointments loaded from the file.
                    SchedulerDataStorage1 = New DevExpress.XtraScheduler.SchedulerDataStorage()
                    SchedulerInfo.LoadConnection(GlobalVars.VDMSettings.SchedulerConnection, False)
                    ' The create prompt appears when CheckForDB returns True, and only a Yes
                    ' creates the database and its tables. When CheckForDB is False,
                    ' CheckForTables returning True leads to CreateTables without asking.
                    If SchedulerInfo.CheckForDB() Then
                        Dim question As New VDMYesNoMessageBox
                        question.LabelControl1.Text = "Scheduler Database not detected, would you like to create it now?"
                        question.YesNoType = "Settings"
                        question.ShowDialog()
                        If question.Response = "Yes" Then
                            SchedulerInfo.CreateDB()
                            SchedulerInfo.CreateTables()
                        End If
                    Else
                        If SchedulerInfo.CheckForTables() Then
                            SchedulerInfo.CreateTables()
                        End If
                    End If
                    ' The setup connection is closed before UpdateSchedulerSQL runs.
                    SchedulerInfo.CloseConnection()
                    UpdateSchedulerSQL()

                    ' The scheduler control is pointed at the new storage only after
                    ' UpdateSchedulerSQL. It is then refreshed and editing is re-enabled.
                    ASScheduler.DataStorage = SchedulerDataStorage1
                    ASScheduler.RefreshData()
                    EnableScheduleEdit()
                End If
            Else
                ' The service state is read once, before any calendar stream is opened. It is used
                ' only by the non-service branch below.
                Dim running As Boolean = GlobalVars.RunInfo.ServiceRunning()
                SchedulerDataStorage1 = New DevExpress.XtraScheduler.SchedulerDataStorage()
                ' Seven custom field mappings tie the named appointment fields to DataFieldOne
                ' through DataFieldSeven. They are added to the new storage before any calendar is
                ' loaded into it.
                SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("Jobs", "DataFieldOne"))
                SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("Failed", "DataFieldTwo"))
                SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("LastRun", "DataFieldThree"))
                SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("FailedExecutions", "DataFieldFour"))
                SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("RunningFromService", "DataFieldFive"))
                SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("CompletedTimes", "DataFieldSix"))
                SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("CompletedStartTimes", "DataFieldSeven"))

                ' The calendar path is CalendarLocation with "CALENDAR" appended directly, so the
                ' location must already end with a separator.
                If File.Exists(GlobalVars.VDMSettings.CalendarLocation & "CALENDAR") Then
                    ' In the service process, the read and write streams both open read/write with
                    ' ReadWrite sharing. Any failure to open or load is fatal: it is logged,
                    ' CloseVDM is set and the application exits.
                    If GlobalVars.RunInfo.ServiceProcess Then
                        Try
                            SchedulerVariables.SchedulerFile = New FileStream(GlobalVars.VDMSettings.CalendarLocation & "CALENDAR", FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                            SchedulerDataStorage1.Appointments.LoadFromXml(SchedulerVariables.SchedulerFile)
                            SchedulerVariables.SchedulerWriteFile = New FileStream(GlobalVars.VDMSettings.CalendarLocation & "CALENDAR", FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Scheduler locked, could not read schedule: " & ex.Message, False, "", "Error", 7021, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                            GlobalVars.CloseVDM = True
                            Application.Exit()
                        End Try
                    Else
                        ' While the service is running, the interactive application opens no
                        ' stream and disables schedule editing.
                        If running Then
                            GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Scheduler service is currently running.  Editing calendar is disabled.", False, "", "Warning", 6047, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                            DisableScheduleEdit()
                        Else
                            Try
                                ' The read stream shares ReadWrite, so the write stream opened
                                ' next is not blocked by it. A failed load is only logged, and the
                                ' write attempt still follows.
                                SchedulerVariables.SchedulerFile = New FileStream(GlobalVars.VDMSettings.CalendarLocation & "CALENDAR", FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                                SchedulerDataStorage1.Appointments.LoadFromXml(SchedulerVariables.SchedulerFile)
                            Catch ex As Exception
                                GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Error loading calendar", False, "", "Error", 6047, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                            End Try
                            Try
                                ' The write stream shares only Read. Opening fails if another
                                ' process already has the file open for writing, and that failure
                                ' leaves this instance read-only.
                                SchedulerVariables.SchedulerWriteFile = New FileStream(GlobalVars.VDMSettings.CalendarLocation & "CALENDAR", FileMode.Open, FileAccess.Write, FileShare.Read)
                            Catch ex As Exception
                                GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Scheduler in use by another process.  Read Only set", False, "", "Info", 6046, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                                DisableScheduleEdit()
                            End Try
                        End If
                    End If
                Else
                    ' With no calendar file, one is created and ExportCalendar fills it, then it
                    ' is reopened for reading. Failures are logged, and the storage stays
                    ' empty.
                    Try
                        SchedulerVariables.SchedulerWriteFile = New FileStream(GlobalVars.VDMSettings.CalendarLocation & "CALENDAR", FileMode.Create, FileAccess.Write, FileShare.Read)
                        SchedulerVariables.ExportCalendar()
                    Catch ex As Exception
                        GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Unable to create calendar: " & ex.Message, False, "", "Error", 7021, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                    End Try
                    ' This read stream shares ReadWrite, so it can open while the write stream
                    ' created just above is still held.
                    Try
                        SchedulerVariables.SchedulerFile = New FileStream(GlobalVars.VDMSettings.CalendarLocation & "CALENDAR", FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                        SchedulerDataStorage1.Appointments.LoadFromXml(SchedulerVariables.SchedulerFile)
                    Catch ex As Exception
                        GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Error loading calendar: " & ex.Message, False, "", "Error", 7021, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                    End Try
                End If
                ' Appointments with no Id get one built from their Subject plus the current time,
                ' and only while SchedulerInUse is False. With empty storage the loop does
                ' nothing.
                If SchedulerVariables.SchedulerInUse = False Then
                    For x = 0 To SchedulerDataStorage1.Appointments.Count - 1
                        If SchedulerDataStorage1.Appointments.Item(x).Id Is Nothing Then
                            SchedulerDataStorage1.Appointments.Item(x).SetId(SchedulerDataStorage1.Appointments.Item(x).Subject & System.DateTime.Now.ToString("yyyyMMddhhssmmSSS"))
                        End If
                    Next
                End If
                ' RefreshCalendar runs on every file-mode path, including when loading failed and
                ' the storage is empty.
                RefreshCalendar()
            End If
        End If

        If e.Row.Name = "rowSchedulerConnection" Then
            ' The new connection string is copied from e.Value before it is checked. An empty
            ' string is stored and nothing else happens.
            GlobalVars.VDMSettings.SchedulerConnection = e.Value
            If GlobalVars.VDMSettings.SchedulerConnection <> "" Then
                SchedulerInfo.LoadConnection(GlobalVars.VDMSettings.SchedulerConnection, False)

                ' Declining the create prompt restores PreviousSchedulerCon. Setting
                ' SelectedObject to Nothing and back makes the grid re-read and display the
                ' restored value.
                If SchedulerInfo.CheckForDB() Then
                    Dim question As New VDMYesNoMessageBox
                    question.LabelControl1.Text = "Scheduler Database not detected, would you like to create it now? If you select no the previous connection will be used."
                    question.YesNoType = "Settings"
                    question.ShowDialog()
                    If question.Response = "Yes" Then
                        SchedulerInfo.CreateDB()
                        SchedulerInfo.CreateTables()
                    Else
                        GlobalVars.VDMSettings.SchedulerConnection = PreviousSchedulerCon
                        PropertyGridSettings.SelectedObject = Nothing
                        PropertyGridSettings.SelectedObject = GlobalVars.VDMSettings
                    End If
                Else
                    ' When the database exists, CheckForTables returning True leads to
                    ' CreateTables without prompting.
                    If SchedulerInfo.CheckForTables() Then
                        SchedulerInfo.CreateTables()
                    End If
                End If
                SchedulerInfo.CloseConnection()
                ' UpdateSchedulerSQL only runs in SQL mode. In file mode the connection is just
                ' checked and kept for later.
                If GlobalVars.VDMSettings.SchedulerUseSQL Then UpdateSchedulerSQL()
            End If
        End If

        ' Changing the company ID deletes the license file, with any delete error ignored. The
        ' options are then written before ResetForm and Restart, so the new ID is on disk for the
        ' next start.
        If e.Row.Name = "rowCompanyID" Then
            'delete license file and clean.
            XtraMessageBox.Show("This change requires a restart.")

            Try
                If System.IO.File.Exists(GlobalVars.VDMSettings.AppData & "\VDM.lic") Then Kill(GlobalVars.VDMSettings.AppData & "\VDM.lic")
            Catch ex As Exception

            End Try

            UpdateOptionsFile.WriteOptions()
            ResetForm()
            Application.Restart()
        End If

        If e.Row.Name = "rowSQLDatabase" Then
            Try
                ' An empty database name skips the MDS setup, but the restart prompt below still
                ' appears.
                If GlobalVars.VDMSettings.SQLDatabase <> "" Then
                    GlobalVars.AppConnections.SetMDSConnection()
                    GlobalVars.AppConnections.MDSConnection.Open()
                    ' The database files store is created only when the check reports it missing.
                    ' The connection is closed afterwards either way.
                    If Not GlobalVars.CheckIfMDSDBFileExists(GlobalVars.AppConnections.MDSConnection) Then
                        GlobalVars.CreateDBFilesDB(GlobalVars.AppConnections.MDSConnection)
                    End If
                    GlobalVars.AppConnections.MDSConnection.Close()
                End If
            Catch ex As Exception
                GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Error setting MDS Database: " & ex.Message, False, "", "Error", 11015, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                ' The Nothing check covers a failure that occurs before any MDS connection object
                ' exists.
                If GlobalVars.AppConnections.MDSConnection IsNot Nothing Then GlobalVars.AppConnections.MDSConnection.Close()
            End Try

            Dim question As New VDMYesNoMessageBox
            question.LabelControl1.Text = "This change requires a restart.  Would you like to restart now?"
            question.YesNoType = "Settings"
            question.ShowDialog()
            ' Only a Yes leads to a restart. Any other response puts the form into the
            ' disconnected state below.
            If question.Response = "Yes" Then

                ' With unsaved view changes, the user is asked to save first. Yes triggers the
                ' save button, and No sets CloseVDM. Any other response falls through, and in
                ' every case the form is reset and the application restarted.
                If GlobalVars.ViewChangesMade Then
                    Dim YesNoMsgbox As New VDMYesNoMessageBox
                    If GlobalVars.CQVFileName = "" Then
                        YesNoMsgbox.LabelControl1.Text = "Want to save your changes to the new view?"
                    Else
                        YesNoMsgbox.LabelControl1.Text = "Want to save your changes to " & (System.IO.Path.GetFileName(GlobalVars.CQVFileName)) & "?"
                    End If
                    YesNoMsgbox.YesNoType = "Save Changes"
                    YesNoMsgbox.ShowDialog()
                    Dim resp As String
                    resp = YesNoMsgbox.Response
                    Select Case resp
                        Case Is = "Yes"
                            iSave.PerformClick()
                        Case Is = "No"
                            GlobalVars.CloseVDM = True
                    End Select
                End If
                'View reset
                ResetForm()
                Application.Restart()
            Else
                ' Without a restart, the form drops to a disconnected state. Favourite tables and
                ' DeepSee are turned off and the DeepSee panels hidden, the field list is shown,
                ' and the status labels are hidden. Connections and file trees are cleared, tables
                ' and fields are repopulated, and the home ribbon page is selected.
                GlobalVars.UseFavoriteTables = False
                GlobalVars.AppConnections.DeepSeeEngaged = False
                lstReportFields.Visible = True
                nbiLinking.Enabled = True
                nbiFSGS.Enabled = True
                SplitContainerDeepSee.Visible = False
                TLMDXFields.Visible = False
                GlobalVars.VDMSettings.MultipleDatabase = True
                lblConnected.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                lblConnecting.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                lblDisconnected.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                GlobalVars.AppConnections.Clear()
                tvFiles.Nodes.Clear()
                tvAdvQueryFiles.Nodes.Clear()
                tvAdvQueryFields.Nodes.Clear()
                PrepareToPopulateTablesAndFields()
                RibbonControl.SelectedPage = homeRibbonPage
                RibbonPageGroupTablesAndFields.Visible = False
                Me.Text = GetFormText(GlobalVars.RunInfo.ReturnView.ViewName)

                GlobalVars.AppConnections.DeepSeeEngaged = False

                'Reset DeepSee
                TLMDXFields.Nodes.Clear()
                HideButtons()
            End If
        End If

        ' This runs on every cell change, whatever the row. "Pivot" in any letter case selects the
        ' pivot grid as the default designer cross-tab control, and any other value, including
        ' empty, selects the cross tab.
        If GlobalVars.VDMSettings.FinishedReportingPivotOrCrossTab = "Pivot" Then
            DevExpress.XtraReports.Configuration.Settings.Default.UserDesignerOptions.DefaultCrossTabControl = DevExpress.XtraReports.UI.DefaultCrossTabControl.XRPivotGrid
        Else
            DevExpress.XtraReports.Configuration.Settings.Default.UserDesignerOptions.DefaultCrossTabControl = DevExpress.XtraReports.UI.DefaultCrossTabControl.XRCrossTab
        End If

        ' This block runs after the normalization block for the same row. It builds the Email and
        ' Connections subfolders from e.Value, the text as typed, rather than from the stored
        ' setting.
        If e.Row.Name = "rowProfilesDirectoryRaw" Then
            'Check for Email, if no create and write on log
            If Not System.IO.Directory.Exists(e.Value & "\Email") Then
                Try
                    System.IO.Directory.CreateDirectory(e.Value & "\Email")
                Catch ex As Exception
                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error creating directory: " & ex.Message, False, "", "Error", 22333, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                    ' On failure, e.Value is set to the current ProfilesDirectory, so the
                    ' Connections check that follows uses that folder instead.
                    e.Value = GlobalVars.VDMSettings.ProfilesDirectory
                End Try
            End If
            If Not System.IO.Directory.Exists(e.Value & "\Connections") Then
                Try
                    System.IO.Directory.CreateDirectory(e.Value & "\Connections")
                Catch ex As Exception
                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error creating directory: " & ex.Message, False, "", "Error", 22334, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                    e.Value = GlobalVars.VDMSettings.ProfilesDirectory
                End Try
            End If
        End If

        If e.Row.Name = "rowSchedulerHistoricalDataRetention" Then
            ' e.Value is compared by late binding. A negative retention is clamped, so -3 is
            ' stored as 0, and the grid is rebound to show 0. Zero and positive values pass
            ' through unchanged.
            If e.Value < 0 Then
                e.Value = 0
                GlobalVars.VDMSettings.SchedulerHistoricalDataRetention = e.Value
                PropertyGridSettings.SelectedObject = Nothing
                PropertyGridSettings.SelectedObject = GlobalVars.VDMSettings
            End If
        End If

        ' This runs after all row-specific handling, so normalized paths, clamped values and
        ' restored connections are what gets written to the options file.
        UpdateOptionsFile.WriteOptions()

    End Sub

End Class
