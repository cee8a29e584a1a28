' Restores saved chat transcripts into the chat control and moves the chat surface between a
' floating window and pinned docks inside several host forms. LoadChatHistory accepts either a
' bare message array or a wrapper object and resolves a chat id from the file, then from a marker
' in message text, then from a default. Docking passes through SetStandaloneContextOwner, which
' may refuse and otherwise swaps the one active owner field, and then DockIntoHost, which pushes
' the vacated host onto a return stack before moving the panel. Releasing a host pops that stack
' to re-pin the newest live owner, while closing or popping out empties it.
Option Compare Text
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports DevExpress.AIIntegration.Blazor.Chat
Imports DevExpress.AIIntegration.WinForms.Chat
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraReports
Imports DevExpress.XtraReports.Parameters
Imports DevExpress.XtraReports.UI
Imports Markdig
Imports Microsoft.Data.SqlClient
Imports Microsoft.Extensions.AI
Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.VisualBasic.FileIO

Partial Public Class BridgeIt_Form
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Returns Nothing when the file is absent, blank, unparsable, or when anything inside the Try
    ''' throws, because the outer Catch swallows every exception. With restoreNativeState False the
    ''' messages still load, but the chat Tag gets the default id and lastResponseId is cleared, so
    ''' no stored response chain is resumed. A returned object always has ChatId filled in, even
    ''' when the file had none.
    ''' </summary>
    Public Function LoadChatHistory(path As String, Optional restoreNativeState As Boolean = True) As ChatHistoryFileDto
        If Not System.IO.File.Exists(path) Then Return Nothing

        ' Reading happens outside the Try, so an I/O failure here reaches the caller instead of
        ' producing Nothing.
        Dim json = System.IO.File.ReadAllText(path).Trim()
        If String.IsNullOrWhiteSpace(json) Then Return Nothing

        Try
            Dim file = DeserializeChatHistory(json)
            If file Is Nothing Then Return Nothing

            Dim dtos = If(file.Messages, Array.Empty(Of ChatMessageDto)())

            If dtos.Length > 0 Then
                ' The whole batch is first converted with True. If LoadMessages throws, every
                ' message is converted again with False. If that retry also throws, the outer
                ' Catch returns Nothing.
                Dim blazorMessages = dtos.Select(Function(d) FromDto(d, True)).ToArray()
                Try
                    aiChat.LoadMessages(blazorMessages)
                Catch ex As Exception
                    ' fallback in case some of the inflated messages break rendering
                    Dim safeMessages = dtos.Select(Function(d) FromDto(d, False)).ToArray()
                    aiChat.LoadMessages(safeMessages)
                End Try
            End If

            ' Chat id precedence is the file's own ChatId, then the newest embedded marker, then
            ' BridgitChatId. A marker with empty content yields a blank id and so falls through to
            ' the default.
            Dim chatId = file.ChatId
            If String.IsNullOrWhiteSpace(chatId) Then
                chatId = ExtractChatIdFromDtos(dtos)
            End If

            If String.IsNullOrWhiteSpace(chatId) Then
                chatId = BridgitChatId
            End If

            ' The resolved id is written back so the caller sees the same id that was applied to
            ' the control.
            file.ChatId = chatId
            ' The Tag carries the chat id. TryRestoreStandaloneContextMessages later reads it back
            ' as a String when no destination id is given.
            aiChat.Tag = If(restoreNativeState, chatId, BridgitChatId)

            ' restore the last responseid so chaining can continue if needed
            lastResponseId = If(restoreNativeState, file.LastResponseId, "")
            If restoreNativeState Then
                DesignerResponseChain.Restore(chatId, file.DesignerChain)
            End If

            ' A blank saved response id is not pushed, so an existing turn state for this chat id
            ' is left untouched in that case.
            If restoreNativeState AndAlso Not String.IsNullOrWhiteSpace(chatId) AndAlso Not String.IsNullOrWhiteSpace(file.LastResponseId) Then
                ChatTurnState.SetLastResponseId(chatId, file.LastResponseId)
            End If

            Return file
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Parses once only to inspect the root kind. A bare array becomes a wrapper with just Messages
    ''' set, and any other root is deserialized as the wrapper type. Invalid JSON makes Parse throw,
    ''' and LoadChatHistory catches that. Messages is never Nothing on a non-Nothing result.
    ''' </summary>
    Private Function DeserializeChatHistory(json As String) As ChatHistoryFileDto
        Using doc = JsonDocument.Parse(json)
            If doc.RootElement.ValueKind = JsonValueKind.Array Then
                ' Deserializes from the original string rather than from the parsed document. A
                ' JSON null inside the array stays a Nothing entry, and later code tolerates that
                ' through null-conditional access.
                Dim dtos = JsonSerializer.Deserialize(Of ChatMessageDto())(json, JsonOpts)
                Return New ChatHistoryFileDto With {
                    .Messages = If(dtos, Array.Empty(Of ChatMessageDto)())
                }
            End If
        End Using

        Dim file = JsonSerializer.Deserialize(Of ChatHistoryFileDto)(json, JsonOpts)
        If file Is Nothing Then Return Nothing
        file.Messages = If(file.Messages, Array.Empty(Of ChatMessageDto)())
        Return file
    End Function

    ''' <summary>
    ''' Walks messages newest to oldest and, within each, uses the last marker occurrence. It
    ''' returns the trimmed text between the prefix and the next "]]". For "hello
    ''' [[BRIDGIT_CHAT_ID:abc ]]", startIndex is 6 and idStart is 6+18=24. The "]]" sits at 28, so
    ''' length is 4, "abc " is cut out and "abc" is returned. Returns Nothing when no message holds
    ''' a complete marker.
    ''' </summary>
    Private Function ExtractChatIdFromDtos(dtos As IEnumerable(Of ChatMessageDto)) As String
        If dtos Is Nothing Then Return Nothing

        Const prefix As String = "[[BRIDGIT_CHAT_ID:"

        ' Materialized so the loop can index backwards; Nothing entries pass through as empty
        ' content.
        Dim candidates = dtos.ToList()
        For i = candidates.Count - 1 To 0 Step -1
            Dim dto = candidates(i)
            Dim content = If(dto?.Content, String.Empty)
            If String.IsNullOrWhiteSpace(content) Then Continue For

            Dim startIndex = content.LastIndexOf(prefix, StringComparison.Ordinal)
            If startIndex < 0 Then Continue For

            Dim endIndex = content.IndexOf("]]", startIndex, StringComparison.Ordinal)
            ' IndexOf returns -1 when no closing "]]" follows the prefix. The prefix itself
            ' contains no "]", so any hit lies at or after idStart.
            If endIndex <= startIndex Then Continue For

            Dim idStart = startIndex + prefix.Length
            Dim length = endIndex - idStart

            Return content.Substring(idStart, length).Trim()
        Next

        Return Nothing
    End Function

    Public Sub New()
        InitializeComponent()
    End Sub

    Private bindingList1 As New BindingList(Of Message)

    ''' <summary>
    ''' Field initializers run when each form instance is constructed, so the key is a snapshot and
    ''' later settings changes are not seen by this instance.
    ''' </summary>
    Dim apiKey = GlobalVars.VDMSettings.Bridgit_APIKey
    Private conversationHistory As New List(Of Dictionary(Of String, String))()

    Private DeleteShown As Boolean = False  'controls wheter the delete  USER  buttons are shown in each chatbubble

    Private Listening As Boolean = False
    Private chatHistory As BlazorChatMessage() = Array.Empty(Of BlazorChatMessage)()

    Private _reportAttachedThisSession As Boolean = False
    Private _internalResendGuard As Boolean = False
    Private _aiFirstShown As Boolean = False
    Private _chatCssAttached As Boolean = False
    ''' <summary>
    ''' Starts as Bridgit, which no case in IsStandaloneContextActive matches. Restores therefore
    ''' report False until a dock call sets a concrete context type.
    ''' </summary>
    Private _standaloneContextType As BridgitChatType = BridgitChatType.Bridgit
    Private _activeStandaloneContextKey As String = ""
    Private _attachedStandaloneContextKey As String = ""
    Private _attachedStandaloneChatId As String = ""
    ''' <summary>
    ''' Keyed by BuildStandaloneContextKey output with exact ordinal matching, holding the
    ''' transcript captured for each context.
    ''' </summary>
    Private _standaloneContextMessages As New Dictionary(Of String, BlazorChatMessage())(StringComparer.Ordinal)
    ''' <summary>
    ''' Maps the same context keys to a history name used to look up the latest work-context
    ''' transcript on restore.
    ''' </summary>
    Private _standaloneContextHistoryNames As New Dictionary(Of String, String)(StringComparer.Ordinal)
    ''' <summary>
    ''' Chat ids or names are compared case-insensitively here, unlike the ordinal context-key maps.
    ''' </summary>
    Private _chatTitleGenerationInProgress As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private _chatHistoryMetadataByName As New Dictionary(Of String, ChatHistoryFileDto)(StringComparer.OrdinalIgnoreCase)
    Private _chatHistoryToolTip As New System.Windows.Forms.ToolTip()
    Private _lastChatHistoryToolTipText As String = ""
    Private _hostPlacement As BridgitHostPlacement = BridgitHostPlacement.Floating
    ''' <summary>
    ''' -1 means no child index has been captured yet.
    ''' </summary>
    Private _floatingHostIndex As Integer = -1
    Private _currentDockCaption As String = ""
    ''' <summary>
    ''' Stack of previously docked owners with the newest last. RememberReturnDockTarget keeps at
    ''' most one entry per owner.
    ''' </summary>
    Private _dockReturnTargets As New List(Of DockReturnTarget)()
    ''' <summary>
    ''' Set only while TryRestorePreviousDockHost re-pins an older host, so that move does not push
    ''' the host being left.
    ''' </summary>
    Private _suppressDockReturnCapture As Boolean = False
    Private _chatCssAttachInProgress As Boolean = False
    ''' <summary>
    ''' ConditionalWeakTable entries do not keep the forms alive, and an entry disappears once its
    ''' form is collected.
    ''' </summary>
    Private _workContextIds As New System.Runtime.CompilerServices.ConditionalWeakTable(Of System.Windows.Forms.Form, WorkContextIdentity)()
    Private _workContextVisibleHistories As New Dictionary(Of String, BlazorChatMessage())(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' True only when pinned, the given owner is the same instance as the current dock owner, and
    ''' the host control is still undisposed.
    ''' </summary>
    Friend Function IsDockedInHost(owner As System.Windows.Forms.Form) As Boolean
        Return _hostPlacement = BridgitHostPlacement.Pinned AndAlso
               Object.ReferenceEquals(_currentDockOwner, owner) AndAlso
               _currentDockHost IsNot Nothing AndAlso
               Not _currentDockHost.IsDisposed
    End Function

    Friend Function IsDockedInAnyHost() As Boolean
        Return _hostPlacement = BridgitHostPlacement.Pinned AndAlso
               _currentDockHost IsNot Nothing AndAlso
               Not _currentDockHost.IsDisposed
    End Function

    ''' <summary>
    ''' The floating window counts as open only while visible; a pinned, live host counts regardless
    ''' of its own visibility.
    ''' </summary>
    Friend Function IsChatUiOpenInAnyHost() As Boolean
        Return Me.Visible OrElse IsDockedInAnyHost()
    End Function

    ''' <summary>
    ''' Requires the passed control to be this form's own aiChat instance, the context type to
    ''' match, and the owner field for that type to hold the same form instance. Any other type,
    ''' including Bridgit, yields False.
    ''' </summary>
    Friend Function IsStandaloneContextActive(chat As AIChatControl, contextType As BridgitChatType, owner As System.Windows.Forms.Form) As Boolean
        If chat Is Nothing OrElse aiChat Is Nothing OrElse Not Object.ReferenceEquals(aiChat, chat) Then Return False
        If _standaloneContextType <> contextType Then Return False

        Select Case contextType
            Case BridgitChatType.ReportBuilder
                Return Object.ReferenceEquals(_reportBuilderContextOwner, owner)
            Case BridgitChatType.FRViewer
                Return Object.ReferenceEquals(_finishedReportContextOwner, owner)
            Case BridgitChatType.VizViewer
                Return Object.ReferenceEquals(_visualizeContextOwner, owner)
            Case BridgitChatType.FRDesigner
                Return Object.ReferenceEquals(_finishedReportDesignerContextOwner, owner)
            Case BridgitChatType.VizDesigner
                Return Object.ReferenceEquals(_visualizeDesignerContextOwner, owner)
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Yields False when the context is not active, a work-context transition is pending, the key
    ''' is blank, or no non-empty transcript is cached. Otherwise it may substitute the latest
    ''' work-context history, normalizes viewer markers for the two viewer types, loads the messages
    ''' and logs when a history name was mapped.
    ''' </summary>
    Friend Function TryRestoreStandaloneContextMessages(chat As AIChatControl, contextType As BridgitChatType, owner As System.Windows.Forms.Form, Optional destinationChatId As String = Nothing) As Boolean
        Dim result As Boolean
        If Not IsStandaloneContextActive(chat, contextType, owner) Then
            result = False
        ElseIf Not String.IsNullOrWhiteSpace(_workContextTransition) Then
            result = False
        Else

            Dim key = Me.BuildStandaloneContextKey()
            If String.IsNullOrWhiteSpace(key) Then
                result = False
            Else

                Dim messages As BlazorChatMessage() = Nothing
                If Not _standaloneContextMessages.TryGetValue(key, messages) Then
                    result = False
                ElseIf messages Is Nothing OrElse messages.Length = 0 Then
                    result = False
                Else

                    Try
                        Dim metadataName As String = Nothing
                        ' Counted before any substitution, so the log entry can compare
                        ' user-facing message counts before and after the restore.
                        Dim sourceUserMessageCount = messages.Count(Function(message) message IsNot Nothing AndAlso IsUserFacingChatRole(message.Role))
                        If _standaloneContextHistoryNames.TryGetValue(key, metadataName) Then
                            ' The destination id, or else the control's Tag, picks which chat the
                            ' restored history belongs to.
                            messages = RestoreLatestWorkContextHistory(metadataName, messages, If(destinationChatId, TryCast(chat.Tag, String)))
                        End If
                        If contextType = BridgitChatType.FRViewer OrElse contextType = BridgitChatType.VizViewer Then
                            Dim tag = TryCast(chat.Tag, String)
                            messages = NormalizeViewerSessionMarkers(messages, tag)
                        End If
                        chat.LoadMessages(messages.ToArray())
                        If Not String.IsNullOrWhiteSpace(metadataName) Then
                            Dim restoredChatId = If(destinationChatId, TryCast(chat.Tag, String))
                            BridgitChatLogger.LogEvent(
                                restoredChatId,
                                "work_context.history_restored",
                                New With {
                                    .ContextType = contextType.ToString(),
                                    .SourceMessageCount = sourceUserMessageCount,
                                    .VisibleHistoryAvailable = _workContextVisibleHistories.ContainsKey(metadataName),
                                    .RestoredMessageCount = messages.Count(Function(message) message IsNot Nothing AndAlso IsUserFacingChatRole(message.Role))
                                },
                                "",
                                "")
                        End If
                        ' Success returns directly from inside the Try; the result variable only
                        ' ever carries False.
                        Return True
                    Catch
                        ' A transcript that failed to load is dropped, so the next call stops at
                        ' the cache lookup instead of reloading it.
                        _standaloneContextMessages.Remove(key)
                        Return False
                    End Try
                End If
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' A blank chat id returns the messages unchanged as an array. Otherwise each message is mapped
    ''' independently and order is preserved.
    ''' </summary>
    Friend Shared Function NormalizeViewerSessionMarkers(messages As IEnumerable(Of BlazorChatMessage), chatId As String) As BlazorChatMessage()
        Dim safeChatId As String = chatId
        If String.IsNullOrWhiteSpace(safeChatId) Then Return messages.ToArray()

        Return messages.
            Select(Function(message) _NormalizeViewerSessionMarker(message, safeChatId)).
            ToArray()
    End Function

    ''' <summary>
    ''' The trimmed text must be the whole marker for FRViewer_Chat or VisualizeViewer_Chat, either
    ''' bare or with a ":suffix". For example "[[BRIDGIT_CHAT_ID:FRViewer_Chat:42]]" matches, while
    ''' text around a marker does not. Under Option Compare Text the exact-match check ignores case,
    ''' but the ordinal StartsWith and EndsWith checks do not.
    ''' </summary>
    Private Shared Function IsViewerSessionMarker(content As String) As Boolean
        Dim text As String = If(content, "").Trim()
        For Each chatType In {"FRViewer_Chat", "VisualizeViewer_Chat"}
            If text = "[[BRIDGIT_CHAT_ID:" & chatType & "]]" Then Return True
            If text.StartsWith("[[BRIDGIT_CHAT_ID:" & chatType & ":", StringComparison.Ordinal) AndAlso
            text.EndsWith("]]", StringComparison.Ordinal) Then Return True
        Next
        Return False
    End Function


    Friend Function IsDockedInVdmMain(owner As VDMMain) As Boolean
        Return IsDockedInHost(owner)
    End Function


    ''' <summary>
    ''' VDM Main maps to the ReportBuilder context. Nothing is docked when the owner switch is
    ''' refused. The default applyPendingContext of True always applies here.
    ''' </summary>
    Friend Sub DockIntoVdmMain(owner As VDMMain, host As Control)
        If SetStandaloneContextOwner(BridgitChatType.ReportBuilder, owner, Nothing, Nothing, Nothing, Nothing) Then
            Me.DockIntoHost(owner, host, "VDM Main")
        End If
    End Sub


    ''' <summary>
    ''' Each viewer or designer entry fills only its own owner slot and leaves the other four
    ''' Nothing, so SetStandaloneContextOwner ends up with exactly one active owner.
    ''' </summary>
    Friend Sub DockIntoFinishedReportViewer(owner As FinishedReportingViewer, host As Control, Optional applyPendingContext As Boolean = True)
        If SetStandaloneContextOwner(BridgitChatType.FRViewer, Nothing, owner, Nothing, Nothing, Nothing) Then
            Me.DockIntoHost(owner, host, "Finished Reports", applyPendingContext)
        End If
    End Sub

    Friend Sub DockIntoVisualizeViewer(owner As VisualizeViewer, host As Control, Optional applyPendingContext As Boolean = True)
        If SetStandaloneContextOwner(BridgitChatType.VizViewer, Nothing, Nothing, owner, Nothing, Nothing) Then
            Me.DockIntoHost(owner, host, "Visualize", applyPendingContext)
        End If
    End Sub


    ''' <summary>
    ''' This entry exposes no applyPendingContext option, so pending context is always applied after
    ''' docking.
    ''' </summary>
    Friend Sub DockIntoFinishedReportDesigner(owner As FinishedReporting, host As Control)
        If SetStandaloneContextOwner(BridgitChatType.FRDesigner, Nothing, Nothing, Nothing, owner, Nothing) Then
            Me.DockIntoHost(owner, host, "Finished Reports Designer")
        End If
    End Sub


    Friend Sub DockIntoVisualizeDesigner(owner As Visualize, host As Control, Optional applyPendingContext As Boolean = True)
        If SetStandaloneContextOwner(BridgitChatType.VizDesigner, Nothing, Nothing, Nothing, Nothing, owner) Then
            Me.DockIntoHost(owner, host, "Visualize Designer", applyPendingContext)
        End If
    End Sub

    ''' <summary>
    ''' Returns False with no state changed when the requested key cannot be activated. A key change
    ''' cancels pending work context first.
    ''' </summary>
    Private Function SetStandaloneContextOwner(contextType As BridgitChatType, reportBuilderOwner As VDMMain, finishedReportOwner As FinishedReportingViewer, visualizeOwner As VisualizeViewer, finishedReportDesignerOwner As FinishedReporting, visualizeDesignerOwner As Visualize) As Boolean
        Dim requestedKey = Me.BuildStandaloneContextKey(contextType, reportBuilderOwner, finishedReportOwner, visualizeOwner, finishedReportDesignerOwner, visualizeDesignerOwner)
        If Not Me.CanActivateStandaloneContextKey(requestedKey, True, Nothing, Nothing) Then
            Return False
        End If

        If Not String.Equals(_activeStandaloneContextKey, requestedKey, StringComparison.Ordinal) Then
            Me.CancelPendingWorkContext()
        End If

        ' When detaching, voice context is deactivated for the current chat id and the outgoing
        ' transcript is captured under the old key before the visible messages and owner
        ' references are cleared. Reversing that order would store an empty transcript.
        If Me.ShouldDetachStandaloneContext(requestedKey) Then
            If aiChat IsNot Nothing Then
                ReportViewerVoiceContextRegistry.SetActive(TryCast(aiChat.Tag, String), False)
            End If
            Me.CaptureActiveStandaloneContextMessages()
            _workContextHistoryName = Nothing
            Me.ClearVisibleStandaloneMessagesForTransition()
            Me.DetachStandaloneContextOwnerReferences()
        End If

        ' All five owner fields are overwritten, which leaves only the requested owner set.
        _standaloneContextType = contextType
        _reportBuilderContextOwner = reportBuilderOwner
        _finishedReportContextOwner = finishedReportOwner
        _visualizeContextOwner = visualizeOwner
        _finishedReportDesignerContextOwner = finishedReportDesignerOwner
        _visualizeDesignerContextOwner = visualizeDesignerOwner
        Return True
    End Function

    ''' <summary>
    ''' Calls from other threads are re-posted with BeginInvoke, so such a caller returns before
    ''' docking happens.
    ''' </summary>
    Private Sub DockIntoHost(owner As System.Windows.Forms.Form, host As Control, hostCaption As String, Optional applyPendingContext As Boolean = True)
        If owner Is Nothing OrElse host Is Nothing Then Return
        If host.IsDisposed OrElse Me.IsDisposed OrElse Me.Disposing Then Return
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Sub() Me.DockIntoHost(owner, host, hostCaption, applyPendingContext)))
            Return
        End If

        Me.EnsureChatSurfaceCreated()
        ' If the panel still does not exist after creation was attempted, the method exits before
        ' any dock state changes.
        If LoadingPanel Is Nothing OrElse LoadingPanel.IsDisposed Then Return

        ' Capture any unsent standalone input before the chat can move between
        ' the modal window and a docked host.

        Me.CaptureActiveStandaloneContextMessages()
        Me.CaptureFloatingHost()
        ' This call and the next read the outgoing _currentDockOwner, so both must run before the
        ' state assignments below replace it.
        Me.RememberReturnDockTarget(owner)
        Me.HidePreviousDockHostForTransfer(owner)
        Me.MoveLoadingPanelToHost(host)
        ' Hiding the floating form comes after the panel has moved out of it, so the chat stays
        ' visible in the new host.
        _hostPlacement = BridgitHostPlacement.Pinned
        _currentDockOwner = owner
        _currentDockHost = host
        _currentDockCaption = If(hostCaption, "").Trim()
        Me.UpdateHostModePanel()
        If Me.Visible Then Me.Hide()
        If applyPendingContext Then
            Me.ApplyPendingStandaloneContext()
        End If
    End Sub

    ''' <summary>
    ''' Re-docking into the same owner keeps its shell; only a move to a different owner hides the
    ''' old one.
    ''' </summary>
    Private Sub HidePreviousDockHostForTransfer(nextOwner As System.Windows.Forms.Form)
        If _hostPlacement <> BridgitHostPlacement.Pinned OrElse _currentDockOwner Is Nothing Then Return
        If Object.ReferenceEquals(_currentDockOwner, nextOwner) Then Return

        ' One Bridgit host can be closed only when no other dock shell is about
        ' to become current. This prevents lateral moves from closing two forms.
        HideDockHostShell(_currentDockOwner)
    End Sub

    ''' <summary>
    ''' Pushes the outgoing owner only if it is alive and its dock is actually showing, after
    ''' removing any older entry for it. For example, docking A, then B, then C leaves the stack as
    ''' A then B. Releasing C then pops B and re-pins it.
    ''' </summary>
    Private Sub RememberReturnDockTarget(nextOwner As System.Windows.Forms.Form)
        If _suppressDockReturnCapture Then Return
        If _hostPlacement <> BridgitHostPlacement.Pinned OrElse _currentDockOwner Is Nothing Then Return
        If Object.ReferenceEquals(_currentDockOwner, nextOwner) Then Return
        If Not IsValidDockReturnOwner(_currentDockOwner) OrElse Not IsCurrentDockHostVisible() Then Return
        RemoveReturnDockTarget(_currentDockOwner)
        _dockReturnTargets.Add(New DockReturnTarget(_currentDockOwner))
    End Sub

    ''' <summary>
    ''' The three forms with their own visibility query are asked directly. Other owners, such as
    ''' the designers, fall back to the host control's Visible flag.
    ''' </summary>
    Private Function IsCurrentDockHostVisible() As Boolean
        If TypeOf _currentDockOwner Is VDMMain Then
            Return CType(_currentDockOwner, VDMMain).IsStandaloneBridgitDockShown()
        ElseIf TypeOf _currentDockOwner Is FinishedReportingViewer Then
            Return CType(_currentDockOwner, FinishedReportingViewer).IsStandaloneBridgitDockShown()
        ElseIf TypeOf _currentDockOwner Is VisualizeViewer Then
            Return CType(_currentDockOwner, VisualizeViewer).IsStandaloneBridgitDockShown()
        End If
        Return _currentDockHost IsNot Nothing AndAlso Not _currentDockHost.IsDisposed AndAlso _currentDockHost.Visible
    End Function


    ''' <summary>
    ''' Iterates from the end so RemoveAt never shifts an unvisited entry. Besides the given owner's
    ''' entries it also drops Nothing targets and disposed owners, because a failed validity check
    ''' skips the Continue.
    ''' </summary>
    Private Sub RemoveReturnDockTarget(owner As System.Windows.Forms.Form)
        If owner Is Nothing Then Return
        For index = _dockReturnTargets.Count - 1 To 0 Step -1
            Dim target = _dockReturnTargets(index)
            If target?.Owner IsNot owner AndAlso IsValidDockReturnOwner(target?.Owner) Then Continue For
            _dockReturnTargets.RemoveAt(index)
        Next
    End Sub


    Private Shared Function IsValidDockReturnOwner(owner As System.Windows.Forms.Form) As Boolean
        Return owner IsNot Nothing AndAlso Not owner.IsDisposed AndAlso Not owner.Disposing
    End Function

    ''' <summary>
    ''' Owners of any other type are left as they are.
    ''' </summary>
    Private Shared Sub HideDockHostShell(owner As System.Windows.Forms.Form)
        If TypeOf owner Is VDMMain Then
            CType(owner, VDMMain).HideStandaloneBridgitDock(True)
        ElseIf TypeOf owner Is FinishedReportingViewer Then
            CType(owner, FinishedReportingViewer).HideStandaloneBridgitDock()
        ElseIf TypeOf owner Is VisualizeViewer Then
            CType(owner, VisualizeViewer).HideStandaloneBridgitDock()
        ElseIf TypeOf owner Is FinishedReporting Then
            CType(owner, FinishedReporting).HideStandaloneBridgitDock(True)
        ElseIf TypeOf owner Is Visualize Then
            CType(owner, Visualize).HideStandaloneBridgitDock(True)
        End If
    End Sub

    ''' <summary>
    ''' Every type-specific pop-out entry routes to the same PopOutFromHost, and none checks which
    ''' host is current.
    ''' </summary>
    Friend Sub PopOutFromVdmMain()
        Me.PopOutFromHost()
    End Sub


    Friend Sub PopOutFromFinishedReportViewer()
        Me.PopOutFromHost()
    End Sub


    Friend Sub PopOutFromVisualizeViewer()
        Me.PopOutFromHost()
    End Sub

    Friend Sub PopOutFromFinishedReportDesigner()
        Me.PopOutFromHost()
    End Sub

    Friend Sub PopOutFromVisualizeDesigner()
        Me.PopOutFromHost()
    End Sub

    ''' <summary>
    ''' Popping out discards the whole return stack, so a later host release cannot bounce the chat
    ''' back into an earlier dock.
    ''' </summary>
    Friend Sub PopOutFromHost()
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Sub() Me.PopOutFromHost()))
            Return
        End If

        ' Persist any unsent input from the docked state before switching
        ' back to the modal floating window.

        Me.CaptureActiveStandaloneContextMessages()
        _dockReturnTargets.Clear()
        Me.ClearDockHostState()
        If Not Me.Visible Then Me.Show()
        ' Show alone does not restore a minimized window, so the state is reset explicitly.
        If Me.WindowState = FormWindowState.Minimized Then Me.WindowState = FormWindowState.Normal
        Me.ApplyPendingStandaloneContext()
        Me.QueueStandaloneBridgitFocus()
    End Sub

    ''' <summary>
    ''' Being Async Sub, the caller cannot await it or observe its exceptions. Focus is queued only
    ''' when the clear step returns False.
    ''' </summary>
    Public Async Sub ShowGeneralChatContext()
        ' Keep the menu command inside the Bridgit workflow and focus the same
        ' modal/pop-out standalone surface instead of docking into the parent form.
        Dim hadWorkContextBackup = Await Me.ClearWorkContextBeforeGeneralChatAsync("BridgeIt_Form.ShowGeneralChatContext")
        If Not hadWorkContextBackup Then
            Me.QueueStandaloneBridgitFocus()
        End If
    End Sub

    ''' <summary>
    ''' Focuses immediately, then again through BeginInvoke, which runs after messages already
    ''' queued, such as a deferred dock or show. Without a window handle only the immediate attempt
    ''' happens.
    ''' </summary>
    Private Sub QueueStandaloneBridgitFocus()
        Me.FocusStandaloneBridgitForm()

        If Me.IsHandleCreated Then
            Me.BeginInvoke(New Action(Sub() Me.FocusStandaloneBridgitForm()))
        End If
    End Sub

    ''' <summary>
    ''' The form is activated first and the chat control focused last, so keyboard input lands in
    ''' the chat rather than on the form.
    ''' </summary>
    Private Sub FocusStandaloneBridgitForm()
        If Me.IsDisposed OrElse Me.Disposing Then Return
        Me.BringToFront()
        Me.Activate()
        Me.Focus()
        If aiChat IsNot Nothing AndAlso Not aiChat.IsDisposed Then
            aiChat.Focus()
        End If
    End Sub

    Friend Sub ReleaseVdmMainDockHost(owner As VDMMain)
        Me.ReleaseDockHost(owner)
    End Sub

    Friend Sub CloseDockedVdmMainHost(owner As VDMMain)
        Me.CloseDockedHost(owner)
    End Sub

    ''' <summary>
    ''' For an owner that is not the current dock, this only purges it and any dead entries from the
    ''' return stack. Otherwise it re-pins the newest live previous host, and falls back to clearing
    ''' dock state when none succeeds. Unlike closing, it captures no transcript itself and keeps
    ''' the remaining stack.
    ''' </summary>
    Friend Sub ReleaseDockHost(owner As System.Windows.Forms.Form)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Sub() Me.ReleaseDockHost(owner)))
            Return
        End If
        If Not Me.IsDockedInHost(owner) Then
            Me.RemoveReturnDockTarget(owner)
            Return
        End If

        ' If the closing host was entered through a host-to-host move, return the
        ' Bridgit surface to the previous host instead of the stand-alone window.

        If Not Me.TryRestorePreviousDockHost(owner) Then
            Me.ClearDockHostState()
        End If
    End Sub

    ''' <summary>
    ''' Reached through CloseDockedVdmMainHost. A non-current owner is only purged from the return
    ''' stack.
    ''' </summary>
    Private Sub CloseDockedHost(owner As System.Windows.Forms.Form)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Sub() Me.CloseDockedHost(owner)))
            Return
        End If
        If Not Me.IsDockedInHost(owner) Then
            Me.RemoveReturnDockTarget(owner)
            Return
        End If

        ' Persist the active draft exactly once because the whole host chain is
        ' closing; restoring older hosts would write stale transcripts again.

        Me.CaptureActiveStandaloneContextMessages()
        _dockReturnTargets.Clear()
        Me.ClearDockHostState()
    End Sub

    ''' <summary>
    ''' Each popped entry is discarded even if re-pinning it fails, so the loop always ends. Dead
    ''' owners and the closing owner are skipped. Success is confirmed by checking the dock state
    ''' after the pin call, so a pin that does not dock moves on to the next older entry.
    ''' </summary>
    Private Function TryRestorePreviousDockHost(closingOwner As System.Windows.Forms.Form) As Boolean
        ' Go backwards through recently vacated hosts until one is still alive.
        ' Dead/disposed hosts are discarded.

        While _dockReturnTargets.Count > 0
            Dim index = _dockReturnTargets.Count - 1
            Dim returnTarget = _dockReturnTargets(index)
            _dockReturnTargets.RemoveAt(index)

            Dim previousOwner = returnTarget?.Owner
            If Not IsValidDockReturnOwner(previousOwner) OrElse
               Object.ReferenceEquals(previousOwner, closingOwner) Then
                Continue While
            End If

            ' Restoring a host is not a new user-initiated transition, so do not
            ' record the host it is leaving as a fresh previous destination.

            _suppressDockReturnCapture = True
            Try
                If Me.PinToDockOwner(previousOwner) AndAlso Me.IsDockedInHost(previousOwner) Then
                    Return True
                End If
            Finally
                ' Finally resets the guard even if a pin call throws, so later user-initiated
                ' moves are recorded again.
                _suppressDockReturnCapture = False
            End Try
        End While

        Return False
    End Function

    ''' <summary>
    ''' True only means a type-specific pin method was called, not that docking succeeded; callers
    ''' check the dock state separately. Unrecognized owner types return False.
    ''' </summary>
    Private Function PinToDockOwner(owner As System.Windows.Forms.Form) As Boolean
        If TypeOf owner Is VDMMain Then
            CType(owner, VDMMain).PinStandaloneBridgitToVdmMain()
            Return True
        ElseIf TypeOf owner Is FinishedReportingViewer Then
            CType(owner, FinishedReportingViewer).PinStandaloneBridgitToFinishedReportViewer()
            Return True
        ElseIf TypeOf owner Is VisualizeViewer Then
            CType(owner, VisualizeViewer).PinStandaloneBridgitToVisualizeViewer()
            Return True
        ElseIf TypeOf owner Is FinishedReporting Then
            CType(owner, FinishedReporting).PinStandaloneBridgitToFinishedReportDesigner()
            Return True
        ElseIf TypeOf owner Is Visualize Then
            CType(owner, Visualize).PinStandaloneBridgitToVisualizeDesigner()
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub EnsureChatSurfaceCreated()
        ' Showing the hidden form when the chat control is not created yet lets it be built.
        ' DockIntoHost hides the form again after moving the panel.
        If aiChat Is Nothing AndAlso Not Me.Visible Then Me.Show()
        Me.EnsureHostModePanel()
    End Sub

    ''' <summary>
    ''' Records the panel's original parent and child index only on the first dock, so later
    ''' host-to-host moves do not overwrite them with a dock host. Index -1 stays when the panel had
    ''' no parent.
    ''' </summary>
    Private Sub CaptureFloatingHost()
        If _floatingHostParent IsNot Nothing Then Return
        _floatingHostParent = LoadingPanel.Parent
        If _floatingHostParent IsNot Nothing Then
            _floatingHostIndex = _floatingHostParent.Controls.GetChildIndex(LoadingPanel)
        End If
    End Sub


End Class
