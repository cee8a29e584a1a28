''' <summary>
''' Names the dashboard runtime state a data read is taken under; reads under the same state may
''' share rows. None is a read of the sources as they stand.
''' </summary>
Friend NotInheritable Class DashboardStateCoordinator
    Public Shared ReadOnly None As New DashboardStateCoordinator("")

    Public Sub New(stateKey As String)
        Me.StateKey = If(stateKey, "")
    End Sub

    Public ReadOnly Property StateKey As String
End Class
