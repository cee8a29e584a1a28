''' <summary>
''' Per-chat callback registries. Each module maps a chat id to a single handler: Upsert replaces
''' it, Remove drops it, and the Try methods invoke it directly on the calling thread. A True result
''' means only that a handler was found and called, and any exception the handler throws reaches the
''' caller. Captures and actions are passed to handlers as given, without copying or trimming.
''' </summary>
Public Class ReportBuilderMemoryCapture
    Public Property UserRequest As String = ""
End Class

Public Module ReportBuilderSuccessfulQueryRegistry
    ''' <summary>
    ''' Chat ids are compared ordinally and used untrimmed, so registration and lookup must pass the
    ''' same form.
    ''' </summary>
    Private ReadOnly _handlers As New System.Collections.Concurrent.ConcurrentDictionary(Of String, Action(Of ReportBuilderSuccessfulQueryCapture))(System.StringComparer.Ordinal)

    Public Sub Upsert(chatId As String, handler As Action(Of ReportBuilderSuccessfulQueryCapture))
        If String.IsNullOrWhiteSpace(chatId) OrElse handler Is Nothing Then Return
        ' A later registration for the same chat replaces the earlier handler.
        _handlers(chatId) = handler
    End Sub

    Public Function TryCapture(chatId As String, capture As ReportBuilderSuccessfulQueryCapture) As Boolean
        If String.IsNullOrWhiteSpace(chatId) OrElse capture Is Nothing Then Return False

        Dim handler As Action(Of ReportBuilderSuccessfulQueryCapture) = Nothing
        If Not _handlers.TryGetValue(chatId, handler) OrElse handler Is Nothing Then
            Return False
        End If

        ' Runs synchronously, and a handler read just before a concurrent Remove is still called.
        handler(capture)
        Return True
    End Function

    Public Sub Remove(chatId As String)
        If String.IsNullOrWhiteSpace(chatId) Then Return

        Dim handler As Action(Of ReportBuilderSuccessfulQueryCapture) = Nothing
        _handlers.TryRemove(chatId, handler)
    End Sub
End Module

Public Module ReportBuilderSuccessfulQueryFeedbackRegistry
    Private ReadOnly _handlers As New System.Collections.Concurrent.ConcurrentDictionary(Of String, Action(Of String))(System.StringComparer.Ordinal)

    Public Sub Upsert(chatId As String, handler As Action(Of String))
        If String.IsNullOrWhiteSpace(chatId) OrElse handler Is Nothing Then Return
        _handlers(chatId) = handler
    End Sub

    Public Function TryHandle(chatId As String, action As String) As Boolean
        ' Blank actions are rejected before lookup, so a handler never receives an empty action.
        If String.IsNullOrWhiteSpace(chatId) OrElse String.IsNullOrWhiteSpace(action) Then Return False

        Dim handler As Action(Of String) = Nothing
        If Not _handlers.TryGetValue(chatId, handler) OrElse handler Is Nothing Then
            Return False
        End If

        handler(action)
        Return True
    End Function

    Public Sub Remove(chatId As String)
        If String.IsNullOrWhiteSpace(chatId) Then Return

        Dim handler As Action(Of String) = Nothing
        _handlers.TryRemove(chatId, handler)
    End Sub
End Module

Public Module ReportBuilderMemoryCaptureRegistry
    Private ReadOnly _handlers As New System.Collections.Concurrent.ConcurrentDictionary(Of String, Action(Of ReportBuilderMemoryCapture))(System.StringComparer.Ordinal)

    Public Sub Upsert(chatId As String, handler As Action(Of ReportBuilderMemoryCapture))
        If String.IsNullOrWhiteSpace(chatId) OrElse handler Is Nothing Then Return
        ' As in the other registries, one handler per chat, and the last registration wins.
        _handlers(chatId) = handler
    End Sub

    Public Function TryCapture(chatId As String, capture As ReportBuilderMemoryCapture) As Boolean
        If String.IsNullOrWhiteSpace(chatId) OrElse capture Is Nothing Then Return False

        Dim handler As Action(Of ReportBuilderMemoryCapture) = Nothing
        If Not _handlers.TryGetValue(chatId, handler) OrElse handler Is Nothing Then
            Return False
        End If

        ' The capture object goes to the handler as is, so changes the handler makes are visible
        ' to the caller.
        handler(capture)
        Return True
    End Function

    Public Sub Remove(chatId As String)
        If String.IsNullOrWhiteSpace(chatId) Then Return

        Dim handler As Action(Of ReportBuilderMemoryCapture) = Nothing
        _handlers.TryRemove(chatId, handler)
    End Sub
End Module
