''' <summary>
''' Lets the user tick connection profiles and returns the ticked ones through Connections, with
''' Loaded marking a confirmed choice; a caller can fill Connections before showing the form to
''' pre-tick matching entries.
''' </summary>
Public Class LoadSelection

    Public Connections As New List(Of String)
    Public Loaded As Boolean = False

    Private Sub BtnOpenConnection_Click(sender As Object, e As EventArgs) Handles btnOpenConnection.Click
        Try
            For x = 0 To LstConnections.CheckedItems.Count - 1

                Connections.Add(LstConnections.CheckedItems(x).ToString)
            Next

            ' Set only after every ticked item is collected, so closing the form any other way
            ' leaves Loaded False.
            Loaded = True

            Me.Close()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LoadSelection_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim aList As ArrayList = GlobalVars.GetConnectionProfiles()

        With LstConnections
            For x = 0 To aList.Count - 1
                .Items.Add(aList(x))
            Next

        End With
        For x = 0 To LstConnections.Items.Count - 1
            ' Matching is on the item's Value as a string, so pre-filled names must equal profile
            ' values exactly.
            If Connections.Contains(CStr(LstConnections.Items(x).Value)) Then
                LstConnections.Items(x).CheckState = CheckState.Checked
            End If
        Next
        ' Cleared after pre-ticking, so confirming holds only the items ticked at that moment,
        ' without duplicates of the pre-filled names.
        Connections = New List(Of String)
    End Sub
End Class
