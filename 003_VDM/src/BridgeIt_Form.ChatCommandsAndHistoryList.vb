' Manages the chat-history list beside the AI chat control. It covers creating, renaming, deleting
' and selecting history entries, loading the selected entry's JSON file into the control, saving
' the active chat after a debounce, and cleaning up markdown before it is rendered. AskChatGPT is
' a separate synchronous HTTP chat call that keeps its own running conversationHistory. New chats
' save the active chat, insert an element at the top, create an empty JSON file and then select
' the element. That selection raises SelectedElementChanged, which calls ReadHistoryTable unless
' _selectingChatHistoryProgrammatically is set. Option Compare Text makes every "=" and "<>"
' string comparison and Select Case string match in this file case-insensitive.
Option Compare Text

Imports Super

Imports System.Net.Http

Imports System.Net.Http.Headers

Imports System.Text
Imports System.Text.RegularExpressions

Imports DevExpress.AIIntegration.Blazor.Chat
Imports DevExpress.AIIntegration.Blazor.Chat.WebView
Imports DevExpress.AIIntegration.WinForms.Chat
Imports DevExpress.Utils
Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraEditors
Imports DevExpress.XtraSplashScreen

Imports System.ComponentModel
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports CoreWCF.Configuration

Imports System.Collections.Concurrent


Imports System.Linq
Imports System.Net.Mail
Imports Markdig
Imports Microsoft.AspNetCore.Components
Imports Microsoft.AspNetCore.Components.Web
Imports Microsoft.Extensions.AI
Imports Microsoft.VisualBasic


