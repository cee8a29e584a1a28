' Lets the user reorder, remove and edit ViewParameter objects that are shown by name in a list
' box, with the selected one shown in a property grid. Values and the list box items stay
' index-aligned, because each move or removal changes both at the same position. The grid and list
' handlers look up Values by the list box's selected index. Okay only closes the form, and Cancel
' points Values at OriginalList.
Imports DevExpress.XtraVerticalGrid.Events

Namespace VDM
Public Class ViewParameterForm

    ''' <summary>
    ''' Entry i matches list box item i, and the list is filled before the form loads.
    ''' </summary>
    Public Values As New List(Of ViewParameter)
    Public OriginalList As New List(Of ViewParameter)

    Private Sub BtnNew_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub BtnRemove_Click(sender As Object, e As EventArgs)

        Try
            ' Values changes first while the list box still holds the old selection, so both
            ' removals use the same index.
            If LstValues.SelectedIndex >= 0 Then
                Values.RemoveAt(LstValues.SelectedIndex)
                LstValues.Items.RemoveAt(LstValues.SelectedIndex)
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnUp_Click(sender As Object, e As EventArgs)
        Try
            ' Index 0 has nothing above it. For example, selection 2 gives TmpIndex 1, so the item
            ' is removed at 2 and reinserted at 1 in both lists, and the selection follows it.
            If LstValues.SelectedIndex > 0 Then

                Dim TmpParam As ViewParameter = Values(LstValues.SelectedIndex)
                Dim TmpIndex As Integer = LstValues.SelectedIndex - 1
                Values.RemoveAt(LstValues.SelectedIndex)
                Values.Insert(TmpIndex, TmpParam)

                ' The list box is still unchanged, so its selected index still points at the
                ' moving item's text.
                Dim tmptext As Object = LstValues.Items(LstValues.SelectedIndex)
                LstValues.Items.RemoveAt(LstValues.SelectedIndex)
                LstValues.Items.Insert(TmpIndex, tmptext)
                LstValues.SelectedIndex = TmpIndex
            End If
        Catch ex As Exception

        End Try


    End Sub

    Private Sub BtnDown_Click(sender As Object, e As EventArgs)
        Try
            ' With four items and selection 1, TmpIndex is 2, so after removal at 1 the item is
            ' reinserted after the entry that was at 2.
            If LstValues.SelectedIndex < LstValues.Items.Count - 1 Then

                Dim TmpParam As ViewParameter = Values(LstValues.SelectedIndex)
                Dim TmpIndex As Integer = LstValues.SelectedIndex + 1

                Values.RemoveAt(LstValues.SelectedIndex)
                Values.Insert(TmpIndex, TmpParam)

                Dim tmptext As Object = LstValues.Items(LstValues.SelectedIndex)
                LstValues.Items.RemoveAt(LstValues.SelectedIndex)
                LstValues.Items.Insert(TmpIndex, tmptext)
                LstValues.SelectedIndex = TmpIndex
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnOkay_Click(sender As Object, e As EventArgs) Handles BtnOkay.Click

        Me.Close()

    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click

        ' This makes Values refer to the OriginalList object itself, and the form stays open.
        Values = OriginalList

    End Sub

    Private Sub ViewParameterForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        For f1 As Integer = 0 To Values.Count - 1
            Values(f1).AllowValueEdit = True
        Next
        ' The list box is rebuilt from Values so that item i shows Values(i).Name.
        LstValues.Items.Clear()
        For f1 As Integer = 0 To Values.Count - 1
            LstValues.Items.Add(Values(f1).Name)
            Values(f1).AllowValueEdit = True
        Next
    End Sub

    Private Sub LstValues_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LstValues.SelectedIndexChanged
        Try
            If LstValues.SelectedIndex >= 0 Then
                ' The grid edits the ViewParameter object itself, so its changes land directly in
                ' Values.
                PropertyGridExecutions.SelectedObject = Values(LstValues.SelectedIndex)
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub PropertyGridControl1_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles PropertyGridExecutions.CellValueChanged
        Try
            If LstValues.SelectedIndex >= 0 Then
                ' Reads Name again after any cell edit so that a renamed parameter shows its new
                ' name in the list.
                LstValues.Items(LstValues.SelectedIndex) = Values(LstValues.SelectedIndex).Name

            End If
        Catch ex As Exception

        End Try


    End Sub

    Private Sub PnlList_Paint(sender As Object, e As EventArgs)

    End Sub

    Private Sub ListBoxControl_ParameterList_SelectedValueChanged(sender As Object, e As EventArgs)

    End Sub


End Class
End Namespace
