' Sends status text to a callback for each chat and lets a caller own a status until it disposes a
' scope. BeginStatus shows the text and records a fresh owner token. Disposing the scope clears
' the text only while that token is still the owner, so a later Upsert, TrySet, Remove or newer
' BeginStatus takes over and makes the older scope's dispose do nothing. A lock on _handlers
' guards both maps together.
Imports System.Collections.Concurrent

Public Module ReportBuilderStatusRegistry

    Private ReadOnly _handlers As New ConcurrentDictionary(Of String, Action(Of String))(StringComparer.Ordinal)
    ''' <summary>
    ''' This plain Dictionary has no thread safety of its own; every read and write of it happens
    ''' inside SyncLock _handlers, which keeps owner changes in step with handler changes.
    ''' </summary>
    Private ReadOnly _statusOwners As New Dictionary(Of String, Object)(StringComparer.Ordinal)
    Private NotInheritable Class StatusScope
        Implements IDisposable

        Private ReadOnly _chatId As String
        Private ReadOnly _owner As Object

        Friend Sub New(chatId As String, owner As Object)

            _chatId = chatId
            _owner = owner

        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose

            EndStatus(_chatId, _owner)

        End Sub

    End Class

    Public Sub Upsert(chatId As String, handler As Action(Of String))

        If String.IsNullOrWhiteSpace(chatId) OrElse handler Is Nothing Then
            Return
        End If

        SyncLock _handlers
            _statusOwners.Remove(chatId)
            _handlers(chatId) = handler
        End SyncLock

    End Sub

    Public Function TrySet(chatId As String, statusText As String) As Boolean

        If String.IsNullOrWhiteSpace(chatId) Then
            Return False
        End If

        SyncLock _handlers
            _statusOwners.Remove(chatId)
            Dim handler As Action(Of String) = Nothing
            If Not _handlers.TryGetValue(chatId, handler) OrElse handler Is Nothing Then
                Return False
            End If

            ' The handler runs while the lock is held, so status calls for every chat wait until
            ' it returns; a handler that calls back into this module on the same thread still gets
            ' in, because SyncLock is reentrant.
            handler.Invoke(statusText)
            Return True
        End SyncLock

    End Function

    Friend Function BeginStatus(chatId As String, statusText As String) As IDisposable

        Dim owner As New Object()

        If Not String.IsNullOrWhiteSpace(chatId) Then
            SyncLock _handlers
                Dim handler As Action(Of String) = Nothing
                If _handlers.TryGetValue(chatId, handler) AndAlso handler IsNot Nothing Then
                    _statusOwners(chatId) = owner
                    handler.Invoke(statusText)
                End If
            End SyncLock
        End If

        ' A scope comes back even when the id is blank or no handler exists; disposing it then
        ' does nothing, because EndStatus finds no matching owner.
        Return New StatusScope(chatId, owner)

    End Function

    Private Sub EndStatus(chatId As String, owner As Object)

        If String.IsNullOrWhiteSpace(chatId) Then
            Return
        End If

        SyncLock _handlers
            Dim currentOwner As Object = Nothing
            If Not _statusOwners.TryGetValue(chatId, currentOwner) OrElse
               Not ReferenceEquals(currentOwner, owner) Then
                Return
            End If

            _statusOwners.Remove(chatId)

            Dim handler As Action(Of String) = Nothing
            If _handlers.TryGetValue(chatId, handler) AndAlso handler IsNot Nothing Then
                handler.Invoke(String.Empty)
            End If
        End SyncLock

    End Sub

    Public Sub Remove(chatId As String)

        If String.IsNullOrWhiteSpace(chatId) Then
            Return
        End If

        SyncLock _handlers
            _statusOwners.Remove(chatId)
            Dim removed As Action(Of String) = Nothing
            _handlers.TryRemove(chatId, removed)
        End SyncLock

    End Sub

End Module
