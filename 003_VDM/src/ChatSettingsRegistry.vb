' Keeps one settings object per chat id in a process-wide, thread-safe map, where the latest
' Upsert for an id replaces the earlier one and ids compare case-sensitively.
Imports System.Collections.Concurrent

Public Module ChatSettingsRegistry

    Private ReadOnly _map As New ConcurrentDictionary(Of String, BridgeitSettings)(StringComparer.Ordinal)

    Public Sub Upsert(chatId As String, settings As BridgeitSettings)
        _map(chatId) = settings
    End Sub

    Public Function TryGet(chatId As String, ByRef settings As BridgeitSettings) As Boolean
        Return _map.TryGetValue(chatId, settings)
    End Function

    ''' <summary>
    ''' Removing an id that was never stored is a no-op, and the removed settings object is
    ''' discarded.
    ''' </summary>
    Friend Sub Remove(chatId As String)
        Dim removed As BridgeitSettings = Nothing
        _map.TryRemove(chatId, removed)
    End Sub

End Module
