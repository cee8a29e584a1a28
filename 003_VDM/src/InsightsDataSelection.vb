''' <summary>
''' Lets the user pick one data file, shown by its creation time, and returns its name through
''' Selection when Load closes the form. The caller fills FileNames and FileCreatedTimes in matching
''' order before showing it, so list row i stands for FileNames(i). Load is enabled only while the
''' selected row falls inside FileNames. A click without a valid row shows a message instead of
''' closing. If the form closes any other way, Selection keeps whatever value it had before.
''' </summary>
Public Class InsightsDataSelection
    Public FileNames As List(Of String) = New List(Of String)
    Public FileCreatedTimes As List(Of DateTime) = New List(Of DateTime)
    Public Selection As String


    Private Sub btnLoad_Click(sender As Object, e As EventArgs) Handles btnLoad.Click
        If LstFiles.SelectedIndex < 0 OrElse LstFiles.SelectedIndex >= FileNames.Count Then
            DevExpress.XtraEditors.XtraMessageBox.Show("No data available to load.", "No Data Available")
            UpdateLoadButtonState()
            Return
        End If

        Selection = FileNames.Item(LstFiles.SelectedIndex)
        Me.Close()
    End Sub

    Private Sub InsightsDataSelection_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        For i = 0 To FileNames.Count - 1
            ' Both lists are read with the same index, so FileCreatedTimes needs at least as many
            ' entries as FileNames.
            LstFiles.Items.Add(FileCreatedTimes(i).ToShortDateString & " " & FileCreatedTimes(i).ToLongTimeString)
        Next

        If LstFiles.ItemCount > 0 Then
            LstFiles.SelectedIndex = 0
        End If

        UpdateLoadButtonState()
    End Sub

    Private Sub LstFiles_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LstFiles.SelectedIndexChanged
        UpdateLoadButtonState()
    End Sub

    Private Sub UpdateLoadButtonState()
        btnLoad.Enabled = FileNames.Count > 0 AndAlso
            LstFiles.SelectedIndex >= 0 AndAlso
            LstFiles.SelectedIndex < FileNames.Count
    End Sub

End Class
