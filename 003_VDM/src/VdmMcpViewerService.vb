Partial Public MustInherit Class VdmMcpViewerService

    ''' <summary>The viewer service holds nothing of its own to release; derived services release theirs.</summary>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

End Class
