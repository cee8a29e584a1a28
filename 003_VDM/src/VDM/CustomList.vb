' A dialog for editing a list of values. The caller sets ListValue (comma-separated) and
' FieldDataType, shows the form, then reads ListValue back. On load, ListValue is split into list
' box items. Typing, pasting or clicking Add splits the text box content on commas and appends
' each piece. On Finish or any close, the items are joined back into ListValue in a format chosen
' by FieldDataType.
Option Compare Text
Namespace VDM
Public Class CustomList
    Public ListValue As String
    Public FieldDataType As Integer
    Dim isManualClose As Boolean = True

    Private Sub CustomList_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Line breaks are stripped before splitting, so "a,b" CR LF ",c" becomes "a,b,c" and gives
        ' three items. Split keeps empty pieces, so "a,,b" also adds an empty item.
        If ListValue <> "" Then
            ListValue = ListValue.Replace(ChrW(13), "")
            ListValue = ListValue.Replace(ChrW(10), "")
            ListValue = ListValue.Replace(vbCrLf, "")
            Dim Result() As String = Split(ListValue, ",", , vbTextCompare)
            For i = 0 To Result.Count - 1
                LstItems.Items.Add(Result(i))
            Next
        End If
        TxtItems.Focus()
    End Sub

    Private Sub TxtItems_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TxtItems.KeyPress
        ' Character 13 is the Enter key, which commits the typed text the same way the Add button
        ' does.
        If Asc(e.KeyChar) = 13 Then
            If TxtItems.Text <> "" Then
                ' This local hides the field, so typing never changes ListValue. ListValue is
                ' rebuilt only on Finish or close.
                Dim ListValue As String = TxtItems.Text
                ListValue = ListValue.Replace(ChrW(13), "")
                ListValue = ListValue.Replace(ChrW(10), "")
                ListValue = ListValue.Replace(vbCrLf, "")
                Dim Result() As String = Split(ListValue, ",", , vbTextCompare)
                For i = 0 To Result.Count - 1
                    LstItems.Items.Add(Result(i))
                Next
            End If
            TxtItems.Text = ""
            TxtItems.Focus()
            ' Selects the newest item. When the list is empty this is -1, which clears the
            ' selection.
            LstItems.SelectedIndex = LstItems.Items.Count - 1
        End If

    End Sub

    Private Sub BtnAddItems_Click(sender As Object, e As EventArgs) Handles BtnAddItems.Click
        If TxtItems.Text <> "" Then
            Dim ListValue As String = TxtItems.Text
            ListValue = ListValue.Replace(ChrW(13), "")
            ListValue = ListValue.Replace(ChrW(10), "")
            ListValue = ListValue.Replace(vbCrLf, "")
            Dim Result() As String = Split(ListValue, ",", , vbTextCompare)
            For i = 0 To Result.Count - 1
                LstItems.Items.Add(Result(i))
            Next
        End If
        TxtItems.Text = ""
        TxtItems.Focus()
        LstItems.SelectedIndex = LstItems.Items.Count - 1
    End Sub

    Private Sub BtnFinish_Click(sender As Object, e As EventArgs) Handles BtnFinish.Click
        ListValue = ""
        ' The String case and the Else case both produce the comma-joined form.
        Select Case FieldDataType
            Case VdmDatafieldTypeEnum.Key, VdmDatafieldTypeEnum.ForeignKey, VdmDatafieldTypeEnum.ForeignKeyString
                ListValue = GetKeyValueList()
            Case VdmDatafieldTypeEnum.String
                ListValue = GetStringList()
            Case Else
                ListValue = GetStringList()
        End Select
        isManualClose = False
        Me.Close()
    End Sub
    ''' <summary>
    ''' Wraps every item in carriage returns and separates items with CR LF. Items "1","2" give CR
    ''' "1" CR LF CR "2" CR, and an empty list gives "".
    ''' </summary>
    Private Function GetKeyValueList()
        Dim ListValue As String = ""
        For i = 0 To LstItems.Items.Count - 1
            If i = LstItems.Items.Count - 1 Then
                ListValue &= ChrW(13) & LstItems.Items(i).ToString & ChrW(13)
            Else
                ListValue &= ChrW(13) & LstItems.Items(i).ToString & vbCrLf
            End If
        Next
        Return ListValue
    End Function
    ''' <summary>
    ''' Joins the items with commas and no trailing comma. Items "a","b" give "a,b", and an empty
    ''' list gives "".
    ''' </summary>
    Private Function GetStringList()
        Dim ListValue As String = ""
        For i = 0 To LstItems.Items.Count - 1
            If i = LstItems.Items.Count - 1 Then
                ListValue &= LstItems.Items(i).ToString
            Else
                ListValue &= LstItems.Items(i).ToString & ","
            End If
        Next
        Return ListValue
    End Function

    Private Sub TxtItems_KeyDown(sender As Object, e As KeyEventArgs) Handles TxtItems.KeyDown
        If e.Modifiers = Keys.Control AndAlso e.KeyCode = Keys.V Then
            e.SuppressKeyPress = True ' Prevents the default paste

            Dim clipboardText As String = Clipboard.GetText(TextDataFormat.Text)
            ' Multi-line clipboard text makes each line one item, so commas inside a line are
            ' removed. For example, "x" CRLF "y,z" CRLF becomes "x" CR "yz" CR, then "x,yz,", then
            ' "x,yz" after the trailing comma is trimmed. Single-line text keeps its commas as
            ' item separators.
            If clipboardText.Contains(ChrW(13)) Then
                clipboardText = clipboardText.Replace(vbCrLf, ChrW(13))
                clipboardText = clipboardText.Replace(ChrW(10), "")
                clipboardText = clipboardText.Replace(vbCrLf, "")
                clipboardText = clipboardText.Replace(",", "")
                clipboardText = clipboardText.Replace(ChrW(13), ",")
            Else
                clipboardText = clipboardText.Replace(ChrW(13), "")
                clipboardText = clipboardText.Replace(ChrW(10), "")
                clipboardText = clipboardText.Replace(vbCrLf, "")
            End If
            If clipboardText.EndsWith(",") Then
                clipboardText = clipboardText.Substring(0, clipboardText.Length - 1)
            End If
            TxtItems.Text = clipboardText
            ' Hands off to the Add path, which splits on commas, appends the items and clears the
            ' text box.
            BtnAddItems.PerformClick()

        End If
    End Sub


    Private Sub LstItems_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles LstItems.MouseDoubleClick
        ' Walks backwards because each removal shrinks SelectedItems, and a forward index would
        ' skip entries.
        For i = LstItems.SelectedItems.Count - 1 To 0 Step -1
            LstItems.Items.Remove(LstItems.SelectedItems(i))
        Next
    End Sub

    Private Sub BtnAddItems_Paint(sender As Object, e As PaintEventArgs) Handles BtnAddItems.Paint
    End Sub

    Private Sub BtnClear_Click(sender As Object, e As EventArgs) Handles BtnClear.Click
        LstItems.Items.Clear()
        TxtItems.Text = ""
    End Sub

    Private Sub BtnPaste_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPaste.ItemClick
        ' Same conversion as the Ctrl+V handler, started from the bar item instead of the
        ' keyboard.
        Dim clipboardText As String = Clipboard.GetText(TextDataFormat.Text)
        If clipboardText.Contains(ChrW(13)) Then
            clipboardText = clipboardText.Replace(vbCrLf, ChrW(13))
            clipboardText = clipboardText.Replace(ChrW(10), "")
            clipboardText = clipboardText.Replace(vbCrLf, "")
            clipboardText = clipboardText.Replace(",", "")
            clipboardText = clipboardText.Replace(ChrW(13), ",")
        Else
            clipboardText = clipboardText.Replace(ChrW(13), "")
            clipboardText = clipboardText.Replace(ChrW(10), "")
            clipboardText = clipboardText.Replace(vbCrLf, "")
        End If
        If clipboardText.EndsWith(",") Then
            clipboardText = clipboardText.Substring(0, clipboardText.Length - 1)
        End If
        TxtItems.Text = clipboardText
        BtnAddItems.PerformClick()

    End Sub

    Private Sub CustomList_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Rebuilds ListValue on every close, including the window close button, so the caller
        ' always gets the current items. After BtnFinish calls Me.Close this runs again and
        ' produces the same value.
        ListValue = ""
        Select Case FieldDataType
            Case VdmDatafieldTypeEnum.Key, VdmDatafieldTypeEnum.ForeignKey, VdmDatafieldTypeEnum.ForeignKeyString
                ListValue = GetKeyValueList()
            Case VdmDatafieldTypeEnum.String
                ListValue = GetStringList()
            Case Else
                ListValue = GetStringList()
        End Select
    End Sub
End Class
End Namespace
