' Switches the form's scheduler view between a read-only mode, used while the automation Windows
' service runs, and an editable mode, and starts, stops or restarts that service. With file
' storage (SchedulerUseSQL false), each mode reopens calendar.xml into SchedulerStream and
' rebuilds SchedulerDataStorage1 with the same seven custom field mappings before loading it. The
' editable mode also holds ASFilesWatcher, a write handle that admits only readers, which the
' read-only and restart paths close. In file mode ASUpdating records the mode: True while
' read-only, False once editing is allowed. Button handlers count usage in VDMUsage, stop or
' restart the service named by GetServiceName, then adjust the view; with SQL storage only UI
' options and the status label change.
Option Compare Text

Imports System.IO
Imports System.Threading
Imports System.ServiceProcess
Imports DevExpress.XtraScheduler

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Puts the scheduler into read-only mode. In file mode it reloads the calendar, locks every
    ''' appointment action, hides the appointment, actions and options ribbon groups and releases
    ''' the write handle. In SQL mode it only waits, then updates the label and checkbox if the
    ''' service runs.
    ''' </summary>
    Private Sub StartASScheduler()
        If Not MySettings.SchedulerUseSQL Then
            ' The previous stream is closed before a new one is opened. FileShare.ReadWrite on the
            ' new stream lets other processes open calendar.xml for reading or writing while the
            ' form holds it.
            If SchedulerStream IsNot Nothing Then SchedulerStream.Close()
            SchedulerStream = New IO.FileStream(MySettings.CalendarLocation & "\" & "calendar.xml", FileMode.Open, FileAccess.Read, FileShare.ReadWrite)


            ' The storage is rebuilt rather than cleared so the mappings below are set on an empty
            ' storage. They must exist before LoadFromXml, or those XML fields are not mapped onto
            ' the appointments.
            SchedulerDataStorage1.Dispose()
            SchedulerDataStorage1 = New DevExpress.XtraScheduler.SchedulerDataStorage
            ' Each mapping pairs an appointment custom field name with its stored member name; the
            ' indexes kept in locals are not used further.
            Dim cmIndex As Integer = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("GUID", "content"))
            SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("monitorType", "allocationmonitor"))
            Dim iEnabled As Integer = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("monitorEnabled", "allocationEnabled"))
            SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("filterCriteria", "criteria"))
            SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("monitorSMTP", "SMTP"))

            Dim iasSchedulerType As Integer = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("monitorSchedulerType", "resourceID"))
            Dim iasSchedulerData As Integer = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("monitorSchedulerData", "paramationID"))


            ' LoadFromXml reads from the start of the file because the stream was just opened.
            SchedulerDataStorage1.Appointments.LoadFromXml(SchedulerStream)
            ASScheduler.DataStorage = SchedulerDataStorage1
            ASScheduler.Refresh()
            ASScheduler.RefreshData()
            ' True marks read-only mode; StopASScheduler sets it back to False only after it has
            ' taken the write handle.
            ASUpdating = True
            ASScheduler.OptionsCustomization.AllowAppointmentEdit = UsedAppointmentType.None
            ASScheduler.OptionsCustomization.AllowAppointmentCopy = UsedAppointmentType.None
            ASScheduler.OptionsCustomization.AllowAppointmentCreate = UsedAppointmentType.None
            ASScheduler.OptionsCustomization.AllowAppointmentDelete = UsedAppointmentType.None
            ASScheduler.OptionsCustomization.AllowAppointmentDrag = UsedAppointmentType.None
            ASScheduler.OptionsCustomization.AllowAppointmentResize = UsedAppointmentType.None
            chkAutoSchedulerEnable.Enabled = False
            AppointmentRibbonPageGroup1.Visible = False
            ActionsRibbonPageGroup1.Visible = False
            OptionsRibbonPageGroup1.Visible = False
            ' Blocks the calling thread for two seconds before ServiceRunning is read, so the
            ' label shows the status after that delay.
            Thread.Sleep(2000)
            If VDMServiceOptions.ServiceRunning = True Then
                LblASInfo.Caption = "Automation Service Running"
            Else
                LblASInfo.Caption = "Automation Service is Not Running"
            End If

            ' Closing ASFilesWatcher drops the write handle taken in StopASScheduler, so other
            ' processes can open calendar.xml for writing again.
            If ASFilesWatcher IsNot Nothing Then
                ASFilesWatcher.Close()
                ASFilesWatcher = Nothing
            End If
        Else
            ' No storage is reloaded in SQL mode. The label and checkbox change only when the
            ' service runs; otherwise they keep their previous values.
            Thread.Sleep(2000)

            'CHECK IF SERVICE IS RUNNING
            If VDMServiceOptions.ServiceRunning = True Then
                LblASInfo.Caption = " Automation Service is running"
                chkAutoSchedulerEnable.Enabled = False
            End If

        End If
    End Sub

    ''' <summary>
    ''' Reloads the calendar into a fresh storage with the same mappings as StartASScheduler. It
    ''' changes no editing options or ribbon state, so whichever mode is active stays active, and it
    ''' does nothing in SQL mode.
    ''' </summary>
    Private Sub StartThreadRefreshScheduler1()
        If Not MySettings.SchedulerUseSQL Then
            If SchedulerStream IsNot Nothing Then SchedulerStream.Close()
            SchedulerStream = New IO.FileStream(MySettings.CalendarLocation & "\" & "calendar.xml", FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            SchedulerDataStorage1.Dispose()
            SchedulerDataStorage1 = New DevExpress.XtraScheduler.SchedulerDataStorage
            SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("GUID", "content"))
            Dim iType As Integer = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("monitorType", "allocationmonitor"))
            SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("monitorEnabled", "allocationEnabled"))
            Dim iCriteria As Integer = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("filterCriteria", "criteria"))
            Dim iSMTP As Integer = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("monitorSMTP", "SMTP"))

            Dim iasSchedulerType As Integer = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("monitorSchedulerType", "resourceID"))
            Dim iasSchedulerData As Integer = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("monitorSchedulerData", "paramationID"))

            SchedulerDataStorage1.Appointments.LoadFromXml(SchedulerStream)
            ASScheduler.DataStorage = SchedulerDataStorage1
            ASScheduler.Refresh()
            ASScheduler.RefreshData()

        End If

    End Sub

    ''' <summary>
    ''' Puts the scheduler into editable mode. In file mode it reopens the read stream and takes the
    ''' write handle, then enables every appointment action, reloads the storage and shows the
    ''' ribbon groups.
    ''' </summary>
    Private Sub StopASScheduler()
        If Not MySettings.SchedulerUseSQL Then
            Try
                ' The new read stream is opened before the old one is closed. If calendar.xml
                ' cannot be opened, SchedulerStream keeps its previous stream and the failure is
                ' only logged with code 6047.
                Dim oNewStream As IO.FileStream = New IO.FileStream(MySettings.CalendarLocation & "\" & "calendar.xml", FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                If SchedulerStream IsNot Nothing Then SchedulerStream.Close()
                SchedulerStream = oNewStream
            Catch ex As Exception
                VDMLogIt(LogFilename, "", "Failed to open Calendar XML file for Writing.. Opening for Read anyway..", False, "", "", 6047, oVDMConnections.ReturnConnection(oVDMConnections.SelectedConnection))

            End Try
            Try
                ' Opening with write access and FileShare.Read fails if another process already
                ' has the file open for writing. While this handle is held, any other attempt to
                ' open the file for writing fails. A failure jumps to the catch, which keeps
                ' read-only mode.
                ASFilesWatcher = New IO.FileStream(MySettings.CalendarLocation & "\" & "calendar.xml", FileMode.Open, FileAccess.Write, FileShare.Read)
                ASUpdating = False

                ASScheduler.OptionsCustomization.AllowAppointmentEdit = UsedAppointmentType.All 'True
                ASScheduler.OptionsCustomization.AllowAppointmentCopy = UsedAppointmentType.All 'True
                ASScheduler.OptionsCustomization.AllowAppointmentCreate = UsedAppointmentType.All 'True
                ASScheduler.OptionsCustomization.AllowAppointmentDelete = UsedAppointmentType.All 'True
                ASScheduler.OptionsCustomization.AllowAppointmentDrag = UsedAppointmentType.All 'True
                ASScheduler.OptionsCustomization.AllowAppointmentResize = UsedAppointmentType.All 'True

                ' The storage is rebuilt with the same seven mappings as StartASScheduler and
                ' loaded from SchedulerStream. That is the stream opened above or, if that open
                ' failed, the earlier one.
                SchedulerDataStorage1.Dispose()
                SchedulerDataStorage1 = New DevExpress.XtraScheduler.SchedulerDataStorage
                Dim cmIndex As Integer = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("GUID", "content"))
                SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("monitorType", "allocationmonitor"))
                SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("monitorEnabled", "allocationEnabled"))
                Dim iCriteria As Integer = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("filterCriteria", "criteria"))
                SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("monitorSMTP", "SMTP"))

                Dim iasSchedulerType As Integer = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("monitorSchedulerType", "resourceID"))
                Dim iasSchedulerData As Integer = SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("monitorSchedulerData", "paramationID"))

                SchedulerDataStorage1.Appointments.LoadFromXml(SchedulerStream)
                ASScheduler.DataStorage = SchedulerDataStorage1
                ASScheduler.Refresh()
                ASScheduler.RefreshData()
                chkAutoSchedulerEnable.Enabled = True
                AppointmentRibbonPageGroup1.Visible = True
                ActionsRibbonPageGroup1.Visible = True
                OptionsRibbonPageGroup1.Visible = True
                ' Code 6070 is logged only when every step above succeeded. Any exception lands in
                ' the catch, which logs 6071 instead, possibly after some editing options were
                ' already enabled.
                VDMLogIt(LogFilename, "", "Stopped Automation Service Scheduler", False, "", "", 6070, oVDMConnections.ReturnConnection(oVDMConnections.SelectedConnection))
                LblASInfo.Caption = ""
                chkAutoSchedulerEnable.Enabled = True
            Catch ex As Exception
                VDMLogIt(LogFilename, "", "Cannot Stop Automation Service Scheduler", False, "", "", 6071, oVDMConnections.ReturnConnection(oVDMConnections.SelectedConnection))
                ' ASUpdating goes back to True so the form stays flagged read-only when the write
                ' handle or the reload failed.
                ASUpdating = True
            End Try
        Else
            ' In SQL mode editing is re-enabled without any file lock. The checkbox stays disabled
            ' while ServiceRunning reports the service as running.
            ASScheduler.OptionsCustomization.AllowAppointmentEdit = UsedAppointmentType.All 'True
            ASScheduler.OptionsCustomization.AllowAppointmentCopy = UsedAppointmentType.All 'True
            ASScheduler.OptionsCustomization.AllowAppointmentCreate = UsedAppointmentType.All 'True
            ASScheduler.OptionsCustomization.AllowAppointmentDelete = UsedAppointmentType.All 'True
            ASScheduler.OptionsCustomization.AllowAppointmentDrag = UsedAppointmentType.All 'True
            ASScheduler.OptionsCustomization.AllowAppointmentResize = UsedAppointmentType.All 'True
            chkAutoSchedulerEnable.Enabled = True
            AppointmentRibbonPageGroup1.Visible = True
            ActionsRibbonPageGroup1.Visible = True
            OptionsRibbonPageGroup1.Visible = True
            If VDMServiceOptions.ServiceRunning = True Then
                LblASInfo.Caption = " Automation Service is running"
                chkAutoSchedulerEnable.Enabled = False
            Else
                LblASInfo.Caption = ""
                chkAutoSchedulerEnable.Enabled = True
            End If
        End If
    End Sub


    Private Sub BtnStopService_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnStopService.ItemClick
        Try
            ' The counter is incremented before the stop is attempted, so failed stops are counted
            ' too.
            VDMUsage.ServiceStopped += 1

            Dim sServiceName As String = GetServiceName()

            Using oServices As ServiceController = New ServiceController(sServiceName)
                ' ServiceController.Stop requests the stop and returns without waiting for the
                ' Stopped status, so StopASScheduler runs while the service may still be shutting
                ' down. If Stop throws, StopASScheduler is skipped and only the message is shown.
                oServices.Stop()
            End Using
            StopASScheduler()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Automation Service")
        End Try
    End Sub

    ''' <summary>
    ''' Option Compare Text makes these Select Case comparisons case-insensitive, so a product name
    ''' of "vdmautomationservice" still returns "VDMAutomationService". "VDMLicensingAutomation" and
    ''' every other name map to "VDMAutomationLicensing".
    ''' </summary>
    Private Function GetServiceName() As String
        Select Case Application.ProductName
            Case "VDMAutomationService"
                Return "VDMAutomationService"
            Case "VDMLicensingAutomation"
                Return "VDMAutomationLicensing"
            Case Else
                Return "VDMAutomationLicensing"
        End Select
    End Function

    Private Sub BtnRestartService_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnRestartService.ItemClick
        Try
            VDMUsage.ServiceRestart += 1

            Dim sServiceName As String = GetServiceName()

            Using oServices As ServiceController = New ServiceController(sServiceName)
            oServices.Stop()
            ' Checks the status up to five times and sleeps one second after each check that is
            ' not yet Stopped, so the service gets about four to five seconds to stop. If it never
            ' reaches Stopped, the loop ends without starting it again and without any message.
            For i = 0 To 4
                ' Refresh is needed because Status otherwise returns the value the controller has
                ' cached.
                oServices.Refresh()
                If oServices.Status = ServiceControllerStatus.Stopped Then
                    ' Select Case 1 always runs its single Case 1 branch.
                    Select Case 1
                        Case 1
                            ' The write handle is closed before Start, so this form no longer
                            ' holds calendar.xml for writing once the service starts.
                            If ASFilesWatcher IsNot Nothing Then
                                ASFilesWatcher.Close()
                                ASFilesWatcher = Nothing
                            End If
                            oServices.Start()
                            ' This path sets read-only mode but, unlike StartASScheduler, does not
                            ' reload the storage, hide the ribbon groups or disable the checkbox.
                            ASUpdating = True

                            ASScheduler.OptionsCustomization.AllowAppointmentEdit = UsedAppointmentType.None 'False
                            ASScheduler.OptionsCustomization.AllowAppointmentCopy = UsedAppointmentType.None 'False
                            ASScheduler.OptionsCustomization.AllowAppointmentCreate = UsedAppointmentType.None 'False
                            ASScheduler.OptionsCustomization.AllowAppointmentDelete = UsedAppointmentType.None 'False
                            ASScheduler.OptionsCustomization.AllowAppointmentDrag = UsedAppointmentType.None 'False
                            ASScheduler.OptionsCustomization.AllowAppointmentResize = UsedAppointmentType.None 'False
                    End Select
                    Exit For
                End If
                System.Threading.Thread.Sleep(1000)
            Next
            End Using

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Automation Service")
        End Try
    End Sub

    ''' <summary>
    ''' Counts the request and hands the installation to
    ''' VDMInstallServiceForm.InstallAutomationService.
    ''' </summary>
    Private Sub BtnCreateServiceOptions_Click(sender As Object, e As EventArgs) Handles BtnCreateServiceOptions.Click
        VDMUsage.ServiceOptionsCreated += 1
        VDMInstallServiceForm.InstallAutomationService()
    End Sub


End Class
End Namespace
