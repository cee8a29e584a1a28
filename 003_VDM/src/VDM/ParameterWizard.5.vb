' Event handlers for the wizard's sort and filter pages. The paint handlers draw arrow glyphs on
' buttons, with x scaled by DPIX and y and pen width by DPI. For filter values, Ctrl+V in the
' value box rewrites the clipboard as one comma-separated line. Enter, or the add button, then
' splits that line into the values list box, checking each value against column 0 of the values
' grid when the matching report parameter has RestrictList set. Controls are found by name among
' the sender's siblings, and the parameter is matched through the parent's Tag. Option Compare
' Text makes the = string comparisons case-insensitive.
Option Compare Text

Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Base

Namespace VDM
Partial Public Class ParameterWizard
    Inherits XtraForm

#Region "Defines"
#End Region

#Region "Page 9 (Sort)"
    ''' <summary>
    ''' Draws a right-pointing arrow: two barbs from the tip at (16,10) back to (10,5) and (10,15),
    ''' plus a shaft to (4,10), before scaling.
    ''' </summary>
    Private Sub btnAdd_Paint(sender As Object, e As PaintEventArgs)
        Dim p As New Pen(Brushes.Black, 2 * DPI)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        e.Graphics.DrawLine(p, New Point(16 * DPIX, 10 * DPI), New Point(10 * DPIX, 5 * DPI))
        e.Graphics.DrawLine(p, New Point(16 * DPIX, 10 * DPI), New Point(10 * DPIX, 15 * DPI))
        e.Graphics.DrawLine(p, New Point(16 * DPIX, 10 * DPI), New Point(4 * DPIX, 10 * DPI))
        p.Dispose()
    End Sub

#End Region

