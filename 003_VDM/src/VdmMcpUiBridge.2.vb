' Bridges MCP requests onto VDM's desktop form. Each public method first checks that the form can
' still accept posted work. It then queues the real work onto the UI thread with BeginInvoke and
' returns a task that either the queued work or a cancellation completes. The master-job path goes
' through the shared DispatchMasterJobAsync, where a state flag lets either the UI work or
' cancellation claim the outcome, but not both. The two view methods instead let cancellation
' complete the task at any time, and skip the UI work only if it has not started yet.
Imports System.Threading

Friend NotInheritable Class VdmMcpUiBridge
    Implements IVdmMcpUserInterface

    ''' <summary>
    ''' The form whose UI thread runs all queued work; its disposal state is checked before posting,
    ''' and again inside the posted callbacks of the master-job and query-view paths, since a close
    ''' may start in between.
    ''' </summary>
    Private ReadOnly owner As VDMMain

    Friend Sub New(mainForm As VDMMain)
        owner = mainForm
    End Sub

    Public Function RunMasterJobAsync _
        (plan As VdmMcpMasterJobRunPlan,
         verify As Action,
         cancellationToken As CancellationToken) _
        As Task(Of Object) Implements IVdmMcpUserInterface.RunMasterJobAsync

        cancellationToken.ThrowIfCancellationRequested()

        ' BeginInvoke needs a live window handle, so a form that is closing or has no handle yet
        ' is rejected here rather than failing inside the post.
        If owner.IsDisposed OrElse owner.Disposing OrElse Not owner.IsHandleCreated Then
            Throw New ModelContextProtocol.McpException("VDM's desktop window is unavailable.")
        End If

        Return DispatchMasterJobAsync(
            Sub(action As Action)
                ' Posts without waiting; whether the posted action actually runs the job is
                ' decided inside DispatchMasterJobAsync.
                owner.BeginInvoke(New MethodInvoker(Sub() action()))
            End Sub,
            Function() As Object
                ' Queued work can run after the form has begun closing, so disposal is checked
                ' again on the UI thread.
                If owner.IsDisposed OrElse owner.Disposing Then
                    Throw New ModelContextProtocol.McpException("VDM is closing.")
                End If

                Return owner.StartMcpMasterJob(plan, verify)
            End Function,
            cancellationToken)
    End Function

    ''' <summary>
    ''' Takes a dispatch delegate, so the race logic does not depend on a form. state is 0 while
    ''' pending, 1 once the work has started, and 2 once cancellation or a dispatch failure has won.
    ''' Whichever CompareExchange first moves it from 0 decides the result. For example, if the
    ''' token fires while the work is still queued, state becomes 2 and the task is cancelled, and
    ''' the work later sees 2 and does nothing. If the work moved state to 1 first, a later cancel
    ''' is ignored and the caller gets the job's result.
    ''' </summary>
    Friend Shared Async Function DispatchMasterJobAsync _
        (dispatch As Action(Of Action),
         action As Func(Of Object),
         token As CancellationToken) As Task(Of Object)

        token.ThrowIfCancellationRequested()

        ' RunContinuationsAsynchronously keeps awaiting code from running inline on the UI thread,
        ' or inside the cancellation callback, at the moment the task is completed.
        Dim completion As New TaskCompletionSource(Of Object)(
            TaskCreationOptions.RunContinuationsAsynchronously)
        Dim state As Integer = 0

        ' The registration is disposed only after the await finishes, which detaches the callback
        ' once the outcome is settled.
        Using registration As CancellationTokenRegistration =
            token.Register(
                Sub()
                    If Interlocked.CompareExchange(state, 2, 0) = 0 Then
                        completion.TrySetCanceled(token)
                    End If
                End Sub)

            Try
                dispatch(
                    Sub()
                        If Interlocked.CompareExchange(state, 1, 0) = 0 Then
                            Try
                                completion.TrySetResult(action())
                            Catch ex As Exception
                                completion.TrySetException(ex)
                            End Try
                        End If
                    End Sub)
            Catch ex As Exception
                ' If dispatch itself throws (BeginInvoke does when the handle is gone), the error
                ' faults the task unless cancellation has already claimed it.
                If Interlocked.CompareExchange(state, 2, 0) = 0 Then
                    completion.TrySetException(ex)
                End If
            End Try

            Return Await completion.Task.ConfigureAwait(False)
        End Using
    End Function

    Public Async Function ShowSavedViewAsync _
        (connectionId As String,
         document As VdmMcpNativeViewDocument,
         verify As Action,
         cancellationToken As CancellationToken) _
        As Task(Of Object) Implements IVdmMcpNativeViewUserInterface.ShowSavedViewAsync

        cancellationToken.ThrowIfCancellationRequested()

        If owner.IsDisposed OrElse owner.Disposing OrElse Not owner.IsHandleCreated Then
            Throw New ModelContextProtocol.McpException("VDM's desktop window is unavailable.")
        End If

        Dim completion As New TaskCompletionSource(Of Object)(
            TaskCreationOptions.RunContinuationsAsynchronously)

        ' There is no state flag here, so a cancel that arrives while the view is still opening
        ' completes the task as cancelled; the later TrySetResult then has no effect, though the
        ' view may still open.
        Using registration As CancellationTokenRegistration =
            cancellationToken.Register(Sub() completion.TrySetCanceled(cancellationToken))

            owner.BeginInvoke(New MethodInvoker(
                Sub()
                    ' Skips the work if cancellation already completed the task before the post
                    ' ran. verify runs on the UI thread before the view opens, and any exception
                    ' from it faults the task.
                    If Not completion.Task.IsCompleted Then
                        Try
                            cancellationToken.ThrowIfCancellationRequested()
                            verify()
                            completion.TrySetResult(owner.OpenMcpSavedView(connectionId, document))
                        Catch ex As Exception
                            completion.TrySetException(ex)
                        End Try
                    End If
                End Sub))

            Return Await completion.Task.ConfigureAwait(False)
        End Using
    End Function

    Public Async Function ShowViewAsync _
        (connectionId As String,
         sql As String,
         savedPath As String,
         cancellationToken As CancellationToken,
         Optional parameters As List(Of VdmMcpViewParameter) = Nothing) _
        As Task(Of Object) Implements IVdmMcpUserInterface.ShowViewAsync

        cancellationToken.ThrowIfCancellationRequested()

        If owner.IsDisposed OrElse owner.Disposing OrElse Not owner.IsHandleCreated Then
            Throw New ModelContextProtocol.McpException("VDM's desktop window is unavailable.")
        End If

        Dim completion As New TaskCompletionSource(Of Object)(
            TaskCreationOptions.RunContinuationsAsynchronously)

        Using registration As CancellationTokenRegistration =
            cancellationToken.Register(Sub() completion.TrySetCanceled(cancellationToken))

            owner.BeginInvoke(New MethodInvoker(
                Sub()
                    ' Same check as the saved-view path, followed by the disposal recheck that the
                    ' master-job path also makes.
                    If Not completion.Task.IsCompleted Then
                        Try
                            cancellationToken.ThrowIfCancellationRequested()

                            If owner.IsDisposed OrElse owner.Disposing Then
                                Throw New ModelContextProtocol.McpException("VDM is closing.")
                            End If

                            completion.TrySetResult(
                                owner.OpenMcpQueryView(connectionId, sql, savedPath, parameters))
                        Catch ex As Exception
                            completion.TrySetException(ex)
                        End Try
                    End If
                End Sub))

            Return Await completion.Task.ConfigureAwait(False)
        End Using
    End Function
End Class
