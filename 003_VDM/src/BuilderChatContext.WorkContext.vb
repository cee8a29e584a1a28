Partial Public Class BuilderChatContext

    ''' <summary>The work contexts last offered in this chat, with the one the user picked among them.</summary>
    Friend Property WorkContextSnapshot As BridgitWorkContextSnapshot

    Friend Function GetWorkContextSnapshot() As BridgitWorkContextSnapshot
        Return WorkContextSnapshot
    End Function

    ''' <summary>Records the user's pick; False when the snapshot offers no such context.</summary>
    Friend Function TrySelectWorkContext(contextId As String, snapshot As BridgitWorkContextSnapshot) As Boolean
        If snapshot Is Nothing OrElse Not snapshot.Contexts.Any(Function(item) String.Equals(item.Id, contextId, StringComparison.Ordinal)) Then Return False
        snapshot.SelectedContextId = contextId
        WorkContextSnapshot = snapshot
        Return True
    End Function

End Class
