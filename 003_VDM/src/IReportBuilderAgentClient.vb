' Sends one report builder agent request asynchronously and returns its response, with a
' cancellation token.
Imports System.Threading
Imports System.Threading.Tasks

Friend Interface IReportBuilderAgentClient

    Function InvokeAsync(request As ReportBuilderAgentRequest, cancellationToken As CancellationToken) As Task(Of ReportBuilderAgentResponse)

End Interface
