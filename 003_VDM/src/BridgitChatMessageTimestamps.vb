' Attaches a UTC timestamp to user and assistant chat messages without changing the message
' objects, using a weak table so an entry goes away once its message is collected. GetTimestampUtc
' stamps a message with the current time the first time it is queried, and RestoreTimestamp puts a
' saved time in place.
Imports System.Runtime.CompilerServices
Imports DevExpress.AIIntegration.Blazor.Chat

Friend Module BridgitChatMessageTimestamps

    Private ReadOnly Timestamps As New ConditionalWeakTable(Of BlazorChatMessage, MessageTime)()

    Friend Function GetTimestampUtc(message As BlazorChatMessage) As DateTimeOffset?
        If message Is Nothing OrElse (message.Role <> ChatMessageRole.User AndAlso message.Role <> ChatMessageRole.Assistant) Then Return Nothing
        ' A message with no text and no files gets no entry yet, so its stamp is taken when it is
        ' first queried with content.
        If String.IsNullOrEmpty(message.Content) AndAlso (If(message.Files?.Count, 0) > 0) = False Then Return Nothing
        ' GetValue runs the factory only when no entry exists, so later calls return the first
        ' recorded time.
        Return Timestamps.GetValue(message, Function() New MessageTime() With {.Utc = DateTimeOffset.UtcNow}).Utc
    End Function

    Friend Sub RestoreTimestamp(message As BlazorChatMessage, timestampUtc As DateTimeOffset?)
        If message Is Nothing Then Return
        ' An existing entry is overwritten. Restoring Nothing leaves an entry whose Utc is
        ' Nothing, so GetTimestampUtc then returns Nothing instead of stamping the message.
        Timestamps.GetValue(message, Function() New MessageTime()).Utc = If(
            timestampUtc.HasValue,
            CType(timestampUtc.Value.ToUniversalTime(), DateTimeOffset?),
            CType(Nothing, DateTimeOffset?))
    End Sub

    Private NotInheritable Class MessageTime
        Public Property Utc As DateTimeOffset?
    End Class

End Module
