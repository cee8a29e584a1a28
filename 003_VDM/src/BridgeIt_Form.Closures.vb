' Closure classes that carry captured state into timers, callbacks and delegates of BridgeIt_Form,
' so deferred work can check whether it is still relevant when it finally runs. The central path
' runs as follows. WorkContextCaptureClosure.CaptureSnapshot builds a WorkContextCapture and
' publishes it in Owner._workContextCapture. The selection, view-parameter and result closures
' then compare against that published capture, the chat Tag id, and _workContextGeneration, and
' quietly do nothing once any of them has moved on. Option Compare Text makes the plain = and <>
' string comparisons below case-insensitive; the String.Equals calls pass Ordinal explicitly.
Option Compare Text

Imports System.Threading
Imports DevExpress.AIIntegration.Blazor.Chat
Imports DevExpress.AIIntegration.WinForms.Chat
Imports Microsoft.Extensions.AI
Imports NAudio.Wave

Partial Public Class BridgeIt_Form
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IBridgitWorkContextHost, IBridgitViewParameterWorkflowHost

    Partial Friend NotInheritable Class VoiceRecordingClosure

        ''' <summary>
        ''' Writes only e.BytesRecorded bytes, because the event buffer can be longer than the data
        ''' actually captured. When the recognizer is no longer listening, recording is stopped from
        ''' inside this data callback and the Recording flag is cleared.
        ''' </summary>
        Friend Sub WriteRecordedAudio(e As WaveInEventArgs)
            Session.Output.Write(e.Buffer, 0, e.BytesRecorded)
            If Not Session.Voice.Recognizer.Listening Then
                Session.Voice.WaveIn.StopRecording()
                Recording = False
            End If
        End Sub

    End Class

    ''' <summary>
    ''' One-shot startup hook: the first tick runs Run, which tears the timer down and then performs
    ''' the AI-ready initialisation exactly once.
    ''' </summary>
    Friend NotInheritable Class ReadinessTimerClosure
        Public Timer As System.Windows.Forms.Timer
        Public Owner As BridgeIt_Form

        ''' <summary>
        ''' Copies only Timer from the other instance; Owner must be assigned separately before
        ''' OnTick or Run can work.
        ''' </summary>
        Public Sub New(other As ReadinessTimerClosure)
            If other IsNot Nothing Then
                Timer = other.Timer
            End If
        End Sub

        Friend Sub OnTick(sender As Object, e As EventArgs)
            Run()
        End Sub

        Friend Sub Run()
            ' Stopping and disposing the timer first ensures that no further Tick can start Run
            ' again while the remaining steps execute.
            Timer.Stop()
            Timer.Dispose()
            Owner._aiFirstShown = True

            Owner.InstallChatCssWhenReady()

            ' Auto-select first prompt category so sub-prompts are visible
            If Owner._standaloneContextType = BridgitChatType.Bridgit AndAlso
               Owner.RootGroup IsNot Nothing AndAlso Owner.RootGroup.Elements.Count > 0 AndAlso
               Owner.AccordionChatHistory.SelectedElement Is Nothing Then
                Owner.AccordionChatHistory.SelectedElement = Owner.RootGroup.Elements(0)
            End If

            ' Send initial system context event so the AI has tool knowledge
            If Owner._standaloneContextType = BridgitChatType.Bridgit AndAlso
               Not Owner.aiChat.SaveMessages().Any() Then
                ' Sent only when the chat holds no saved messages, so a chat restored with history
                ' does not get the system context a second time.
                Owner.SendInitialSystemMessages(Nothing)
            End If

            If Owner._standaloneContextType = BridgitChatType.Bridgit Then
                Owner.TrySeedPendingChat()
            End If

            ' Apply standalone context once AI is initialized (startup and idle windows).
            ' Without this, windows like VDM that call RestoreContextWithPrompt()
            ' before aiChat is ready would have their context lost after a restart.
            Owner.ApplyPendingStandaloneContext()
        End Sub
    End Class

    ''' <summary>
    ''' Deferred application of composer text. All fields are snapshots taken when the work was
    ''' scheduled.
    ''' </summary>
    Friend NotInheritable Class ComposerSelectionClosure
        Public Chat As AIChatControl
        Public ChatId As String
        Public Generation As Long
        Public Content As String
        Public Owner As BridgeIt_Form

        Friend Sub Run()
            ' Every guard must still hold when Run executes: the form is alive, the same chat
            ' control is present, its Tag still equals ChatId, and the generation is unchanged.
            ' For example, if Generation was captured as 5 but _workContextGeneration has since
            ' become 6, Content is dropped. Interlocked.Read gives an atomic 64-bit read of the
            ' shared counter.
            If Not Owner.IsDisposed AndAlso Not Owner.Disposing AndAlso
               Owner.aiChat IsNot Nothing AndAlso
               Not Owner.aiChat.IsDisposed AndAlso
               ReferenceEquals(Chat, Owner.aiChat) AndAlso
               String.Equals(ChatId, TryCast(Owner.aiChat.Tag, String), StringComparison.Ordinal) AndAlso
               Generation = Interlocked.Read(Owner._workContextGeneration) Then
                Owner.SelectStandaloneContextFromComposer(Content)
            End If
        End Sub
    End Class

    Friend NotInheritable Class ViewParameterCaptureClosure
        Public Snapshot As BridgitWorkContextSnapshot
        Public ContextId As String
        Public Token As CancellationToken
        Public Owner As BridgeIt_Form

        ''' <summary>
        ''' Returns Nothing unless the published capture is the one that produced Snapshot, is still
        ''' current, and its weakly held owner for ContextId is still a live VDMMain.
        ''' </summary>
        Friend Function CaptureSession() As BridgitViewParameterToolSession
            ' The check closure pins the capture seen now, so its IsCurrent later tests this
            ' specific capture rather than whatever the form holds at that time.
            Dim check As New ViewParameterCheckClosure()
            check.Parent = Me
            check.Capture = Owner._workContextCapture
            Dim target As Form = Nothing
            ' OrElse short-circuits, so the Owners(ContextId) indexer is reached only after
            ' ContainsKey has succeeded.
            If check.Capture Is Nothing OrElse
               Not ReferenceEquals(check.Capture.Snapshot, Snapshot) OrElse
               Not Owner.IsWorkContextCaptureCurrent(check.Capture) OrElse
               Not check.Capture.Owners.ContainsKey(ContextId) OrElse
               Not check.Capture.Owners(ContextId).TryGetTarget(target) OrElse
               Not TypeOf target Is VDMMain Then
                Return Nothing
            End If
            ' check.IsCurrent is passed as a delegate, so the VDMMain side can re-test currency
            ' and cancellation while the session is in use.
            Return DirectCast(target, VDMMain).CaptureBridgitViewParameterTools(AddressOf check.IsCurrent)
        End Function
    End Class

    Friend NotInheritable Class ViewParameterCheckClosure
        Public Parent As ViewParameterCaptureClosure
        Public Capture As WorkContextCapture

        Friend Function IsCurrent() As Boolean
            ' Becomes False as soon as the capture is superseded or the token is cancelled,
            ' whichever comes first.
            Return Parent.Owner.IsWorkContextCaptureCurrent(Capture) AndAlso Not Parent.Token.IsCancellationRequested
        End Function
    End Class

    Friend NotInheritable Class ViewParameterResultClosure
        Public Snapshot As BridgitWorkContextSnapshot
        Public UserRequest As String
        Public RequiresUserAction As Boolean
        Public ResultText As String
        Public Owner As BridgeIt_Form

        ''' <summary>
        ''' Returns an already-completed False task when the chat control is gone, the snapshot is
        ''' stale, or the chat has switched to another id. Only otherwise is the result pushed to
        ''' the web view.
        ''' </summary>
        Friend Function Notify() As Task(Of Boolean)
            If Owner.aiChat Is Nothing OrElse Owner.aiChat.IsDisposed OrElse
               Not Snapshot.IsCurrent.Invoke() OrElse
               Not String.Equals(TryCast(Owner.aiChat.Tag, String), Snapshot.SourceChatId, StringComparison.Ordinal) Then
                Return Task.FromResult(False)
            End If

            Return AiChatWebViewEnhancements.NotifyReportBuilderVoiceWorkflowResultAsync(Owner.aiChat,
                New ReportBuilderVoiceWorkflowContextUpdate With {
                    .ChatId = Snapshot.SourceChatId,
                    .UserRequest = UserRequest,
                    .RunId = Snapshot.RequestId,
                    .Disposition = If(RequiresUserAction, "needs_user_input", "completed"),
                    .StatusKind = "view_parameters_result",
                    .StatusMessage = ResultText,
                    .ResultText = ResultText,
                    .RequiresUserAction = RequiresUserAction,
                    .UpdatedAtUtc = Date.UtcNow
                })
        End Function
    End Class

    Friend NotInheritable Class WorkContextSaveClosure
        Public Question As String
        Public Save As WorkContextSave
        Public Owner As BridgeIt_Form

        Friend Function NotifySaveQuestion() As Task
            Return Owner.NotifyWorkContextSaveQuestionAsync(Question)
        End Function

        Friend Function MatchesContext(item As BridgitWorkContext) As Boolean
            ' Because of Option Compare Text, this = comparison ignores case.
            Return item.Id = Save.ContextId
        End Function
    End Class

    ''' <summary>
    ''' Marshals a callback's outcome into a TaskCompletionSource, routing a value, a cancellation
    ''' or an exception into the task. The Try* setters do not throw if the task was already
    ''' completed elsewhere.
    ''' </summary>
    Friend NotInheritable Class UiInvokeClosure(Of T)
        Public Token As CancellationToken
        Public Completion As TaskCompletionSource(Of T)
        Public Callback As Func(Of T)

        Friend Sub Run()
            Try
                ' Cancellation is checked only before the callback starts; a callback that is
                ' already running is not interrupted.
                If Token.IsCancellationRequested Then
                    Completion.TrySetCanceled(Token)
                    Return
                End If
                Completion.TrySetResult(Callback.Invoke())
            Catch ex As Exception
                Completion.TrySetException(ex)
            End Try
        End Sub
    End Class

    Friend NotInheritable Class WorkContextCaptureClosure
        Public Token As CancellationToken
        Public SourceChatId As String
        Public Owner As BridgeIt_Form

        ''' <summary>
        ''' Copies Token and SourceChatId but not Owner, which the caller must set.
        ''' </summary>
        Public Sub New(other As WorkContextCaptureClosure)
            If other IsNot Nothing Then
                Token = other.Token
                SourceChatId = other.SourceChatId
            End If
        End Sub

        Friend Function CaptureSnapshot() As BridgitWorkContextSnapshot
            ' The state object outlives this call, because ForwardAsync and IsCurrent are handed
            ' out as delegates that read its Files and Capture later.
            Dim state As New CaptureStateClosure(Nothing)
            state.Parent = Me

            ' Returns Nothing when cancelled, when there is no chat control, or when the chat's
            ' Tag no longer matches the chat this capture was requested for.
            If Token.IsCancellationRequested OrElse
               Owner.aiChat Is Nothing OrElse
               Not String.Equals(SourceChatId, TryCast(Owner.aiChat.Tag, String), StringComparison.Ordinal) Then
                Return Nothing
            End If

            ' A pending designer save is kept only if it belongs to the same chat and its opener
            ' still reports current. Any other save is discarded.
            Dim save = Owner._workContextSave
            If save IsNot Nothing Then
                If Not String.Equals(save.SourceChatId, SourceChatId, StringComparison.Ordinal) OrElse
                   Not save.Opener.IsCurrent.Invoke() Then
                    save = Nothing
                End If
            End If
            Owner.CancelPendingWorkContext()
            ' The kept save is written back after CancelPendingWorkContext, so it holds here
            ' regardless of what the cancel call did to the field.
            Owner._workContextSave = save

            ' Null-conditionals make an empty history yield Nothing for the message, its files and
            ' the request text, rather than throwing.
            Dim lastUserMessage As BlazorChatMessage = Owner.aiChat.SaveMessages()?.LastOrDefault(Function(message) message.Role = ChatMessageRole.User)
            state.Files = lastUserMessage?.Files?.ToList()
            ' The forward delegate resends a request as the user, reattaching the files from that
            ' last user message.
            Owner._workContextForward = AddressOf state.ForwardAsync
            ' The generation is captured at this moment so later currency checks can detect a
            ' newer capture. RequestId is a fresh GUID in "N" format, which is 32 hex digits with
            ' no dashes.
            state.Capture = New WorkContextCapture With {
                .Generation = Interlocked.Read(Owner._workContextGeneration),
                .SourceOwner = Owner.CurrentWorkContextOwner(),
                .SourceKind = Owner._standaloneContextType,
                .Token = Token,
                .SourceRequestText = lastUserMessage?.Content,
                .SourceRequestTimestamp = BridgitChatMessageTimestamps.GetTimestampUtc(lastUserMessage),
                .Snapshot = New BridgitWorkContextSnapshot With {
                    .SourceChatId = SourceChatId,
                    .RequestId = Guid.NewGuid().ToString("N"),
                    .FollowActiveVoice = AiChatWebViewEnhancements.HasActiveVoiceConversation(Owner.aiChat)
                }
            }

            ' The host form is always the first entry, labelled General Chat. Open forms are then
            ' tested in order and the first matching TypeOf branch wins; disposed or unrecognised
            ' forms are skipped.
            Dim entries As New List(Of Tuple(Of Form, BridgitChatType, String)) From {
                Tuple.Create(Of Form, BridgitChatType, String)(Owner, BridgitChatType.Bridgit, "General Chat")
            }
            For Each openForm As Form In Application.OpenForms
                If Not openForm.IsDisposed AndAlso Not openForm.Disposing Then
                    If TypeOf openForm Is VDMMain Then
                        entries.Add(Tuple.Create(Of Form, BridgitChatType, String)(openForm, BridgitChatType.ReportBuilder, "Query Building"))
                    ElseIf TypeOf openForm Is FinishedReportingViewer Then
                        entries.Add(Tuple.Create(Of Form, BridgitChatType, String)(openForm, BridgitChatType.FRViewer, "Finished Report Viewer"))
                    ElseIf TypeOf openForm Is VisualizeViewer Then
                        entries.Add(Tuple.Create(Of Form, BridgitChatType, String)(openForm, BridgitChatType.VizViewer, "Visualize Viewer"))
                    ElseIf TypeOf openForm Is FinishedReporting Then
                        entries.Add(Tuple.Create(Of Form, BridgitChatType, String)(openForm, BridgitChatType.FRDesigner, "Finished Reports Designer"))
                    ElseIf TypeOf openForm Is Visualize Then
                        entries.Add(Tuple.Create(Of Form, BridgitChatType, String)(openForm, BridgitChatType.VizDesigner, "Visualize Designer"))
                    End If
                End If
            Next

            Dim entryClosure As ContextOwnerClosure = Nothing
            For Each entry In entries
                ' A fresh closure per iteration gives each entry its own delegate target. The
                ' copied Entry is overwritten on the next line.
                entryClosure = New ContextOwnerClosure(entryClosure)
                entryClosure.Entry = entry
                ' GetValue creates a WorkContextIdentity on the first sight of a form and returns
                ' the same one afterwards, so a form keeps a stable id across captures.
                Dim contextId = Owner._workContextIds.GetValue(entryClosure.Entry.Item1, Function(key) New WorkContextIdentity()).Id
                Dim sameKindCount = entries.Where(AddressOf entryClosure.MatchesKind).Count()
                ' MatchesKind and MatchesSameKind apply the same test. With two VDMMain windows,
                ' sameKindCount is 2 and positions are 1 and 2, giving the labels "Query Building
                ' 1" and "Query Building 2". A lone one stays "Query Building" with no number.
                Dim position = entries.Where(AddressOf entryClosure.MatchesSameKind).ToList().IndexOf(entryClosure.Entry) + 1
                ' A weak reference lets the capture find the form later without keeping a closed
                ' form alive.
                state.Capture.Owners(contextId) = New WeakReference(Of Form)(entryClosure.Entry.Item1)
                ' HasQuery stays Nothing for non-VDMMain forms. IsCurrent is True only for the
                ' entry whose kind and form both match the chat's source.
                state.Capture.Snapshot.Contexts.Add(New BridgitWorkContext With {
                    .Id = contextId,
                    .Kind = entryClosure.Entry.Item2,
                    .HasQuery = If(TypeOf entryClosure.Entry.Item1 Is VDMMain, DirectCast(entryClosure.Entry.Item1, VDMMain).HasBridgitSourceQuery(), CType(Nothing, Boolean?)),
                    .SupportsViewParameters = TypeOf entryClosure.Entry.Item1 Is VDMMain AndAlso DirectCast(entryClosure.Entry.Item1, VDMMain).CanUseBridgitViewParameterTools(),
                    .Label = entryClosure.Entry.Item3 & If(sameKindCount > 1, " " & position.ToString(), ""),
                    .IsCurrent = entryClosure.Entry.Item2 = state.Capture.SourceKind AndAlso ReferenceEquals(entryClosure.Entry.Item1, state.Capture.SourceOwner)
                })
            Next

            ' Adds virtual, open-on-demand contexts only for designer kinds that have no open
            ' window. Each VDMMain that can supply an opener contributes one such context.
            Dim designerClosure As DesignerKindClosure = Nothing
            For Each kind As BridgitChatType In New BridgitChatType() {BridgitChatType.FRDesigner, BridgitChatType.VizDesigner}
                designerClosure = New DesignerKindClosure(designerClosure)
                designerClosure.Kind = kind
                If Not state.Capture.Snapshot.Contexts.Any(AddressOf designerClosure.MatchesKind) Then
                    For Each query In entries.Select(Function(item) item.Item1).OfType(Of VDMMain)()
                        Dim opener As BridgitNativeDesignerOpener = Nothing
                        Try
                            opener = If(designerClosure.Kind = BridgitChatType.FRDesigner, query.CaptureBridgitFinishedReportOpener(), query.CaptureBridgitVisualizeOpener())
                        Catch ex As Exception
                            ' An opener failure is logged by exception type only, and that query
                            ' is skipped rather than aborting the whole capture.
                            BridgitChatLogger.LogEvent(SourceChatId, "work_context.opener_unavailable", New With {.ExceptionType = ex.GetType().Name}, "", "")
                        End Try
                        If opener IsNot Nothing Then
                            ' The key suffixes the query's id; for example, id "abc" becomes
                            ' "abc-fr" or "abc-viz", while SourceQueryContextId keeps "abc" to
                            ' link back to the query.
                            Dim key = Owner._workContextIds.GetValue(query, Function(target) New WorkContextIdentity()).Id & If(designerClosure.Kind = BridgitChatType.FRDesigner, "-fr", "-viz")
                            state.Capture.Owners(key) = New WeakReference(Of Form)(query)
                            state.Capture.Openers(key) = opener
                            state.Capture.Snapshot.Contexts.Add(New BridgitWorkContext With {
                                .Id = key,
                                .Kind = designerClosure.Kind,
                                .Label = If(designerClosure.Kind = BridgitChatType.FRDesigner, "Finished Reports Designer", "Visualize Designer"),
                                .RequiresOpen = True,
                                .SourceQueryContextId = Owner._workContextIds.GetValue(query, Function(target) New WorkContextIdentity()).Id,
                                .RequiresSave = opener.RequiresSave
                            })
                        End If
                    Next
                End If
            Next

            ' A saved selection survives only if this capture still offers an opener under its id.
            ' If that designer is now open, no opener is captured and the save is cleared.
            If save IsNot Nothing AndAlso state.Capture.Openers.ContainsKey(save.ContextId) Then
                state.Capture.Snapshot.PendingContextId = save.ContextId
                state.Capture.Snapshot.PendingOriginalRequest = save.OriginalRequest
            Else
                Owner._workContextSave = Nothing
            End If
            Owner._workContextCapture = state.Capture
            ' IsCurrent is bound to state, so it tracks this capture for as long as the snapshot
            ' is held.
            state.Capture.Snapshot.IsCurrent = AddressOf state.IsCurrent
            ' Cancelling the token cancels the pending work context. If the token is already
            ' cancelled, Register runs the callback immediately.
            Owner._workContextCancellation = Token.Register(Sub() Owner.CancelPendingWorkContext())
            Return state.Capture.Snapshot
        End Function
    End Class

    Friend NotInheritable Class CaptureStateClosure
        Public Files As List(Of AIChatUploadFileInfo)
        Public Parent As WorkContextCaptureClosure
        Public Capture As WorkContextCapture

        Public Sub New(other As CaptureStateClosure)
            If other IsNot Nothing Then
                Files = other.Files
                Capture = other.Capture
            End If
        End Sub

        Friend Function ForwardAsync(request As String) As Task
            ' Sends through Parent.Owner.aiChat at call time, not through the control that existed
            ' at capture time.
            Return Parent.Owner.aiChat.SendMessage(request, ChatRole.User, Files)
        End Function

        Friend Function IsCurrent() As Boolean
            Return Parent.Owner.IsWorkContextCaptureCurrent(Capture)
        End Function
    End Class

    Friend NotInheritable Class ContextOwnerClosure
        Public Entry As Tuple(Of Form, BridgitChatType, String)

        ''' <summary>
        ''' The copied Entry is replaced by the caller before either predicate is used.
        ''' </summary>
        Public Sub New(other As ContextOwnerClosure)
            If other IsNot Nothing Then
                Entry = other.Entry
            End If
        End Sub

        Friend Function MatchesKind(item As Tuple(Of Form, BridgitChatType, String)) As Boolean
            Return item.Item2 = Entry.Item2
        End Function

        Friend Function MatchesSameKind(item As Tuple(Of Form, BridgitChatType, String)) As Boolean
            Return item.Item2 = Entry.Item2
        End Function
    End Class

    Friend NotInheritable Class DesignerKindClosure
        Public Kind As BridgitChatType

        Public Sub New(other As DesignerKindClosure)
            If other IsNot Nothing Then
                Kind = other.Kind
            End If
        End Sub

        Friend Function MatchesKind(item As BridgitWorkContext) As Boolean
            Return item.Kind = Kind
        End Function
    End Class

    Friend NotInheritable Class WorkContextSelectionClosure
        Public Token As CancellationToken
        Public Snapshot As BridgitWorkContextSnapshot
        Public ContextId As String
        Public OriginalRequest As String
        Public Owner As BridgeIt_Form

        ''' <summary>
        ''' Validates the selection against the published capture, then records either a pending
        ''' designer save, a pending work context, or both. Returns False on any stale, missing,
        ''' already-current or disposed target.
        ''' </summary>
        Friend Function TrySelect() As Boolean
            Dim capture = Owner._workContextCapture
            If Token.IsCancellationRequested OrElse
               capture Is Nothing OrElse
               Not ReferenceEquals(capture.Snapshot, Snapshot) OrElse
               Not Owner.IsWorkContextCaptureCurrent(capture) OrElse
               Owner._workContextForward Is Nothing Then
                Return False
            End If

            Dim context = Snapshot.Contexts.FirstOrDefault(AddressOf MatchesId)
            Dim target As Form = Nothing
            Dim reference As WeakReference(Of Form) = Nothing
            ' Choosing the context that is already current is refused, as is one whose weakly held
            ' form has been collected or is disposing.
            If context Is Nothing OrElse context.IsCurrent OrElse
               Not capture.Owners.TryGetValue(ContextId, reference) OrElse
               Not reference.TryGetTarget(target) OrElse
               target.IsDisposed OrElse target.Disposing Then
                Return False
            End If

            If context.RequiresOpen Then
                If Not capture.Openers.ContainsKey(ContextId) OrElse
                   Not Owner.CanActivateStandaloneContextKey("pending-" & ContextId, False, Snapshot.SourceChatId, capture.SourceRequestText) Then
                    Return False
                End If
                If context.RequiresSave Then
                    Owner._workContextSave = New WorkContextSave With {
                        .SourceChatId = Snapshot.SourceChatId,
                        .ContextId = ContextId,
                        .OriginalRequest = OriginalRequest,
                        .Opener = capture.Openers(ContextId)
                    }
                    ' When a save is required and no view file was requested, only the save is
                    ' recorded and True is returned without creating a pending work context.
                    If String.IsNullOrWhiteSpace(Snapshot.RequestedViewFileName) Then
                        Return True
                    End If
                End If
            ElseIf Not Owner.CanActivateStandaloneContext(context.Kind, target, False, Snapshot.SourceChatId, capture.SourceRequestText) Then
                Return False
            End If

            ' A leftover save for a different context is dropped; this <> comparison ignores case
            ' under Option Compare Text.
            If Owner._workContextSave IsNot Nothing AndAlso Owner._workContextSave.ContextId <> ContextId Then
                Owner._workContextSave = Nothing
            End If
            ' The pending record carries the forward delegate captured with the snapshot, so
            ' dispatch resends the original request with the original files.
            Owner._pendingWorkContext = New PendingWorkContext With {
                .Capture = capture,
                .Context = context,
                .OriginalRequest = OriginalRequest,
                .ViewFileName = Snapshot.RequestedViewFileName,
                .Forward = Owner._workContextForward
            }
            Return True
        End Function

        Friend Function MatchesId(item As BridgitWorkContext) As Boolean
            Return String.Equals(item.Id, ContextId, StringComparison.Ordinal)
        End Function
    End Class

    Friend NotInheritable Class ClearPendingClosure
        Public Generation As Long
        Public Owner As BridgeIt_Form

        Friend Sub ClearPending()
            ' Passes the generation captured at scheduling time, so the owner can match it against
            ' the current one.
            Owner.ClearPendingWorkContext(Generation)
        End Sub
    End Class

    Friend NotInheritable Class PendingDispatchClosure
        Public Request As String
        Public Pending As PendingWorkContext
        Public Owner As BridgeIt_Form

        Friend Function DispatchAsync() As Task
            Return Owner.DispatchPendingWorkContextAsync(Request)
        End Function

        Friend Function IsCurrent() As Boolean
            ' Tracks the capture stored in the pending record, not the one currently published.
            Return Owner.IsWorkContextCaptureCurrent(Pending.Capture)
        End Function

        Friend Function IsOtherMessage(message As BlazorChatMessage) As Boolean
            ' True for each message whose Content differs from Request under an ordinal,
            ' case-sensitive comparison.
            Return Not String.Equals(message.Content, Request, StringComparison.Ordinal)
        End Function
    End Class

    Partial Friend NotInheritable Class MessageClosure
        Public Text As String
        Public Message As BlazorChatMessage
    End Class

End Class
