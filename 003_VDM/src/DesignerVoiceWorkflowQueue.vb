' Serializes voice-originated requests for Designer chats (FRDesigner and VizDesigner only) so
' each chat runs one request at a time. Callers Enqueue a ticket and then call StartAsync. A
' per-chat pump dispatches the head ticket only while no turn or delivery hold is active.
' BeginTurn and HoldChatDelivery leases raise the activity counters, and disposing a lease lowers
' them, signals the pump and resumes it. Per-chat State is guarded by its own Gate, and the
' cross-chat ActiveByChat counts by ActivityGate. The only place both are held nests ActivityGate
' outside State.Gate. Option Compare Text makes plain = string comparisons case-insensitive.
Option Compare Text

Imports System.Collections.Concurrent
Imports System.Threading

Friend Module DesignerVoiceWorkflowQueue

	''' <summary>
	''' One queued request. Accepted is set when a turn with matching text begins or when context
	''' routing accepts it, and IsCurrent decides whether it may still be dispatched or notified.
	''' </summary>
	Friend Class Ticket
		Friend ReadOnly Id As String = Guid.NewGuid().ToString("N")
		Friend Property Accepted As Boolean
		Friend Property WasQueued As Boolean
		Friend Property RequestText As String
		Friend Property UserRequest As String
		Friend Property Owner As Object
		Friend Property ContextRouted As Boolean
		Friend Property Dispatch As Func(Of Task)
		Friend Property IsCurrent As Func(Of Boolean)
		Friend Property Notify As Func(Of String, String, Task)
	End Class

	''' <summary>
	''' Per-chat queue state; every member is read and written under Gate.
	''' </summary>
	Private Class State
		Friend ReadOnly Gate As New Object()
		Friend ReadOnly Pending As New Queue(Of Ticket)()
		''' <summary>
		''' Descriptions of accepted tickets, kept after they leave Pending so RequestDescription
		''' can still answer; trimmed to 32 entries.
		''' </summary>
		Friend ReadOnly CompletedDescriptions As New Dictionary(Of String, String)(StringComparer.Ordinal)
		''' <summary>
		''' Count of open turn and hold leases for this chat; the pump will not dispatch while it is
		''' above zero.
		''' </summary>
		Friend Property ActiveTurns As Integer
		Friend Property Running As Boolean
		Friend Property Removed As Boolean
		Friend Property Current As Ticket
		''' <summary>
		''' Replaced on every Signal, so a waiter holds the task for one change only; asynchronous
		''' continuations keep woken waiters from running inside the Gate lock.
		''' </summary>
		Friend Property Changed As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
	End Class

	''' <summary>
	''' Tail is the completion task of the most recent caller to enter, forming a per-chat chain of
	''' waiters.
	''' </summary>
	Private Class ChatRequestState
		Friend ReadOnly Gate As New Object()
		Friend Tail As Task = Task.CompletedTask
	End Class

	''' <summary>
	''' Disposing completes this lease's task, which releases the next caller chained behind it;
	''' repeated disposal is harmless because TrySetResult ignores later calls.
	''' </summary>
	Private Class ChatRequestLease
		Implements IDisposable
		Friend ReadOnly Completion As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
		Public Sub Dispose() Implements IDisposable.Dispose
			Completion.TrySetResult(True)
		End Sub
	End Class

	''' <summary>
	''' Undoes one BeginActivity: lowers ActiveTurns and the chat's ActiveByChat count, then tries
	''' to restart the pump.
	''' </summary>
	Private Class TurnLease
		Implements IDisposable
		Private ReadOnly ChatId As String
		Private ReadOnly State As State
		Private Disposed As Integer
		Friend Sub New(ByVal leaseChatId As String, ByVal leaseState As State)
			Me.ChatId = leaseChatId
			Me.State = leaseState
		End Sub
		Public Sub Dispose() Implements IDisposable.Dispose
			' Interlocked.Exchange makes a second Dispose a no-op, so the counters are never
			' decremented twice for one lease.
			If Interlocked.Exchange(Disposed, 1) <> 0 Then Return
			SyncLock State.Gate
				State.ActiveTurns -= 1
				' Wakes a pump that is waiting for ActiveTurns to drop.
				Signal(State)
			End SyncLock
			SyncLock ActivityGate
				Dim count As Integer
				If ActiveByChat.TryGetValue(ChatId, count) Then
					If count <= 1 Then
						ActiveByChat.Remove(ChatId)
					Else
						ActiveByChat(ChatId) = count - 1
					End If
				End If
			End SyncLock
			' Called after both locks are released, so a pump left stopped while turns were active
			' (for example after a not-accepted dispatch) gets another attempt.
			ResumePending(ChatId)
		End Sub
	End Class

	Private ReadOnly RequestQueues As New ConcurrentDictionary(Of String, ChatRequestState)(StringComparer.Ordinal)

	Private ReadOnly States As New ConcurrentDictionary(Of String, State)(StringComparer.Ordinal)
	Private ReadOnly ActivityGate As New Object()
	Private ReadOnly ActiveByChat As New Dictionary(Of String, Integer)(StringComparer.Ordinal)

	''' <summary>
	''' Returns a lease that the caller must dispose to let the next request for the same chat
	''' proceed; returns Nothing for non-Designer chat types. Entry order follows the order in which
	''' callers swap the Tail.
	''' </summary>
	Friend Async Function EnterChatRequestAsync(ByVal chatId As String, ByVal chatType As BridgitChatType, ByVal cancellationToken As Threading.CancellationToken) As Task(Of IDisposable)
		If chatType <> BridgitChatType.FRDesigner AndAlso chatType <> BridgitChatType.VizDesigner Then Return Nothing
		Dim chatRequest = RequestQueues.GetOrAdd(chatId, Function(unused) New ChatRequestState())
		Dim lease As New ChatRequestLease()
		Dim previous As Task
		' Swapping Tail under the lock chains each caller behind exactly one predecessor, even
		' with concurrent entries.
		SyncLock chatRequest.Gate
			previous = chatRequest.Tail
			chatRequest.Tail = lease.Completion.Task
		End SyncLock
		Try
			Await previous.WaitAsync(cancellationToken).ConfigureAwait(False)
			cancellationToken.ThrowIfCancellationRequested()
			Return lease
		Catch
			' On cancellation or failure this caller still occupies a link in the chain, so its
			' lease is released only after the predecessor finishes; releasing it at once would
			' let later callers overtake the predecessor.
			previous.ContinueWith(Sub(unused) lease.Dispose(), TaskScheduler.Default)
			Throw
		End Try
	End Function

	''' <summary>
	''' Installs a fresh source before completing the old one, so a woken waiter that loops back
	''' reads the new task rather than the completed one.
	''' </summary>
	Private Sub Signal(ByVal state As State)
		Dim changed = state.Changed
		state.Changed = New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
		changed.TrySetResult(True)
	End Sub

	''' <summary>
	''' Always appends the ticket but does not start processing; StartAsync must follow.
	''' </summary>
	Friend Function Enqueue(ByVal chatId As String,
													ByVal requestText As String,
													ByVal dispatch As Func(Of Task),
													ByVal isCurrent As Func(Of Boolean),
													ByVal notify As Func(Of String, String, Task)) As Ticket
		Dim state = States.GetOrAdd(chatId, Function(unused) New State())
		Dim ticket As New Ticket With {
			.RequestText = requestText,
			.Dispatch = dispatch,
			.IsCurrent = isCurrent,
			.Notify = notify
		}
		SyncLock state.Gate
			' Marks the ticket queued when anything is running, active or already pending; e.g.
			' one pending ticket and an idle chat still gives WasQueued = True.
			ticket.WasQueued = state.Running OrElse state.ActiveTurns > 0 OrElse state.Pending.Count > 0
			state.Pending.Enqueue(ticket)
		End SyncLock
		BridgitChatLogger.LogEvent(chatId, "designer.voice_request_queued", New With {.requestId = ticket.Id, .queued = ticket.WasQueued}, "", "")
		Return ticket
	End Function

	''' <summary>
	''' Sends the "queued" notice first when needed, then starts the pump if it is idle.
	''' </summary>
	Friend Async Function StartAsync(ByVal chatId As String, ByVal ticket As Ticket) As Task
		If ticket.WasQueued Then
			Await NotifyAsync(ticket, "queued", "Your follow-up is queued and will run after the current request finishes.").ConfigureAwait(False)
		End If
		ResumePending(chatId)
	End Function

	''' <summary>
	''' Starts at most one pump per chat. Running is set under the lock before the pump is launched,
	''' so concurrent callers cannot start a second one.
	''' </summary>
	Friend Sub ResumePending(ByVal chatId As String)
		Dim state As State = Nothing
		If Not States.TryGetValue(chatId, state) Then Return
		SyncLock state.Gate
			If state.Running OrElse state.Removed OrElse state.Pending.Count = 0 Then Return
			state.Running = True
		End SyncLock
		' Not awaited; PumpAsync yields immediately, so this returns without running the loop
		' inline.
		PumpAsync(chatId, state)
	End Sub

	''' <summary>
	''' Notifications go out only while the ticket is current, and any exception from IsCurrent or
	''' Notify is swallowed so notices never affect queue state.
	''' </summary>
	Private Async Function NotifyAsync(ByVal ticket As Ticket, ByVal status As String, ByVal message As String) As Task
		Try
			If ticket.IsCurrent.Invoke() Then
				Await ticket.Notify.Invoke(status, message).ConfigureAwait(False)
			End If
		Catch
		End Try
	End Function

	''' <summary>
	''' Processes Pending head-first until the queue empties, the state is removed, or a ticket
	''' cannot proceed. A ticket leaves the queue only once it has been accepted.
	''' </summary>
	Private Async Function PumpAsync(ByVal chatId As String, ByVal state As State) As Task
		Dim active As Ticket = Nothing
		Dim dispatchException As Exception = Nothing
		Dim failedTicket As Ticket = Nothing
		Dim released As Boolean = False
		' Lets the caller of ResumePending return before the first loop pass runs.
		Await Task.Yield()
		Try
			Do
				Dim waitTask As Task = Nothing
				active = Nothing
				SyncLock state.Gate
					If state.Removed OrElse state.Pending.Count = 0 Then
						state.Running = False
						state.Current = Nothing
						released = True
						Exit Do
					End If
					' With turns active, the pump waits for the next Signal and then re-evaluates
					' from the top.
					If state.ActiveTurns > 0 Then
						waitTask = state.Changed.Task
					Else
						active = state.Pending.Peek()
					End If
				End SyncLock
				If waitTask IsNot Nothing Then
					Await waitTask.ConfigureAwait(False)
					Continue Do
				End If
				' A non-current ticket stops the pump and stays queued. Only when its Owner is a
				' disposed Control are that owner's tickets purged so the loop can continue.
				If Not active.IsCurrent.Invoke() Then
					Dim control = TryCast(active.Owner, Control)
					If control Is Nothing OrElse Not control.IsDisposed Then Exit Do
					RemoveOwner(chatId, active.Owner)
					Continue Do
				End If
				' After a 100 ms pause, currency and active turns are checked again, because
				' either may have changed during the wait.
				Await Task.Delay(100).ConfigureAwait(False)
				If Not active.IsCurrent.Invoke() Then Exit Do
				SyncLock state.Gate
					If state.Removed Then Exit Do
					' Continue Do jumps back to the top, which waits on Changed while turns remain
					' active.
					If state.ActiveTurns > 0 Then Continue Do
				End SyncLock
				Await active.Dispatch.Invoke().ConfigureAwait(False)
				' Dispatch completed but no turn or routing marked the ticket Accepted. The ticket
				' stays at the head, and the pump stops until a TurnLease disposal calls
				' ResumePending.
				If Not active.Accepted Then
					BridgitChatLogger.LogEvent(chatId, "designer.voice_dispatch_not_accepted", New With {.requestId = active.Id}, "", "")
					Await NotifyAsync(active, "dispatch_pending", "Your request is retained, but the chat has not accepted it yet. It will retry when the current chat response finishes.").ConfigureAwait(False)
					Exit Do
				End If
				SyncLock state.Gate
					If state.Removed Then Exit Do
					state.CompletedDescriptions(active.Id) = If(active.UserRequest, active.RequestText)
					' Removes the first key the dictionary enumerates until at most 32 remain.
					Do While state.CompletedDescriptions.Count > 32
						state.CompletedDescriptions.Remove(state.CompletedDescriptions.Keys.First())
					Loop
					' Dequeues only when the head is still this ticket, since Remove or
					' RemoveOwner may have changed the queue during dispatch.
					If state.Pending.Count > 0 AndAlso ReferenceEquals(state.Pending.Peek(), active) Then state.Pending.Dequeue()
					state.Current = Nothing
				End SyncLock
				BridgitChatLogger.LogEvent(chatId, "designer.voice_dispatch_finished", New With {.requestId = active.Id}, "", "")
			Loop
		Catch ex As OperationCanceledException
			Remove(chatId)
		Catch ex As Exception
			dispatchException = ex
			' Current is the ticket last claimed through ClaimDispatch. It is dequeued only when
			' already accepted; an unaccepted one stays queued for a later attempt.
			failedTicket = state.Current
			If failedTicket IsNot Nothing AndAlso failedTicket.Accepted Then
				SyncLock state.Gate
					If state.Pending.Count > 0 AndAlso ReferenceEquals(state.Pending.Peek(), failedTicket) Then state.Pending.Dequeue()
				End SyncLock
			End If
		Finally
			' Clears Running on every exit path not already handled inside the loop, so
			' ResumePending can start a new pump.
			SyncLock state.Gate
				If Not released Then
					state.Running = False
					state.Current = Nothing
				End If
			End SyncLock
		End Try
		' Logging and notification happen after the locks and the Finally, so a slow Notify cannot
		' hold the Gate.
		If dispatchException IsNot Nothing Then
			BridgitChatLogger.LogEvent(chatId, "designer.voice_dispatch_failed", New With {.requestId = If(failedTicket IsNot Nothing, failedTicket.Id, Nothing), .exception = dispatchException.GetType().Name}, "", "")
			If failedTicket IsNot Nothing Then
				Await NotifyAsync(failedTicket, "dispatch_failed", "I couldn't confirm the request's final delivery. Check the Designer before retrying.").ConfigureAwait(False)
			End If
		End If
	End Function

	''' <summary>
	''' Opens a chat turn; if its text equals the claimed ticket's text, that ticket becomes
	''' Accepted.
	''' </summary>
	Friend Function BeginTurn(ByVal chatId As String, ByVal chatType As BridgitChatType, ByVal requestText As String) As IDisposable
		Return BeginActivity(chatId, chatType, requestText, True)
	End Function

	''' <summary>
	''' Blocks dispatch for the chat like a turn, but never accepts a ticket.
	''' </summary>
	Friend Function HoldChatDelivery(ByVal chatId As String, ByVal chatType As BridgitChatType) As IDisposable
		Return BeginActivity(chatId, chatType, Nothing, False)
	End Function

	''' <summary>
	''' Returns Nothing for non-Designer chats; otherwise the returned TurnLease must be disposed
	''' exactly once to undo both counters.
	''' </summary>
	Private Function BeginActivity(ByVal chatId As String,
								   ByVal chatType As BridgitChatType,
								   ByVal requestText As String,
								   ByVal acceptVoiceTicket As Boolean) As IDisposable
		If chatType <> BridgitChatType.FRDesigner AndAlso chatType <> BridgitChatType.VizDesigner Then Return Nothing
		Dim state = States.GetOrAdd(chatId, Function(unused) New State())
		Dim ticketToNotify As Ticket = Nothing
		SyncLock ActivityGate
			Dim count As Integer
			ActiveByChat.TryGetValue(chatId, count)
			ActiveByChat(chatId) = count + 1
		End SyncLock
		SyncLock state.Gate
			state.ActiveTurns += 1
			' The = here follows Option Compare Text, so a turn text differing only in letter case
			' still accepts the ticket.
			If acceptVoiceTicket AndAlso state.Current IsNot Nothing AndAlso state.Current.RequestText = requestText Then ticketToNotify = state.Current
			If ticketToNotify IsNot Nothing Then ticketToNotify.Accepted = True
		End SyncLock
		If ticketToNotify IsNot Nothing Then
			BridgitChatLogger.LogEvent(chatId, "designer.voice_request_processing", New With {.requestId = ticketToNotify.Id}, "", "")
			' Fire-and-forget; NotifyAsync cannot throw, so the unobserved task carries no
			' exception.
			NotifyAsync(ticketToNotify, "processing", "Bridgit is working on your Designer request.")
		End If
		Return New TurnLease(chatId, state)
	End Function

	''' <summary>
	''' True while any lease is open for the chat, or while a live pump still has pending tickets.
	''' </summary>
	Friend Function HasActiveWork(ByVal chatId As String) As Boolean
		If String.IsNullOrWhiteSpace(chatId) Then Return False
		SyncLock ActivityGate
			Dim count As Integer
			If ActiveByChat.TryGetValue(chatId, count) AndAlso count > 0 Then Return True
		End SyncLock
		Dim state As State = Nothing
		If Not States.TryGetValue(chatId, state) Then Return False
		SyncLock state.Gate
			Return Not state.Removed AndAlso state.Running AndAlso state.Pending.Count > 0
		End SyncLock
	End Function

	''' <summary>
	''' Returns the claimed head ticket only when the chat is idle apart from its running pump and
	''' the text matches ordinally. A ticket already accepted by a turn (not by routing) is refused,
	''' while a routed one is returned again.
	''' </summary>
	Private Function RoutingDispatch(ByVal chatId As String, ByVal requestText As String, ByVal accept As Boolean) As Ticket
		If String.IsNullOrWhiteSpace(chatId) OrElse String.IsNullOrWhiteSpace(requestText) Then Return Nothing
		Dim state As State = Nothing
		If Not States.TryGetValue(chatId, state) Then Return Nothing
		' ActivityGate is taken before State.Gate, the only nesting of the two locks in this
		' module.
		SyncLock ActivityGate
			Dim activeCount As Integer
			If ActiveByChat.TryGetValue(chatId, activeCount) AndAlso activeCount > 0 Then Return Nothing
			SyncLock state.Gate
				Dim ticket = state.Current
				' With accept False, exactly one ticket may be pending; e.g. a claimed head plus
				' one follow-up gives Count 2 and returns Nothing.
				If state.Removed OrElse Not state.Running OrElse state.ActiveTurns > 0 OrElse state.Pending.Count = 0 OrElse
				   (Not accept AndAlso state.Pending.Count <> 1) OrElse
				   ticket Is Nothing OrElse Not ReferenceEquals(state.Pending.Peek(), ticket) OrElse
				   Not String.Equals(ticket.RequestText, requestText, StringComparison.Ordinal) OrElse
				   (ticket.Accepted AndAlso Not ticket.ContextRouted) Then Return Nothing
				If accept Then
					ticket.Accepted = True
					ticket.ContextRouted = True
				End If
				Return ticket
			End SyncLock
		End SyncLock
	End Function

	''' <summary>
	''' Read-only check: unlike AcceptContextRouting, it never marks the ticket.
	''' </summary>
	Friend Function CanRouteCurrentDispatch(ByVal chatId As String, ByVal requestText As String) As Boolean
		Return RoutingDispatch(chatId, requestText, False) IsNot Nothing
	End Function

	''' <summary>
	''' Blocks a switch when the chat has active work, unless the routing comes from this same chat
	''' and its request is the routable current dispatch.
	''' </summary>
	Friend Function BlocksContextSwitch(ByVal chatId As String,
										ByVal routingSourceChatId As String,
										ByVal routingRequestText As String) As Boolean
		Return HasActiveWork(chatId) AndAlso
			   (Not String.Equals(chatId, routingSourceChatId, StringComparison.Ordinal) OrElse
				Not CanRouteCurrentDispatch(chatId, routingRequestText))
	End Function

	''' <summary>
	''' Marks the routed ticket Accepted and ContextRouted, so the pump dequeues it after dispatch.
	''' </summary>
	Friend Sub AcceptContextRouting(ByVal chatId As String, ByVal requestText As String)
		Dim ticket = RoutingDispatch(chatId, requestText, True)
		If ticket Is Nothing Then Return
		BridgitChatLogger.LogEvent(chatId, "designer.context_routing_accepted", New With {.requestId = ticket.Id}, "", "")
		NotifyAsync(ticket, "routing", "Your request was accepted by the context selector.")
	End Sub

	''' <summary>
	''' Lists chats with at least one open lease; a key is removed when its count drops to zero.
	''' </summary>
	Friend Function ActiveChatIds() As String()
		SyncLock ActivityGate
			Return ActiveByChat.Keys.ToArray()
		End SyncLock
	End Function

	''' <summary>
	''' Sets Current only for the head ticket of a live, idle chat; BeginActivity and routing
	''' compare against this Current.
	''' </summary>
	Friend Function ClaimDispatch(ByVal chatId As String, ByVal ticket As Ticket) As Boolean
		Dim state As State = Nothing
		If Not States.TryGetValue(chatId, state) Then Return False
		SyncLock state.Gate
			If state.Removed OrElse state.ActiveTurns > 0 OrElse state.Pending.Count = 0 OrElse
			   Not ReferenceEquals(state.Pending.Peek(), ticket) Then Return False
			state.Current = ticket
			Return True
		End SyncLock
	End Function

	Friend Function CurrentRequestId(ByVal chatId As String) As String
		Dim state As State = Nothing
		If Not States.TryGetValue(chatId, state) Then Return ""
		SyncLock state.Gate
			Return If(state.Current?.Id, "")
		End SyncLock
	End Function

	''' <summary>
	''' An accepted current ticket stays in Pending until dispatch finishes, so it is excluded; e.g.
	''' 3 pending with the head accepted gives 2.
	''' </summary>
	Friend Function PendingCount(ByVal chatId As String) As Integer
		Dim state As State = Nothing
		If Not States.TryGetValue(chatId, state) Then Return 0
		SyncLock state.Gate
			Return Math.Max(0, state.Pending.Count - If(state.Current IsNot Nothing AndAlso state.Current.Accepted, 1, 0))
		End SyncLock
	End Function

	''' <summary>
	''' Lists pending tickets in queue order, skipping completedRequestId. Only the accepted current
	''' ticket reports "processing"; all others report "queued".
	''' </summary>
	Friend Function VoiceContextSnapshot(ByVal chatId As String, Optional ByVal completedRequestId As String = Nothing) As Object()
		Dim state As State = Nothing
		If Not States.TryGetValue(chatId, state) Then Return Array.Empty(Of Object)()
		SyncLock state.Gate
			If state.Removed Then Return Array.Empty(Of Object)()
			Return state.Pending _
				.Where(Function(ticket) Not String.Equals(ticket.Id, completedRequestId, StringComparison.Ordinal)) _
				.Select(Function(ticket) CObj(New With {
					.requestId = ticket.Id,
					.requestText = If(ticket.UserRequest, ticket.RequestText),
					.status = If(Object.ReferenceEquals(state.Current, ticket) AndAlso ticket.Accepted, "processing", "queued")
				})) _
				.ToArray()
		End SyncLock
	End Function

	''' <summary>
	''' Looks in Pending first, then in the retained completed descriptions; returns an empty string
	''' when the id is found in neither.
	''' </summary>
	Friend Function RequestDescription(ByVal chatId As String, ByVal requestId As String) As String
		If String.IsNullOrWhiteSpace(requestId) Then Return ""
		Dim state As State = Nothing
		If Not States.TryGetValue(chatId, state) Then Return ""
		SyncLock state.Gate
			Dim ticket = state.Pending.FirstOrDefault(Function(item) String.Equals(item.Id, requestId, StringComparison.Ordinal))
			If ticket IsNot Nothing Then Return If(ticket.UserRequest, ticket.RequestText)
			Dim description As String = Nothing
			Return If(state.CompletedDescriptions.TryGetValue(requestId, description), description, "")
		End SyncLock
	End Function

	''' <summary>
	''' Detaches the state so a later Enqueue starts fresh. Removed plus the Signal wake any waiting
	''' pump, which then exits.
	''' </summary>
	Friend Sub Remove(ByVal chatId As String)
		Dim state As State = Nothing
		If States.TryRemove(chatId, state) Then
			SyncLock state.Gate
				state.Removed = True
				state.Pending.Clear()
				Signal(state)
			End SyncLock
		End If
	End Sub

	''' <summary>
	''' Rebuilds Pending without the owner's tickets, keeping the order of the rest, then signals
	''' any waiting pump.
	''' </summary>
	Friend Sub RemoveOwner(ByVal chatId As String, ByVal owner As Object)
		If owner Is Nothing Then Return
		Dim state As State = Nothing
		If Not States.TryGetValue(chatId, state) Then Return
		SyncLock state.Gate
			Dim retained = state.Pending.Where(Function(ticket) Not ReferenceEquals(ticket.Owner, owner)).ToArray()
			state.Pending.Clear()
			For Each item In retained
				state.Pending.Enqueue(item)
			Next
			Signal(state)
		End SyncLock
	End Sub

End Module
