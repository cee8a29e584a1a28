' Tracks the evidence-tool context for one report request in each asynchronous call flow, and
' caches what the tool retrieves. BeginScope puts a new context in an AsyncLocal and returns a
' disposable that restores the previous one, so scopes nest when disposed in reverse order.
' SupportsStage allows the tool only for listed stages while a scope is active. ReadAsync checks
' the request against the chat registry around each tool call and keeps cached results within a
' character budget.
Option Compare Text

Imports System.Text.Json
Imports System.Threading

Module ReportBuilderEvidenceToolScope
    ''' <summary>
    ''' AsyncLocal values flow into awaited continuations, so concurrent requests each see their own
    ''' context through Current.
    ''' </summary>
    Private ReadOnly Active As New AsyncLocal(Of ReportBuilderEvidenceToolContext)()

    Friend ReadOnly Property Current As ReportBuilderEvidenceToolContext
        Get
            Return Active.Value
        End Get
    End Property

    Friend Function BeginScope(context As ReportBuilderRequestContext, dependencies As ReportBuilderPipelineDependencies) As IDisposable
        Dim previous = Active.Value
        Active.Value = New ReportBuilderEvidenceToolContext(context, dependencies)
        Return New Scope(previous)
    End Function

    Friend Function SupportsStage(stageName As String) As Boolean
        ' Option Compare Text makes these case comparisons case-insensitive.
        Select Case stageName
            Case "Intent Agent",
                 "Query Planner Agent",
                 "SQL Builder Agent",
                 "SQL Repair Agent",
                 "Schema Answer Agent"
                Return Current IsNot Nothing
            Case Else
                Return False
        End Select
    End Function

    Private NotInheritable Class Scope
        Implements IDisposable

        Private ReadOnly _previous As ReportBuilderEvidenceToolContext
        Private _disposed As Boolean

        Friend Sub New(previous As ReportBuilderEvidenceToolContext)
            _previous = previous
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The guard makes a repeated Dispose do nothing, so a second call cannot restore a
            ' stale previous context after a later scope has begun.
            If _disposed Then Return
            _disposed = True
            Active.Value = _previous
        End Sub
    End Class
End Module

Friend NotInheritable Class ReportBuilderEvidenceToolContext
    Private Const MaxRetainedCharacters As Integer = 64000

    Private ReadOnly _request As ReportBuilderRequestContext
    Private ReadOnly _owner As BuilderChatContext
    Private ReadOnly _conversationId As String
    Private ReadOnly _revision As Long
    Private ReadOnly _connectionName As String
    Private ReadOnly _evidence As New Dictionary(Of String, String)(StringComparer.Ordinal)
    Private _retainedCharacters As Integer

    Friend ReadOnly Property Session As ReportBuilderEvidenceToolSession

    Friend Sub New(context As ReportBuilderRequestContext, dependencies As ReportBuilderPipelineDependencies)
        _request = context
        _connectionName = If(context.ConnectionName, "")

        Dim owner As BuilderChatContext = Nothing
        If BuilderChatContextRegistry.TryGet(context.ChatId, owner) Then _owner = owner
        _conversationId = If(_owner?.ConversationInstanceId, "")
        ' Without a registered owner, the revision comes from the turn envelope, and
        ' ThrowIfSuperseded then checks only cancellation.
        _revision = If(_owner Is Nothing, context.TurnEnvelope.UserRequestRevision, _owner.LatestUserRequestRevision)

        Session = New ReportBuilderEvidenceToolSession(context, dependencies)
    End Sub

    Friend Sub ThrowIfSuperseded(cancellationToken As CancellationToken)
        cancellationToken.ThrowIfCancellationRequested()
        If _owner Is Nothing Then Return

        Dim current As BuilderChatContext = Nothing
        ' The turn is stale if anything here changed since construction: the registered owner
        ' instance, the conversation instance, the connection (compared case-insensitively) or the
        ' latest request revision.
        If Not BuilderChatContextRegistry.TryGet(_request.ChatId, current) _
           OrElse Not ReferenceEquals(_owner, current) _
           OrElse Not String.Equals(_conversationId, current.ConversationInstanceId, StringComparison.Ordinal) _
           OrElse Not String.Equals(_connectionName, current.ConnectionName, StringComparison.OrdinalIgnoreCase) _
           OrElse current.LatestUserRequestRevision <> _revision Then
            Throw New OperationCanceledException("The report request changed during evidence retrieval.", cancellationToken)
        End If
    End Sub

    Friend Function BuildEvidenceContext() As String
        If _evidence.Count = 0 Then Return ""
        Return "Model-requested evidence for this turn (definitions only; no database records):" & vbCrLf &
               String.Join(vbCrLf & vbCrLf, _evidence.Values)
    End Function

    Friend Async Function ReadAsync(name As String, arguments As Nodes.JsonObject, cancellationToken As CancellationToken) As Task(Of Nodes.JsonObject)
        ThrowIfSuperseded(cancellationToken)

        ' The key joins the tool name with the serialized arguments and is compared ordinally, so
        ' arguments that serialize differently are cached separately.
        Dim key = name & ":" & arguments.ToJsonString()
        Dim cached As String = Nothing
        ' A cache hit is parsed afresh, so callers never share the stored node. It is served even
        ' after the budget is used up.
        If _evidence.TryGetValue(key, cached) Then Return Nodes.JsonNode.Parse(cached).AsObject()
        ' The size check below keeps the total at or under the limit, so this branch fires only
        ' when earlier pages filled it exactly.
        If _retainedCharacters >= MaxRetainedCharacters Then
            Return New Nodes.JsonObject() From {
                {"is_error", True},
                {"code", "evidence_budget_reached"},
                {"corrective_action", "Use the evidence already retrieved. If a material definition remains unresolved, explain the precise gap; do not invent it."}
            }
        End If

        Dim result = Await Session.ExecuteAsync(name, arguments, cancellationToken).ConfigureAwait(False)
        ' This is checked again after the await so that a result from a superseded request is
        ' never cached.
        ThrowIfSuperseded(cancellationToken)
        Dim rendered = result.ToJsonString()
        ' For example, with 60000 characters retained, a 5000-character page brings the total to
        ' 65000, which exceeds 64000. The page is rejected and not stored.
        If rendered.Length + _retainedCharacters > MaxRetainedCharacters Then
            Return New Nodes.JsonObject() From {
                {"is_error", True},
                {"code", "evidence_page_too_large"},
                {"corrective_action", "Request a smaller page or narrower search. The requested page was not added to the model context."}
            }
        End If

        _evidence(key) = rendered
        _retainedCharacters += rendered.Length
        Return result
    End Function
End Class
