' Holds one string callback per chat id to deliver voice workflow messages. Unlike the Boolean
' registries, dispatch also refuses blank messages and turns a handler exception into a False
' result.
Imports System.Collections.Concurrent

Public Module ReportBuilderVoiceWorkflowDispatchRegistry

    Private ReadOnly _handlers As New ConcurrentDictionary(Of String, Action(Of String))(StringComparer.Ordinal)

    Public Sub Upsert(chatId As String, handler As Action(Of String))

        If String.IsNullOrWhiteSpace(chatId) OrElse handler Is Nothing Then
            Return
        End If

        _handlers(chatId) = handler

    End Sub

    Public Function TryDispatch(chatId As String, message As String) As Boolean

        If String.IsNullOrWhiteSpace(chatId) OrElse String.IsNullOrWhiteSpace(message) Then
            Return False
        End If

        Dim handler As Action(Of String) = Nothing
        If Not _handlers.TryGetValue(chatId, handler) OrElse handler Is Nothing Then
            Return False
        End If

        ' Every handler exception is caught and reported as False, so a caller such as the queue
        ' service keeps the message for another attempt instead of seeing the error.
        Try
            handler(message)
            Return True
        Catch
            Return False
        End Try

    End Function

    Public Sub Remove(chatId As String)

        If String.IsNullOrWhiteSpace(chatId) Then
            Return
        End If

        Dim removed As Action(Of String) = Nothing
        _handlers.TryRemove(chatId, removed)

    End Sub

End Module
