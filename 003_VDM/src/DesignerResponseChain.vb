' Keeps one in-memory session per chat id and converts it to and from a serializable history. A
' session holds the response chain's identity, head, fingerprint counts, transcript, pending
' feedback and staged response. Sessions are created lazily from the pending store. Restore
' replaces a session and prefers a staged history over the caller's, while Clear drops the session
' and also discards the staged copy. Encode and Decode turn chat messages into plain records,
' Fingerprint hashes those records, and Delta uses the hashes to pick only messages not yet
' counted. Replay keeps just the newest system snapshot of each kind, and the last three functions
' classify provider failures by walking inner exceptions; Option Compare Text makes this file's =
' and Select Case string matches case-insensitive.
Option Compare Text

Imports System.Collections.Concurrent
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Threading
Imports Microsoft.Extensions.AI

Public Class DesignerChainContent
    Public Property Kind As String
    Public Property Value As String
    Public Property MediaType As String
    ''' <summary>
    ''' Set only on hosted file records, holding the encoded upload the file came from; Decode turns
    ''' it back into the file's designerOriginalUpload property.
    ''' </summary>
    Public Property Original As DesignerChainContent
End Class

Public Class DesignerChainMessage
    Public Property Role As String
    Public Property Contents As New List(Of DesignerChainContent)
    ''' <summary>
    ''' Names of message properties whose value was Boolean True; properties with any other value
    ''' are not kept.
    ''' </summary>
    Public Property Markers As New List(Of String)
End Class

