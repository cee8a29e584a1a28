' Plain data holder for one chat thread, with its messages, free-form metadata and a schema
' version that starts at 1.
Imports System.Collections.Generic

''' <summary>One thread of chat messages.</summary>
Public Class Conversation
    Public Property Id As String
    Public Property Title As String
    Public Property StartedAtUtc As DateTime
    Public Property Messages As List(Of PersistedChatMessage)
    Public Property Meta As Dictionary(Of String, Object)
    Public Property SchemaVersion As Integer = 1
End Class
