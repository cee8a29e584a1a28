' Three small components sit around the report builder's agent calls. The SQL generator hands each
' request to an agent invoker built from the injected client and turn store. The safety validator
' turns the latest user message into directly runnable read-only SQL through two caller-supplied
' checks. The turn state store forwards every call to an inner store, supplying a default adapter
' when none is given.
Imports System.Text.Json.Nodes

Friend NotInheritable Class ReportBuilderSqlGenerator

    Private ReadOnly _invoker As ReportBuilderAgentInvoker

    Friend Sub New(agentClient As IReportBuilderAgentClient, turnStateStore As IReportBuilderTurnStateStore)
        _invoker = New ReportBuilderAgentInvoker(agentClient, turnStateStore)
    End Sub

    Friend Function GenerateAsync(
        chatId As String,
        model As String,
        useKnowledgeOverride As Boolean,
        inputText As String,
        schema As JsonObject,
        cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of AgentInvocationResult(Of SqlBuilderAgentPayload))
        ' The knowledge flag selects both the stage key and the prompt variant, so the knowledge
        ' mode and the schema mode never pass the same stage key.
        Return _invoker.InvokeAsync(Of SqlBuilderAgentPayload)(chatId, "SQL Builder Agent", If(useKnowledgeOverride, "sql-builder-knowledge", "sql-builder-schema"), model, ReportBuilderPromptCatalog.SqlBuilderAgent(useKnowledgeOverride), inputText, schema, cancellationToken, True, True)
    End Function

End Class

Friend NotInheritable Class ReportBuilderSafetyValidator

    ''' <summary>
    ''' The extractor runs first and its trimmed result wins; only if it yields nothing is the whole
    ''' trimmed message tested. A missing callback skips its step. Blank input, or input that passes
    ''' neither check, gives "", never Nothing.
    ''' </summary>
    Friend Function ResolveDirectReadOnlySql(latestUserMessage As String, extractReadOnlySql As Func(Of String, String), looksLikeReadOnlySql As Func(Of String, Boolean)) As String
        Dim trimmed = If(latestUserMessage, "").Trim()
        If String.IsNullOrWhiteSpace(trimmed) Then
            Return ""
        End If

        Dim extractedSql = If(extractReadOnlySql Is Nothing, "", extractReadOnlySql.Invoke(trimmed))
        If Not String.IsNullOrWhiteSpace(extractedSql) Then
            Return extractedSql.Trim()
        End If

        If looksLikeReadOnlySql IsNot Nothing AndAlso looksLikeReadOnlySql.Invoke(trimmed) Then
            Return trimmed
        End If

        Return ""
    End Function

End Class

Friend NotInheritable Class ReportBuilderTurnStateStore

    Private ReadOnly _inner As IReportBuilderTurnStateStore

    Friend Sub New(inner As IReportBuilderTurnStateStore)
        ' A null inner store is replaced by a new ChatTurnStateStoreAdapter, so _inner is never
        ' Nothing and both methods below can call it without checks.
        _inner = If(inner, New ChatTurnStateStoreAdapter())
    End Sub

    Friend Function TryGetLastAgentResponseId(chatId As String, stageKey As String, ByRef lastResponseId As String) As Boolean
        Return _inner.TryGetLastAgentResponseId(chatId, stageKey, lastResponseId)
    End Function

    Friend Sub SetLastAgentResponseId(chatId As String, stageKey As String, responseId As String)
        _inner.SetLastAgentResponseId(chatId, stageKey, responseId)
    End Sub

End Class
