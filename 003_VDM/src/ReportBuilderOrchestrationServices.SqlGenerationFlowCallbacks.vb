' Holds the replaceable operations of the report builder's SQL generation flow as delegate-typed
' properties, so the flow calls whatever functions are assigned here rather than fixed methods.
' The class has no logic of its own, and every property starts as Nothing until assigned.
Imports System.Text.Json.Nodes
Imports Microsoft.Extensions.AI

#Region "SQL mode helpers"

''' <summary>
''' Callback bundle for the SQL generation flow of the report builder.
''' </summary>
Friend NotInheritable Class ReportBuilderSqlGenerationFlowCallbacks

    ''' <summary>
    ''' Async SQL generation signature: chat id, model, a knowledge-override flag, user input and a
    ''' JSON schema in, a wrapped SqlBuilderAgentPayload out.
    ''' </summary>
    Friend Delegate Function GenerateSqlAsyncDelegate(chatId As String, model As String, useKnowledgeOverride As Boolean, input As String, schema As JsonObject, cancellationToken As Threading.CancellationToken) As Task(Of AgentInvocationResult(Of SqlBuilderAgentPayload))

    ''' <summary>
    ''' Invoking this while it is still Nothing throws NullReferenceException, as with every
    ''' delegate property here.
    ''' </summary>
    Friend Property GenerateSqlAsync As GenerateSqlAsyncDelegate
    Friend Property ResolveStageModel As Func(Of String, String)
    ''' <summary>
    ''' Same String-to-String shape as ResolveStageModel, so either resolver can be passed wherever
    ''' a model resolver is expected.
    ''' </summary>
    Friend Property ResolveHighCapabilityStageModel As Func(Of String, String)
    Friend Property BuildSqlBuilderSchema As Func(Of JsonObject)
    Friend Property EnsureSqlPayload As Func(Of SqlBuilderAgentPayload, SqlBuilderAgentPayload)
    Friend Property NormalizeSummary As Func(Of String, String, String)
    ''' <summary>
    ''' Builds a ChatResponse from the request context, SQL text, explanation and response id.
    ''' </summary>
    Friend Delegate Function BuildSafeQueryResponseAsyncDelegate(context As ReportBuilderRequestContext, sql As String, explanation As String, responseId As String, cancellationToken As Threading.CancellationToken) As Task(Of ChatResponse)

    Friend Property BuildSafeQueryResponseAsync As BuildSafeQueryResponseAsyncDelegate
    Friend Property BuildContractResponse As Func(Of ReportBuilderAssistantPayload, String, ReportBuilderRequestContext, ChatResponse)
    Friend Property ResolveCurrentSqlForModification As Func(Of ReportBuilderRequestContext, String)
    Friend Property LooksLikeReadOnlySql As Func(Of String, Boolean)
    ''' <summary>
    ''' Takes the text plus an Integer argument and returns a String.
    ''' </summary>
    Friend Property TrimForPrompt As Func(Of String, Integer, String)
    Friend Property BuildRuntimeContext As Func(Of ReportBuilderRequestContext, String)
    Friend Property BuildDirectReuseExampleContext As Func(Of ReportBuilderRequestContext, IEnumerable(Of KnowledgeExampleReport), String)
    Friend Property ExtractSqlProjections As Func(Of String, List(Of SqlProjectionInfo))
    Friend Property ExtractKnowledgeFieldTokens As Func(Of String, HashSet(Of String))
    Friend Property BuildEffectiveTaskRequest As Func(Of ReportBuilderRequestContext, String)
    ''' <summary>
    ''' Continuity review signature, with the same chat-and-model pattern as SQL generation but
    ''' without a schema or knowledge flag.
    ''' </summary>
    Friend Delegate Function ReviewCurrentOutputContinuityAsyncDelegate(chatId As String, model As String, input As String, cancellationToken As Threading.CancellationToken) As Task(Of AgentInvocationResult(Of CurrentOutputContinuityAgentPayload))

    Friend Property ReviewCurrentOutputContinuityAsync As ReviewCurrentOutputContinuityAsyncDelegate

End Class

#End Region
