' Dialog that lists files by creation time and returns the chosen file name in Selection. The
' caller fills FileNames and FileCreatedTimes as parallel lists before showing it. Selection stays
' Nothing if the dialog closes without a load.
Namespace VDM
Public Class InsightsDataSelection
    Public FileNames As New List(Of String)
    Public FileCreatedTimes As New List(Of DateTime)
    Public Selection As String

    Private Sub btnLoad_Click(sender As Object, e As System.EventArgs) Handles btnLoad.Click
        If LstFiles.SelectedIndex < 0 Then Exit Sub
        Selection = FileNames(LstFiles.SelectedIndex)
        Me.Close()
    End Sub

    Private Sub InsightsDataSelection_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        For i As Integer = 0 To FileNames.Count - 1
            LstFiles.Items.Add(FileCreatedTimes(i).ToShortDateString & " " & FileCreatedTimes(i).ToLongTimeString)
        Next
    End Sub
End Class
End Namespace
