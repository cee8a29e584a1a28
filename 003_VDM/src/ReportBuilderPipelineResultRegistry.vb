' Keeps pipeline results reachable in two ways: in a slot local to the async flow, and
' process-wide by response id. SetCurrent fills both. TryGetCurrent reads the flow's slot, while
' TryGetByResponseId removes the entry as it returns it, so each id can be claimed once.
' BuildFallback derives a result straight from a chat reply's JSON text.
Imports System.Collections.Concurrent
Imports System.Text.Json.Nodes
Imports System.Threading
Imports Microsoft.Extensions.AI

Friend Module ReportBuilderPipelineResultRegistry
    ''' <summary>
    ''' An AsyncLocal value set here flows into async work started afterwards from the same flow,
    ''' but values set inside that child work do not flow back to the caller.
    ''' </summary>
    Private ReadOnly Current As New AsyncLocal(Of ReportBuilderPipelineResult)()
    Private ReadOnly ResultsByResponseId As New ConcurrentDictionary(Of String, ReportBuilderPipelineResult)(StringComparer.OrdinalIgnoreCase)

    Friend Sub ClearCurrent()
        Current.Value = Nothing
    End Sub

    Friend Sub SetCurrent(result As ReportBuilderPipelineResult)
        Current.Value = result
        Dim responseId As String = If(result?.Response?.ResponseId, "").Trim()
        If Not String.IsNullOrWhiteSpace(responseId) Then
            ' A blank id is never indexed, so such results are reachable only through the current
            ' slot. A repeated id overwrites the earlier entry.
            ResultsByResponseId(responseId) = result
        End If
    End Sub

    Friend Function TryGetCurrent(ByRef result As ReportBuilderPipelineResult) As Boolean
        result = Current.Value
        Return result IsNot Nothing
    End Function

    Friend Function TryGetByResponseId(responseId As String, ByRef result As ReportBuilderPipelineResult) As Boolean
        result = Nothing
        Dim found As Boolean
        Dim key As String = If(responseId, "").Trim()
        If String.IsNullOrWhiteSpace(key) Then
            found = False
        Else
            ' TryRemove fetches and deletes in one step, so a second lookup of the same id returns
            ' False.
            found = ResultsByResponseId.TryRemove(key, result)
        End If
        Return found
    End Function

    ''' <summary>
    ''' The defaults "unknown" and "response_parse_fallback" remain when the text is empty, is not a
    ''' JSON object, or fails to parse. Any exception is swallowed, so fields filled before it was
    ''' thrown are kept.
    ''' </summary>
    Friend Function BuildFallback(response As ChatResponse) As ReportBuilderPipelineResult
        Dim result As New ReportBuilderPipelineResult With {
            .Response = response,
            .Disposition = "unknown",
            .ReasonCode = "response_parse_fallback"
        }
        Try
            Dim text As String = If(response?.Text, "").Trim()
            If Not String.IsNullOrWhiteSpace(text) Then
                Dim payload As JsonObject = JsonNode.Parse(text)?.AsObject()
                If payload IsNot Nothing Then
                    result.Intent = GetJsonString(payload, "intent")
                    result.Sql = GetJsonString(payload, "sql")
                    result.Answer = GetJsonString(payload, "answer")
                    result.Disposition = GetJsonString(payload, "sqlDisposition")
                    If String.IsNullOrWhiteSpace(result.Disposition) Then
                        ' Without an explicit sqlDisposition, any SQL gives "apply" and no SQL
                        ' gives "answer_only".
                        result.Disposition = If(Not String.IsNullOrWhiteSpace(result.Sql), "apply", "answer_only")
                    End If
                    result.ReasonCode = result.Disposition
                    ' When there is no SQL, the answer doubles as the clarification question;
                    ' otherwise the question is empty.
                    result.ClarificationQuestion = If(String.IsNullOrWhiteSpace(result.Sql), result.Answer, "")
                End If
            End If
        Catch ex As Exception
        End Try
        Return result
    End Function

    Private Function GetJsonString(payload As JsonObject, propertyName As String) As String
        Dim value As String
        Dim node As JsonNode = Nothing
        If payload Is Nothing OrElse Not payload.TryGetPropertyValue(propertyName, node) OrElse node Is Nothing Then
            value = ""
        Else
            ' GetValue(Of String) throws for a non-string value such as a number, which ends
            ' parsing in BuildFallback's catch.
            value = If(node.GetValue(Of String)(), "")
        End If
        Return value
    End Function
End Module
