Partial Friend Module BridgitChatLogger

    ''' <summary>Writes the event off the caller's thread; the caller may await the write.</summary>
    Friend Function LogEventAsync(chatId As String, eventType As String, payload As Object, Optional connectionName As String = "", Optional chatType As String = "") As Task
        Return Task.Run(Sub() LogEvent(chatId, eventType, payload, connectionName, chatType))
    End Function

    ''' <summary>Writes the event with the time it happened, off the caller's thread.</summary>
    Friend Function LogTimedEventAsync(chatId As String, eventType As String, payload As Object, Optional chatType As String = "") As Task
        Dim occurredAtUtc = Date.UtcNow
        Return Task.Run(Sub() LogEvent(chatId, eventType, New With {.OccurredAtUtc = occurredAtUtc, .Payload = payload}, "", chatType))
    End Function

End Module
