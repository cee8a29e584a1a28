''' <summary>
''' Watches at most one owner form and calls the supplied callback once that form closes or is
''' disposed. Watch swaps subscriptions: it detaches from the previous form, attaches to the new
''' one, and passing Nothing simply stops watching. A form that is already disposed or disposing
''' fires the callback immediately. Before the callback runs, the watch is cleared, so only the
''' first of FormClosed or Disposed acts, and events from a form no longer watched are ignored.
''' </summary>
Friend NotInheritable Class BridgitWorkContextOwnerLifetime
    Private ReadOnly _unavailable As Action(Of Form)
    Private _owner As Form

    Friend Sub New(unavailable As Action(Of Form))
        _unavailable = unavailable
    End Sub

    Friend Sub Watch(owner As Form)
        If ReferenceEquals(_owner, owner) Then
            Return
        End If

        If _owner IsNot Nothing Then
            RemoveHandler _owner.FormClosed, AddressOf OwnerClosed
            RemoveHandler _owner.Disposed, AddressOf OwnerDisposed
        End If

        _owner = owner
        If owner Is Nothing Then
            Return
        End If

        If owner.IsDisposed OrElse owner.Disposing Then
            OwnerUnavailable(owner)
            Return
        End If

        AddHandler owner.FormClosed, AddressOf OwnerClosed
        AddHandler owner.Disposed, AddressOf OwnerDisposed
    End Sub

    Private Sub OwnerClosed(ByVal sender As Object, ByVal args As FormClosedEventArgs)
        OwnerUnavailable(TryCast(sender, Form))
    End Sub

    Private Sub OwnerDisposed(ByVal sender As Object, ByVal args As EventArgs)
        OwnerUnavailable(TryCast(sender, Form))
    End Sub

    Private Sub OwnerUnavailable(owner As Form)
        If owner Is Nothing OrElse Not ReferenceEquals(_owner, owner) Then
            Return
        End If

        Watch(Nothing)
        _unavailable(owner)
    End Sub
End Class
