' Captures one report viewer voice request: a copy of the context taken at construction, and the
' request's cancellation token. Long-running work calls ThrowIfSuperseded between steps, so it
' stops when the token is cancelled or when the registry no longer treats this snapshot as
' current.
Imports System.Threading

Friend NotInheritable Class ReportViewerRequestSnapshot
    Friend Sub New(context As ReportViewerVoiceContext,
                   cancellationToken As CancellationToken)
        ' Copying means later changes to the live context do not alter what this request works
        ' with.
        Me.Context = context.Copy()
        Me.CancellationToken = cancellationToken
    End Sub

    Friend ReadOnly Property Context As ReportViewerVoiceContext
    Friend ReadOnly Property CancellationToken As CancellationToken

    Friend Sub ThrowIfSuperseded()
        CancellationToken.ThrowIfCancellationRequested()
        ' Being superseded is raised as OperationCanceledException, so callers handle it the same
        ' way as ordinary cancellation.
        If Not ReportViewerVoiceContextRegistry.IsCurrent(Me) Then
            Throw New OperationCanceledException(
                "The report context changed before this request completed.",
                CancellationToken)
        End If
    End Sub
End Class
