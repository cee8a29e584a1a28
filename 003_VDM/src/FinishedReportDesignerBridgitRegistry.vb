' Tracks, per chat id, the designer host attached to a conversation and the state an assistant
' request builds up against it: the latest request id, a kept candidate checkpoint, a retained
' recovery draft awaiting verification, and the components the conversation asked to inspect.
' Hosts are held weakly, so each operation first resolves the host through TryGetHost and returns
' Nothing, an empty string, False or a stale result once the host is gone. BeginRequest issues an
' id that supersedes older ones, and the Keep and Clear calls and the predicates handed to the
' host check against it so a superseded request cannot store state or apply changes. Option
' Compare Text makes the = and <> string tests here case-insensitive text comparisons, while the
' dictionaries key chat ids ordinally.
Option Compare Text

Imports System.Collections.Concurrent
Imports System.Runtime.CompilerServices
Imports System.Text.Json

Friend Module FinishedReportDesignerBridgitRegistry
    ''' <summary>
    ''' Weak references let a designer host be collected while still registered; TryGetHost then
    ''' reports it as absent.
    ''' </summary>
    Private ReadOnly Hosts As New ConcurrentDictionary(Of String, WeakReference(Of IFinishedReportDesignerBridgitHost))(StringComparer.Ordinal)
    ''' <summary>
    ''' Holds only the most recent request id per chat; any earlier id for that chat counts as
    ''' superseded.
    ''' </summary>
    Private ReadOnly Requests As New ConcurrentDictionary(Of String, String)(StringComparer.Ordinal)
    ''' <summary>
    ''' One kept candidate per chat, paired with the designer revision it was prepared against so it
    ''' can be dropped once the designer moves on.
    ''' </summary>
    Private ReadOnly Checkpoints As New ConcurrentDictionary(Of String, (CandidateId As String, Revision As String))(StringComparer.Ordinal)
    Private ReadOnly RecoveryDrafts As New ConcurrentDictionary(Of String, FinishedReportDesignerRecoveryDraft)(StringComparer.Ordinal)
    ''' <summary>
    ''' Makes each check of the current request and the write that depends on it one step, so a
    ''' BeginRequest cannot slip in between them.
    ''' </summary>
    Private ReadOnly RequestGate As New Object
    Private ReadOnly InspectionScopes As New ConcurrentDictionary(Of String, InspectionScope)(StringComparer.Ordinal)
    ''' <summary>
    ''' Shared with callers; here it also serializes the retained draft block that
    ''' CaptureWorkingSnapshot appends.
    ''' </summary>
    Public ReadOnly JsonOptions As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}

    '----------------------------------
    '   Host Registration
    '----------------------------------
    Public Sub Register(chatId As String, host As IFinishedReportDesignerBridgitHost)
        ' Blank ids and missing hosts are ignored rather than stored.
        If String.IsNullOrWhiteSpace(chatId) OrElse host Is Nothing Then
            Return
        End If
        Dim existing As IFinishedReportDesignerBridgitHost = Nothing
        ' A different host object, or none at all, means a fresh designer, so component names
        ' inspected under the old one are dropped; re-registering the same instance keeps them.
        If Not TryGetHost(chatId, existing) OrElse Not ReferenceEquals(existing, host) Then
            ClearInspectionScope(chatId)
        End If
        Hosts(chatId) = New WeakReference(Of IFinishedReportDesignerBridgitHost)(host)
        ' Runs after the host is stored so the resumed voice work can find it through TryGetHost.
        DesignerVoiceWorkflowQueue.ResumePending(chatId)
    End Sub

    ''' <summary>
    ''' The returned predicate later answers whether the same host instance is still registered. If
    ''' no host is registered now, owner is left untouched and the predicate is always False.
    ''' </summary>
    Friend Function CaptureVoiceOwner(chatId As String, Optional ByRef owner As Object = Nothing) As Func(Of Boolean)
        Dim candidate As IFinishedReportDesignerBridgitHost = Nothing
        If Not TryGetHost(chatId, candidate) Then
            Return Function() False
        End If
        owner = candidate
        Return Function()
                   Dim current As IFinishedReportDesignerBridgitHost = Nothing
                   Return TryGetHost(chatId, current) AndAlso ReferenceEquals(candidate, current)
               End Function
    End Function

    Public Function BeginRequest(chatId As String) As String
        ' Format "N" yields 32 hex digits with no hyphens.
        Dim requestId As String = Guid.NewGuid.ToString("N")
        SyncLock RequestGate
            Requests(chatId) = requestId
        End SyncLock
        Return requestId
    End Function

    Public Function IsCurrentRequest(chatId As String, requestId As String) As Boolean
        If String.IsNullOrEmpty(requestId) Then
            ' An empty request id acts as a wildcard and always counts as current, so callers that
            ' omit it skip the staleness check.
            Return True
        End If
        Dim currentRequestId As String = Nothing
        Return Requests.TryGetValue(chatId, currentRequestId) AndAlso currentRequestId = requestId
    End Function

    Public Sub Remove(chatId As String, host As IFinishedReportDesignerBridgitHost)
        Dim current As IFinishedReportDesignerBridgitHost = Nothing
        ' Only the host that is registered now may clear the chat, so a closing host that was
        ' already replaced does not wipe state belonging to its successor.
        If TryGetHost(chatId, current) AndAlso ReferenceEquals(current, host) Then
            Dim removedReference As WeakReference(Of IFinishedReportDesignerBridgitHost) = Nothing
            ' Checkpoint and draft entries are dropped without calling Discard on their
            ' candidates.
            Hosts.TryRemove(chatId, removedReference)
            Dim removedRequest As String = Nothing
            Requests.TryRemove(chatId, removedRequest)
            Dim removedCheckpoint As (CandidateId As String, Revision As String)
            Checkpoints.TryRemove(chatId, removedCheckpoint)
            Dim removedDraft As FinishedReportDesignerRecoveryDraft = Nothing
            RecoveryDrafts.TryRemove(chatId, removedDraft)
            ClearInspectionScope(chatId)
        End If
    End Sub

    '----------------------------------
    '   Context Access
    '----------------------------------
    Public Function TryCapture(chatId As String, ByRef snapshot As FinishedReportDesignerSnapshot, Optional names As IEnumerable(Of String) = Nothing, Optional allComponents As Boolean = False) As Boolean
        snapshot = Nothing
        Dim host As IFinishedReportDesignerBridgitHost = Nothing
        If Not TryGetHost(chatId, host) Then
            Return False
        End If
        ' Returns False when the host yields no snapshot, even though a host is registered.
        snapshot = host.CaptureContext(names, allComponents)
        Return snapshot IsNot Nothing
    End Function

    Friend Sub ClearInspectionScope(chatId As String)
        Dim scope As InspectionScope = Nothing
        InspectionScopes.TryRemove(chatId, scope)
    End Sub

    ''' <summary>
    ''' Scopes are cumulative within one revision and reset across revisions. Example: a scope for
    ''' revision r1 with names {A}, followed by r1 with {B, A}, becomes {A, B}; a later call for r2
    ''' with {C} replaces it with {C}.
    ''' </summary>
    Friend Sub RememberInspectionScope(chatId As String, revision As String, names As IEnumerable(Of String), allComponents As Boolean)
        Dim requestedNames = names
        Dim added As New InspectionScope With {
            .Revision = revision,
            .Names = If(requestedNames, Enumerable.Empty(Of String)()).Distinct(StringComparer.Ordinal).ToArray,
            .AllComponents = allComponents
        }
        InspectionScopes.AddOrUpdate(chatId, added, Function(key, previous)
                                                        ' Under Option Compare Text this revision test
                                                        ' ignores case, unlike the ordinal name
                                                        ' de-duplication.
                                                        If previous.Revision = revision Then
                                                            Return New InspectionScope With {
                                                                .Revision = revision,
                                                                .Names = previous.Names.Concat(added.Names).Distinct(StringComparer.Ordinal).ToArray,
                                                                .AllComponents = previous.AllComponents OrElse added.AllComponents
                                                            }
                                                        End If
                                                        Return added
                                                    End Function)
    End Sub

    Friend Async Function CaptureForConversationAsync(chatId As String) As Task(Of FinishedReportDesignerSnapshot)
        Dim registeredHost As IFinishedReportDesignerBridgitHost = Nothing
        If Not TryGetHost(chatId, registeredHost) Then
            Return Nothing
        End If
        Dim host = TryCast(registeredHost, IFinishedReportDesignerAsyncContextHost)
        ' Hosts without asynchronous capture fall back to the synchronous path, which applies the
        ' same scope rules.
        If host Is Nothing Then
            Dim syncSnapshot As FinishedReportDesignerSnapshot = Nothing
            TryCaptureForConversation(chatId, syncSnapshot)
            Return syncSnapshot
        End If

        Dim scope As InspectionScope = Nothing
        InspectionScopes.TryGetValue(chatId, scope)
        Dim snapshot = Await host.CaptureContextAsync(If(scope Is Nothing, Nothing, scope.Names), scope IsNot Nothing AndAlso scope.AllComponents).ConfigureAwait(False)
        ' A changed revision means the remembered names may no longer exist, so the scope is
        ' cleared and a default capture without names is returned instead.
        If scope IsNot Nothing AndAlso snapshot IsNot Nothing AndAlso scope.Revision <> snapshot.Revision Then
            ClearInspectionScope(chatId)
            snapshot = Await host.CaptureContextAsync(Nothing, False).ConfigureAwait(False)
        End If
        Return snapshot
    End Function

    Friend Function TryCaptureForConversation(chatId As String, ByRef snapshot As FinishedReportDesignerSnapshot) As Boolean
        ' A default capture comes first; its revision decides whether the remembered scope still
        ' applies.
        If Not TryCapture(chatId, snapshot) Then
            Return False
        End If
        Dim scope As InspectionScope = Nothing
        If Not InspectionScopes.TryGetValue(chatId, scope) Then
            Return True
        End If
        If scope.Revision <> snapshot.Revision Then
            ClearInspectionScope(chatId)
            Return True
        End If
        Dim restoredSnapshot As FinishedReportDesignerSnapshot = Nothing
        ' A second capture with the scope's names is used only if the designer has not changed
        ' between the two captures; otherwise the scope is cleared and the default snapshot
        ' stands.
        If TryCapture(chatId, restoredSnapshot, scope.Names, scope.AllComponents) AndAlso restoredSnapshot.Revision = snapshot.Revision Then
            snapshot = restoredSnapshot
        Else
            ClearInspectionScope(chatId)
        End If
        Return True
    End Function

    Public Function CaptureCheckpoint(chatId As String, candidateId As String, Optional names As IEnumerable(Of String) = Nothing, Optional allComponents As Boolean = False) As FinishedReportDesignerSnapshot
        Dim host As IFinishedReportDesignerBridgitHost = Nothing
        If Not TryGetHost(chatId, host) Then
            Return Nothing
        End If
        ' The host decides whether the candidate still exists; a Nothing result is read by callers
        ' as a candidate that has gone.
        Return host.CaptureCheckpoint(candidateId, names, allComponents)
    End Function

    Public Function ResumeCheckpoint(chatId As String, revision As String) As String
        Dim checkpoint As (CandidateId As String, Revision As String) = Nothing
        If Not Checkpoints.TryGetValue(chatId, checkpoint) Then
            Return ""
        End If
        ' The checkpoint is reused only when it was made against the caller's revision and the
        ' host can still capture it.
        If checkpoint.Revision = revision AndAlso CaptureCheckpoint(chatId, checkpoint.CandidateId) IsNot Nothing Then
            Return checkpoint.CandidateId
        End If

        ' The key-value overload removes the entry only if it still holds the tuple read above, so
        ' a checkpoint stored meanwhile by KeepCheckpoint survives; the stale candidate is
        ' discarded either way.
        Checkpoints.TryRemove(New KeyValuePair(Of String, (CandidateId As String, Revision As String))(chatId, checkpoint))
        Discard(chatId, checkpoint.CandidateId)
        Return ""
    End Function

    Public Function KeepCheckpoint(chatId As String, candidateId As String, revision As String, requestId As String) As Boolean
        Dim previous As (CandidateId As String, Revision As String)
        SyncLock RequestGate
            If Not IsCurrentRequest(chatId, requestId) Then
                Return False
            End If
            Checkpoints.TryGetValue(chatId, previous)
            ' Written under the gate so a request superseded by BeginRequest cannot overwrite the
            ' checkpoint of the newer one.
            Checkpoints(chatId) = (candidateId, revision)
        End SyncLock
        ' The replaced candidate is released outside the gate unless it is the same id being kept
        ' again; the comparison follows Option Compare Text.
        If Not String.IsNullOrEmpty(previous.CandidateId) AndAlso previous.CandidateId <> candidateId Then
            Discard(chatId, previous.CandidateId)
        End If
        ' Keeping a checkpoint ends any recovery draft for this request, but passing candidateId
        ' stops the draft's candidate from being discarded when the draft is being promoted.
        ClearRecoveryDraft(chatId, requestId, candidateId)
        Return True
    End Function

    Friend Function ResumeRecoveryDraft(chatId As String, revision As String) As FinishedReportDesignerRecoveryDraft
        Dim draft As FinishedReportDesignerRecoveryDraft = Nothing
        If Not RecoveryDrafts.TryGetValue(chatId, draft) Then
            Return Nothing
        End If
        If draft.Revision = revision AndAlso CaptureCheckpoint(chatId, draft.Id) IsNot Nothing Then
            Return draft
        End If
        ' Only the caller that actually removes this exact draft discards its candidate, so two
        ' concurrent resumes do not both discard it.
        If RecoveryDrafts.TryRemove(New KeyValuePair(Of String, FinishedReportDesignerRecoveryDraft)(chatId, draft)) Then
            Discard(chatId, draft.Id)
        End If
        Return Nothing
    End Function

    Friend Function KeepRecoveryDraft(chatId As String,
                                      candidateId As String,
                                      revision As String,
                                      requestId As String,
                                      missingEvidence As IEnumerable(Of String),
                                      observations As String) As Boolean
        Dim previous As FinishedReportDesignerRecoveryDraft = Nothing
        SyncLock RequestGate
            If Not IsCurrentRequest(chatId, requestId) Then
                Return False
            End If
            RecoveryDrafts.TryGetValue(chatId, previous)
            ' A draft replaces any earlier one for the chat; missingEvidence is copied to an array
            ' here and must not be Nothing.
            RecoveryDrafts(chatId) = New FinishedReportDesignerRecoveryDraft With {
                .Id = candidateId,
                .Revision = revision,
                .MissingEvidence = missingEvidence.ToArray,
                .Observations = observations
            }
        End SyncLock
        ' The earlier draft's candidate is discarded only when a different candidate takes its
        ' place.
        If previous IsNot Nothing AndAlso previous.Id <> candidateId Then
            Discard(chatId, previous.Id)
        End If
        Return True
    End Function

    Friend Sub ClearRecoveryDraft(chatId As String, Optional requestId As String = "", Optional preserveCandidateId As String = "")
        Dim removed As FinishedReportDesignerRecoveryDraft = Nothing
        SyncLock RequestGate
            ' With the default empty requestId any caller may clear the draft; a request id limits
            ' it to the current request.
            If Not IsCurrentRequest(chatId, requestId) OrElse Not RecoveryDrafts.TryRemove(chatId, removed) Then
                Return
            End If
        End SyncLock
        ' Example: KeepCheckpoint passes its candidate id here, so if the draft held that id it is
        ' removed from the registry but the candidate itself stays with the host.
        If removed.Id <> preserveCandidateId Then
            Discard(chatId, removed.Id)
        End If
    End Sub

    Friend Function CaptureWorkingSnapshot(chatId As String, revision As String, Optional names As IEnumerable(Of String) = Nothing, Optional allComponents As Boolean = False) As FinishedReportDesignerSnapshot
        Dim recoveryDraft = ResumeRecoveryDraft(chatId, revision)
        ' A retained draft takes precedence, and because If evaluates only the chosen branch,
        ' ResumeCheckpoint runs only when there is no usable draft.
        Dim candidateId As String = If(recoveryDraft Is Nothing, ResumeCheckpoint(chatId, revision), recoveryDraft.Id)
        If String.IsNullOrEmpty(candidateId) Then
            Return Nothing
        End If
        Dim snapshot = CaptureCheckpoint(chatId, candidateId, names, allComponents)
        If snapshot IsNot Nothing AndAlso recoveryDraft IsNot Nothing Then
            ' Appends a JSON block to the returned snapshot's context so the conversation sees
            ' that this candidate is unverified and unapplied, together with the evidence still
            ' missing.
            snapshot.Context &= vbCrLf & "# Retained Draft Verification" & vbCrLf &
                JsonSerializer.Serialize(New With {
                    .status = "awaiting_verification",
                    .contract_applied = False,
                    .verification = False,
                    .missing_evidence = recoveryDraft.MissingEvidence,
                    .observations = recoveryDraft.Observations
                }, JsonOptions)
        End If
        Return snapshot
    End Function

    Public Sub ClearCheckpoint(chatId As String, Optional requestId As String = "")
        Dim removed As (CandidateId As String, Revision As String)
        SyncLock RequestGate
            ' Like ClearRecoveryDraft, an empty requestId clears unconditionally; the candidate is
            ' discarded outside the gate.
            If Not IsCurrentRequest(chatId, requestId) OrElse Not Checkpoints.TryRemove(chatId, removed) Then
                Return
            End If
        End SyncLock
        Discard(chatId, removed.CandidateId)
    End Sub

    Public Function TryGetHost(chatId As String, ByRef host As IFinishedReportDesignerBridgitHost) As Boolean
        host = Nothing
        Dim reference As WeakReference(Of IFinishedReportDesignerBridgitHost) = Nothing
        ' False for a blank id, an unregistered chat, or a host that has been collected.
        Return Not String.IsNullOrWhiteSpace(chatId) AndAlso Hosts.TryGetValue(chatId, reference) AndAlso reference.TryGetTarget(host)
    End Function

    Public Async Function PrepareAsync(chatId As String,
                                       contract As FinishedReportDesignerAssistantContract,
                                       cancellationToken As Threading.CancellationToken,
                                       Optional requestId As String = "") As Task(Of FinishedReportDesignerApplyResult)
        Dim host As IFinishedReportDesignerBridgitHost = Nothing
        If Not TryGetHost(chatId, host) Then
            ' StaleState tells the caller the failure comes from a detached designer rather than
            ' from the contract itself.
            Return New FinishedReportDesignerApplyResult With {.ErrorMessage = "The Finished Reports Designer is no longer attached to this conversation.", .StaleState = True}
        End If
        Return Await host.PrepareAsync(contract, cancellationToken, Function()
                                                                        Dim current As IFinishedReportDesignerBridgitHost = Nothing
                                                                        ' Evaluated by the host as it works, this fails as
                                                                        ' soon as a newer request starts or a different host
                                                                        ' replaces this one.
                                                                        Return IsCurrentRequest(chatId, requestId) AndAlso TryGetHost(chatId, current) AndAlso ReferenceEquals(current, host)
                                                                    End Function).ConfigureAwait(False)
    End Function

    Public Async Function CommitAsync(chatId As String,
                                      candidateId As String,
                                      cancellationToken As Threading.CancellationToken,
                                      Optional requestId As String = "") As Task(Of FinishedReportDesignerApplyResult)
        Dim recoveryDraft As FinishedReportDesignerRecoveryDraft = Nothing
        ' A candidate still held as a recovery draft is refused before the host is asked, so
        ' unverified drafts are never committed here.
        If RecoveryDrafts.TryGetValue(chatId, recoveryDraft) AndAlso recoveryDraft.Id = candidateId Then
            Return New FinishedReportDesignerApplyResult With {.ErrorMessage = "The retained draft still requires verification and review before it can be applied."}
        End If

        Dim host As IFinishedReportDesignerBridgitHost = Nothing
        If Not TryGetHost(chatId, host) Then
            Return New FinishedReportDesignerApplyResult With {.StaleState = True, .ErrorMessage = "The Designer conversation changed before applying the report."}
        End If
        Return Await host.CommitAsync(candidateId, cancellationToken, Function()
                                                                          Dim current As IFinishedReportDesignerBridgitHost = Nothing
                                                                          Return IsCurrentRequest(chatId, requestId) AndAlso TryGetHost(chatId, current) AndAlso ReferenceEquals(current, host)
                                                                      End Function).ConfigureAwait(False)
    End Function

    Public Sub Discard(chatId As String, candidateId As String)
        Dim host As IFinishedReportDesignerBridgitHost = Nothing
        If TryGetHost(chatId, host) Then
            host.Discard(candidateId)
        End If
    End Sub

    Public Function ReportProgressAsync(chatId As String, statusText As String, requestId As String) As Task
        Return ReportProgressCoreAsync(chatId, statusText, requestId, True)
    End Function

    Friend Function ReportTransportProgressAsync(chatId As String, statusText As String, requestId As String) As Task
        Return ReportProgressCoreAsync(chatId, statusText, requestId, False)
    End Function

    ''' <summary>
    ''' announce False marks the progress as UI-only for code running inside PublishProgressAsync.
    ''' Failures are logged and not rethrown, so progress reporting cannot fail the request.
    ''' </summary>
    Private Async Function ReportProgressCoreAsync(chatId As String, statusText As String, requestId As String, announce As Boolean) As Task
        Dim host As IFinishedReportDesignerBridgitHost = Nothing
        If Not IsCurrentRequest(chatId, requestId) OrElse Not TryGetHost(chatId, host) Then
            Return
        End If
        Try
            Dim previousUiOnly As Boolean = UiOnlyProgress.Value
            ' Because the AsyncLocal value flows into the awaited host call,
            ' ShouldAnnounceProgress reads False there for transport progress.
            UiOnlyProgress.Value = Not announce
            Try
                Await host.PublishProgressAsync(statusText, Function()
                                                                Dim current As IFinishedReportDesignerBridgitHost = Nothing
                                                                Return IsCurrentRequest(chatId, requestId) AndAlso TryGetHost(chatId, current) AndAlso ReferenceEquals(host, current)
                                                            End Function).ConfigureAwait(False)
            Finally
                ' Restores the caller's flag even when publishing throws, so the UI-only setting
                ' does not leak into later work in the same flow.
                UiOnlyProgress.Value = previousUiOnly
            End Try
        Catch ex As Exception
            BridgitChatLogger.LogEvent(chatId, "finished_report_designer.progress_notification_failed", New With {ex.Message}, "", BridgitChatType.FRDesigner.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Defaults to False, so progress is announced unless ReportTransportProgressAsync is in the
    ''' current async flow.
    ''' </summary>
    Private ReadOnly UiOnlyProgress As New Threading.AsyncLocal(Of Boolean)

    Friend ReadOnly Property ShouldAnnounceProgress As Boolean
        Get
            Return Not UiOnlyProgress.Value
        End Get
    End Property

    Public Async Function PublishAsync(chatId As String,
                                       contract As FinishedReportDesignerAssistantContract,
                                       result As FinishedReportDesignerApplyResult,
                                       Optional requestId As String = "") As Task
        If Not IsCurrentRequest(chatId, requestId) Then
            Return
        End If
        Dim host As IFinishedReportDesignerBridgitHost = Nothing
        If Not TryGetHost(chatId, host) Then
            Return
        End If
        Try
            ' Sending empty status text before the result; the request is checked again afterwards
            ' because it may have been superseded during the await.
            Await ReportProgressAsync(chatId, "", requestId).ConfigureAwait(False)
            If Not IsCurrentRequest(chatId, requestId) Then
                Return
            End If
            Await host.PublishResultAsync(contract, result).ConfigureAwait(False)
        Catch ex As Exception
            BridgitChatLogger.LogEvent(chatId, "finished_report_designer.notification_failed", New With {ex.Message}, "", BridgitChatType.FRDesigner.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Records what the conversation asked to inspect and the designer revision those names belong
    ''' to; RememberInspectionScope builds a new instance each time rather than changing the stored
    ''' one.
    ''' </summary>
    Private NotInheritable Class InspectionScope
        Friend Property Revision As String
        Friend Property Names As String()
        Friend Property AllComponents As Boolean
    End Class

End Module
