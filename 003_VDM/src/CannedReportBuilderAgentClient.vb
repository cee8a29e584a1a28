' Serves prerecorded agent replies instead of a live call. The constructor loads one queue of
' replies per key. Each InvokeAsync takes the next reply from the most specific key that still has
' one and wraps it in a response with a sequential id. Queues drain as they are read, so each
' configured reply is returned at most once, and a request with nothing left throws.
Imports System.Text.Json.Nodes
Imports System.Threading

Friend NotInheritable Class CannedReportBuilderAgentClient
    Implements IReportBuilderAgentClient

    ''' <summary>
    ''' Keys are trimmed and matched case-insensitively. Each queue holds the remaining non-blank
    ''' replies in their configured order.
    ''' </summary>
    Private ReadOnly _responses As Dictionary(Of String, Queue(Of String))
    Private _counter As Integer

    Friend Sub New(responses As IDictionary(Of String, IEnumerable(Of String)))
        _responses = New Dictionary(Of String, Queue(Of String))(StringComparer.OrdinalIgnoreCase)
        If responses IsNot Nothing Then
            For Each entry As KeyValuePair(Of String, IEnumerable(Of String)) In responses
                Dim key As String = NormalizeKey(entry.Key)
                If Not String.IsNullOrWhiteSpace(key) Then
                    ' Blank replies are dropped because DequeueResponse treats an empty result as
                    ' no reply. Keys that collide after trimming and case folding, such as " A"
                    ' and "a", keep only the later queue.
                    _responses(key) = New Queue(Of String)(If(entry.Value, Enumerable.Empty(Of String)()).Where(Function(value) Not String.IsNullOrWhiteSpace(value)))
                End If
            Next
        End If
    End Sub

    Public Function InvokeAsync(request As ReportBuilderAgentRequest, cancellationToken As CancellationToken) As Task(Of ReportBuilderAgentResponse) Implements IReportBuilderAgentClient.InvokeAsync
        If request Is Nothing Then
            Throw New ArgumentNullException("request")
        End If

        ' For stage "plan" and conversation key "c1", the lookup tries "plan|c1", then "c1", then
        ' "plan". Only the first key with a non-empty queue is dequeued.
        Dim responseText As String = DequeueResponse(String.Format("{0}|{1}", request.StageName, request.StageConversationKey))
        If String.IsNullOrWhiteSpace(responseText) Then
            responseText = DequeueResponse(request.StageConversationKey)
        End If
        If String.IsNullOrWhiteSpace(responseText) Then
            responseText = DequeueResponse(request.StageName)
        End If
        If String.IsNullOrWhiteSpace(responseText) Then
            Throw New InvalidOperationException(String.Format("No canned response is configured for {0}/{1}.", request.StageName, request.StageConversationKey))
        End If

        ' Ids run canned-1, canned-2 and so on. The N0 format inserts the current culture's group
        ' separator once the count passes 999.
        _counter += 1
        Dim response As New ReportBuilderAgentResponse With {
            .ResponseId = String.Format("canned-{0:N0}", _counter),
            .OutputText = responseText,
            .Usage = Nothing
        }
        response.RawJson = New JsonObject() From {{"id", CType(String.Format("canned-{0:N0}", _counter), JsonNode)}}
        Return Task.FromResult(response)
    End Function

    Private Function DequeueResponse(key As String) As String
        Dim result As String
        Dim normalized As String = NormalizeKey(key)
        If String.IsNullOrWhiteSpace(normalized) Then
            result = ""
        Else
            Dim queue As Queue(Of String) = Nothing
            ' A missing key or an already drained queue yields empty, so InvokeAsync moves on to
            ' its next, less specific key.
            If Not _responses.TryGetValue(normalized, queue) OrElse queue Is Nothing OrElse queue.Count = 0 Then
                result = ""
            Else
                result = queue.Dequeue()
            End If
        End If
        Return result
    End Function

    Private Shared Function NormalizeKey(key As String) As String
        Return If(key, "").Trim()
    End Function
End Class
