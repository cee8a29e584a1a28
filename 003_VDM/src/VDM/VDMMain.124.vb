' Handlers on the main ribbon form that react to edits in the service-settings property grid,
' create the global options file and start the Windows service. A cell edit on the service-name
' row checks that an event log source exists for the running product, creating it if possible. If
' it cannot, event logging is switched off in the global options. Directory rows get a trailing
' backslash, and the options are saved after every edit. Option Compare Text makes the row-name
' tests and the product-name Select Case case-insensitive; the EndsWith checks are .NET calls and
' are not affected by it.
Option Compare Text

Imports System
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Math
Imports System.Runtime.InteropServices
Imports System.ServiceProcess
Imports System.Windows.Forms
Imports DevExpress.Utils
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraLayout
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraBars.Docking2010
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraNavBar
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraTreeList.Columns
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraGrid
Imports DevExpress.Spreadsheet
Imports DevExpress.Utils.Drawing
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraScheduler.Xml
Imports DevExpress.XtraScheduler.Drawing
Imports DevExpress.DataAccess.Sql
Imports DevExpress.XtraEditors.DXErrorProvider
Imports Microsoft.VisualBasic.ApplicationServices
Imports DevExpress.Utils.Frames
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraRichEdit
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Security.Cryptography
Imports DevExpress.XtraTreeList.Localization
Imports System.Security.Permissions
Imports DevExpress.Data.Filtering.Exceptions
Imports DevExpress.XtraBars.Helpers
Imports System.Runtime.CompilerServices
Imports DevExpress.Internal
Imports VDM.VDMLicensingService
Imports DevExpress.DataAccess.DataFederation
Imports DevExpress.XtraScheduler.Designer
Imports DevExpress.XtraScheduler.iCalendar.Components
Imports System.Configuration
Imports System.Security

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm


    ''' <summary>
    ''' Runs once per committed cell edit. Each If tests the edited row's name, so at most one
    ''' branch does work for a given edit. SaveGlobalOptions at the end always runs, whatever row
    ''' changed.
    ''' </summary>
    Private Sub PropertyGridServiceSettings_CellValueChanged(sender As Object, e As DevExpress.XtraVerticalGrid.Events.CellValueChangedEventArgs) Handles PropertyGridServiceSettings.CellValueChanged
        If e.Row.Name = "E_ServiceName" Then

            Dim LogName As String = ""
            ' Picks the event source name from the running executable's product name, so the
            ' desktop app and the 64-bit service register separate sources. Any other product name
            ' falls back to "Vision_Document_Manager".
            Select Case System.Windows.Forms.Application.ProductName
                Case "Vision_Document_Manager" : LogName = "Vision_VDM"
                Case "VDMService64" : LogName = "VDMService64"

                Case Else : LogName = "Vision_Document_Manager"


            End Select

            ' The outer Try matters because EventLog.SourceExists can throw when the process may
            ' not read every event log, typically when it is not elevated. Such a failure ends up
            ' in the same message-and-disable path as a failed creation.
            Try
                Dim currentUser = System.Security.Principal.WindowsIdentity.GetCurrent()
                Dim principal = New System.Security.Principal.WindowsPrincipal(currentUser)
                ' Creating an event source writes to the registry and needs administrator rights,
                ' so creation is only attempted when the current Windows identity is in the
                ' built-in Administrators role.
                Dim isRunningAsAdmin As Boolean = principal.IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator)
                Dim EventSrcName As String = "Application"
                If Not EventLog.SourceExists(LogName) Then
                    If isRunningAsAdmin Then
                        Try
                            ' Registers the source under the standard "Application" log rather
                            ' than a custom log.
                            Dim eventSourceData As New EventSourceCreationData(LogName, EventSrcName)
                            EventLog.CreateEventSource(eventSourceData)
                        Catch ex As Exception
                            Dim dialogResult As Windows.Forms.DialogResult = XtraMessageBox.Show("This service is unable to log to the event viewer (" & LogName & ")." & vbCrLf & _
                                                                                                     "Run this option once as administrator to gain this access" & vbCrLf & _
                                                                                                     "Once as administrator go to Tools/Service Configuration/Properties then Save again and then Close, you will not be asked to create the " & _
                                                                                                     LogName & " event log again (logging will continue to occur using an alternative method)")

                            ' If creation fails even when running as administrator, event logging
                            ' is turned off. The message tells the user that another logging
                            ' method will be used.
                            _GlobalOptions.WriteLogsToEvents = False
                        End Try
                    Else
                        Dim dialogResult As Windows.Forms.DialogResult = XtraMessageBox.Show("This service is unable to log to the event viewer (" & LogName & ")." & vbCrLf & _
                                                                                             "Run this option once as administrator to gain this access" & vbCrLf & _
                                                                                             "Once as administrator go to Tools/Service Configuration/Properties then Save again and then Close, you will not be asked to create the " & _
                                                                                             LogName & " event log again (logging will continue to occur using an alternative method)")
                        ' A non-admin user cannot create the source, so the flag is cleared
                        ' without trying. An already-existing source skips all of this and leaves
                        ' the flag unchanged.
                        _GlobalOptions.WriteLogsToEvents = False
                    End If
                End If
            Catch ex As Exception
                Dim dialogResult As Windows.Forms.DialogResult = XtraMessageBox.Show("This service is unable to log to the event viewer (" & LogName & ")." & vbCrLf & _
                                                                                     "Run this option once as administrator to gain this access" & vbCrLf & _
                                                                                     "Once as administrator go to Tools/Service Configuration/Properties then Save again and then Close, you will not be asked to create the " & _
                                                                                     LogName & " event log again (logging will continue to occur using an alternative method)")
                _GlobalOptions.WriteLogsToEvents = False

            End Try
        End If
        If e.Row.Name = "E_DefaultViewDirectory" Then
            ' Directory values are normalised to end in a backslash so later code can add file
            ' names directly. For example, "C:\Views" is stored as "C:\Views\". A value that
            ' already ends in "\" is not assigned here. The same pattern repeats for every
            ' directory row below.
            If Not e.Value.ToString.EndsWith("\") Then
                _GlobalOptions.DefaultViewDirectoryRaw = e.Value & "\"
            End If

        End If

        If e.Row.Name = "E_DefaultDashboardDirectory" Then
            If Not e.Value.ToString.EndsWith("\") Then
                _GlobalOptions.DefaultDashboardDirectoryRaw = e.Value & "\"
            End If

        End If


        If e.Row.Name = "E_DefaultFormulasDirectory" Then
            If Not e.Value.ToString.EndsWith("\") Then
                _GlobalOptions.DefaultFormulasDirectoryRaw = e.Value & "\"
            End If

        End If

        If e.Row.Name = "E_DefaultFormatDirectory" Then
            If Not e.Value.ToString.EndsWith("\") Then
                _GlobalOptions.DefaultFormatDirectoryRaw = e.Value & "\"
            End If

        End If

        If e.Row.Name = "E_AutoSchedulerDirectory" Then
            If Not e.Value.ToString.EndsWith("\") Then
                _GlobalOptions.AutoSchedulerDirectoryRaw = e.Value & "\"
            End If

        End If

        If e.Row.Name = "E_LinkingDirectory" Then
            If Not e.Value.ToString.EndsWith("\") Then
                _GlobalOptions.LinkingDirectoryRaw = e.Value & "\"
            End If

        End If

        If e.Row.Name = "E_ListsDirectory" Then
            If Not e.Value.ToString.EndsWith("\") Then
                _GlobalOptions.ListsDirectoryRaw = e.Value & "\"
            End If

        End If

        If e.Row.Name = "E_ProfilesDirectory" Then
            If Not e.Value.ToString.EndsWith("\") Then
                _GlobalOptions.ProfilesDirectoryRaw = e.Value & "\"
            End If

        End If

        If e.Row.Name = "E_LogsDirectory" Then
            If Not e.Value.ToString.EndsWith("\") Then
                _GlobalOptions.LogsDirectoryRaw = e.Value & "\"
            End If

        End If

        If e.Row.Name = "E_MapsDirectory" Then
            If Not e.Value.ToString.EndsWith("\") Then
                _GlobalOptions.MapsDirectoryRaw = e.Value & "\"
            End If

        End If

        If e.Row.Name = "E_UpdatesDirectory" Then
            If Not e.Value.ToString.EndsWith("\") Then
                _GlobalOptions.UpdatesDirectoryRaw = e.Value & "\"
            End If

        End If
        If e.Row.Name = "E_TemplatesDirectory" Then
            If Not e.Value.ToString.EndsWith("\") Then
                _GlobalOptions.TemplatesDirectoryRaw = e.Value & "\"
            End If

        End If

        If e.Row.Name = "E_CommandTablesDirectory" Then
            If Not e.Value.ToString.EndsWith("\") Then
                _GlobalOptions.CommandTablesDirectoryRaw = e.Value & "\"
            End If

        End If
        If e.Row.Name = "E_InsightsDirectory" Then
            If Not e.Value.ToString.EndsWith("\") Then
                _GlobalOptions.InsightsDirectoryRaw = e.Value & "\"
            End If

        End If
        If e.Row.Name = "E_InsightsLayoutDirectory" Then
            If Not e.Value.ToString.EndsWith("\") Then
                _GlobalOptions.InsightsLayoutDirectoryRaw = e.Value & "\"
            End If

        End If

        If e.Row.Name = "E_CalendarLocation" Then
            If Not e.Value.ToString.EndsWith("\") Then
                _GlobalOptions.CalendarLocationRaw = e.Value & "\"
            End If

        End If

        ' This row writes into the service's own options object, not the shared global options.
        ' Both are followed by the same SaveGlobalOptions call.
        If e.Row.Name = "E_ServiceCalendarlocation" Then
            If Not e.Value.ToString.EndsWith("\") Then
                _ServiceGlobalOptions.ServiceCalendarlocationRaw = e.Value & "\"
            End If

        End If
        ' Saves on every edit, including edits to rows with no branch above. A change takes effect
        ' without a separate save step.
        SaveGlobalOptions()
    End Sub



    Private Sub BtnCreateGlobalOptions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCreateGlobalOptions.Click
        ' The licensing counter is incremented before the file is written, so it counts clicks
        ' even if the save fails.
        VDMLicensing.GlobalOptionsCreated += 1
        SaveGlobalOptionstoFile()

    End Sub

    ''' <summary>
    ''' Starts the configured Windows service and then refreshes through TimerService_Tick. Any
    ''' failure is recorded in the system audit instead of being shown to the user.
    ''' </summary>
    Private Sub BtnStartService_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnStartService.ItemClick
        Try
            ' The counter is bumped before the start attempt, so failed starts are counted too.
            VDMLicensing.ServiceStarted += 1
            Dim _CalendarService As String = GetServiceName()
            ' ServiceController.Start only asks the Service Control Manager to start the service
            ' and returns without waiting for the Running state. The Using block releases the
            ' controller handle straight away.
            Using sc As New ServiceController(_CalendarService)
            sc.Start()
            End Using
            ' Called directly with no arguments, straight after the start request, rather than
            ' waiting for its next scheduled run. The service may still be starting at this point.
            TimerService_Tick()
        Catch ex As Exception
            ' ServiceController throws, for example, when no service has the name from
            ' GetServiceName or when the service is disabled or already running. The message goes
            ' to the audit with code 9016 against the currently selected connection.
            WriteSystemAudit(ExceptionalAction, "", "Unable to start service - " & ex.Message, False, "", "StartService", 9016, _Connections.ReturnConnection(_Connections.SelectedConnection))
        End Try

    End Sub

End Class
End Namespace
