' The callback BridgitWorkContextOwnerLifetime gets (BridgeIt_Form.HistoryDtosAndWorkContextTypes.vb names it; no file wrote it).
Partial Public Class BridgeIt_Form
    ''' <summary>The designer that owned the work context closed or was disposed: recover or release the chat.</summary>
    Private Async Sub WorkContextOwnerUnavailable(owner As Form)
        If IsDisposed OrElse Disposing Then Return
        Await HandleWorkContextOwnerClosedAsync(owner, TryCast(aiChat?.Tag, String), _activeStandaloneContextKey)
    End Sub
End Class
