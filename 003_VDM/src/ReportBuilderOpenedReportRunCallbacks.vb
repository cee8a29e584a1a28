' Holds a set of delegate-typed properties, each a Func or Action over strings, request contexts
' or payloads, so that a caller can hand these operations to other code as one object.
Option Strict On

Imports Microsoft.Extensions.AI

Friend NotInheritable Class ReportBuilderOpenedReportRunCallbacks
    ''' <summary>
    ''' No property has a default value, so any slot that is never assigned stays Nothing.
    ''' </summary>
    Public Property LooksLikeReadOnlySql As Func(Of String, Boolean)
    Public Property ResolvePendingUnboundedRunSql As Func(Of ReportBuilderRequestContext, String)
    Public Property ResolveLastAppliedConversationSql As Func(Of ReportBuilderRequestContext, String)
    Public Property IsLastRetrievedSavedExampleSql As Func(Of ReportBuilderRequestContext, String, Boolean)
    Public Property ApplySuppliedVdmParameterValues As Func(Of ReportBuilderRequestContext, String, String)
    Public Property ExtractVdmParameterPlaceholders As Func(Of String, List(Of String))
    Public Property MarkRetrievedSavedExampleRunParameterPrompt As Action(Of ReportBuilderRequestContext)
    Public Property BuildVdmParameterValueRequest As Func(Of IReadOnlyList(Of String), String, String)
    Public Property NormalizeSummary As Func(Of String, String, String)
    Public Property StoreApprovedUnboundedSql As Action(Of ReportBuilderRequestContext, String)
    Public Property BuildEffectiveTaskRequest As Func(Of ReportBuilderRequestContext, String)
    ''' <summary>
    ''' This is the only slot that returns a ChatResponse from Microsoft.Extensions.AI, built from
    ''' an assistant payload, a string and the request context.
    ''' </summary>
    Public Property BuildContractResponse As Func(Of ReportBuilderAssistantPayload, String, ReportBuilderRequestContext, ChatResponse)
End Class
