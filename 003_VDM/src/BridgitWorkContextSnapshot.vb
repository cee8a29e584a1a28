Partial Friend NotInheritable Class BridgitWorkContextSnapshot

    ''' <summary>The context the user picked from this snapshot, if any.</summary>
    Friend Property SelectedContextId As String

    ''' <summary>True when the request could go to more than one other context, so the user has to pick one.</summary>
    Friend ReadOnly Property RequiresExplicitContextSelection As Boolean
        Get
            Return Contexts.Where(Function(item) Not item.IsCurrent).Count() > 1
        End Get
    End Property

    ''' <summary>The context the user picked in the chat's last offered snapshot, or Nothing.</summary>
    Friend Shared Function ResolveSelectedContextId(chatId As String) As String
        Dim context As BuilderChatContext = Nothing
        If String.IsNullOrWhiteSpace(chatId) OrElse Not BuilderChatContextRegistry.TryGet(chatId, context) Then Return Nothing
        Return context.WorkContextSnapshot?.SelectedContextId
    End Function

End Class
