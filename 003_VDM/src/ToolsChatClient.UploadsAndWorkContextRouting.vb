' Turns chat messages and their attachments into routing decisions and upload-ready files.
' Attachment names come from data URI parameters or reflected content properties, with a fallback
' to media-type and byte sniffing, and are then filtered against an allowed extension set before
' upload. Chat ids come from an inline text marker or from well-known attachment names.
' Work-context routing uses that chat id to look up registry state and may answer with a context
' prompt instead of forwarding the request. Option Compare Text makes the plain string equality
' and Select Case comparisons below case-insensitive.
Option Compare Text

Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.CompilerServices
Imports System.Text.Json
Imports System.Threading
Imports Microsoft.Extensions.AI
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public NotInheritable Class ToolsChatClient
    Inherits DelegatingChatClient

    ''' <summary>
    ''' Whitespace-only connection names are turned into Nothing before the job manager lookup, so
    ''' it never sees a blank name.
    ''' </summary>
    Private Shared Function TryGetActiveSchemaRefreshForChat(chatId As String, settings As BridgeitSettings) As KnowledgeSchemaRefreshJobSnapshot
        Dim requestedConnectionName As String = ResolveSchemaRefreshConnectionName(chatId, settings)
        If String.IsNullOrWhiteSpace(requestedConnectionName) Then
            Return KnowledgeSchemaRefreshJobManager.TryGetActiveSnapshot(Nothing)
        End If

        Return KnowledgeSchemaRefreshJobManager.TryGetActiveSnapshot(requestedConnectionName)
    End Function

    ''' <summary>
    ''' Report builder chats use the connection stored in their registered builder context. Every
    ''' other case, including a builder chat with no usable stored name, falls back to the globally
    ''' selected connection. The result is always trimmed and never Nothing: failures while reading
    ''' the global selection yield an empty string.
    ''' </summary>
    Private Shared Function ResolveSchemaRefreshConnectionName(chatId As String, settings As BridgeitSettings) As String
        If settings IsNot Nothing AndAlso settings.ChatType = BridgitChatType.ReportBuilder Then
            Dim builderContext As BuilderChatContext = Nothing
            If Not String.IsNullOrWhiteSpace(chatId) AndAlso
               BuilderChatContextRegistry.TryGet(chatId, builderContext) AndAlso
               builderContext IsNot Nothing AndAlso
               Not String.IsNullOrWhiteSpace(builderContext.ConnectionName) Then
                Return builderContext.ConnectionName.Trim()
            End If
        End If

        Try
            Return (If(GlobalVars.AppConnections.SelectedConnection, "")).Trim()
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Checks run in a fixed order and the first substring match wins. "Invalid file data:
    ''' unauthorized" gets the attachment message, not the authentication one. "401" matches
    ''' anywhere in the text, and the bare "api key" check only applies when no authentication
    ''' keyword matched first.
    ''' </summary>
    Private Shared Function GetFriendlyErrorMessage(ex As Exception) As String
        If TypeOf ex Is DesignerProviderException Then
            Return ex.Message
        End If

        Dim msg As String = If(ex?.Message, String.Empty)
        If msg.IndexOf("file_data", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           msg.IndexOf("Invalid file data", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           msg.IndexOf("unsupported media type", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return "Bridgit ran into an error while preparing the report attachment for OpenAI. Please try the AI option again after the report finishes rendering."
        End If
        If msg.IndexOf("invalid_api_key", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           msg.IndexOf("unauthorized", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           msg.IndexOf("authentication", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           msg.IndexOf("401", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return "Bridgit could not authenticate with OpenAI. Please verify the Bridgit API key in PELLANIA Settings."
        End If
        If msg.IndexOf("api key", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return "Bridgit API key is missing or invalid. Please update it in PELLANIA Settings."
        End If

        Return "Bridgit ran into an error while contacting OpenAI. Please try again."
    End Function

    ''' <summary>
    ''' Both ByRef outputs are cleared first, so callers see Nothing on every failed path, except
    ''' that mediaType stays set when the base64 flag is absent or decoding fails. For
    ''' "data:text/csv;name=a.csv;base64,&lt;payload&gt;" the header is
    ''' "text/csv;name=a.csv;base64", mediaType becomes "text/csv", and the payload after the first
    ''' comma is decoded.
    ''' </summary>
    Private Shared Function TryParseDataUri(dataUri As String, ByRef mediaType As String, ByRef bytes As Byte()) As Boolean
        mediaType = Nothing
        bytes = Nothing
        If String.IsNullOrWhiteSpace(dataUri) Then Return False
        If Not dataUri.StartsWith("data:", StringComparison.OrdinalIgnoreCase) Then Return False

        Dim commaIndex = dataUri.IndexOf(","c)
        If commaIndex < 0 Then Return False

        ' The 5 skips the five-character "data:" prefix already verified above.
        Dim header = dataUri.Substring(5, commaIndex - 5)
        Dim data = dataUri.Substring(commaIndex + 1)
        Dim parts = header.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
        If parts.Length = 0 Then Return False
        mediaType = parts(0).Trim()
        ' Only base64 payloads are accepted; a URI without a "base64" header parameter fails even
        ' when the media type is known.
        If Not parts.Any(Function(p) p.Trim().Equals("base64", StringComparison.OrdinalIgnoreCase)) Then Return False

        Try
            bytes = Convert.FromBase64String(data)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unknown, empty or Nothing media types map to ".bin", which callers treat as "no answer" and
    ''' follow with byte sniffing. Several text-like types, including SQL and markdown, are folded
    ''' into ".txt".
    ''' </summary>
    Private Shared Function GuessExtensionFromMediaType(mediaType As String) As String
        Dim normalizedMediaType As String = (If(mediaType, "")).Trim().ToLowerInvariant()
        Select Case normalizedMediaType
            Case "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
                Return ".xlsx"
            Case "application/octet-stream"
                Return ".bin"
            Case "application/pdf"
                Return ".pdf"
            Case "image/png"
                Return ".png"
            Case "image/jpeg", "image/jpg"
                Return ".jpg"
            Case "image/gif"
                Return ".gif"
            Case "image/webp"
                Return ".webp"
            Case "image/bmp"
                Return ".bmp"
            Case "application/xml", "text/xml"
                Return ".xml"
            Case "application/json", "text/json"
                Return ".json"
            Case "text/plain", "text/markdown", "application/sql", "text/sql"
                Return ".txt"
            Case "text/csv", "application/csv"
                Return ".csv"
            Case Else
                Return ".bin"
        End Select
    End Function

    ''' <summary>
    ''' Detection order matters: a four-byte signature mapped to ".pdf" is checked first, then the
    ''' zip signature, then a text heuristic. Empty or Nothing input is ".bin".
    ''' </summary>
    Private Shared Function GuessExtensionFromBytes(bytes As Byte()) As String
        If bytes Is Nothing OrElse bytes.Length = 0 Then Return ".bin"
        If bytes.Length >= 4 AndAlso bytes(0) = &H25S AndAlso bytes(1) = &H50S AndAlso bytes(2) = &H44S AndAlso bytes(3) = &H46S Then
            Return ".pdf"
        End If
        ' Zip-based containers are told apart by a marker entry: a workbook part means ".xlsx", a
        ' document part ".docx", a presentation part ".pptx". Backslashes are normalized and names
        ' lower-cased before comparing. An unreadable archive or one with no marker is reported as
        ' plain ".zip".
        If bytes.Length >= 4 AndAlso bytes(0) = &H50S AndAlso bytes(1) = &H4BS AndAlso bytes(2) = &H3S AndAlso bytes(3) = &H4S Then
            Try
                Using ms As New MemoryStream(bytes, writable:=False)
                    Using zip As New ZipArchive(ms, ZipArchiveMode.Read, leaveOpen:=False)
                        Dim entryNames = zip.Entries.
                        Select(Function(entry) entry.FullName.Replace("\"c, "/"c).ToLowerInvariant()).
                        ToList()

                        If entryNames.Any(Function(name) name = "xl/workbook.xml") Then Return ".xlsx"
                        If entryNames.Any(Function(name) name = "word/document.xml") Then Return ".docx"
                        If entryNames.Any(Function(name) name = "ppt/presentation.xml") Then Return ".pptx"
                    End Using
                End Using
            Catch
                ' Fall through to generic zip.
            End Try

            Return ".zip"
        End If

        ' Check if content appears to be text-based
        Dim sampleLength = Math.Min(bytes.Length, 4096)
        Dim textBytes = 0
        Dim commaCount = 0
        Dim newlineCount = 0

        For i = 0 To sampleLength - 1
            Dim b = bytes(i)
            If b = AscW(","c) Then commaCount += 1
            If b = 10 OrElse b = 13 Then newlineCount += 1 ' LF or CR
            If b = 9 OrElse b = 10 OrElse b = 13 OrElse (b >= 32 AndAlso b <= 126) Then textBytes += 1
        Next

        ' If 90% are text-like characters
        If sampleLength > 0 AndAlso (textBytes / sampleLength) >= 0.9 Then
            ' Look for CSV indicators
            If commaCount > 0 AndAlso newlineCount > 0 Then Return ".csv"
            Return ".txt"
        End If

        Return ".bin"
    End Function

    ''' <summary>
    ''' Matching is trimmed and case-insensitive. Note that ".webp", ".bmp" and ".bin", which the
    ''' guessers can return, are not in this set.
    ''' </summary>
    Private Shared Function IsOpenAiSupportedUploadExtension(extension As String) As Boolean
        Dim normalized = (If(extension, String.Empty)).Trim().ToLowerInvariant()
        Return normalized = ".csv" OrElse
               normalized = ".doc" OrElse
               normalized = ".docx" OrElse
               normalized = ".gif" OrElse
               normalized = ".html" OrElse
               normalized = ".jpeg" OrElse
               normalized = ".jpg" OrElse
               normalized = ".json" OrElse
               normalized = ".md" OrElse
               normalized = ".pdf" OrElse
               normalized = ".png" OrElse
               normalized = ".ppt" OrElse
               normalized = ".pptx" OrElse
               normalized = ".txt" OrElse
               normalized = ".xls" OrElse
               normalized = ".xlsx" OrElse
               normalized = ".xml" OrElse
               normalized = ".zip"
    End Function

    ''' <summary>
    ''' Properties are tried in the order Name, FileName, Filename via reflection. Only a non-blank
    ''' String value counts, and it is returned trimmed.
    ''' </summary>
    Private Shared Function TryGetNameFromContent(content As Object) As String
        If content Is Nothing Then Return Nothing

        For Each propName In {"Name", "FileName", "Filename"}
            Dim prop = content.GetType().GetProperty(propName)
            Dim value = TryCast(prop?.GetValue(content), String)
            If Not String.IsNullOrWhiteSpace(value) Then Return value.Trim()
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Name sources in priority order are the data URI "name=" parameter, then a reflected name
    ''' property. Path.GetFileName strips any directory part. A missing name, missing extension or
    ''' ".bin" extension triggers guessing: media type first, then bytes when that gives ".bin".
    ''' With no name, octet-stream and CSV-like bytes at index 2, the result is "upload_2.csv".
    ''' Nothing means the final extension is not allowed.
    ''' </summary>
    Private Shared Function ResolveOpenAiUploadFileName(
        content As Object,
        dataUri As String,
        mediaType As String,
        bytes As Byte(),
        uploadIndex As Integer) As String

        Dim fileName As String = TryGetNameFromDataUri(dataUri)
        If String.IsNullOrWhiteSpace(fileName) Then
            fileName = TryGetNameFromContent(content)
        End If

        If Not String.IsNullOrWhiteSpace(fileName) Then
            fileName = Path.GetFileName(fileName.Trim())
        End If

        Dim extension = (If(Path.GetExtension(fileName), String.Empty)).ToLowerInvariant()
        If String.IsNullOrWhiteSpace(fileName) OrElse String.IsNullOrWhiteSpace(extension) OrElse extension = ".bin" Then
            Dim guessedExtension = GuessExtensionFromMediaType(mediaType)
            If guessedExtension = ".bin" Then
                guessedExtension = GuessExtensionFromBytes(bytes)
            End If

            Dim baseName = Path.GetFileNameWithoutExtension(fileName)
            If String.IsNullOrWhiteSpace(baseName) Then
                baseName = $"upload_{uploadIndex}"
            End If
            fileName = baseName & guessedExtension
            extension = guessedExtension
        End If

        ' A ".sql" extension can only come from the supplied name, since neither guesser returns
        ' it. "q.sql" becomes "q.sql.txt" so the allowed-extension check sees ".txt".
        If extension = ".sql" Then
            fileName = Path.GetFileNameWithoutExtension(fileName) & ".sql.txt"
            extension = ".txt"
        End If

        If Not IsOpenAiSupportedUploadExtension(extension) Then
            Return Nothing
        End If

        Return fileName
    End Function

    Private Async Function PrepareDataUriAttachmentsAsync(
        messages As IEnumerable(Of ChatMessage),
        captureExtracts As Boolean,
        cancellationToken As CancellationToken,
        Optional preserveImages As Boolean = False) As Task(Of PreparedUploadResult)

        ' A Nothing message sequence yields an empty result without calling the preparation
        ' helper.
        If messages Is Nothing Then Return New PreparedUploadResult()
        Return Await TryCreatePreparedUploadsAsync(messages, captureExtracts, cancellationToken, preserveImages).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Each attempt races the upload against a delay of UploadAttemptTimeout. If the upload wins,
    ''' its result or exception is returned. If the delay wins on the first attempt, the loop starts
    ''' a fresh upload and stops awaiting the first. On the last attempt the upload is awaited
    ''' regardless of the delay. The token is only checked at the start of each attempt.
    ''' </summary>
    Private Async Function UploadFileAsync(fileName As String, bytes As Byte(), cancellationToken As CancellationToken) As Task(Of String)
        Const uploadMaxAttempts As Integer = 2

        For attempt = 1 To uploadMaxAttempts
            cancellationToken.ThrowIfCancellationRequested()

            Dim uploadTask As Task(Of String)
            Dim timeoutTask As Task
            uploadTask = GetOrUploadFileAsync(fileName, bytes)
            timeoutTask = Task.Delay(UploadAttemptTimeout)

            Dim completedTask = Await Task.WhenAny(uploadTask, timeoutTask)
            If completedTask Is uploadTask Then
                Return Await uploadTask
            End If

            If attempt >= uploadMaxAttempts Then
                Return Await uploadTask
            End If
        Next

        Throw New OperationCanceledException("Upload attempts were cancelled.")
    End Function

    ''' <summary>
    ''' User messages are scanned newest first. The first content whose name, from its properties or
    ''' else its data URI, is one of the fixed report or dashboard file names decides the viewer
    ''' chat id. Messages from other roles are ignored.
    ''' </summary>
    Private Shared Function InferViewerChatIdFromAttachments(messages As IEnumerable(Of ChatMessage)) As String
        If messages Is Nothing Then Return Nothing

        For Each msg In messages.Reverse()
            If msg Is Nothing OrElse msg.Role <> ChatRole.User OrElse msg.Contents Is Nothing Then Continue For

            For Each c In msg.Contents
                If c Is Nothing Then Continue For

                Dim dataUri As String = Nothing
                Dim name As String = TryGetNameFromContent(c)
                If String.IsNullOrWhiteSpace(name) AndAlso TryGetDataUriFromContent(c, dataUri) Then
                    name = TryGetNameFromDataUri(dataUri)
                End If

                name = (If(name, "")).Trim()
                If String.IsNullOrWhiteSpace(name) Then Continue For

                If String.Equals(name, "Report.pdf", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(name, "ReportLayout.xml", StringComparison.OrdinalIgnoreCase) Then
                    Return "FRViewer_Chat"
                End If

                If String.Equals(name, "Dashboard.xlsx", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(name, "DashboardLayout.xml", StringComparison.OrdinalIgnoreCase) Then
                    Return "VisualizeViewer_Chat"
                End If
            Next
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' The newest message and, within it, the last content item are searched first. Within a text,
    ''' the last marker occurrence is used. For "hi [[BRIDGIT_CHAT_ID: abc ]]" the result is "abc".
    ''' Text is read by reflection, so any content type with a String Text property takes part.
    ''' </summary>
    Private Shared Function ExtractChatId(messages As IEnumerable(Of ChatMessage)) As String
        If messages Is Nothing Then Return Nothing

        Dim messageList = messages.ToList()
        For messageIndex = messageList.Count - 1 To 0 Step -1
            Dim msg = messageList(messageIndex)
            If msg Is Nothing Then Continue For
            If msg.Contents Is Nothing Then Continue For

            Dim contentList = msg.Contents.ToList()
            For contentIndex = contentList.Count - 1 To 0 Step -1
                Dim c = contentList(contentIndex)
                If c Is Nothing Then Continue For

                Dim prop = c.GetType().GetProperty("Text")
                Dim text = TryCast(prop?.GetValue(c), String)
                If String.IsNullOrEmpty(text) Then Continue For

                Const marker As String = "[[BRIDGIT_CHAT_ID:"
                Dim start = text.LastIndexOf(marker, StringComparison.Ordinal)
                If start < 0 Then Continue For

                Dim [end] = text.IndexOf("]]", start, StringComparison.Ordinal)
                ' A missing closing "]]" gives -1, which this check skips so the search moves on
                ' to earlier content.
                If [end] <= start Then Continue For

                Return text.Substring(start + marker.Length, [end] - (start + marker.Length)).Trim()
            Next
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Expects a string that starts with the five-character scheme prefix and contains a comma. It
    ''' scans the header parameters for "name=" and percent-decodes the value, so
    ''' "name=my%20file.csv" gives "my file.csv".
    ''' </summary>
    Private Shared Function TryGetNameFromDataUri(dataUri As String) As String
        If dataUri.IndexOf(";"c) < 0 Then Return Nothing

        For Each part In dataUri.Substring(5, dataUri.IndexOf(","c) - 5).Split(";"c)
            If part.StartsWith("name=", StringComparison.OrdinalIgnoreCase) Then
                Return Uri.UnescapeDataString(part.Substring(5))
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Nothing means no routing decision, and the caller proceeds normally. A response is produced
    ''' only for chats with a registered builder context, no specialized extension handler, and at
    ''' least one work context in the snapshot.
    ''' </summary>
    Private Async Function TryRouteWorkContextAsync(messages As IEnumerable(Of ChatMessage), cancellationToken As CancellationToken) As Task(Of ChatResponse)
        Dim chatId As String = ExtractChatId(messages)
        Dim builderContext As BuilderChatContext = Nothing
        If String.IsNullOrWhiteSpace(chatId) OrElse Not BuilderChatContextRegistry.TryGet(chatId, builderContext) Then
            Return Nothing
        End If

        If Me.handleSpecializedExtensionRequestAsync IsNot Nothing Then
            Return Nothing
        End If

        Dim snapshot As BridgitWorkContextSnapshot = builderContext.GetWorkContextSnapshot()

        If snapshot Is Nothing OrElse snapshot.Contexts Is Nothing OrElse snapshot.Contexts.Count = 0 Then
            Return Nothing
        End If

        Dim requestText As String = ExtractCurrentUserRequestText(messages)
        Dim history As IReadOnlyList(Of ChatMessage) = Nothing
        Dim contextPromptHistory As IReadOnlyList(Of String) = BuildRoutingPriorUserRequests(history)
        ' Voice workflow requests skip both prompts below and fall through to Nothing.
        Dim shouldProcessVoiceWorkflow As Boolean = DesignerVoiceWorkflowQueue.ShouldProcessVoiceWorkflowRequest(chatId, messages)

        If Not shouldProcessVoiceWorkflow Then
            ' A switch prompt is returned only when a selected context id is recorded for the chat
            ' and differs from the snapshot's pending context, and only if the builder context
            ' accepts the selection. That call may update the snapshot before the prompt is built
            ' from it.
            Dim selectedContextId = BridgitWorkContextSnapshot.ResolveSelectedContextId(chatId)
            If Not String.IsNullOrWhiteSpace(selectedContextId) AndAlso
               Not String.IsNullOrWhiteSpace(snapshot.PendingContextId) AndAlso
               Not String.Equals(snapshot.PendingContextId, selectedContextId, StringComparison.Ordinal) AndAlso
               builderContext.TrySelectWorkContext(selectedContextId, snapshot) Then
                Return New ChatResponse(New ChatMessage(ChatRole.Assistant, BuildWorkContextSwitchPrompt(snapshot))) With {
                    .ResponseId = $"{chatId}_work_context_selection",
                    .FinishReason = ChatFinishReason.Stop
                }
            End If

            ' Without a switch, a snapshot that requires explicit selection but has none selected
            ' gets a selection prompt. Both prompts share the same response id suffix.
            If snapshot.RequiresExplicitContextSelection AndAlso
               String.IsNullOrWhiteSpace(snapshot.SelectedContextId) Then
                Return New ChatResponse(New ChatMessage(ChatRole.Assistant, BuildWorkContextSelectionPrompt(snapshot))) With {
                    .ResponseId = $"{chatId}_work_context_selection",
                    .FinishReason = ChatFinishReason.Stop
                }
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' When the user picked the context that was pending and an original request was saved, that
    ''' saved request is replayed. Otherwise a source message carrying the internal marker is
    ''' forwarded unchanged, and any other case forwards the plain request.
    ''' </summary>
    Private Shared Function BuildWorkContextForwardedRequest(snapshot As BridgitWorkContextSnapshot, selectedContextId As String, request As String, sourceMessage As String) As String
        If String.Equals(snapshot.PendingContextId, selectedContextId, StringComparison.Ordinal) AndAlso
           Not String.IsNullOrWhiteSpace(snapshot.PendingOriginalRequest) Then
            Return snapshot.PendingOriginalRequest
        End If

        Return If(ContainsReportBuilderInternalMarker(sourceMessage), sourceMessage, request)
    End Function

    ''' <summary>
    ''' The latest user message is excluded and only earlier user messages are collected. With user
    ''' messages at indexes 0, 2, 5 and 7, indexes 0, 2 and 5 are collected and the last three are
    ''' kept. With a single user message, the result is empty.
    ''' </summary>
    Friend Shared Function BuildRoutingPriorUserRequests(history As IReadOnlyList(Of ChatMessage)) As IReadOnlyList(Of String)
        If history Is Nothing Then Return Array.Empty(Of String)()

        Dim lastUserIndex As Integer = -1
        For i As Integer = history.Count - 1 To 0 Step -1
            If history(i)?.Role = ChatRole.User Then
                lastUserIndex = i
                Exit For
            End If
        Next

        Dim priorUserRequests As New List(Of String)()
        For i As Integer = 0 To lastUserIndex - 1
            Dim historical = history(i)
            If historical Is Nothing OrElse historical.Role <> ChatRole.User OrElse String.IsNullOrWhiteSpace(historical.Text) Then
                Continue For
            End If

            Dim text As String = historical.Text
            ' Marker-bearing messages are replaced by their embedded voice workflow request. They
            ' are dropped entirely when no such request can be extracted, so internal text never
            ' reaches the result.
            If ContainsReportBuilderInternalMarker(text) Then
                Dim voiceRequest As String = Nothing
                If Not TryExtractReportBuilderVoiceWorkflowRequest(text, voiceRequest) Then
                    Continue For
                End If
                text = voiceRequest
            End If

            priorUserRequests.Add(text)
        Next

        Return priorUserRequests.TakeLast(3).ToArray()
    End Function

    ''' <summary>
    ''' The voice workflow queue is told that routing was accepted before the response is built.
    ''' Every caller of this helper therefore records acceptance, even with a Nothing chat id or
    ''' request text.
    ''' </summary>
    Private Shared Function WorkContextResponse(text As String, responseId As String, Optional chatId As String = Nothing, Optional requestText As String = Nothing) As ChatResponse
        DesignerVoiceWorkflowQueue.AcceptContextRouting(chatId, requestText)
        Return New ChatResponse(New ChatMessage(ChatRole.Assistant, text)) With {
                    .ResponseId = responseId,
                    .FinishReason = ChatFinishReason.Stop
                }
    End Function

    Partial Private NotInheritable Class PreparedChatRequest
        Public Property ChatId As String
        Public Property EffectiveMessages As IEnumerable(Of ChatMessage)
        Public Property SessionMessages As IReadOnlyList(Of ChatMessage)
        Public Property Options As ChatOptions
        Public Property ViewerReportProcessingTurn As Boolean
    End Class

End Class
