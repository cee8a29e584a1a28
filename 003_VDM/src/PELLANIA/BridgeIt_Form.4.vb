' Handles three actions of the chat form: editing a chat disposition in a dialog and saving it as
' XML, checking whether a remote conversation still exists, and sending a prompt.
' ShowDispositionForm uses the shared ShowDispositionPending flag to merge rapid calls. It then
' opens the dialog, renames the history file and combo entry when the name changes, and writes the
' disposition to a file named from the API key and the disposition name. SendButtonClicked shows
' the user bubble and an empty AI bubble, asks ConversationExistsAsync whether to prepend the
' preamble, awaits the reply, saves it and fills the AI bubble. Option Compare Text makes string
' comparisons in this file ignore case.
Option Compare Text

Imports PELLANIA.Classes
Imports PELLANIA.BridgitChat
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Xml.Serialization
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls

Namespace PELLANIA
Partial Public Class BridgeIt_Form
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Calls that arrive within the 100 ms delay merge into one run: the first to wake while the
    ''' flag is set clears it and continues, and the later ones find it cleared and exit.
    ''' </summary>
    Private Async Sub ShowDispositionForm()
        ShowDispositionPending = True
        Await Task.Delay(100)
        If Not ShowDispositionPending Then Exit Sub
        ShowDispositionPending = False
        If CmbDisposition.EditValue = PleaseSelect Then Exit Sub

        LoadDispositions()
        ' The name is read before the dialog opens so that a rename can be detected afterwards.
        Dim OldDispositionName As String = CustomBridgitDisp.Name
        Dim SelectedForm As New BridgitDisposition_Form
        SelectedForm.BridgitDisp = CustomBridgitDisp
        ' The key goes through EncryptString before the dialog and through DecryptString after it,
        ' both keyed by the machine name joined with PleaseSelect.
        SelectedForm.BridgitDisp.APIKey = EncryptString(SelectedForm.BridgitDisp.APIKey, Environment.MachineName & PleaseSelect)


        Dim DialogResult = SelectedForm.ShowDialog()
        ' A cancel leaves the files and the combo untouched.
        If SelectedForm.Canceled Then Exit Sub

        If Not OldDispositionName = SelectedForm.BridgitDisp.Name Then
            Dim SelectedDispositionIndex As Integer = CmbDisposition.SelectedIndex
            ' History files are named directory & APIKey & name & ".txt", so a rename moves the
            ' file; File.Move throws if the source is missing or the target exists.
            System.IO.File.Move(SettingsManagerBridgit.API.BridgitChatHistoryDirectory & APIKey & OldDispositionName & ".txt", SettingsManagerBridgit.API.BridgitChatHistoryDirectory & APIKey & SelectedForm.BridgitDisp.Name & ".txt")
            ' The new name is inserted at the saved index, so the combo keeps its order.
            CmbDisposition.Properties.Items.RemoveAt(CmbDisposition.SelectedIndex)
            CmbDisposition.Properties.Items.Insert(SelectedDispositionIndex, CustomBridgitDisp.Name)
        End If
        SelectedForm.BridgitDisp.APIKey = DecryptString(SelectedForm.BridgitDisp.APIKey, Environment.MachineName & PleaseSelect)

        Dim serializer As New XmlSerializer(GetType(BridgitDisposition))
        Dim stringWriter As New StringWriter()
        serializer.Serialize(stringWriter, SelectedForm.BridgitDisp)
        Dim MyDisposition As String = stringWriter.ToString()  'Serializes the disposition into an XML string so that it can be saved into their chat disposition file
        If Not (System.IO.Directory.Exists(SettingsManagerBridgit.API.BridgitChatHistoryDirectory & APIKey)) Then
            System.IO.Directory.CreateDirectory(SettingsManagerBridgit.API.BridgitChatHistoryDirectory & APIKey)
        End If
        ' StreamWriter overwrites any existing file of that name.
        Using writer = New StreamWriter(SettingsManagerBridgit.API.BridgitChatHistoryDirectory & APIKey & SelectedForm.BridgitDisp.Name & ".txt")
            writer.Write(MyDisposition)
        End Using

    End Sub

    ''' <summary>
    ''' Only 200 OK gives True; every other status and any HttpRequestException give False, so the
    ''' caller treats a failure as a missing conversation.
    ''' </summary>
    Private Async Function ConversationExistsAsync(conversationId As String, apiKey As String) As Task(Of Boolean)
        Dim url As String = String.Format("", conversationId)
        Using request As New HttpRequestMessage(HttpMethod.Get, url)
            request.Headers.Authorization = New AuthenticationHeaderValue("", apiKey)
            Try
                Dim response As HttpResponseMessage = Await httpClient.SendAsync(request)
                If response.StatusCode = HttpStatusCode.OK Then
                    Return True
                ElseIf response.StatusCode = HttpStatusCode.NotFound Then
                    Return False
                Else
                    Return False
                End If
            Catch ex As HttpRequestException
                Return False
            End Try
        End Using
    End Function

    Private Async Function SendButtonClicked() As Task
        Dim userInput As String = TxtUserInput.Text.Trim()
        ' The untrimmed-preamble text is kept here because userInput may get the preamble
        ' prepended and only the typed prompt is saved.
        Dim originalPrompt As String = userInput
        If String.IsNullOrEmpty(userInput) Then Exit Function

        ' Bubbles take 90% of the panel width, for example 500 px gives 450.
        Dim bubbleWidth As Integer = CInt(SplitContainerControl1.Panel1.ClientSize.Width * 0.9)
        Dim userBubble As ChatBubble = Nothing
        Dim aiBubble As ChatBubble = Nothing

        userBubble = New ChatBubble(userInput, DateTime.Now, BubbleType.User, bubbleWidth)
        userBubble.Dock = DockStyle.Bottom
        PanelChat.Controls.Add(userBubble)
        PanelChat.PerformLayout()
        userBubble.RefreshLayout()

        Dim spacer As New PanelControl()
        spacer.Height = 4
        spacer.BorderStyle = BorderStyles.NoBorder
        spacer.Dock = DockStyle.Bottom
        PanelChat.Controls.Add(spacer)

        TxtUserInput.Text = ""
        ScrollChatToBottom()

        ' This empty AI bubble is a placeholder that is filled once the reply arrives.
        aiBubble = New ChatBubble("", DateTime.Now, BubbleType.AI, bubbleWidth)
        aiBubble.Dock = DockStyle.Bottom
        PanelChat.Controls.Add(aiBubble)
        ScrollChatToBottom()

        ' The preamble is prepended when there is no conversation id or the server does not report
        ' the id as existing.
        If ChatConversationId <> "" Then
            Dim conversationExists As Boolean = Await ConversationExistsAsync(ChatConversationId, CustomBridgitDisp.APIKey)
            If Not conversationExists Then
                Dim preamble As String = GetConversationPreamble()
                userInput = preamble & userInput
            End If
        Else
            Dim newPreamble As String = GetConversationPreamble()
            userInput = newPreamble & userInput
        End If

        Dim response = Await GetNorvaVelAIResponseAsync(userInput)
        Dim responseText As String = response.Item1
        Dim referenceLinks As List(Of ChatBubble.ReferenceLink) = response.Item2
        ' Reference links are appended to the response text as well as shown as buttons.
        If referenceLinks.Count > 0 Then
            responseText &= ""
            For Each link As ChatBubble.ReferenceLink In referenceLinks
                responseText &= String.Format("", link.Url, link.Title) & ""
            Next
        End If
        If referenceLinks Is Nothing Then referenceLinks = New List(Of ChatBubble.ReferenceLink)()

        Try
            ' Save errors are swallowed so that the reply is still displayed.
            SaveChatConversation(New BridgitChatConversation With {
                .Prompt = originalPrompt,
                .ID = ChatConversationId,
                .Response = responseText
            })
        Catch ex As Exception
        End Try

        If aiBubble IsNot Nothing Then
            aiBubble.SetMessage(responseText)
            aiBubble.AddReferenceLinkButtons(referenceLinks)
            ScrollChatToBottom()
        End If
        RefreshChatHistory()
    End Function

End Class


End Namespace
