' Downloads a zip of map files in the background when the form loads, shows progress, then
' extracts the archive and copies its contents into the maps directory before closing. The load
' handler starts the download and a timer. The progress event writes byte counts into shared
' fields, and the timer tick reads them to refresh the status label. The completion handler runs
' the extraction and copy, and each failure is logged, shown to the user and closes the form.
Option Compare Text

Imports System.ComponentModel
Imports System.IO
Imports System.IO.Compression


Imports System.Net

Namespace VDM
Public Class MapFilesDownload

    Dim filename As String = "ZALDATRO_MAPS.zip"

    Dim ExtractedDirName As String = "ZALDATRO_MAPS"
    Dim SourceUrl As String = "NEW_MAPS/" 'Url For FTP server path, where you will put files in zip format

    Dim downloadLink As String
    Dim downloadClient As WebClient = New WebClient
    Dim downloadStopwatch As Stopwatch = New Stopwatch
    ''' <summary>
    ''' Written by the progress event and read by the timer tick; _speed holds the same
    ''' received-byte count, and _prevreceivedBytes keeps its value from the previous tick.
    ''' </summary>
    Dim _totalBytes As Long = 0, _receivedBytes As Long = 0, _speed As Long = 0, _prevreceivedBytes As Long = 0


    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Try
            ' If no new bytes arrived since the last tick, the download has stalled, so the speed
            ' shows as zero instead of the running average.
            If _prevreceivedBytes = _speed Then
                Label1.Text = Format(0, "0.00") & " KB/s" & "  |  " & _
                Format(_receivedBytes / 1000000.0, "0.00") & " MB" & "  |  " & _
                Format(_totalBytes / 1000000.0, "0.00") & " MB"
            Else
                ' Average rate since the stopwatch started, in bytes per second: 5,000,000 bytes
                ' after 10 s gives 500,000, shown as 500.00 KB/s.
                Dim speedKBPS As Double = _speed / downloadStopwatch.Elapsed.TotalSeconds
                Label1.Text = Format(speedKBPS / 1000, "0.00") & " KB/s" & "  |  " & _
                Format(_receivedBytes / 1000000.0, "0.00") & " MB" & "  |  " & _
                Format(_totalBytes / 1000000.0, "0.00") & " MB"
            End If
            _prevreceivedBytes = _speed
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MapFilesDownload_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim assemblyname = Application.ProductName
        ' Option Compare Text makes these product-name matches case-insensitive.
        Select Case assemblyname
            Case "Ixbetix Business Management Solution"
                Me.Icon = My.Resources.zaldatro_blue_white_Y37_icon
                PictureBox1.Image = My.Resources.Zaldatro_Wait_Form
            Case "Zaldatro Corporate Banking Solution v37"
                Me.Icon = My.Resources.zaldatro_blue_white_Y37_icon
                PictureBox1.Image = My.Resources.Zaldatro_Wait_Form
            Case Else
                Me.Icon = My.Resources.VDMv7
        End Select

        Try

            AddHandler downloadClient.DownloadProgressChanged, AddressOf webclient_DownloadProgressChanged
            AddHandler downloadClient.DownloadFileCompleted, AddressOf webclient_DownloadFileCompleted
            downloadLink = SourceUrl + filename
            ' Clearing the proxy makes the client connect directly.
            downloadClient.Proxy = Nothing
            ' Started before the download so the tick's average covers the whole transfer.
            downloadStopwatch.Start()
            ' The zip is saved in AppData under the same name that CopyMapsToProject later
            ' extracts.
            downloadClient.DownloadFileAsync(New Uri(downloadLink), GlobalVariables.AppData + GlobalVariables.Slash + filename)
            Timer1.Enabled = True
            Timer1.Start()

        Catch ex As Exception
            AddErrorLog(erLocal, CurrentView.View.ViewName, "Error " & ex.Message, False, "", "Error Updating Map Files", 3255, Connections.ReturnConnection(Connections.SelectedConnection))
            DevExpress.XtraEditors.XtraMessageBox.Show("Error Updating Map Files, Please Contact VDM Admin. " & ex.Message, "Error Updating Map Files")
            Me.Close()
        End Try
    End Sub
    Private Sub CopyMapsToProject()
        Dim shell As Type = Type.GetTypeFromProgID("Shell.Application")
        Dim copy As Object = Activator.CreateInstance(shell)
        Dim destination As Shell32.Folder = copy.Namespace(GlobalVariables.MapsDirectory)
        Dim extractPath As String = GlobalVariables.AppData & GlobalVariables.Slash & ExtractedDirName
        ' Removes a previous extraction, since ExtractToDirectory fails when target files already
        ' exist.
        If Directory.Exists(extractPath) Then Directory.Delete(extractPath, True)
        ZipFile.ExtractToDirectory(GlobalVariables.AppData & GlobalVariables.Slash & filename, extractPath)
        ' Reads the freshly extracted ZALDATRO_MAPS folder, not the downloaded zip.
        Dim source As Shell32.Folder = copy.Namespace(GlobalVariables.AppData & GlobalVariables.Slash & "ZALDATRO_MAPS\")
        ' Copies every extracted item into the maps folder through the Windows Shell.
        destination.CopyHere(source.Items(), 16)
    End Sub
    Private Sub webclient_DownloadProgressChanged(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs)
        Try
            ' ProgressPercentage runs from 0 to 100, which matches the bar's default range.
            Me.ProgressBar1.Value = e.ProgressPercentage
            _totalBytes = e.TotalBytesToReceive
            _receivedBytes = e.BytesReceived
            _speed = _receivedBytes
        Catch ex As Exception
        End Try

    End Sub
    Private Sub webclient_DownloadFileCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        Try
            ' Rethrowing sends download failures through the same log-and-close path as extraction
            ' errors.
            If e.Error IsNot Nothing Then Throw e.Error
            CopyMapsToProject()
            Me.Close()
        Catch ex As Exception
            ' Error code 3256 marks completion failures, while failures at start are logged as
            ' 3255.
            AddErrorLog(erLocal, CurrentView.View.ViewName, "Error Updating Map Files " & ex.Message, False, "", "Error Updating Map Files", 3256, Connections.ReturnConnection(Connections.SelectedConnection))
            DevExpress.XtraEditors.XtraMessageBox.Show("Error Updating Map Files, Please Contact VDM Admin. " & ex.Message, "Error Updating Map Files")
            Me.Close()
        End Try

    End Sub
End Class
End Namespace
