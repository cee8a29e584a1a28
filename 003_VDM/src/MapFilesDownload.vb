' Downloads a map archive when the form loads, shows progress and speed, then unpacks it into the
' maps location and closes. WebClient progress events write byte counters into fields, which a
' timer reads to format the status label. On completion the archive is extracted through the
' Windows Shell, and errors are logged and reported before closing. Closing the form unhooks the
' event handlers and disposes the client.
Option Compare Text
Imports System.Net
Imports System.Windows.Forms
Imports Shell32
Imports DevExpress.XtraEditors

Public Class MapFilesDownload

    Dim UserAgent As String = "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.2; .NET CLR 1.0.3705;)"
    Dim remoteUri As String = "https://license.vendor.example/Downloads/"
    Dim fileName As String = "Maps.zip"
    Dim myStringWebResource As String = Nothing
    'Create a new WebClient instance.
    Dim myWebClient As New WebClient()

    ' Used to time the download progress
    Dim mStopWatch As New Stopwatch()
    ''' <summary>
    ''' These counters are written by DownloadProgressChanged and read by Timer1_Tick.
    ''' PreviousDownloadReported holds the total seen at the last tick so a stalled download can be
    ''' detected.
    ''' </summary>
    Dim FileSize As Long = 0
    Dim Downloaded As Long = 0
    Dim CurrentDownloadTotal As Long = 0
    Dim PreviousDownloadReported As Long = 0

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Try
            ' If no bytes arrived since the last tick, the speed is shown as 0.00.
            If PreviousDownloadReported = CurrentDownloadTotal Then
                Label1.Text = Format(0, "0.00") & " kb/sec " & Format(Downloaded / 1000000, "0.00") & " MB of " & Format(FileSize / 1000000, "0.00") & " MB"
            Else
                ' This is an average over the whole elapsed time, not the last tick. For example,
                ' 5,000,000 bytes after 10 s gives 500,000 B/s, shown as "500.00 kb/sec" and "5.00
                ' MB".
                Dim dlSpeed As Double = (CurrentDownloadTotal / mStopWatch.Elapsed.TotalSeconds)

                Label1.Text = Format(dlSpeed / 1000, "0.00") & " kb/sec " & Format(Downloaded / 1000000, "0.00") & " MB of " & Format(FileSize / 1000000, "0.00") & " MB"
            End If
            PreviousDownloadReported = CurrentDownloadTotal
        Catch ex As Exception

        End Try
    End Sub
    Private Sub Acces64BitInstall_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Two specific product names share one icon and wait image, and every other name gets the
        ' default icon.
        Select Case System.Windows.Forms.Application.ProductName
            Case "Ontario Reports™"
                Me.Icon = AppResources.zaldatro_blue_white_Y37_icon
                Me.PictureBox1.Image = AppResources.Zaldatro_Wait_Form
            Case "Analytics"
                Me.Icon = AppResources.zaldatro_blue_white_Y37_icon
                Me.PictureBox1.Image = AppResources.Zaldatro_Wait_Form
            Case Else
                Me.Icon = AppResources.VDMv7
        End Select
        Try
            AddHandler myWebClient.DownloadProgressChanged, AddressOf DownloadProgressChanged
            AddHandler myWebClient.DownloadFileCompleted, AddressOf DownloadCompleted
            myStringWebResource = remoteUri & fileName

            ' Setting no proxy skips the default system proxy, so the request goes out directly.
            myWebClient.Proxy = Nothing
            mStopWatch.Start()

            ' The download runs asynchronously into AppData under the same file name, and the
            ' timer starts afterwards to refresh the label.
            myWebClient.DownloadFileAsync(New Uri(myStringWebResource), VDMSettings.AppData & "\" & fileName)
            Timer1.Enabled = True
            Timer1.Start()
        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error : " & ex.Message, False, "", "Error", 3255, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            XtraMessageBox.Show("Error starting download: " & ex.Message, "Error")
            Me.Close()
        End Try
    End Sub

    Private Sub UnzipUpdate()
        Dim shellobj As Object = Activator.CreateInstance(Type.GetTypeFromProgID("Shell.Application"))
        ' The target is MapsDirectory with every "\Maps\" removed, so "C:\X\Maps\" becomes "C:\X"
        ' and the archive's top-level folder lands beside it.
        Dim intoFolder = DirectCast(shellobj.NameSpace(VDMSettings.MapsDirectory.Replace("\Maps\", "")), Shell32.Folder)
        Dim FileToCopy = DirectCast(shellobj.NameSpace(VDMSettings.AppData & "\Maps.Zip"), Shell32.Folder)
        ' Option 16 answers "Yes to All", so existing files are overwritten without prompting.
        intoFolder.CopyHere(FileToCopy.Items, 16)
    End Sub

    Private Sub MapFilesDownload_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        RemoveHandler myWebClient.DownloadProgressChanged, AddressOf DownloadProgressChanged
        RemoveHandler myWebClient.DownloadFileCompleted, AddressOf DownloadCompleted
        myWebClient.Dispose()
    End Sub

    Private Sub DownloadProgressChanged(Sender As Object, e As DownloadProgressChangedEventArgs)
        Try
            ProgressBar1.Value = e.ProgressPercentage
            FileSize = e.TotalBytesToReceive
            Downloaded = e.BytesReceived
            CurrentDownloadTotal = Downloaded
        Catch ex As Exception

        End Try
    End Sub
    Private Sub DownloadCompleted(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        ' A failed or cancelled download closes the form without trying to extract anything.
        If e.Error IsNot Nothing OrElse e.Cancelled Then
            XtraMessageBox.Show("Error downloading package: " & If(e.Error IsNot Nothing, e.Error.Message, "Download cancelled."), "Error")
            Me.Close()
            Exit Sub
        End If
        Try
            ' Extraction happens only after a successful download, and the form closes whether it
            ' succeeds or fails.
            UnzipUpdate()
            Me.Close()
        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error opening file. " & ex.Message, False, "", "Error", 3256, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            XtraMessageBox.Show("Error installing package: " & ex.Message, "Error")
            Me.Close()
            Exit Sub
        End Try
    End Sub
End Class
