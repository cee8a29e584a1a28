' Edits a list of ParameterValue entries in a dialog, keeping Values and the LstValues items in
' step by index so that item i shows Values(i).Value. Load fills the list box from Values, and
' selecting an item hands that object to the property grid, whose edits are copied back into the
' list text. Add, remove, up and down change both collections at the same index.
Imports DevExpress.XtraVerticalGrid.Events

Public Class VDMValuesList
    ''' <summary>
    ''' Working list that the buttons change; Load reads it, so it must be set before the form is
    ''' shown.
    ''' </summary>
    Public Values As New List(Of ParameterValue)
    Public OriginalList As New List(Of ParameterValue)


    Private Sub BtnAdd_Click(sender As Object, e As EventArgs) Handles BtnAdd.Click
        ' New entries start with Value "Value" and an empty Description, matching the text added
        ' to the list box.
        Values.Add(New ParameterValue With {.Value = "Value", .Description = ""})
        LstValues.Items.Add("Value")
    End Sub

    Private Sub BtnRemove_Click(sender As Object, e As EventArgs) Handles BtnRemove.Click
        Try
            If LstValues.SelectedIndex >= 0 Then
                ' Values is removed first, while SelectedIndex still points at the chosen item;
                ' removing the list box item afterwards changes the selection.
                Values.RemoveAt(LstValues.SelectedIndex)
                LstValues.Items.RemoveAt(LstValues.SelectedIndex)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnUp_Click(sender As Object, e As EventArgs) Handles BtnUp.Click

        Try
            If LstValues.SelectedIndex > 0 Then
                ' The item and target index are taken before removal. For selection 2, the item
                ' goes to index 1 in both collections and the selection follows it.
                Dim aItem = Me.Values.Item(LstValues.SelectedIndex)
                Dim aIndex = LstValues.SelectedIndex - 1

                Values.RemoveAt(LstValues.SelectedIndex)
                Values.Insert(aIndex, aItem)

                Dim tempValue = LstValues.Items.Item(LstValues.SelectedIndex)
                LstValues.Items.RemoveAt(LstValues.SelectedIndex)
                LstValues.Items.Insert(aIndex, tempValue)

                LstValues.SelectedIndex = aIndex
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnDown_Click(sender As Object, e As EventArgs) Handles BtnDown.Click
        Try

            ' With no selection, SelectedIndex is -1, the check passes, and Item(-1) throws into
            ' the empty Catch, so nothing moves.
            If LstValues.SelectedIndex < Me.LstValues.Items.Count - 1 Then
                Dim aItem = Me.Values.Item(LstValues.SelectedIndex)
                Dim aIndex = LstValues.SelectedIndex + 1

                Values.RemoveAt(LstValues.SelectedIndex)
                Values.Insert(aIndex, aItem)

                Dim tempValue = LstValues.Items.Item(LstValues.SelectedIndex)
                LstValues.Items.RemoveAt(LstValues.SelectedIndex)
                LstValues.Items.Insert(aIndex, tempValue)

                LstValues.SelectedIndex = aIndex
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnOkay_Click(sender As Object, e As EventArgs) Handles BtnOkay.Click
        Me.Close()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click

        Values = OriginalList
    End Sub

    Private Sub VDMValuesList_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.LstValues.Items.Clear()
        For i = 0 To Values.Count - 1
            LstValues.Items.Add(Values(i).Value)
        Next
    End Sub

    Private Sub LstValues_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LstValues.SelectedIndexChanged
        Try
            If LstValues.SelectedIndex >= 0 Then
                ' The grid gets the ParameterValue itself, so its edits change the entry in Values
                ' directly.
                PropertyGridControl1.SelectedObject = Me.Values(LstValues.SelectedIndex)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub PropertyGridControl1_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles PropertyGridControl1.CellValueChanged
        Try
            If LstValues.SelectedIndex >= 0 Then
                ' Copies the edited Value back into the list text so the item shows the new name.
                LstValues.Items.Item(LstValues.SelectedIndex) = Me.Values(LstValues.SelectedIndex).Value
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
