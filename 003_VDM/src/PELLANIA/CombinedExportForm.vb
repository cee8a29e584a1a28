' Lets the user reorder a checked list by dragging rows, then appends the values of the checked
' rows to Reportingeditor.ExportList in their final list order. A left-button drag starts only
' after a mouse-down has stored its position in firstIndex. The drag carries the source row index
' as text. Drag-over highlights the row under the pointer, and the drop moves the item to that
' row.
Imports System.Windows.Forms
Imports DevExpress.XtraEditors

Namespace PELLANIA
Public Class CombinedExportForm
    ''' <summary>
    ''' Client location of the last mouse-down, used by MouseMove as the origin for deciding whether
    ''' a drag has begun.
    ''' </summary>
    Private firstIndex As Point
    Private Sub CombinedExportForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Private Sub BtnFinish_Click(sender As Object, e As EventArgs) Handles BtnFinish.Click
        ' Rows are read top to bottom, so the order set by dragging becomes the order added to
        ' ExportList.
        For i As Integer = 0 To LstControls.Items.Count - 1
            If (LstControls.Items(i).CheckState = CheckState.Checked) Then
                Reportingeditor.ExportList.Add(LstControls.Items(i).Value.ToString)
            End If
        Next
        Me.Close()
    End Sub

#Region "Drag n Drop"
    Private Sub lstControls_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles LstControls.DragDrop
        Try
            Dim view As ViewInfo = Reportingeditor.ReturnView
            Dim startIndex As Integer = 0
            Dim insertIndex As Integer = 0
            Dim draggedItem As Object

            ' The text payload is the source index written by MouseMove. e.X and e.Y are screen
            ' coordinates, so they are converted before hit-testing.
            If e.Data.GetDataPresent(DataFormats.Text) Then
                startIndex = CInt(e.Data.GetData(DataFormats.Text))
                insertIndex = LstControls.IndexFromPoint(LstControls.PointToClient(New Point(e.X, e.Y)))

                If insertIndex = ListBox.NoMatches Then
                    Exit Sub
                End If

                draggedItem = LstControls.Items(startIndex)


                ' Remove shifts later rows up before Insert. In A B C D E, dropping B (1) onto D
                ' (3) gives A C D B E.
                LstControls.Items.Remove(draggedItem)
                LstControls.Items.Insert(insertIndex, draggedItem)
                LstControls.SetSelected(insertIndex, True)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub lstControls_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles LstControls.DragEnter
        Try
            e.Effect = DragDropEffects.Move
        Catch ex As Exception
        End Try
    End Sub

    Private Sub lstControls_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles LstControls.DragOver
        Try
            If e.Data.GetDataPresent(DataFormats.Text) Then
                Dim startIndex As Integer
                Dim insertIndex As Integer

                e.Effect = DragDropEffects.Move

                startIndex = CInt(e.Data.GetData(DataFormats.Text))

                insertIndex = LstControls.IndexFromPoint(LstControls.PointToClient(New Point(e.X, e.Y)))

                If insertIndex = ListBox.NoMatches Then
                    Exit Sub
                Else
                    ' Selecting the hovered row acts as the drop-position indicator.
                    LstControls.SetSelected(insertIndex, True)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub lstControls_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles LstControls.MouseMove
        If e.Button = MouseButtons.Left Then
            Dim dx As Integer = e.X - firstIndex.X
            Dim dy As Integer = e.Y - firstIndex.Y
            ' Any movement of one pixel or more on either axis counts as a drag.
            If Math.Abs(dx) < 1 AndAlso Math.Abs(dy) < 1 Then
                Return
            End If

            Dim index As Integer = LstControls.IndexFromPoint(e.Location)
            If index = ListBox.NoMatches Then
                Return
            End If
            ' The index goes as a string because DragDrop reads it back with CInt.
            LstControls.DoDragDrop(index.ToString(), DragDropEffects.Move)
        End If
    End Sub

    Private Sub lstControls_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles LstControls.MouseDown
        firstIndex = e.Location
    End Sub
#End Region
End Class
End Namespace
