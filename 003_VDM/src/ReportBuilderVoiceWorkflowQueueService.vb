''' <summary>
''' Buffers voice workflow messages on a chat context and delivers them one at a time through
''' ReportBuilderVoiceWorkflowDispatchRegistry. Enqueue creates the queue on first use, appends a
''' non-blank message and returns the new length, or 0 when it rejects the input. TryDispatchNext
''' peeks at the head and dequeues it only after dispatch returns True, so when no handler is
''' registered or the handler fails, the message stays queued. Example: with three messages queued
''' and a handler registered, one call delivers the first and sets queuedRemaining to 2; with no
''' handler it returns False with 3.
''' </summary>
Friend Module ReportBuilderVoiceWorkflowQueueService

    Friend Function Enqueue(context As BuilderChatContext, message As String) As Integer

        If context Is Nothing OrElse String.IsNullOrWhiteSpace(message) Then
            Return 0
        End If

        If context.PendingVoiceWorkflowMessages Is Nothing Then
            context.PendingVoiceWorkflowMessages = New System.Collections.Concurrent.ConcurrentQueue(Of String)()
        End If

        context.PendingVoiceWorkflowMessages.Enqueue(message)
        Return context.PendingVoiceWorkflowMessages.Count

    End Function

    Friend Function TryDispatchNext(chatId As String,
                                    context As BuilderChatContext,
                                    ByRef queuedRemaining As Integer) As Boolean

        queuedRemaining = 0

        If String.IsNullOrWhiteSpace(chatId) OrElse
           context Is Nothing OrElse
           context.PendingVoiceWorkflowMessages Is Nothing Then
            Return False
        End If

        Dim queuedMessage As String = Nothing
        If Not context.PendingVoiceWorkflowMessages.TryPeek(queuedMessage) OrElse
           String.IsNullOrWhiteSpace(queuedMessage) Then
            Return False
        End If

        If Not ReportBuilderVoiceWorkflowDispatchRegistry.TryDispatch(chatId, queuedMessage) Then
            queuedRemaining = context.PendingVoiceWorkflowMessages.Count
            Return False
        End If

        Dim consumedMessage As String = Nothing
        context.PendingVoiceWorkflowMessages.TryDequeue(consumedMessage)
        queuedRemaining = context.PendingVoiceWorkflowMessages.Count
        Return True

    End Function

End Module
