' Routes MCP tool calls to the services of one application session and keeps each call tied to the
' configuration it started under. Configure checks the access levels, then, under syncRoot, builds
' a fresh configuration object and rebuilds the services around it. ClearSession tears the session
' down. Each entry point captures the current configuration (and often a service) under the lock,
' then runs the work on the thread pool. The work receives callbacks that call RequireSession with
' the captured object, and later steps compare the live configuration to it by reference. Schema
' discovery is a two-step protocol: a test records a hashed entry, and save must quote that
' entry's id.
Option Compare Text

Imports System.Collections.Concurrent
Imports System.Data.Common
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports ModelContextProtocol

Partial Friend NotInheritable Class VdmMcpApplicationService
    Implements IVdmMcpApplicationTools, IVdmMcpEmailProfileTools,
        IVdmMcpSavedCalendarTools, IVdmMcpArtifactHistoryTools, IVdmMcpQueryFeedbackTools, IVdmMcpQuaneVoTools

    ''' <summary>
    ''' A recorded discovery test can be saved only within 60 minutes of its CreatedUtc;
    ''' PruneDiscoveryTests drops entries older than that.
    ''' </summary>
    Private Const DiscoveryTestLifetimeMinutes As Integer = 60
    ''' <summary>
    ''' Keyed by 32-character hex GUIDs in "N" format, compared ordinally. A concurrent dictionary
    ''' is used because tests complete on pool threads while save reads entries on the calling
    ''' thread. Each successful test first removes earlier entries for the same connection.
    ''' </summary>
    Private ReadOnly discoveryTests As New ConcurrentDictionary(Of String, DiscoveryTest)(StringComparer.Ordinal)

    ''' <summary>
    ''' Dispatches "settings", "test" and "save". Option Compare Text makes the operation
    ''' comparisons and the Select Case ignore case, so "SAVE" behaves like "save". Context runs the
    ''' approval check for the connection and returns the configuration that every later step is
    ''' checked against.
    ''' </summary>
    Public Function SchemaDiscoveryAsync(
        operation As String,
        connectionId As String,
        schemaSql As String,
        joinSql As String,
        expectedRevision As String,
        testId As String,
        cancellationToken As Threading.CancellationToken) As Task(Of Object) _
        Implements IVdmMcpApplicationTools.SchemaDiscoveryAsync
        Dim captured = Context(connectionId)
        Dim captureKnowledge As VdmMcpKnowledgeService
        ' Context released the lock before returning, so Configure may already have replaced the
        ' configuration. This identity check ensures the knowledge service captured here belongs
        ' to the same configuration.
        SyncLock syncRoot
            If configuration IsNot captured Then _
                Throw New McpException("MCP sharing changed before schema discovery.")
            captureKnowledge = knowledge
        End SyncLock
        If captureKnowledge Is Nothing Then _
            Throw New McpException("The MCP application session is not configured.")
        ' Only save can proceed without a connection factory, because it runs no SQL. Any other
        ' operation string, unknown ones included, fails here first when the connection has no
        ' factory, before it reaches Case Else.
        Dim factory As Func(Of DbConnection) = Nothing
        If operation <> "save" AndAlso
            Not captured.ConnectionFactories.TryGetValue(connectionId, factory) Then _
            Throw New McpException("The approved profile has no independent connection factory.")
        Select Case operation
            Case "settings"
                ' Reads the discovery settings from the knowledge service captured above, off the
                ' calling thread.
                Return Task.Run(Of Object)(Function() captureKnowledge.GetDiscoverySettings(connectionId), cancellationToken)
            Case "test"
                If String.IsNullOrWhiteSpace(schemaSql) Then _
                    Throw New McpException("Supply schema_sql: one catalog SELECT that returns the schema column contract.")
                CheckDiscoveryLength(schemaSql, joinSql)
                ' Authorization happens on the calling thread, before any work is queued. Its
                ' return value goes to TestDiscoveryQueryAsync as the expected generation.
                Dim expectedGeneration = schemas.AuthorizeExecution(connectionId)
                ' Handed to the test so that it can call RequireSession with the configuration
                ' captured at the start.
                Dim resetGeneration = Sub() RequireSession(captured)
                Return Task.Run(Of Object)(Async Function() As Task(Of Object)
                                               Dim result = Await captureKnowledge.TestDiscoveryQueryAsync(
                                                   connectionId, schemaSql, joinSql, factory, expectedGeneration,
                                                   expectedRevision, resetGeneration, cancellationToken).ConfigureAwait(False)
                                               ' DiscoverySqlHash trims both parts itself, so this
                                               ' value equals the SqlHash stored below for the same
                                               ' inputs. A null join_sql hashes the same as an
                                               ' empty one.
                                               Dim schemaHash = DiscoverySqlHash(schemaSql.Trim(), If(joinSql, "").Trim())
                                               Dim generatedAt = DateTime.UtcNow
                                               ' ToArray takes a snapshot before removal.
                                               ' Afterwards only the newest test id is valid for
                                               ' this connection, and connection ids match ignoring
                                               ' case, like the configuration's dictionaries.
                                               For Each discoveryPair In discoveryTests.Where(Function(pair) pair.Value.ConnectionId.Equals(connectionId, StringComparison.OrdinalIgnoreCase)).ToArray()
                                                   discoveryTests.TryRemove(discoveryPair.Key, Nothing)
                                               Next
                                               Dim discoveryId = Guid.NewGuid().ToString("N")
                                               ' Stores the captured configuration object itself.
                                               ' Save rejects the entry once Configure or
                                               ' ClearSession has replaced that object.
                                               discoveryTests.TryAdd(discoveryId, New DiscoveryTest With {
                                                   .ConnectionId = connectionId,
                                                   .Configuration = captured,
                                                   .SchemaHash = schemaHash,
                                                   .SqlHash = DiscoverySqlHash(schemaSql, joinSql),
                                                   .CreatedUtc = generatedAt,
                                                   .FailingSavedSchemaHash = result.SavedFailingSchemaHash
                                               })
                                               ' The failing hash stays in the stored entry for a
                                               ' later save, but is removed from the nested result
                                               ' and reported as two top-level fields. For example,
                                               ' a non-empty hash yields
                                               ' saved_discovery_fails_on_this_database = True;
                                               ' Nothing yields False.
                                               Dim savedFailingSchemaHash = result.SavedFailingSchemaHash
                                               result.SavedFailingSchemaHash = Nothing
                                               ' Pruning runs only here, after a test is added, so
                                               ' expired entries stay until the next test. Save
                                               ' checks the age on its own.
                                               PruneDiscoveryTests()
                                               ' An anonymous object with snake_case members,
                                               ' returned as the tool's response.
                                               Return New With {.test_id = discoveryId,
                                                                .database_name = result.DatabaseName,
                                                                .schema_hash = schemaHash,
                                                                .generated_at_utc = generatedAt,
                                                                .result = result,
                                                                .saved_discovery_fails_on_this_database =
                                                                    Not String.IsNullOrEmpty(savedFailingSchemaHash),
                                                                .saved_failing_schema_hash = savedFailingSchemaHash}
                                           End Function, cancellationToken)
            Case "save"
                ' Saving or clearing discovery SQL needs Manage knowledge access; settings and
                ' test do not check it.
                If captured.KnowledgeAccess <> VdmMcpKnowledgeAccess.Manage Then _
                    Throw New McpException("Knowledge Manage access is required to save discovery SQL. Only the VDM user can change this grant.")
                ' Both queries blank means clearing. No test is then required, test stays Nothing
                ' and no failing hash is passed on.
                Dim clearing = String.IsNullOrWhiteSpace(schemaSql) AndAlso String.IsNullOrWhiteSpace(joinSql)
                Dim test As DiscoveryTest = Nothing
                If Not clearing Then
                    If String.IsNullOrWhiteSpace(schemaSql) Then _
                        Throw New McpException("Supply schema_sql with the tested query. Leaving both queries empty only removes a legacy MCP-only override.")
                    CheckDiscoveryLength(schemaSql, joinSql)
                    ' The save is accepted only if every condition holds: a test_id is given, the
                    ' entry still exists, its connection matches ignoring case, it was made under
                    ' this same configuration object, the submitted SQL hashes to the tested value
                    ' after trimming, and it is at most 60 minutes old. For example, a test made
                    ' at 10:00 and saved at 11:01 is 61 minutes old and is rejected. The entry is
                    ' not removed on save, so the same id stays usable until it expires or a newer
                    ' test replaces it.
                    If String.IsNullOrWhiteSpace(testId) OrElse
                        Not discoveryTests.TryGetValue(testId, test) OrElse
                        Not String.Equals(test.ConnectionId, connectionId, StringComparison.OrdinalIgnoreCase) OrElse
                        test.Configuration IsNot captured OrElse
                        test.SqlHash <> DiscoverySqlHash(schemaSql, joinSql) OrElse
                        DateTime.UtcNow - test.CreatedUtc > TimeSpan.FromMinutes(DiscoveryTestLifetimeMinutes) Then _
                        Throw New McpException(
                            "Supply the test_id from a successful test_schema_discovery_query for this connection " &
                            "with exactly the same schema_sql and join_sql. Nothing was saved.")
                End If
                Dim resetSave = Sub()
                                    RequireSession(captured)
                                End Sub
                ' Passes on the failing schema hash found when the test ran, not one recomputed
                ' now.
                Dim savedFailingSchemaHash = If(test IsNot Nothing, test.FailingSavedSchemaHash, Nothing)
                Return Task.Run(Of Object)(Function() _
                    captureKnowledge.SaveDiscoveryOverride(
                        connectionId, schemaSql, joinSql, expectedRevision, savedFailingSchemaHash, resetSave, cancellationToken),
                    cancellationToken)
            Case Else
                Throw New McpException("Unsupported schema discovery operation.")
        End Select
    End Function

    ''' <summary>
    ''' Each query may be up to 60000 characters, and Nothing counts as length 0. For example, a
    ''' 60001-character join_sql fails even when schema_sql is empty.
    ''' </summary>
    Private Shared Sub CheckDiscoveryLength(schemaSql As String, joinSql As String)
        If (If(schemaSql, "").Length > 60000) OrElse (If(joinSql, "").Length > 60000) Then _
            Throw New McpException("Discovery queries are limited to " & 60000 & " characters each.")
    End Sub

    ''' <summary>
    ''' Both parts are trimmed and joined with LF, NUL, LF before UTF-8 encoding, so text cannot
    ''' shift between the two queries unnoticed. ("SELECT a", "") hashes "SELECT a" + LF NUL LF,
    ''' while ("", "SELECT a") hashes LF NUL LF + "SELECT a". Net48.HashData and ToHexString turn
    ''' these bytes into the text used for SchemaHash and SqlHash.
    ''' </summary>
    Private Shared Function DiscoverySqlHash(schemaSql As String, joinSql As String) As String
        Return Net48.ToHexString(Net48.HashData(Encoding.UTF8.GetBytes(
            (If(schemaSql, "").Trim() & ControlChars.Lf & ControlChars.NullChar &
             ControlChars.Lf & If(joinSql, "").Trim()))))
    End Function

    ''' <summary>
    ''' Removing entries while enumerating a ConcurrentDictionary is allowed. The enumeration may or
    ''' may not see entries added by other threads at the same time.
    ''' </summary>
    Private Sub PruneDiscoveryTests()
        Dim cutoff = DateTime.UtcNow - TimeSpan.FromMinutes(DiscoveryTestLifetimeMinutes)
        For Each pair In discoveryTests
            If pair.Value.CreatedUtc < cutoff Then discoveryTests.TryRemove(pair.Key, Nothing)
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing for null, empty or whitespace-only text; any other value comes back
    ''' unchanged, untrimmed.
    ''' </summary>
    Private Shared Function NullIfBlank(value As String) As String
        Return If(String.IsNullOrWhiteSpace(value), Nothing, value)
    End Function

    ''' <summary>
    ''' GetHelpAccess and the master-job ReadRun/ReadOutput delegates read this when they run, not
    ''' when Configure runs, so a value set after Configure still takes effect.
    ''' </summary>
    Friend Property UserInterface As IVdmMcpUserInterface

    ''' <summary>
    ''' Supplied once at construction. Configure and ClearSession keep it, and the approval
    ''' callbacks given to the services all go through it.
    ''' </summary>
    Private ReadOnly schemas As VdmMcpSchemaService

    Friend Sub New(schemaService As VdmMcpSchemaService)
        schemas = schemaService
    End Sub

    ''' <summary>
    ''' Guards configuration, the service references and drafts. Entry points read them under this
    ''' lock and then work on the captured copies outside it.
    ''' </summary>
    Private ReadOnly syncRoot As New Object
    Private configuration As VdmMcpRuntimeConfiguration
    Private ReadOnly drafts As New Dictionary(Of String, QueryDraft)(StringComparer.Ordinal)
    ''' <summary>
    ''' A semaphore with two slots, so at most two callers can hold it at the same time.
    ''' </summary>
    Private ReadOnly querySlots As New Threading.SemaphoreSlim(2, 2)
    Private ReadOnly activeSchemaRefreshes As New ConcurrentDictionary(Of String, Byte)(StringComparer.OrdinalIgnoreCase)
    Private reports As VdmMcpFinishedReportService
    Private reportInspections As VdmMcpSavedReportService
    Private dashboards As VdmMcpVisualizeService
    Private scheduler As VdmMcpSchedulerService
    Private emailProfiles As VdmMcpEmailProfileService
    Private masterJobs As VdmMcpMasterJobService
    Private logs As VdmMcpLogService
    Private calendar As VdmMcpCalendarService
    Private savedCalendar As VdmMcpSavedCalendarService
    Private knowledge As VdmMcpKnowledgeService
    ''' <summary>
    ''' Configure, InvalidateQueryFeedback and ClearSession replace this with a new instance rather
    ''' than clearing it.
    ''' </summary>
    Private queryFeedback As New VdmMcpQueryFeedback

    ''' <summary>
    ''' The access levels are range-checked before the lock is taken, so an out-of-range value (such
    ''' as an integer cast to the enum) leaves the current session untouched. The new configuration
    ''' is a copy: its dictionaries are rebuilt with case-insensitive comparers, so connection-id
    ''' lookups ignore case whatever comparer the caller used, and source keys that differ only by
    ''' case make the copy constructor throw. Because the object is new, identity checks against
    ''' previously captured configurations fail from then on.
    ''' </summary>
    Friend Sub Configure(value As VdmMcpRuntimeConfiguration)
        If value.ParameterLibraryAccess < VdmMcpLibraryAccess.Off OrElse
            value.ParameterLibraryAccess > VdmMcpLibraryAccess.Manage Then _
            Throw New ArgumentException("Invalid parameter library access level.")
        If value.SchedulerAccess < VdmMcpSchedulerAccess.Off OrElse
            value.SchedulerAccess > VdmMcpSchedulerAccess.Manage Then _
            Throw New ArgumentException("Invalid scheduler access level.")
        If value.CalendarAccess < VdmMcpCalendarAccess.Off OrElse
            value.CalendarAccess > VdmMcpCalendarAccess.Manage Then _
            Throw New ArgumentException("Invalid calendar access level.")
        If value.KnowledgeAccess < VdmMcpKnowledgeAccess.Off OrElse
            value.KnowledgeAccess > VdmMcpKnowledgeAccess.Manage Then _
            Throw New ArgumentException("Invalid knowledge access level.")
        SyncLock syncRoot
            reports?.Clear()
            reports = New VdmMcpFinishedReportService
            reportInspections?.Clear()
            reportInspections = New VdmMcpSavedReportService
            dashboards?.Clear()
            dashboards = New VdmMcpVisualizeService
            configuration = New VdmMcpRuntimeConfiguration With {
                .ViewRoot = value.ViewRoot,
                .ApplicationVersion = value.ApplicationVersion,
                .KnowledgeAccess = value.KnowledgeAccess,
                .KnowledgeRoot = value.KnowledgeRoot,
                .KnowledgeEmbeddingCalls = value.KnowledgeEmbeddingCalls,
                .KnowledgeEmbeddingApiKey = value.KnowledgeEmbeddingApiKey,
                .KnowledgeEmbeddingModel = value.KnowledgeEmbeddingModel,
                .KnowledgeRankingFlags = value.KnowledgeRankingFlags,
                .KnowledgeSnapshots = New Dictionary(Of String, VdmMcpKnowledgeSnapshot) _
                    (value.KnowledgeSnapshots, StringComparer.OrdinalIgnoreCase),
                .ParameterLibraryRoot = value.ParameterLibraryRoot,
                .ParameterLibraryAccess = value.ParameterLibraryAccess,
                .SchedulerAccess = value.SchedulerAccess,
                .SchedulerJobRoot = value.SchedulerJobRoot,
                .SchedulerViewRoot = value.SchedulerViewRoot,
                .EmailProfileRoot = value.EmailProfileRoot,
                .EmailProfilesRefreshedUtc = value.EmailProfilesRefreshedUtc,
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
                        .MetadataAvailable = profile.MetadataAvailable}).ToList,
                .ConnectionFactories = New Dictionary(Of String, Func(Of DbConnection)) _
                    (value.ConnectionFactories, StringComparer.OrdinalIgnoreCase),
                .MdsSqlProfile = value.MdsSqlProfile,
                .MdsSqlFactory = value.MdsSqlFactory,
                .QuaneVoProfiles = New Dictionary(Of String, VdmMcpQuaneVoClient) _
                    (value.QuaneVoProfiles, StringComparer.OrdinalIgnoreCase)}
            scheduler?.Clear()
            ' The email-profile and scheduler callbacks are bound to this configuration instance,
            ' so profile changes made through them update the same object the services were built
            ' with.
            Dim activeConfiguration = configuration
            emailProfiles?.Clear()
            emailProfiles = New VdmMcpEmailProfileService(
                activeConfiguration,
                AddressOf activeConfiguration.ApplySchedulerEmailProfiles,
                AddressOf activeConfiguration.ApplyEmailProfilesAfterMutation)
            ' Built before the calendar, saved-calendar and master-job services, which all receive
            ' this same scheduler instance.
            scheduler = New VdmMcpSchedulerService(configuration,
                Sub(profile) schemas.RequireApproval(profile),
                AddressOf activeConfiguration.ApplySubscriptionEmailProfileChange)
            calendar?.Clear()
            calendar = New VdmMcpCalendarService(configuration, scheduler)
            savedCalendar?.Clear()
            savedCalendar = New VdmMcpSavedCalendarService(configuration, scheduler, AddressOf activeConfiguration.ApplyEmailProfileMutation)
            masterJobs?.Clear()
            ' Master jobs inspect calendars through the scheduler and run plans through
            ' ExecutePrepared, with Nothing as its third argument.
            masterJobs = New VdmMcpMasterJobService(
                configuration, AddressOf scheduler.InspectForCalendarAsync,
                Function(plan, verify, token) Me.ExecutePrepared(plan, verify, Nothing, token))
            ' When the user interface cannot report job runs, a status object saying the
            ' observation is unavailable is returned instead of an error. ReadOutput below throws
            ' in the same situation.
            masterJobs.ReadRun = Function(id, offset, limit, token)
                                     Dim source As IVdmMcpJobRunResults = TryCast(UserInterface, IVdmMcpJobRunResults)
                                     If source Is Nothing Then _
                                         Return Task.FromResult(Of Object)(New With {.status = "observation_unavailable", .execution_completion_verified = False})
                                     Return source.GetJobRunAsync(id, offset, limit, token)
                                 End Function
            masterJobs.ReadOutput = Function(id, outputId, offset, maximum, token)
                                        Dim source As IVdmMcpJobRunResults = TryCast(UserInterface, IVdmMcpJobRunResults)
                                        If source Is Nothing Then _
                                            Throw New McpException("The native output observer is unavailable.")
                                        Return source.ReadJobOutputAsync(id, outputId, offset, maximum, token)
                                    End Function
            ' Authorizes each result profile in turn; the first one that throws stops the loop.
            masterJobs.VerifyResultProfiles = Sub(profiles)
                                                  For Each profile In profiles
                                                      schemas.AuthorizeExecution(profile)
                                                  Next
                                              End Sub
            logs?.Clear()
            logs = New VdmMcpLogService(configuration, Sub(profile) schemas.RequireApproval(profile))
            knowledge = New VdmMcpKnowledgeService(configuration)
            queryFeedback = New VdmMcpQueryFeedback
            ' Drafts made under the previous configuration are discarded.
            drafts.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns a default object when no session is configured. Access levels are reported as
    ''' lower-case enum names, so Manage becomes "manage".
    ''' </summary>
    Public Function GetHelpAccess() As VdmMcpHelpAccess Implements IVdmMcpApplicationTools.GetHelpAccess
        SyncLock syncRoot
            If configuration Is Nothing Then Return New VdmMcpHelpAccess
            Return New VdmMcpHelpAccess With {
                .ApplicationConfigured = True,
                .DesktopBridgeConfigured = UserInterface IsNot Nothing,
                .ParameterLibrary = configuration.ParameterLibraryAccess.ToString.ToLowerInvariant,
                .Scheduler = configuration.SchedulerAccess.ToString.ToLowerInvariant,
                .Calendar = configuration.CalendarAccess.ToString.ToLowerInvariant,
                .Knowledge = configuration.KnowledgeAccess.ToString.ToLowerInvariant,
                .KnowledgeEmbeddingCalls = configuration.KnowledgeEmbeddingCalls}
        End SyncLock
    End Function

    Public Sub InvalidateQueryFeedback() Implements IVdmMcpQueryFeedbackTools.InvalidateQueryFeedback
        SyncLock syncRoot : queryFeedback = New VdmMcpQueryFeedback : End SyncLock
    End Sub

    ''' <summary>
    ''' With configuration set to Nothing, Context and LibraryContext throw until Configure runs
    ''' again, and every pending discovery test is dropped. The email-profile, saved-calendar and
    ''' knowledge references become Nothing, so their tools report that they are not configured; the
    ''' other services are cleared but kept.
    ''' </summary>
    Public Sub ClearSession() Implements IVdmMcpApplicationTools.ClearSession
        SyncLock syncRoot
            reportInspections?.Clear()
            configuration = Nothing
            drafts.Clear()
            reports?.Clear()
            dashboards?.Clear()
            scheduler?.Clear()
            emailProfiles?.Clear()
            emailProfiles = Nothing
            masterJobs?.Clear()
            logs?.Clear()
            calendar?.Clear()
            savedCalendar?.Clear()
            savedCalendar = Nothing
            knowledge = Nothing
            discoveryTests.Clear()
            queryFeedback = New VdmMcpQueryFeedback
        End SyncLock
    End Sub

    ''' <summary>
    ''' Reads the configuration and the email-profile service under one lock, so they come from the
    ''' same Configure. No connection approval is checked here.
    ''' </summary>
    Public Function EmailProfileAsync(
        operation As String,
        request As VdmMcpEmailProfileRequest,
        cancellationToken As Threading.CancellationToken) As Task(Of Object) _
        Implements IVdmMcpEmailProfileTools.EmailProfileAsync
        Dim captured As VdmMcpRuntimeConfiguration
        Dim profileSession As VdmMcpEmailProfileService
        SyncLock syncRoot
            captured = configuration
            profileSession = emailProfiles
        End SyncLock
        If captured Is Nothing OrElse profileSession Is Nothing Then _
            Throw New McpException("The MCP email-profile session is not configured.")
        Dim resetSchemas = Sub() RequireSession(captured)
        Return Task.Run(Of Object)(Function() profileSession.Run(operation, request, resetSchemas, cancellationToken), cancellationToken)
    End Function

    ''' <summary>
    ''' The async delegate is unwrapped by Task.Run, so the caller gets the tool's own Task(Of
    ''' Object) result.
    ''' </summary>
    Public Function SavedCalendarAsync(
        operation As String,
        request As VdmMcpSavedCalendarRequest,
        token As Threading.CancellationToken) As Task(Of Object) _
        Implements IVdmMcpSavedCalendarTools.SavedCalendarAsync
        Dim captured As VdmMcpRuntimeConfiguration
        Dim tool As VdmMcpSavedCalendarService
        SyncLock syncRoot
            captured = configuration
            tool = savedCalendar
        End SyncLock
        If captured Is Nothing OrElse tool Is Nothing Then _
            Throw New McpException("Saved-calendar tools are not configured in this MCP session.")
        Dim resetSchemas = Sub() RequireSession(captured)
        Return Task.Run(Function() tool.RunAsync(operation, request, resetSchemas, token),
                        token)
    End Function

    ''' <summary>
    ''' Builds a new history helper on each call, bound to the given configuration and to approval
    ''' and session callbacks for it.
    ''' </summary>
    Private Function History(captured As VdmMcpRuntimeConfiguration) As VdmMcpArtifactHistory
        Return New VdmMcpArtifactHistory(captured,
            Sub(profile) schemas.RequireApproval(profile),
            Sub() RequireSession(captured))
    End Function

    Public Function ArtifactHistoryAsync(
        operation As String,
        request As VdmMcpArtifactRequest,
        token As Threading.CancellationToken) As Task(Of Object) _
        Implements IVdmMcpArtifactHistoryTools.ArtifactHistoryAsync
        ' Approves request.ConnectionId and captures the configuration on the calling thread,
        ' before the work is queued.
        Dim captured = Context(request.ConnectionId)
        Return Task.Run(Function() History(captured).Run(operation, request, token),
                        token)
    End Function

    ''' <summary>
    ''' Runs the approval check before taking syncRoot, then returns the current configuration
    ''' object. Callers compare by reference against this object to detect a later Configure or
    ''' ClearSession.
    ''' </summary>
    Private Function Context(connectionId As String) As VdmMcpRuntimeConfiguration
        schemas.RequireApproval(connectionId)
        SyncLock syncRoot
            If configuration Is Nothing Then _
                Throw New McpException("The MCP application session is not configured.")
            Return configuration
        End SyncLock
    End Function

    ''' <summary>
    ''' Configure keeps levels no higher than Manage, so with manage True any level other than
    ''' Manage fails. With manage False, any level below Browse fails.
    ''' </summary>
    Private Function LibraryContext(manage As Boolean) As VdmMcpRuntimeConfiguration
        SyncLock syncRoot
            If configuration Is Nothing Then _
                Throw New McpException("The MCP application session is not configured.")
            If configuration.ParameterLibraryAccess < (If(manage, VdmMcpLibraryAccess.Manage, VdmMcpLibraryAccess.Browse)) Then _
                Throw New McpException("Parameter library access is disabled or insufficient. Only the VDM user can enable Browse or Manage in MCP settings.")
            Return configuration
        End SyncLock
    End Function

    Public Function ParameterLibraryAsync(
        operation As String,
        request As VdmMcpLibraryRequest,
        cancellationToken As Threading.CancellationToken) As Task(Of Object) _
        Implements IVdmMcpApplicationTools.ParameterLibraryAsync
        ' Contains uses exact, case-sensitive matching, unlike the Select Case below. An unknown
        ' or differently cased operation is rejected before any configuration or permission check.
        Dim manage = {"save", "update", "remove", "create_category", "rename_category",
                      "remove_category"}.Contains(operation)
        Dim browse = {"categories", "parameters", "get"}.Contains(operation)
        If Not manage AndAlso Not browse Then Throw New McpException("Unknown parameter library operation.")
        Dim captured = LibraryContext(manage)
        ' The MCP tools send the parameter-library model of VdmMcpParameterLibrary (a parameter,
        ' its native JSON, changes, categories and the library revision), so every operation runs
        ' on the shared library file through it.
        Return Task.Run(
            Of Object)(Function()
                           cancellationToken.ThrowIfCancellationRequested()
                           Try
                               ' Each call reads a fresh snapshot from the library root captured
                               ' with the permission check.
                               Dim snapshot = ParameterLibraryStore.Read(captured.ParameterLibraryRoot)
                               Dim response As Object
                               Select Case operation
                                   Case "categories" : response = VdmMcpParameterLibrary.ListCategories(snapshot, request.Offset, request.Limit)
                                   Case "parameters" : response = VdmMcpParameterLibrary.ListParameters(snapshot, request.Category, request.Offset, request.Limit)
                                   Case "get" : response = VdmMcpParameterLibrary.GetParameter(snapshot, request.Category, request.Name)
                                   Case Else
                                       ' An edit must quote the revision it read, so newer content is
                                       ' never overwritten; Commit checks it again as it writes.
                                       If Not String.Equals(request.ExpectedRevision, snapshot.Revision, StringComparison.Ordinal) Then _
                                           Throw New McpException("The library revision changed. List/read it again before editing; newer content was not overwritten.")
                                       ' Changes only the in-memory document of the snapshot;
                                       ' nothing is written before Commit.
                                       Dim change = VdmMcpParameterLibrary.Mutate(snapshot.Document, operation, request)
                                       cancellationToken.ThrowIfCancellationRequested()
                                       ' The identity and Manage checks and the Commit all run
                                       ' while holding syncRoot, so Configure cannot swap the
                                       ' configuration between the check and the write. The nested
                                       ' SyncLock inside LibraryContext is allowed because Monitor
                                       ' is re-entrant on the same thread.
                                       SyncLock syncRoot
                                           If configuration IsNot captured OrElse LibraryContext(True) IsNot captured Then _
                                               Throw New McpException("MCP library permissions changed.")
                                           response = New With {.revision = ParameterLibraryStore.Commit(captured.ParameterLibraryRoot, snapshot.Document, request.ExpectedRevision),
                                                                .result = change, .active_editor_changed = False,
                                                                .note = "Saved to the shared VDM parameter library. The desktop library shows it after its next refresh; the active editor was not changed."}
                                       End SyncLock
                               End Select
                               ' Checked again after reads too. If permissions were changed while
                               ' the read ran, its result is discarded and an error is returned
                               ' instead.
                               If LibraryContext(manage) IsNot captured Then Throw New McpException("MCP library permissions changed.")
                               Return response
                           Catch ex As IO.InvalidDataException
                               Throw New McpException(ex.Message)
                           Catch ex As InvalidOperationException
                               Throw New McpException(ex.Message)
                           Catch ex As IO.IOException
                               Throw New McpException("The parameter library is busy or unavailable. Check its current revision before retrying.")
                           Catch ex As Newtonsoft.Json.JsonException
                               Throw New McpException("The parameter library JSON is invalid. Existing content was not replaced; repair it before editing.")
                           End Try
                       End Function, cancellationToken)
    End Function

    Public Function ExecuteQueryAsync(
        connectionId As String,
        sql As String,
        maxRows As Integer,
        timeoutSeconds As Integer,
        cancellationToken As Threading.CancellationToken,
        Optional parameters As List(Of VdmMcpViewParameter) = Nothing,
        Optional parameterValues As Dictionary(Of String, JsonElement) = Nothing,
        Optional viewId As String = Nothing,
        Optional queryIndex As Integer = 1) As Task(Of Object) _
        Implements IVdmMcpApplicationTools.ExecuteQueryAsync
        ' Forwards to ExecuteQueryCoreAsync with True and with Nothing for every feedback
        ' argument.
        Return ExecuteQueryCoreAsync(connectionId, sql, maxRows, timeoutSeconds, cancellationToken, parameters,
                                     parameterValues, viewId, queryIndex, Nothing, True, Nothing, Nothing, Nothing, Nothing)
    End Function

    Public Function ExecuteQueryWithFeedbackAsync(
        connectionId As String,
        sql As String,
        maxRows As Integer,
        timeoutSeconds As Integer,
        cancellationToken As Threading.CancellationToken,
        parameters As List(Of VdmMcpViewParameter),
        parameterValues As Dictionary(Of String, JsonElement),
        viewId As String,
        queryIndex As Integer,
        retrievalId As String,
        usedKnowledgeIds As List(Of String),
        repairOf As String) As Task(Of Object) _
        Implements IVdmMcpQueryFeedbackTools.ExecuteQueryWithFeedbackAsync
        ' Same as ExecuteQueryAsync, but it passes on the retrieval id, the knowledge ids used and
        ' the repair reference.
        Return ExecuteQueryCoreAsync(connectionId, sql, maxRows, timeoutSeconds, cancellationToken, parameters,
                                     parameterValues, viewId, queryIndex, Nothing, True, retrievalId, usedKnowledgeIds,
                                     repairOf, Nothing)
    End Function

End Class
