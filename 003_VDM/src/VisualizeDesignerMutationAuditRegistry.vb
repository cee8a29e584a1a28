' Collects the lowercased, trimmed operation names applied to each dashboard object and lets a
' caller take them all at once. Record appends to a per-dashboard concurrent queue, and Drain
' empties that queue and returns its names in the order they were recorded.
Imports System.Collections.Concurrent
Imports System.Runtime.CompilerServices

Friend Module VisualizeDesignerMutationAuditRegistry

    ''' <summary>
    ''' ConditionalWeakTable matches keys by reference and drops a queue once its dashboard object
    ''' is collected.
    ''' </summary>
    Private ReadOnly OperationsByDashboard As New ConditionalWeakTable(Of Object, ConcurrentQueue(Of String))()

    Public Sub Record(dashboard As Object, operations As IEnumerable(Of VisualizeDesignerOperation))

        If dashboard Is Nothing Then Return
        ' The queue is created on the first call even if no operation qualifies.
        Dim queue = OperationsByDashboard.GetValue(dashboard, Function(ignored) New ConcurrentQueue(Of String)())
        For Each operation In (If(operations, Enumerable.Empty(Of VisualizeDesignerOperation)()))
            If operation IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(operation.operation) Then
                queue.Enqueue(operation.operation.Trim().ToLowerInvariant())
            End If
        Next

    End Sub

    Public Function Drain(dashboard As Object) As List(Of String)

        Dim result As New List(Of String)()
        If dashboard Is Nothing Then Return result
        Dim queue As ConcurrentQueue(Of String) = Nothing
        If Not OperationsByDashboard.TryGetValue(dashboard, queue) Then Return result

        Dim value As String = Nothing
        ' Dequeues until the queue is empty, so names enqueued during the loop may also be
        ' returned.
        Do While queue.TryDequeue(value)
            result.Add(value)
        Loop
        Return result

    End Function

End Module
