Imports System.Collections.Concurrent

''' <summary>
''' Tracks the currently selected chat identifier for each bridge surface.
''' </summary>
Public Module ActiveBridgitChatContextRegistry

    Private ReadOnly _activeChatIds As New ConcurrentDictionary(Of BridgitChatType, String)()

    ''' <summary>
    ''' Stores the currently selected chat id for a bridge surface.
    ''' </summary>
    Public Sub SetActive(chatType As BridgitChatType, chatId As String)

        ' Blank ids are ignored, so the surface's earlier selection stays active. Use Clear to
        ' drop a selection.
        If String.IsNullOrWhiteSpace(chatId) Then
            Return
        End If

        _activeChatIds(chatType) = chatId

    End Sub

    ''' <summary>
    ''' Reads the currently selected chat id for a bridge surface.
    ''' </summary>
    Public Function TryGetActive(chatType As BridgitChatType, ByRef chatId As String) As Boolean

        chatId = Nothing
        ' Returns False when the surface has no entry, and chatId is then Nothing.
        Return _activeChatIds.TryGetValue(chatType, chatId) AndAlso Not String.IsNullOrWhiteSpace(chatId)

    End Function

    ''' <summary>
    ''' Clears the active chat id for a bridge surface when it closes.
    ''' </summary>
    Public Sub Clear(chatType As BridgitChatType, Optional chatId As String = Nothing)

        ' With no chat id, the surface's entry is removed whatever it holds.
        If String.IsNullOrWhiteSpace(chatId) Then

            Dim removedChatId As String = Nothing
            _activeChatIds.TryRemove(chatType, removedChatId)
            Return

        End If

        Dim currentChatId As String = Nothing
        ' Remove only while the stored id still matches, ignoring case, so a closing chat cannot
        ' clear a newer selection on the same surface.
        If _activeChatIds.TryGetValue(chatType, currentChatId) AndAlso
           String.Equals(currentChatId, chatId, StringComparison.OrdinalIgnoreCase) Then
            Dim removedChatId As String = Nothing
            _activeChatIds.TryRemove(chatType, removedChatId)
        End If

    End Sub

End Module
