Imports System.Runtime.CompilerServices
Imports System.Threading
Imports DevExpress.Utils.Controls
Imports DevExpress.XtraPivotGrid.Data
Imports Microsoft.Extensions.AI

Partial Friend NotInheritable Class ReportBuilderOpenAiOrchestrator


    Public Async Function GeneratePipelineAsync(chatId As String, messages As IEnumerable(Of ChatMessage), cancellationToken As CancellationToken) As Task(Of ReportBuilderPipelineResult)
        ' The scope is disposed on return or on an exception, and only after the awaited
        ' generation completes.
        Using ReportBuilderPipelineDependencyScope.BeginScope(_dependencies)
            ' Clear any result left over from an earlier run first, so the lookup below only finds
            ' one registered while this call's pipeline ran.
            ReportBuilderPipelineResultRegistry.ClearCurrent()
            Dim chatResponse As ChatResponse = Await GenerateResponseCoreAsync(chatId, messages, cancellationToken).ConfigureAwait(False)
            Dim pipelineResult As ReportBuilderPipelineResult = Nothing
            ' A result registered during this run wins; its Response is filled from the chat
            ' response only when the pipeline left it empty.
            If ReportBuilderPipelineResultRegistry.TryGetCurrent(pipelineResult) Then
                If pipelineResult.Response Is Nothing Then
                    pipelineResult.Response = chatResponse
                End If

                Return pipelineResult
            End If

            ' A null response is looked up under an empty id instead of passing Nothing.
            If ReportBuilderPipelineResultRegistry.TryGetByResponseId(If(chatResponse?.ResponseId, ""), pipelineResult) Then
                If pipelineResult.Response Is Nothing Then
                    pipelineResult.Response = chatResponse
                End If

                Return pipelineResult
            End If

            ' Nothing was registered, so the chat response is wrapped on its own.
            Return ReportBuilderPipelineResultRegistry.BuildFallback(chatResponse)
        End Using
    End Function
End Class
