' Holds shared scheduler state and keeps the CALENDAR file under the calendar location up to date.
' ExportCalendar rewrites that file from the scheduler's appointments, then reopens it so that
' SchedulerWriteFile is left holding a handle. BackupCalendar copies the file into a
' CalendarBackups folder after deleting backups older than 30 days. Both do nothing when the
' scheduler uses SQL. PickFileDateFormat turns a chosen format string into a date pattern usable
' in a file name.
Imports System.IO

Module SchedulerVariables
    Public SchedulerInUse As Boolean
    Public ASJob As New SchedulerJob
    Public SelectedASView As New SchedulerView
    Public SchedulerFile As FileStream
    Public SchedulerWriteFile As FileStream
    Public Sub ExportCalendar()
        If VDMSettings.SchedulerUseSQL = True Then
            Exit Sub
        End If

        WriteLog(ProcessID, "", "Updating Calendar File. Schedules: " & VDMMain.SchedulerDataStorage1.Appointments.Items.Count, False, "", "Info", 9030, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        ' SchedulerWriteFile must already be open before this call, since it is closed without a
        ' null check. FileMode.Create truncates the file before the save, and the reopen with Open
        ' leaves it sharing read and write access.
        If RunInfo.ServiceProcess Then
            SchedulerWriteFile.Close()
            SchedulerWriteFile = New FileStream(VDMSettings.CalendarLocation & "CALENDAR", FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
            VDMMain.ASScheduler.DataStorage.Appointments.SaveToXml(SchedulerWriteFile)
            SchedulerWriteFile.Close()
            SchedulerWriteFile = New FileStream(VDMSettings.CalendarLocation & "CALENDAR", FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
        Else
            ' The desktop path writes only while the scheduler is not in use. FileShare.Read lets
            ' other processes read but not write while the handle is held.
            If Not SchedulerInUse Then
                ' Mono refuses the write below while the read handle of the load is still open.
                SchedulerFile?.Close()
                SchedulerWriteFile.Close()
                SchedulerWriteFile = New FileStream(VDMSettings.CalendarLocation & "CALENDAR", FileMode.Create, FileAccess.Write, FileShare.Read)
                VDMMain.ASScheduler.DataStorage.Appointments.SaveToXml(SchedulerWriteFile)
                SchedulerWriteFile.Close()
                SchedulerWriteFile = New FileStream(VDMSettings.CalendarLocation & "CALENDAR", FileMode.Open, FileAccess.Write, FileShare.Read)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the format string editor. On OK its composite format, such as {0:MM/dd/yyyy}, comes
    ''' back without the wrapper and "/" (MMddyyyy), for use in a file name; on Cancel, Nothing.
    ''' </summary>
    Public Function PickFileDateFormat() As String
        Using EditorForm As New DevExpress.XtraReports.Design.XRFormatStringEditorForm("", Nothing, Nothing)
            If EditorForm.ShowDialog() <> DialogResult.OK Then Return Nothing
            ' Only the wrapper and "/" are removed, so other separators are kept. For example,
            ' "{0:HH:mm}" yields "HH:mm".
            Return EditorForm.EditValue.Replace("{0:", "").Replace("}", "").Replace("/", "")
        End Using
    End Function

    Public Sub BackupCalendar()
        If VDMSettings.SchedulerUseSQL = True Then
            Exit Sub
        End If

        Try

            WriteLog(ProcessID, "", "Backing up Calendar File.  Schedules: " & VDMMain.SchedulerDataStorage1.Appointments.Items.Count, False, "", "Info", 9031, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            ' Directory.CreateDirectory would also succeed if the folder exists; the check simply
            ' skips the call.
            If Directory.Exists(VDMSettings.CalendarLocation & "CalendarBackups") = False Then
                Directory.CreateDirectory(VDMSettings.CalendarLocation & "CalendarBackups")
            End If

            Dim di As DirectoryInfo = New DirectoryInfo(VDMSettings.CalendarLocation & "CalendarBackups")
            Dim calFiles As FileInfo() = di.GetFiles()
            For Each fi As FileInfo In calFiles
                ' A backup created 31 days ago gives CreationTime plus 30 days earlier than now,
                ' so it is deleted, while one created 29 days ago is kept. Pruning runs before the
                ' copy, so the new backup is never checked.
                If fi.CreationTime.AddDays(30) < Date.Now Then
                    fi.Delete()
                End If
            Next fi

            ' The suffix uses a 12-hour clock (hh) plus milliseconds. File.Copy does not
            ' overwrite, so a clash on an existing name throws and is logged below.
            File.Copy(VDMSettings.CalendarLocation & "CALENDAR", VDMSettings.CalendarLocation & "CalendarBackups\CALENDAR_" & Date.Now.ToString("MMddyyyy_hhmmssfff"))
        Catch ex As Exception
            ' Any failure, including folder creation or pruning, is logged rather than rethrown,
            ' so the caller continues.
            WriteLog(ProcessID, "", "Error backing up Calendar: " & ex.Message, False, "", "Error", 9032, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try

    End Sub

End Module
