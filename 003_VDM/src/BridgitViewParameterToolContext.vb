Option Compare Text

''' <summary>
''' What one assistant's view-parameter tool calls work against: the live view, its connection,
''' the revision last issued to the assistant, and the host callbacks that run on the main window.
''' </summary>
Friend NotInheritable Class BridgitViewParameterToolContext

    Friend Property ViewInfo As ViewInfo
    ''' <summary>The connection profile the view's SQL runs against.</summary>
    Friend Property DataSource As String
    ''' <summary>Revision issued by the last read or change; a call naming another one is stale.</summary>
    Friend RevisionToken As String
    Friend CurrentSql As String
    Friend PendingPreviewSql As String
    Friend ReadOnly Property SessionStore As New ExclusiveStore()

    Friend Property IsCurrentCheck As Func(Of Boolean)
    Friend Property Dispatch As Func(Of Func(Of System.Text.Json.Nodes.JsonObject), System.Threading.CancellationToken, Task(Of System.Text.Json.Nodes.JsonObject))
    Friend Property CompleteParameter As Func(Of String, String, String, ViewParameter, System.Text.Json.Nodes.JsonObject)
    Friend Property CompleteEntity As Func(Of String, String, String, String, System.Text.Json.Nodes.JsonObject)
    ''' <summary>Checks that SQL stored in a definition (lookup, default, fragment) is read-only.</summary>
    Friend Property IsDefinitionSqlReadOnly As Func(Of String, Boolean)

    ''' <summary>False once the view, the request or the Bridgit session that captured it has gone.</summary>
    Friend Function IsCurrent() As Boolean
        Return IsCurrentCheck IsNot Nothing AndAlso IsCurrentCheck.Invoke()
    End Function

    Friend Function DispatchToMainUiAsync(action As Func(Of System.Text.Json.Nodes.JsonObject), token As System.Threading.CancellationToken) As Task(Of System.Text.Json.Nodes.JsonObject)
        Return Dispatch(action, token)
    End Function

    ''' <summary>Publishes a parameter change and returns its result with a fresh revision.</summary>
    Friend Function Complete(action As String, name As String, sql As String, parameter As ViewParameter) As System.Text.Json.Nodes.JsonObject
        Return CompleteParameter(action, name, sql, parameter)
    End Function

    ''' <summary>Publishes a change to another entity (e.g. a variable filter) with a fresh revision.</summary>
    Friend Function Complete(action As String, entity As String, name As String, sql As String) As System.Text.Json.Nodes.JsonObject
        Return CompleteEntity(action, entity, name, sql)
    End Function

    ''' <summary>
    ''' Runs one tool call at a time for this assistant, so a change never interleaves with another
    ''' call's checks.
    ''' </summary>
    Friend NotInheritable Class ExclusiveStore
        Private ReadOnly gate As New System.Threading.SemaphoreSlim(1, 1)
        Private ReadOnly lifetime As New System.Threading.CancellationTokenSource()

        Friend Async Function ExecuteExclusive(operationName As String, work As Func(Of System.Threading.CancellationToken, Task(Of System.Text.Json.Nodes.JsonObject))) As Task(Of System.Text.Json.Nodes.JsonObject)
            If lifetime.IsCancellationRequested Then Return BridgitViewParameterToolSession.Failure("stale_view", operationName & " ran after its view session ended; restart from the current view.")
            Await gate.WaitAsync().ConfigureAwait(False)
            Try
                Return Await work(lifetime.Token).ConfigureAwait(False)
            Finally
                gate.Release()
            End Try
        End Function

        ''' <summary>Ends the store: later calls fail as stale.</summary>
        Friend Sub Close()
            lifetime.Cancel()
        End Sub
    End Class

End Class
