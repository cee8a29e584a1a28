Imports System.Collections.Concurrent

''' <summary>The outputs the report viewer's tools produced during a chat's current turn, kept as evidence for its answer.</summary>
Friend NotInheritable Class ReportViewerToolOutputRegistry

    Private Shared ReadOnly Outputs As New ConcurrentDictionary(Of String, List(Of String))(StringComparer.Ordinal)

    Private Sub New()
    End Sub

    Friend Shared Sub Record(chatId As String, output As String)
        If String.IsNullOrWhiteSpace(chatId) OrElse String.IsNullOrWhiteSpace(output) Then Return
        Dim list = Outputs.GetOrAdd(chatId, Function(key) New List(Of String)())
        SyncLock list
            list.Add(output)
        End SyncLock
    End Sub

    ''' <summary>A copy of the chat's outputs; empty when there are none.</summary>
    Friend Shared Function Clone(chatId As String) As List(Of String)
        Dim list As List(Of String) = Nothing
        If String.IsNullOrWhiteSpace(chatId) OrElse Not Outputs.TryGetValue(chatId, list) Then Return New List(Of String)()
        SyncLock list
            Return New List(Of String)(list)
        End SyncLock
    End Function

End Class
