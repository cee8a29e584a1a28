''' <summary>
''' Lists the saved connection profiles and lets the user pick one by button or double-click,
''' storing the chosen name in Connection and closing the form. Connection stays empty when the form
''' closes without a selection, so the caller reads it after the form has closed.
''' </summary>
Public Class OpenConnection
    Public Connection As String = ""
    Private Sub OpenConnection_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim connectionsList As ArrayList = GlobalVars.GetConnectionProfiles

        With lstConnections
            For I = 0 To connectionsList.Count - 1
                .Items.Add(connectionsList(I))
            Next
        End With

    End Sub

    Private Sub btnOpenConnection_Click(sender As Object, e As EventArgs) Handles btnOpenConnection.Click
        ' Does nothing when no item is selected, so Connection is left unchanged.
        If lstConnections.SelectedItem Is Nothing Then Exit Sub
        Connection = lstConnections.SelectedItem.ToString
        Me.Close()
    End Sub

    Private Sub lstConnections_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles lstConnections.MouseDoubleClick
        If lstConnections.SelectedItem Is Nothing Then Exit Sub
        Connection = lstConnections.SelectedItem.ToString
        Me.Close()
    End Sub
End Class
