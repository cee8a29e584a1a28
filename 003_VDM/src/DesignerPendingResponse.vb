' Holds the state of one in-flight designer response: identifiers, request hash, revision, review,
' storage and cancellation flags, start time, the message transcript and named counters. Both
' collections start empty, and Counts keys compare ordinally, so case matters.
Imports System.Collections.Generic

Public Class DesignerPendingResponse

    Public Property ResponseId As String
    Public Property OperationId As String
    Public Property Identity As String
    Public Property Parent As String
    Public Property RequestHash As String
    Public Property Revision As String
    Public Property Review As Boolean
    Public Property ActivityDescription As String = ""
    Public Property Stored As Boolean
    Public Property StartedUtc As DateTimeOffset
    Public Property CancelRequested As Boolean
    Public Property Transcript As List(Of DesignerChainMessage) = New List(Of DesignerChainMessage)()
    Public Property Counts As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)(StringComparer.Ordinal)

End Class
