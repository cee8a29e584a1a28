' Routes a report-builder request through a set of optional callbacks that reuse saved examples
' and stored knowledge. TryHandleSavedExampleRetrievalAsync first asks for a parameter-value
' response. Only if that yields nothing and the intent callback confirms a saved-example retrieval
' does it clear the pending clarification, post a status and ask for a review response.
' TryReuseDirectKnowledgeAsync bundles the selected examples, a knowledge-override flag and the
' effective request text into one result. A missing callback produces Nothing, False or a fallback
' value instead of an exception.
Imports System.Threading
Imports Microsoft.Extensions.AI

''' <summary>
''' Output of TryReuseDirectKnowledgeAsync; SelectedExamples is never Nothing when built there, and
''' EffectiveQueryRequest defaults to an empty string.
''' </summary>
Friend NotInheritable Class ReportBuilderKnowledgeReuseResult
    Friend Property Response As ChatResponse
    Friend Property EffectiveQueryRequest As String = ""
    Friend Property UseKnowledgeOverride As Boolean
    Friend Property SelectedExamples As ReportBuilderExampleSelection
End Class

''' <summary>
''' Hooks supplied by the owner of this service; any member may be left Nothing, and each Invoke
''' helper below checks for that.
''' </summary>
Friend NotInheritable Class ReportBuilderKnowledgeReuseCallbacks
    Friend Property TryBuildRetrievedSavedExampleParameterValueResponseAsync As Func(Of ReportBuilderRequestContext, String, CancellationToken, Task(Of ChatResponse))
    Friend Property IsRetrieveSavedExampleQueryIntent As Func(Of IntentAgentPayload, Boolean)
    Friend Property ClearPendingQueryClarification As Action(Of ReportBuilderRequestContext)
    Friend Property TryBuildSavedExampleQueryReviewResponseAsync As Func(Of ReportBuilderRequestContext, String, CancellationToken, Task(Of ChatResponse))
    Friend Property SelectRelevantExamples As Func(Of ReportBuilderRequestContext, ReportBuilderExampleSelection)
    Friend Property BuildEffectiveTaskRequest As Func(Of ReportBuilderRequestContext, String)
End Class

Friend NotInheritable Class ReportBuilderKnowledgeReuseService

    Private ReadOnly _callbacks As ReportBuilderKnowledgeReuseCallbacks

    Friend Sub New(callbacks As ReportBuilderKnowledgeReuseCallbacks)
        ' A Nothing argument is swapped for an empty callbacks object, so later reads of
        ' _callbacks members never dereference Nothing.
        _callbacks = If(callbacks, New ReportBuilderKnowledgeReuseCallbacks())
    End Sub

    Friend Async Function TryHandleSavedExampleRetrievalAsync(
        context As ReportBuilderRequestContext,
        intentPayload As IntentAgentPayload,
        responseId As String,
        cancellationToken As CancellationToken) As Task(Of ChatResponse)

        ' The parameter-value response runs before the intent check and regardless of
        ' intentPayload, so it takes precedence whenever it returns something.
        Dim parameterValueResponse = Await InvokeSavedExampleParameterResponseAsync(context, responseId, cancellationToken).ConfigureAwait(False)
        If parameterValueResponse IsNot Nothing Then
            Return parameterValueResponse
        End If

        ' A missing intent callback counts as False, which returns Nothing with no status change
        ' or clarification cleared.
        If Not InvokeIsRetrieveSavedExampleQueryIntent(intentPayload) Then
            Return Nothing
        End If

        ' Clearing and the status update happen before the review call, so they still occur when
        ' the review callback is missing and Nothing is returned.
        _callbacks.ClearPendingQueryClarification?.Invoke(context)
        ReportBuilderStatusRegistry.TrySet(context.ChatId, "Retrieving Saved Examples...")
        Return Await InvokeSavedExampleReviewResponseAsync(context, responseId, cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Not Async: all work runs synchronously and a completed task is returned, so the status is
    ''' set before the caller awaits.
    ''' </summary>
    Friend Function TryReuseDirectKnowledgeAsync(
        context As ReportBuilderRequestContext,
        cancellationToken As CancellationToken) As Task(Of ReportBuilderKnowledgeReuseResult)

        ReportBuilderStatusRegistry.TrySet(context.ChatId, "Preparing model-selected report knowledge...")
        ' Both a missing callback and a callback returning Nothing fall back to an empty
        ' selection.
        Dim selectedExamples = If(_callbacks.SelectRelevantExamples?.Invoke(context), New ReportBuilderExampleSelection())
        If selectedExamples Is Nothing Then
            selectedExamples = New ReportBuilderExampleSelection()
        End If
        ' Override is True when the declared evidence needs show a model selection for either
        ' "example_report" or "successful_query"; a Nothing context passes Nothing through.
        Dim useKnowledgeOverride As Boolean = ReportBuilderKnowledgeEvidenceContractService.HasModelSelection(context?.DeclaredEvidenceNeeds, "example_report") OrElse
                    ReportBuilderKnowledgeEvidenceContractService.HasModelSelection(context?.DeclaredEvidenceNeeds, "successful_query")
        Dim effectiveQueryRequest = InvokeBuildEffectiveTaskRequest(context)

        Return Task.FromResult(New ReportBuilderKnowledgeReuseResult() With {
            .EffectiveQueryRequest = effectiveQueryRequest,
            .UseKnowledgeOverride = useKnowledgeOverride,
            .SelectedExamples = selectedExamples
        })
    End Function

    Private Async Function InvokeSavedExampleParameterResponseAsync(context As ReportBuilderRequestContext, responseId As String, cancellationToken As CancellationToken) As Task(Of ChatResponse)
        If _callbacks.TryBuildRetrievedSavedExampleParameterValueResponseAsync Is Nothing Then
            Return Nothing
        End If

        Return Await _callbacks.TryBuildRetrievedSavedExampleParameterValueResponseAsync.Invoke(context, responseId, cancellationToken).ConfigureAwait(False)
    End Function

    Private Async Function InvokeSavedExampleReviewResponseAsync(context As ReportBuilderRequestContext, responseId As String, cancellationToken As CancellationToken) As Task(Of ChatResponse)
        If _callbacks.TryBuildSavedExampleQueryReviewResponseAsync Is Nothing Then
            Return Nothing
        End If

        Return Await _callbacks.TryBuildSavedExampleQueryReviewResponseAsync.Invoke(context, responseId, cancellationToken).ConfigureAwait(False)
    End Function

    Private Function InvokeIsRetrieveSavedExampleQueryIntent(payload As IntentAgentPayload) As Boolean
        ' AndAlso short-circuits, so the callback is invoked only when it is set.
        Return _callbacks.IsRetrieveSavedExampleQueryIntent IsNot Nothing AndAlso _callbacks.IsRetrieveSavedExampleQueryIntent.Invoke(payload)
    End Function

    Private Function InvokeBuildEffectiveTaskRequest(context As ReportBuilderRequestContext) As String
        If _callbacks.BuildEffectiveTaskRequest Is Nothing Then
            ' The fallback trims the request and turns Nothing into ""; callback output is
            ' returned as-is, untrimmed.
            Return If(context?.EffectiveUserRequest, "").Trim()
        End If

        Return _callbacks.BuildEffectiveTaskRequest.Invoke(context)
    End Function

End Class
