' Adds master-job service fields to the scheduler and viewer service partial classes. The viewer's
' MasterJobRun passes the operation name, request, access check and token straight to that
' service's RunAsync.
Imports System.Threading

Partial Class VdmMcpSchedulerService
    Private ReadOnly masterJobs As VdmMcpMasterJobService

End Class

#Disable Warning BC42105, BC42106
Partial Public MustInherit Class VdmMcpViewerService
    Implements IDisposable
#Enable Warning BC42105, BC42106

    Private mcpMasterJobService As VdmMcpMasterJobService

    Friend Function MasterJobRun(operation As String, request As VdmMcpMasterJobRequest, verifyAccess As Action, cancellationToken As CancellationToken) As Task(Of Object)
        Return mcpMasterJobService.RunAsync(operation, request, verifyAccess, cancellationToken)
    End Function
End Class
