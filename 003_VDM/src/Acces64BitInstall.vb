' Downloads an installer package into the application data folder as soon as the form loads, shows
' progress during the transfer, then launches the installer and closes. The load handler wires the
' web client's progress and completion events, starts a stopwatch and a timer, and begins an
' asynchronous download. The progress handler stores byte counts in fields that the timer reads on
' each tick to redraw the speed label. The completion handler either starts the installer or logs
' and reports the error.
Option Compare Text
Imports System.ComponentModel
Imports System.Net
Public Class Acces64BitInstall
    Dim UserAgent As String = "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.2; .NET CLR 1.0.3705;)"
    Dim remoteUri As String = "https://license.vendor.example/Downloads/"
    Public fileName As String = "AccessDatabaseEngine_x64.exe"
    Dim myStringWebResource As String = Nothing
    Dim myWebClient As New WebClient()
    Private mStopWatch As Stopwatch = New Stopwatch
    Dim FileSize As Long = 0
    Dim Downloaded As Long = 0
    Dim CurrentDownloadTotal As Long = 0
    Dim PreviousDownloadReported As Long = 0
    ''' <summary>
    ''' Builds the label from the byte counts the progress handler last stored. The speed is an
    ''' average since the stopwatch started, not a per-tick rate: 5,000,000 bytes after 10 seconds
    ''' gives 500,000 bytes per second, shown as "500.00 kb/sec". Sizes use decimal units, so
    ''' 1,000,000 bytes shows as 1.00 MB.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Try
            ' If no new bytes arrived since the previous tick, the speed shows zero rather than
            ' the older average.
            If PreviousDownloadReported = CurrentDownloadTotal Then
                Label1.Text = Format(0, "0.00") & " kb/sec" & " " & Format(Downloaded / 1000000, "0.00") & " MB" & " of " & Format(FileSize / 1000000, "0.00") & " MB"
            Else
                Dim bytesPerSec As Double = CDbl(CurrentDownloadTotal) / mStopWatch.Elapsed.TotalSeconds
                Label1.Text = Format(bytesPerSec / 1000, "0.00") & " kb/sec" & " " & Format(Downloaded / 1000000, "0.00") & " MB" & " of " & Format(FileSize / 1000000, "0.00") & " MB"
            End If
            ' Keeps this total so the next tick can tell whether the download has moved.
            PreviousDownloadReported = CurrentDownloadTotal
        Catch ex As Exception
        End Try
    End Sub
    Private Sub Acces64BitInstall_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Because of Option Compare Text, these product-name matches ignore case.
        Select Case Application.ProductName
            Case "Ontario Reports™"
                Me.Icon = AppResources.zaldatro_blue_white_Y37_icon
            Case "Analytics"
                Me.Icon = AppResources.zaldatro_blue_white_Y37_icon
            Case Else
                Me.Icon = AppResources.VDMv7
        End Select
        Try
            AddHandler myWebClient.DownloadProgressChanged, New DownloadProgressChangedEventHandler(AddressOf DownloadProgressChanged)
            AddHandler myWebClient.DownloadFileCompleted, New AsyncCompletedEventHandler(AddressOf DownloadCompleted)
            myStringWebResource = remoteUri & fileName
            myWebClient.Proxy = Nothing
            ' The stopwatch starts just before the transfer, so the elapsed time used on each tick
            ' covers the whole download.
            mStopWatch.Start()
            ' Returns at once, and the result arrives later through DownloadCompleted.
            myWebClient.DownloadFileAsync(New Uri(myStringWebResource), GlobalVars.VDMSettings.AppData & "\" & fileName)
            Timer1.Enabled = True
            Timer1.Start()
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error : " & ex.Message, False, "", "Error", 3191, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            DevExpress.XtraEditors.XtraMessageBox.Show("Error starting download: " & ex.Message, "Error")
            Me.Close()
        End Try
    End Sub
    Private Sub Acces64BitInstall_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Unhooks both handlers that were added on load, then disposes the client.
        RemoveHandler myWebClient.DownloadProgressChanged, AddressOf DownloadProgressChanged
        RemoveHandler myWebClient.DownloadFileCompleted, AddressOf DownloadCompleted
        myWebClient.Dispose()
    End Sub
    ''' <summary>
    ''' Only copies the latest counts into fields. The timer, not this handler, updates the speed
    ''' label.
    ''' </summary>
    Private Sub DownloadProgressChanged(ByVal Sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs)
        Try
            ProgressBar1.Value = e.ProgressPercentage
            ' TotalBytesToReceive is -1 when the server reports no length, which makes the label's
            ' total negative.
            FileSize = e.TotalBytesToReceive
            Downloaded = e.BytesReceived
            CurrentDownloadTotal = Downloaded
        Catch ex As Exception
        End Try
    End Sub
    Private Sub DownloadCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        Try
            ' Rethrowing a transfer error sends it down the same log-and-message path as a failure
            ' to start the installer, so the form closes in every outcome.
            If e.Error IsNot Nothing Then Throw e.Error
            ' Runs the downloaded file from the same folder and passes /Passive as its
            ' command-line argument.
            System.Diagnostics.Process.Start(GlobalVars.VDMSettings.AppData & "\" & "AccessDatabaseEngine_x64.exe", "/Passive")
            Me.Close()
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error opening file. " & ex.Message, False, "", "Error", 3192, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            DevExpress.XtraEditors.XtraMessageBox.Show("Error installing package: " & ex.Message, "Error")
            Me.Close()
        End Try
    End Sub
End Class
