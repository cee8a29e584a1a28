' Holds delegate properties that take request contexts, validation results or text and return
' strings, safety decisions or chat responses, so code holding an instance can call those
' operations through it; nothing here assigns or invokes them.
Imports System.Threading
Imports Microsoft.Extensions.AI

''' <summary>
''' Each property starts as Nothing, and invoking one that was never assigned throws a
''' NullReferenceException, so a caller must set every delegate it will use.
''' </summary>
Friend NotInheritable Class ReportBuilderSqlRepairCallbacks

    Friend Property ClearPendingQueryClarification As Action(Of ReportBuilderRequestContext)
    Friend Property BuildContractResponse As Func(Of ReportBuilderAssistantPayload, String, ReportBuilderRequestContext, ChatResponse)
    ''' <summary>
    ''' The asynchronous delegates take a CancellationToken as their last argument and return a
    ''' Task.
    ''' </summary>
    Friend Property BuildManualRepairSchemaPromptAsync As Func(Of ReportBuilderRequestContext, CancellationToken, Task(Of String))
    Friend Property BuildPreApplyRepairSchemaPromptAsync As Func(Of ReportBuilderRequestContext, ReportBuilderTypeValidationResult, String, CancellationToken, Task(Of String))
    Friend Property RunRepairAgentAsync As Func(Of ReportBuilderRequestContext, String, CancellationToken, Task(Of AgentInvocationResult(Of SqlBuilderAgentPayload)))
    Friend Property NormalizeSummary As Func(Of String, String, String)
    Friend Property TrimForPrompt As Func(Of String, Integer, String)
    Friend Property BuildValidationIssueDetails As Func(Of ReportBuilderTypeValidationResult, String)
    Friend Property BuildValidationFailureAnswer As Func(Of ReportBuilderTypeValidationResult, String)
    Friend Property PreserveRepairVdmDateTokens As Func(Of ReportBuilderRequestContext, String, String)
    Friend Property PreserveRepairParameterValues As Func(Of ReportBuilderRequestContext, String, String)
    Friend Property BuildBlockedSqlPreviewAnswer As Func(Of String, String)
    Friend Property BuildBlockedSqlPreviewExplanation As Func(Of String, String, String)
    Friend Property BuildAppliedQueryExplanation As Func(Of ReportBuilderRequestContext, String, String)
    Friend Property BuildQueryResponseExplanationAsync As Func(Of ReportBuilderRequestContext, String, String, CancellationToken, Task(Of String))
    ''' <summary>
    ''' Returns a ReportBuilderSqlSafetyDecision for a request context and two strings, instead of
    ''' text or a response.
    ''' </summary>
    Friend Property ValidateRepairedSql As Func(Of ReportBuilderRequestContext, String, String, ReportBuilderSqlSafetyDecision)
    Friend Property BuildSafeQueryResponseAsync As Func(Of ReportBuilderRequestContext, String, String, String, CancellationToken, Task(Of ChatResponse))

End Class
