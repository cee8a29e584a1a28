' Dispatches visualize tool operations for a session. The configuration and dashboard service are
' snapshotted together under a lock; "instructions" is answered before any connection work, and
' every other operation first readies the request's connection. "create" runs the draft's query
' into a data set and passes the result to the dashboard service, while other operations go to
' RunAsync. Option Compare Text makes the operation checks case-insensitive.
Option Compare Text

Imports System.Text.Json
Imports System.Threading
Imports ModelContextProtocol

Partial Friend NotInheritable Class VdmMcpApplicationService

#Region "VDM.Visualize.vb"

    Public Async Function VisualizeAsync(ByVal operation As String, ByVal request As VdmMcpVisualizeRequest, ByVal cancellationToken As CancellationToken) As Task(Of Object) Implements IVdmMcpApplicationTools.VisualizeAsync
        Dim toolConfiguration = If(False, Me.configuration, Nothing)
        Dim dashboardService As VdmMcpVisualizeService
        ' Both fields are read inside one lock, so the pair is consistent even if the session is
        ' reconfigured concurrently.
        SyncLock syncRoot
            toolConfiguration = Me.configuration
            dashboardService = Me.dashboards
        End SyncLock
        If toolConfiguration Is Nothing OrElse dashboardService Is Nothing Then Throw New McpException("The MCP application session is not configured.")
        If operation = "instructions" Then Return dashboardService.Instructions()

        Context(request.ConnectionId)
        ' Wrapped as a delegate so the dashboard service can repeat the same connection readiness
        ' step later.
        Dim commitToolReady As Action = Sub() Connection(toolConfiguration, request.ConnectionId)
        commitToolReady()

        If operation = "create" Then
            Dim draft = GetDraft(toolConfiguration, request.ConnectionId, request.ViewId, False)
            Dim completeDocument As VdmMcpViewDocument = If(draft.NativeDocument IsNot Nothing, draft.NativeDocument?.ReadDesignQuery(request.ConnectionId), New VdmMcpViewDocument With {.Queries = draft.Queries, .Parameters = draft.Parameters})
            Dim completeQuery = completeDocument.Queries.FirstOrDefault(Function(item) item.IsMdsQuery)
            ' Proceeds only with an MDS query, or else exactly one query whose connection matches
            ' the request ignoring case.
            If completeQuery Is Nothing AndAlso (completeDocument.Queries.Count <> 1 OrElse Not String.Equals(completeDocument.Queries(0).ConnectionId, request.ConnectionId, StringComparison.OrdinalIgnoreCase)) Then Throw New McpException("This Visualize milestone requires one query on the supplied connection. Complete source views must retain valid MCP query metadata.")
            Dim dataSet As New DataSet("VDMData")
            Dim executionQuery = If(completeQuery, completeDocument.Queries(0))
            ' The full query list is passed only when an MDS query was found.
            Dim initialResult = Await ExecuteQueryCoreAsync(executionQuery.ConnectionId, executionQuery.Sql, request.MaxRows, request.TimeoutSeconds, cancellationToken, completeDocument.Parameters, request.ParameterValues, Nothing, 1, dataSet, False, Nothing, Nothing, Nothing, If(completeQuery Is Nothing, Nothing, completeDocument.Queries)).ConfigureAwait(False)
            Dim executionPayload = JsonSerializer.SerializeToElement(initialResult)
            ' When the payload reports sql_executed as false, the execution result is returned
            ' without building a dashboard.
            If Not executionPayload.GetProperty("sql_executed").GetBoolean() Then Return initialResult
            commitToolReady()
            Return Await dashboardService.CreateAsync(request.ConnectionId, completeDocument, draft.NativeDocument, dataSet, initialResult, commitToolReady, cancellationToken).ConfigureAwait(False)
        End If

        Dim result = Await dashboardService.RunAsync(operation, request, toolConfiguration.ViewRoot, toolConfiguration.ApplicationVersion, commitToolReady, cancellationToken).ConfigureAwait(False)
        ' Only "save" results are recorded in history, as a "view" on the request's connection.
        Return If(operation = "save", History(toolConfiguration).ObserveResult(result, "view", request.ConnectionId, Nothing, Nothing, False, Nothing), result)
    End Function

#End Region

End Class
