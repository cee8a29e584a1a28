' Gathers the report builder pipeline's collaborators and makes one set current for an
' asynchronous flow. It also tracks the active turn trace for each chat and adapts turn state and
' trace logging to shared chat services. CreateDefault fills only the infrastructure services.
' EnsureDefaults fills every property still Nothing, building the stage objects from services
' already resolved. BeginScope puts a set into an AsyncLocal slot, and its returned handle
' restores the set that was there before.
Imports System.Windows.Forms

''' <summary>
''' Every property is settable, so a caller can preset any subset; EnsureDefaults keeps whatever is
''' already assigned.
''' </summary>
Friend NotInheritable Class ReportBuilderPipelineDependencies
    Public Property AgentClient As IReportBuilderAgentClient
    Public Property KnowledgeRepository As IReportBuilderKnowledgeRepository
    Public Property SchemaCatalogProvider As IReportBuilderSchemaCatalogProvider
    Public Property TurnStateStore As IReportBuilderTurnStateStore
    Public Property TraceSink As IReportBuilderTraceSink
    Public Property FeatureFlags As ReportBuilderFeatureFlags
    Public Property RequestContextBuilder As ReportBuilderRequestContextBuilder
    Public Property DiscoveryAgent As ReportBuilderDiscoveryAgent
    Public Property IntentRouter As ReportBuilderIntentRouter
    Public Property KnowledgeSelector As ReportBuilderKnowledgeSelector
    Public Property SchemaSelector As ReportBuilderSchemaSelector
    Public Property SchemaLookupCoordinator As ReportBuilderSchemaLookupCoordinator
    Public Property QueryPlanner As ReportBuilderQueryPlanner
    Public Property SqlGenerator As ReportBuilderSqlGenerator
    Public Property SafetyValidator As ReportBuilderSafetyValidator
    Public Property RepairCoordinator As ReportBuilderRepairCoordinator
    Public Property PayloadOptimizer As ReportBuilderPayloadOptimizer

    ''' <summary>
    ''' Leaves RequestContextBuilder and every stage property from DiscoveryAgent through
    ''' RepairCoordinator as Nothing, so those stay unset until EnsureDefaults runs.
    ''' </summary>
    Friend Shared Function CreateDefault(apiKey As String) As ReportBuilderPipelineDependencies
        Return New ReportBuilderPipelineDependencies() With {
            .AgentClient = New OpenAiReportBuilderAgentClient(apiKey),
            .KnowledgeRepository = New ConnectionKnowledgeRepository(),
            .SchemaCatalogProvider = New ReportBuilderSchemaCatalogProvider(),
            .TurnStateStore = New ChatTurnStateStoreAdapter(),
            .TraceSink = New BridgitChatTraceSink(),
            .FeatureFlags = ReportBuilderFeatureFlags.FromEnvironment(),
            .PayloadOptimizer = New ReportBuilderPayloadOptimizer()
        }
    End Function

    ''' <summary>
    ''' The infrastructure services are resolved first because the stage constructors below take
    ''' them as arguments. A stage object preset by the caller keeps the services it was built with,
    ''' even if they differ from the ones held here.
    ''' </summary>
    Friend Sub EnsureDefaults(apiKey As String)
        If AgentClient Is Nothing Then AgentClient = New OpenAiReportBuilderAgentClient(apiKey)
        If KnowledgeRepository Is Nothing Then KnowledgeRepository = New ConnectionKnowledgeRepository()
        If SchemaCatalogProvider Is Nothing Then SchemaCatalogProvider = New ReportBuilderSchemaCatalogProvider()
        If TurnStateStore Is Nothing Then TurnStateStore = New ChatTurnStateStoreAdapter()
        If TraceSink Is Nothing Then TraceSink = New BridgitChatTraceSink()
        If FeatureFlags Is Nothing Then FeatureFlags = ReportBuilderFeatureFlags.FromEnvironment()
        If RequestContextBuilder Is Nothing Then RequestContextBuilder = New ReportBuilderRequestContextBuilder()
        If DiscoveryAgent Is Nothing Then DiscoveryAgent = New ReportBuilderDiscoveryAgent(AgentClient, TurnStateStore)
        If IntentRouter Is Nothing Then IntentRouter = New ReportBuilderIntentRouter(AgentClient, TurnStateStore)
        If KnowledgeSelector Is Nothing Then KnowledgeSelector = New ReportBuilderKnowledgeSelector(KnowledgeRepository, FeatureFlags)
        If SchemaSelector Is Nothing Then SchemaSelector = New ReportBuilderSchemaSelector(SchemaCatalogProvider)
        If SchemaLookupCoordinator Is Nothing Then SchemaLookupCoordinator = New ReportBuilderSchemaLookupCoordinator(Nothing)
        If QueryPlanner Is Nothing Then QueryPlanner = New ReportBuilderQueryPlanner(AgentClient, TurnStateStore)
        If SqlGenerator Is Nothing Then SqlGenerator = New ReportBuilderSqlGenerator(AgentClient, TurnStateStore)
        If SafetyValidator Is Nothing Then SafetyValidator = New ReportBuilderSafetyValidator()
        If RepairCoordinator Is Nothing Then RepairCoordinator = New ReportBuilderRepairCoordinator(AgentClient, TurnStateStore)
        If PayloadOptimizer Is Nothing Then PayloadOptimizer = New ReportBuilderPayloadOptimizer()
    End Sub
End Class

Friend Module ReportBuilderPipelineDependencyScope
    ''' <summary>
    ''' AsyncLocal carries the value into continuations and tasks started after it is set. A change
    ''' made inside a child flow does not flow back to the caller.
    ''' </summary>
    Private ReadOnly CurrentDependencies As New System.Threading.AsyncLocal(Of ReportBuilderPipelineDependencies)()

    Friend ReadOnly Property Current As ReportBuilderPipelineDependencies
        Get
            Return CurrentDependencies.Value
        End Get
    End Property

    ''' <summary>
    ''' Scopes nest: begin A, then B; disposing B restores A, and disposing A restores whatever was
    ''' current before A, possibly Nothing. Handles should be disposed in reverse order of creation.
    ''' </summary>
    Friend Function BeginScope(dependencies As ReportBuilderPipelineDependencies) As IDisposable
        Dim prior = CurrentDependencies.Value
        CurrentDependencies.Value = dependencies
        Return New ScopeReset(prior)
    End Function

    Private NotInheritable Class ScopeReset
        Implements IDisposable

        Private ReadOnly _prior As ReportBuilderPipelineDependencies
        ''' <summary>
        ''' Guards Dispose so that a second call does not overwrite a value set by a later scope.
        ''' </summary>
        Private _disposed As Boolean

        Friend Sub New(prior As ReportBuilderPipelineDependencies)
            _prior = prior
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            CurrentDependencies.Value = _prior
            _disposed = True
        End Sub
    End Class
