' Routes MCP tool calls for knowledge, calendar, scheduler, master-job and log operations to the
' session's service objects. Each entry point reads the shared configuration and service fields
' under syncRoot, fails with McpException when either is missing, then runs the service on the
' thread pool. It hands the service a completeSelection callback that re-checks the session, or
' the connection approval for knowledge calls. Knowledge requests are first filled with provider
' type, schema and an optional validation hook, and under Manage access retrieval results are
' attached to query feedback. Scheduler open and save results also pass through artifact history.
Option Compare Text

Imports DevExpress.Utils
Imports Microsoft.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Net.Mail
Imports System.Runtime.CompilerServices
Imports System.Text.Json
Imports System.Threading
Imports ModelContextProtocol

Partial Friend NotInheritable Class VdmMcpApplicationService
    Implements IVdmMcpApplicationTools, IVdmMcpEmailProfileTools, IVdmMcpSavedCalendarTools, IVdmMcpArtifactHistoryTools, IVdmMcpQueryFeedbackTools, IVdmMcpQuaneVoTools

    Public Async Function KnowledgeAsync(operation As String, request As VdmMcpKnowledgeRequest, cancellationToken As CancellationToken) As Task(Of Object) Implements IVdmMcpApplicationTools.KnowledgeAsync
        ' The approval capability returned here is kept so that completeSelection can later
        ' require the same approval through RequireSameApproval.
        Dim capability = schemas.RequireApproval(request.ConnectionId)
        request.ProviderType = schemas.KnowledgeProviderType(request.ConnectionId)
        ' The prefix test is ordinal and so case-sensitive, while the plain = comparisons in this
        ' file are case-insensitive under Option Compare Text.
        Dim externalOperation As Boolean = operation.StartsWith("external_", StringComparison.Ordinal)
        If externalOperation Then request.ExternalSchema = schemas.CapturedSchema(request.ConnectionId)
        ' The three names in this array do not start with "external_", so at most one of the two
        ' ExternalSchema assignments runs for a given operation.
        Dim schemaOperation As Boolean = New String() {"retrieve", "knowledge_health", "change_knowledge_health"}.Contains(operation)
        If schemaOperation Then request.ExternalSchema = schemas.QueryFeedbackSchema(request.ConnectionId)
        ' The authorization is deferred as a lambda, so it runs only if and when the knowledge
        ' service invokes AuthorizeValidation.
        If operation = "change_knowledge_health" Then request.AuthorizeValidation = Sub() schemas.AuthorizeExecution(request.ConnectionId)
        Dim activeConfiguration As VdmMcpRuntimeConfiguration
        Dim activeKnowledge As VdmMcpKnowledgeService
        Dim activeQueryFeedback As VdmMcpQueryFeedback
        ' The fields are copied once under the lock, so a reconfiguration during the call cannot
        ' swap the services this call uses halfway through.
        SyncLock syncRoot
            activeConfiguration = configuration
            activeKnowledge = knowledge
            activeQueryFeedback = queryFeedback
        End SyncLock
        If activeConfiguration Is Nothing OrElse activeKnowledge Is Nothing Then Throw New McpException("The MCP knowledge session is not configured.")
        Dim completeSelection As Action = Sub() RequireSameApproval(request.ConnectionId, capability)
        ' Task.Run moves the knowledge work off the caller's thread, and ConfigureAwait(False)
        ' lets the rest of the method resume on any thread.
        Dim result As Object = Await Task.Run(Function() activeKnowledge.Run(operation, request, completeSelection, cancellationToken), cancellationToken).ConfigureAwait(False)
        ' Only retrieve and external_search results under Manage access are tied to feedback, and
        ' the approval is re-checked after the run before that happens.
        If activeConfiguration.KnowledgeAccess = VdmMcpKnowledgeAccess.Manage AndAlso
           (operation = "retrieve" OrElse operation = "external_search") Then
            completeSelection.Invoke()
            SyncLock syncRoot
                ' The result is attached only if the feedback object captured earlier is still the
                ' current one. Otherwise the plain result is returned. Returning inside SyncLock
                ' still releases the lock.
                If activeQueryFeedback Is queryFeedback Then Return activeQueryFeedback.AttachSelection(request.ConnectionId, capability, request.UserRequest, result)
            End SyncLock
        End If
        Return result
    End Function

    Public Async Function CalendarAsync(operation As String, request As VdmMcpCalendarRequest, cancellationToken As CancellationToken) As Task(Of Object) Implements IVdmMcpApplicationTools.CalendarAsync
        Dim activeConfiguration As VdmMcpRuntimeConfiguration
        Dim activeCalendar As VdmMcpCalendarService
        SyncLock syncRoot
            activeConfiguration = configuration
            activeCalendar = calendar
        End SyncLock
        If activeConfiguration Is Nothing OrElse activeCalendar Is Nothing Then Throw New McpException("The MCP calendar session is not configured.")
        ' RequireSession is checked against the configuration captured above, not whatever
        ' configuration is current when the service calls back.
        Dim completeSelection As Action = Sub() RequireSession(activeConfiguration)
        ' Task.Run is given a function returning a Task, so it unwraps it and Await yields the
        ' service's own result.
        Return Await Task.Run(Function() activeCalendar.RunAsync(operation, request, completeSelection, cancellationToken), cancellationToken).ConfigureAwait(False)
    End Function

    Public Async Function SchedulerAsync(operation As String, request As VdmMcpSchedulerRequest, cancellationToken As CancellationToken) As Task(Of Object) Implements IVdmMcpApplicationTools.SchedulerAsync
        Dim activeConfiguration As VdmMcpRuntimeConfiguration
        Dim activeScheduler As VdmMcpSchedulerService
        SyncLock syncRoot
            activeConfiguration = configuration
            activeScheduler = scheduler
        End SyncLock
        If activeConfiguration Is Nothing OrElse activeScheduler Is Nothing Then Throw New McpException("The MCP application session is not configured.")
        Dim completeSelection As Action = Sub() RequireSession(activeConfiguration)
        Dim result As Object = Await Task.Run(Function() activeScheduler.RunAsync(operation, request, completeSelection, cancellationToken), cancellationToken).ConfigureAwait(False)
        ' Only open and save are recorded in artifact history. Save passes a Nothing path.
        If operation = "open" OrElse operation = "save" Then
            Dim path As String = Nothing
            ' The ".vdmj" extension is appended only when absent. For example, "Nightly" becomes
            ' "Nightly.vdmj", while "Nightly.VDMJ" is kept as given.
            If operation = "open" Then path = VdmMcpSchedulerFiles.Resolve(activeConfiguration.SchedulerJobRoot, If(request.JobName.EndsWith(".vdmj", StringComparison.OrdinalIgnoreCase), request.JobName, request.JobName & ".vdmj"), ".vdmj")
            ' When ConnectionId is Nothing, the first configured connection key is used.
            ' FirstOrDefault gives Nothing if no factories exist.
            Return History(activeConfiguration).ObserveResult(result, "job", If(request.ConnectionId, activeConfiguration.ConnectionFactories.Keys.FirstOrDefault()), path, Nothing, False, Nothing)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Same snapshot, check and thread-pool pattern as CalendarAsync, with no post-processing of
    ''' the result.
    ''' </summary>
    Public Async Function MasterJobAsync(operation As String, request As VdmMcpMasterJobRequest, cancellationToken As CancellationToken) As Task(Of Object) Implements IVdmMcpApplicationTools.MasterJobAsync
        Dim activeConfiguration As VdmMcpRuntimeConfiguration
        Dim activeMasterJobs As VdmMcpMasterJobService
        SyncLock syncRoot
            activeConfiguration = configuration
            activeMasterJobs = masterJobs
        End SyncLock
        If activeConfiguration Is Nothing OrElse activeMasterJobs Is Nothing Then Throw New McpException("The MCP master-job session is not configured.")
        Dim completeSelection As Action = Sub() RequireSession(activeConfiguration)
        Return Await Task.Run(Function() activeMasterJobs.RunAsync(operation, request, completeSelection, cancellationToken), cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Same pattern again for log operations, with the result passed through unchanged.
    ''' </summary>
    Public Async Function LogAsync(operation As String, request As VdmMcpLogRequest, cancellationToken As CancellationToken) As Task(Of Object) Implements IVdmMcpApplicationTools.LogAsync
        Dim activeConfiguration As VdmMcpRuntimeConfiguration
        Dim activeLogs As VdmMcpLogService
        SyncLock syncRoot
            activeConfiguration = configuration
            activeLogs = logs
        End SyncLock
        If activeConfiguration Is Nothing OrElse activeLogs Is Nothing Then Throw New McpException("The MCP log session is not configured.")
        Dim completeSelection As Action = Sub() RequireSession(activeConfiguration)
        Return Await Task.Run(Function() activeLogs.RunAsync(operation, request, completeSelection, cancellationToken), cancellationToken).ConfigureAwait(False)
    End Function

#Region "Query draft primitives"
    ''' <summary>
    ''' Plain state holder for a query draft: its connection, queries, parameters, saved path and
    ''' native document. It has no behaviour of its own.
    ''' </summary>
    Private NotInheritable Class QueryDraft
        Friend Property Id As String
        Friend Property Lineage As String
        Friend Property ConnectionId As String
        Friend Property Queries As List(Of VdmMcpViewQuery)
        Friend Property SavedPath As String
        Friend Property Parameters As List(Of VdmMcpViewParameter)
        Friend Property NativeDocument As VdmMcpNativeViewDocument
    End Class

#End Region

End Class
