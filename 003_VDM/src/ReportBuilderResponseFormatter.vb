' Turns an assistant payload into a chat response whose single assistant message is the payload
' serialized as compact JSON. Build first fills a blank workflow state summary from the request
' context's conversation state. It then drops summary lines that are blank or "none". When a
' context is given, it also records trace completion and an optimizer outcome. It then publishes a
' pipeline result to the shared registry. ResolveDisposition derives the turn's outcome code,
' which feeds both the trace and that result.
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports Microsoft.Extensions.AI

Friend NotInheritable Class ReportBuilderResponseFormatter

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Mutates the passed contract's workflowStateSummary in place before serializing, so callers
    ''' see the normalized text afterward. A null contract is accepted: it serializes as JSON null
    ''' and resolves to the empty_response disposition.
    ''' </summary>
    Friend Shared Function Build(contract As ReportBuilderAssistantPayload, responseId As String, Optional context As ReportBuilderRequestContext = Nothing) As ChatResponse
        ' A summary supplied by the model wins; one is generated from the context only when the
        ' contract's own is blank.
        If contract IsNot Nothing AndAlso context IsNot Nothing AndAlso String.IsNullOrWhiteSpace(contract.workflowStateSummary) Then
            contract.workflowStateSummary = BuildWorkflowStateSummary(context)
        End If

        ' Normalization runs on supplied and generated summaries alike, so a line such as
        ' "Constraints: none" never reaches the output.
        If contract IsNot Nothing Then
            contract.workflowStateSummary = NormalizeWorkflowStateSummary(contract.workflowStateSummary)
        End If

        If context IsNot Nothing Then
            Dim turnDisposition = ResolveDisposition(contract)
            ' The clarification text passed last is the answer only when no SQL came back, which
            ' matches the answer_only disposition case.
            ReportBuilderTraceCollector.Complete(context.Trace, If(contract?.intent, ""), If(context.QueryAction, ""), turnDisposition, turnDisposition, Not String.IsNullOrWhiteSpace(contract?.sql), Not String.IsNullOrWhiteSpace(contract?.answer), If(Not String.IsNullOrWhiteSpace(contract?.answer) AndAlso String.IsNullOrWhiteSpace(contract?.sql), contract.answer, ""))
            Dim pipelineDependencies = ReportBuilderPipelineDependencyScope.Current
            ' Outcome recording runs only when an ambient dependency scope with an optimizer is
            ' active, and it falls back to environment feature flags when that scope has none.
            If pipelineDependencies IsNot Nothing AndAlso pipelineDependencies.PayloadOptimizer IsNot Nothing Then
                pipelineDependencies.PayloadOptimizer.RecordOutcome(context, contract, context.Trace, If(pipelineDependencies.FeatureFlags, ReportBuilderFeatureFlags.FromEnvironment()))
            End If
        End If

        ' Serialization comes after all edits to the contract so the message carries the final
        ' summary.
        Dim serializedPayload As String = JsonSerializer.Serialize(contract, New JsonSerializerOptions With {
            .WriteIndented = False
        })

        ' A blank responseId is replaced by "local-" plus a GUID in N format, which is 32 hex
        ' digits without hyphens.
        Dim response As New ChatResponse(New ChatMessage(ChatRole.Assistant, serializedPayload)) With {
            .ResponseId = If(String.IsNullOrWhiteSpace(responseId), $"local-{Guid.NewGuid():N}", responseId),
            .ModelId = ""
        }

        Dim disposition = ResolveDisposition(contract)
        ' Published last so the stored result can reference the finished response; without a
        ' context, QueryAction is empty and Trace is Nothing.
        ReportBuilderPipelineResultRegistry.SetCurrent(New ReportBuilderPipelineResult() With {
                .Intent = If(contract?.intent, ""),
                .QueryAction = If(context?.QueryAction, ""),
                .Sql = If(contract?.sql, ""),
                .Answer = If(contract?.answer, ""),
                .Disposition = disposition,
                .ReasonCode = disposition,
                .ClarificationQuestion = If(Not String.IsNullOrWhiteSpace(contract?.answer) AndAlso String.IsNullOrWhiteSpace(contract?.sql), contract.answer, ""),
                .Trace = context?.Trace,
                .Response = response
            })

        Return response
    End Function

    ''' <summary>
    ''' Builds up to four lines, in order: goal, pending state, constraints and open questions. In a
    ''' mode starting with "query:" in any case, such as "query:edit", the first line is "Working
    ''' on: " with the task summary; otherwise it is "Objective: " with the active objective.
    ''' </summary>
    Private Shared Function BuildWorkflowStateSummary(context As ReportBuilderRequestContext) As String
        If context Is Nothing Then Return ""

        Dim task = context.ConversationState
        Dim lines As New List(Of String)()

        If task IsNot Nothing Then
            Dim primaryLabel = If(If(task.CurrentMode, "").StartsWith("query:", StringComparison.OrdinalIgnoreCase), "Working on", "Objective")
            Dim primaryValue = If(If(task.CurrentMode, "").StartsWith("query:", StringComparison.OrdinalIgnoreCase), NormalizeStateText(task.TaskSummary), NormalizeStateText(task.ActiveObjective))
            If Not String.IsNullOrWhiteSpace(primaryValue) Then
                lines.Add($"{primaryLabel}: {TrimStateText(primaryValue, 0)}")
            End If

            Dim pendingStateId = NormalizeStateText(task.PendingStateId)
            If Not String.IsNullOrWhiteSpace(pendingStateId) Then
                ' Underscores become spaces, so a pending id of "await_date_range" shows as
                ' "Waiting on: await date range".
                lines.Add($"Waiting on: {TrimStateText(pendingStateId.Replace("_", " "), 0)}")
            End If

            If task.Constraints IsNot Nothing AndAlso task.Constraints.Count > 0 Then
                ' Items that are blank or "none" are dropped; if every item is dropped, the
                ' Constraints line is left out.
                Dim constraints = task.Constraints.Select(Function(value) TrimStateText(NormalizeStateText(value), 0)).Where(Function(value) Not String.IsNullOrWhiteSpace(value)).ToList()
                If constraints.Count > 0 Then
                    lines.Add($"Constraints: {String.Join("; ", constraints)}")
                End If
            End If

            If task.UnresolvedAsks IsNot Nothing AndAlso task.UnresolvedAsks.Count > 0 Then
                Dim openQuestions = task.UnresolvedAsks.Select(Function(value) TrimStateText(NormalizeStateText(value), 0)).Where(Function(value) Not String.IsNullOrWhiteSpace(value)).ToList()
                If openQuestions.Count > 0 Then
                    lines.Add($"Open questions: {String.Join("; ", openQuestions)}")
                End If
            End If
        End If

        ' The raw request appears only when conversation state produced no lines and some action
        ' is in play.
        If lines.Count = 0 AndAlso ShouldShowWorkingRequestFallback(context) Then
            lines.Add($"Working request: {TrimStateText(context.EffectiveUserRequest, 0)}")
        End If

        ' Lines join with CRLF; no lines yields an empty string rather than a blank line.
        Return If(lines.Count = 0, "", String.Join(vbCrLf, lines))
    End Function

    Private Shared Function NormalizeWorkflowStateSummary(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return ""

        ' Splits on LF or CRLF, trims each line and keeps only lines that carry a real value.
        Dim lines = Regex.Split(value.Trim(), "\r?\n").Select(Function(line) line.Trim()).Where(Function(line) Not IsEmptyWorkflowStateLine(line)).ToList()
        Return If(lines.Count = 0, "", String.Join(vbCrLf, lines))
    End Function

    ''' <summary>
    ''' A line counts as empty when it is blank or "none", or when the text after its first colon
    ''' is, as in "Open questions: None"; "Note: a:b" is kept because text follows the first colon.
    ''' </summary>
    Private Shared Function IsEmptyWorkflowStateLine(line As String) As Boolean
        If String.IsNullOrWhiteSpace(NormalizeStateText(line)) Then Return True

        Dim separatorIndex = line.IndexOf(":"c)
        If separatorIndex >= 0 Then
            Return String.IsNullOrWhiteSpace(NormalizeStateText(line.Substring(separatorIndex + 1)))
        End If

        Return False
    End Function

    Private Shared Function ShouldShowWorkingRequestFallback(context As ReportBuilderRequestContext) As Boolean
        ' Any one of query action, pending unbounded action, SQL edit kind or an opened-report run
        ' request is enough, but only alongside a non-blank effective request.
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.EffectiveUserRequest) Then Return False
        Return HasActionValue(context.QueryAction) OrElse
            HasActionValue(context.PendingUnboundedAction) OrElse
            HasActionValue(context.CurrentSqlEditKind) OrElse
            context.OpenedReportRunRequested
    End Function

    Private Shared Function HasActionValue(value As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(NormalizeStateText(value))
    End Function

    Private Shared Function NormalizeStateText(value As String) As String
        Dim trimmed = If(value, "").Trim()
        ' The literal "none" in any case counts as no value, so placeholders are treated like
        ' blanks.
        If String.IsNullOrWhiteSpace(trimmed) OrElse String.Equals(trimmed, "none", StringComparison.OrdinalIgnoreCase) Then Return ""
        Return trimmed
    End Function

    Private Shared Function TrimStateText(value As String, maxLength As Integer) As String
        ' Collapses each run of whitespace, newlines included, to one space so a value stays on a
        ' single summary line.
        Return Regex.Replace(If(value, "").Trim(), "\s+", " ")
    End Function

    ''' <summary>
    ''' Checks in order: a trimmed non-blank sqlDisposition wins; intent "query" (trimmed, any case)
    ''' with SQL gives "apply"; an answer without SQL gives "answer_only"; anything else is
    ''' "unknown". For example, a blank disposition, intent " Query " and sql "SELECT 1" yield
    ''' "apply".
    ''' </summary>
    Friend Shared Function ResolveDisposition(contract As ReportBuilderAssistantPayload) As String
        If contract Is Nothing Then Return "empty_response"

        Dim explicitDisposition = If(contract.sqlDisposition, "").Trim()
        If Not String.IsNullOrWhiteSpace(explicitDisposition) Then Return explicitDisposition
        If String.Equals(If(contract.intent, "").Trim(), "query", StringComparison.OrdinalIgnoreCase) AndAlso Not String.IsNullOrWhiteSpace(contract.sql) Then Return "apply"
        If Not String.IsNullOrWhiteSpace(contract.answer) AndAlso String.IsNullOrWhiteSpace(contract.sql) Then Return "answer_only"
        Return "unknown"
    End Function

End Class
