' Runs a dialog for editing an ordered list of ParameterValue entries. Values and the list box
' items stay parallel: item i in the list box shows the Value text of entry i. Add, remove and
' move buttons change both lists at the same index. Selecting an item binds its entry to the
' property grid, and each grid edit copies the new Value text back into the list box.
Imports DevExpress.XtraEditors
Imports System.Windows.Forms

Namespace VDM
Public Class VDMValuesList
    ''' <summary>
    ''' Callers must fill this before the form loads, because the Load handler builds the list box
    ''' from it.
    ''' </summary>
    Public Values As New List(Of ParameterValue)
    ''' <summary>
    ''' Used only by the cancel handler, which points Values at this list.
    ''' </summary>
    Public OriginalList As New List(Of ParameterValue)

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    Private Sub BtnAdd_Click(sender As Object, e As EventArgs) Handles BtnAdd.Click
        ' Appending to the end of both lists keeps their indices aligned.
        Values.Add(New ParameterValue With {.Value = "Nuevo Valor", .Description = ""})
        Dim intIndex As Integer = LstValues.Items.Add("Nuevo Valor")
    End Sub

    Private Sub BtnRemove_Click(sender As Object, e As EventArgs) Handles BtnRemove.Click
        Try
            If LstValues.SelectedIndex >= 0 Then
                Select Case LstValues.SelectedIndex
                    Case Else
                        ' Values is trimmed first, while SelectedIndex still names the removed
                        ' item; removing from Items can change the selection.
                        Values.RemoveAt(LstValues.SelectedIndex)
                        LstValues.Items.RemoveAt(LstValues.SelectedIndex)
                End Select
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnUp_Click(sender As Object, e As EventArgs) Handles BtnUp.Click
        Try
            ' Index 0 is excluded so the top item can't move up; at index 2, for example, the
            ' entry is taken out and reinserted at 1.
            If LstValues.SelectedIndex > 0 Then
                Dim cElement As ParameterValue = Values(LstValues.SelectedIndex)
                Dim intNewIndex As Integer = LstValues.SelectedIndex - 1

                Values.RemoveAt(LstValues.SelectedIndex)
                Values.Insert(intNewIndex, cElement)

                Dim objItem = LstValues.Items(LstValues.SelectedIndex)
                LstValues.Items.RemoveAt(LstValues.SelectedIndex)
                LstValues.Items.Insert(intNewIndex, objItem)

                ' Reselecting the moved item lets repeated clicks keep moving it and rebinds the
                ' grid.
                LstValues.SelectedIndex = intNewIndex
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnDown_Click(sender As Object, e As EventArgs) Handles BtnDown.Click
        Try

            ' The last item is excluded, since it has no slot below it.
            If LstValues.SelectedIndex < LstValues.Items.Count - 1 Then
                Dim cElement As ParameterValue = Values(LstValues.SelectedIndex)
                Dim intNewIndex As Integer = LstValues.SelectedIndex + 1

                Values.RemoveAt(LstValues.SelectedIndex)
                Values.Insert(intNewIndex, cElement)

                Dim objItem = LstValues.Items(LstValues.SelectedIndex)
                LstValues.Items.RemoveAt(LstValues.SelectedIndex)
                LstValues.Items.Insert(intNewIndex, objItem)

                LstValues.SelectedIndex = intNewIndex
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnOkay_Click(sender As Object, e As EventArgs) Handles BtnOkay.Click
        Me.Close()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        ' Values now refers to the same list object as OriginalList; this handler does not close
        ' the form.
        Values = OriginalList
    End Sub

    Private Sub VDMValuesList_Load(sender As Object, e As EventArgs) Handles Me.Load
        LstValues.Items.Clear()
        For intI As Integer = 0 To Values.Count - 1
            ' Only the Value text is shown; Description is edited in the grid.
            Dim intIndex As Integer = LstValues.Items.Add(Values(intI).Value)
        Next
    End Sub

    Private Sub LstValues_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LstValues.SelectedIndexChanged
        Try
            If LstValues.SelectedIndex >= 0 Then
                Select Case LstValues.SelectedIndex
                    Case Else
                        ' The grid edits the entry object itself, so changes land in Values
                        ' directly.
                        Me.PropertyGridControl1.SelectedObject = Values(LstValues.SelectedIndex)
                End Select
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub PropertyGridControl1_CellValueChanged(sender As Object, e As DevExpress.XtraVerticalGrid.Events.CellValueChangedEventArgs) Handles PropertyGridControl1.CellValueChanged
        Try
            If LstValues.SelectedIndex >= 0 Then
                Select Case LstValues.SelectedIndex
                    Case Else
                        ' Refreshes the visible text after a grid edit, so changing Value to "A"
                        ' shows "A" in the list.
                        LstValues.Items(LstValues.SelectedIndex) = Values(LstValues.SelectedIndex).Value
                End Select
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
End Namespace
