Imports Microsoft.Extensions.AI

Partial Public NotInheritable Class ToolsChatClient

    ''' <summary>How a ReportBuilder contract set in-process is to be taken; None applies its actions.</summary>
    Private Enum BuilderAssistantMode
        None = 0
    End Enum

    ''' <summary>
    ''' Set only on a contract handed over in-process (never part of the model's JSON schema): its
    ''' mode and the structured actions it carries.
    ''' </summary>
    Partial Private NotInheritable Class ReportBuilderAssistantContract
        <Text.Json.Serialization.JsonIgnore>
        Public Property mode As BuilderAssistantMode
        <Text.Json.Serialization.JsonIgnore>
        Public Property actions As List(Of String)
    End Class

    ''' <summary>Key under which a response carries its ReportBuilder contract as an object.</summary>
    Private Const ReportBuilderContractKey As String = "reportBuilderContract"

    ''' <summary>
    ''' The app's own builder takes ReportBuilder SQL through TryQueueReportBuilderSqlApplyAsync;
    ''' the contract path runs only with ASK_BELTALOR_NATIVE_REPORT_BUILDER_ENABLED=0.
    ''' </summary>
    Private Shared Function NativeReportBuilderEnabled() As Boolean
        Return Not String.Equals(If(Environment.GetEnvironmentVariable("ASK_BELTALOR_NATIVE_REPORT_BUILDER_ENABLED"), "").Trim(), "0", StringComparison.Ordinal)
    End Function

    Private Shared Function TryGetChatContext(chatId As String) As BuilderChatContext
        Dim context As BuilderChatContext = Nothing
        BuilderChatContextRegistry.TryGet(chatId, context)
        Return context
    End Function

    ''' <summary>The contract the response carries as an object, or Nothing.</summary>
    Private Shared Function TryGetAssistantContract(response As ChatResponse) As ReportBuilderAssistantContract
        Dim value As Object = Nothing
        If response?.AdditionalProperties Is Nothing OrElse Not response.AdditionalProperties.TryGetValue(ReportBuilderContractKey, value) Then Return Nothing
        Return TryCast(value, ReportBuilderAssistantContract)
    End Function

    ''' <summary>
    ''' Binds a contract parsed from text to the chat's pending draft (the SQL awaiting approval):
    ''' a contract without SQL takes the draft; one with SQL must be the draft. False when no draft.
    ''' </summary>
    Private Shared Function RebindAssistantContractToPendingDraft(chatId As String, contract As ReportBuilderAssistantContract) As Boolean
        Dim context = TryGetChatContext(chatId)
        If contract Is Nothing OrElse context Is Nothing OrElse String.IsNullOrWhiteSpace(context.PendingUnboundedSql) Then Return False
        If String.IsNullOrWhiteSpace(contract.sql) Then
            contract.sql = context.PendingUnboundedSql
            If String.IsNullOrWhiteSpace(contract.explanation) Then contract.explanation = context.PendingUnboundedExplanation
            Return True
        End If
        Return String.Equals(ConnectionKnowledgeStore.NormalizeExampleSqlSignature(contract.sql),
                             ConnectionKnowledgeStore.NormalizeExampleSqlSignature(context.PendingUnboundedSql),
                             StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>The chat's latest user request, else the given one.</summary>
    Private Shared Function ResolveLatestUserRequestForScopedTools(context As BuilderChatContext, fallback As String) As String
        Dim latest = If(context?.LatestUserRequest, "").Trim()
        Return If(latest <> "", latest, If(fallback, "").Trim())
    End Function

    ''' <summary>Records the request as the chat's latest (a new text raises the revision) and returns its revision.</summary>
    Private Shared Function MarkLatestUserRequestRevision(context As BuilderChatContext, request As String) As Long
        If context Is Nothing Then Return 0
        Dim text = If(request, "").Trim()
        If text <> "" AndAlso Not String.Equals(If(context.LatestUserRequest, "").Trim(), text, StringComparison.Ordinal) Then
            context.LatestUserRequest = text
            context.LatestUserRequestRevision += 1
            context.LatestUserRequestUpdatedAtUtc = Date.UtcNow
        End If
        Return context.LatestUserRequestRevision
    End Function

    Private Shared Sub TrackReportInfo(message As String)
        Diagnostics.Trace.TraceInformation(message)
    End Sub

    ''' <summary>
    ''' Puts the contract's SQL into the chat's report: run straight away when asked and the run
    ''' can be dispatched, else applied for the user to run.
    ''' </summary>
    Private Shared Async Function ReportChange(contract As ReportBuilderAssistantContract, runAfterApply As Boolean, chatId As String) As Task
        Dim sql = If(contract?.sql, "").Trim()
        If sql = "" Then Return
        If runAfterApply AndAlso ReportBuilderOpenedReportRunRegistry.TryRun(chatId, sql) Then Return
        Await ReportBuilderSqlApplyRegistry.TryApplyAsync(chatId, sql).ConfigureAwait(False)
    End Function

End Class
