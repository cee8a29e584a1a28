Option Compare Text

Imports System.Xml
Imports DevExpress.Data.Helpers
Imports DevExpress.XtraBars
Imports DevExpress.XtraReports
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraSplashScreen
Imports NAudio.Wave
Imports Newtonsoft.Json.Linq
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Xml.Serialization
Imports System.Data.SqlClient

Namespace PELLANIA
Partial Public Class BridgeIt_Form
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private recordingActive As Boolean

    Private Async Function TranscribeSpeechAsync() As Task(Of String)
        ' Create temp file
        Dim audioFilePath As String = System.IO.Path.GetTempFileName()

        ' Initialize WaveInEvent for microphone input
        Using waveIn As New WaveInEvent()

            ' Initialize WaveFileWriter to save the recording to the temp file
            Using writer As New WaveFileWriter(audioFilePath, waveIn.WaveFormat)

                Dim startTime = DateTime.Now
                Dim timeoutCount As Integer = 300
                Dim timeout = TimeSpan.FromSeconds(3)

                Dim recordingInProgress As Boolean = True

                ' Handler to process the incoming audio data and write it to the file
                AddHandler waveIn.DataAvailable,
                Sub(s, wie)
                    ' Runs on the recording callback, not the UI thread. Clearing cancelbool here
                    ' tells BtnStopListening_ItemClick that an active recording consumed the stop
                    ' request.
                    If Not recordingInProgress Then Return
                    Dim stopNow As Boolean = False
                    If cancelbool = True Then
                        'Stop now
                        stopNow = True
                        cancelbool = False
                    End If

                    ' The chunk that arrives with the stop request is still written, so the file
                    ' keeps audio up to the stop.
                    writer.Write(wie.Buffer, 0, wie.BytesRecorded)
                    If stopNow Then recordingInProgress = False
                End Sub

                ' The polling loop keeps this method alive until a stop arrives. Leaving both
                ' Using blocks then closes the writer, so the file is complete before it is read
                ' back.
                recordingActive = True
                waveIn.StartRecording()

                ' Wait until recording is stopped without freezing the UI
                While recordingInProgress
                    ' Wait manually without UI lock (allow UI updates)
                    Await Task.Delay(100)
                End While
                recordingActive = False
            End Using
        End Using

        'AUDIO
        Dim handle As IOverlaySplashScreenHandle = Nothing
        Try
            handle = ShowProgressPanel()

            ' Read the file into a byte array to avoid file lock issues
            Dim fileBytes As Byte() = System.IO.File.ReadAllBytes(audioFilePath)
            Dim form As MultipartFormDataContent = New MultipartFormDataContent()
            Dim audiocontent As ByteArrayContent = New ByteArrayContent(fileBytes)
            audiocontent.Headers.ContentType = New MediaTypeHeaderValue("audio/wav")
            form.Add(audiocontent, "file", "test.wav")

            form.Add(New StringContent("whisper-large-v2"), "model")

            ' Create an HttpClient instance
            Using client As New HttpClient()

            ' Set the API key in the request headers
            client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", PELLANIA.StaticVariables.Bridgit_APIKey)

            ' Any failure here, including a response without a "text" field, returns an empty
            ' string. The temp file is deleted on both paths.
            Try
                ' Send the request and get the response
                Dim response As HttpResponseMessage = Await client.PostAsync("https://transcription.example/api/BridgeIt/TranscribeSpeechFromFile", form)

                ' Read the response content as a string
                Dim responseBody As String = Await response.Content.ReadAsStringAsync()
                Dim jsonResponse As JObject = JObject.Parse(responseBody)

                Dim VarTranscription As String = jsonResponse("text").ToString().Trim()
                System.IO.File.Delete(audioFilePath)
                Return VarTranscription
            Catch ex As Exception
                System.IO.File.Delete(audioFilePath)
                Return ""

            End Try
            End Using
        Finally
            ' Runs whether the upload succeeded or failed, so the panel never stays open.
            CloseProgressPanel(handle)
        End Try
    End Function

    Private Async Sub BtnListen_Click(sender As Object, e As EventArgs)

        ' A click while already listening does nothing.
        If ListeningTo = True Then
        Else
            BtnListen.Visible = False
            BtnListen.SendToBack()
            BtnStopListening.Visible = True
            BtnStopListening.ImageOptions.SvgImage = SvgImageCollection1(1)
            ListeningTo = True
            Dim response = Await TranscribeSpeechAsync()
            If TxtUserInput.Text <> "" Then
                TxtUserInput.Text = TxtUserInput.Text & vbCrLf & response
            Else
                TxtUserInput.Text = response

            End If
        End If

    End Sub

    Private Async Sub BtnStopListening_ItemClick(sender As Object, e As DevExpress.Utils.ContextItemClickEventArgs)
        cancelbool = True
        Await System.Threading.Tasks.Task.Delay(100)
        ' If no recording is active and cancelbool is still set after the delay, the click is
        ' treated as a request to delete the saved session.
        If cancelbool = True AndAlso Not recordingActive Then
            cancelbool = False
            ' The new-session entry has no saved file and is never deleted.
            If Not CmbDisposition.EditValue = "Never Save (New Session)" Then
                Dim yesOrNoMessageBox As New PELLANIAYesNoMessageBox
                yesOrNoMessageBox.LabelControl1.Text = "Do you want to delete this disposition and any other progress you have made?"
                yesOrNoMessageBox.YesNoType = "Delete"
                yesOrNoMessageBox.ShowDialog()
                If yesOrNoMessageBox.Response = "Yes" Then
                    System.IO.File.Delete(SettingsManagerBridgit.API.BridgitChatHistoryDirectory & APIKey & CmbDisposition.EditValue & ".txt")
                    ' Removes the selected entry, which is the one whose file was just deleted,
                    ' then falls back to a new session.
                    CmbDisposition.Properties.Items.RemoveAt(CmbDisposition.SelectedIndex)
                    CmbDisposition.EditValue = "Never Save (New Session)"

                End If

            End If
        End If
    End Sub

End Class
End Namespace
