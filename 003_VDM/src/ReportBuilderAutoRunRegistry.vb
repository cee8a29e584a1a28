' Holds one Boolean callback per chat id, so code that knows only the id can push an on/off value
' to whatever registered the callback. Registering, calling and removing all use the exact,
' case-sensitive id.
Imports System.Collections.Concurrent

Public Module ReportBuilderAutoRunRegistry

    Private ReadOnly _handlers As New ConcurrentDictionary(Of String, Action(Of Boolean))(StringComparer.Ordinal)

    Public Sub Upsert(chatId As String, handler As Action(Of Boolean))

        If String.IsNullOrWhiteSpace(chatId) OrElse handler Is Nothing Then
            Return
        End If

        _handlers(chatId) = handler

    End Sub

    ''' <summary>
    ''' Returns False for a blank id or a missing handler; otherwise runs the handler on the
    ''' caller's thread and returns True, and any handler exception reaches the caller.
    ''' </summary>
    Public Function TrySet(chatId As String, enabled As Boolean) As Boolean

        If String.IsNullOrWhiteSpace(chatId) Then
            Return False
        End If

        Dim handler As Action(Of Boolean) = Nothing
        If Not _handlers.TryGetValue(chatId, handler) OrElse handler Is Nothing Then
            Return False
        End If

        handler(enabled)
        Return True

    End Function

    Public Sub Remove(chatId As String)

        If String.IsNullOrWhiteSpace(chatId) Then
            Return
        End If

        Dim removed As Action(Of Boolean) = Nothing
        _handlers.TryRemove(chatId, removed)

    End Sub

End Module
