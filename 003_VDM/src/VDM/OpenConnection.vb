' Fills a list box with the entries returned by GetConnections and, on button click or
' double-click, stores the selected entry's text in Connection before closing.
Imports DevExpress.XtraEditors
Namespace VDM
Public Class OpenConnection
    ''' <summary>
    ''' Read by the caller once the form closes; it stays empty when no entry was selected.
    ''' </summary>
    Public Connection As String = ""
    Private Sub OpenConnection_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Each entry is added as-is and shown by its ToString.
        Dim ConnectionList As ArrayList = GetConnections()
        With lstConnections
            For J = 0 To ConnectionList.Count - 1
                .Items.Add(ConnectionList(J))
            Next
        End With
    End Sub
    Private Sub btnOpenConnection_Click(sender As Object, e As EventArgs) Handles btnOpenConnection.Click
        ' Stores the selected item's text, if any. The double-click handler also stores its text before closing.
        If lstConnections.SelectedItem IsNot Nothing Then Connection = lstConnections.SelectedItem.ToString
        Close()
    End Sub
    Private Sub lstConnections_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles lstConnections.MouseDoubleClick
        If lstConnections.SelectedItem IsNot Nothing Then Connection = lstConnections.SelectedItem.ToString
        Close()
    End Sub
End Class
End Namespace