Partial Public Class BridgeIt_Form
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Implements IBridgitWorkContextHost, IBridgitViewParameterWorkflowHost

    ''' <summary>
    ''' Forgets the history name tied to a standalone context, then resets the log session and turn
    ''' state for the current chat id before clearing the host state.
    ''' </summary>
    Private Async Sub ClearStandaloneContext()
        _workContextHistoryName = Nothing
        ResetBridgitChatLogForNewChat()
        ClearBridgitHostStateIfCurrentRoot()
    End Sub

    ''' <summary>
    ''' Maps a context key to the history name recorded for it; a missing key or a blank name stops
    ''' here with an information box.
    ''' </summary>
    Private Async Sub SelectStandaloneContextFromComposer(contextKey As String)
        Dim historyName As String = Nothing

        If Not _standaloneContextHistoryNames.TryGetValue(contextKey, historyName) OrElse String.IsNullOrWhiteSpace(historyName) Then
            Dim message = $"No downstream chat history is available for '{contextKey}'. Open that form and run a report or analysis first."
            ShowStandaloneContextUnavailableMessage(message)
            Return
        End If

        If RootGroup IsNot Nothing Then

            ' Picks the first accordion element whose text equals the history name, ignoring case;
            ' blank element texts are never matched.
            Dim itemToSelect = (From element In RootGroup.Elements
                                Let itemText = If(element, Nothing)?.Text
                                Where Not String.IsNullOrWhiteSpace(itemText) AndAlso
                                      String.Equals(itemText, historyName, StringComparison.OrdinalIgnoreCase)
                                Select element).FirstOrDefault()

            If itemToSelect IsNot Nothing Then
                SelectChatHistoryProgrammatically(itemToSelect)
            End If

            ' The name is recorded and the chat reloaded even when no element matched, and
            ' ReadHistoryTable then loads whatever element is currently selected.
            _workContextHistoryName = historyName
            ReadHistoryTable()


        End If

    End Sub

    ''' <summary>
    ''' Returns the first open form of type T that is neither disposed nor disposing, or Nothing
    ''' when there is none.
    ''' </summary>
    Private Shared Function ResolveOpenForm(Of T As Form)() As T
        For Each openForm As Form In Application.OpenForms
            Dim typedForm = TryCast(openForm, T)
            If typedForm IsNot Nothing AndAlso Not typedForm.IsDisposed AndAlso Not typedForm.Disposing Then
                Return typedForm
            End If
        Next

        Return Nothing
    End Function

    Private Sub ShowStandaloneContextUnavailableMessage(message As String)
        XtraMessageBox.Show(Me,
                            message,
                            "Bridgit",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
    End Sub
    ''' <summary>
    ''' Empty or Nothing markdown leaves e.HtmlText unchanged; otherwise escaped brackets and pipes
    ''' are unescaped, so "\(x\)" becomes "(x)", before Markdig renders the text with MdPipeline.
    ''' </summary>
    Private Sub AiChatControl1_MarkdownConvert(sender As Object, e As AIChatControlMarkdownConvertEventArgs)

        Dim markdownText As String = e.MarkdownText
        If Not String.IsNullOrEmpty(markdownText) Then
            ' Removes a backslash that directly precedes '|', '(', ')', '[', or ']'
            markdownText = System.Text.RegularExpressions.Regex.Replace(markdownText, "\\([|()\[\]])", "$1")
            ' Then replace any remaining "\\|" sequence with just "|"
            markdownText = markdownText.Replace("\\|", "|")

            ' Now convert the cleaned markdown to HTML.
            e.HtmlText = CType(Markdown.ToHtml(markdownText, MdPipeline), MarkupString)
        End If
    End Sub
    ''' <summary>
    ''' Debounces saves: stopping and restarting the timer resets its interval, so a burst of calls
    ''' produces a single tick after the last call.
    ''' </summary>
    Private Sub QueueChatHistorySave()
        If IsDisposed OrElse Disposing OrElse aiChat Is Nothing OrElse aiChat.IsDisposed Then
            Return
        End If

        aiSaveTimer.Stop()
        aiSaveTimer.Start()
    End Sub

    Private Sub AiSaveTimer_Tick(sender As Object, e As EventArgs) Handles aiSaveTimer.Tick
        ' Stopped first so each queued burst saves at most once; the timer runs again only when
        ' QueueChatHistorySave is called.
        aiSaveTimer.Stop()

        If IsDisposed OrElse Disposing OrElse aiChat Is Nothing OrElse aiChat.IsDisposed Then
            Return
        End If

        Try
            ' While any message is still typing, the save is skipped and nothing re-queues it
            ' here; the next QueueChatHistorySave call triggers it.
            If aiChat.SaveMessages().Any(Function(message) message IsNot Nothing AndAlso message.Typing) Then
                Return
            End If

            SaveActiveChatHistory()
        Catch ex As Exception
            ' Only the exception type name is logged, under the chat id held in aiChat.Tag.
            BridgitChatLogger.LogEvent(TryCast(aiChat.Tag, String), "chat.history_save_failed", New With {Key .Exception = ex.GetType().Name}, "", "")
        End Try
    End Sub


    ''' <summary>
    ''' Two product names get one icon and every other product gets the other; the match ignores
    ''' case because of Option Compare Text.
    ''' </summary>
    Private Sub BridgeIt_Form_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Select Case Application.ProductName
            Case "Elreria Reports™"
                Me.Icon = AppResources.zaldatro_blue_white_Y37_icon
                Exit Select
            Case "Analytics"
                Me.Icon = AppResources.zaldatro_blue_white_Y37_icon
                Exit Select
            Case Else
                Me.Icon = AppResources.VDMv7
        End Select


    End Sub

    ''' <summary>
    ''' The returned handle must be passed to CloseProgressPanel to remove the overlay.
    ''' </summary>
    Private Function ShowProgressPanel() As IOverlaySplashScreenHandle
        Return SplashScreenManager.ShowOverlayForm(Me)
    End Function

    ''' <summary>
    ''' A Nothing handle is ignored, so callers can close without checking.
    ''' </summary>
    Private Sub CloseProgressPanel(handle As IOverlaySplashScreenHandle)
        If handle IsNot Nothing Then
            SplashScreenManager.CloseOverlayForm(handle)

        End If

    End Sub

    ''' <summary>
    ''' Reads Tokens from the last row of ChatHistoryTable; an empty or missing table, or a value
    ''' that cannot be read as Integer, returns 0.
    ''' </summary>
    Private Function GetLastTokenCount() As Integer
        Try
            Return ChatHistoryTable.AsEnumerable().Last().Field(Of Integer)("Tokens")
        Catch ex As Exception
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' Sends the whole running conversationHistory plus a system message, blocking until the reply
    ''' arrives, and returns the reply text with total_tokens. On an HTTP error or exception the
    ''' text describes the failure and the count is 0.
    ''' </summary>
    Public Function AskChatGPT(prompt As String) As Tuple(Of String, Integer)

        Try


            Using client As New HttpClient()

            Dim _apiKey As String = ""
            ' Only the profile named "Default" (any case) uses APIKey as stored; any other
            ' profile's key is passed to AES_Decrypt with a value built from the machine name.
            If CurrentDisp.Name <> "Default" Then
                'decrypt apikey
                _apiKey = AES.AES_Decrypt(CurrentDisp.APIKey, Environment.MachineName + "-YOUR_KEY_SUFFIX")
            Else
                _apiKey = CurrentDisp.APIKey
            End If

            client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", _apiKey)

            ' The prompt is appended to the shared history before the request, so it stays there
            ' even if the call fails.
            conversationHistory.Add(New Dictionary(Of String, String) From {
            {"role", "user"},
            {"content", prompt}
        })
            Dim conversationHistoryString As String = ""
            conversationHistoryString = String.Join(conversationHistoryString, conversationHistory.Select(Function(entry) $"{entry("role")}:{entry("content")}{vbLf}"))

            Dim systemMessageString As String = ""


            systemMessageString = "Your name is Bridgit and you are a helpful AI assistant. " + CurrentDisp.Content

            ' The system message is always element 0; the trimming below starts removing at index
            ' 1 so it survives.
            Dim messages As New JArray From {
            New JObject From {
                {"role", "system"},
                {"content", systemMessageString}
            }
        }



            For Each entry As Dictionary(Of String, String) In conversationHistory
                Dim jsonEntry = New JObject()
                For Each pair As KeyValuePair(Of String, String) In entry
                    jsonEntry(pair.Key) = pair.Value
                Next
                messages.Add(jsonEntry)
            Next


            ' With 10 messages and MaxMessages 6, the loop runs for i = 1 To 3, removing three
            ' entries at index 1 and leaving 7. With fewer messages than MaxMessages nothing is
            ' removed.
            Dim maxMessages As Integer = CurrentDisp.MaxMessages
            If messages.Count >= maxMessages Then
                For i As Integer = 1 To messages.Count - maxMessages - 1
                    messages.RemoveAt(1)
                Next
            End If
            ' Sampling settings come from CurrentDisp, and the trimmed messages array goes in as
            ' "messages".
            Dim settings = New JObject From {
            {"model", CurrentDisp.model},
            {"temperature", CurrentDisp.temperature},
            {"top_p", CurrentDisp.top_p},
            {"n", CurrentDisp.n},
            {"max_tokens", CurrentDisp.max_tokens},
            {"presence_penalty", CurrentDisp.presence_penalty},
            {"frequency_penalty", CurrentDisp.frequency_penalty},
            {"messages", messages}
        }


            ' The body is parsed as JSON whatever the status code, so a non-JSON body throws and
            ' ends in the Catch below.
            Using response = client.PostAsync(url, New StringContent(settings.ToString(), Encoding.UTF8, "application/json")).Result
            Dim result = JObject.Parse(response.Content.ReadAsStringAsync().Result)


            If response.IsSuccessStatusCode Then
                Dim jsonResponse As JObject = result
                ' Only the first choice is used, even when n asks for several.
                Dim messageContent As String = jsonResponse("choices")(0)("message")("content").ToString()
                Dim tokenCount As String = jsonResponse("usage")("total_tokens").ToString()


                ' The reply is stored in the history so the next call sends it back as context.
                conversationHistory.Add(New Dictionary(Of String, String) From {
                {"role", "assistant"},
                {"content", messageContent}
            })


                Dim testToolStatusTuple As Tuple(Of String, Integer) = Tuple.Create(messageContent, CInt(tokenCount))

                Return testToolStatusTuple
            Else

                ' The failure text is also stored as an assistant turn, so later requests resend
                ' it as part of the conversation.
                conversationHistory.Add(New Dictionary(Of String, String) From {
                {"role", "assistant"},
                {"content", $"Request failed with status code {response.StatusCode}: {result}"}
            })


                Dim testToolStatusTuple As Tuple(Of String, Integer) = Tuple.Create($"Request failed with status code {response.StatusCode}: {result}", 0)

                Return testToolStatusTuple
            End If
            End Using
            End Using

        Catch ex As Exception
            Dim testToolStatusTuple As Tuple(Of String, Integer) = Tuple.Create($"Request failed with the followng error: {ex.Message}", 0)

            Return testToolStatusTuple
        End Try


    End Function

    ''' <summary>
    ''' Saves the current chat before switching and clears the work-context name so the new chat is
    ''' not tied to a standalone context.
    ''' </summary>
    Public Sub NewChat(ChatName As String)

        SaveActiveChatHistory()
        _workContextHistoryName = Nothing
        Dim newstudy As New DevExpress.XtraBars.Navigation.AccordionControlElement
        RootGroup.Elements.Insert(0, newstudy)


        newstudy.Style = ElementStyle.Item

        ' Buttons are added in the order 2, 1, 0, so the element's ContextButtons(0) is group
        ' button 2, which the delete handler shows and hides.
        newstudy.ContextButtons.Add(AccordionChatHistory.GroupContextButtons(2))
        newstudy.ContextButtons.Add(AccordionChatHistory.GroupContextButtons(1))
        newstudy.ContextButtons.Add(AccordionChatHistory.GroupContextButtons(0))
        ' Element count is read after the insert, so with three chats already listed a chat named
        ' "Sales" becomes "Sales_4_" plus the MMddyyyy_hhmmss stamp.
        newstudy.Text = ChatName + "_" & RootGroup.Elements.Count & "_" & DateTime.Now.ToString("MMddyyyy_hhmmss")


        ' An empty file is created at once so rename, delete and reload find a file for the new
        ' entry.
        Dim fs As System.IO.FileStream = System.IO.File.Create(GlobalVars.VDMSettings.BridgitChatHistoryDirectory + newstudy.Text + ".json")
        fs.Close()
        fs.Dispose()

        ResetBridgitChatLogForNewChat()

        ' Selecting the element raises SelectedElementChanged, which reloads it through
        ' ReadHistoryTable; lastInput is then blanked so the next selection skips
        ' PrepareBridgitHistorySelectionAsync.
        AccordionChatHistory.SelectedElement = newstudy
        lastInput = ""

    End Sub

    ''' <summary>
    ''' Stores the request as pending; a second call before seeding replaces the first. Until
    ''' _aiFirstShown is set, the request waits for a later TrySeedPendingChat.
    ''' </summary>
    Public Async Sub StartNewChatWithPrompt(chatName As String, prompt As String)
        _pendingChatName = chatName
        _pendingPrompt = prompt

        If _aiFirstShown Then
            ActivateCurrentHost()
            TrySeedPendingChat()
        End If

    End Sub

    Private Sub ActivateCurrentHost()
        ' A pinned host is shown in its dock host when that succeeds; otherwise the form itself is
        ' shown, restored and activated.
        If _hostPlacement = BridgitHostPlacement.Pinned AndAlso TryShowCurrentDockHost() Then
            Return
        End If

        If Not Visible Then
            Show()
        End If

        If WindowState = FormWindowState.Minimized Then
            WindowState = FormWindowState.Normal
        End If

        BringToFront()
        Activate()
    End Sub

    Private Sub TrySeedPendingChat()
        ' Leaves the pending request untouched until the chat control and list exist and a chat
        ' name is pending.
        If Not _aiFirstShown OrElse aiChat Is Nothing OrElse RootGroup Is Nothing Then Return
        If String.IsNullOrWhiteSpace(_pendingChatName) Then Return

        Dim chatName = _pendingChatName
        Dim prompt = _pendingPrompt

        ' Pending fields are cleared before NewChat runs, so the same request is consumed only
        ' once.
        _pendingChatName = Nothing
        _pendingPrompt = Nothing

        NewChat(chatName)

        ' A blank prompt just opens the empty chat; otherwise the normalized prompt is sent as a
        ' user message and saved immediately.
        If Not String.IsNullOrWhiteSpace(prompt) Then
            aiChat.SendMessage(GlobalVars.NormalizePromptForChat(prompt), ChatRole.User, Nothing)
            SaveActiveChatHistory()

        End If
    End Sub


    ''' <summary>
    ''' Follows the same steps as NewChat but names the entry "Chat " plus the element count and a
    ''' timestamp.
    ''' </summary>
    Private Sub AddingChat()

        SaveActiveChatHistory()
        _workContextHistoryName = Nothing
        Dim newstudy As New DevExpress.XtraBars.Navigation.AccordionControlElement
        RootGroup.Elements.Insert(0, newstudy)


        newstudy.Style = ElementStyle.Item

        newstudy.ContextButtons.Add(AccordionChatHistory.GroupContextButtons(2))
        newstudy.ContextButtons.Add(AccordionChatHistory.GroupContextButtons(1))
        newstudy.ContextButtons.Add(AccordionChatHistory.GroupContextButtons(0))
        newstudy.Text = "Chat " & RootGroup.Elements.Count & "_" & DateTime.Now.ToString("MMddyyyy_hhmmss")


        Dim fs As System.IO.FileStream = System.IO.File.Create(GlobalVars.VDMSettings.BridgitChatHistoryDirectory + newstudy.Text + ".json")
        fs.Close()
        fs.Dispose()

        ResetBridgitChatLogForNewChat()

        AccordionChatHistory.SelectedElement = newstudy
        lastInput = ""

    End Sub
    Private Sub BtnNewChat_Click(sender As Object, e As EventArgs) Handles BtnNewChat.Click

        AddingChat()
    End Sub
    ''' <summary>
    ''' The clicked element is selected first, so the buttons below act on it.
    ''' </summary>
    Private Sub AccordionChatHistory_ContextButtonClick(sender As Object, e As ContextItemClickEventArgs) Handles AccordionChatHistory.ContextButtonClick

        AccordionChatHistory.SelectedElement = CType(e.DataItem, AccordionControlElement)

        Select Case e.Item.Name
            ' Deletion takes two clicks: the first only reveals the confirm button at
            ' ContextButtons(0), and the confirm click does the delete.
            Case "BtnAccordionDelete"
                DeleteShown = True
                CType(AccordionChatHistory.SelectedElement, AccordionControlElement).ContextButtons(0).Visibility = ContextItemVisibility.Visible
            Case "BtnAccordionConfirmDelete"
                DeleteShown = False
                CType(AccordionChatHistory.SelectedElement, AccordionControlElement).ContextButtons(0).Visibility = ContextItemVisibility.Hidden
                Dim tableToDelete As String = CType(e.DataItem, AccordionControlElement).Text
                ' Removes the file, its cached metadata and the list element, then selects the new
                ' top entry, if any, which reloads it.
                File.Delete(GlobalVars.VDMSettings.BridgitChatHistoryDirectory + tableToDelete + ".json")
                RemoveCachedChatHistoryMetadata(tableToDelete)
                RootGroup.Elements.Remove(CType(e.DataItem, AccordionControlElement))
                bindingList1.Clear()
                If RootGroup.Elements.Count > 0 Then
                    AccordionChatHistory.SelectedElement = RootGroup.Elements(0)
                End If
            ' Hides any revealed confirm button before prompting for a new name.
            Case "BtnAccordionEdit"
                DeleteShown = False
                CType(AccordionChatHistory.SelectedElement, AccordionControlElement).ContextButtons(0).Visibility = ContextItemVisibility.Hidden
                Dim inputBox As New VDMInputBox With {.InputQuestion = "Enter name of the chat",
                    .InputType = "Rename Chat: " + CType(e.DataItem, AccordionControlElement).Text}
                RenameChat(inputBox, CType(e.DataItem, AccordionControlElement).Text)
        End Select
    End Sub

    Private Sub RenameChat(InptBox As VDMInputBox, OldName As String)

        InptBox.ShowDialog()
        ' A blank input (Nothing counts as "") or a canceled dialog leaves everything unchanged.
        If InptBox.InputValue = "" Then

        ElseIf InptBox.Canceled Then

        Else
            ' Only letters, digits, underscores and spaces are allowed; an invalid name reopens
            ' the same dialog with a warning question, repeating until valid, blank or canceled.
            Dim namePattern As Regex = New Regex("^[a-zA-Z0-9_ ]*$")

            If namePattern.IsMatch(InptBox.InputValue) = False Then
                InptBox.InputQuestion = "Invalid Table Name/Character"
                RenameChat(InptBox, OldName)

            Else
                Try
                    ' If the file rename throws, for example because the target already exists,
                    ' the Catch shows the message and none of the in-memory names change.
                    Rename(GlobalVars.VDMSettings.BridgitChatHistoryDirectory + OldName + ".json", GlobalVars.VDMSettings.BridgitChatHistoryDirectory + InptBox.InputValue + ".json")

                    If String.Equals(_workContextHistoryName, OldName, StringComparison.OrdinalIgnoreCase) Then
                        _workContextHistoryName = InptBox.InputValue
                    End If

                    ' The flag is set while the element text changes so any handler checking it
                    ' skips reloading; the previous value is restored rather than False so nested
                    ' programmatic selections keep it.
                    Dim wasSelectingProgrammatically = _selectingChatHistoryProgrammatically
                    Try
                        _selectingChatHistoryProgrammatically = True
                        CType(AccordionChatHistory.SelectedElement, AccordionControlElement).Text = InptBox.InputValue
                    Finally
                        _selectingChatHistoryProgrammatically = wasSelectingProgrammatically
                    End Try

                    ' Keys are copied with ToList because values are reassigned inside the loop;
                    ' every context pointing at the old name is moved to the new one.
                    For Each contextKey In _standaloneContextHistoryNames.Keys.ToList()
                        If String.Equals(_standaloneContextHistoryNames(contextKey), OldName, StringComparison.OrdinalIgnoreCase) Then
                            _standaloneContextHistoryNames(contextKey) = InptBox.InputValue
                        End If
                    Next

                    MoveCachedChatHistoryMetadata(OldName, InptBox.InputValue)
                    UpdateSelectedChatHistoryStatus(InptBox.InputValue, ResolveChatHistoryMetadata(InptBox.InputValue))
                Catch ex As Exception
                    XtraMessageBox.Show(Me,
                                        ex.Message,
                                        "Bridgit",
                                        MessageBoxButtons.OK,
                                        MessageBoxIcon.Warning)
                End Try

            End If

        End If
    End Sub
    Private Async Sub AccordionChatHistory_SelectedElementChanged(sender As Object, e As SelectedElementChangedEventArgs) Handles AccordionChatHistory.SelectedElementChanged
        ' PrepareBridgitHistorySelectionAsync runs only for user-driven changes away from a real
        ' previous chat, not a blank lastInput or the programmatic sentinel text.
        If Not _selectingChatHistoryProgrammatically AndAlso
           Not String.IsNullOrWhiteSpace(lastInput) AndAlso
           Not String.Equals(lastInput, "NewChatSelectedProgramatically") Then
            Await PrepareBridgitHistorySelectionAsync()
        End If

        ' Records the newly selected name, which becomes the previous name for the next change.
        lastInput = e.Element?.Text

        If Not _selectingChatHistoryProgrammatically Then
            ReadHistoryTable()
        End If

    End Sub

    Private Async Function PrepareBridgitHistorySelectionAsync() As Task


    End Function


    ''' <summary>
    ''' Each legacy row becomes a user message then an assistant message, skipping blank or DBNull
    ''' cells; a row with prompt "Hi" and no response yields one user message.
    ''' </summary>
    Private Function MigrateLegacyTableToBlazorMessages(chatHistoryTable As DataTable) As List(Of BlazorChatMessage)
        Dim messages As New List(Of BlazorChatMessage)
        For Each temprow As DataRow In chatHistoryTable.Rows
            Dim prompt = If(TryCast(temprow("Prompt"), String), String.Empty).Trim()
            Dim response = If(TryCast(temprow("Response"), String), String.Empty).Trim()

            If Not String.IsNullOrEmpty(prompt) Then
                Dim userMessage = New BlazorChatMessage(ChatRole.User, prompt, Nothing)
                BridgitChatMessageTimestamps.RestoreTimestamp(userMessage, Nothing)
                messages.Add(userMessage)
            End If

            If Not String.IsNullOrEmpty(response) Then
                Dim responseMessage = New BlazorChatMessage(ChatRole.Assistant, response, Nothing)
                BridgitChatMessageTimestamps.RestoreTimestamp(responseMessage, Nothing)
                messages.Add(responseMessage)
            End If
        Next

        Return messages
    End Function

    Private Sub ReadHistoryTable()

        ' Nothing to load into before the chat control exists.
        If aiChat Is Nothing Then
            Return
        End If

        bindingList1.Clear()
        aiChat.LoadMessages(Array.Empty(Of BlazorChatMessage))

        Dim chatHistoryDto As ChatHistoryFileDto = Nothing

        Try
            ' A failure anywhere in loading, including no selected element, skips the metadata
            ' update, but the list is re-enabled either way.
            Dim selectedHistoryName = If(CType(AccordionChatHistory.SelectedElement, AccordionControlElement).Text, "").Trim()
            Dim filePath = GlobalVars.VDMSettings.BridgitChatHistoryDirectory & selectedHistoryName & ".json"
            chatHistoryDto = LoadChatHistory(filePath, False)

            ' When loading yields Nothing, metadata is built with an empty message list so status
            ' display and caching still work.
            If chatHistoryDto Is Nothing Then
                chatHistoryDto = BuildChatHistoryMetadata(filePath, TryCast(aiChat?.Tag, String), Array.Empty(Of ChatMessageDto), Nothing)
            End If

            chatHistoryDto = EnsureChatHistoryDisplayMetadata(selectedHistoryName, chatHistoryDto)
            CacheChatHistoryMetadata(selectedHistoryName, chatHistoryDto)
            UpdateSelectedChatHistoryStatus(selectedHistoryName, chatHistoryDto)

            AccordionChatHistory.Enabled = True

        Catch ex As Exception
            AccordionChatHistory.Enabled = True
        End Try

        ' Visible context messages are taken from the control before it is cleared again and the
        ' session is reset.
        Dim contextMessages = BuildWorkContextVisibleHistory(aiChat.SaveMessages(), False, BridgitChatId)

        aiChat.LoadMessages(Array.Empty(Of BlazorChatMessage))
        lastResponseId = ""
        EnsureBridgitChatSettings(BridgitChatId)
        BridgitChatLogger.ResetSession(BridgitChatId)

        ' Turn state is cleared before the initial system messages are sent, so they start a fresh
        ' session.
        ChatTurnState.Clear(BridgitChatId)
        SendInitialSystemMessages(BridgitChatId)


        ' Only the freshly sent system messages are kept, placed ahead of the context messages
        ' when the control is reloaded.
        Dim systemMessagesToKeep = aiChat.SaveMessages().
            Where(Function(message) message.Role = ChatMessageRole.System).
            ToArray()

        Dim visibleMessages = systemMessagesToKeep.Concat(contextMessages).ToArray()

        aiChat.LoadMessages(visibleMessages)


        RegisterWorkContextHost()

    End Sub

    ''' <summary>
    ''' A blank or Nothing chat id falls back to BridgitChatId, and lastResponseId is cleared so the
    ''' next reply starts a new response chain.
    ''' </summary>
    Private Sub ResetBridgitChatLogForNewChat(Optional chatId As String = Nothing)
        Dim logChatId = If(chatId, "").Trim()
        If String.IsNullOrWhiteSpace(logChatId) Then
            logChatId = BridgitChatId
        End If

        BridgitChatLogger.ResetSession(logChatId)
        ChatTurnState.Clear(logChatId)
        lastResponseId = ""
    End Sub

End Class
