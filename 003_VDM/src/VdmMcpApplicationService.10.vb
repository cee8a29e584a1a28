' Exposes the VDM tool surface for MCP clients: ad-hoc and view-based SQL execution, schema
' refresh, in-memory view drafts, the shared parameter library, and hand-off to per-feature
' services for reports, dashboards, scheduler, master jobs, logs, calendar and knowledge.
' Configure must run first; it copies the supplied settings into a new configuration object and
' builds fresh services under syncRoot, while ClearSession drops the configuration. Each tool call
' captures the current configuration reference as its session and, before writing or executing,
' re-checks under the lock that the field still holds that same object, so a reconfigure or clear
' in between aborts the work. Drafts are bound to a connection id, capped at 100 per session, and
' queries run at most two at a time. With Option Compare Text, the = and <> string operators and
' Select Case in this file ignore case.
Option Compare Text

Imports System.Data.Common
Imports System.Text.Json
Imports System.Threading

''' <summary>
''' Owns the mutable session state and serialises every change to it through syncRoot. Feature
''' services are replaced as a group on each Configure call, and callers identify "their" session
''' purely by reference identity of the configuration object.
''' </summary>
Friend NotInheritable Class VdmMcpApplicationService
    Implements IVdmMcpApplicationTools

    ''' <summary>
    ''' Approval authority used throughout: RequireApproval gates access to a connection profile,
    ''' while AuthorizeExecution and VerifyExecutionApproval gate SQL execution.
    ''' </summary>
    Private ReadOnly schemas As VdmMcpSchemaService
    ''' <summary>
    ''' Guards configuration, drafts and the service fields; any read of configuration that is
    ''' compared against a captured session happens inside this lock.
    ''' </summary>
    Private ReadOnly syncRoot As New Object()
    ''' <summary>
    ''' Nothing until Configure runs and again after ClearSession; every entry point treats Nothing
    ''' as "not configured". A new instance is created on every Configure call, and that identity is
    ''' the session token.
    ''' </summary>
    Private configuration As VdmMcpRuntimeConfiguration
    ''' <summary>
    ''' Keys are 32-character hex Guid strings generated here, so ordinal comparison is sufficient.
    ''' </summary>
    Private ReadOnly drafts As New Dictionary(Of String, QueryDraft)(StringComparer.Ordinal)
    ''' <summary>
    ''' Shared across all callers: at most two queries from ExecuteQueryCoreAsync hold a connection
    ''' at once; a third waits until a slot is released or its timeout fires.
    ''' </summary>
    Private ReadOnly querySlots As New SemaphoreSlim(2, 2)
    Private reports As VdmMcpFinishedReportService
    Private dashboards As VdmMcpVisualizeService
    Private scheduler As VdmMcpSchedulerService
    Private masterJobs As VdmMcpMasterJobService
    Private logs As VdmMcpLogService
    Private calendar As VdmMcpCalendarService
    Private knowledge As VdmMcpKnowledgeService

    ''' <summary>
    ''' Only stores the schema service; the instance is unusable for tool calls until Configure
    ''' supplies a configuration.
    ''' </summary>
    Friend Sub New(schemaService As VdmMcpSchemaService)
        schemas = schemaService
    End Sub

    ''' <summary>
    ''' Optional desktop bridge. It is read at call time rather than captured in Configure, so
    ''' attaching or detaching it later takes effect on the next request without reconfiguring.
    ''' </summary>
    Friend Property UserInterface As IVdmMcpUserInterface

    ''' <summary>
    ''' Validates first and mutates afterwards, so an out-of-range access level throws before the
    ''' lock is taken and leaves the previous session and its drafts untouched.
    ''' </summary>
    Friend Sub Configure(value As VdmMcpRuntimeConfiguration)
        ' Relies on the enum ordering None..Manage; any value outside that span, such as one cast
        ' from an integer, is rejected.
        If value.ParameterLibraryAccess < VdmMcpParameterLibraryAccess.None OrElse value.ParameterLibraryAccess > VdmMcpParameterLibraryAccess.Manage Then _
            Throw New ArgumentException("Invalid parameter library access level.")
        ' Scheduler, calendar and knowledge levels accept only 0 through 2 inclusive.
        If value.SchedulerAccess < 0 OrElse value.SchedulerAccess > 2 Then _
            Throw New ArgumentException("Invalid scheduler access level.")
        If value.CalendarAccess < 0 OrElse value.CalendarAccess > 2 Then _
            Throw New ArgumentException("Invalid calendar access level.")
        If value.KnowledgeAccess < 0 OrElse value.KnowledgeAccess > 2 Then _
            Throw New ArgumentException("Invalid knowledge access level.")
        ' Everything below runs as one locked step, so no caller can observe a new configuration
        ' paired with old services or old drafts.
        SyncLock syncRoot
            reports?.Clear()
            reports = New VdmMcpFinishedReportService()
            dashboards?.Clear()
            dashboards = New VdmMcpVisualizeService()
            ' Builds a private copy rather than keeping the caller's object, so later edits to
            ' value cannot change a running session. The knowledge snapshot dictionary is rebuilt
            ' with case-insensitive keys, and each email profile is copied field by field.
            configuration = New VdmMcpRuntimeConfiguration() With {
                .ViewRoot = value.ViewRoot,
                .ApplicationVersion = value.ApplicationVersion,
                .KnowledgeAccess = value.KnowledgeAccess,
                .KnowledgeRoot = value.KnowledgeRoot,
                .KnowledgeEmbeddingCalls = value.KnowledgeEmbeddingCalls,
                .KnowledgeEmbeddingApiKey = value.KnowledgeEmbeddingApiKey,
                .KnowledgeEmbeddingModel = value.KnowledgeEmbeddingModel,
                .KnowledgeRankingFlags = value.KnowledgeRankingFlags,
                .KnowledgeSnapshots = New Dictionary(Of String, VdmMcpKnowledgeSnapshot)(
                                              value.KnowledgeSnapshots, StringComparer.OrdinalIgnoreCase),
                .ParameterLibraryRoot = value.ParameterLibraryRoot,
                .ParameterLibraryAccess = value.ParameterLibraryAccess,
                .SchedulerAccess = value.SchedulerAccess,
                .SchedulerJobRoot = value.SchedulerJobRoot,
                .SchedulerViewRoot = value.SchedulerViewRoot,
                .LogRoot = value.LogRoot,
                .LogTimeZone = value.LogTimeZone,
                .DiagnosticDirectory = value.DiagnosticDirectory,
                .CalendarAccess = value.CalendarAccess,
                .CalendarUseSql = value.CalendarUseSql,
                .CalendarFilePath = value.CalendarFilePath,
                .CalendarSqlFactory = value.CalendarSqlFactory,
                .CalendarTimeZone = value.CalendarTimeZone,
                .SchedulerEmailProfiles = value.SchedulerEmailProfiles.Select(
                                                Function(profile) New VdmMcpSchedulerEmailProfile With {
                                                    .Name = profile.Name,
                                                    .Transport = profile.Transport,
                                                    .FromAddress = profile.FromAddress,
                                                    .DefaultRecipients = profile.DefaultRecipients,
                                                    .MetadataAvailable = profile.MetadataAvailable
                                                }).ToList()
            }
            ' Factories are copied into a case-insensitive dictionary, so lookups by "Sales" and
            ' "sales" resolve to the same factory.
            configuration.ConnectionFactories = New Dictionary(Of String, Func(Of DbConnection))(
                value.ConnectionFactories, StringComparer.OrdinalIgnoreCase)
            scheduler?.Clear()
            ' Captured by the callbacks below, which therefore keep using the configuration they
            ' were built with even after a later Configure replaces the field.
            Dim activeConfiguration = configuration
            ' The scheduler receives two callbacks: an approval check for a profile, and a
            ' validator that must pass before it runs SQL against a profile.
            scheduler = New VdmMcpSchedulerService(activeConfiguration,
                Sub(profile) schemas.RequireApproval(profile),
                Sub(profile, sql)
                    Dim Approval = schemas.AuthorizeExecution(profile)
                    Dim factory As Func(Of DbConnection) = Nothing
                    ' A profile may be approved yet have no factory in this configuration; the
                    ' scheduler is refused rather than falling back to another provider.
                    If Not activeConfiguration.ConnectionFactories.TryGetValue(profile, factory) Then _
                        Throw New ModelContextProtocol.McpException("No independent provider is configured for " & profile)
                    ' The connection object is created only so that its runtime type can drive
                    ' policy validation; no Open call is made here, and the object is disposed
                    ' immediately.
                    Using independent = factory()
                        VdmMcpSqlPolicy.Validate(independent.GetType(), sql, Approval.AccessLevel)
                    End Using
                    schemas.VerifyExecutionApproval(profile, Approval)
                End Sub)
            calendar?.Clear()
            ' The calendar service is handed the scheduler built just above, which is why the
            ' scheduler must be created first.
            calendar = New VdmMcpCalendarService(activeConfiguration, scheduler)
            masterJobs?.Clear()
            ' The master-job service inspects jobs through the scheduler and starts them through
            ' the desktop bridge; without a bridge, nothing is launched.
            masterJobs = New VdmMcpMasterJobService(activeConfiguration,
                AddressOf scheduler.InspectForCalendarAsync,
                Async Function(plan, verify, token)
                    ' Read per run rather than at Configure time, so a bridge attached after
                    ' configuration is still used.
                    Dim bridge = UserInterface
                    If bridge Is Nothing Then _
                        Throw New ModelContextProtocol.McpException(
                            "No VDM desktop execution bridge is attached. No master job was started.")
                    Return Await bridge.RunMasterJobAsync(plan,
                        Sub()
                            verify()
                            For Each planConnectionId In plan.ConnectionIds
                                schemas.AuthorizeExecution(planConnectionId)
                            Next
                        End Sub, token).ConfigureAwait(False)
                End Function)
            logs?.Clear()
            logs = New VdmMcpLogService(activeConfiguration,
                Sub(profile) schemas.RequireApproval(profile))
            ' Unlike the services above, the previous knowledge service is replaced without a
            ' Clear call.
            knowledge = New VdmMcpKnowledgeService(activeConfiguration)
            ' Drafts from the previous session would already fail GetDraft's session check;
            ' clearing them here also frees the 100-draft allowance.
            drafts.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Gives clients a capability summary. When unconfigured it returns a default object whose
    ''' ApplicationConfigured flag stays at its default; otherwise each level is reported as its
    ''' lowercased ToString text.
    ''' </summary>
    Public Function GetHelpAccess() As VdmMcpHelpAccess Implements IVdmMcpApplicationTools.GetHelpAccess
        SyncLock syncRoot
            If configuration Is Nothing Then Return New VdmMcpHelpAccess()
            Return New VdmMcpHelpAccess() With {
                .ApplicationConfigured = True,
                .DesktopBridgeConfigured = UserInterface IsNot Nothing,
                .ParameterLibrary = configuration.ParameterLibraryAccess.ToString().ToLowerInvariant(),
                .Scheduler = configuration.SchedulerAccess.ToString().ToLowerInvariant(),
                .Calendar = configuration.CalendarAccess.ToString().ToLowerInvariant(),
                .Knowledge = configuration.KnowledgeAccess.ToString().ToLowerInvariant(),
                .KnowledgeEmbeddingCalls = configuration.KnowledgeEmbeddingCalls
            }
        End SyncLock
    End Function

    ''' <summary>
    ''' Approval is required before any configuration check, so an unapproved connection fails even
    ''' when no session exists. The returned approval version is kept for comparison later.
    ''' </summary>
    Public Async Function KnowledgeAsync(operation As String, request As VdmMcpKnowledgeRequest,
                                         cancellationToken As CancellationToken) As Task(Of Object) _
        Implements IVdmMcpApplicationTools.KnowledgeAsync
        Dim approvalVersion = schemas.RequireApproval(request.ConnectionId)
        ' Records the provider type on the request so that the knowledge service can act on it.
        request.ProviderType = schemas.KnowledgeProviderType(request.ConnectionId)
        Dim session As VdmMcpRuntimeConfiguration = Nothing
        Dim service As VdmMcpKnowledgeService = Nothing
        ' The configuration and service are read together under the lock, so they belong to the
        ' same Configure call.
        SyncLock syncRoot
            session = configuration
            service = knowledge
        End SyncLock
        If session Is Nothing OrElse service Is Nothing Then
            Throw New ModelContextProtocol.McpException(
                "The MCP knowledge session is not configured.")
        End If

        ' Runs before each query the knowledge service issues. It stops on cancellation, on any
        ' change in the profile's approval version (for example, sharing is revoked and re-granted
        ' mid-request), and on any session replacement.
        Dim beforeQuery As Action = Sub()
                                        cancellationToken.ThrowIfCancellationRequested()
                                        If schemas.RequireApproval(request.ConnectionId) <> approvalVersion Then _
                                            Throw New ModelContextProtocol.McpException(
                                                "Profile sharing changed during this knowledge request.")
                                        SyncLock syncRoot
                                            If configuration IsNot session Then _
                                                Throw New ModelContextProtocol.McpException(
                                                    "The MCP knowledge sharing session changed.")
                                        End SyncLock
                                    End Sub
        ' service.Run is synchronous, so it is pushed onto the thread pool; the token also
        ' prevents the work from starting if it is already cancelled.
        Return Await Task.Run(
            Function() service.Run(operation, request, beforeQuery, cancellationToken), cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Setting configuration to Nothing is what blocks further calls: the service fields remain
    ''' assigned, but every entry point sees a Nothing session and throws, and any in-flight guard
    ''' comparing against its captured session fails.
    ''' </summary>
    Public Sub ClearSession() Implements IVdmMcpApplicationTools.ClearSession
        SyncLock syncRoot
            configuration = Nothing
            drafts.Clear()
            reports?.Clear()
            dashboards?.Clear()
            scheduler?.Clear()
            masterJobs?.Clear()
            logs?.Clear()
            calendar?.Clear()
            knowledge = Nothing
        End SyncLock
    End Sub

    ''' <summary>
    ''' Same capture-then-guard pattern as the other feature entry points, with no connection
    ''' approval step of its own.
    ''' </summary>
    Public Async Function CalendarAsync(operation As String, request As VdmMcpCalendarRequest,
                                        cancellationToken As CancellationToken) As Task(Of Object) _
        Implements IVdmMcpApplicationTools.CalendarAsync
        Dim session As VdmMcpRuntimeConfiguration = Nothing
        Dim service As VdmMcpCalendarService = Nothing
        SyncLock syncRoot
            session = configuration
            service = calendar
        End SyncLock
        If session Is Nothing OrElse service Is Nothing Then
            Throw New ModelContextProtocol.McpException(
                "The MCP calendar session is not configured.")
        End If
        ' This guard only checks session identity; cancellation is left to the token passed into
        ' RunAsync.
        Dim beforeWrite As Action = Sub()
                                        SyncLock syncRoot
                                            If configuration IsNot session Then _
                                                Throw New ModelContextProtocol.McpException(
                                                    "The MCP calendar session changed.")
                                        End SyncLock
                                    End Sub
        ' Task.Run with an async delegate unwraps to the inner Task(Of Object), so the awaited
        ' value is the service result itself.
        Return Await Task.Run(
            Function() service.RunAsync(operation, request, beforeWrite,
                                        cancellationToken), cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Mirrors CalendarAsync; the scheduler enforces its own approval and SQL checks through the
    ''' callbacks wired in Configure.
    ''' </summary>
    Public Async Function SchedulerAsync(operation As String, request As VdmMcpSchedulerRequest,
                                         cancellationToken As CancellationToken) As Task(Of Object) _
        Implements IVdmMcpApplicationTools.SchedulerAsync
        Dim session As VdmMcpRuntimeConfiguration = Nothing
        Dim service As VdmMcpSchedulerService = Nothing
        SyncLock syncRoot
            session = configuration
            service = scheduler
        End SyncLock
        If session Is Nothing OrElse service Is Nothing Then
            Throw New ModelContextProtocol.McpException(
                "The MCP application session is not configured.")
        End If

        ' Called by the scheduler before it writes; it aborts once Configure or ClearSession has
        ' swapped the configuration.
        Dim beforeWrite As Action = Sub()
                                        SyncLock syncRoot
                                            If configuration IsNot session Then _
                                                Throw New ModelContextProtocol.McpException(
                                                    "The MCP scheduler session changed.")
                                        End SyncLock
                                    End Sub
        Return Await Task.Run(
            Function() service.RunAsync(operation, request, beforeWrite, cancellationToken), cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Master-job requests follow the same pattern; the bridge-side verification from Configure
    ''' applies when a job actually starts.
    ''' </summary>
    Public Async Function MasterJobAsync(operation As String, request As VdmMcpMasterJobRequest,
                                          cancellationToken As CancellationToken) As Task(Of Object) _
        Implements IVdmMcpApplicationTools.MasterJobAsync
        Dim session As VdmMcpRuntimeConfiguration = Nothing
        Dim service As VdmMcpMasterJobService = Nothing
        SyncLock syncRoot
            session = configuration
            service = masterJobs
        End SyncLock
        If session Is Nothing OrElse service Is Nothing Then
            Throw New ModelContextProtocol.McpException(
                "The MCP master-job session is not configured.")
        End If

        ' Checks cancellation before session identity, so a cancelled request fails with the
        ' cancellation exception rather than a session error.
        Dim beforeWrite As Action = Sub()
                                        cancellationToken.ThrowIfCancellationRequested()
                                        SyncLock syncRoot
                                            If configuration IsNot session Then _
                                                Throw New ModelContextProtocol.McpException(
                                                    "The MCP master-job session changed.")
                                        End SyncLock
                                    End Sub
        Return Await Task.Run(
            Function() service.RunAsync(operation, request, beforeWrite, cancellationToken), cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Log access goes through the log service, whose approval callback was supplied in Configure.
    ''' </summary>
    Public Async Function LogAsync(operation As String, request As VdmMcpLogRequest, cancellationToken As CancellationToken) As Task(Of Object) _
        Implements IVdmMcpApplicationTools.LogAsync
        Dim session As VdmMcpRuntimeConfiguration = Nothing
        Dim service As VdmMcpLogService = Nothing
        SyncLock syncRoot
            session = configuration
            service = logs
        End SyncLock
        If session Is Nothing OrElse service Is Nothing Then
            Throw New ModelContextProtocol.McpException(
                "The MCP log session is not configured.")
        End If

        Dim beforeWrite As Action = Sub()
                                        cancellationToken.ThrowIfCancellationRequested()
                                        SyncLock syncRoot
                                            If configuration IsNot session Then _
                                                Throw New ModelContextProtocol.McpException(
                                                    "The MCP log session changed.")
                                        End SyncLock
                                    End Sub
        Return Await Task.Run(
            Function() service.RunAsync(operation, request, beforeWrite, cancellationToken), cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Non-create operations are passed to the dashboard service. Create executes the draft's
    ''' single query into a DataSet and builds the dashboard from that data.
    ''' </summary>
    Public Async Function VisualizeAsync(operation As String, request As VdmMcpVisualizeRequest,
                                         cancellationToken As CancellationToken) As Task(Of Object) _
        Implements IVdmMcpApplicationTools.VisualizeAsync
        Dim session As VdmMcpRuntimeConfiguration = Nothing
        Dim service As VdmMcpVisualizeService = Nothing
        SyncLock syncRoot
            session = configuration
            service = dashboards
        End SyncLock
        If session Is Nothing OrElse service Is Nothing Then
            Throw New ModelContextProtocol.McpException(
                "The MCP application session is not configured.")
        End If

        ' Instructions are returned before any connection approval, so they work for any
        ' connection id, or none.
        If operation = "instructions" Then Return service.Instructions()

        Context(request.ConnectionId)
        ' Authorizes execution on every call and confirms the session is unchanged. It is invoked
        ' once up front, again before creation, and by the service itself through verifyDraft.
        Dim beforeExecute As Action = Sub()
                                          schemas.AuthorizeExecution(request.ConnectionId)
                                          SyncLock syncRoot
                                              If configuration IsNot session Then
                                                  Throw New ModelContextProtocol.McpException(
                                                      "The MCP Visualize session changed.")
                                              End If
                                          End SyncLock
                                      End Sub
        beforeExecute()
        If operation <> "create" Then
            Return Await service.RunAsync(operation, request, session.ViewRoot,
                                          session.ApplicationVersion, beforeExecute, cancellationToken).ConfigureAwait(False)
        End If

        ' Passing False lets native view drafts through, unlike the query-only tools; their design
        ' query is read from the native document.
        Dim Draft = GetDraft(session, request.ConnectionId, request.ViewId, False)
        Dim verifyDraft As Action = Sub()
                                        beforeExecute()
                                        GetDraft(session, request.ConnectionId, request.ViewId, False)
                                    End Sub
        ' For a native draft the design query comes from the saved document; for a query draft, a
        ' transient document is assembled from the draft's queries and parameters.
        Dim DesignDocument = If(Draft.NativeDocument IsNot Nothing,
                                Draft.NativeDocument?.ReadDesignQuery(request.ConnectionId),
                                New VdmMcpViewDocument() With {
                                    .Queries = Draft.Queries,
                                    .Parameters = Draft.Parameters
                                })
        ' Exactly one query is allowed, and it must target the request's connection
        ' (case-insensitively); a view under connection A holding a query on B is rejected.
        If DesignDocument.Queries.Count <> 1 OrElse
           Not String.Equals(DesignDocument.Queries(0).ConnectionId, request.ConnectionId,
                             StringComparison.OrdinalIgnoreCase) Then
            Throw New ModelContextProtocol.McpException(
                "This Visualize milestone requires one query on the supplied connection. Complete source views must retain valid MCP query metadata.")
        End If
        Dim Dataset As New DataSet("VDMData")
        Dim SourceQuery = DesignDocument.Queries(0)
        ' Passes Nothing as view id, so the SQL and parameters come from the design document
        ' rather than a draft lookup, and the DataSet receives the result rows.
        Dim Data = Await ExecuteQueryCoreAsync(SourceQuery.ConnectionId, SourceQuery.Sql,
                                               request.MaxRows, request.TimeoutSeconds, cancellationToken,
                                               DesignDocument.Parameters, request.ParameterValues,
                                               Nothing, 1, Dataset).ConfigureAwait(False)
        ' The result type is not known statically; serializing it to JSON lets the code read
        ' sql_executed. This relies on every result carrying a boolean sql_executed property,
        ' since GetProperty throws if the property is absent.
        Dim Result = JsonSerializer.SerializeToElement(Data)
        ' When parameter input is still needed the executor returns a prompt with sql_executed
        ' false; that prompt goes straight back to the client and no dashboard is created.
        If Not Result.GetProperty("sql_executed").GetBoolean() Then Return Data
        beforeExecute()
        Return Await service.CreateAsync(request.ConnectionId, DesignDocument, Draft.NativeDocument, Dataset,
                                         Data, verifyDraft, cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Create builds a report from a single-query draft's data; all other operations are delegated
    ''' to the report service along with the view root and application version.
    ''' </summary>
    Public Async Function FinishedReportAsync(operation As String, request As VdmMcpFinishedReportRequest,
                                              cancellationToken As CancellationToken) As Task(Of Object) _
        Implements IVdmMcpApplicationTools.FinishedReportAsync
        Dim session As VdmMcpRuntimeConfiguration = Nothing
        Dim service As VdmMcpFinishedReportService = Nothing
        SyncLock syncRoot
            session = configuration
            service = reports
        End SyncLock
        If session Is Nothing OrElse service Is Nothing Then
            Throw New ModelContextProtocol.McpException(
                "The MCP application session is not configured.")
        End If

        ' As in VisualizeAsync, instructions need no connection approval.
        If operation = "instructions" Then Return Await service.InstructionsAsync(cancellationToken).ConfigureAwait(False)

        Context(request.ConnectionId)
        ' Unlike the Visualize guard, this one is not called up front; it runs just before
        ' creation and is handed to the service for its own checkpoints.
        Dim beforeExecute As Action = Sub()
                                          schemas.AuthorizeExecution(request.ConnectionId)
                                          SyncLock syncRoot
                                              If configuration IsNot session Then _
                                                  Throw New ModelContextProtocol.McpException(
                                                      "The MCP report session changed.")
                                          End SyncLock
                                      End Sub
        If operation = "create" Then
            ' Uses the default requireQueryTools = True, so native view drafts are rejected here,
            ' whereas Visualize accepts them.
            Dim Draft = GetDraft(session, request.ConnectionId, request.ViewId)
            If Draft.Queries.Count <> 1 Then
                Throw New ModelContextProtocol.McpException(
                    "The first Finished Report milestone supports a single-query MCP view. Multi-query view documents remain supported by the query tools.")
            End If
            ' The draft's connection and the query's connection can differ in a multi-connection
            ' view, so the single query must also match the requested connection.
            If Not String.Equals(Draft.Queries(0).ConnectionId, request.ConnectionId, StringComparison.OrdinalIgnoreCase) Then
                Throw New ModelContextProtocol.McpException(
                    "Create the single-query view against its actual query connection_id before creating a Finished Report.")
            End If
            Dim ReportData As New DataSet("VDMData")
            Dim ReportQuery = Draft.Queries(0)
            Dim Data = Await ExecuteQueryCoreAsync(ReportQuery.ConnectionId, ReportQuery.Sql,
                                                   request.MaxRows,
                                                   request.TimeoutSeconds,
                                                   cancellationToken,
                                                   Draft.Parameters,
                                                   request.ParameterValues,
                                                   Nothing, 1, ReportData).ConfigureAwait(False)
            Dim Result = JsonSerializer.SerializeToElement(Data)
            If Not Result.GetProperty("sql_executed").GetBoolean() Then Return Data
            ' Resolving again yields the effective parameter values that were applied to the SQL,
            ' so the report can record them; the executor only reports whether SQL ran.
            Dim Parameters = VdmMcpParameterService.Resolve(
                ReportQuery.Sql, Draft.Parameters, request.ParameterValues)
            beforeExecute()
            Return Await service.CreateAsync(request.ConnectionId, Draft.Queries,
                                             Draft.Parameters, ReportData, Data,
                                             Parameters.Values, beforeExecute, cancellationToken).ConfigureAwait(False)
        Else
            Return Await service.RunAsync(operation, request, session.ViewRoot,
                                          session.ApplicationVersion, beforeExecute, cancellationToken).ConfigureAwait(False)
        End If
    End Function

    ''' <summary>
    ''' Requires approval of the connection, then returns the current configuration. Callers keep
    ''' the returned object as their session token for later identity checks.
    ''' </summary>
    Private Function Context(connectionId As String) As VdmMcpRuntimeConfiguration
        schemas.RequireApproval(connectionId)
        SyncLock syncRoot
            If configuration Is Nothing Then _
                Throw New ModelContextProtocol.McpException("The MCP application session is not configured.")
            Return configuration
        End SyncLock
    End Function

    ''' <summary>
    ''' Read operations need at least Browse and modifications need Manage, relying on the enum
    ''' order None &lt; Browse &lt; Manage. Example: at Browse level, "get" passes while "save"
    ''' throws.
    ''' </summary>
    Private Function LibraryContext(manage As Boolean) As VdmMcpRuntimeConfiguration
        SyncLock syncRoot
            If configuration Is Nothing Then _
                Throw New ModelContextProtocol.McpException("The MCP application session is not configured.")
            Dim Minimum = If(manage, VdmMcpParameterLibraryAccess.Manage, VdmMcpParameterLibraryAccess.Browse)
            If configuration.ParameterLibraryAccess < Minimum Then _
                Throw New ModelContextProtocol.McpException(
                    "Parameter library access is disabled or insufficient. Only the VDM user can enable Browse or Manage in MCP settings.")
            Return configuration
        End SyncLock
    End Function

    ''' <summary>
    ''' Applies optimistic concurrency to the shared library file: reads return a snapshot, and
    ''' every modification must present the revision the client last saw.
    ''' </summary>
    Public Function ParameterLibraryAsync(operation As String, request As VdmMcpLibraryRequest,
                                          cancellationToken As CancellationToken) As Task(Of Object) _
        Implements IVdmMcpApplicationTools.ParameterLibraryAsync
        ' Enumerable.Contains uses the default string comparer, so operation names must match case
        ' exactly here, even though Select Case below ignores case.
        Dim Modifications = {"save", "update", "remove", "create_category", "rename_category", "remove_category"}
        Dim Reads = {"categories", "parameters", "get"}
        If Not Modifications.Contains(operation) AndAlso Not Reads.Contains(operation) Then _
            Throw New ModelContextProtocol.McpException("Unknown parameter library operation.")
        Dim manage = Modifications.Contains(operation)
        ' Permission is checked before any file access; the returned configuration is compared
        ' again later to detect a change during the request.
        Dim Session = LibraryContext(manage)
        Return Task.Run(Function() As Object
            Try
                cancellationToken.ThrowIfCancellationRequested()
                ' The whole library is read on every call, including reads, so each response
                ' reflects the current file.
                Dim Snapshot = ParameterLibraryStore.Read(Session.ParameterLibraryRoot)
                Dim Response As Object
                Select Case operation
                    Case "categories" : Response = VdmMcpParameterLibrary.ListCategories(Snapshot, request.Offset, request.Limit)
                    Case "parameters" : Response = VdmMcpParameterLibrary.ListParameters(Snapshot, request.Category, request.Offset, request.Limit)
                    Case "get" : Response = VdmMcpParameterLibrary.GetParameter(Snapshot, request.Category, request.Name)
                    Case Else
                        ' Example: a client that listed at revision "r1" while another editor
                        ' committed "r2" is refused here; it must re-read before editing.
                        If Not String.Equals(request.ExpectedRevision, Snapshot.Revision, StringComparison.Ordinal) Then
                            Throw New ModelContextProtocol.McpException(
                                    "The library revision changed. List/read it again before editing; newer content was not overwritten.")
                        End If
                        ' The mutation is applied to the in-memory snapshot document; nothing is
                        ' written until Commit below.
                        Dim Mutation = VdmMcpParameterLibrary.Mutate(Snapshot.Document, operation, request)
                        cancellationToken.ThrowIfCancellationRequested()
                        ' SyncLock on syncRoot is re-entrant for the same thread, so calling
                        ' LibraryContext inside this block does not deadlock. The commit happens
                        ' only if the session and Manage permission are both still current.
                        SyncLock syncRoot
                            If configuration IsNot Session OrElse LibraryContext(True) IsNot Session Then _
                                Throw New ModelContextProtocol.McpException("MCP library permissions changed.")
                            ' Commit receives the expected revision again, so the store can refuse
                            ' a write when the file changed after the read above.
                            Response = New With {Key .revision = ParameterLibraryStore.Commit(
                                Session.ParameterLibraryRoot, Snapshot.Document, request.ExpectedRevision),
                                Key .result = Mutation,
                                Key .active_editor_changed = False,
                                Key .note = "Saved to the shared VDM parameter library. The desktop library reloads when its existing refresh/navigation runs; the active editor was not changed."}
                        End SyncLock
                End Select
                ' A final check after reads as well, so a response is not returned once access has
                ' been lowered or the session replaced during the read.
                If LibraryContext(manage) IsNot Session Then _
                    Throw New ModelContextProtocol.McpException("MCP library permissions changed.")
                Return Response
            Catch exception As IO.InvalidDataException
                Throw New ModelContextProtocol.McpException(exception.Message)
            Catch exception As InvalidOperationException
                Throw New ModelContextProtocol.McpException(exception.Message)
            Catch exception As IO.IOException
                Throw New ModelContextProtocol.McpException("The parameter library is busy or unavailable. Check its current revision before retrying.")
            Catch exception As Newtonsoft.Json.JsonException
                Throw New ModelContextProtocol.McpException("The parameter library JSON is invalid. Existing content was not replaced; repair it before editing.")
            End Try
        End Function, cancellationToken)
    End Function

    ''' <summary>
    ''' Copies a library parameter into a view draft: read the library with Browse access, convert
    ''' the entry to a view parameter under targetName, merge it into the draft's definitions, and
    ''' rebuild the draft through SetViewParametersAsync.
    ''' </summary>
    Public Async Function ApplyLibraryParameterAsync(connectionId As String, viewId As String, category As String,
                                                     parameterName As String, targetName As String,
                                                     replaceExisting As Boolean, sql As String,
                                                     queryIndex As Integer,
                                                     cancellationToken As CancellationToken) As Task(Of Object) _
        Implements IVdmMcpApplicationTools.ApplyLibraryParameterAsync
        ' Connection approval and library access are both required, since both a draft and the
        ' library are touched.
        Dim Session = Context(connectionId)
        Dim LibrarySession = LibraryContext(False)
        Dim Converted = Await Task.Run(Function()
            cancellationToken.ThrowIfCancellationRequested()
            Dim Snapshot = ParameterLibraryStore.Read(LibrarySession.ParameterLibraryRoot)
            Dim CanonicalCategory = VdmMcpParameterLibrary.FindCategory(Snapshot.Document, category)
            Return VdmMcpParameterLibrary.ToMcp(
                VdmMcpParameterLibrary.FindParameter(Snapshot.Document, CanonicalCategory, parameterName), targetName)
        End Function, cancellationToken).ConfigureAwait(False)
        ' Rejects the result if library permission or the session changed while the file was being
        ' read.
        If LibraryContext(False) IsNot LibrarySession Then _
            Throw New ModelContextProtocol.McpException("MCP library permissions changed.")

        Dim Definitions = GetDraft(Session, connectionId, viewId).Parameters.ToList()
        ' Names match case-insensitively. Example: a draft holding "StartDate" and a converted
        ' "startdate" collide, which needs replaceExisting or a different targetName.
        Dim Existing = Definitions.FindIndex(Function(item) String.Equals(item.Name, Converted.Name, StringComparison.OrdinalIgnoreCase))
        If Existing >= 0 Then
            If Not replaceExisting Then _
                Throw New ModelContextProtocol.McpException(
                    "The draft already contains that parameter name. Set replace_existing=true only for an explicit replacement, or supply target_name.")
            Definitions(Existing) = Converted
        Else
            Definitions.Add(Converted)
        End If
        ' Produces a new draft with a new view id; the original draft remains registered
        ' unchanged.
        Return Await SetViewParametersAsync(connectionId, viewId, Definitions, sql,
                                            queryIndex, cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Public entry point; it never collects rows into a DataSet, since that path is reserved for
    ''' the report and dashboard callers.
    ''' </summary>
    Public Function ExecuteQueryAsync(connectionId As String, sql As String, maxRows As Integer,
        timeoutSeconds As Integer, cancellationToken As CancellationToken,
        Optional parameters As List(Of VdmMcpViewParameter) = Nothing,
        Optional parameterValues As Dictionary(Of String, System.Text.Json.JsonElement) = Nothing,
        Optional viewId As String = Nothing,
        Optional queryIndex As Integer = 1) As Task(Of Object) Implements IVdmMcpApplicationTools.ExecuteQueryAsync
        Return ExecuteQueryCoreAsync(connectionId, sql, maxRows, timeoutSeconds,
                                     cancellationToken, parameters, parameterValues,
                                     viewId, queryIndex, Nothing)
    End Function

    ''' <summary>
    ''' Executes one query in one of two modes: from a registered draft (viewId, 1-based queryIndex)
    ''' or from raw SQL plus optional parameter definitions. It validates limits, resolves
    ''' parameters and either returns an input prompt or runs the SQL under the concurrency slot and
    ''' timeout.
    ''' </summary>
    Private Function ExecuteQueryCoreAsync(connectionId As String, sql As String, maxRows As Integer,
        timeoutSeconds As Integer, cancellationToken As CancellationToken,
        Optional parameters As List(Of VdmMcpViewParameter) = Nothing,
        Optional parameterValues As Dictionary(Of String, System.Text.Json.JsonElement) = Nothing,
        Optional viewId As String = Nothing,
        Optional queryIndex As Integer = 1,
        Optional reportData As DataSet = Nothing) As Task(Of Object)
        ' The session is taken from the outer connection id; with a view id, the SQL may run on a
        ' different connection taken from the draft's query.
        Dim Session = Context(connectionId)
        If viewId IsNot Nothing Then
            If Not String.IsNullOrEmpty(sql) OrElse parameters IsNot Nothing Then _
                Throw New ModelContextProtocol.McpException(
                    "Use view_id or raw sql/parameters, not both.")
            Dim Draft = GetDraft(Session, connectionId, viewId)
            If queryIndex < 1 OrElse queryIndex > Draft.Queries.Count Then _
                Throw New ModelContextProtocol.McpException(
                    "query_index must identify an existing query, starting at 1.")
            ' Example: queryIndex 2 selects Draft.Queries(1). The connection id is also replaced
            ' by that query's own connection, so the authorization and factory lookups below use
            ' it.
            sql = Draft.Queries(queryIndex - 1).Sql
            connectionId = Draft.Queries(queryIndex - 1).ConnectionId
            parameters = Draft.Parameters
        ElseIf queryIndex <> 1 Then
            Throw New ModelContextProtocol.McpException(
                "query_index requires view_id.")
        End If
        ' Execution is authorized on the actual target connection; the returned approval is
        ' checked again just before connecting.
        Dim Approval = schemas.AuthorizeExecution(connectionId)
        VdmMcpQueryViewStore.ValidateSql(sql)
        If maxRows < 1 OrElse maxRows > 1000 Then _
            Throw New ModelContextProtocol.McpException(
                "max_rows must be between 1 and 1000.")
        If timeoutSeconds < 1 OrElse timeoutSeconds > 60 Then _
            Throw New ModelContextProtocol.McpException(
                "timeout_seconds must be between 1 and 60.")
        ' Missing holds required inputs without a value; Undefined holds placeholders that have no
        ' definition. Either one stops execution.
        Dim Inputs = VdmMcpParameterService.Resolve(sql, parameters, parameterValues)
        If Inputs.Missing.Count > 0 OrElse Inputs.Undefined.Count > 0 Then
            ' A normal result, not an error: sql_executed is false, so callers such as
            ' VisualizeAsync and FinishedReportAsync pass it back to the client unchanged.
            Return Task.FromResult(CObj(New With {Key .connection_id = connectionId,
                                                  Key .view_id = viewId,
                                                  Key .query_index = queryIndex,
                                                  Key .sql_executed = False,
                                                  Key .status = "parameter_input_required",
                                                  Key .ask_user = True,
                                                  Key .missing_items = Inputs.Missing,
                                                  Key .undefined_placeholders = Inputs.Undefined,
                                                  Key .next_step = "No SQL was executed. Ask the user for missing values; configure undefined parameter types first. Resubmit parameter_values with the same query/view when values are available. Do not invent dates or values."}))
        End If
        Dim factory As Func(Of DbConnection) = Nothing
        If Not Session.ConnectionFactories.TryGetValue(connectionId, factory) Then _
            Throw New ModelContextProtocol.McpException(
                "The approved profile has no independent connection factory.")

        ' Runs before the connection is created and is also handed to the executor, so a revoked
        ' approval or replaced session stops the query at those points.
        Dim beforeConnect As Action = Sub()
                                          schemas.VerifyExecutionApproval(connectionId, Approval)
                                          SyncLock syncRoot
                                              If configuration IsNot Session Then _
                                                  Throw New ModelContextProtocol.McpException(
                                                      "The MCP application session changed.")
                                          End SyncLock
                                      End Sub

        ' The linked source cancels on caller cancellation or after timeoutSeconds. Example: with
        ' a 30-second timeout, time spent queued behind two running queries counts toward the 30
        ' seconds.
        Dim executionCancellation = CancellationTokenSource.
                  CreateLinkedTokenSource(cancellationToken)
        executionCancellation.CancelAfter(TimeSpan.FromSeconds(timeoutSeconds))
        Dim executionToken = executionCancellation.Token
        ' Task.Run uses CancellationToken.None so the delegate always starts, letting its Finally
        ' blocks release the slot and dispose the source. WaitAsync lets the caller's await end at
        ' cancellation or timeout.
        Return Task.Run(
            Async Function() As Task(Of Object)
                Try
                    ' If waiting is cancelled, the inner Try is never entered, so no slot is
                    ' released that was not acquired.
                    Await querySlots.WaitAsync(executionToken).ConfigureAwait(False)
                    Try
                        executionToken.ThrowIfCancellationRequested()
                        beforeConnect()
                        Using connection = factory()
                            Return Await VdmMcpQueryExecutor.ExecuteAsync(connection,
                                    connectionId, sql, maxRows, timeoutSeconds,
                                    Approval, beforeConnect, executionToken,
                                    Inputs.Values, reportData,
                                    New VdmMcpDiagnosticStore(
                                        Session.DiagnosticDirectory)).ConfigureAwait(False)
                        End Using
                    Finally
                        querySlots.Release()
                    End Try
                Finally
                    executionCancellation.Dispose()
                End Try
            End Function, CancellationToken.None).WaitAsync(executionToken)
    End Function

    ''' <summary>
    ''' Builds a live schema snapshot. Tables are required, while Views and Columns are optional and
    ''' are reported as warnings when the provider rejects them. Gating comes only from Context;
    ''' this call neither authorizes execution nor takes a query slot.
    ''' </summary>
    Public Function RefreshSchemaAsync(connectionId As String, cancellationToken As CancellationToken) _
        As Task(Of VdmMcpConnectionSnapshot) Implements IVdmMcpApplicationTools.RefreshSchemaAsync
        Dim Session = Context(connectionId)
        Dim factory As Func(Of DbConnection) = Nothing
        If Not Session.ConnectionFactories.TryGetValue(connectionId, factory) Then _
            Throw New ModelContextProtocol.McpException("The approved profile has no independent connection factory.")
        Return Task.Run(Async Function() As Task(Of VdmMcpConnectionSnapshot)
                              cancellationToken.ThrowIfCancellationRequested()
                              Using connection = factory()
                                  Await connection.OpenAsync(cancellationToken).ConfigureAwait(False)
                                  cancellationToken.ThrowIfCancellationRequested()
                                  ' A failure reading Tables is not caught and fails the whole
                                  ' refresh.
                                  Dim Tables = connection.GetSchema("Tables")
                                  Dim Views As DataTable = Nothing
                                  Dim Columns As DataTable = Nothing
                                  Dim Warnings As New List(Of String)()
                                  ' NotSupportedException and ArgumentException are treated as
                                  ' "collection not provided by this provider" and recorded by
                                  ' name.
                                  Try
                                      Views = connection.GetSchema("Views")
                                  Catch exception As NotSupportedException
                                      Warnings.Add("views")
                                  Catch exception As ArgumentException
                                      Warnings.Add("views")
                                  End Try
                                  cancellationToken.ThrowIfCancellationRequested()
                                  Try
                                      Columns = connection.GetSchema("Columns")
                                  Catch exception As NotSupportedException
                                      Warnings.Add("columns")
                                  Catch exception As ArgumentException
                                      Warnings.Add("columns")
                                  End Try
                                  cancellationToken.ThrowIfCancellationRequested()
                                  Dim Snapshot = VdmMcpSchemaMapper.FromCachedMetadata(
                                      connectionId, Tables, Views, Columns)
                                  Snapshot.Source = "live_provider_schema"
                                  Snapshot.ProviderType = connection.GetType().FullName
                                  Snapshot.StateAtCapture = "open_for_schema_request"
                                  Snapshot.SchemaRefreshedAtUtc = Snapshot.CapturedAtUtc
                                  ' Example: a provider without a Views collection yields
                                  ' "Provider does not support: views"; with no failures the value
                                  ' is an empty string.
                                  Snapshot.MetadataWarnings =
                                      If(Warnings.Count = 0, "",
                                         "Provider does not support: " & String.Join(", ", Warnings))
                                  Return Snapshot
                              End Using
                          End Function, CancellationToken.None).WaitAsync(cancellationToken)
    End Function

    ''' <summary>
    ''' Parses the SQL into queries and registers a new unsaved draft without parameters; nothing is
    ''' executed.
    ''' </summary>
    Public Function OpenQueryViewAsync(connectionId As String, sql As String,
        cancellationToken As CancellationToken,
        Optional mqName As String = Nothing) As Task(Of Object) Implements IVdmMcpApplicationTools.OpenQueryViewAsync
        Dim Session = Context(connectionId)
        Return Task.Run(Function() As Object
                            cancellationToken.ThrowIfCancellationRequested()
                            Return CreateDraft(Session, connectionId,
                                               VdmMcpViewQuery.Parse(connectionId, sql, mqName),
                                               Nothing, Nothing)
                        End Function, cancellationToken)
    End Function

    ''' <summary>
    ''' Saves directly to the view store without creating a draft, after the same query and approval
    ''' checks a draft would get.
    ''' </summary>
    Public Function SaveQueryViewAsync(connectionId As String, sql As String, viewName As String,
        cancellationToken As CancellationToken,
        Optional mqName As String = Nothing) As Task(Of Object) Implements IVdmMcpApplicationTools.SaveQueryViewAsync
        Dim Session = Context(connectionId)
        Return Task.Run(Function() As Object
                            cancellationToken.ThrowIfCancellationRequested()
                            Dim Queries = VdmMcpViewQuery.Parse(connectionId, sql, mqName)
                            RequireQueries(connectionId, Queries)
                            Return VdmMcpQueryViewStore.Save(Session.ViewRoot, connectionId, sql,
                                viewName, Session.ApplicationVersion, cancellationToken, Queries, Nothing)
                        End Function, cancellationToken)
    End Function

    ''' <summary>
    ''' Opens a saved view. A query-only file becomes an ordinary editable draft; any other file is
    ''' kept whole as a native draft that query tools refuse to change.
    ''' </summary>
    Public Function OpenViewAsync(connectionId As String, viewName As String, cancellationToken As CancellationToken) _
        As Task(Of Object) Implements IVdmMcpApplicationTools.OpenViewAsync
        Dim Session = Context(connectionId)
        Return Task.Run(Function() As Object
                            cancellationToken.ThrowIfCancellationRequested()
                            Dim Native = VdmMcpNativeViewDocument.Read(
                                Session.ViewRoot, connectionId, viewName)
                            cancellationToken.ThrowIfCancellationRequested()
                            ' Every connection referenced by the file must be approved before the
                            ' view is returned.
                            For Each SourceConnectionId In Native.ConnectionIds
                                schemas.RequireApproval(SourceConnectionId)
                            Next
                            If Native.QueryOnly Then
                                Return CreateDraft(Session, connectionId,
                                                   Native.QueryDocument.Queries,
                                                   Native.SavedPath,
                                                   Native.QueryDocument.Parameters)
                            End If
                            Dim Draft As New QueryDraft() With {
                                .Id = Guid.NewGuid().ToString("N"),
                                .ConnectionId = connectionId,
                                .SavedPath = Native.SavedPath,
                                .NativeDocument = Native
                            }
                            ' Registration repeats CreateDraft's session and 100-draft checks,
                            ' because native drafts bypass CreateDraft.
                            SyncLock syncRoot
                                If configuration IsNot Session Then _
                                    Throw New ModelContextProtocol.McpException(
                                        "The MCP session changed; reopen the view.")
                                If drafts.Count >= 100 Then _
                                    Throw New ModelContextProtocol.McpException(
                                        "The MCP session already has 100 view drafts. Restart sharing to clear them.")
                                drafts.Add(Draft.Id, Draft)
                            End SyncLock
                            Return New With {
                                .view_id = Draft.Id,
                                .connection_id = connectionId,
                                .native_vview = True,
                                .saved_path = Native.SavedPath,
                                .visible_in_vdm_views_tree = True,
                                .source_revision = Native.Revision,
                                .sections = Native.Sections,
                                .query_tools_available = False,
                                .has_layouts = False,
                                .has_notes = False,
                                .note = "The complete native file is retained, including layouts, notes and unknown sections. Use show_view_in_vdm only for an explicit desktop request. save_view creates an unchanged complete copy. Query-only editing/execution tools reject this document to avoid losing saved sections."
                            }
                        End Function, cancellationToken)
    End Function

    ''' <summary>
    ''' Pushes a draft to the desktop. Native drafts are sent as the saved document; query drafts
    ''' are rendered to SQL with their parameter definitions.
    ''' </summary>
    Public Function ShowViewInVdmAsync(connectionId As String, viewId As String,
        cancellationToken As CancellationToken) As Task(Of Object) Implements IVdmMcpApplicationTools.ShowViewInVdmAsync
        Dim Session = Context(connectionId)
        Dim Draft = GetDraft(Session, connectionId, viewId, False)
        ' Fails after the draft check, so an invalid view id is reported before a missing bridge.
        If UserInterface Is Nothing Then _
            Throw New ModelContextProtocol.McpException(
                "No VDM desktop display bridge is attached. The MCP view remains available independently.")
        If Draft.NativeDocument IsNot Nothing Then
            ' Runs before the desktop push: it confirms that the draft still exists in this
            ' session and that the source file passes VerifySource.
            Dim beforePush As Action = Sub()
                                           GetDraft(Session, connectionId, viewId, False)
                                           Draft.NativeDocument.VerifySource()
                                       End Sub
            Return UserInterface.ShowSavedViewAsync(connectionId,
                                                    Draft.NativeDocument, beforePush,
                                                    cancellationToken)
        End If
        ' Undefined placeholders block display, even though such drafts can exist.
        RequireDefinedParameters(Draft.Queries, Draft.Parameters)
        Return UserInterface.ShowViewAsync(Draft.ConnectionId,
                                           VdmMcpViewQuery.Render(connectionId, Draft.Queries),
                                           Draft.SavedPath,
                                           cancellationToken, Draft.Parameters)
    End Function

    ''' <summary>
    ''' Appends one query and registers the result as a new draft; the old draft stays registered
    ''' and still counts toward the 100-draft limit.
    ''' </summary>
    Public Function AddQueryToViewAsync(connectionId As String, viewId As String, sql As String,
        queryConnectionId As String, mqName As String,
        cancellationToken As CancellationToken) As Task(Of Object) Implements IVdmMcpApplicationTools.AddQueryToViewAsync
        Dim Session = Context(connectionId)
        Return Task.Run(Function() As Object
                            cancellationToken.ThrowIfCancellationRequested()
                            Dim Draft = GetDraft(Session, connectionId, viewId)
                            ' When queryConnectionId is Nothing, the added query targets the
                            ' view's own connection.
                            Dim Additional = VdmMcpViewQuery.Parse(If(queryConnectionId, connectionId), sql, mqName)
                            If Additional.Count <> 1 Then _
                                Throw New ModelContextProtocol.McpException(
                                    "add_query_to_view accepts one query at a time.")
                            Return CreateDraft(Session, connectionId,
                                               Draft.Queries.Concat(Additional).ToList(),
                                               Nothing, Draft.Parameters)
                        End Function, cancellationToken)
    End Function

    ''' <summary>
    ''' Renames one query and registers the result as a new draft, leaving the original unchanged.
    ''' </summary>
    Public Function SetQueryNameAsync(connectionId As String, viewId As String, queryIndex As Integer,
        mqName As String, cancellationToken As CancellationToken) As Task(Of Object) Implements IVdmMcpApplicationTools.SetQueryNameAsync
        Dim Session = Context(connectionId)
        Return Task.Run(Function() As Object
                            cancellationToken.ThrowIfCancellationRequested()
                            Dim Draft = GetDraft(Session, connectionId, viewId)
                            If queryIndex < 1 OrElse queryIndex > Draft.Queries.Count Then _
                                Throw New ModelContextProtocol.McpException(
                                    "query_index must identify an existing query, starting at 1.")
                            ' Queries are copied so that setting MqName does not change query
                            ' objects still shared with the old draft.
                            Dim Queries = Draft.Queries.Select(Function(query) New VdmMcpViewQuery() With {
                                .ConnectionId = query.ConnectionId,
                                .Sql = query.Sql,
                                .MqName = query.MqName
                            }).ToList()
                            Queries(queryIndex - 1).MqName = mqName
                            Return CreateDraft(Session, connectionId, Queries, Nothing, Draft.Parameters)
                        End Function, cancellationToken)
    End Function

    ''' <summary>
    ''' Replaces the draft's parameter definitions and optionally the SQL of one query, then
    ''' registers the result as a new draft.
    ''' </summary>
    Public Function SetViewParametersAsync(connectionId As String, viewId As String,
        parameters As List(Of VdmMcpViewParameter), sql As String, queryIndex As Integer,
        cancellationToken As CancellationToken) As Task(Of Object) Implements IVdmMcpApplicationTools.SetViewParametersAsync
        Dim Session = Context(connectionId)
        Return Task.Run(Function() As Object
            cancellationToken.ThrowIfCancellationRequested()
            Dim Draft = GetDraft(Session, connectionId, viewId)
            Dim ValidatedParameters = VdmMcpParameterService.ValidateDefinitions(
                parameters)
            ' queryIndex is validated even when sql is Nothing, so an invalid index fails a
            ' parameter-only update too.
            If queryIndex < 1 OrElse queryIndex > Draft.Queries.Count Then _
                Throw New ModelContextProtocol.McpException(
                    "query_index must identify an existing query, starting at 1.")
            ' ToList copies only the list; the edited slot receives a new query object, so the old
            ' draft's query stays unchanged.
            Dim Queries = Draft.Queries.ToList()
            If sql IsNot Nothing Then
                VdmMcpQueryViewStore.ValidateSql(sql)
                Dim Current = Queries(queryIndex - 1)
                Queries(queryIndex - 1) = New VdmMcpViewQuery() With {
                    .ConnectionId = Current.ConnectionId,
                    .MqName = Current.MqName,
                    .Sql = sql
                }
            End If
            RequireDefinedParameters(Queries, ValidatedParameters)
            Return CreateDraft(Session, connectionId, Queries, Nothing, ValidatedParameters)
        End Function, cancellationToken)
    End Function

    ''' <summary>
    ''' Every placeholder referenced by any query must match a definition, ignoring case. Example: a
    ''' query referencing Start with a definition named start passes; with no definitions it throws.
    ''' </summary>
    Private Shared Sub RequireDefinedParameters(queries As List(Of VdmMcpViewQuery),
                                                parameters As List(Of VdmMcpViewParameter))
        Dim Defined As New HashSet(Of String)(
            parameters.Select(Function(item) item.Name), StringComparer.OrdinalIgnoreCase)
        If queries.Any(Function(query)
                           Return VdmMcpParameterService.References(query.Sql).
                                Any(Function(name) Not Defined.Contains(name))
                       End Function) Then _
            Throw New ModelContextProtocol.McpException(
                "The view contains undefined ?Name? placeholders. Supply every parameter definition before saving or displaying it.")
    End Sub

    ''' <summary>
    ''' Native drafts are written as an unchanged copy of the original file; query drafts must have
    ''' all placeholders defined and are saved from their queries and parameters.
    ''' </summary>
    Public Function SaveViewAsync(connectionId As String, viewId As String, viewName As String,
                                  cancellationToken As CancellationToken) As Task(Of Object) Implements IVdmMcpApplicationTools.SaveViewAsync
        Dim Session = Context(connectionId)
        Return Task.Run(Function() As Object
                            cancellationToken.ThrowIfCancellationRequested()
                            Dim Draft = GetDraft(Session, connectionId, viewId, False)
                            If Draft.NativeDocument IsNot Nothing Then
                                Return Draft.NativeDocument.SaveCopy(
                                    Session.ViewRoot, connectionId, viewName,
                                    cancellationToken)
                            End If
                            RequireDefinedParameters(Draft.Queries, Draft.Parameters)
                            ' Passing Nothing for the raw SQL makes the store save from
                            ' Draft.Queries.
                            Return VdmMcpQueryViewStore.Save(Session.ViewRoot,
                                                             connectionId, Nothing, viewName,
                                                             Session.ApplicationVersion,
                                                             cancellationToken, Draft.Queries,
                                                             Draft.Parameters)
                        End Function, cancellationToken)
    End Function

    ''' <summary>
    ''' The single lookup point for drafts. It fails with one message when the session was replaced,
    ''' the id is Nothing or unknown, or the draft belongs to another connection. It also re-checks
    ''' the approval of every connection the draft uses before returning it.
    ''' </summary>
    Private Function GetDraft(session As VdmMcpRuntimeConfiguration, connectionId As String,
                              viewId As String, Optional requireQueryTools As Boolean = True) As QueryDraft
        SyncLock syncRoot
            Dim Found As QueryDraft = Nothing
            If configuration IsNot session OrElse viewId Is Nothing OrElse
               Not drafts.TryGetValue(viewId, Found) OrElse
               Not String.Equals(Found.ConnectionId, connectionId, StringComparison.OrdinalIgnoreCase) Then _
                Throw New ModelContextProtocol.McpException(
                    "View draft is unavailable in this MCP session. Use open_view or open_query_view first.")
            ' Native drafts have no Queries list, so their source connections come from the native
            ' document instead.
            If Found.NativeDocument IsNot Nothing Then
                For Each SourceConnectionId In Found.NativeDocument.ConnectionIds
                    schemas.RequireApproval(SourceConnectionId)
                Next
                If requireQueryTools Then _
                    Throw New ModelContextProtocol.McpException(
                        "This draft contains a complete native view. Query-only tools cannot edit or execute it without losing saved sections. Use show_view_in_vdm to open it, or create a separate query draft explicitly.")
            Else
                ' Query drafts are re-validated on each lookup, so revoking approval of any
                ' connection in the view blocks later use.
                RequireQueries(connectionId, Found.Queries)
            End If
            Return Found
        End SyncLock
    End Function

    ''' <summary>
    ''' Render is called only for the checks it performs, and its output is discarded. After that,
    ''' the view's connection and each query's connection must be approved.
    ''' </summary>
    Private Sub RequireQueries(connectionId As String, queries As List(Of VdmMcpViewQuery))
        VdmMcpViewQuery.Render(connectionId, queries)
        schemas.RequireApproval(connectionId)
        For Each query In queries
            schemas.RequireApproval(query.ConnectionId)
        Next
    End Sub

    ''' <summary>
    ''' Validates and canonicalizes the parameters, renders the SQL, and registers a new draft under
    ''' a fresh id. It returns a description with undefined placeholders and still-required inputs,
    ''' and never executes anything.
    ''' </summary>
    Private Function CreateDraft(session As VdmMcpRuntimeConfiguration, connectionId As String,
                                 queries As List(Of VdmMcpViewQuery), savedPath As String,
                                 Optional parameters As List(Of VdmMcpViewParameter) = Nothing) As Object
        Dim ValidatedParameters = VdmMcpParameterService.ValidateDefinitions(parameters)
        queries = VdmMcpParameterService.Canonicalize(queries, ValidatedParameters)
        Dim Query = VdmMcpViewQuery.Render(connectionId, queries)
        ' Collected from the canonicalized queries, once per name, ignoring case.
        Dim ReferencedParameters = queries.SelectMany(
            Function(view_query) VdmMcpParameterService.References(view_query.Sql)).
            Distinct(StringComparer.OrdinalIgnoreCase).ToArray()
        Dim DefinedParameters As New HashSet(Of String)(
            ValidatedParameters.Select(Function(parameter) parameter.Name),
            StringComparer.OrdinalIgnoreCase)
        Dim Draft As New QueryDraft() With {
            .Id = Guid.NewGuid().ToString("N"),
            .ConnectionId = connectionId,
            .Queries = queries,
            .SavedPath = savedPath,
            .Parameters = ValidatedParameters
        }
        ' Approval and session are checked again under the lock at the moment of registration,
        ' because they may have changed while the draft was being prepared.
        SyncLock syncRoot
            RequireQueries(connectionId, queries)
            If configuration IsNot session Then _
                Throw New ModelContextProtocol.McpException(
                    "The MCP session changed; reopen the view in the current session.")
            ' The limit counts every draft ever registered in this session, including superseded
            ' ones; only Configure or ClearSession empties the dictionary.
            If drafts.Count >= 100 Then _
                Throw New ModelContextProtocol.McpException(
                    "The MCP session already has 100 view drafts. Restart sharing to clear them.")
            drafts.Add(Draft.Id, Draft)
        End SyncLock
        Return New With {
            .view_id = Draft.Id,
            .connection_id = connectionId,
            .rendered_sql = Query,
            .queries = queries,
            .query_count = queries.Count,
            .multi_query = queries.Count > 1,
            .parameters = ValidatedParameters,
            .undefined_parameters = ReferencedParameters.Where(
                Function(name) Not DefinedParameters.Contains(name)).ToArray(),
            .required_inputs = ValidatedParameters.Where(
                Function(item) item.Required AndAlso item.DefaultValue Is Nothing AndAlso
                               ReferencedParameters.Contains(item.Name, StringComparer.OrdinalIgnoreCase)).
                Select(Function(item) item.Name).ToArray(),
            .visible_in_vdm_views_tree = savedPath IsNot Nothing,
            .saved_path = savedPath,
            .execute_immediately = False,
            .sql_executed = False
        }
    End Function


    ''' <summary>
    ''' Either NativeDocument is set and Queries and Parameters stay Nothing (a complete native view
    ''' from OpenViewAsync), or Queries and Parameters hold a query-only draft and NativeDocument is
    ''' Nothing.
    ''' </summary>
    Private NotInheritable Class QueryDraft
        Friend Property Id As String
        Friend Property ConnectionId As String
        Friend Property Queries As List(Of VdmMcpViewQuery)
        ''' <summary>
        ''' Nothing for drafts that were never saved, or that were derived from an edit; it also
        ''' sets visible_in_vdm_views_tree in CreateDraft's response.
        ''' </summary>
        Friend Property SavedPath As String
        Friend Property Parameters As List(Of VdmMcpViewParameter)
        Friend Property NativeDocument As VdmMcpNativeViewDocument
    End Class


End Class
