Partial Public Class VisualizeDesignerAssistantContract

    ''' <summary>The data sources whose rows the request rests on; none means all of them.</summary>
    Public Property Sources As List(Of String) = New List(Of String)()

    ''' <summary>The fields the request needs read from those sources; none means every column.</summary>
    Public Property RequiredFieldNames As List(Of String) = New List(Of String)()

    ''' <summary>The conditions the result must meet, one a line, as a preview carries them.</summary>
    <System.Text.Json.Serialization.JsonIgnore>
    Public ReadOnly Property Instructions As String
        Get
            Return String.Join(vbCrLf, If(postconditions, New List(Of String)()))
        End Get
    End Property

    <System.Text.Json.Serialization.JsonIgnore>
    Public ReadOnly Property HasOperations As Boolean
        Get
            Return operations IsNot Nothing AndAlso operations.Count > 0
        End Get
    End Property

    ''' <summary>How far the request is done, as the model reports it (0 to 100).</summary>
    Public Property progressPercent As Integer

    ''' <summary>The reply text around the JSON contract, kept when a reply mixed prose and JSON.</summary>
    <System.Text.Json.Serialization.JsonIgnore>
    Friend Property legacyDraftText As String = ""

    ''' <summary>What the contract does: its operation names in order, else its response kind.</summary>
    <System.Text.Json.Serialization.JsonIgnore>
    Public ReadOnly Property action As String
        Get
            If HasOperations Then Return String.Join(", ", operations.Select(Function(op) If(op?.operation, "")).Where(Function(name) name <> ""))
            Return If(responseKind, "")
        End Get
    End Property

    Private Shared ReadOnly ParseOptions As New System.Text.Json.JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}

    ''' <summary>
    ''' Reads a Visualize Designer reply as its contract: the JSON object in it, out of code
    ''' fences or prose (reported through onNormalized). request_context gives a capability
    ''' request, clarify a clarification, answer_only a no-action contract. Nothing when the reply
    ''' holds no readable contract.
    ''' </summary>
    Public Shared Function Parse(text As String, Optional onNormalized As Action(Of String) = Nothing) As VisualizeDesignerContractParseResult
        Dim raw = If(text, "").Trim()
        Dim first = raw.IndexOf("{"c), last = raw.LastIndexOf("}"c)
        If first < 0 OrElse last <= first Then Return Nothing
        Dim json = raw.Substring(first, last - first + 1)
        Dim surrounding = (raw.Substring(0, first) & " " & raw.Substring(last + 1)).Replace("```json", "").Replace("```", "").Trim()
        Dim kind As String = ""
        Dim standDownCode As String = ""
        Try
            Using document = System.Text.Json.JsonDocument.Parse(json)
                If document.RootElement.ValueKind <> System.Text.Json.JsonValueKind.Object Then Return Nothing
                For Each member In document.RootElement.EnumerateObject()
                    If member.Value.ValueKind <> System.Text.Json.JsonValueKind.String Then Continue For
                    If String.Equals(member.Name, "responseKind", StringComparison.OrdinalIgnoreCase) Then kind = member.Value.GetString()
                    If String.Equals(member.Name, "standDownReasonCode", StringComparison.OrdinalIgnoreCase) Then standDownCode = member.Value.GetString()
                Next
            End Using
        Catch ex As System.Text.Json.JsonException
            Return Nothing
        End Try
        Dim contractType As Type = GetType(VisualizeDesignerAssistantContract)
        Select Case If(kind, "").Trim().ToLowerInvariant()
            Case "request_context"
                contractType = GetType(VisualizeDesignerCapabilityRequestContract)
            Case "clarify", "clarification"
                contractType = GetType(VisualizeDesignerClarificationContract)
            Case "answer_only", "none", ""
                contractType = If(If(standDownCode, "").IndexOf("clarif", StringComparison.OrdinalIgnoreCase) >= 0, GetType(VisualizeDesignerClarificationContract), GetType(VisualizeDesignerNoActionContract))
        End Select
        Dim contract As VisualizeDesignerAssistantContract
        Try
            contract = DirectCast(System.Text.Json.JsonSerializer.Deserialize(json, contractType, ParseOptions), VisualizeDesignerAssistantContract)
        Catch ex As System.Text.Json.JsonException
            Return Nothing
        End Try
        If contract Is Nothing Then Return Nothing
        contract.legacyDraftText = surrounding
        Dim normalized = json.Length <> raw.Length
        If normalized Then onNormalized?.Invoke($"Read the contract out of {raw.Length - json.Length} surrounding character(s).")
        Return New VisualizeDesignerContractParseResult(contract, normalized)
    End Function

    ''' <summary>One line for the chat log: the contract's kind, action and revision against the request and the context selected.</summary>
    Public Shared Function BuildDiagnostic(contract As VisualizeDesignerAssistantContract, userRequest As String, plannedRevision As String, selection As VisualizeDesignerCapabilitySelection) As String
        Return System.Text.Json.JsonSerializer.Serialize(New With {
            .responseKind = contract?.responseKind,
            .action = contract?.action,
            .operationCount = If(contract?.operations?.Count, 0),
            .expectedRevision = contract?.expectedRevision,
            .plannedRevision = If(plannedRevision, ""),
            .revisionMatches = contract IsNot Nothing AndAlso String.Equals(contract.expectedRevision, plannedRevision, StringComparison.OrdinalIgnoreCase),
            .request = Left(If(userRequest, ""), 220),
            .capabilityIds = If(selection?.capabilityIds, New List(Of String)()),
            .includeFullDashboardXml = selection?.includeFullDashboardXml,
            .includeNativeCommands = selection?.includeNativeCommands,
            .includeKnowledgeExamples = selection?.includeKnowledgeExamples})
    End Function

    Private Shared ReadOnly ChangeWords As String() = {"add", "create", "insert", "make", "build", "change", "set", "move", "remove", "delete", "rename", "replace", "apply", "format", "color", "colour", "resize", "filter", "sort", "group", "put", "place", "convert", "undo", "update", "fix", "show me a", "turn"}

    ''' <summary>
    ''' True when the request asks nothing to change, such as a question or a request to explain or
    ''' review, so a reply that changes nothing has achieved it.
    ''' </summary>
    Public Shared Function ShouldExecuteAchievedResult(userRequest As String) As Boolean
        Dim request = If(userRequest, "").Trim().ToLowerInvariant()
        If request = "" Then Return False
        Dim words = System.Text.RegularExpressions.Regex.Split(request, "[^a-z']+").Where(Function(word) word <> "").ToList()
        Dim asksChange = ChangeWords.Any(Function(word) If(word.Contains(" "), request.Contains(word), words.Contains(word)))
        Dim isQuestion = request.EndsWith("?") OrElse {"what", "which", "why", "how", "where", "when", "who", "is", "are", "does", "do", "can", "explain", "describe", "review", "check", "tell", "summarize", "summarise"}.Contains(words.FirstOrDefault())
        Return isQuestion AndAlso Not asksChange
    End Function

End Class
