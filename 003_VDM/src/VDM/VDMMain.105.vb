' Reacts to each edit in the settings property grid. It matches the edited row's name and applies
' side effects the Settings object cannot detect on its own: registering an event log source,
' adjusting the heartbeat and idle timers, forcing directory settings to end in a backslash,
' switching the scheduler between SQL storage and a shared Calendar.xml file, checking the
' scheduler and MDS databases, and resetting all settings. Option Compare Text makes the string
' comparisons here case-insensitive, so row names, the product name and the "yes" dialog responses
' match regardless of case. Several branches work through shared objects (VDMSettings,
' VDMConnection, VDMSession, SchedulerInfo) and may restart or exit the application. At the end of
' every call the cross-tab designer default is reapplied and the settings are written to XML.
Option Compare Text

Imports System.IO
Imports DevExpress.XtraBars
Imports VDM.Menus
Imports DevExpress.XtraTreeList.Nodes
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors
Imports DevExpress.Utils.Frames
Imports System.ServiceProcess
Imports System.Configuration
Imports InterSystems.Data.CacheClient
Imports Oracle.ManagedDataAccess.Client
Imports DevExpress.XtraReports.UI
Imports DevExpress.DataAccess.Sql
Imports DevExpress.XtraCharts
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports DevExpress.XtraGrid
Imports DevExpress.XtraRichEdit
Imports U2.Data.Client
Imports DevExpress.XtraNavBar
Imports DevExpress.Maps.Model
Imports DevExpress.XtraGrid.Views.BandedGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraScheduler
Imports VDM.BlueMiddle
Imports DevExpress.XtraScheduler.Drawing
Imports DevExpress.XtraSchedulerToolTips
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraVerticalGrid

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "Property Grid"

    ''' <summary>
    ''' Every time data is changed in the property grid,
    ''' this procedure evaluates changes.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>Because the Settings object has no concept of change.</remarks>
    Private Sub PropertyGridSettings_CellValueChanged(sender As Object, e As DevExpress.XtraVerticalGrid.Events.CellValueChangedEventArgs) Handles PropertyGridSettings.CellValueChanged

        ' Makes sure an event log source exists for this product. Creating a source needs
        ' administrative rights, so only administrators attempt it, and other users are only told
        ' to restart elevated.
        If e.Row.Name = "Event_Log_Name" Then

            Dim indent = "" 'String object within the settings class is not working, so put value here.
            ' Chooses the event log source name from the product name; any product other than CCS
            ' or VDM falls through to VDMVG.
            Select Case System.Windows.Forms.Application.ProductName
                Case "CCS"
                    indent = "VDMCCS"
                Case "VDM"
                    indent = "VDM"
                Case Else
                    indent = "VDMVG"
            End Select

            Try

                ' Checks whether the current Windows user is in the built-in Administrators role;
                ' this decides whether CreateEventSource is attempted at all.
                Dim identity As System.Security.Principal.WindowsIdentity = System.Security.Principal.WindowsIdentity.GetCurrent()
                Dim principal As New System.Security.Principal.WindowsPrincipal(identity)
                Dim isAdmin As Boolean = principal.IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator)
                Dim xSource As String = "VDMUpdateFromVistA"

                If Not EventLog.SourceExists(indent) Then
                    If isAdmin Then
                        'Others will need them, it can be done at the zVersion or Install Version. 
                        ' An event log source should not be created and immediately used. 
                        'There is a latency in the operating system between the time the source is  created and the time it is registered. 
                        'Therefore, you wouldn't be able to use the instance method WriteEntry until the source has been successfully registered.
                        Try
                            ' EventSourceCreationData takes the source name first and the log name
                            ' second, so the product-specific source is registered under the log
                            ' named by xSource.
                            Dim eventSourceData As New EventSourceCreationData(indent, xSource)
                            EventLog.CreateEventSource(eventSourceData)
                        Catch ex As Exception
                            ' Source creation failed even though the user is an administrator; the
                            ' restart-as-administrator message is shown here instead of the
                            ' exception text.
                            XtraMessageBox.Show(Chr(13) & Chr(13) & "The log """ & indent & """ has never been created before." & Chr(13) & Chr(13) & "Please restart this application with Administrative Privilages to create a new log with the name of """ & indent & """." & Chr(13) & Chr(13) & "Pressing the Yes or No will not keep this log from being created.")
                        End Try
                    Else
                        Dim Result As DialogResult = XtraMessageBox.Show(Chr(13) & Chr(13) & "The log """ & indent & """ has never been created before." & Chr(13) & Chr(13) & "Please restart this application with Administrative Privilages to create a new log with the name of """ & indent & """." & Chr(13) & Chr(13) & "Pressing the Yes or No will not keep this log from being created.")
                    End If
                End If

            Catch ex As Exception
                ' Reached when the existence check or the identity lookup throws. Besides showing
                ' the message, event log writing is switched off in the settings.
                Dim Result As DialogResult = XtraMessageBox.Show(Chr(13) & Chr(13) & "The log """ & indent & """ has never been created before." & Chr(13) & Chr(13) & "Please restart this application with Administrative Privilages to create a new log with the name of """ & indent & """." & Chr(13) & Chr(13) & "Pressing the Yes or No will not keep this log from being created.")
                VDMSettings.WriteLogsToEvents = False
            End Try

        End If

        ' The heartbeat ribbon page is visible only while heartbeat is enabled; e.Value holds the
        ' new checkbox value.
        If e.Row.Name = "EnableHeartbeat" Then
            If e.Value = True Then
                RbnPageASService.Visible = True
            Else
                RbnPageASService.Visible = False
            End If
        End If

        If e.Row.Name = "HeartbeatDuration" Then
            ' Durations are stored in minutes and timer intervals are in milliseconds, so a
            ' HeartbeatDuration of 5 becomes 5 * 60000 = 300000 ms. EnableTimers follows each
            ' interval change.
            TmrHeartbeat.Interval = VDMSettings.HeartbeatDuration * 60000
            EnableTimers()
        End If

        If e.Row.Name = "IdleTimeOut" Then
            ' Same minute-to-millisecond conversion for the idle timeout: 15 minutes gives 900000
            ' ms.
            TmrIdleTimeout.Interval = VDMSettings.IdleTimeOut * 60000
            EnableTimers()
        End If

        If e.Row.Name = "EnableLoginIdleTimeout" Then
            ' Only the enabled state changed here, so no interval is recalculated before
            ' EnableTimers.
            EnableTimers()
        End If

        ' Each directory or location setting is normalised to end with a backslash because paths
        ' are built from these settings by plain concatenation, as with CalendarLocation &
        ' "Calendar.xml" below. Entering C:\Views stores C:\Views\, and a value already ending in
        ' \ is left as it is.
        If e.Row.Name = "DefaultViewDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                VDMSettings.DefaultViewDirectoryRaw = e.Value & "\"
            End If
        End If

        If e.Row.Name = "DefaultDashboardDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                VDMSettings.DefaultDashboardDirectoryRaw = e.Value & "\"
            End If
        End If

        If e.Row.Name = "DefaultFormulasDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                VDMSettings.DefaultFormulasDirectoryRaw = e.Value & "\"
            End If
        End If

        If e.Row.Name = "DefaultFormatDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                VDMSettings.DefaultFormatDirectoryRaw = e.Value & "\"
            End If
        End If

        If e.Row.Name = "AutoSchedulerDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                VDMSettings.AutoSchedulerDirectoryRaw = e.Value & "\"
            End If
        End If

        If e.Row.Name = "LinkingDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                VDMSettings.LinkingDirectoryRaw = e.Value & "\"
            End If
        End If

        If e.Row.Name = "ListsDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                VDMSettings.ListsDirectoryRaw = e.Value & "\"
            End If
        End If

        If e.Row.Name = "ProfilesDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                VDMSettings.ProfilesDirectoryRaw = e.Value & "\"
            End If
        End If

        If e.Row.Name = "LogsDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                VDMSettings.LogsDirectoryRaw = e.Value & "\"
            End If
        End If

        If e.Row.Name = "MapsDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                VDMSettings.MapsDirectoryRaw = e.Value & "\"
            End If
        End If

        If e.Row.Name = "UpdatesDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                VDMSettings.UpdatesDirectoryRaw = e.Value & "\"
            End If
        End If

        If e.Row.Name = "TemplatesDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                VDMSettings.TemplatesDirectoryRaw = e.Value & "\"
            End If
        End If

        If e.Row.Name = "CommandTablesDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                VDMSettings.CommandTablesDirectoryRaw = e.Value & "\"
            End If
        End If

        If e.Row.Name = "InsightsDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                VDMSettings.InsightsDirectoryRaw = e.Value & "\"
            End If
        End If

        If e.Row.Name = "InsightsLayoutDirectoryRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                VDMSettings.InsightsLayoutDirectoryRaw = e.Value & "\"
            End If
        End If

        ' The two calendar location rows follow the same trailing-backslash rule as the
        ' directories above.
        If e.Row.Name = "CalendarLocationRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                VDMSettings.CalendarLocationRaw = e.Value & "\"
            End If
        End If

        If e.Row.Name = "ServiceCalendarlocationRaw" Then
            If Not e.Value.ToString.EndsWith("\") Then
                VDMSettings.ServiceCalendarlocationRaw = e.Value & "\"
            End If
        End If

        ' Rebuilds the scheduler storage whenever the storage mode is toggled. True moves it to
        ' the SQL database named by SchedulerConnection, and false moves it to Calendar.xml in
        ' CalendarLocation.
        If e.Row.Name = "SchedulerUseSQL" Then
            If VDMSettings.SchedulerUseSQL Then
                Try
                    ' The Calendar.xml handles are released when switching to SQL. Streams that
                    ' were never opened are skipped.
                    If CalendarFilestreamReader IsNot Nothing Then CalendarFilestreamReader.Close()
                    If CalendarFilestreamReader IsNot Nothing Then CalendarFilestreamReader.Dispose()
                    If CalendarFilestreamWriter IsNot Nothing Then CalendarFilestreamWriter.Close()
                    If CalendarFilestreamWriter IsNot Nothing Then CalendarFilestreamWriter.Dispose()
                Catch ex As Exception
                    'Not Open to close.
                End Try
                ' With no scheduler connection string, the SQL switch does nothing further beyond
                ' releasing the file handles.
                If VDMSettings.SchedulerConnection <> "" Then
                    ' A fresh storage is created, so appointments loaded from the XML file do not
                    ' carry over into the SQL-backed scheduler.
                    SchedulerDataStorage1 = New SchedulerDataStorage
                    SchedulerInfo.LoadConnection(VDMSettings.SchedulerConnection, False)
                    ' CheckForDB returning True is treated as a missing calendar database. If the
                    ' user declines, no database or tables are created, but the rest of the SQL
                    ' setup still runs.
                    If SchedulerInfo.CheckForDB Then
                        'ThisDoesn't exist; ask if a database should be created. 
                        Dim MsgBoxResponse As New VDMYesNoMessageBox
                        MsgBoxResponse.LabelControl1.Text = "System calendar not found.  Create calendar?"
                        MsgBoxResponse.YesNoType = "YesNo"
                        MsgBoxResponse.ShowDialog()
                        If MsgBoxResponse.Response = "yes" Then
                            SchedulerInfo.CreateDB()
                            SchedulerInfo.CreateTables()
                        End If

                    Else
                        ' When CheckForDB returns False, CheckForTables returning True triggers
                        ' table creation without asking the user.
                        If SchedulerInfo.CheckForTables Then
                            SchedulerInfo.CreateTables()
                        End If
                    End If

                    ' The checking connection is closed before SetupSchedulerStorage. The storage
                    ' is then bound to ASScheduler, refreshed and finished by
                    ' CompleteSchedulerSetup, in that order.
                    SchedulerInfo.CloseConnection()

                    SetupSchedulerStorage()

                    ASScheduler.DataStorage = SchedulerDataStorage1
                    ASScheduler.RefreshData()
                    CompleteSchedulerSetup()
                End If
            Else
                ' Whether the background service is running decides below whether this workstation
                ' may open Calendar.xml for writing.
                Dim SHBO As Boolean = VDMSession.ServiceRunning()

                ' File mode also starts from a new storage. Custom field mappings are added before
                ' any LoadFromXml call, so appointment fields with these names are read back from
                ' the file.
                SchedulerDataStorage1 = New SchedulerDataStorage

                'https://docs.devexpress.com/WindowsForms/404609/scheduler/traditional-data-binding/appointment-binding
                Dim ResourceMappingSharingTypeIndex As Integer = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("SharingType", "SharingType"))
                SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("CustomField2", "CustomField2"))
                SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("CustomField3", "CustomField3"))
                Dim ResourceMappingSizeIndex As Integer = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("Size", "Size"))
                Dim ResourceMappingUIDIndex As Integer = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("UID", "UID"))
                Dim ResourceMappingARLastModifyUserIndex As Integer = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("arLastModifyUser", "arLastModifyUser"))
                Dim ResourceMappingLastModifiedIndex As Integer = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("LastModified", "LastModified"))

                ' When Calendar.xml exists, the service process opens it for read and write. A
                ' workstation opens it read-only and then tries to add a separate write handle.
                If IO.File.Exists(VDMSettings.CalendarLocation & "Calendar.xml") Then
                    ' In the service process both handles share ReadWrite, so workstations can
                    ' still open the file. If loading fails, the program flags termination and
                    ' exits, with error 7021.
                    If VDMSession.ServiceProcess Then
                        Try
                            CalendarFilestreamReader = New FileStream(VDMSettings.CalendarLocation & "Calendar.xml", FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                            SchedulerDataStorage1.Appointments.LoadFromXml(CalendarFilestreamReader)
                            CalendarFilestreamWriter = New FileStream(VDMSettings.CalendarLocation & "Calendar.xml", FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                        Catch ex As Exception
                            WriteAndDisplayMessage(CalledFrom, "", "Scheduler(Write-Service): There was a problem loading the Scheduler calendar. " & ex.Message, False, "", "Error", 7021, VDMConnection.ReturnConnection(VDMConnection.SelectedConnection))
                            TerminateProgram = True
                            System.Windows.Forms.Application.Exit()
                        End Try
                    Else
                        ' A workstation that sees the service running goes straight to read-only
                        ' mode without opening any stream.
                        If SHBO Then
                            WriteAndDisplayMessage(CalledFrom, "", "Scheduler(Service Read): You cannot write to the Scheduler calendar while the service is running without changing the schedulers settings.  The scheduler will be in read-only mode.", False, "", "Warning", 6047, VDMConnection.ReturnConnection(VDMConnection.SelectedConnection))
                            AsReadonly()
                        Else
                            Try
                                ' The read handle lets others read and write, so it can coexist
                                ' with handles held by the service or another workstation. A load
                                ' failure is logged, but the write attempt below still runs.
                                CalendarFilestreamReader = New FileStream(VDMSettings.CalendarLocation & "Calendar.xml", FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                                SchedulerDataStorage1.Appointments.LoadFromXml(CalendarFilestreamReader)
                            Catch ex As Exception
                                WriteAndDisplayMessage(CalledFrom, "", "Scheduler(Write-Workstation[Read]): There was a problem loading the Scheduler calendar. ", False, "", "Error", 6047, VDMConnection.ReturnConnection(VDMConnection.SelectedConnection))
                            End Try
                            Try
                                ' The write handle shares only for reading, so it fails when
                                ' another process already has the file open for writing; any
                                ' failure puts the scheduler in read-only mode. As a result, at
                                ' most one of these workstation write handles can be open at a
                                ' time.
                                CalendarFilestreamWriter = New FileStream(VDMSettings.CalendarLocation & "Calendar.xml", FileMode.Open, FileAccess.Write, FileShare.Read)
                            Catch ex As Exception
                                WriteAndDisplayMessage(CalledFrom, "", "Scheduler(Write-Workstation[Write]): You are not able to make changes to the Scheduler.  The scheduler will be in read-only mode.", False, "", "Notice", 6046, VDMConnection.ReturnConnection(VDMConnection.SelectedConnection))
                                AsReadonly()
                            End Try
                        End If
                    End If
                Else
                    Try
                        ' No calendar file yet. FileMode.Create makes the file and
                        ' WriteTheHeadertoXML is called before the reader opens it, because
                        ' FileMode.Open would throw on a missing file. Failures in either step are
                        ' ignored, leaving the storage empty.
                        CalendarFilestreamWriter = New FileStream(VDMSettings.CalendarLocation & "Calendar.xml", FileMode.Create, FileAccess.Write, FileShare.Read)
                        WriteTheHeadertoXML()
                    Catch ex As Exception
                    End Try
                    Try
                        CalendarFilestreamReader = New FileStream(VDMSettings.CalendarLocation & "Calendar.xml", FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                        SchedulerDataStorage1.Appointments.LoadFromXml(CalendarFilestreamReader)
                    Catch ex As Exception
                    End Try
                End If

                ' Appointments without an Id get one built from the subject plus a 17-digit
                ' timestamp (yyyyMMddHHmmssfff), so a subject of Backup becomes Backup followed by
                ' those digits. Read-only sessions skip this step. With no appointments, Count - 1
                ' is -1 and the loop body never runs.
                If Not HasReadOnlyPermissions Then
                    Dim aplength = SchedulerDataStorage1.Appointments.Count - 1
                    For i As Integer = 0 To aplength
                        If SchedulerDataStorage1.Appointments.Item(i).Id Is Nothing Then
                            CType(SchedulerDataStorage1.Appointments.Item(i), IIdProvider).SetId(SchedulerDataStorage1.Appointments.Item(i).Subject & DateTime.Now.ToString("yyyyMMddHHmmssfff"))
                        End If
                    Next
                End If

                ' Runs for every file-mode outcome, including read-only mode.
                EnableSchedulerVisibility()
            End If
        End If

        ' The connection string is written to the settings before it is tested, so a declined
        ' database creation has to overwrite it again.
        If e.Row.Name = "SchedulerConnection" Then
            VDMSettings.SchedulerConnection = e.Value
            If VDMSettings.SchedulerConnection <> "" Then
                SchedulerInfo.LoadConnection(VDMSettings.SchedulerConnection, False)
                If SchedulerInfo.CheckForDB Then
                    'ThisDoesn't exist; ask if a database should be created. 
                    Dim MsgBoxResponse As New VDMYesNoMessageBox
                    MsgBoxResponse.LabelControl1.Text = "System calendar not found.  Create calendar?"
                    MsgBoxResponse.YesNoType = "YesNo"
                    MsgBoxResponse.ShowDialog()
                    If MsgBoxResponse.Response = "yes" Then
                        SchedulerInfo.CreateDB()
                        SchedulerInfo.CreateTables()
                    Else
                        'Remove Connection string if it is not being used.  
                        VDMSettings.SchedulerConnection = Hide_Connection_String
                        ' Clearing and reassigning SelectedObject forces the grid to reread
                        ' VDMSettings, so it shows the replaced value instead of the text the user
                        ' typed.
                        PropertyGridSettings.SelectedObject = Nothing
                        PropertyGridSettings.SelectedObject = VDMSettings
                    End If
                Else
                    If SchedulerInfo.CheckForTables Then
                        SchedulerInfo.CreateTables()
                    End If
                End If
                SchedulerInfo.CloseConnection()
                ' Storage is rebuilt only when SQL mode is already on; in file mode the new
                ' connection is only checked.
                If VDMSettings.SchedulerUseSQL Then
                    SetupSchedulerStorage()
                End If
            End If
        End If

        ' On Yes, the saved settings file in AppData is deleted (errors are ignored), then
        ' WriteCleanSettingsToXML and ResetForm run before the restart. Answering No leaves
        ' everything unchanged.
        If e.Row.Name = "ResetSettings" Then
            Dim MsgBoxResponse7 As DialogResult = XtraMessageBox.Show("You are about to reset all settings.  After settings are cleared, the program will restart." & Chr(13) & Chr(13) & "Are you sure that you want to continue?", System.Windows.Forms.Application.ProductName, MessageBoxButtons.YesNo)
            If MsgBoxResponse7 = DialogResult.Yes Then

            Try
                If System.IO.File.Exists(VDMSettings.AppData & "savedvdmsettings.xml") Then
                    Kill(VDMSettings.AppData & "savedvdmsettings.xml")
                End If
            Catch ex As Exception
            End Try

            WriteCleanSettingsToXML()

            ResetForm()

            System.Windows.Forms.Application.Restart()
            End If
        End If

        ' Checks the MDS database named in the settings. For a non-empty name, the connection is
        ' opened and CreateMDSDatabase runs when CheckIfDatabaseExists returns False; only a run
        ' that reaches the end sets dbcntOk. An empty name or any exception leaves dbcntOk False
        ' and leads to the configuration prompt below.
        If e.Row.Name = "SQLDatabase" Then
            Dim dbcntMsg As VDMYesNoMessageBox
            Dim dbcntOk As Boolean = False
            Try
                If VDMSettings.SQLDatabase <> "" Then
                    VDMConnection.SetMDSConnection()
                    VDMConnection.MDSConnection.Open()
                    If CheckIfDatabaseExists(VDMConnection.MDSConnection) Then

                    Else
                        'Create Database
                        CreateMDSDatabase(VDMConnection.MDSConnection)
                    End If
                    VDMConnection.MDSConnection.Close()
                    dbcntOk = True
                End If

            Catch ex As Exception
                WriteAndDisplayMessage(CalledFrom, "", "Maps(Database Check): A connection to the MDS database failed. " & ex.Message, False, "", "Error", 11015, VDMConnection.ReturnConnection(VDMConnection.SelectedConnection))
                ' The connection is closed here because the Close after the check is skipped when
                ' the check throws.
                If VDMConnection.MDSConnection IsNot Nothing Then VDMConnection.MDSConnection.Close()
            End Try

            If Not dbcntOk Then
            dbcntMsg = New VDMYesNoMessageBox
            dbcntMsg.LabelControl1.Text = "A connection to the MDS database failed. Would you like to configure it now?"
            dbcntMsg.YesNoType = "YesNo"
            dbcntMsg.ShowDialog()
            If dbcntMsg.Response = "yes" Then
                ' When the current profile came from a file, the user is offered a save before the
                ' restart. Yes clicks the save button, Cancel sets TerminateProgram, and No goes
                ' straight on to the reset.
                If slcFromFile Then
                    Dim msgboxresp4 = New VDMYesNoMessageBox
                    If profilefile = "" Then
                        msgboxresp4.LabelControl1.Text = "This will close the current database and create a new one." & Chr(13) & Chr(13) & "Would you like to save the profile before connecting to a new Database?"
                    Else
                        msgboxresp4.LabelControl1.Text = "This will close the current database and create a new one." & Chr(13) & Chr(13) & "Would you like to save the profile " & Path.GetFileName(profilefile) & " before connecting to a new Database?"
                    End If
                    msgboxresp4.YesNoType = "SaveYesNo"
                    msgboxresp4.ShowDialog()
                    Select Case msgboxresp4.Response
                        Case "yes"
                            iSave.PerformClick()
                        Case "cancel"
                            TerminateProgram = True
                    End Select
                End If
                ' Agreeing to configure always ends in ResetForm and an application restart.
                ResetForm()
                System.Windows.Forms.Application.Restart()
            Else
                ' Declining keeps the application running but puts it in an unconnected state.
                ' DeepSee mode is turned off, MultipleDatabase is set, the connection status
                ' labels are hidden and VDMConnection is cleared. All file and field trees are
                ' emptied, and the ribbon returns to the home page with the form title rebuilt
                ' from the current view.
                CreatingNewProfile = False
                VDMConnection.DeepSeeEngaged = False
                lstReportFields.Visible = True
                nbiLinking.Enabled = True
                nbiFSGS.Enabled = True
                SplitContainerDeepSee.Visible = False
                TLMDXFields.Visible = False
                VDMSettings.MultipleDatabase = True

                lblConnected.Visibility = BarItemVisibility.Never
                lblConnecting.Visibility = BarItemVisibility.Never
                lblDisconnected.Visibility = BarItemVisibility.Never

                VDMConnection.Clear()

                tvFiles.Nodes.Clear()
                tvAdvQueryFiles.Nodes.Clear()
                tvAdvQueryFields.Nodes.Clear()
                PrepareToPopulateTablesAndFields()
                l.SelectedPage = homeRibbonPage
                RibbonPageGroupTablesAndFields.Visible = False
                Text = GetFormText(VDMSession.ReturnView().ViewName)
                VDMConnection.DeepSeeEngaged = False
                TLMDXFields.Nodes.Clear()
                AllowNbiLinking()
            End If
            End If

        End If

        ' Evaluated on every cell change, not just for one row. The report designer's default
        ' cross-tab control is XRCrossTab only when the setting equals CrossTab, ignoring case,
        ' and XRPivotGrid for any other value.
        If VDMSettings.FinishedReportingPivotOrCrossTab = "CrossTab" Then
            DevExpress.XtraReports.Configuration.Settings.Default.UserDesignerOptions.DefaultCrossTabControl = DefaultCrossTabControl.XRCrossTab
        Else
            DevExpress.XtraReports.Configuration.Settings.Default.UserDesignerOptions.DefaultCrossTabControl = DefaultCrossTabControl.XRPivotGrid
        End If

        ' Creates Profiles\ and Reports\ folders under the new view directory. The value is
        ' concatenated directly, so D:\VDM\ yields D:\VDM\Profiles\. If either folder cannot be
        ' created, the error is reported and e.Value is set to ProfilesDirectory.
        If e.Row.Name = "DefaultViewDirectory" Then
            If Not System.IO.Directory.Exists(e.Value & "Profiles\") Then
                Try
                    Dim di = System.IO.Directory.CreateDirectory(e.Value & "Profiles\")
                Catch ex As Exception
                    WriteAndDisplayMessage(CalledFrom, VDMSession.View.ViewName, "Settings(Add Folder): Could not create the default profile directory. " & ex.Message, False, "", "Error", 22333, VDMConnection.ReturnConnection(VDMConnection.SelectedConnection))
                    e.Value = VDMSettings.ProfilesDirectory
                End Try
            End If
            If Not System.IO.Directory.Exists(e.Value & "Reports\") Then
                Try
                    Dim di = System.IO.Directory.CreateDirectory(e.Value & "Reports\")
                Catch ex As Exception
                    WriteAndDisplayMessage(CalledFrom, VDMSession.View.ViewName, "Settings(Add Folder): Could not create the default profile directory. " & ex.Message, False, "", "Error", 22334, VDMConnection.ReturnConnection(VDMConnection.SelectedConnection))
                    e.Value = VDMSettings.ProfilesDirectory
                End Try
            End If
        End If

        If e.Row.Name = "SchedulerHistoricalDataRetention" Then
            ' Negative retention values are clamped to zero, so -3 is stored as 0, and the grid is
            ' rebound to show the corrected value. Zero and positive values pass through
            ' unchanged.
            If e.Value < 0 Then
                e.Value = 0
                VDMSettings.SchedulerHistoricalDataRetention = e.Value
                PropertyGridSettings.SelectedObject = Nothing
                PropertyGridSettings.SelectedObject = VDMSettings
            End If
        End If

        ' Settings are written out after every cell change, whichever row was edited.
        WriteCleanSettingsToXML()

    End Sub

#End Region

End Class
End Namespace
