' Lets the form hand its shared chat control back to the general assistant, record microphone
' speech and have it transcribed, start a fresh chat in whichever context currently owns the
' control, and run the view-parameter agent. The methods share the chat control, the standalone
' context type, its owner fields and the active context key. The restore method clears these so
' later new-chat requests fall through to general chat. The new-chat method reads them to choose
' which owner reattaches the control.
Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports DevExpress.AIIntegration
Imports DevExpress.AIIntegration.WinForms.Chat
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraSplashScreen
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraEditors
Imports NAudio.Wave

Partial Public Class BridgeIt_Form
    Inherits RibbonForm
    Implements IBridgitWorkContextHost
    Implements IBridgitViewParameterWorkflowHost

    Friend Async Function RestoreBridgitMainContextAsync() As Task
        If aiChat Is Nothing OrElse IsDisposed OrElse Disposing Then Return

        ' Runs while the owner fields are still set, before the detach and the resets below drop
        ' the outgoing context.
        CaptureActiveStandaloneContextMessages()
        Await DetachStandaloneContextOwnerAsync("bridgit_history_selected", False)

        ' With every owner cleared and the type set to Bridgit, StartNewChatAsync skips all owner
        ' branches and resets the general chat log.
        _standaloneContextType = BridgitChatType.Bridgit
        _reportBuilderContextOwner = Nothing
        _finishedReportContextOwner = Nothing
        _visualizeContextOwner = Nothing
        _finishedReportDesignerContextOwner = Nothing
        _visualizeDesignerContextOwner = Nothing
        _activeStandaloneContextKey = ""

        Text = "Bridgit AI"
        ApplyBridgitStreamingSetting()
        BridgitChatFileUploadSettings.ApplyToBridgitFormChat(aiChat)
        EnsureBridgitChatSettings(BridgitChatId)

        ' A failure here is swallowed so the host mode panel below is still updated.
        Try
            Await ApplyGeneralChatComposerOptionsAsync(False)
        Catch
        End Try

        UpdateHostModePanel()
    End Function

    Private Async Function DoSpeechToText() As Task(Of String)
        Dim tempFilePath As String = Path.GetTempFileName()
        Using waveIn As New WaveInEvent()
            Using waveWriter As New WaveFileWriter(tempFilePath, waveIn.WaveFormat)
                ' Starting the clock now means recording stops after about three seconds if nobody
                ' speaks at all.
                Dim lastDataTime As DateTime = DateTime.Now
                Dim silenceTimeout As TimeSpan = TimeSpan.FromSeconds(3)
                Dim recordingComplete As Boolean = True

                ' The handler runs on the recorder's callback and updates lastDataTime, which the
                ' polling loop below reads.
                AddHandler waveIn.DataAvailable, Sub(o, args)
                                                     waveWriter.Write(args.Buffer, 0, args.BytesRecorded)
                                                     ' A buffer holding a 16-bit sample louder than 1/64 of full scale counts as
                                                     ' speech; the silence timeout runs from the last such buffer.
                                                     For i As Integer = 0 To args.BytesRecorded - 2 Step 2
                                                         If Math.Abs(CInt(BitConverter.ToInt16(args.Buffer, i))) > 512 Then lastDataTime = DateTime.Now : Exit For
                                                     Next
                                                 End Sub

                waveIn.StartRecording()
                ' Polls every 100 ms and keeps looping while the flag stays True. For example, if
                ' the last loud buffer came at 10.0 s, the check at about 13.1 s exceeds the
                ' timeout and ends the loop.
                Do While recordingComplete
                    Await Task.Delay(100)
                    If DateTime.Now - lastDataTime > silenceTimeout Then recordingComplete = False
                Loop
            End Using
        End Using

        Dim progressHandle As IOverlaySplashScreenHandle = Nothing
        Try
            progressHandle = ShowProgressPanel()

            ' The file is read only after both Using blocks end, so the writer has been disposed
            ' and the WAV header finalized.
            Dim audioData() As Byte = File.ReadAllBytes(tempFilePath)

            Dim multipart As New MultipartFormDataContent()
            Dim audioContent As New ByteArrayContent(audioData)
            audioContent.Headers.ContentType = New MediaTypeHeaderValue("audio/x-wav")
            multipart.Add(audioContent, "file", "audio.wav")
            ' The multipart fields follow the OpenAI transcription API: the audio under "file" and
            ' the model name under "model".
            multipart.Add(New StringContent("whisper-1"), "model")

            Using httpClient As New HttpClient
            httpClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", GlobalVars.VDMSettings.Bridgit_APIKey)
            Try
                ' The path is appended directly to the configured base URL, so that URL needs a
                ' trailing slash.
                Dim response As HttpResponseMessage = Await httpClient.PostAsync(GlobalVars.VDMSettings.Bridgit_ApiBaseUrl & "v1/audio/transcriptions", multipart)
                Dim responseString As String = Await response.Content.ReadAsStringAsync()
                Dim responseObj As JObject = JObject.Parse(responseString)
                ' If the reply has no "text" property or is not JSON, this throws, and the catch
                ' below returns an empty string.
                Dim transcribedText As String = responseObj("text").ToString.Trim

                File.Delete(tempFilePath)

                Return transcribedText

            Catch ex As Exception
                ' The temp file is removed on the failure path as well as on success.
                File.Delete(tempFilePath)
                Return ""
            End Try
            End Using
        Finally
            ' The handle may still be Nothing if ShowProgressPanel itself threw.
            CloseProgressPanel(progressHandle)
        End Try
    End Function

    Friend Async Sub StartNewChatAsync(chat As AIChatControl)
        CancelPendingWorkContext()
        If aiChat Is Nothing OrElse Not Object.ReferenceEquals(chat, aiChat) Then Return

        Dim currentContextKey As String = _activeStandaloneContextKey
        Dim currentTag As String = TryCast(chat.Tag, String)

        ' After the pause, the request is abandoned if the chat, context key or tag changed
        ' meanwhile. This avoids resetting a conversation for a context that has since switched.
        Await Task.Delay(100)

        If aiChat Is Nothing OrElse Not Object.ReferenceEquals(chat, aiChat) OrElse
           IsDisposed OrElse Disposing OrElse
           Not String.Equals(currentContextKey, _activeStandaloneContextKey, StringComparison.Ordinal) OrElse
           Not String.Equals(currentTag, TryCast(chat.Tag, String), StringComparison.Ordinal) Then
            Return
        End If

        ' Designer contexts are handled before the shared clear below and use their own new-chat
        ' path.
        If _standaloneContextType = BridgitChatType.FRDesigner OrElse
           _standaloneContextType = BridgitChatType.VizDesigner Then
            Await StartDesignerNewChatAsync(chat, True)
            Return
        End If

        ClearActiveStandaloneContextMessages()

        ' Each viewer or builder owner reattaches the control itself. If the type is set but its
        ' owner is Nothing, control falls through to the general reset.
        If _standaloneContextType = BridgitChatType.ReportBuilder AndAlso _reportBuilderContextOwner IsNot Nothing Then
            _reportBuilderContextOwner.AttachStandaloneReportBuilderChat(aiChat, True, "new_chat_requested")
            Return
        End If

        If _standaloneContextType = BridgitChatType.FRViewer AndAlso _finishedReportContextOwner IsNot Nothing Then
            _finishedReportContextOwner.AttachStandaloneFinishedReportViewerChat(aiChat, True)
            Return
        End If

        If _standaloneContextType = BridgitChatType.VizViewer AndAlso _visualizeContextOwner IsNot Nothing Then
            _visualizeContextOwner.AttachStandaloneVisualizeViewerChat(aiChat, True)
            Return
        End If

        ResetBridgitChatLogForNewChat(Nothing)
        SendInitialSystemMessages(BridgitChatId)

        Await ApplyGeneralChatComposerOptionsAsync(False)
    End Sub

    Friend Async Function RunViewParameterWorkflowAsync(
            snapshot As BridgitWorkContextSnapshot,
            contextId As String,
            userRequest As String,
            model As String,
            apiKey As String,
            priorUserRequests As IReadOnlyList(Of String),
            cancellationToken As CancellationToken) As Task(Of String) Implements IBridgitViewParameterWorkflowHost.RunViewParameterWorkflowAsync

        ' Session creation runs through the UI helper. A Nothing session means no tools fit the
        ' view, so no agent run is started.
        Dim session As BridgitViewParameterToolSession = Await WorkContextOnUiAsync(Function() CreateViewParameterToolSession(snapshot, contextId, cancellationToken),
                                                                                    cancellationToken)
        If session Is Nothing Then
            Return "View parameter tools are unavailable for the selected view. No changes were started."
        End If

        Dim finalResult As String = Nothing
        Dim runCanceled As OperationCanceledException = Nothing
        Try
            Await AiChatWebViewEnhancements.SetBridgitActivityChipAsync(aiChat, "View parameters", snapshot.RequestId, cancellationToken)

            Dim agent As New BridgitViewParameterAgent(New OpenAiReportBuilderAgentClient(apiKey))
            ' ConfigureAwait(False) lets the code after this await continue off the UI thread.
            finalResult = Await agent.RunAsync(
                snapshot.SourceChatId,
                model,
                userRequest,
                session,
                cancellationToken,
                priorUserRequests).ConfigureAwait(False)
        Catch ex As OperationCanceledException
            ' Cancellation is held here instead of thrown so the activity chip is cleared first;
            ' it is rethrown just after.
            runCanceled = ex
        Catch ex As Exception
            BridgitChatLogger.LogEvent(snapshot.SourceChatId, "view_parameters.failed", New With {.ExceptionType = ex.GetType().Name}, "", "")
            ' If any mutation was recorded, its summary is reported in preference to the generic
            ' failure text.
            finalResult = If(session.LastMutationSummary, "Parameter work could not finish. No completed parameter change is confirmed; please retry from the current view.")
        End Try

        Await AiChatWebViewEnhancements.SetBridgitActivityChipAsync(aiChat, "", snapshot.RequestId, cancellationToken)

        If runCanceled IsNot Nothing Then Throw runCanceled

        ' Follow-up is flagged when no mutation summary exists or the session asked for user
        ' action.
        Dim needsFollowUp As Boolean = session.LastMutationSummary Is Nothing OrElse session.NeedsUserAction
        Dim voiceDelivered As Boolean
        Try
            voiceDelivered = Await NotifyViewParameterVoiceResultAsync(
                snapshot,
                userRequest,
                finalResult,
                needsFollowUp,
                cancellationToken)
        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            ' A voice failure is logged by exception type only; voiceDelivered stays False and the
            ' text result is unaffected.
            BridgitChatLogger.LogEvent(snapshot.SourceChatId, "view_parameters.voice_result_unavailable", New With {.ExceptionType = ex.GetType().Name}, "", "")
        End Try

        BridgitChatLogger.LogEvent(
            snapshot.SourceChatId,
            "view_parameters.voice_result",
            New With {voiceDelivered, needsFollowUp, snapshot.RequestId},
            "",
            "")
        ' The text result is returned whether or not the voice result was delivered.
        Return finalResult
    End Function

End Class
