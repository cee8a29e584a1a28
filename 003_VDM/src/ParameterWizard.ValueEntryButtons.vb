' Handles the value-entry side of the parameter wizard. Paint handlers draw scaled arrow and
' chevron glyphs. Key and click handlers move typed or pasted values into a selected-values list
' box. The entry handlers find their sibling controls by name ("IndividualValue", "SelectedList",
' "ValueList") through the sender's parent. They also find the report parameter whose name without
' "?" matches that parent's name, so each parameter's panel must carry those control names and the
' parameter's name. Pasted lists are turned into one comma string, which Enter or the add click
' then splits, checks against the allowed-values grid when the parameter restricts its list, and
' adds to the list. AddCurrentValuesToSelectedList fills the list from stored values, labelling
' each with a description found by ReturnDescription.
Option Compare Text

Imports DevExpress.Data
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraVerticalGrid
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json
Imports System.Text.Json

Partial Public Class ParameterWizard
    Inherits DevExpress.XtraEditors.XtraForm

#Region "Variables"
#End Region
#Region "Button Painters"
    ''' <summary>
    ''' Draws a right-pointing arrow with a shaft. Both head strokes and the shaft start at the tip
    ''' (16,10): the heads run back to (10,5) and (10,15), and the shaft runs to (4,10). Each
    ''' coordinate is multiplied by widthscale or heightscale so the glyph follows the form's
    ''' scaling, and the pen width is tied to heightscale too.
    ''' </summary>
    Private Sub AddIndividualButtonPaint(sender As Object, e As PaintEventArgs)
        Dim leftArrow As New Pen(Brushes.Black, 2 * heightscale)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        e.Graphics.DrawLine(leftArrow, New Point(16 * widthscale, 10 * heightscale), New Point(10 * widthscale, 5 * heightscale))
        e.Graphics.DrawLine(leftArrow, New Point(16 * widthscale, 10 * heightscale), New Point(10 * widthscale, 15 * heightscale))
        e.Graphics.DrawLine(leftArrow, New Point(16 * widthscale, 10 * heightscale), New Point(4 * widthscale, 10 * heightscale))
        leftArrow.Dispose()
    End Sub

    ''' <summary>
    ''' Intercepts paste so a copied list lands in the IndividualValue sibling as one
    ''' comma-separated string instead of the raw clipboard text.
    ''' </summary>
    Private Sub TxtItems_KeyDown(sender As Object, e As KeyEventArgs)
        Dim ValueEdit As DevExpress.XtraEditors.TextEdit = DirectCast(sender.Parent.Controls("IndividualValue"), DevExpress.XtraEditors.TextEdit)
        ' 131072 is the Keys.Control flag and the test is equality, so Ctrl+Shift+V falls through
        ' to normal handling. SuppressKeyPress stops the editor's own paste; without it the raw
        ' text would be inserted as well.
        If CInt(e.Modifiers) = 131072 AndAlso e.KeyCode = Keys.V Then
            e.SuppressKeyPress = True
            Dim text As String = Clipboard.GetText(TextDataFormat.Text)
            ' Text with CRLF breaks is treated as one value per line: commas inside lines are
            ' dropped and each break becomes the separator. Example: "('A',\r\n'B',\r\n" becomes
            ' "A\r\nB\r\n", then "A,B,", then "A,B" once the trailing comma is cut. Text broken
            ' only by LF takes the single-line path.
            If text.Contains(vbCrLf) Then
                text = text.Replace("(", "")
                text = text.Replace(")", "")
                text = text.Replace("'", "")
                text = text.Replace(",", "")
                text = text.Replace(vbCrLf, ",")
            Else
                ' Single-line text keeps its commas as separators, so "('A','B')" becomes "A,B".
                text = text.Replace("(", "")
                text = text.Replace(")", "")
                text = text.Replace("'", "")
            End If
            If text.EndsWith(",") Then
                text = text.Substring(0, text.Length - 1)
            End If
            ' Replaces, rather than appends to, whatever was already typed in the box.
            ValueEdit.Text = text
        End If
    End Sub

    ''' <summary>
    ''' Enter-key twin of AddIndividualItem. The two bodies match step for step apart from the Enter
    ''' test, so a change to the add rules must be made in both.
    ''' </summary>
    Private Sub AddIndividualItemKeyPress(sender As Object, e As KeyPressEventArgs)
        ' 13 is the carriage return produced by the Enter key.
        If Asc(e.KeyChar) = 13 Then
            Dim SelectedList As DevExpress.XtraEditors.ListBoxControl = DirectCast(sender.Parent.Controls("SelectedList"), DevExpress.XtraEditors.ListBoxControl)
            Dim ValueEdit As DevExpress.XtraEditors.TextEdit = DirectCast(sender.Parent.Controls("IndividualValue"), DevExpress.XtraEditors.TextEdit)
            Dim vDetails As DevExpress.XtraGrid.Views.Base.ColumnView = DirectCast(DirectCast(sender.Parent.Controls("ValueList"), DevExpress.XtraGrid.GridControl).MainView, DevExpress.XtraGrid.Views.Base.ColumnView)
            Dim ViewParam As New ViewParameter
            ' Matches the parent panel's name against each parameter name with "?" removed; Option
            ' Compare Text makes the = test case-insensitive. With no match, ViewParam stays a
            ' freshly constructed ViewParameter, and RestrictList takes that object's default.
            For Each p In CurrentReport.Parameters
                If p.Name.Replace("?", "") = sender.Parent.Name.ToString Then
                    ViewParam = p
                    Exit For
                End If
            Next

            Dim bRestrict As Boolean = ViewParam.RestrictList
            ' Text already in the list, or an empty box, adds nothing and only returns focus to
            ' the box for the next entry.
            If SelectedList.Items.Contains(ValueEdit.Text) Or ValueEdit.Text = "" Then
                ValueEdit.Focus()
                Exit Sub
            End If
            ' Each trimmed, non-empty piece is handled on its own. The Contains test inside the
            ' loop sees items added earlier in the same loop, so "A,A" adds A once.
            If ValueEdit.Text.Contains(",") Then
                Dim splitString() As String = ValueEdit.Text.Split(",")
                Dim RestrictedCount As New List(Of String)
                For Each a In splitString
                    If SelectedList.Items.Contains(a.Trim) = False AndAlso a.Trim <> "" Then
                        'Check Restricted Allowed
                        If bRestrict = True Then
                            ' The restricted lookup compares upper-cased text against the first
                            ' column of each grid row. On a hit it adds the grid's own spelling,
                            ' so typing "abc" adds "ABC" when that is the stored value. Because
                            ' the two spellings can differ, Contains is checked again before
                            ' adding.
                            Dim FoundVal As Boolean = False
                            Dim ReturnedVal As String = ""
                            ' RowCount covers the rows the view currently shows, so a filter on
                            ' the grid narrows which values are accepted.
                            For i = 0 To vDetails.RowCount - 1
                                Dim row As DataRow = vDetails.GetDataRow(i)
                                If row(0).ToString.ToUpper = a.Trim.ToUpper Then
                                    ReturnedVal = row(0).ToString
                                    FoundVal = True
                                    Exit For
                                End If
                            Next
                            If FoundVal Then
                                If Not SelectedList.Items.Contains(ReturnedVal) Then SelectedList.Items.Add(ReturnedVal)
                            Else
                                ' Rejected pieces are collected for one summary message instead of
                                ' a dialog per value.
                                RestrictedCount.Add(a.Trim)
                            End If
                        Else

                            SelectedList.Items.Add(a.Trim)
                        End If
                    End If
                Next
                ' Example with 12 rejected: indices 0 to 8 are appended with a trailing comma, and
                ' index 9 is appended bare before the loop ends, so ten names show while the count
                ' reads 12. With 3 rejected, the last index takes the no-comma branch, giving
                ' "a,b,c".
                If RestrictedCount.Count > 0 Then
                    Dim strRestrict As String = ""
                    For x = 0 To RestrictedCount.Count - 1
                        ' When the tenth rejected value is reached, it is appended and the loop
                        ' stops, so the message never grows with the full rejected list.
                        If x > 8 Then
                            strRestrict &= RestrictedCount(x)
                            Exit For
                        Else
                            If x >= RestrictedCount.Count - 1 Then
                                strRestrict &= RestrictedCount(x)
                            Else
                                strRestrict &= RestrictedCount(x) & ","
                            End If

                        End If
                    Next
                    XtraMessageBox.Show($"There were {RestrictedCount.Count} values restricted. Up to 10 of the values will be shown: {strRestrict}.", "Restricted")
                End If
            Else
                ' Without a comma the whole text is one value. It is compared and added untrimmed.
                If bRestrict = True Then
                    Dim FoundVal As Boolean = False
                    Dim ReturnedVal As String = ""
                    For i = 0 To vDetails.RowCount - 1
                        Dim row As DataRow = vDetails.GetDataRow(i)
                        If row(0).ToString.ToUpper = ValueEdit.Text.ToUpper Then
                            ReturnedVal = row(0).ToString
                            FoundVal = True
                            Exit For
                        End If
                    Next
                    If FoundVal Then
                        If Not SelectedList.Items.Contains(ReturnedVal) Then SelectedList.Items.Add(ReturnedVal)
                    Else
                        ' A rejected single value is reported by name. The box is still cleared
                        ' below, so the user must retype it.
                        XtraMessageBox.Show($"{ValueEdit.Text} is restricted, it is not present in the available values.", "Restricted")
                    End If
                Else

                    SelectedList.Items.Add(ValueEdit.Text)
                End If
            End If
            ' Clearing and refocusing lets the next value be typed straight away, including after
            ' some pieces were rejected.
            ValueEdit.Text = ""
            ValueEdit.Focus()
        End If
    End Sub
    ''' <summary>
    ''' Click counterpart of AddIndividualItemKeyPress. The sender is the clicked control, and its
    ''' parent must hold the same named siblings.
    ''' </summary>
    Private Sub AddIndividualItem(sender As Object, e As EventArgs)
        Dim SelectedList As DevExpress.XtraEditors.ListBoxControl = DirectCast(sender.Parent.Controls("SelectedList"), DevExpress.XtraEditors.ListBoxControl)
        Dim ValueEdit As DevExpress.XtraEditors.TextEdit = DirectCast(sender.Parent.Controls("IndividualValue"), DevExpress.XtraEditors.TextEdit)
        Dim vDetails As DevExpress.XtraGrid.Views.Base.ColumnView = DirectCast(DirectCast(sender.Parent.Controls("ValueList"), DevExpress.XtraGrid.GridControl).MainView, DevExpress.XtraGrid.Views.Base.ColumnView)
        Dim ViewParam As New ViewParameter
        For Each p In CurrentReport.Parameters
            If p.Name.Replace("?", "") = sender.Parent.Name.ToString Then
                ViewParam = p
                Exit For
            End If
        Next

        Dim bRestrict As Boolean = ViewParam.RestrictList
        If SelectedList.Items.Contains(ValueEdit.Text) Or ValueEdit.Text = "" Then
            ValueEdit.Focus()
            Exit Sub
        End If
        If ValueEdit.Text.Contains(",") Then
            Dim splitString() As String = ValueEdit.Text.Split(",")
            Dim RestrictedCount As New List(Of String)
            For Each a In splitString
                If SelectedList.Items.Contains(a.Trim) = False AndAlso a.Trim <> "" Then
                    'Check Restricted Allowed
                    If bRestrict = True Then
                        Dim FoundVal As Boolean = False
                        Dim ReturnedVal As String = ""
                        For i = 0 To vDetails.RowCount - 1
                            Dim row As DataRow = vDetails.GetDataRow(i)
                            If row(0).ToString.ToUpper = a.Trim.ToUpper Then
                                FoundVal = True
                                ReturnedVal = row(0).ToString
                                Exit For
                            End If
                        Next
                        If FoundVal Then
                            If Not SelectedList.Items.Contains(ReturnedVal) Then SelectedList.Items.Add(ReturnedVal)
                        Else
                            RestrictedCount.Add(a.Trim)
                        End If
                    Else

                        SelectedList.Items.Add(a.Trim)
                    End If
                End If
            Next
            If RestrictedCount.Count > 0 Then
                Dim strRestrict As String = ""
                For x = 0 To RestrictedCount.Count - 1
                    If x > 8 Then
                        strRestrict &= RestrictedCount(x)
                        Exit For
                    Else
                        If x >= RestrictedCount.Count - 1 Then
                            strRestrict &= RestrictedCount(x)
                        Else
                            strRestrict &= RestrictedCount(x) & ","
                        End If

                    End If
                Next
                XtraMessageBox.Show($"There were {RestrictedCount.Count} values restricted. Up to 10 of the values will be shown: {strRestrict}.", "Restricted")
            End If
        Else
            If bRestrict = True Then
                Dim FoundVal As Boolean = False
                Dim ReturnedVal As String = ""
                For i = 0 To vDetails.RowCount - 1
                    Dim row As DataRow = vDetails.GetDataRow(i)
                    If row(0).ToString.ToUpper = ValueEdit.Text.ToUpper Then
                        FoundVal = True
                        ReturnedVal = row(0).ToString
                        Exit For
                    End If
                Next
                If FoundVal Then
                    If Not SelectedList.Items.Contains(ReturnedVal) Then SelectedList.Items.Add(ReturnedVal)
                Else
                    XtraMessageBox.Show($"{ValueEdit.Text} is restricted, it is not present in the available values.", "Restricted")
                End If
            Else

                SelectedList.Items.Add(ValueEdit.Text)
            End If
        End If
        ValueEdit.Text = ""
        ValueEdit.Focus()
    End Sub


    ''' <summary>
    ''' Draws a single right-pointing chevron: two strokes from the tip at (16,12) back to (6,4) and
    ''' (6,20), scaled like the other glyphs.
    ''' </summary>
    Private Sub AddButtonPaint(sender As Object, e As PaintEventArgs)
        Dim leftArrow As New Pen(Brushes.Black, 2 * heightscale)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        e.Graphics.DrawLine(leftArrow, New Point(16 * widthscale, 12 * heightscale), New Point(6 * widthscale, 4 * heightscale))
        e.Graphics.DrawLine(leftArrow, New Point(16 * widthscale, 12 * heightscale), New Point(6 * widthscale, 20 * heightscale))
        leftArrow.Dispose()
    End Sub

    ''' <summary>
    ''' Horizontal mirror of AddButtonPaint: the tip sits at the left, (6,12), and the strokes open
    ''' to the right at x=16.
    ''' </summary>
    Private Sub RemoveButtonPaint(sender As Object, e As PaintEventArgs)
        Dim leftArrow As New Pen(Brushes.Black, 2 * heightscale)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        e.Graphics.DrawLine(leftArrow, New Point(6 * widthscale, 12 * heightscale), New Point(16 * widthscale, 4 * heightscale))
        e.Graphics.DrawLine(leftArrow, New Point(6 * widthscale, 12 * heightscale), New Point(16 * widthscale, 20 * heightscale))
        leftArrow.Dispose()
    End Sub

    ''' <summary>
    ''' Two right-pointing chevrons 6 units apart, tips at 14 and 20. Each is 10 units wide, like
    ''' the single chevron.
    ''' </summary>
    Private Sub AddAllButtonPaint(sender As Object, e As PaintEventArgs)
        Dim rightArrow As New Pen(Brushes.Black, 2 * heightscale)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        e.Graphics.DrawLine(rightArrow, New Point(14 * widthscale, 12 * heightscale), New Point(4 * widthscale, 4 * heightscale))
        e.Graphics.DrawLine(rightArrow, New Point(14 * widthscale, 12 * heightscale), New Point(4 * widthscale, 20 * heightscale))
        e.Graphics.DrawLine(rightArrow, New Point(20 * widthscale, 12 * heightscale), New Point(10 * widthscale, 4 * heightscale))
        e.Graphics.DrawLine(rightArrow, New Point(20 * widthscale, 12 * heightscale), New Point(10 * widthscale, 20 * heightscale))
        rightArrow.Dispose()
    End Sub

    ''' <summary>
    ''' Horizontal mirror of AddAllButtonPaint: tips at 4 and 10, with strokes opening to 14 and 20.
    ''' </summary>
    Private Sub RemoveAllButtonPaint(sender As Object, e As PaintEventArgs)
        Dim rightArrow As New Pen(Brushes.Black, 2 * heightscale)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        e.Graphics.DrawLine(rightArrow, New Point(10 * widthscale, 12 * heightscale), New Point(20 * widthscale, 4 * heightscale))
        e.Graphics.DrawLine(rightArrow, New Point(10 * widthscale, 12 * heightscale), New Point(20 * widthscale, 20 * heightscale))
        e.Graphics.DrawLine(rightArrow, New Point(4 * widthscale, 12 * heightscale), New Point(14 * widthscale, 4 * heightscale))
        e.Graphics.DrawLine(rightArrow, New Point(4 * widthscale, 12 * heightscale), New Point(14 * widthscale, 20 * heightscale))
        rightArrow.Dispose()
    End Sub
#End Region
#Region "Functions and Subs"
    ''' <summary>
    ''' Fills the list box from a parameter's stored values. When INTempList has entries they are
    ''' used and Value is ignored; otherwise Value is parsed. Each entry shows as the bare value, or
    ''' as "value  -  description" when ReturnDescription finds one.
    ''' </summary>
    Private Sub AddCurrentValuesToSelectedList(cSelectedList As DevExpress.XtraEditors.ListBoxControl, ViewParam As ViewParameter, Value As String)
        ' Any exception is swallowed. Items added before the failure stay in the list, and the
        ' remaining values are dropped without notice.
        Try
            If ViewParam.INTempList.Count > 0 Then
                For a = 0 To ViewParam.INTempList.Count - 1
                    ' Empty entries are skipped on both paths.
                    If ViewParam.INTempList(a) <> "" Then
                        Dim ValDesc As String = ReturnDescription(ViewParam, ViewParam.INTempList(a))
                        If ValDesc = "" Then
                            cSelectedList.Items.Add(ViewParam.INTempList(a))
                        Else
                            ' An item carrying a description no longer equals its bare value. The
                            ' add handlers' Contains checks therefore do not treat a typed "A" as
                            ' a duplicate of "A  -  desc".
                            cSelectedList.Items.Add(ViewParam.INTempList(a) & "  -  " & ValDesc)
                        End If
                    End If
                Next
            Else
                ' Parentheses and each occurrence of ObjectIdentifier are stripped before
                ' splitting on commas. Pieces are not trimmed, so "(A, B)" with an empty
                ' ObjectIdentifier yields "A" and " B".
                Value = Value.Replace("(", "")
                Value = Value.Replace(")", "")
                If ViewParam.ObjectIdentifier <> "" Then
                    Value = Value.Replace(ViewParam.ObjectIdentifier, "")
                End If
                Dim splitString() As String = Value.Split(",")
                For a = 0 To splitString.Count - 1
                    If splitString(a) <> "" Then
                        Dim ValDesc As String = ReturnDescription(ViewParam, splitString(a))
                        If ValDesc = "" Then
                            cSelectedList.Items.Add(splitString(a))
                        Else
                            cSelectedList.Items.Add(splitString(a) & "  -  " & ValDesc)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the Description of the first ValueList entry whose Value equals the given text,
    ''' found by a linear scan, or "" when none does. Callers read "" as no description, so a match
    ''' whose description is empty looks the same as no match.
    ''' </summary>
    Private Function ReturnDescription(ViewParam As ViewParameter, Value As String) As String
        For i = 0 To ViewParam.ValueList.Count - 1
            If ViewParam.ValueList(i).Value = Value Then
                Return ViewParam.ValueList(i).Description
            End If
        Next
        Return ""
    End Function
#End Region


End Class