Public Class DesignerChainHistory
    ''' <summary>
    ''' A history with any other version is treated as absent by CreateSession and Restore.
    ''' </summary>
    Public Property Version As Integer = 1
    Public Property Identity As String
    Public Property Head As String
    ''' <summary>
    ''' Maps message fingerprints to how many times each has already been counted, in the form Delta
    ''' produces.
    ''' </summary>
    Public Property Counts As Dictionary(Of String, Integer) =
        New Dictionary(Of String, Integer)(StringComparer.Ordinal)
    Public Property Messages As New List(Of DesignerChainMessage)
    Public Property PendingFeedback As New List(Of DesignerChainMessage)
    Public Property Pending As DesignerPendingResponse
End Class

Friend Module DesignerResponseChain
    ''' <summary>
    ''' Live sessions keyed by chat id with case-sensitive ordinal matching; a missing entry makes
    ''' the next GetSession read the pending store again.
    ''' </summary>
    Private ReadOnly Sessions As New ConcurrentDictionary(Of String, Session)(StringComparer.Ordinal)

    Friend NotInheritable Class Session
        ' The lock covering this chat's speculative reservation and response.
        Friend ReadOnly Gate As New SemaphoreSlim(1, 1)
        ''' <summary>
        ''' Lock that Export holds while copying the session, so a writer that also locks it cannot
        ''' change fields mid-copy.
        ''' </summary>
        Friend ReadOnly SyncRoot As New Object
        Friend Property Identity As String
        Friend Property Head As String
        Friend Property Counts As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        Friend Property Transcript As New List(Of ChatMessage)
        Friend Property PendingFeedback As New List(Of ChatMessage)
        Friend Property Pending As DesignerPendingResponse
    End Class

    Friend Function GetSession(chatId As String) As Session
        ' The factory can run more than once under contention, but only one session is kept for
        ' the id; the store is read only when no session exists yet.
        Return Sessions.GetOrAdd(chatId, Function(unused) CreateSession(DesignerPendingStore.Load(chatId)))
    End Function

    Friend Function IsSessionCurrent(chatId As String, state As Session) As Boolean
        Dim current As Session = Nothing
        ' Reference equality lets a caller holding an older session detect that Clear or Restore
        ' has since removed or replaced it.
        Return Sessions.TryGetValue(chatId, current) AndAlso ReferenceEquals(current, state)
    End Function

    Private Function CreateSession(history As DesignerChainHistory) As Session
        ' An uncommitted or superseded history leaves the chat with no transcript.
        If history Is Nothing OrElse history.Version <> 1 Then Return New Session

        ' Counts are copied into a new dictionary, so later changes to the session do not alter
        ' the history object.
        Return New Session With {
            .Identity = history.Identity,
            .Head = history.Head,
            .Counts = New Dictionary(Of String, Integer)(history.Counts, StringComparer.Ordinal),
            .Transcript = history.Messages.Select(AddressOf Decode).ToList,
            .PendingFeedback = history.PendingFeedback.Select(AddressOf Decode).ToList,
            .Pending = history.Pending
        }
    End Function

    Friend Function Hash(value As String) As String
        ' Hashes the UTF-8 bytes of the text and returns them as hex; a null value hashes the same
        ' as an empty one.
        Return Net48.ToHexString(Net48.HashData(System.Text.Encoding.UTF8.GetBytes(If(value, ""))))
    End Function

    Friend Sub Clear(chatId As String)
        ' The inspection scope is cleared before the session and the staged history are dropped.
        FinishedReportDesignerBridgitRegistry.ClearInspectionScope(chatId)
        ForgetSession(chatId, discardPending:=True)
    End Sub

    Private Sub ForgetSession(chatId As String, discardPending As Boolean)
        ' The first load remains the single recovery authority; clearing parks,
        ' rather than consumes, a valid staged response while the report closes.
        Dim state As Session = Nothing
        ' A chat that has no session makes this a no-op.
        Sessions.TryRemove(chatId, state)
        If discardPending Then
            DesignerPendingStore.Clear(chatId)
        End If
    End Sub

    Friend Function Export(chatId As String) As DesignerChainHistory
        Dim state As Session = Nothing
        ' Unlike GetSession, this never creates a session, so a chat that is not loaded exports
        ' Nothing.
        If String.IsNullOrWhiteSpace(chatId) OrElse
           Not Sessions.TryGetValue(chatId, state) Then Return Nothing

        SyncLock state.SyncRoot
            Return New DesignerChainHistory With {
                .Identity = state.Identity,
                .Head = state.Head,
                .Counts = New Dictionary(Of String, Integer)(state.Counts, StringComparer.Ordinal),
                .Messages = state.Transcript.Select(AddressOf Encode).ToList,
                .PendingFeedback = state.PendingFeedback.Select(AddressOf Encode).ToList,
                .Pending = state.Pending
            }
        End SyncLock
    End Function

    Friend Sub Restore(chatId As String, history As DesignerChainHistory)
        If String.IsNullOrWhiteSpace(chatId) Then Return
        ' A staged answer is complete until the user commits it to the chain.
        Dim pendingHistory = DesignerPendingStore.Load(chatId)
        ForgetSession(chatId, discardPending:=False)
        If pendingHistory IsNot Nothing Then history = pendingHistory
        ' When neither history is usable, the chat stays without a session, so the next GetSession
        ' loads from the store again.
        If history Is Nothing OrElse history.Version <> 1 Then Return
        Sessions(chatId) = CreateSession(history)
    End Sub

    Friend Function Encode(message As ChatMessage) As DesignerChainMessage
        Dim encoded As New DesignerChainMessage With {.Role = message.Role.ToString}
        ' Each content becomes one record; any type outside the four handled here throws and fails
        ' the whole message.
        For Each content In message.Contents
            If TypeOf content Is TextContent Then
                encoded.Contents.Add(New DesignerChainContent With {
                    .Kind = "text",
                    .Value = DirectCast(content, TextContent).Text
                })
            ElseIf TypeOf content Is DataContent Then
                Dim data = DirectCast(content, DataContent)
                encoded.Contents.Add(New DesignerChainContent With {
                    .Kind = "data",
                    .Value = Convert.ToBase64String(data.Data.ToArray),
                    .MediaType = data.MediaType
                })
            ElseIf TypeOf content Is UriContent Then
                Dim uri = DirectCast(content, UriContent)
                encoded.Contents.Add(New DesignerChainContent With {
                    .Kind = "uri",
                    .Value = uri.Uri.ToString,
                    .MediaType = uri.MediaType
                })
            ElseIf TypeOf content Is HostedFileContent Then
                Dim historyFile As New DesignerChainContent With {
                    .Kind = "file",
                    .Value = DirectCast(content, HostedFileContent).FileId
                }
                ' The serializable original lets a provider given-up fall back fresh.
                If content.AdditionalProperties IsNot Nothing AndAlso
                   content.AdditionalProperties.ContainsKey("designerOriginalUpload") Then
                    ' The original upload is encoded by wrapping it in a one-content message and
                    ' taking its single record; the cast throws if the stored value is not
                    ' AIContent.
                    historyFile.Original = Encode(New ChatMessage(
                        ChatRole.User,
                        {CType(content.AdditionalProperties("designerOriginalUpload"), AIContent)})).Contents.Single
                End If
                encoded.Contents.Add(historyFile)
            Else
                Throw New InvalidOperationException($"Unsupported designer conversation content: {content.GetType.Name}")
            End If
        Next

        If message.AdditionalProperties IsNot Nothing Then
            ' Only properties whose value equals Boolean True survive as markers; when the message
            ' has no properties, the list stays empty.
            encoded.Markers = message.AdditionalProperties _
                .Where(Function(pair) Object.Equals(pair.Value, True)) _
                .Select(Function(pair) pair.Key) _
                .ToList
        End If
        Return encoded
    End Function

    Friend Function Decode(message As DesignerChainMessage) As ChatMessage
        Dim contents As New List(Of AIContent)
        For Each content In message.Contents
            ' Kind matching is case-insensitive because of Option Compare Text, and an unknown
            ' kind throws.
            Select Case content.Kind
                Case "text" : contents.Add(New TextContent(content.Value))
                Case "data" : contents.Add(New DataContent(Convert.FromBase64String(content.Value), content.MediaType))
                Case "uri" : contents.Add(New UriContent(New Uri(content.Value), content.MediaType))
                Case "file"
                    Dim file = New HostedFileContent(content.Value)
                    If content.Original IsNot Nothing Then
                        ' Rebuilds the original upload the same way Encode stored it, through a
                        ' one-content user message.
                        file.AdditionalProperties = New AdditionalPropertiesDictionary From {
                            {"designerOriginalUpload",
                             Decode(New DesignerChainMessage With {
                                                                  .Role = "user",
                                                                  .Contents = {content.Original}.ToList
                                                              }).
                                                         Contents.
                                                         Single}
                        }
                    End If
                    contents.Add(file)
                Case Else
                    Throw New InvalidOperationException("Unsupported saved designer conversation content.")
            End Select
        Next

        ' The decoded message always gets a properties dictionary, even when there are no markers,
        ' so each marker can be set back to True.
        Dim decoded As New ChatMessage(New ChatRole(message.Role), contents) With {
            .AdditionalProperties = New AdditionalPropertiesDictionary
        }
        For Each marker In message.Markers
            decoded.AdditionalProperties(marker) = True
        Next
        Return decoded
    End Function

    Friend Function Fingerprint(message As ChatMessage) As String
        ' Marker presentation is shell state, not part of the evidence hierarchy.
        Dim encoded = Encode(message)
        ' Clearing markers gives two messages that differ only in markers one fingerprint, so
        ' Delta counts them as the same message.
        encoded.Markers.Clear()
        Return Hash(JsonSerializer.Serialize(encoded))
    End Function

    ''' <summary>
    ''' Returns clones of the messages that go beyond the number of identical ones already recorded
    ''' in seen, and sets counts to seen merged with the highest occurrence in this batch. For
    ''' example, with seen holding A once and messages A, A, B, the first A is skipped and the
    ''' second A and B are returned. Counts then ends with A at 2 and B at 1.
    ''' </summary>
    Friend Function Delta(
        messages As IEnumerable(Of ChatMessage),
        seen As Dictionary(Of String, Integer),
        ByRef counts As Dictionary(Of String, Integer)) As List(Of ChatMessage)

        Dim current = New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        counts = New Dictionary(Of String, Integer)(seen, StringComparer.Ordinal)
        Dim appended = New List(Of ChatMessage)
        ' Null messages are skipped and never counted.
        For Each item In messages.Where(Function(value) value IsNot Nothing)
            Dim key = DesignerResponseChain.Fingerprint(item)
            current(key) = If(current.ContainsKey(key), current(key), 0) + 1
            If current(key) > If(seen.ContainsKey(key), seen(key), 0) Then
                appended.Add(item.Clone())
            End If
            ' Taking the maximum keeps counts from dropping below seen, even for keys this batch
            ' repeats fewer times.
            counts(key) = Math.Max(current(key), If(counts.ContainsKey(key), counts(key), 0))
        Next
        Return appended
    End Function

    ''' <summary>
    ''' Returns clones in order, but when a system snapshot arrives, every earlier snapshot of the
    ''' same kind is removed, so only the newest of each kind remains. For example, a visualize
    ''' snapshot, a user message and a second visualize snapshot replay as the user message followed
    ''' by the second snapshot.
    ''' </summary>
    Friend Function Replay(messages As IEnumerable(Of ChatMessage)) As List(Of ChatMessage)
        Dim replayed As New List(Of ChatMessage)
        For Each message In messages
            For Each kind In {"finishedReportDesignerSnapshot", "visualizeSnapshot", "designerAuthority"}
                ' Copying the loop variable gives the lambda its own value for this pass.
                Dim currentKind = kind
                If SnapshotKind(message) = currentKind Then replayed.RemoveAll(Function(prior) SnapshotKind(prior) = currentKind)
            Next
            replayed.Add(message.Clone())
        Next
        Return replayed
    End Function

    Private Function SnapshotKind(message As ChatMessage) As String
        ' Only system messages can be snapshots, and the property marker is checked before the two
        ' text headings.
        If message.Role <> ChatRole.System Then Return Nothing
        If message.AdditionalProperties IsNot Nothing AndAlso
           message.AdditionalProperties.ContainsKey("finishedReportDesignerSnapshot") Then
            Return "finishedReportDesignerSnapshot"
        ElseIf (If(message.Text, "")).StartsWith("# Live Visualize Designer Context", StringComparison.Ordinal) Then
            Return "visualizeSnapshot"
        ElseIf (If(message.Text, "")).StartsWith("# Authoritative Designer State", StringComparison.Ordinal) Then
            Return "designerAuthority"
        End If
        Return Nothing
    End Function

    Friend Function PreviousUnavailable(ex As Exception) As Boolean
        ' Walks the inner-exception chain, so a match on any wrapped exception counts.
        While ex IsNot Nothing
            If ex.Message.IndexOf("previous_response_not_found", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               (ex.Message.IndexOf("previous_response_id", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                ex.Message.IndexOf("not found", StringComparison.OrdinalIgnoreCase) >= 0) Then Return True
            ex = ex.InnerException
        End While
        Return False
    End Function

    Friend Function FileUnavailable(ex As Exception) As Boolean
        While ex IsNot Nothing
            ' This also matches any message that mentions a file together with not found, not only
            ' the explicit code.
            If ex.Message.IndexOf("file_not_found", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               (ex.Message.IndexOf("file", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                ex.Message.IndexOf("not found", StringComparison.OrdinalIgnoreCase) >= 0) Then Return True
            ex = ex.InnerException
        End While
        Return False
    End Function

    Friend Function ContextUnavailable(ex As Exception) As Boolean
        ' Provider 400s can expose the error code directly or behind a wrapper.
        While ex IsNot Nothing
            ' A typed provider error is checked by its error code before the message text is
            ' searched.
            Dim providerEx = TryCast(ex, DesignerProviderException)
            If providerEx IsNot Nothing AndAlso
               String.Equals(providerEx.ErrorCode, "context_length_exceeded", StringComparison.OrdinalIgnoreCase) Then Return True
            If ex.Message.IndexOf("context_length_exceeded", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               ex.Message.IndexOf("maximum context length", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
            ex = ex.InnerException
        End While
        Return False
    End Function
End Module
