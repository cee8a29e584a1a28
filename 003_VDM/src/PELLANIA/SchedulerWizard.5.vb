' Handles a value-list parameter editor: a click handler adds typed values to a list box, and when
' the matching parameter is restricted it only accepts values found in the first column of a grid.
' Four paint handlers draw single or double chevrons scaled by ScaleHW and ScaleVH.
' ExtendParameter fills a list box from a bracketed, comma-separated string, using GetDescription
' to label each value. CurrentView must be set before the click handler runs. Because of Option
' Compare Text, every String "=" and "<>" in this file ignores case.
Option Compare Text

Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization
Imports System.Drawing.Printing
Imports System.Xml.Serialization


Namespace PELLANIA
Partial Public Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Read by ListBoxAdd_Click to find the parameter for the clicked panel, so it must not be
    ''' Nothing when that handler fires.
    ''' </summary>
    Private CurrentView As ViewInfo

#Region "Windows Forms Designer"
    Private Sub ListBoxAdd_Click(ByVal sender As Object, ByVal e As EventArgs)

        ' The sibling controls are found by name on the sender's parent panel. The panel's Tag
        ' holds the parameter name without its "p." prefix.
        Dim DxListBox = CType(sender.Parent.Controls("ListBoxValues"), DevExpress.XtraEditors.ListBoxControl)
        Dim DxTextBox = CType(sender.Parent.Controls("TextEditValue"), DevExpress.XtraEditors.TextEdit)
        Dim grid = CType(sender.Parent.Controls("GridValues"), DevExpress.XtraGrid.GridControl)
        Dim view = CType(grid.MainView, DevExpress.XtraGrid.Views.Base.ColumnView)

        ' If no parameter name matches the Tag, paramd stays a fresh ViewParameter and its default
        ' RestrictList decides whether values are checked.
        Dim paramd As New ViewParameter
        Dim b As Boolean
        For Each item As ViewParameter In CurrentView.Parameters
            If item.Name.Replace("p.", "") = sender.Parent.Tag.ToString Then
                paramd = item
                Exit For
            End If
        Next
        b = paramd.RestrictList

        ' Empty input, or input already in the list as a whole, adds nothing and keeps the text
        ' for editing.
        If DxListBox.Items.Contains(DxTextBox.Text) Or DxTextBox.Text = "" Then
            DxTextBox.Focus()
            Exit Sub
        End If

        ' With commas, each trimmed, non-empty piece not yet listed is handled separately. When
        ' restricted, pieces with no case-insensitive match in grid column 0 go into exists
        ' instead of the list.
        If DxTextBox.Text.Contains(",") Then
            Dim result As String() = DxTextBox.Text.Split(New Char() {","c})
            Dim exists As New List(Of String)
            For Each s As String In result
                If s.Trim <> "" AndAlso Not DxListBox.Items.Contains(s.Trim) Then
                    If b Then
                        Dim ok As Boolean = True
                        ok = False
                        For i = 0 To view.RowCount - 1
                            Dim rowData As DataRow = view.GetDataRow(i)
                            If rowData(0).ToString.ToUpper = s.Trim.ToUpper Then
                                ok = True
                                Exit For
                            End If
                        Next

                        If ok Then
                            DxListBox.Items.Add(s.Trim)
                        Else
                            exists.Add(s.Trim)
                        End If
                    Else
                        DxListBox.Items.Add(s.Trim)
                    End If
                End If
            Next
            If exists.Count > 0 Then
                Dim sOk As String = ""

                ' Builds the rejected-value text with at most 11 names. For example, 3 rejects a,
                ' b, c give "a,b,c". With 15 rejects, names 0 to 9 each get a trailing comma, name
                ' 10 is appended, and the loop stops, while the message still reports 15.
                For jj = 0 To exists.Count - 1
                    If jj > 9 Then
                        sOk += exists.Item(jj)
                        Exit For
                    Else
                        If jj >= exists.Count - 1 Then
                            sOk += exists.Item(jj)
                        Else
                            sOk += exists.Item(jj) + ","
                        End If

                    End If
                Next
                ' The message only reports the rejects; none of them are added.
                Dim result1 As DialogResult = DevExpress.XtraEditors.XtraMessageBox.Show(String.Format("Detected {0} values not in table. Add them: {1}", exists.Count, sOk), "Error")

            End If


        Else
            ' A single value is compared and added untrimmed, unlike the comma branch.
            If b Then
                Dim ok As Boolean = True
                ok = False
                For i = 0 To view.RowCount - 1
                    Dim rowData As DataRow = view.GetDataRow(i)
                    If rowData(0).ToString.ToUpper = DxTextBox.Text.ToUpper Then
                        ok = True
                        Exit For
                    End If
                Next
                If ok Then
                    DxListBox.Items.Add(DxTextBox.Text)
                Else
                    Dim result1 As DialogResult = DevExpress.XtraEditors.XtraMessageBox.Show(String.Format("The value {0} is not in the config table", DxTextBox.Text), "Error")
                End If
            Else
                DxListBox.Items.Add(DxTextBox.Text)
            End If
        End If
        ' Runs on success and on rejection alike, so the text box is always cleared for the next
        ' entry.
        DxTextBox.Text = ""
        DxTextBox.Focus()
        Exit Sub

    End Sub

    ''' <summary>
    ''' Draws a right-pointing chevron whose tip is at (16,12) in unscaled units. X values are
    ''' multiplied by ScaleHW, Y values and pen width by ScaleVH.
    ''' </summary>
    Private Sub PanelLine_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        Using linePen As New Pen(Brushes.Black, 2 * ScaleVH)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        e.Graphics.DrawLine(linePen, New Point(16 * ScaleHW, 12 * ScaleVH), New Point(6 * ScaleHW, 4 * ScaleVH))
        e.Graphics.DrawLine(linePen, New Point(16 * ScaleHW, 12 * ScaleVH), New Point(6 * ScaleHW, 20 * ScaleVH))
        End Using
    End Sub
    ''' <summary>
    ''' Mirror of PanelLine_Paint: a left-pointing chevron with its tip at (6,12).
    ''' </summary>
    Private Sub Line3_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        Using linePen As New Pen(Brushes.Black, 2 * ScaleVH)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        e.Graphics.DrawLine(linePen, New Point(6 * ScaleHW, 12 * ScaleVH), New Point(16 * ScaleHW, 4 * ScaleVH))
        e.Graphics.DrawLine(linePen, New Point(6 * ScaleHW, 12 * ScaleVH), New Point(16 * ScaleHW, 20 * ScaleVH))
        End Using
    End Sub
    ''' <summary>
    ''' A double right chevron: two tips at x 14 and x 20, six units apart.
    ''' </summary>
    Private Sub Line1_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        Using linePen As New Pen(Brushes.Black, 2 * ScaleVH)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        e.Graphics.DrawLine(linePen, New Point(14 * ScaleHW, 12 * ScaleVH), New Point(4 * ScaleHW, 4 * ScaleVH))
        e.Graphics.DrawLine(linePen, New Point(14 * ScaleHW, 12 * ScaleVH), New Point(4 * ScaleHW, 20 * ScaleVH))
        e.Graphics.DrawLine(linePen, New Point(20 * ScaleHW, 12 * ScaleVH), New Point(10 * ScaleHW, 4 * ScaleVH))
        e.Graphics.DrawLine(linePen, New Point(20 * ScaleHW, 12 * ScaleVH), New Point(10 * ScaleHW, 20 * ScaleVH))
        End Using

    End Sub
    ''' <summary>
    ''' A double left chevron with tips at x 10 and x 4.
    ''' </summary>
    Private Sub Line2_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        Using linePen As New Pen(Brushes.Black, 2 * ScaleVH)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        e.Graphics.DrawLine(linePen, New Point(10 * ScaleHW, 12 * ScaleVH), New Point(20 * ScaleHW, 4 * ScaleVH))
        e.Graphics.DrawLine(linePen, New Point(10 * ScaleHW, 12 * ScaleVH), New Point(20 * ScaleHW, 20 * ScaleVH))
        e.Graphics.DrawLine(linePen, New Point(4 * ScaleHW, 12 * ScaleVH), New Point(14 * ScaleHW, 4 * ScaleVH))
        e.Graphics.DrawLine(linePen, New Point(4 * ScaleHW, 12 * ScaleVH), New Point(14 * ScaleHW, 20 * ScaleVH))
        End Using
    End Sub

#End Region

    ''' <summary>
    ''' Any exception is shown in a message box, and items already added stay in the list.
    ''' </summary>
    Private Sub ExtendParameter(ByVal Param As DevExpress.XtraEditors.ListBoxControl, ByVal VP As ViewParameter, ByVal sInput As String)
        Try
            ' "[A],[B]" becomes "A,B". All occurrences of ObjectIdentifier are then removed
            ' anywhere in the text, not only as a prefix.
            sInput = sInput.Replace("[", "").Replace("]", "")
            If VP.ObjectIdentifier <> "" Then
                sInput = sInput.Replace(VP.ObjectIdentifier, "")
            End If


            ' Pieces are not trimmed, so "A, B" yields " B". Empty pieces, such as those from ",,"
            ' or a trailing comma, are skipped.
            Dim saParam As String() = sInput.Split(",")
            For i = 0 To saParam.Count - 1
                If saParam(i) <> "" Then
                    ' With only Case Else, this block runs for every non-empty piece.
                    Select Case True
                        Case Else
                            Dim sDesc As String = GetDescription(VP, saParam(i))
                            If sDesc = "" Then
                                Param.Items.Add(saParam(i))
                            Else
                                Param.Items.Add(saParam(i) & " --> " + sDesc)
                            End If

                    End Select
                End If
            Next

        Catch ex1 As Exception
            DevExpress.XtraEditors.XtraMessageBox.Show(ex1.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' A linear search in which the first ValueList entry whose Value matches, ignoring case,
    ''' supplies the description.
    ''' </summary>
    Private Function GetDescription(ByVal VP As ViewParameter, ByVal item As String) As String
        For i = 0 To VP.ValueList.Count - 1
            If VP.ValueList(i).Value = item Then
                Return VP.ValueList(i).Description


            End If
        Next
        ' An empty result tells ExtendParameter to show the bare value without " --> ".
        Return ""
    End Function

End Class
End Namespace
