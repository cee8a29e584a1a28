''' <summary>
''' Lets the user reorder the items in LstControls and then records the checked ones for export.
''' Pressing on an item stores the press point. Moving with the left button held starts a drag whose
''' data is that item's index as text. While dragging, the item under the cursor is selected, and on
''' drop the item at the carried index is removed and reinserted at the target index. Finish walks
''' the list from top to bottom, adds each checked item's value to GlobalVars.RunInfo.ExportList so
''' the export order matches the screen order, and then closes the form.
''' </summary>
Public Class CombinedExportForm
    Private MouseDownPos As Point
    Private Sub CominedExportForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
    Private Sub BtnFinish_Click(sender As Object, e As EventArgs) Handles BtnFinish.Click
        For i = 0 To LstControls.Items.Count - 1
            If LstControls.Items(i).CheckState = CheckState.Checked Then
                GlobalVars.RunInfo.ExportList.Add(LstControls.Items(i).Value.ToString)
            End If
        Next i
        Close()
    End Sub

    Private Sub LstControls_DragDrop(sender As Object, e As DragEventArgs) Handles LstControls.DragDrop
        Try
            GlobalVars.RunInfo.ReturnView()
            If e.Data.GetDataPresent(DataFormats.Text) Then
                ' The source index is the text set in MouseMove. For example, dragging item 0 onto
                ' item 2 removes it, shifts the others up and inserts it at index 2.
                Dim s As Integer = CInt(e.Data.GetData(DataFormats.Text))
                Dim index As Integer = LstControls.IndexFromPoint(LstControls.PointToClient(New Point(e.X, e.Y)))
                ' IndexFromPoint returns -1 when the drop point is not over an item, and then the
                ' list is left unchanged.
                If index <> -1 Then
                    Dim toMove As Object = LstControls.Items(s)
                    LstControls.Items.Remove(toMove)
                    LstControls.Items.Insert(index, toMove)
                    LstControls.SetSelected(index, True)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LstControls_DragEnter(sender As Object, e As DragEventArgs) Handles LstControls.DragEnter
        Try
            e.Effect = DragDropEffects.Move
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LstControls_DragOver(sender As Object, e As DragEventArgs) Handles LstControls.DragOver
        Try
            If e.Data.GetDataPresent(DataFormats.Text) Then
                e.Effect = DragDropEffects.Move
                Dim s As Integer = CInt(e.Data.GetData(DataFormats.Text))
                Dim index As Integer = LstControls.IndexFromPoint(LstControls.PointToClient(New Point(e.X, e.Y)))
                If index <> -1 Then
                    LstControls.SetSelected(index, True)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LstControls_MouseMove(sender As Object, e As MouseEventArgs) Handles LstControls.MouseMove
        If e.Button = MouseButtons.Left Then
            Dim xDiff = (e.X - MouseDownPos.X)
            Dim yDIff = (e.Y - MouseDownPos.Y)
            If Math.Abs(xDiff) >= 1 OrElse Math.Abs(yDIff) >= 1 Then
                ' This uses the press point rather than the current one, so the dragged item is
                ' the one first pressed.
                Dim index As Integer = LstControls.IndexFromPoint(MouseDownPos)
                If index <> -1 Then
                    LstControls.DoDragDrop(index.ToString(), DragDropEffects.Move)
                End If
            End If
        End If
    End Sub

    Private Sub LstControls_MouseDown(sender As Object, e As MouseEventArgs) Handles LstControls.MouseDown
        MouseDownPos = e.Location
    End Sub
End Class
