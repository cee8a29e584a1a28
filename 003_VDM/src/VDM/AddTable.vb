' A dialog that loads the table names of the selected connection into a list, narrows the list as
' the user types a filter, and puts the chosen name in Table when the add button closes the
' dialog.
Option Compare Text

Namespace VDM
Public Class AddTable
    Public Table As String = ""
    Dim tables As New List(Of String)
    Private Sub AddTable_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        tables = ModDatabase.TableList(ModDatabase.SelectedConnection)

        FilterTables("")

    End Sub

    Private Sub FilterTables(ByVal Filter As String)
        Me.lstTables.Items.Clear()
        If Filter = "" Then
            For i As Integer = 0 To tables.Count - 1
                lstTables.Items.Add(tables(i))
            Next
        Else
            For i As Integer = 0 To tables.Count - 1
                ' Contains does not follow Option Compare Text, so both sides are upper-cased to
                ' get a case-insensitive substring match.
                If tables(i).ToUpper.Contains(Filter.ToUpper) Then
                    lstTables.Items.Add(tables(i))
                End If
            Next
        End If
    End Sub

    Private Sub btnAddTable_Click(sender As Object, e As EventArgs) Handles btnAddTable.Click
        ' If no item is selected, Table keeps its current value, and the dialog closes either way.
        If lstTables.SelectedItem IsNot Nothing Then Table = lstTables.SelectedItem.ToString
        Me.Close()
    End Sub


    Private Sub TxtFilter_EditValueChanged(sender As Object, e As EventArgs) Handles TxtFilter.EditValueChanged
        Try
            FilterTables(TxtFilter.EditValue)
        Catch ex As Exception

        End Try

    End Sub
End Class
End Namespace