#Region "Page 10 (Filter)"
    ''' <summary>
    ''' Only Ctrl+V is intercepted; any other key keeps the editor's default behaviour.
    ''' </summary>
    Private Sub tFilter_Value_KeyDown(sender As Object, e As KeyEventArgs)
        ' The With block targets the sibling named tFilter_Value found through the sender's
        ' parent, not the sender itself.
        With CType(sender.Parent.Controls("tFilter_Value"), TextEdit)
            ' Modifiers must equal exactly Control, so Ctrl+Shift+V falls through to the default
            ' paste.
            If e.Modifiers = Keys.Control AndAlso e.KeyCode = Keys.V Then
                ' Prevent the default paste
                e.SuppressKeyPress = True

                ' Get clipboard text
                Dim clipboardText As String = Clipboard.GetText(TextDataFormat.Text)

                ' A multi-line paste strips its own commas and tabs and turns its line breaks into
                ' commas; a single-line paste keeps its commas so a typed comma list survives. If
                ' the clipboard has no text, the field ends up empty.
                If clipboardText.Contains(vbCrLf) Then
                    ' Example: "A<tab>B<CRLF>C,D<CRLF>" loses tabs and commas to give
                    ' "AB<CRLF>CD<CRLF>". It then becomes "AB,CD," and, after the trailing-comma
                    ' trim, "AB,CD".
                    clipboardText = clipboardText.Replace(vbTab, "")
                    clipboardText = clipboardText.Replace(",", "")
                    clipboardText = clipboardText.Replace(vbCrLf, ",")
                    clipboardText = clipboardText.Replace(vbCr, "")
                    clipboardText = clipboardText.Replace(vbLf, "")
                Else
                    ' Text broken only by bare LF or CR reaches this branch, so "X<LF>Y" becomes
                    ' "XY" rather than two values.
                    clipboardText = clipboardText.Replace(vbCr, "")
                    clipboardText = clipboardText.Replace(vbLf, "")
                    clipboardText = clipboardText.Replace(vbTab, "")
                End If

                ' Only one trailing comma is removed, which covers the comma left by a final line
                ' break.
                If clipboardText.EndsWith(",") Then
                    clipboardText = clipboardText.Substring(0, clipboardText.Length - 1)
                End If
                ' The whole field is replaced rather than inserted at the caret; nothing reaches
                ' the list until Enter or the add button.
                .Text = clipboardText  ' Insert the modified text
            End If
        End With
    End Sub

    ''' <summary>
    ''' Reacts only to Enter (character 13) and moves the typed text into lbFilter_Values, using the
    ''' same rules as btnFilter_Add_Click.
    ''' </summary>
    Private Sub tFilter_Value_KeyPress(sender As Object, e As KeyPressEventArgs)
        If Asc(e.KeyChar) = 13 Then ' Check If Enter key
            'Retrieve Listbox and focus
            Dim lstValues As ListBoxControl = DirectCast(sender.Parent.Controls("lbFilter_Values"), ListBoxControl)
            With CType(sender.Parent.Controls("tFilter_Value"), TextEdit)
                Dim viewer As GridControl = DirectCast(sender.Parent.Controls("gcFilter_Values"), GridControl)
                Dim view As ColumnView = DirectCast(viewer.MainView, ColumnView)
                Dim currentparameter As New ViewParameter
                ' The parameter is the first whose Name, with every "Value" removed, equals the
                ' parent's Tag, compared case-insensitively. If none matches, currentparameter
                ' stays the freshly constructed ViewParameter.
                For Each param As ViewParameter In CurrentReport.Parameters
                    If param.Name.Replace("Value", "") = sender.Parent.Tag.ToString() Then
                        currentparameter = param
                        Exit For
                    End If
                Next
                Dim restrictValues As Boolean = currentparameter.RestrictList

                ' Empty text, or text already present as a whole list item, only refocuses the box
                ' and keeps the text.
                If lstValues.Items.Contains(.Text) Or .Text = "" Then
                    .Focus()
                    Exit Sub
                End If

                ' A comma in the text means a list: each piece is trimmed, blanks and pieces
                ' already in the list are skipped, and the rest are added or rejected.
                If .Text.Contains(",") Then
                    Dim carray() As String = .Text.Split(","c)
                    Dim added As New List(Of String)

                    For Each item In carray
                        If Not lstValues.Items.Contains(item.Trim) AndAlso item.Trim <> "" Then
                            If restrictValues Then
                                'check if restricted
                                Dim valVal As Boolean = True

                                valVal = False
                                Dim matchvalue As String = ""
                                ' Linear scan of view rows 0 to RowCount-1, comparing column 0
                                ' with the item regardless of case. The first matching row wins.
                                For i = 0 To view.RowCount - 1
                                    Dim dr As DataRow = view.GetDataRow(i)
                                    If dr(0).ToString.ToUpper = item.Trim.ToUpper Then
                                        matchvalue = dr(0).ToString
                                        valVal = True
                                        Exit For
                                    End If
                                Next

                                If valVal Then
                                    ' The grid's own spelling is stored, so typed "abc" matching
                                    ' row "ABC" adds "ABC". The second Contains is needed because
                                    ' the earlier check used the typed spelling.
                                    If Not lstValues.Items.Contains(matchvalue) Then lstValues.Items.Add(matchvalue)
                                Else
                                    added.Add(item.Trim)
                                End If

                            Else
                                lstValues.Items.Add(item.Trim)
                            End If
                        End If
                    Next
                    ' Rejected items are reported once, after the loop, instead of once per item.
                    If added.Count > 0 Then
                        Dim addedp As String = ""
                        For i = 0 To added.Count - 1
                            ' At most 11 names are listed: indexes 0 to 9 followed by commas, then
                            ' index 10. With 15 rejects the message says "15 values were not
                            ' added." and shows the first 11.
                            If i > 9 Then
                                addedp += added.Item(i)
                                Exit For
                            End If
                            ' The last item in a list of 11 or fewer gets no trailing comma, so 3
                            ' rejects read "a,b,c".
                            If Not (i < added.Count - 1) Then
                                addedp += added.Item(i)
                            Else
                                addedp += added.Item(i) & ","
                            End If
                        Next
                        Dim result As DialogResult = XtraMessageBox.Show(String.Format("{0} values were not added. {1}", added.Count, addedp), "Values not added")
                    End If
                Else
                    ' Without a comma the text is used untrimmed, so surrounding spaces prevent a
                    ' restricted match and are kept in an unrestricted add.
                    If restrictValues Then
                        'check if restricted
                        Dim valVal As Boolean = True

                        valVal = False
                        Dim matchvalue As String = ""
                        For i = 0 To view.RowCount - 1
                            Dim dr As DataRow = view.GetDataRow(i)
                            If dr(0).ToString.ToUpper = .Text.ToUpper Then
                                matchvalue = dr(0).ToString
                                valVal = True
                                Exit For
                            End If
                        Next

                        If valVal Then
                            If Not lstValues.Items.Contains(matchvalue) Then lstValues.Items.Add(matchvalue)
                        Else
                            Dim result As DialogResult = XtraMessageBox.Show(String.Format("Value '{0}' is not available.", .Text), "Values not added")
                        End If
                    Else
                        ' When the list is unrestricted, the raw text is added without a grid
                        ' check.
                        lstValues.Items.Add(.Text)
                    End If
                End If
                ' The box is cleared and refocused after every add, including one whose values
                ' were all rejected.
                .Text = ""
                .Focus()
            End With
        End If
    End Sub

    ''' <summary>
    ''' Button counterpart of the Enter handler, finding the same sibling controls through the
    ''' button's parent. The two copies must be changed together to keep keyboard and button entry
    ''' consistent.
    ''' </summary>
    Private Sub btnFilter_Add_Click(sender As Object, e As EventArgs)
        'Retrieve Listbox and focus
        Dim lstValues As ListBoxControl = DirectCast(sender.Parent.Controls("lbFilter_Values"), ListBoxControl)
        Dim txtValue As TextEdit = DirectCast(sender.Parent.Controls("tFilter_Value"), TextEdit)
        Dim viewer As GridControl = DirectCast(sender.Parent.Controls("gcFilter_Values"), GridControl)
        Dim view As ColumnView = DirectCast(viewer.MainView, ColumnView)
        Dim currentparameter As New ViewParameter
        For Each param As ViewParameter In CurrentReport.Parameters
            If param.Name.Replace("Value", "") = sender.Parent.Tag.ToString() Then
                currentparameter = param
                Exit For
            End If
        Next
        Dim restrictValues As Boolean = currentparameter.RestrictList
        ' As with Enter, empty or already-listed text is left in the box and only refocused.
        If lstValues.Items.Contains(txtValue.Text) Or txtValue.Text = "" Then
            txtValue.Focus()
            Exit Sub
        End If

        If txtValue.Text.Contains(",") Then
            Dim carray() As String = txtValue.Text.Split(","c)
            Dim added As New List(Of String)

            For Each item In carray
                ' The same trim, skip and restrict rules apply to each comma-separated piece as in
                ' tFilter_Value_KeyPress.
                If Not lstValues.Items.Contains(item.Trim) AndAlso item.Trim <> "" Then
                    If restrictValues Then
                        'check if restricted
                        Dim valVal As Boolean = True

                        valVal = False
                        Dim matchvalue As String = ""
                        For i = 0 To view.RowCount - 1
                            Dim dr As DataRow = view.GetDataRow(i)
                            If dr(0).ToString.ToUpper = item.Trim.ToUpper Then
                                valVal = True
                                matchvalue = dr(0).ToString
                                Exit For
                            End If
                        Next

                        If valVal Then
                            If Not lstValues.Items.Contains(matchvalue) Then lstValues.Items.Add(matchvalue)
                        Else
                            added.Add(item.Trim)
                        End If

                    Else
                        lstValues.Items.Add(item.Trim)
                    End If
                End If
            Next
            If added.Count > 0 Then
                Dim addedp As String = ""
                ' Builds the same list of at most 11 rejected names, comma-separated, as the Enter
                ' handler does.
                For i = 0 To added.Count - 1
                    If i > 9 Then
                        addedp += added.Item(i)
                        Exit For
                    End If
                    If Not (i < added.Count - 1) Then
                        addedp += added.Item(i)
                    Else
                        addedp += added.Item(i) & ","
                    End If
                Next
                XtraMessageBox.Show(String.Format("{0} values were not added. {1}", added.Count, addedp), "Values not added")
            End If
        Else
            ' The single-value path compares the untrimmed text with column 0 and stores the
            ' grid's spelling on a match.
            If restrictValues Then
                'check if restricted
                Dim valVal As Boolean = True

                valVal = False
                Dim matchvalue As String = ""
                For i = 0 To view.RowCount - 1
                    Dim dr As DataRow = view.GetDataRow(i)
                    If dr(0).ToString.ToUpper = txtValue.Text.ToUpper Then
                        valVal = True
                        matchvalue = dr(0).ToString
                        Exit For
                    End If
                Next

                If valVal Then
                    If Not lstValues.Items.Contains(matchvalue) Then lstValues.Items.Add(matchvalue)
                Else
                    Dim result As DialogResult = XtraMessageBox.Show(String.Format("Value '{0}' is not available.", txtValue.Text), "Values not added")
                End If
            Else
                lstValues.Items.Add(txtValue.Text)
            End If
        End If
        txtValue.Text = ""
        txtValue.Focus()
    End Sub

    ''' <summary>
    ''' Draws a right-pointing chevron with its tip at (16,12) and arms to (6,4) and (6,20), before
    ''' DPIX and DPI scaling.
    ''' </summary>
    Private Sub btnFilter_Paint(sender As Object, e As PaintEventArgs)
        Dim p As New Pen(Brushes.Black, 2 * DPI)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        e.Graphics.DrawLine(p, New Point(16 * DPIX, 12 * DPI), New Point(6 * DPIX, 4 * DPI))
        e.Graphics.DrawLine(p, New Point(16 * DPIX, 12 * DPI), New Point(6 * DPIX, 20 * DPI))
        p.Dispose()
    End Sub

    ''' <summary>
    ''' Mirror image of btnFilter_Paint: a left-pointing chevron with its tip at (6,12) and arms to
    ''' (16,4) and (16,20).
    ''' </summary>
    Private Sub btnFilter_Remove_Paint(sender As Object, e As PaintEventArgs)
        Dim p As New Pen(Brushes.Black, 2 * DPI)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        e.Graphics.DrawLine(p, New Point(6 * DPIX, 12 * DPI), New Point(16 * DPIX, 4 * DPI))
        e.Graphics.DrawLine(p, New Point(6 * DPIX, 12 * DPI), New Point(16 * DPIX, 20 * DPI))
        p.Dispose()
    End Sub
#End Region

End Class
End Namespace
