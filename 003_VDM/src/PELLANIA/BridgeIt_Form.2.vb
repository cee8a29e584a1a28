' Loads the chat "disposition" (model name, token and sampling settings, API key, name), either
' from application settings for the default entry or by XML-deserializing a per-name file in a
' disposition folder under the chat history directory. The disposition combo's EditValueChanged
' handler does one of three jobs, depending on the tickchange and tickedit flags: delete a saved
' disposition, edit or rename one, or load the newly selected one and re-save the chat log. Other
' handlers resize chat bubbles to the panel width and clear conversation state on close. Option
' Compare Text makes the string = and <> comparisons here case-insensitive.
Option Compare Text
Imports System.IO
Imports System.Net.Http
Imports System.Xml.Serialization
Imports DevExpress.XtraEditors.ViewInfo
Imports PELLANIA.BridgitChat
Imports DevExpress.XtraEditors
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.Common
Imports DevExpress.XtraBars.Docking
Imports System.Xml
Imports DevExpress.XtraEditors.Controls

Namespace PELLANIA
Partial Public Class BridgeIt_Form
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Chat table that is written, with its schema, to the chat log file whenever the selected
    ''' disposition changes.
    ''' </summary>
    Dim _DT As DataTable
    Dim APIKey As String
    ''' <summary>
    ''' Message dictionaries for the conversation; emptied when the form closes.
    ''' </summary>
    Dim _Messages As List(Of Dictionary(Of String, String))
    Dim Bridgit_Disposition As BridgitDisposition
    ''' <summary>
    ''' When set, the next EditValueChanged offers to delete the chosen disposition instead of
    ''' loading it; the handler clears it immediately.
    ''' </summary>
    Dim tickchange As Boolean
    ''' <summary>
    ''' When set, the next EditValueChanged opens the selected disposition for editing; it is
    ''' checked only if tickchange is not set.
    ''' </summary>
    Dim tickedit As Boolean
    Dim _ThreadID As String
    ''' <summary>
    ''' Replaces Bridgit_Disposition with a new instance. The default name is built from My.Settings
    ''' values, and any other name is read from the XML file named after the combo's value. Unlike
    ''' the plain selection branch, this does not check that the file exists.
    ''' </summary>
    Private Sub SetDisposition()
        Bridgit_Disposition = New BridgitDisposition
        If CmbDisposition.EditValue = My.Resources.Default_Disposition Then
            Bridgit_Disposition.APIKey = My.Settings.Bridgit_APIKey
            Bridgit_Disposition.Content = My.Settings.Bridgit_Content
            Bridgit_Disposition.temperature = My.Settings.Bridgit_temperature
            Bridgit_Disposition._stop = My.Settings.Bridgit_stop
            Bridgit_Disposition.frequency_penalty = My.Settings.Bridgit_frequency_penalty
            Bridgit_Disposition.logit_bias = My.Settings.Bridgit_logit_bias
            Bridgit_Disposition.MaxMessages = My.Settings.Bridgit_MaxMessages

            Bridgit_Disposition.max_tokens = My.Settings.Bridgit_max_tokens
            Bridgit_Disposition.model = My.Settings.Bridgit_model
            Bridgit_Disposition.Name = My.Resources.Default_Disposition
            Bridgit_Disposition.presence_penalty = My.Settings.Bridgit_presence_penalty
            Bridgit_Disposition.user = My.Settings.Bridgit_user
            Bridgit_Disposition.top_p = My.Settings.Bridgit_top_p
        Else
            Dim serializer As New XmlSerializer(GetType(BridgitDisposition))
            ' The path is plain concatenation of directory, folder, name and extension, so the
            ' settings and resources must supply their own separators.
            Dim xml As String = File.ReadAllText(My.Settings.BridgitChatHistoryDirectory & My.Resources.Disposition_Folder & CmbDisposition.EditValue & My.Resources.File_of_XMLType)
            Dim reader As New StringReader(xml)
            Bridgit_Disposition = CType(serializer.Deserialize(reader), BridgitDisposition)
        End If

    End Sub

    ''' <summary>
    ''' Each flag is reset before its branch runs, so a flag affects only one value change. Setting
    ''' EditValue back to the default inside this handler raises the event again; with both flags
    ''' already false, that nested call takes the plain selection branch and loads the default
    ''' settings.
    ''' </summary>
    Private Sub CmbDisposition_EditValueChanged(sender As Object, e As EventArgs) Handles CmbDisposition.EditValueChanged
        If tickchange Then
            tickchange = False
            ' The default disposition has no file, so it can never be deleted.
            If Not (CmbDisposition.EditValue = My.Resources.Default_Disposition) Then
                Dim dlg As New PELLANIAYesNoMessageBox
                dlg.LabelControl1.Text = My.Resources.Delete_Bridgit_Disposition_Question
                dlg.YesNoType = PELLANIAYesNoMessageBox.PELLANIAYesNoMessageBoxEnum.YesNo_YesNo
                dlg.ShowDialog()
                If dlg.Response = "Yes" Then
                    File.Delete(My.Settings.BridgitChatHistoryDirectory & My.Resources.Disposition_Folder & CmbDisposition.EditValue & My.Resources.File_of_XMLType)
                    CmbDisposition.Properties.Items.RemoveAt(CmbDisposition.SelectedIndex)
                    CmbDisposition.EditValue = My.Resources.Default_Disposition
                End If
            End If
        ElseIf tickedit Then
            tickedit = False
            ' Clearing the chat-history selection means that no chat log is tied to the
            ' disposition being edited.
            AccordionChatHistory.SelectedElement = Nothing
            If Not (CmbDisposition.EditValue = My.Resources.Default_Disposition) Then
                SetDisposition()
                Dim tempname As String = Bridgit_Disposition.Name
                Dim dlg As New BridgitDisposition_Form
                dlg.BridgitDisp = Bridgit_Disposition
                Dim result As DialogResult = dlg.ShowDialog()
                If dlg.Canceled = False Then
                    ' This is a case-insensitive comparison, so a change only in letter case does
                    ' not move the file or replace the list entry.
                    If tempname <> dlg.BridgitDisp.Name Then
                        ' The index is saved before RemoveAt so that the renamed entry goes back
                        ' into the same position in the list.
                        Dim selindex = CmbDisposition.SelectedIndex
                        ' file rename
                        File.Move(My.Settings.BridgitChatHistoryDirectory & My.Resources.Disposition_Folder & tempname & My.Resources.File_of_XMLType, My.Settings.BridgitChatHistoryDirectory & My.Resources.Disposition_Folder & dlg.BridgitDisp.Name & My.Resources.File_of_XMLType)
                        ' cmbdisposition list remove
                        CmbDisposition.Properties.Items.RemoveAt(CmbDisposition.SelectedIndex)
                        ' cmbdisposition list insert
                        CmbDisposition.Properties.Items.Insert(selindex, Bridgit_Disposition.Name)
                    End If
                    Dim serializer As New XmlSerializer(GetType(BridgitDisposition))
                    Dim stringWriter As New StringWriter()
                    serializer.Serialize(stringWriter, dlg.BridgitDisp)
                    Dim xmlObj As String = stringWriter.ToString()
                    ' The folder may not exist yet, so it is created before the StreamWriter opens
                    ' a file inside it.
                    If Not Directory.Exists(My.Settings.BridgitChatHistoryDirectory & My.Resources.Disposition_Folder) Then
                        Directory.CreateDirectory(My.Settings.BridgitChatHistoryDirectory & My.Resources.Disposition_Folder)
                    End If
                    ' This StreamWriter constructor overwrites any existing file, so the edited
                    ' disposition replaces its saved copy under the new name.
                    Using writer As StreamWriter = New StreamWriter(My.Settings.BridgitChatHistoryDirectory & My.Resources.Disposition_Folder & dlg.BridgitDisp.Name & My.Resources.File_of_XMLType)
                        writer.Write(xmlObj)

                    End Using
                End If

            End If
        Else ' change index
            Bridgit_Disposition = New BridgitDisposition
            If CmbDisposition.EditValue = My.Resources.Default_Disposition Then
                Bridgit_Disposition.APIKey = My.Settings.Bridgit_APIKey
                Bridgit_Disposition.Content = My.Settings.Bridgit_Content
                Bridgit_Disposition.temperature = My.Settings.Bridgit_temperature
                Bridgit_Disposition._stop = My.Settings.Bridgit_stop
                Bridgit_Disposition.frequency_penalty = My.Settings.Bridgit_frequency_penalty
                Bridgit_Disposition.logit_bias = My.Settings.Bridgit_logit_bias
                Bridgit_Disposition.MaxMessages = My.Settings.Bridgit_MaxMessages

                Bridgit_Disposition.max_tokens = My.Settings.Bridgit_max_tokens
                Bridgit_Disposition.model = My.Settings.Bridgit_model
                Bridgit_Disposition.Name = My.Resources.Default_Disposition
                Bridgit_Disposition.presence_penalty = My.Settings.Bridgit_presence_penalty
                Bridgit_Disposition.user = My.Settings.Bridgit_user
                Bridgit_Disposition.top_p = My.Settings.Bridgit_top_p
            Else
                ' If a listed disposition has no file, the selection falls back to the default.
                ' That re-raises this event, which then loads the settings-based disposition.
                If IO.File.Exists(My.Settings.BridgitChatHistoryDirectory & My.Resources.Disposition_Folder & CmbDisposition.EditValue & My.Resources.File_of_XMLType) Then
                    Dim serializer As New XmlSerializer(GetType(BridgitDisposition))
                    Dim xml As String = File.ReadAllText(My.Settings.BridgitChatHistoryDirectory & My.Resources.Disposition_Folder & CmbDisposition.EditValue & My.Resources.File_of_XMLType)
                    Dim reader As New StringReader(xml)
                    Bridgit_Disposition = CType(serializer.Deserialize(reader), BridgitDisposition)
                Else
                    CmbDisposition.EditValue = My.Resources.Default_Disposition
                End If
            End If
            Try
                If _DT IsNot Nothing Then
                    ' The table name records which disposition the saved chat log was using.
                    _DT.TableName = CmbDisposition.EditValue

                    ' Any exception here is swallowed so that the selection change still
                    ' completes. This includes the case where no accordion element is selected, so
                    ' SelectedElement is Nothing.
                    _DT.WriteXml(My.Settings.BridgitChatHistoryDirectory & AccordionChatHistory.SelectedElement.Text & My.Resources.Chat_Log_File_of_XMLType, XmlWriteMode.WriteSchema)
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub PanelChatResized()
        ' Each bubble is 90% of Panel1's client width plus 82 pixels. For example, a width of 500
        ' gives CInt(450) = 450, so each bubble is 532 wide.
        Dim size = CInt(SplitContainerControl1.Panel1.ClientSize.Width * 0.9)
        For Each cb As ChatBubble In PanelChat.Controls.OfType(Of ChatBubble)
            cb.SuspendLayout()
            cb.Width = size + 82
            cb.ResumeLayout()
        Next
    End Sub

    Private Sub BridgeIt_Form_Resize(sender As Object, e As EventArgs) Handles Me.Resize

        PanelChatResized()
    End Sub

    Public Sub ResetConversation()
        _ThreadID = Nothing
    End Sub

    ''' <summary>
    ''' The scroll position is set to the vertical maximum, and WinForms clamps it to the scrollable
    ''' range, which leaves the newest bubble in view.
    ''' </summary>
    Private Sub ScrollPanelChatToBottom()
        PanelChat.AutoScrollPosition = New Point(0, PanelChat.VerticalScroll.Maximum)
    End Sub

    Private Sub BridgeIt_Form_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Clearing the thread ID, the chat bubbles and the message list means that nothing from
        ' this conversation is carried into a later one.
        _ThreadID = ""
        PanelChat.Controls.Clear()
        _Messages.Clear()


    End Sub

    ''' <summary>
    ''' Holds a prompt, its ID and its response as plain string properties.
    ''' </summary>
    Private Class ChatRecord
        Public Property Prompt As String
        Public Property ID As String
        Public Property Response As String
    End Class

End Class

End Namespace
