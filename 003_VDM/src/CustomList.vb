' Lets the user build a list of values and hands it back through ListValue as one comma-separated
' string. On load, the incoming ListValue has its parentheses and single quotes stripped, is split
' on commas, and fills the list box. Items can then be added by typing, by pressing Enter, or by
' pasting. Every text entry point runs the same strip-and-split, so the list holds bare values. On
' Finish or on any close, the items are joined again, quoted or unquoted according to
' FieldDataType.
Option Compare Text

Public Class CustomList
    Public ListValue As String
    Public FieldDataType As Integer
    Private ClosedManually As Boolean = True
    Private Sub CustomList_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' For example, "('A','B')" becomes "A,B" after the three replacements, which adds the
        ' items A and B.
        If ListValue <> "" Then
            ListValue = ListValue.Replace("(", "")
            ListValue = ListValue.Replace(")", "")
            ListValue = ListValue.Replace("'", "")
            Dim TempArray As String()
            TempArray = Split(ListValue, ",")
            For i = 0 To TempArray.Count - 1
                LstItems.Items.Add(TempArray(i))
            Next
        End If
        TxtItems.Focus()
    End Sub
    Private Sub TxtItems_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TxtItems.KeyPress
        ' Character 13 is the Enter key, so Enter acts like the Add button. Both paths clear the
        ' box and select the last item, or set the index to -1 when the list is empty.
        If Asc(e.KeyChar) = 13 Then
            If TxtItems.Text <> "" Then
                Dim TempArray As String()
                ' Any empty piece between commas is added as an empty item; for example, "a,,b"
                ' adds three items.
                TempArray = Split(TxtItems.Text.Replace("(", "").Replace(")", "").Replace("'", ""), ",")
                For i = 0 To TempArray.Count - 1
                    LstItems.Items.Add(TempArray(i))
                Next
            End If
            TxtItems.Text = ""
            TxtItems.Focus()
            LstItems.SelectedIndex = LstItems.Items.Count - 1
        End If
    End Sub

    Private Sub BtnAddItems_Click(sender As Object, e As EventArgs) Handles BtnAddItems.Click
        If TxtItems.Text <> "" Then
            Dim TempArray As String()
            TempArray = Split(TxtItems.Text.Replace("(", "").Replace(")", "").Replace("'", ""), ",")
            For i = 0 To TempArray.Count - 1
                LstItems.Items.Add(TempArray(i))
            Next
        End If
        TxtItems.Text = ""
        TxtItems.Focus()
        LstItems.SelectedIndex = LstItems.Items.Count - 1
    End Sub

    Private Sub BtnFinish_Click(sender As Object, e As EventArgs) Handles BtnFinish.Click
        ' FormClosing rebuilds ListValue the same way when Close runs, so the final value is the
        ' same whether the user clicks Finish or closes the window.
        ListValue = ""
        Select Case FieldDataType
            ' Types 1, 2 and 6 get each item wrapped in single quotes, giving 'A','B'. All other
            ' types get plain values such as A,B.
            Case 1, 2, 6 'X & N
                ListValue = SetListString()
            Case 3 'Integer
                ListValue = SetList()
            Case Else
                ListValue = SetList()
        End Select
        ClosedManually = False
        Me.Close()
    End Sub


    ''' <summary>
    ''' Joins the items with commas and wraps each one in single quotes. An empty list returns an
    ''' empty string.
    ''' </summary>
    Private Function SetListString()
        Dim TempValue As String = ""
        For i = 0 To LstItems.Items.Count - 1
            If i = LstItems.Items.Count - 1 Then
                TempValue = TempValue & "'" & LstItems.Items(i).ToString & "'"
            Else
                TempValue = TempValue & "'" & LstItems.Items(i).ToString & "',"
            End If

        Next
        Return TempValue
    End Function
    ''' <summary>
    ''' Works like SetListString but without quotes, so the items A and B produce A,B.
    ''' </summary>
    Private Function SetList()
        Dim TempValue As String = ""
        For i = 0 To LstItems.Items.Count - 1
            If i = LstItems.Items.Count - 1 Then
                TempValue = TempValue & LstItems.Items(i).ToString
            Else
                TempValue = TempValue & LstItems.Items(i).ToString & ","
            End If
        Next
        Return TempValue
    End Function

    Private Sub TxtItems_KeyDown(sender As Object, e As KeyEventArgs) Handles TxtItems.KeyDown
        If e.Modifiers = Keys.Control AndAlso e.KeyCode = Keys.V Then
            ' Suppressing the key press also stops the textbox's own paste, so the clipboard text
            ' is inserted only through the code below.
            e.SuppressKeyPress = True ' Prevent the beep sound

            Dim clipboardText As String = Clipboard.GetText(TextDataFormat.Text)
            ' Multi-line text is treated as one value per line. Commas inside a line are removed,
            ' and then each CRLF becomes a separator. For example, "x,\r\ny\r\n" becomes "x,y,"
            ' and then "x,y". Text that uses LF alone has no CRLF, so it takes the single-line
            ' branch.
            If clipboardText.Contains(vbCrLf) Then
                clipboardText = clipboardText.Replace("(", "")
                clipboardText = clipboardText.Replace(")", "")
                clipboardText = clipboardText.Replace("'", "")
                clipboardText = clipboardText.Replace(",", "")
                clipboardText = clipboardText.Replace(vbCrLf, ",")
            Else
                clipboardText = clipboardText.Replace("(", "")
                clipboardText = clipboardText.Replace(")", "")
                clipboardText = clipboardText.Replace("'", "")
            End If

            If clipboardText.EndsWith(",") Then
                clipboardText = clipboardText.Substring(0, clipboardText.Length - 1)
            End If

            TxtItems.Text = clipboardText
            BtnAddItems.PerformClick()
        End If
    End Sub

    Private Sub LstItems_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles LstItems.MouseDoubleClick
        ' Items are removed from the last selected to the first, so removing one does not shift
        ' the positions of the selected items still to be read.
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
        ' Does the same clipboard normalization as the Ctrl+V handler, then adds the result
        ' through the Add button.
        Dim clipboardText As String = Clipboard.GetText(TextDataFormat.Text)
        If clipboardText.Contains(vbCrLf) Then
            clipboardText = clipboardText.Replace("(", "")
            clipboardText = clipboardText.Replace(")", "")
            clipboardText = clipboardText.Replace("'", "")
            clipboardText = clipboardText.Replace(",", "")
            clipboardText = clipboardText.Replace(vbCrLf, ",")
        Else
            clipboardText = clipboardText.Replace("(", "")
            clipboardText = clipboardText.Replace(")", "")
            clipboardText = clipboardText.Replace("'", "")
        End If

        If clipboardText.EndsWith(",") Then
            clipboardText = clipboardText.Substring(0, clipboardText.Length - 1)
        End If

        TxtItems.Text = clipboardText
        BtnAddItems.PerformClick()
    End Sub

    ''' <summary>
    ''' Runs for every close, including after Finish, and overwrites ListValue with the current
    ''' list.
    ''' </summary>
    Private Sub CustomList_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ListValue = ""
        Select Case FieldDataType
            Case 1, 2, 6 'X & N
                ListValue = SetListString()
            Case 3 'Integer
                ListValue = SetList()
            Case Else
                ListValue = SetList()
        End Select
    End Sub
End Class
