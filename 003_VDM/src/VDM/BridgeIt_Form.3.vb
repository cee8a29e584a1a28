' Option Compare Text makes every string comparison in this file case-insensitive, including the
' table-name test when history loads. The code rebuilds a saved conversation from an XML file
' named after the selected history element. It appends each new exchange to that file and turns
' the newest rows into a prompt context capped by the current disposition. It also sends on Enter,
' records microphone audio for a web transcription call, and saves new dispositions as XML.
' ChatHistoryDatatable is shared by the load, append and context methods, and it only exists after
' RefreshChatHistoryDatatable has run.
Option Compare Text

Imports System.ComponentModel
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Xml.Serialization
Imports DevExpress.Utils
Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports Newtonsoft.Json.Linq
Imports NAudio.Wave

Namespace VDM
Partial Public Class BridgeIt_Form
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private _messages As BindingList(Of BridgitChat)
    ''' <summary>
    ''' Columns are used by position: 0 is the prompt, 1 the ID and 2 the response.
    ''' </summary>
    Private ChatHistoryDatatable As DataTable
    ''' <summary>
    ''' Set while Shift is held in TxtUserInput, so that Enter can tell a send from Shift+Enter.
    ''' </summary>
    Private ShiftKeyDown As Boolean
    Private AutoClickBtnSend As Boolean
    Private IsListening As Boolean
    ''' <summary>
    ''' Only MaxMessages is read here, to cap how much history ConversationXML returns.
    ''' </summary>
    Private CurrentDisposition As BridgitDisposition
    ''' <summary>
    ''' After a load, this holds the ID column of the last row that had a prompt.
    ''' </summary>
    Private LastChatResponse As String

    Private Sub RefreshChatHistoryDatatable()
        ' A new three-column table is built first, so the Catch block still has a table to name
        ' when the file is missing or unreadable.
        ChatHistoryDatatable = New DataTable(clsVDMLib.GetText(11433))
        Dim clm1 As DataColumn = ChatHistoryDatatable.Columns.Add(clsVDMLib.GetText(12780))
        ChatHistoryDatatable.Columns.Add(clsVDMLib.GetText(12793))
        Dim clm3 As DataColumn = ChatHistoryDatatable.Columns.Add(clsVDMLib.GetText(12798))

        Me._messages.Clear()

        Dim msgcount As Integer = 0
        Try
            Dim ds As New DataSet
            ' The path is the history directory plus the selected element's text plus a fixed
            ' suffix. With no selection, or no such file, this throws and control goes straight to
            ' the Catch block.
            Dim ReadXml = ds.ReadXml(General.BridgitChatHistoryDirectory & DirectCast(Me.AccordionChatHistory.SelectedElement, AccordionControlElement).Text & clsVDMLib.GetText(12286))

            ChatHistoryDatatable = ds.Tables(0)

            ' If the stored table name matches this text in any case, the table takes the name of
            ' the current disposition instead.
            If ChatHistoryDatatable.TableName = clsVDMLib.GetText(12815) Then ChatHistoryDatatable.TableName = Me.CmbDisposition.EditValue

            For Each row As DataRow In ChatHistoryDatatable.Rows
                ' Rows with an empty prompt add no bubbles and do not update LastChatResponse.
                If String.IsNullOrEmpty(row(0).ToString) = False Then
                    ' Bubbles take 90% of the left panel's client width, so a 500-pixel panel
                    ' gives 450-pixel bubbles.
                    Dim BubbleWidth As Integer = (Me.SplitContainerControl1.Panel1.ClientSize.Width * 0.9)
                    Dim UserBubble As VDM.BridgitChat.ChatBubble = Nothing
                    Dim AIBubble As VDM.BridgitChat.ChatBubble = Nothing
                    UserBubble = New VDM.BridgitChat.ChatBubble(row(0).ToString, DateTime.Now, BubbleType.User, BubbleWidth)
                    ' A control added later is docked closer to the bottom edge, so each prompt,
                    ' spacer and response stacks below the previous exchange.
                    UserBubble.Dock = DockStyle.Bottom
                    PanelChat.Controls.Add(UserBubble)

                    ' Runs the panel's layout pass before the user bubble refreshes its own
                    ' layout.
                    PanelChat.PerformLayout()
                    UserBubble.RefreshLayout()

                    ' A borderless 4-pixel gap separates the prompt bubble from its response.
                    Dim pnlSpacer As New PanelControl
                    pnlSpacer.Height = 4
                    pnlSpacer.BorderStyle = BorderStyles.NoBorder
                    pnlSpacer.Dock = DockStyle.Bottom
                    PanelChat.Controls.Add(pnlSpacer)

                    AIBubble = New VDM.BridgitChat.ChatBubble(row(2).ToString, DateTime.Now, BubbleType.AI, BubbleWidth)
                    AIBubble.Dock = DockStyle.Bottom
                    PanelChat.Controls.Add(AIBubble)

                    RefreshChatLayout()
                    If AIBubble IsNot Nothing Then
                        RefreshChatLayout()
                    End If

                    Dim Links As New List(Of VDM.BridgitChat.ChatBubble.ReferenceLink)
                    ' Group 1 of each match becomes the link title and group 2 the URL. Case is
                    ' ignored.
                    Dim referencePattern = New Regex(clsVDMLib.GetText(12838), RegexOptions.IgnoreCase)

                    For Each match As Match In referencePattern.Matches(row(2))
                        Links.Add(New VDM.BridgitChat.ChatBubble.ReferenceLink() With {
                                                .Title = match.Groups(1).Value,
                                                .Url = match.Groups(2).Value
                                                })
                    Next
                    ' Link buttons are added only when the response held at least one reference.
                    If Links.Count > 0 Then
                        AIBubble.AddReferenceLinkButtons(Links)
                    End If
                    LastChatResponse = row(1).ToString
                End If
            Next
            ' This selects the disposition named by the loaded table, which may be the renamed
            ' one.
            Me.CmbDisposition.EditValue = ChatHistoryDatatable.TableName
            BarStaticItemTokens.Caption = ""
            Me.AccordionChatHistory.Enabled = True
            LoadChatHistoryMessages()
        Catch ex As Exception
            ' On failure, bubbles already added stay in place, and the table is labelled with the
            ' current disposition so that new rows still save under it.
            ChatHistoryDatatable.TableName = Me.CmbDisposition.EditValue
            Me.AccordionChatHistory.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Returns plain text, newest exchange first: prompt, separator, response and separator for
    ''' each row. The count is tested after each append, so MaxMessages + 1 exchanges are returned.
    ''' For example, with MaxMessages 2 and five rows, rows 5, 4 and 3 are included. Any exception
    ''' gives an empty string.
    ''' </summary>
    Private Function ConversationXML() As String
        Try
            Dim rtnList As List(Of BridgitChat) = New List(Of BridgitChat)
            If ChatHistoryDatatable.Rows.Count > 0 Then
                For Each row In ChatHistoryDatatable.Rows
                    rtnList.Add(New BridgitChat With {.Prompt = row(0), .ID = row(1), .Response = row(2)})
                Next
            End If
            ' Reversing puts the newest rows first, so the cap drops the oldest exchanges.
            rtnList.Reverse()
            Dim count As Integer = 0
            Dim convo As String = ""
            For Each reply In rtnList
                convo = convo & reply.Prompt & clsVDMLib.GetText(12905) & reply.Response & clsVDMLib.GetText(12905)

                count += 1
                If count > CurrentDisposition.MaxMessages Then
                    Exit For
                End If
            Next
            Return convo
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Adds the exchange in column order and then rewrites the whole history file. Both the table
    ''' and a selected history element must already exist.
    ''' </summary>
    Private Sub AddToMessageList(ByVal chat As BridgitChat)
        Dim row = ChatHistoryDatatable.NewRow()

        row.ItemArray = {chat.Prompt, chat.ID, chat.Response}
        ChatHistoryDatatable.Rows.Add(row)
        ' Writing the schema lets ReadXml restore the same columns and table name on the next
        ' load.
        ChatHistoryDatatable.WriteXml(General.BridgitChatHistoryDirectory & DirectCast(Me.AccordionChatHistory.SelectedElement, AccordionControlElement).Text & clsVDMLib.GetText(12286), XmlWriteMode.WriteSchema)
    End Sub

    Private Sub TxtUserInput_KeyDown(sender As Object, e As KeyEventArgs) Handles TxtUserInput.KeyDown
        If e.KeyCode = Keys.ShiftKey Then
            ShiftKeyDown = True
        End If
        If e.KeyCode = Keys.Enter Then
            ' This parses as (ShiftKeyDown = True) = False, which is true only when Shift is not
            ' held. So plain Enter sends, while Shift+Enter does not.
            If ShiftKeyDown = True = False Then
                BtnSendInput.PerformClick()
            End If

        End If
    End Sub

    Private Sub TxtUserInput_KeyUp(sender As Object, e As KeyEventArgs) Handles TxtUserInput.KeyUp
        If e.KeyCode = Keys.ShiftKey Then ShiftKeyDown = False
    End Sub

    ''' <summary>
    ''' When the pointer is over the selected element and AutoClickBtnSend is set, its first context
    ''' button uses Auto visibility. Over any other element, that button is always shown. Errors,
    ''' such as an element without context buttons, are ignored.
    ''' </summary>
    Private Sub AccordionChatHistory_MouseMove(sender As Object, e As MouseEventArgs) Handles AccordionChatHistory.MouseMove
        Try
            Dim ai As AccordionControlHitInfo = Me.AccordionChatHistory.CalcHitInfo(e.Location)
            If ai.HitTest = AccordionControlHitTest.Item Then
                Dim ItemInfo As DevExpress.XtraBars.Navigation.AccordionItemViewInfo = ai.ItemInfo
                If ItemInfo.Element Is Me.AccordionChatHistory.SelectedElement Then
                    If AutoClickBtnSend = True Then
                        ItemInfo.Element.ContextButtons(0).Visibility = ContextItemVisibility.Auto
                    Else
                        ItemInfo.Element.ContextButtons(0).Visibility = ContextItemVisibility.Visible

                    End If

                Else
                    ItemInfo.Element.ContextButtons(0).Visibility = ContextItemVisibility.Visible

                End If

            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Blocks the calling thread while recording and uploading, and returns the trimmed
    ''' transcription text.
    ''' </summary>
    Public Function transcribe_speech() As String
        Event_Log(Event_Log_Name, Event_Log_Source, clsVDMLib.GetText(12910), False, clsVDMLib.GetText(12945), clsVDMLib.GetText(12980), 11778, Connections.ReturnConnection(Connections.SelectedConnection))

        ' The microphone audio goes to a temporary WAV file, which is deleted once read.
        Dim filePath As String = Path.GetTempFileName()
        ' Create a WaveInEvent instance
        Using waveIn As New WaveInEvent()
            ' Create a WaveFileWriter object
            Using fileWriter As New WaveFileWriter(filePath, waveIn.WaveFormat)
                Dim cancelTime As DateTime = DateTime.Now

                Dim maxRecordingLengthSeconds = 300

                Dim moveOnAfterSilence = TimeSpan.FromSeconds(3.0)

                Dim isRecording As Boolean = True

                ' Each audio buffer is appended to the WAV file as NAudio delivers it.
                AddHandler waveIn.DataAvailable, Sub(sender, e)
                                                     ' Write buffer to file
                                                     fileWriter.Write(e.Buffer, 0, e.BytesRecorded)
                                                 End Sub

                waveIn.StartRecording()

                ' The loop polls every 100 ms and stops only after 300 seconds from cancelTime, so
                ' the recording always lasts that long.
                While isRecording
                    Thread.Sleep(100)
                    If (DateTime.Now - cancelTime).TotalSeconds >= maxRecordingLengthSeconds Then isRecording = False
                End While
                ' Recording stops before the writer is disposed, so the WAV header is completed
                ' before the file is read back.
                waveIn.StopRecording()
            End Using

        End Using

        Dim httpClient = New HttpClient()
        httpClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue(clsVDMLib.GetText(11553), General.Bridgit_APIKey)

        Dim fileContent = File.ReadAllBytes(filePath)
        ' The file is deleted right after reading, before the upload, so a failed request leaves
        ' no temporary file behind.
        File.Delete(filePath)

        Dim boundary = New MultipartFormDataContent()

        Dim audioContent = New ByteArrayContent(fileContent)

        audioContent.Headers.ContentType = New MediaTypeHeaderValue(clsVDMLib.GetText(12989))

        boundary.Add(audioContent, clsVDMLib.GetText(13012), clsVDMLib.GetText(13021))

        boundary.Add(New StringContent(clsVDMLib.GetText(13040)), clsVDMLib.GetText(11727))

        ' .Result blocks until the post completes.
        Dim response = httpClient.PostAsync(clsVDMLib.GetText(13059), boundary).Result

        Dim responseContent = response.Content.ReadAsStringAsync().Result

        ' A body that is not JSON makes Parse throw, and the exception reaches the caller.
        Dim transcriptionResponse = JObject.Parse(responseContent)
        ' If the key is absent, ?. ends the chain and the method returns Nothing.
        Dim transcription As String = transcriptionResponse(clsVDMLib.GetText(13152))?.ToString().Trim()
        ' A failed status is logged with the response body, but the method still returns whatever
        ' was parsed.
        If response.IsSuccessStatusCode = False Then Event_Log(Event_Log_Name, Event_Log_Source, clsVDMLib.GetText(13161) & responseContent, False, clsVDMLib.GetText(12945), clsVDMLib.GetText(1749), 11778, Connections.ReturnConnection(Connections.SelectedConnection))

        Return transcription

    End Function

    ''' <summary>
    ''' Runs on every click: it swaps in the stop button and sets IsListening.
    ''' </summary>
    Private Sub BtnListen_DoubleClick(sender As Object, e As EventArgs) Handles BtnListen.Click

        BtnListen.Visible = False
        BtnStopListening.Visible = True
        BtnStopListening.BringToFront()

        IsListening = True

    End Sub

    ''' <summary>
    ''' Restores the listen button and clears IsListening.
    ''' </summary>
    Private Sub BtnStopListening_DoubleClick(sender As Object, e As EventArgs) Handles BtnStopListening.Click

        BtnListen.Visible = True

        BtnStopListening.Visible = False

        BtnStopListening.SendToBack()

        IsListening = False

    End Sub

    ''' <summary>
    ''' Only the Plus button acts. It opens the disposition dialog filled with the General defaults
    ''' and saves the result unless the dialog was canceled.
    ''' </summary>
    Private Sub CmbDisposition_ButtonClick(sender As Object, e As ButtonPressedEventArgs) Handles CmbDisposition.ButtonClick
        Dim newTableName = ""
        Select Case e.Button.Kind

            Case DevExpress.XtraEditors.Controls.ButtonPredefines.Plus
                Dim DispositionForm As New BridgitDisposition_Form

                DispositionForm.BridgitDisp.APIKey = General.Bridgit_APIKey
                DispositionForm.BridgitDisp.Content = General.Bridgit_Content
                DispositionForm.BridgitDisp.temperature = General.Bridgit_temperature
                DispositionForm.BridgitDisp._stop = General.Bridgit_stop
                DispositionForm.BridgitDisp.frequency_penalty = General.Bridgit_frequency_penalty
                DispositionForm.BridgitDisp.logit_bias = General.Bridgit_logit_bias
                DispositionForm.BridgitDisp.MaxMessages = General.Bridgit_MaxMessages
                DispositionForm.BridgitDisp.max_tokens = General.Bridgit_max_tokens
                DispositionForm.BridgitDisp.model = General.Bridgit_model
                DispositionForm.BridgitDisp.presence_penalty = General.Bridgit_presence_penalty
                DispositionForm.BridgitDisp.user = General.Bridgit_user
                DispositionForm.BridgitDisp.top_p = General.Bridgit_top_p

                Dim rtn = DispositionForm.ShowDialog

                If DispositionForm.Canceled = False Then

                    Dim xmlSerializer As New XmlSerializer(GetType(BridgitDisposition))

                    Dim strWriter As New StringWriter

                    ' The API key is encrypted before serializing. The key argument includes the
                    ' machine name, so the saved value is tied to this machine's name.
                    DispositionForm.BridgitDisp.APIKey = Encrypt_Text_Tripple(DispositionForm.BridgitDisp.APIKey, Environment.MachineName & clsVDMLib.GetText(11528))

                    xmlSerializer.Serialize(strWriter, DispositionForm.BridgitDisp)

                    Dim pXML As String = strWriter.ToString()

                    If Directory.Exists(String.Concat(General.BridgitChatHistoryDirectory, clsVDMLib.GetText(11448))) = False Then Dim DI = Directory.CreateDirectory(String.Concat(General.BridgitChatHistoryDirectory, clsVDMLib.GetText(11448)))

                    ' The file is named after the disposition, and an existing file with that name
                    ' is overwritten.
                    Using xmlwriter As StreamWriter = New StreamWriter(General.BridgitChatHistoryDirectory & clsVDMLib.GetText(11448) & DispositionForm.BridgitDisp.Name & clsVDMLib.GetText(13210))
                        xmlwriter.Write(pXML)
                    End Using
                    ' The name is added to the combo even if it is already listed there, and it is
                    ' then selected.
                    Dim loc = CmbDisposition.Properties.Items.Add(DispositionForm.BridgitDisp.Name)
                    AccordionChatHistory.SelectedElement = Nothing
                    CmbDisposition.EditValue = DispositionForm.BridgitDisp.Name

                End If
        End Select

    End Sub

End Class
End Namespace
