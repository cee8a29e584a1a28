' Defines the saved-history data shapes and the state records used while a chat works against a
' designer's work context, plus helpers that reshape chat history around that hand-off.
' BuildWorkContextPreparedHistory places a preparation note right after the request it belongs to.
' BuildWorkContextVisibleHistory keeps only user-facing turns and can retarget embedded chat-id
' markers through RebindWorkContextChatId. OwnsWorkContextTransition and
' CanRecoverClosedWorkContext check the form's disposal state, the shared generation counter, the
' transition id and the active context key before async work continues. EnsureChatCssAttached
' retries attaching web-view enhancements to the chat control until one attempt succeeds.
Imports System.Text.RegularExpressions
Imports DevExpress.AIIntegration.Blazor.Chat
Imports DevExpress.AIIntegration.WinForms.Chat

Partial Public Class BridgeIt_Form
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Public Class ChatMessageDto
        Public Property Content As String
        Public Property Role As String
        Public Property Files As List(Of ChatFileDto)
        Public Property Typing As Boolean?
        Public Property TimestampUtc As DateTimeOffset?
    End Class

    Public Class ChatFileDto
        Public Property Name As String
        Public Property Type As String
        Public Property Size As Integer?
        Public Property Data As Byte()
    End Class

    ''' <summary>
    ''' Count and timestamp fields are nullable, so a history file that lacks them still loads with
    ''' those values left empty.
    ''' </summary>
    Public Class ChatHistoryFileDto
        Public Property DesignerChain As DesignerChainHistory
        Public Property ChatId As String
        Public Property LastResponseId As String
        Public Property CreatedAtUtc As Date?
        Public Property UpdatedAtUtc As Date?
        Public Property ChatType As String
        Public Property ContextLabel As String
        Public Property ConnectionName As String
        Public Property ViewName As String
        Public Property MessageCount As Integer?
        Public Property TurnCount As Integer?
        Public Property TotalTokens As Integer?
        Public Property Messages As ChatMessageDto()
    End Class

    Private Class Message
        Public Property Prompt As String
        Public Property ID As String
        Public Property Response As String
    End Class

    ''' <summary>
    ''' Returns the history unchanged whenever a guard fails, so callers can always use the result
    ''' in place of the input.
    ''' </summary>
    Private Shared Function BuildWorkContextPreparedHistory(
        messages As IEnumerable(Of BlazorChatMessage),
        originalRequest As String,
        preparationNote As BlazorChatMessage,
        requestTimestamp As DateTimeOffset?,
        Optional resumedSaveReply As String = Nothing) As BlazorChatMessage()
        ' A null sequence is treated as empty, and ToList builds a new list, so the inserts and
        ' removals below leave the caller's sequence untouched.
        Dim history = If(messages, Enumerable.Empty(Of BlazorChatMessage)()).ToList()
        ' A message that is still typing means a response is in flight, so the history is left as
        ' it is.
        If history.Any(Function(chatMessage) chatMessage IsNot Nothing AndAlso chatMessage.Typing) Then Return history.ToArray()
        Dim requestIndex = history.FindLastIndex(
            Function(chatMessage) chatMessage IsNot Nothing AndAlso chatMessage.Role = ChatMessageRole.User)
        ' The latest user turn must match originalRequest exactly (ordinal comparison), otherwise
        ' the note would attach to the wrong request.
        If requestIndex < 0 OrElse preparationNote Is Nothing OrElse Not String.Equals(history(requestIndex).Content, originalRequest, StringComparison.Ordinal) Then Return history.ToArray()
        ' For a resumed save, the history ends with a save reply followed by a repeat of the
        ' request. Example: [U "build X", A "save?", U "yes", U "build X"] with reply "yes" gives
        ' requestIndex 3 and replyIndex 2, and "build X" appears earlier at 0. Index 3 is removed,
        ' and the note then lands after "yes".
        If Not String.IsNullOrWhiteSpace(resumedSaveReply) Then
            ' With the request at index 0, no earlier message can be the save reply.
            If requestIndex = 0 Then Return history.ToArray()
            Dim replyIndex = history.FindLastIndex(requestIndex - 1, _
                Function(chatMessage) chatMessage IsNot Nothing AndAlso chatMessage.Role = ChatMessageRole.User)
            If replyIndex < 0 OrElse Not String.Equals(history(replyIndex).Content, resumedSaveReply, StringComparison.Ordinal) OrElse Not history.Take(replyIndex).Any(
                Function(chatMessage) chatMessage IsNot Nothing AndAlso String.Equals(chatMessage.Content, originalRequest, StringComparison.Ordinal)) Then Return history.ToArray()
            history.RemoveAt(requestIndex)
            requestIndex = replyIndex
        End If

        ' Reattach the original request timestamp before inserting the preparation note.
        BridgitChatMessageTimestamps.RestoreTimestamp(history(requestIndex), requestTimestamp)
        ' The reference check stops the same note object from being inserted twice when this runs
        ' again on history that already holds it.
        If Not history.Any(Function(existingNote) existingNote Is preparationNote) Then history.Insert(requestIndex + 1, preparationNote)
        Return history.ToArray()
    End Function

    ' Exported Bridgit history should mirror the visible narrative: only
    ' user-facing turns are kept, and the latest user turn can be left out.
    Private Shared Function BuildWorkContextVisibleHistory(
        messages As IEnumerable(Of BlazorChatMessage),
        Optional excludeLatestUserTurn As Boolean = False,
        Optional replacementChatId As String = Nothing) As BlazorChatMessage()
        ' Null entries are dropped before the role filter, so the lambdas below never see a null
        ' message.
        Dim visibleMessages = If(messages, Enumerable.Empty(Of BlazorChatMessage)()).
            Where(Function(chatMessage) chatMessage IsNot Nothing AndAlso IsUserFacingChatRole(chatMessage.Role)).
            ToList()
        If excludeLatestUserTurn Then
            ' Removing only the latest user turn leaves out the prepared request.
            Dim pendingUserIndex = visibleMessages.FindLastIndex(
                Function(chatMessage) chatMessage.Role = ChatMessageRole.User)
            ' Take keeps only the messages before the latest user turn, so any reply that follows
            ' that turn is dropped as well.
            If pendingUserIndex >= 0 Then visibleMessages = visibleMessages.Take(pendingUserIndex).ToList()
        End If

        ' Each message is rebuilt from Role and Content only. Markers are rewritten only when a
        ' non-blank replacement id is given and the content is not null.
        Return visibleMessages.Select(Function(chatMessage) New BlazorChatMessage(
            chatMessage.Role,
            If(String.IsNullOrWhiteSpace(replacementChatId) OrElse chatMessage.Content Is Nothing,
               chatMessage.Content,
               RebindWorkContextChatId(chatMessage.Content, replacementChatId)))).ToArray()
    End Function

    Private Shared Function RebindWorkContextChatId(content As String, chatId As String) As String
        ' Matches every "[[BRIDGIT_CHAT_ID:...]]" whose id has at least one character and holds no
        ' "]" or line break. For example, "[[BRIDGIT_CHAT_ID:abc]]" with chatId "xyz" becomes
        ' "[[BRIDGIT_CHAT_ID:xyz]]". The evaluator returns plain text, so a "$" in chatId is not
        ' read as a substitution token.
        Return Regex.Replace(
            content,
            "\[\[BRIDGIT_CHAT_ID:[^\]\r\n]+\]\]",
            Function(match As Match) "[[BRIDGIT_CHAT_ID:" & chatId & "]]")
    End Function

    Private Function OwnsWorkContextTransition(
        requestId As String,
        generation As Long,
        token As System.Threading.CancellationToken) As Boolean
        ' A continuation keeps ownership only while all five conditions hold. A newer generation
        ' or a different transition id makes an older request stand down. Interlocked.Read gives
        ' an atomic 64-bit read of the shared counter.
        Return Not token.IsCancellationRequested AndAlso
            Not IsDisposed AndAlso
            Not Disposing AndAlso
            generation = Threading.Interlocked.Read(_workContextGeneration) AndAlso
            String.Equals(_workContextTransition, requestId, StringComparison.Ordinal)
    End Function

    Private Sub TrackWorkContextOwnerLifetime()
        ' The lifetime tracker is created once and reused, and Watch is called on every
        ' invocation.
        If _workContextOwnerLifetime Is Nothing Then
            _workContextOwnerLifetime = New BridgitWorkContextOwnerLifetime(
                AddressOf WorkContextOwnerUnavailable)
        End If

        ' Only designer-scoped chats watch the current work-context owner.
        Dim watchedOwner As Form = If(
            (_standaloneContextType = BridgitChatType.FRDesigner OrElse
             _standaloneContextType = BridgitChatType.VizDesigner),
            CurrentWorkContextOwner(),
            Nothing)
        _workContextOwnerLifetime.Watch(watchedOwner)
    End Sub

    Private Function CanRecoverClosedWorkContext(
        closedOwner As Form,
        sourceChatId As String,
        sourceKey As String) As Boolean
        ' A disposed form or chat control means there is nothing left to recover into.
        If IsDisposed OrElse Disposing OrElse aiChat Is Nothing OrElse aiChat.IsDisposed Then
            Return False
        End If

        ' Preserve the live chat if the user's newer request already revived the
        ' window or if another designer has replaced the work context.
        Return (_standaloneContextType = BridgitChatType.FRDesigner OrElse
                _standaloneContextType = BridgitChatType.VizDesigner) AndAlso
            ReferenceEquals(CurrentWorkContextOwner(), closedOwner) AndAlso
            String.Equals(TryCast(aiChat.Tag, String), sourceChatId, StringComparison.Ordinal) AndAlso
            String.Equals(_activeStandaloneContextKey, sourceKey, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Async Sub runs fire-and-forget, so the two flags stand in for awaiting completion.
    ''' </summary>
    Private Async Sub EnsureChatCssAttached()
        ' The in-progress flag keeps overlapping calls from running parallel retry loops.
        If aiChat Is Nothing OrElse _chatCssAttached OrElse _chatCssAttachInProgress Then Return
        _chatCssAttachInProgress = True
        Try
            ' Makes up to eight attempts, waiting 100 ms after the first failure and 250 ms after
            ' each later one, which is at most 1850 ms of waiting in total.
            For attempt As Integer = 1 To 8
                If aiChat Is Nothing OrElse IsDisposed OrElse Disposing Then Return
                If Await AiChatWebViewEnhancements.AttachAsync(aiChat) Then
                    _chatCssAttached = True
                    Await AiChatWebViewEnhancements.SetStandaloneContextPickerOptionsAsync(aiChat, True)
                    ' General chats also get their composer options once the enhancements are
                    ' attached.
                    If _standaloneContextType = BridgitChatType.General Then
                        Await ApplyGeneralChatComposerOptionsAsync(Nothing)
                    End If
                    Return
                End If
                Await Task.Delay(If(attempt = 1, 100, 250))
            Next
        Catch ex As Exception
        Finally
            ' Clearing the flag in Finally lets a later call start a new retry loop if all
            ' attempts failed or an exception ended the loop.
            _chatCssAttachInProgress = False
        End Try
    End Sub

    Private NotInheritable Class DockReturnTarget
        Public ReadOnly Property Owner As Form
        Public Sub New(ownerForm As Form)
            Me.Owner = ownerForm
        End Sub
    End Class

    Private NotInheritable Class WorkContextIdentity
        ''' <summary>
        ''' Each instance gets a fresh GUID formatted as 32 hex digits without hyphens.
        ''' </summary>
        Friend ReadOnly Id As String = Guid.NewGuid().ToString("N")
    End Class

    ''' <summary>
    ''' Owners are held through weak references, so a capture does not keep a closed designer form
    ''' alive. Both dictionaries use ordinal keys.
    ''' </summary>
    Friend NotInheritable Class WorkContextCapture
        Friend Snapshot As BridgitWorkContextSnapshot
        Friend ReadOnly Owners As New Dictionary(Of String, WeakReference(Of Form))(StringComparer.Ordinal)
        Friend ReadOnly Openers As New Dictionary(Of String, BridgitNativeDesignerOpener)(StringComparer.Ordinal)
        ''' <summary>
        ''' Generation and Token are the same kinds of values that OwnsWorkContextTransition
        ''' compares against the form's current state.
        ''' </summary>
        Friend Generation As Long
        Friend SourceOwner As Form
        Friend SourceKind As BridgitChatType
        Friend Token As System.Threading.CancellationToken
        Friend SourceRequestText As String
        Friend SourceRequestTimestamp As DateTimeOffset?
    End Class

    Friend NotInheritable Class PendingWorkContext
        Friend Capture As WorkContextCapture
        Friend Context As BridgitWorkContext
        Friend OriginalRequest As String
        ''' <summary>
        ''' Forward is an async callback that takes a string.
        ''' </summary>
        Friend Forward As Func(Of String, Task)
        Friend ViewFileName As String
    End Class

    Friend NotInheritable Class WorkContextSave
        Friend SourceChatId As String
        Friend ContextId As String
        Friend OriginalRequest As String
        Friend Opener As BridgitNativeDesignerOpener
        Friend VoiceQuestionAnnounced As Boolean
    End Class

End Class
