' Copies an installer from the local setup folder into the application data folder through a
' WebClient, shows progress, and runs the file once the copy completes. Loading the form hooks the
' client's progress and completion events, then starts the asynchronous transfer and the timer.
' The progress handler writes byte counts into shared fields, and the timer tick turns them into a
' speed and size label. On completion the form closes on cancellation or error, or else starts the
' copied file with a setup argument and then closes. Closing the form unhooks both handlers and
' disposes the client.
Option Compare Text
Imports System.IO
Imports System.Net
Namespace VDM
Public Class Acces64BitInstall
    Dim LocalPath As String = "C:\VDMS\setup\Microsoft2007ProRuntime64BitEn-usX12-52269.exe"
    Dim LocalFolder As String = "C:\VDMS\setup\"
    Public fileName As String = "Microsoft2007ProRuntime64BitEn-usX12-52269.exe"
    Dim downloadUrl As String = Nothing
    Private client As WebClient = New WebClient()
    Dim sw As New Stopwatch()
    ''' <summary>
    ''' Written by the progress handler and read on each timer tick; byteRecePrev holds the count
    ''' seen at the previous tick.
    ''' </summary>
    Dim dlfileSize As Long = 0
    Dim byteRece As Long = 0
    Dim byteDiff As Long = 0
    Dim byteRecePrev As Long = 0

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Try

            ' When no bytes arrived since the last tick, the speed is shown as zero instead of
            ' being computed.
            If byteRecePrev = byteRece Then
                Label1.Text = Format(0, "#,###") & "KB/sec " & Format(byteRece / 1000000, "#,###") & " MB of " & Format(dlfileSize / 1000000, "#,###") & "MB"
            Else

                ' This is the bytes gained since the last tick over the time since the stopwatch
                ' restarted. For example, 500,000 bytes in 0.5 s gives 1,000,000 B/s, shown as
                ' 1,000 KB/sec.
                Dim myspeed As Double = (byteRece - byteRecePrev) / sw.Elapsed.TotalSeconds

                Label1.Text = Format(myspeed / 1000, "#,###") & "KB/sec " & Format(byteRece / 1000000, "#,###") & " MB of " & Format(dlfileSize / 1000000, "#,###") & "MB"

            End If

            ' Resetting the baseline and the stopwatch together makes each tick measure only its
            ' own interval.
            byteRecePrev = byteRece
            sw.Restart()


        Catch ex As Exception

        End Try


    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Select Case Application.ProductName
            Case "VDMS-V7"
                Me.Icon = My.Resources.zaldatro_blue_white_Y37_icon
            Case "VDMS-V7DEMO"
                Me.Icon = My.Resources.zaldatro_blue_white_Y37_icon
            Case Else
                Me.Icon = My.Resources.VDMv7
        End Select

        Try

            AddHandler client.DownloadProgressChanged, AddressOf client_DownloadProgressChanged
            AddHandler client.DownloadFileCompleted, AddressOf client_DownloadFileCompleted

            ' The source is a local folder path, so the Uri built from it uses the file scheme.
            downloadUrl = LocalFolder & fileName

            client.Proxy = Nothing

            sw.Start()
            'Starts the download 
            client.DownloadFileAsync(New Uri(downloadUrl), SystemPaths.AppData & "\" & fileName)
            Timer1.Enabled = True
            Timer1.Start()
        Catch ex As Exception
            ' Setup failures are logged with code 3191, the same code used for failed transfers.
            WriteToErrorLogFromAll(LoggedInUser, MainForm.View.ViewName, "Error in downloading file: " & ex.Message, False, "", "Message", 3191, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
            Dim result As DialogResult = DevExpress.XtraEditors.XtraMessageBox.Show("Error: " & ex.Message, "Message")
            Me.Close()
        End Try
    End Sub

    Private Sub Acces64BitInstall_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        RemoveHandler client.DownloadProgressChanged, AddressOf client_DownloadProgressChanged
        RemoveHandler client.DownloadFileCompleted, AddressOf client_DownloadFileCompleted
        client.Dispose()
    End Sub

    Private Sub client_DownloadProgressChanged(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs)

        Try

            'Sets the value of the progressbar 
            ProgressBar1.Value = e.ProgressPercentage

            'Calculates the download speed 
            dlfileSize = e.TotalBytesToReceive
            byteDiff = e.BytesReceived - byteRece
            byteRece = e.BytesReceived
        Catch ex As Exception
        End Try
    End Sub

    Private Sub client_DownloadFileCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        Try
            ' A cancellation without an error closes the form without logging anything.
            If e.Cancelled OrElse e.Error IsNot Nothing Then
                If e.Error IsNot Nothing Then
                    WriteToErrorLogFromAll(LoggedInUser, MainForm.View.ViewName, "Error in downloading file: " & e.Error.Message, False, "", "Message", 3191, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
                    Dim downloadResult As DialogResult = DevExpress.XtraEditors.XtraMessageBox.Show("Error: " & e.Error.Message, "Message")
                End If
                Me.Close()
                Return
            End If

            Dim m_strData As String = ""
            Dim myProcess As System.Diagnostics.Process
            ' The literal file name must match fileName, which Form1_Load used as the download
            ' target.
            myProcess = System.Diagnostics.Process.Start(SystemPaths.AppData & "\Microsoft2007ProRuntime64BitEn-usX12-52269.exe", "/setup")

            Me.Close()

        Catch ex As Exception
            ' Code 3192 separates failures at or after launch from the transfer failures logged as
            ' 3191.
            WriteToErrorLogFromAll(LoggedInUser, MainForm.View.ViewName, "Error in executing exe module: " & ex.Message, False, "", "Message", 3192, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
            Dim result As DialogResult = DevExpress.XtraEditors.XtraMessageBox.Show("Error: " & ex.Message, "Message")
            Me.Close()
        End Try

    End Sub

End Class
End Namespace
