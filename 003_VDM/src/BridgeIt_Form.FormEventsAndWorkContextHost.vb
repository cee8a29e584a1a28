Imports DevExpress.AIIntegration.Blazor.Chat
Imports DevExpress.AIIntegration.Blazor.Chat.WebView
Imports DevExpress.AIIntegration.WinForms.Chat
Imports DevExpress.Utils
Imports DevExpress.XtraBars.Navigation
Imports System.Threading

''' <summary>
''' Orchestrates Bridgit's inactive work contexts for standalone tools and docked hosts.
''' </summary>
Partial Public Class BridgeIt_Form
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IBridgitWorkContextHost, IBridgitViewParameterWorkflowHost

    ''' <summary>Extracts the most recent user-assistant exchanges available in the persisted history.</summary>
    ''' <returns>A bounded transcript used as context for the next operation.</returns>
    Private Function GetLastXMessages() As String
        Try
            Dim lMessageList As New List(Of Message)
            If ChatHistoryTable.Rows.Count > 0 Then
                For Each row In ChatHistoryTable.Rows
                    ' The columns are read by position in the order WriteHistoryTable writes them:
                    ' prompt, ID, response.
                    lMessageList.Add(New Message With {.Prompt = row(0), .ID = row(1), .Response = row(2)})
                Next
            End If
            ' Reversed so the newest exchange comes first and is the first one kept when the count
            ' limit stops the loop.
            lMessageList.Reverse()
            Dim lMessageCount = 0
            Dim lReturnString = ""
            For Each lMessage In lMessageList
                lReturnString += lMessage.Prompt & vbCrLf &
                                 lMessage.Response & vbCrLf
                lMessageCount += 1
                If lMessageCount > CurrentDisp.MaxMessages Then
                    Exit For
                End If
            Next
            Return lReturnString
        Catch ex As Exception
        End Try
        ' Any exception while building the transcript yields an empty string.
        Return ""
    End Function

    ''' <summary>Persists the latest completed exchange to the selected chat's history file.</summary>
    ''' <param name="msg">The prompt, response identifier and response to persist.</param>
    Private Sub WriteHistoryTable(msg As Message)
        Dim lNewRow = ChatHistoryTable.NewRow
        lNewRow.ItemArray = {msg.Prompt, msg.ID, msg.Response}
        ChatHistoryTable.Rows.Add(lNewRow)
        ' The file name comes from the selected history element's text, so an element must be
        ' selected. WriteSchema stores the column definitions with the rows so the table can be
        ' read back with its types.
        ChatHistoryTable.WriteXml(GlobalVars.VDMSettings.BridgitChatHistoryDirectory & AccordionChatHistory.SelectedElement.Text & ".vdmbh", XmlWriteMode.WriteSchema)
    End Sub

    ''' <summary>Clears the shift state when the Shift key is released.</summary>
    ''' <param name="sender">The prompt text editor.</param>
    ''' <param name="e">The key-up data.</param>
    Private Sub TxtUserInput_KeyUp(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.ShiftKey Then
            ShiftDown = False
        End If
    End Sub

    Private Sub AccordionChatHistory_MouseMove(sender As Object, e As MouseEventArgs) Handles AccordionChatHistory.MouseMove
        Try
            Dim hitInfo As AccordionControlHitInfo = AccordionChatHistory.CalcHitInfo(e.Location)
            If hitInfo.HitTest = AccordionControlHitTest.Item Then
                Dim elementInfo As AccordionItemViewInfo = CType(hitInfo.ItemInfo, AccordionItemViewInfo)
                UpdateChatHistoryHoverToolTip(elementInfo.Element)
                If elementInfo.Element Is AccordionChatHistory.SelectedElement Then
                    If DeleteShown Then
                        ' Context buttons were added in reverse order in BridgeIt_Form_Shown, so
                        ' Item(0) is GroupContextButtons(2). It is shown only on the selected
                        ' element and only while DeleteShown is set.
                        CType(elementInfo.Element, AccordionControlElementBase).ContextButtons.Item(0).Visibility = ContextItemVisibility.Auto
                    Else
                        CType(elementInfo.Element, AccordionControlElementBase).ContextButtons.Item(0).Visibility = ContextItemVisibility.Hidden
                    End If
                Else
                    CType(elementInfo.Element, AccordionControlElementBase).ContextButtons.Item(0).Visibility = ContextItemVisibility.Hidden
                End If
            Else
                ClearChatHistoryHoverToolTip()
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>Shows the status of the hovered chat-history element as the accordion's tooltip.</summary>
    ''' <param name="element">The hovered chat-history element.</param>
    Private Sub UpdateChatHistoryHoverToolTip(element As AccordionControlElement)
        If element Is Nothing OrElse AccordionChatHistory Is Nothing Then Return

        Dim chatName = If(element.Text, "").Trim()
        Dim message = BuildChatHistoryStatusText(chatName, ResolveChatHistoryMetadata(chatName))
        If String.IsNullOrWhiteSpace(message) Then
            ClearChatHistoryHoverToolTip()
            Return
        End If

        ' MouseMove fires on every pointer move, so the tooltip is reassigned only when its text
        ' actually changes.
        If Not String.Equals(_lastChatHistoryToolTipText, message, StringComparison.Ordinal) Then
            _lastChatHistoryToolTipText = message
            _chatHistoryToolTip.SetToolTip(AccordionChatHistory, message)
        End If
    End Sub
    ''' <summary>Removes the chat-history hover tooltip.</summary>
    Private Sub ClearChatHistoryHoverToolTip()
        ' When the tooltip is already empty, SetToolTip is not called again.
        If String.IsNullOrWhiteSpace(_lastChatHistoryToolTipText) Then Return

        _lastChatHistoryToolTipText = ""
        _chatHistoryToolTip.SetToolTip(AccordionChatHistory, "")
    End Sub

    Public Function transcribe_speech() As String
        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Begin transcribe.", False, "transcribe_speech", "Info", 11778, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        Dim tempFilePath As String = System.IO.Path.GetTempFileName()
        Using waveIn As New NAudio.Wave.WaveInEvent()

            Using writer As New NAudio.Wave.WaveFileWriter(tempFilePath, waveIn.WaveFormat)
                ' DataAvailable is raised on a background thread. This flag is the only signal
                ' that stops the polling loop below, and it is set once 30 seconds of audio have
                ' been written.
                Dim isRecording As Boolean = True
                AddHandler waveIn.DataAvailable, Sub(recordSender, args)
                                                     If Not isRecording Then Return
                                                     writer.Write(args.Buffer, 0, args.BytesRecorded)
                                                     If writer.TotalTime >= TimeSpan.FromSeconds(30) Then
                                                         isRecording = False
                                                     End If
                                                 End Sub
                waveIn.StartRecording()
                While isRecording
                    ' This blocks the calling thread for about 30 seconds; TranscribeSpeechAsync
                    ' runs this method on a pool thread so the UI is not held.
                    System.Threading.Thread.Sleep(100)
                End While

            End Using
        End Using
        ' Send to Whisper API

        Using client As New System.Net.Http.HttpClient
        client.DefaultRequestHeaders.Authorization = New System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", GlobalVars.VDMSettings.Bridgit_APIKey)
        Dim fileBytes As Byte() = System.IO.File.ReadAllBytes(tempFilePath)
        System.IO.File.Delete(tempFilePath)
        Dim form As New System.Net.Http.MultipartFormDataContent()
        Dim fileContent As New System.Net.Http.ByteArrayContent(fileBytes)
        fileContent.Headers.ContentType = New System.Net.Http.Headers.MediaTypeHeaderValue("audio/x-wav")
        ' The transcription endpoint expects the audio in the "file" form field and the model name
        ' in the "model" field.
        form.Add(fileContent, "file", "audio.wav")
        form.Add(New System.Net.Http.StringContent("whisper-1"), "model")
        Dim response As System.Net.Http.HttpResponseMessage = client.PostAsync(GlobalVars.VDMSettings.Bridgit_ApiBaseUrl & "v1/audio/transcriptions", form).Result
        Dim responseText = response.Content.ReadAsStringAsync().Result
        If Not response.IsSuccessStatusCode Then
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error duing transcribe: " & responseText, False, "transcribe_speech", "Error", 11778, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            ' A failed request is logged and yields an empty string rather than an exception.
            Return ""
        End If
        ' Only the "text" property of the JSON reply is returned, trimmed.
        Dim textOnly = Newtonsoft.Json.Linq.JObject.Parse(responseText)("text").ToString.Trim()
        Return textOnly
        End Using
    End Function
    ''' <summary>
    ''' Asynchronously calls the `transcribe_speech` function and returns the transcribed text.
    ''' </summary>
    ''' <returns>A Task that represents the asynchronous operation. The task result contains the transcribed text.</returns>
    Public Async Function TranscribeSpeechAsync() As Task(Of String)
        Dim transcribedText As String = Await Task.Run(Function() Me.transcribe_speech())

        ' Return the transcribed text
        Return transcribedText
    End Function


    Private Sub BridgeIt_Form_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        aiSaveTimer.Stop()
        Try
            ' A failed save is logged and closing continues with the rest of the teardown.
            SaveActiveChatHistory()
        Catch ex As Exception
            BridgitChatLogger.LogEvent(TryCast(aiChat?.Tag, String), "chat.history_save_failed", ex.GetType().Name)
        End Try
        ' Pending work is cancelled before unregistering, so queued callbacks see a new generation
        ' and a cleared registration.
        CancelPendingWorkContext()
        _workContextHistoryName = Nothing

        UnregisterWorkContextHost()
        ' Dock host state exists only for docked placements.
        If _hostPlacement <> BridgitHostPlacement.Standalone Then ClearDockHostState()
        DetachStandaloneContextOwnerReferences()
        _standaloneContextType = BridgitChatType.Bridgit
        _reportBuilderContextOwner = Nothing
        _finishedReportContextOwner = Nothing
        _visualizeContextOwner = Nothing
        _finishedReportDesignerContextOwner = Nothing
        _visualizeDesignerContextOwner = Nothing
        _activeStandaloneContextKey = ""

        lastResponseId = ""
        conversationHistory.Clear()
    End Sub

    ''' <summary>
    ''' Applies Bridgit chat-type settings to a registry entry without changing user-selected model settings.
    ''' </summary>
    ''' <param name="chatId">Legacy chat identifier used by the current VDM session.</param>
    Private Sub EnsureBridgitChatSettings(chatId As String)
        If String.IsNullOrWhiteSpace(chatId) Then chatId = BridgitChatId

        ' The Tag must be set before RegisterWorkContextHost, which reads the chat id from
        ' aiChat.Tag.
        aiChat.Tag = chatId

        Dim chatSettings As New BridgeitSettings(BridgitChatType.Bridgit)
        ChatSettingsRegistry.Upsert(chatId, chatSettings)
        RegisterWorkContextHost()
    End Sub
    ''' <summary>
    ''' Pushes hidden system prompts into the chat UI on startup.
    ''' </summary>
    Private Sub SendInitialSystemMessages(Optional chatId As String = Nothing)
        GlobalVars.RunInfo.ReturnView()

        If String.IsNullOrWhiteSpace(chatId) Then chatId = BridgitChatId
        EnsureBridgitChatSettings(chatId)

        Dim chatSettings As New BridgeitSettings(BridgitChatType.Bridgit)
        ' The chat-id marker is sent inside a ToolScope for Bridgit settings. The scope ends
        ' before the content prompt, which is sent outside it.
        Using ToolScope.Begin(chatSettings)
            aiChat.SendMessage(GlobalVars.NormalizePromptForChat(String.Format("[[BRIDGIT_CHAT_ID:{0}]]", chatId)),
                               Microsoft.Extensions.AI.ChatRole.System)
        End Using

        aiChat.SendMessage(GlobalVars.VDMSettings.Bridgit_Content & vbCrLf &
                           "ALWAYS use markdown." & vbCrLf &
                           "When presenting tabular data, output a GitHub-style markdown table with a header row and separator row." & vbCrLf &
                           "Do not wrap the table in triple backticks. Use right-alignment for currency/percent columns.",
                           Microsoft.Extensions.AI.ChatRole.System)
    End Sub

    Private Sub BridgeIt_Form_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Shown
        ' aiChat is created only when the form is shown, so earlier calls see Nothing, which is
        ' why most handlers test for it.
        aiChat = New AIChatControl
        InitializeControlChatIdentity()
        InitializeWorkContextRouting()
        aiChat.Dock = DockStyle.Fill
        aiChat.ContentFormat = ResponseContentFormat.Markdown
        ApplyBridgitStreamingSetting()

        ' *** Attach to ChatFileUploadSettings.FileUploading for runtime file contents ***
        BridgitChatFileUploadSettings.ApplyToBridgitFormChat(aiChat)

        ' *** Attach to Aichatcontrol.MarkdownConvert for embedding images in conversation history ***
        AddHandler aiChat.MarkdownConvert, AddressOf AiChatControl1_MarkdownConvert
        ' These events are raised by a shared type rather than this form, so every open form
        ' receives them; each handler compares the chat against its own aiChat before acting.
        AddHandler AiChatWebViewEnhancements.NewChatRequested, AddressOf AiChat_NewChatRequested
        AddHandler AiChatWebViewEnhancements.StandaloneContextClosed, AddressOf AiChat_StandaloneContextClosed
        AddHandler AiChatWebViewEnhancements.StandaloneContextSelectionRequested, AddressOf AiChat_StandaloneContextSelectionRequested

        LoadingPanel.Controls.Add(aiChat)
        EnsureHostModePanel()
        PanelControl2.SendToBack()
        If _hostModePanel IsNot Nothing Then _hostModePanel.BringToFront()

        Dim di As New IO.DirectoryInfo(GlobalVars.VDMSettings.BridgitChatHistoryDirectory)
        Dim aryFi As IO.FileInfo() = di.GetFiles("*.json")
        Dim fi As IO.FileInfo
        ' Newest written files come first, so recent chats appear at the top of the accordion.
        Dim qry = aryFi.OrderByDescending(Function(f) f.LastWriteTimeUtc)
        Dim lFileList = qry.ToList
        RootGroup = AccordionChatHistory.Elements.Item(0)
        If lFileList.Count > 0 Then
            For Each fi In lFileList

                'Add in inactive chats
                Dim i As New AccordionControlElement
                RootGroup.Elements.Add(i)
                i.Style = ElementStyle.Item
                i.ContextButtons.Add(AccordionChatHistory.GroupContextButtons(2))
                i.ContextButtons.Add(AccordionChatHistory.GroupContextButtons(1))
                i.ContextButtons.Add(AccordionChatHistory.GroupContextButtons(0))

                i.Text = IO.Path.GetFileNameWithoutExtension(fi.Name)
                ResolveChatHistoryMetadata(i.Text)
            Next
        Else 'First time run or the chathistory database was deleted
            ' With no history files, a new chat is created instead.
            AddingChat()
        End If
        RootGroup = AccordionChatHistory.Elements.Item(0)

        Dim saveTimer As New System.Windows.Forms.Timer
        ' aiSaveTimer_Tick runs once per second until the form is closed.
        saveTimer.Interval = 1000
        AddHandler saveTimer.Tick, AddressOf aiSaveTimer_Tick

        saveTimer.Start()
        AddHandler FormClosed, Sub(closedSender, closedArgs) saveTimer.Dispose()

        Dim readiness As New ReadinessTimerClosure(Nothing) With {.Owner = Me, .Timer = New System.Windows.Forms.Timer With {.Interval = 500}}
        AddHandler readiness.Timer.Tick, AddressOf readiness.OnTick
        readiness.Timer.Start()
    End Sub
    Private Async Sub AiChat_NewChatRequested(chat As AIChatControl)
        If chat Is Nothing Then Return
        ' The Else branch below is only reached while aiChat is Nothing, because a different chat
        ' returns here whenever aiChat exists.
        If aiChat IsNot Nothing AndAlso Not ReferenceEquals(chat, aiChat) Then Return
        If chat Is aiChat Then
            ' Bridgit Home chat can be closed; re-add and reset it.
            ReOpenBridgeIt_Form(GlobalVars.VDMSettings.ActiveChatDisappears)
        Else
            Await ActivateInactiveChatCall(chat.Tag.ToString)
            AccordionChatHistory.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Detaches Bridgit Home as the owner of an abandoned standalone work context.
    ''' </summary>
    ''' <param name="chat">The chat hosted by the closed standalone editor.</param>
    Private Sub AiChat_StandaloneContextClosed(chat As AIChatControl)
        If aiChat IsNot Nothing AndAlso ReferenceEquals(chat, aiChat) Then ClearStandaloneContext()
    End Sub

    ''' <summary>
    ''' Replaces a refused unsaved-work prompt with the selected history menu.
    ''' </summary>
    ''' <param name="chat">The chat whose user accepted abandoning the current work.</param>
    ''' <param name="contextKey">The accepted context key.</param>
    Private Sub AiChat_StandaloneContextSelectionRequested(chat As AIChatControl, contextKey As String)
        ' BeginInvoke needs a live window handle, so a disposed or not yet created form returns
        ' here instead.
        If aiChat Is Nothing OrElse Not ReferenceEquals(chat, aiChat) OrElse IsDisposed OrElse Disposing OrElse Not IsHandleCreated Then Return

        Dim chatId = TryCast(chat.Tag, String)
        ' The generation and chat id are read now and checked again inside the queued callback, so
        ' a cancel or a chat switch in between drops the request.
        Dim generation = Interlocked.Read(_workContextGeneration)
        BeginInvoke(New Action(Sub()
                                   If generation <> Interlocked.Read(_workContextGeneration) OrElse
                                      aiChat Is Nothing OrElse Not ReferenceEquals(chat, aiChat) OrElse
                                      Not String.Equals(TryCast(aiChat.Tag, String), chatId, StringComparison.Ordinal) Then Return

                                   SelectStandaloneContextFromComposer(contextKey)
                               End Sub))
    End Sub

    ''' <summary>Stores the visible transcript of a work-context history.</summary>
    ''' <param name="historyName">The history label.</param>
    ''' <param name="messages">The messages to remember.</param>
    Private Sub RememberWorkContextHistory(historyName As String, messages As IEnumerable(Of BlazorChatMessage))
        If String.IsNullOrWhiteSpace(historyName) Then Return

        ' An existing history with the same name is replaced.
        _workContextVisibleHistories(historyName) = BuildWorkContextVisibleHistory(messages, False, Nothing)
    End Sub

    ''' <summary>Restores a remembered transcript after the system messages of the destination.</summary>
    ''' <param name="historyName">The history label.</param>
    ''' <param name="destination">The destination messages.</param>
    ''' <param name="destinationChatId">Optional destination chat identifier.</param>
    ''' <returns>The combined messages, or the destination when nothing is remembered.</returns>
    Private Function RestoreLatestWorkContextHistory(historyName As String, destination As BlazorChatMessage(), Optional destinationChatId As String = Nothing) As BlazorChatMessage()
        Dim history As BlazorChatMessage() = Nothing
        If String.IsNullOrWhiteSpace(historyName) OrElse Not _workContextVisibleHistories.TryGetValue(historyName, history) Then
            Return destination
        End If

        ' Only the destination's system messages are kept, and null entries are dropped. Example:
        ' destination [system A, user B] and remembered [user C, assistant D] give [A] followed by
        ' the rebuilt C and D; B is discarded.
        Return destination.Where(Function(message) message IsNot Nothing AndAlso message.Role = ChatMessageRole.System).
            Concat(BuildWorkContextVisibleHistory(history, False, destinationChatId)).ToArray()
    End Function

    ''' <summary>Moves a remembered transcript to a new history label.</summary>
    ''' <param name="previousName">The current history label.</param>
    ''' <param name="nextName">The new history label.</param>
    Private Sub MoveWorkContextHistory(previousName As String, nextName As String)
        Dim history As BlazorChatMessage() = Nothing
        ' Nothing happens when the previous name is unknown; an entry already stored under
        ' nextName is overwritten.
        If _workContextVisibleHistories.TryGetValue(previousName, history) Then
            _workContextVisibleHistories.Remove(previousName)
            _workContextVisibleHistories(nextName) = history
        End If
    End Sub

    ''' <summary>Begins voice question and save processing after a successful backend response.</summary>
    Private Async Function NotifyWorkContextSaveQuestionAsync(receipt As String) As Task
        ' Yield returns control to the caller first. CompleteWorkContextSave then runs as a later
        ' continuation, on the captured context when there is one.
        Await Task.Yield()
        CompleteWorkContextSave(receipt)
    End Function

    ''' <summary>Registers this form as the work-context host of its current chat.</summary>
    Private Sub RegisterWorkContextHost()
        If aiChat Is Nothing OrElse IsDisposed OrElse Disposing Then Return

        Dim chatId = TryCast(aiChat.Tag, String)
        ' When the chat id has changed, the old registration is removed first, so the registry
        ' never keeps this form under both ids.
        If Not String.Equals(_workContextRegisteredChatId, chatId, StringComparison.Ordinal) Then
            UnregisterWorkContextHost()
            _workContextRegisteredChatId = chatId
        End If
        BridgitWorkContextRegistry.Register(chatId, Me)
        TrackWorkContextOwnerLifetime()
    End Sub

    ''' <summary>Removes this form from the work-context registry.</summary>
    Private Sub UnregisterWorkContextHost()
        ' Passing Nothing stops watching the previous owner's lifetime; the null-conditional
        ' covers a watcher that was never created.
        _workContextOwnerLifetime?.Watch(Nothing)
        BridgitWorkContextRegistry.Remove(_workContextRegisteredChatId)
        _workContextRegisteredChatId = Nothing
    End Sub

    ''' <summary>Returns the form that owns the active standalone work context.</summary>
    ''' <returns>The owner form, or this form when no standalone context is active.</returns>
    Private Function CurrentWorkContextOwner() As Form
        ' For a standalone type whose owner field is Nothing, Nothing is returned, not this form.
        Select Case _standaloneContextType
            Case BridgitChatType.ReportBuilder
                Return _reportBuilderContextOwner
            Case BridgitChatType.FRViewer
                Return _finishedReportContextOwner
            Case BridgitChatType.VizViewer
                Return _visualizeContextOwner
            Case BridgitChatType.FRDesigner
                Return _finishedReportDesignerContextOwner
            Case BridgitChatType.VizDesigner
                Return _visualizeDesignerContextOwner
            Case Else
                Return Me
        End Select
    End Function

    ''' <summary>Checks whether a capture still belongs to the current work context.</summary>
    ''' <param name="capture">The capture to check.</param>
    ''' <returns>True when the capture is still current.</returns>
    Private Function IsWorkContextCaptureCurrent(capture As WorkContextCapture) As Boolean
        ' Every condition must hold. It must be the exact current capture object, no CancelPending
        ' may have run since it was taken, and the registered chat, context type and owner form
        ' must all be unchanged. The owner is only dereferenced after its Nothing check.
        Return capture IsNot Nothing AndAlso
               ReferenceEquals(capture, _workContextCapture) AndAlso
               Not capture.Token.IsCancellationRequested AndAlso
               Not IsDisposed AndAlso
               Not Disposing AndAlso
               Interlocked.Read(_workContextGeneration) = capture.Generation AndAlso
               String.Equals(_workContextRegisteredChatId, capture.Snapshot.SourceChatId, StringComparison.Ordinal) AndAlso
               _standaloneContextType = capture.SourceKind AndAlso
               ReferenceEquals(CurrentWorkContextOwner(), capture.SourceOwner) AndAlso
               capture.SourceOwner IsNot Nothing AndAlso
               Not capture.SourceOwner.IsDisposed AndAlso
               Not capture.SourceOwner.Disposing
    End Function

    ''' <summary>Cancels the pending work-context operation on the UI thread.</summary>
    Private Sub CancelPendingWorkContext() Implements IBridgitWorkContextHost.CancelPending
        ' The generation is bumped on the calling thread before any clearing, so
        ' IsWorkContextCaptureCurrent reports in-flight captures as stale at once, even while the
        ' clear waits in the UI queue or is never queued because the handle is gone.
        Dim generation = Interlocked.Increment(_workContextGeneration)
        If InvokeRequired Then
            If Not IsDisposed AndAlso IsHandleCreated Then
                Try
                    BeginInvoke(New Action(Sub() ClearPendingWorkContext(generation)))
                Catch ex As InvalidOperationException
                End Try
            End If
        Else
            ClearPendingWorkContext(generation)
        End If
    End Sub

    ''' <summary>Clears all pending work-context state for the given generation.</summary>
    ''' <param name="generation">The generation that requested the clearing.</param>
    Private Sub ClearPendingWorkContext(generation As Long)
        ' A clear queued by an older CancelPending is skipped once a newer one has bumped the
        ' generation again, so only the latest request clears the state.
        If generation <> Interlocked.Read(_workContextGeneration) Then Return

        AiChatWebViewEnhancements.ClearWorkContextSaveVoiceQuestion(aiChat)
        _pendingWorkContext = Nothing
        _workContextCapture = Nothing
        _workContextTransition = Nothing
        _workContextForward = Nothing
        _workContextSave = Nothing
        _workContextCancellation.Dispose()
    End Sub
End Class
