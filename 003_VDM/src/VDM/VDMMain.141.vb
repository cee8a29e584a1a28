' Records microphone audio into a temporary WAV file, uploads it to a speech-to-text web API, and
' returns the transcribed text. Capture runs until the VoiceRecordingActive flag turns false. The
' method then awaits the RecordingStopped event, which lets the writer finalize the file before it
' is read. A progress overlay covers the upload and is closed on every path. Any failure during
' the request or while parsing the response yields an empty string.
Option Compare Text

Imports System.Runtime.CompilerServices
Imports DevExpress.Data.Extensions
Imports DevExpress.LookAndFeel
Imports DevExpress.Utils.Extensions
Imports DevExpress.XtraCharts.Designer.Native
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Drawing
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DevExpress.XtraSplashScreen
Imports Oracle.ManagedDataAccess.Client
Imports Newtonsoft.Json.Linq
Imports NAudio.Wave

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "Voice To Text"

    ''' <summary>
    ''' Callers get the trimmed "text" value of the JSON reply, or "" when posting or parsing
    ''' throws.
    ''' </summary>
    Private Async Function SendToBridgit() As Task(Of String)
        ' GetTempFileName creates an empty file, which WaveFileWriter then overwrites with the
        ' recorded audio in the device's wave format.
        Dim filePath As String = IO.Path.GetTempFileName()

        ' Record microphone input into the temp file until recording is stopped
        Using waveIn As New WaveInEvent()
            Using writer As New WaveFileWriter(filePath, waveIn.WaveFormat)
                Dim startTime As DateTime = DateTime.Now
                Dim maxDurationSeconds As Integer = 300
                Dim silenceTimeout As TimeSpan = TimeSpan.FromSeconds(3)
                Dim recording As Boolean = True

                AddHandler waveIn.DataAvailable, Sub(sender As Object, e As WaveInEventArgs)
                                                     writer.Write(e.Buffer, 0, e.BytesRecorded)
                                                     ' Stopping is only checked after a buffer has been
                                                     ' written, so the last captured chunk is kept and
                                                     ' capture is asked to stop on the next data callback
                                                     ' after VoiceRecordingActive turns false.
                                                     If Not VoiceRecordingActive Then
                                                         waveIn.StopRecording()
                                                     End If
                                                 End Sub

                ' Clearing the local flag here is the only way the polling loop below ends.
                AddHandler waveIn.RecordingStopped, Sub(sender As Object, e As StoppedEventArgs)
                                                        recording = False
                                                    End Sub

                waveIn.StartRecording()

                ' Awaiting short delays keeps the calling thread free while recording. The Using
                ' blocks exit only after capture has fully stopped, so the last buffer is written
                ' before the writer is disposed.
                While recording
                    Await Task.Delay(100)
                End While
            End Using
        End Using

        ' Declared outside the Try so that the Finally block can pass it to CloseOverlay.
        Dim splash As IOverlaySplashScreenHandle = Nothing
        Try
            splash = ShowOverlay()
            ' The writer has already been disposed at this point, so the WAV header carries the
            ' final data length.
            Dim audioBytes As Byte() = IO.File.ReadAllBytes(filePath)

            Dim multipart As New Net.Http.MultipartFormDataContent()

            ' Add audio file content
            Dim fileContent As New Net.Http.ByteArrayContent(audioBytes)
            fileContent.Headers.ContentType = New Net.Http.Headers.MediaTypeHeaderValue("audio/wav")
            multipart.Add(fileContent, "file", "modeltest.wav")

            ' Add other parameters
            multipart.Add(New Net.Http.StringContent("String"), "brWords")

            ' Send to API
            Dim client As New Net.Http.HttpClient()
            ' The API key from application settings is sent as a bearer token.
            client.DefaultRequestHeaders.Authorization = New Net.Http.Headers.AuthenticationHeaderValue("Bearer", My.Settings.Bridgit_APIKey)

            Try
                Dim response = Await client.PostAsync("https://realtime-api.betst.io/api/v1/translate/file", multipart)
                Dim Response_Content = Await response.Content.ReadAsStringAsync()
                Dim results As JObject = JObject.Parse(Response_Content)

                ' If the reply lacks a "text" key, Item returns Nothing and ToString throws, which
                ' leads to the Catch below.
                Dim dataArray As String = results.Item("text").ToString.Trim
                ' Clean up temp file
                IO.File.Delete(filePath)
                Return dataArray
            Catch ex As Exception
                ' The temp file is deleted on both the success and the failure path.
                IO.File.Delete(filePath)
                Return ""
            Finally
                ' Disposing the multipart content also disposes the file and string parts added to
                ' it.
                client.Dispose()
                multipart.Dispose()
            End Try
        Finally
            CloseOverlay(splash)
        End Try
    End Function

#End Region

End Class
End Namespace