End Module

Friend Module ReportBuilderActiveTraceRegistry
    ''' <summary>
    ''' Keys compare ordinally ignoring case and are trimmed before use, so " Chat1 " and "chat1"
    ''' share one entry.
    ''' </summary>
    Private ReadOnly ActiveByChatId As New System.Collections.Concurrent.ConcurrentDictionary(Of String, ReportBuilderTurnTrace)(StringComparer.OrdinalIgnoreCase)

    Friend Sub SetCurrent(chatId As String, trace As ReportBuilderTurnTrace)
        Dim key = If(chatId, "").Trim()
        ' Null or blank chat ids and null traces are ignored. A new trace for the same chat
        ' replaces the old one.
        If key.Length = 0 OrElse trace Is Nothing Then Return
        ActiveByChatId(key) = trace
    End Sub

    Friend Function TryGetCurrent(chatId As String, ByRef trace As ReportBuilderTurnTrace) As Boolean
        trace = Nothing
        Dim key = If(chatId, "").Trim()
        ' Returns False for a blank id, a missing entry, or a stored Nothing, and trace is Nothing
        ' in each of those cases.
        Return key.Length > 0 AndAlso ActiveByChatId.TryGetValue(key, trace) AndAlso trace IsNot Nothing
    End Function

    Friend Sub RemoveCurrent(chatId As String, trace As ReportBuilderTurnTrace)
        Dim key = If(chatId, "").Trim()
        If key.Length = 0 OrElse trace Is Nothing Then Return
        Dim current As ReportBuilderTurnTrace = Nothing
        ' Removes the entry only when it holds this exact trace instance, so a turn that finishes
        ' late cannot remove a newer turn's trace for the same chat. The key-and-value TryRemove
        ' removes only if the entry still matches at that moment.
        If ActiveByChatId.TryGetValue(key, current) AndAlso Object.ReferenceEquals(current, trace) Then
            ActiveByChatId.TryRemove(New KeyValuePair(Of String, ReportBuilderTurnTrace)(key, current))
        End If
    End Sub
End Module

Friend NotInheritable Class ChatTurnStateStoreAdapter
    Implements IReportBuilderTurnStateStore

    ''' <summary>
    ''' Forwards to the shared ChatTurnState, which keeps the last response id for each chat and
    ''' stage key.
    ''' </summary>
    Public Function TryGetLastAgentResponseId(chatId As String, stageKey As String, ByRef lastResponseId As String) As Boolean Implements IReportBuilderTurnStateStore.TryGetLastAgentResponseId
        Return ChatTurnState.TryGetLastAgentResponseId(chatId, stageKey, lastResponseId)
    End Function

    Public Sub SetLastAgentResponseId(chatId As String, stageKey As String, responseId As String) Implements IReportBuilderTurnStateStore.SetLastAgentResponseId
        ChatTurnState.SetLastAgentResponseId(chatId, stageKey, responseId)
    End Sub
End Class

Friend NotInheritable Class BridgitChatTraceSink
    Implements IReportBuilderTraceSink

    ''' <summary>
    ''' A null trace is skipped. Otherwise the trace is recorded in the diagnostics registry, then a
    ''' snapshot built for this event type is logged under the trace's chat and connection, with the
    ''' chat type set to the ReportBuilder enum name.
    ''' </summary>
    Public Sub LogTrace(trace As ReportBuilderTurnTrace, eventType As String) Implements IReportBuilderTraceSink.LogTrace
        If trace Is Nothing Then Return
        ReportBuilderTraceDiagnosticsRegistry.Record(trace)
        BridgitChatLogger.LogEvent(trace.ChatId, eventType, ReportBuilderTraceLogSnapshotBuilder.BuildForEvent(trace, eventType), trace.ConnectionName, BridgitChatType.ReportBuilder.ToString())
    End Sub
End Class
