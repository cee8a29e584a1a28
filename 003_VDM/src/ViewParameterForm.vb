' Edits and reorders a list of ViewParameter objects. On load, each entry's Name fills LstValues.
' Selecting a row shows the matching object in the property grid, and grid edits refresh that
' row's text. Remove, up and down apply the same change to Values and to LstValues.Items so their
' indexes stay paired. Cancel points Values at OriginalList.
Imports DevExpress.XtraVerticalGrid.Events

Public Class ViewParameterForm
    ''' <summary>
    ''' Row i of LstValues always stands for Values(i), so every change to one list is mirrored in
    ''' the other.
    ''' </summary>
    Public Values As New List(Of ViewParameter)


    Public OriginalList As New List(Of ViewParameter)


    Private Sub BtnAdd_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub BtnRemove_Click(sender As Object, e As EventArgs)
        Try
            If LstValues.SelectedIndex >= 0 Then
                ' Values is changed first, while SelectedIndex still points at the chosen row.
                Values.RemoveAt(LstValues.SelectedIndex)
                LstValues.Items.RemoveAt(LstValues.SelectedIndex)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnUp_Click(sender As Object, e As EventArgs)
        Try
            If LstValues.SelectedIndex > 0 Then

                Dim item = Values.Item(LstValues.SelectedIndex)
                Dim i As Integer = LstValues.SelectedIndex - 1
                ' SelectedIndex is unchanged here because only Values has been modified. For
                ' example, a selection at 3 moves the item to 2 in both lists, and the selection
                ' follows it to 2.
                Values.RemoveAt(LstValues.SelectedIndex)
                Values.Insert(i, item)

                Dim itemText = LstValues.Items(LstValues.SelectedIndex)
                LstValues.Items.RemoveAt(LstValues.SelectedIndex)
                LstValues.Items.Insert(i, itemText)
                LstValues.SelectedIndex = i
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub BtnDown_Click(sender As Object, e As EventArgs)
        Try
            If LstValues.SelectedIndex < LstValues.Items.Count - 1 Then


                Dim item = Values.Item(LstValues.SelectedIndex)
                ' The last row fails the check above and stays where it is. Otherwise an item at 1
                ' of 4 rows moves to 2.
                Dim i As Integer = LstValues.SelectedIndex + 1
                Values.RemoveAt(LstValues.SelectedIndex)
                Values.Insert(i, item)

                Dim itemText = LstValues.Items(LstValues.SelectedIndex)
                LstValues.Items.RemoveAt(LstValues.SelectedIndex)
                LstValues.Items.Insert(i, itemText)
                LstValues.SelectedIndex = i
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnOkay_Click(sender As Object, e As EventArgs) Handles BtnOkay.Click

        Close()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click

        ' This swaps the reference rather than copying contents.
        Values = OriginalList
    End Sub

    Private Sub VDMValuesList_Load(sender As Object, e As EventArgs) Handles Me.Load

        For i As Integer = 0 To Values.Count - 1
            Values.Item(i).AllowValueEdit = True
        Next
        ' The box is cleared before refilling so a second Load doesn't duplicate rows.
        LstValues.Items.Clear()

        For i As Integer = 0 To Values.Count - 1
            LstValues.Items.Add(Values.Item(i).Name)
            Values.Item(i).AllowValueEdit = True
        Next
    End Sub

    Private Sub LstValues_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LstValues.SelectedIndexChanged
        Try
            If LstValues.SelectedIndex >= 0 Then
                ' The grid edits the object itself, so changes land in Values directly.
                PropertyGridExecutions.SelectedObject = Values.Item(LstValues.SelectedIndex)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub PropertyGridExecutions_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles PropertyGridExecutions.CellValueChanged
        Try
            If LstValues.SelectedIndex >= 0 Then
                ' The row text is rewritten from Name so renames show up in the list.
                LstValues.Items.Item(LstValues.SelectedIndex) = Values.Item(LstValues.SelectedIndex).Name
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnCopyExecution_Click(sender As Object, e As EventArgs)


    End Sub

    Private Sub BtnAddExecutionViaWizard_Click(sender As Object, e As EventArgs)

    End Sub
End Class
