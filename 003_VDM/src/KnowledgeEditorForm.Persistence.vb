' Store operations started from the knowledge editor: busy state, progress text, success/failure
' reporting and reload of the editor afterwards (the partial files call these; none defined them).
Partial Public Class KnowledgeEditorForm

    ''' <summary>
    ''' Weighted progress adds a percentage to the status text; Unknown and Complete show the
    ''' message alone.
    ''' </summary>
    Private Enum PersistenceProgressKind
        Unknown
        Weighted
        Complete
    End Enum

    ''' <summary>
    ''' Each store operation gets its own scope, and the Ended flag lets every end path run against
    ''' it while the busy state is released only once.
    ''' </summary>
    Private NotInheritable Class PersistenceProgressScope
        Public Property StatusText As String = ""
        Public Property Kind As PersistenceProgressKind
        Public Property Progress As Double
        Public Property Succeeded As Boolean
        Public Property Failed As Boolean
        Public Property Ended As Boolean
        Public ReadOnly Property Cancellation As New System.Threading.CancellationTokenSource()
    End Class

    ''' <summary>
    ''' Holds the most recently begun scope; each BeginPersistenceOperation call overwrites it.
    ''' </summary>
    Private _persistenceOperationScope As PersistenceProgressScope
    Private _refreshSchemaCatalogPersistenceScope As PersistenceProgressScope
    ''' <summary>
    ''' Set on every successful completion and not cleared anywhere in these methods.
    ''' </summary>
    Private _persistedChanges As Boolean

    Private Function BeginPersistenceOperation(statusText As String) As PersistenceProgressScope
        Dim scope As New PersistenceProgressScope With {.StatusText = If(statusText, "")}
        _persistenceOperationScope = scope
        BeginKnowledgeBusyState(scope.StatusText)
        Return scope
    End Function

    ''' <summary>
    ''' Updates that arrive after the scope has ended or the form is disposed are dropped. In an
    ''' en-US culture, the message "Saving" with Weighted progress 0.4 shows "Saving (40%)".
    ''' </summary>
    Private Sub QueuePersistenceProgressUpdate(scope As PersistenceProgressScope, message As String, kind As PersistenceProgressKind, progress As Double)
        If scope Is Nothing OrElse scope.Ended OrElse IsDisposed Then Return
        scope.StatusText = If(message, "")
        scope.Kind = kind
        scope.Progress = progress
        Dim text = If(kind = PersistenceProgressKind.Weighted, $"{scope.StatusText} ({progress:P0})", scope.StatusText)
        ' Calls from a worker thread are marshalled to the UI thread with BeginInvoke, which does
        ' not wait for the label to change.
        If InvokeRequired Then
            BeginInvoke(Sub() _guidanceLabel.Text = text)
        Else
            _guidanceLabel.Text = text
        End If
    End Sub

    ''' <summary>Marks the operation done and ends its busy state; a later EndPersistenceOperation on it does nothing.</summary>
    Private Sub CompletePersistenceOperationAfterProgress(scope As PersistenceProgressScope, statusText As String)
        If scope Is Nothing OrElse scope.Ended Then Return
        scope.Succeeded = True
        scope.StatusText = If(statusText, "")
        _persistedChanges = True
        EndPersistenceOperation(scope)
        ' Written after EndPersistenceOperation, so the success text is the last value this method
        ' puts on the label.
        _guidanceLabel.Text = scope.StatusText
    End Sub

    Private Sub FailPersistenceOperation(scope As PersistenceProgressScope, message As String)
        ' With a Nothing scope, nothing is ended, but the error is still shown.
        If scope IsNot Nothing Then scope.Failed = True
        EndPersistenceOperation(scope)
        ShowError(message)
    End Sub

    Private Sub EndPersistenceOperation(scope As PersistenceProgressScope)
        If scope Is Nothing OrElse scope.Ended Then Return
        scope.Ended = True
        EndKnowledgeBusyState()
    End Sub

    Private Sub RunBackgroundPostSaveTask(name As String, work As Func(Of System.Threading.CancellationToken, Task), failureMessage As String)
        ' Fire-and-forget: the caller does not wait, the work gets CancellationToken.None, and a
        ' failure is reported on the UI thread unless the form is disposed.
        Task.Run(Async Function()
                     Try
                         Await work(System.Threading.CancellationToken.None).ConfigureAwait(False)
                     Catch ex As Exception
                         If Not IsDisposed Then BeginInvoke(Sub() ShowError(failureMessage))
                     End Try
                 End Function)
    End Sub

    ''' <summary>Runs one store change under the busy state, then reloads the editor from the store and shows the success text.</summary>
    Private Async Function RunPersistenceOperationAsync(operation As Func(Of System.Threading.CancellationToken, Task), successMessage As String, busyMessage As String) As Task
        Dim scope = BeginPersistenceOperation(busyMessage)
        Try
            ' ConfigureAwait(True) resumes on the UI thread, so the completion, reload and label
            ' updates below run there.
            Await operation(scope.Cancellation.Token).ConfigureAwait(True)
            CompletePersistenceOperationAfterProgress(scope, successMessage)
            LoadKnowledgeProfile()
            _guidanceLabel.Text = If(successMessage, "")
        Catch ex As Exception
            FailPersistenceOperation(scope, ex.Message)
        Finally
            ' Runs on every path; after completion or failure the Ended guard turns it into a
            ' no-op.
            EndPersistenceOperation(scope)
        End Try
    End Function

    ''' <summary>Runs the active section's refresh (the one its Refresh caption names); afterRefresh runs last.</summary>
    Private Async Function RefreshCurrentSectionAsync(Optional afterRefresh As Action = Nothing) As Task
        Await RefreshCurrentKnowledgeSectionAsync()
        afterRefresh?.Invoke()
    End Function
End Class
