' Saves the active chat to a JSON history file and keeps the history accordion, the status bar
' caption and the open context in step with those files. SaveActiveChatHistory picks or creates a
' history name with ResolveActiveChatHistoryName, writes the file through SaveChatHistory, then
' queues a background title request. When a title comes back, ApplyGeneratedChatHistoryTitle
' returns to the UI thread and renames the file, the accordion element, the cached metadata and
' every name map that still holds the old name. The flag _selectingChatHistoryProgrammatically is
' set around each accordion change made here and restored afterwards. Option Compare Text makes
' the Select Case string matches below case-insensitive.
Option Compare Text
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Threading
Imports DevExpress.AIIntegration
Imports DevExpress.AIIntegration.Blazor.Chat
Imports DevExpress.AIIntegration.WinForms.Chat
Imports DevExpress.Utils
Imports Newtonsoft.Json.Linq
Imports DevExpress.XtraBars.Navigation

Partial Public Class BridgeIt_Form
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IBridgitWorkContextHost
    Implements IBridgitViewParameterWorkflowHost

    ''' <summary>
    ''' The key from settings wins; the OPENAI_API_KEY environment variable is read only when the
    ''' setting is blank.
    ''' </summary>
    Private Shared Function ResolveOpenAiApiKey() As String
        If Not String.IsNullOrWhiteSpace(VDMSettings.Bridgit_APIKey) Then
            Return VDMSettings.Bridgit_APIKey
        End If

        Return Environment.GetEnvironmentVariable("OPENAI_API_KEY")
    End Function

    ''' <summary>
    ''' Maps a saved history name back to a chat type string, or "" when nothing matches. The order
    ''' of checks matters: "Finished Reports Designer …" must be tested before the "Finished Report"
    ''' prefix, and "Visualize Designer …" before the "Visualize" prefix. Otherwise both designer
    ''' names would be read as viewers. Names built by GetStandaloneContextHistoryBaseName come back
    ''' to their own type here, for example "Sales Dashboard" gives VizViewer.
    ''' </summary>
    Private Shared Function InferHistoryChatTypeFromName(historyName As String) As String
        Dim value As String = (If(historyName, "")).Trim()
        If String.IsNullOrWhiteSpace(value) Then
            Return ""
        End If

        If value.StartsWith("Query Building", StringComparison.OrdinalIgnoreCase) Then
            Return BridgitChatType.ReportBuilder.ToString()
        End If

        If value.IndexOf("Finished Reports Designer", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           value.IndexOf("Report Design", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return BridgitChatType.FRDesigner.ToString()
        End If

        If value.IndexOf("Visualize Designer", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           value.IndexOf("Visual Design", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return BridgitChatType.VizDesigner.ToString()
        End If

        If value.IndexOf("Dashboard", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           value.StartsWith("Visualize", StringComparison.OrdinalIgnoreCase) Then
            Return BridgitChatType.VizViewer.ToString()
        End If

        ' A viewer chat is named "<view> Summary <time>". The leading space keeps the main window's
        ' "Summary_..." chats (Ask Bridgit on the summary grid) general.
        If value.StartsWith("Finished Report", StringComparison.OrdinalIgnoreCase) OrElse
           value.IndexOf(" Summary", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return BridgitChatType.FRViewer.ToString()
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Joins the available facts with " • " separators. For example, a file with ChatType
    ''' "FRViewer", no ContextLabel, ConnectionName "Sales", ViewName "Sales", TurnCount 1 and
    ''' TotalTokens 12345 gives "Updated &lt;local time&gt; • Finished Report • Sales • 1 turn •
    ''' 12,345 tokens". The second "Sales" is dropped as a duplicate.
    ''' </summary>
    Private Function BuildChatHistoryStatusText(historyName As String, metadata As ChatHistoryFileDto) As String
        If metadata Is Nothing Then
            Return ""
        End If

        Dim parts As New List(Of String)()
        ' UpdatedAtUtc is preferred; CreatedAtUtc is the fallback for files that were never
        ' updated.
        Dim timestamp As DateTime? = If(metadata.UpdatedAtUtc, metadata.CreatedAtUtc)
        If timestamp.HasValue Then
            parts.Add("Updated " & FormatHistoryTimestamp(timestamp.Value))
        End If

        AddStatusPart(parts, If(metadata.ContextLabel, ResolveChatTypeDisplayLabel(metadata.ChatType)))
        AddStatusPart(parts, metadata.ConnectionName)
        AddStatusPart(parts, metadata.ViewName)

        If metadata.TurnCount.HasValue AndAlso metadata.TurnCount.Value > 0 Then
            parts.Add(metadata.TurnCount.Value.ToString(System.Globalization.CultureInfo.CurrentCulture) & If(metadata.TurnCount.Value = 1, " turn", " turns"))
        End If

        If metadata.TotalTokens.HasValue AndAlso metadata.TotalTokens.Value > 0 Then
            parts.Add(metadata.TotalTokens.Value.ToString("N0", System.Globalization.CultureInfo.CurrentCulture) & " tokens")
        End If

        ' The bare history name is shown only when the metadata yielded no part at all.
        If parts.Count = 0 AndAlso Not String.IsNullOrWhiteSpace(historyName) Then
            Return historyName.Trim()
        End If

        Return String.Join("  •  ", parts)
    End Function

    ''' <summary>
    ''' Skips blank values and any value already present, ignoring case, so the same text never
    ''' shows twice in the caption.
    ''' </summary>
    Private Shared Sub AddStatusPart(parts As List(Of String), value As String)
        If parts Is Nothing Then Return
        Dim text = (If(value, "")).Trim()
        If String.IsNullOrWhiteSpace(text) Then Return
        If parts.Any(Function(existing) String.Equals(existing, text, StringComparison.OrdinalIgnoreCase)) Then Return
        parts.Add(text)
    End Sub

    ''' <summary>
    ''' The stored value is normalized to UTC first so that ConvertTimeFromUtc accepts it, then
    ''' shown in local time.
    ''' </summary>
    Private Shared Function FormatHistoryTimestamp(value As DateTime) As String
        Return TimeZoneInfo.ConvertTimeFromUtc(NormalizeUtcDate(value), TimeZoneInfo.Local).ToString(
            "MMM d, yyyy h:mm tt",
            System.Globalization.CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' An unknown, null or blank type falls to "General Chat". Because of Option Compare Text,
    ''' "frviewer" matches "FRViewer" too.
    ''' </summary>
    Private Shared Function ResolveChatTypeDisplayLabel(chatType As String) As String
        Select Case (If(chatType, "")).Trim()
            Case "ReportBuilder"
                Return "Query Building"
            Case "FRViewer"
                Return "Finished Report"
            Case "VizViewer"
                Return "Visualize"
            Case "FRDesigner"
                Return "Finished Reports Designer"
            Case "VizDesigner"
                Return "Visualize Designer"
            Case "Analysis"
                Return "Analysis"
            Case Else
                Return "General Chat"
        End Select
    End Function

    Private Sub UpdateSelectedChatHistoryStatus(historyName As String, metadata As ChatHistoryFileDto)
        If BarStaticItemTokens Is Nothing Then Return
        BarStaticItemTokens.Caption = BuildChatHistoryStatusText(historyName, metadata)
    End Sub

    ''' <summary>
    ''' Overwrites the file at path with the chat's current messages plus metadata. The existing
    ''' file is read first so its metadata can feed BuildChatHistoryMetadata. A string in aiChat.Tag
    ''' is used as the chat id; a null or blank id falls back to BridgitChatId.
    ''' </summary>
    Public Sub SaveChatHistory(path As String)
        Dim msgs = aiChat.SaveMessages().Select(Function(m) ToDto(m)).ToArray()
        Dim chatId As String = If(TryCast(aiChat.Tag, String), BridgitChatId)
        Dim latestResponseId As String = Nothing

        Dim existingMetadata = TryReadChatHistoryFile(path)
        If String.IsNullOrWhiteSpace(chatId) Then chatId = BridgitChatId
        ' When ChatTurnState knows a newer response id for this chat, it replaces the form's
        ' lastResponseId before that value is written. A blank id is stored as null.
        If ChatTurnState.TryGetLastResponseId(chatId, latestResponseId) Then
            lastResponseId = latestResponseId
        End If

        Dim historyMetadata = BuildChatHistoryMetadata(path, chatId, msgs, existingMetadata)
        Dim historyFile As New ChatHistoryFileDto With {
            .DesignerChain = DesignerResponseChain.Export(chatId),
            .ChatId = chatId,
            .LastResponseId = If(String.IsNullOrWhiteSpace(lastResponseId), Nothing, lastResponseId),
            .CreatedAtUtc = historyMetadata.CreatedAtUtc,
            .UpdatedAtUtc = historyMetadata.UpdatedAtUtc,
            .ChatType = historyMetadata.ChatType,
            .ContextLabel = historyMetadata.ContextLabel,
            .ConnectionName = historyMetadata.ConnectionName,
            .ViewName = historyMetadata.ViewName,
            .MessageCount = historyMetadata.MessageCount,
            .TurnCount = historyMetadata.TurnCount,
            .TotalTokens = historyMetadata.TotalTokens,
            .Messages = msgs
        }

        File.WriteAllText(path, JsonSerializer.Serialize(historyFile, JsonOpts))
        Dim historyName As String = System.IO.Path.GetFileNameWithoutExtension(path)
        ' The cache is updated after the write so later status lookups match what is on disk.
        CacheChatHistoryMetadata(historyName, historyFile)
        RefreshSelectedChatHistoryStatusIfCurrent(historyName, historyFile)
    End Sub

    ''' <summary>
    ''' Only the accordion element whose text matches historyName, ignoring case and surrounding
    ''' spaces, gets its status caption refreshed. Saving a history that is not selected leaves the
    ''' caption alone.
    ''' </summary>
    Private Sub RefreshSelectedChatHistoryStatusIfCurrent(historyName As String, metadata As ChatHistoryFileDto)
        If AccordionChatHistory Is Nothing OrElse AccordionChatHistory.SelectedElement Is Nothing Then Return

        Dim selectedName = (If(AccordionChatHistory.SelectedElement.Text, "")).Trim()
        If String.IsNullOrWhiteSpace(selectedName) Then Return
        If Not String.Equals(selectedName, (If(historyName, "")).Trim(), StringComparison.OrdinalIgnoreCase) Then Return

        UpdateSelectedChatHistoryStatus(selectedName, EnsureChatHistoryDisplayMetadata(selectedName, metadata))
    End Sub

    ''' <summary>
    ''' A chat is saved only when SaveMessages succeeds and holds at least one user or assistant
    ''' message with text. A failing SaveMessages is treated as nothing to save. The work context is
    ''' remembered before the file is written, and title generation is queued last so it works from
    ''' the name that was just saved.
    ''' </summary>
    Private Sub SaveActiveChatHistory()
        If aiChat Is Nothing Then Return

        Dim messages As BlazorChatMessage()
        Try
            Dim saved = aiChat.SaveMessages()
            If saved Is Nothing Then Return
            messages = saved.ToArray()
        Catch
            Return
        End Try

        If Not HasUserFacingChatMessages(messages) Then Return

        Dim historyName = ResolveActiveChatHistoryName(True)
        If String.IsNullOrWhiteSpace(historyName) Then Return

        RememberWorkContextHistory(historyName, messages)
        SaveChatHistory(BuildChatHistoryPath(historyName))
        QueueChatHistoryTitleGeneration(historyName, messages)
    End Sub

    ''' <summary>
    ''' Picks the history name in priority order. An open work context name wins. In general mode
    ''' the selected accordion entry is used, else a new selected "Chat MMddyyyy_HHmmss" entry is
    ''' made. In a standalone context there is one history per context key, kept in
    ''' _standaloneContextHistoryNames. With createIfMissing False, "" is returned instead of
    ''' creating anything.
    ''' </summary>
    Private Function ResolveActiveChatHistoryName(Optional createIfMissing As Boolean = True) As String
        If Not String.IsNullOrWhiteSpace(_workContextHistoryName) Then
            Return _workContextHistoryName
        End If

        If _standaloneContextType = BridgitChatType.None Then
            If AccordionChatHistory IsNot Nothing AndAlso AccordionChatHistory.SelectedElement IsNot Nothing Then
                Return (If(AccordionChatHistory.SelectedElement.Text, "")).Trim()
            End If

            If Not createIfMissing Then Return ""

            Return CreateChatHistoryEntry("Chat " & DateTime.Now.ToString("MMddyyyy_HHmmss"), True)
        End If

        Dim contextKey = BuildStandaloneContextKey()
        ' A blank key or the plain "Bridgit" key gives no history, so nothing is saved for it.
        If String.IsNullOrWhiteSpace(contextKey) OrElse String.Equals(contextKey, "Bridgit", StringComparison.Ordinal) Then
            Return ""
        End If

        Dim existingName As String = Nothing
        If _standaloneContextHistoryNames.TryGetValue(contextKey, existingName) AndAlso Not String.IsNullOrWhiteSpace(existingName) Then
            Return existingName
        End If

        If Not createIfMissing Then Return ""

        ' Standalone entries are created without being selected, so the user's current accordion
        ' selection is kept.
        Dim historyName = CreateChatHistoryEntry(GetStandaloneContextHistoryBaseName() & " " & DateTime.Now.ToString("MMddyyyy_HHmmss"), False)
        If Not String.IsNullOrWhiteSpace(historyName) Then
            _standaloneContextHistoryNames(contextKey) = historyName
        End If

        Return historyName
    End Function

    ''' <summary>
    ''' Inserts the new element at the top of the root group and returns its final unique name, or
    ''' "" when there is no root group. Each context button comes from the accordion's group set in
    ''' order 2, 1, 0. The programmatic-selection flag is saved and restored in Finally, so a nested
    ''' call keeps the outer value even if insertion throws.
    ''' </summary>
    Private Function CreateChatHistoryEntry(baseName As String, selectElement As Boolean) As String
        EnsureChatHistoryRootGroup()
        If RootGroup Is Nothing Then Return ""

        Dim historyName = EnsureUniqueChatHistoryName(baseName)
        Dim newElement = FindChatHistoryElement(historyName)

        If newElement Is Nothing Then
            newElement = New AccordionControlElement() With {.Style = ElementStyle.Item, .Text = historyName}
            newElement.ContextButtons.Add(AccordionChatHistory.GroupContextButtons(2))
            newElement.ContextButtons.Add(AccordionChatHistory.GroupContextButtons(1))
            newElement.ContextButtons.Add(AccordionChatHistory.GroupContextButtons(0))
            Dim oldSelecting = _selectingChatHistoryProgrammatically
            Try
                _selectingChatHistoryProgrammatically = True
                RootGroup.Elements.Insert(0, newElement)
            Finally
                _selectingChatHistoryProgrammatically = oldSelecting
            End Try
        End If

        If selectElement Then
            Dim oldSelecting = _selectingChatHistoryProgrammatically
            Try
                _selectingChatHistoryProgrammatically = True
                AccordionChatHistory.SelectedElement = newElement
            Finally
                _selectingChatHistoryProgrammatically = oldSelecting
            End Try
        End If

        Return historyName
    End Function

    ''' <summary>
    ''' The first top-level accordion element is used as the root group the first time one is
    ''' needed.
    ''' </summary>
    Private Sub EnsureChatHistoryRootGroup()
        If RootGroup Is Nothing AndAlso AccordionChatHistory IsNot Nothing AndAlso AccordionChatHistory.Elements.Count <> 0 Then
            RootGroup = AccordionChatHistory.Elements(0)
        End If
    End Sub

    ''' <summary>
    ''' Matching trims spaces and ignores case, in line with how names are compared elsewhere in
    ''' this class.
    ''' </summary>
    Private Function FindChatHistoryElement(historyName As String) As AccordionControlElement
        EnsureChatHistoryRootGroup()
        If RootGroup Is Nothing OrElse String.IsNullOrWhiteSpace(historyName) Then Return Nothing

        For Each element As AccordionControlElement In RootGroup.Elements
            If String.Equals((If(element.Text, "")).Trim(), historyName.Trim(), StringComparison.OrdinalIgnoreCase) Then
                Return element
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' With a view name the base reads "&lt;view&gt; Summary", "&lt;view&gt; Dashboard",
    ''' "&lt;view&gt; Report Design" or "&lt;view&gt; Visual Design". InferHistoryChatTypeFromName
    ''' recognizes each of these. Without a view name, the fixed label for the context type is used.
    ''' </summary>
    Private Function GetStandaloneContextHistoryBaseName() As String
        Dim entityName = GetStandaloneContextEntityName()
        If Not String.IsNullOrWhiteSpace(entityName) Then
            Select Case _standaloneContextType
                Case BridgitChatType.FRViewer
                    Return entityName & " Summary"
                Case BridgitChatType.VizViewer
                    Return entityName & " Dashboard"
                Case BridgitChatType.FRDesigner
                    Return entityName & " Report Design"
                Case BridgitChatType.VizDesigner
                    Return entityName & " Visual Design"
            End Select
        End If

        Select Case _standaloneContextType
            Case BridgitChatType.ReportBuilder
                Return "Query Building"
            Case BridgitChatType.FRViewer
                Return "Finished Report"
            Case BridgitChatType.VizViewer
                Return "Visualize"
            Case BridgitChatType.FRDesigner
                Return "Finished Reports Designer"
            Case BridgitChatType.VizDesigner
                Return "Visualize Designer"
            Case Else
                Return "Chat"
        End Select
    End Function

    ''' <summary>
    ''' Only the four viewer and designer contexts carry a view name; the other types give "".
    ''' </summary>
    Private Function GetStandaloneContextEntityName() As String
        Select Case _standaloneContextType
            Case BridgitChatType.FRViewer, BridgitChatType.VizViewer, BridgitChatType.FRDesigner, BridgitChatType.VizDesigner
                Return CleanContextEntityName(GetCurrentViewName())
        End Select

        Return ""
    End Function

    ''' <summary>
    ''' Any failure reading the current view is treated as having no view.
    ''' </summary>
    Private Shared Function GetCurrentViewName() As String
        Try
            Dim view As ViewInfo = RunInfo.ReturnView()
            Return If(view?.ViewName, "")
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' For example, "sales_by-region.rpt" becomes "sales_by-region", then "sales by region", and
    ''' the result is capped at 42 characters. If the value is not a valid path, the extension step
    ''' is skipped and the raw text is kept.
    ''' </summary>
    Private Shared Function CleanContextEntityName(value As String) As String
        Dim entityName = (If(value, "")).Trim()
        If String.IsNullOrWhiteSpace(entityName) Then Return ""

        Try
            entityName = IO.Path.GetFileNameWithoutExtension(entityName)
        Catch
        End Try

        entityName = entityName.Replace("_", " ").Replace("-", " ")
        entityName = System.Text.RegularExpressions.Regex.Replace(entityName, "\s+", " ").Trim()
        Return TrimChatHistoryName(entityName, 42)
    End Function

    ''' <summary>
    ''' The history name is used directly as the file name. That is why names go through
    ''' SanitizeChatHistoryName before use.
    ''' </summary>
    Private Shared Function BuildChatHistoryPath(historyName As String) As String
        Return Path.Combine(VDMSettings.BridgitChatHistoryDirectory, historyName & ".json")
    End Function

    ''' <summary>
    ''' Adds " 2", " 3" and so on until the name is free in both the accordion and the history
    ''' folder, so "Chat" becomes "Chat 2" when "Chat" is taken. The base is cut short enough that
    ''' base plus suffix stays within MaxChatHistoryNameLength. A name that sanitizes to blank
    ''' becomes "Chat".
    ''' </summary>
    Private Function EnsureUniqueChatHistoryName(baseName As String, Optional currentName As String = Nothing) As String
        Dim historyName = SanitizeChatHistoryName(baseName)
        If String.IsNullOrWhiteSpace(historyName) Then
            historyName = "Chat"
        End If

        Dim candidate = historyName
        Dim suffixNumber = 2
        While ChatHistoryNameExists(candidate, currentName)
            Dim suffix = " " & suffixNumber.ToString()
            Dim maxBaseLength = Math.Max(1, MaxChatHistoryNameLength - suffix.Length)
            candidate = TrimChatHistoryName(historyName, maxBaseLength) & suffix
            suffixNumber += 1
        End While

        Return candidate
    End Function

    ''' <summary>
    ''' A blank candidate counts as taken. currentName counts as free, so a rename may keep the
    ''' element's own name.
    ''' </summary>
    Private Function ChatHistoryNameExists(candidate As String, currentName As String) As Boolean
        If String.IsNullOrWhiteSpace(candidate) Then Return True
        If Not String.IsNullOrWhiteSpace(currentName) AndAlso String.Equals(candidate, currentName, StringComparison.OrdinalIgnoreCase) Then Return False
        If FindChatHistoryElement(candidate) IsNot Nothing Then Return True
        Return IO.File.Exists(BuildChatHistoryPath(candidate))
    End Function

    ''' <summary>
    ''' Each invalid file-name character, double quote and apostrophe becomes a space. Runs of
    ''' whitespace collapse to one space, and leading or trailing spaces, dots, hyphens and
    ''' underscores are removed before the length cap.
    ''' </summary>
    Private Shared Function SanitizeChatHistoryName(value As String) As String
        Dim name = (If(value, "")).Trim()
        If String.IsNullOrWhiteSpace(name) Then Return ""

        For Each badChar In IO.Path.GetInvalidFileNameChars()
            name = name.Replace(badChar, " "c)
        Next

        name = name.Replace("""", " ").Replace("'", " ")
        name = System.Text.RegularExpressions.Regex.Replace(name, "\s+", " ").Trim(" "c, "."c, "-"c, "_"c)
        Return TrimChatHistoryName(name, MaxChatHistoryNameLength)
    End Function

    ''' <summary>
    ''' After cutting, trailing separators are stripped, so the result can be shorter than
    ''' maxLength.
    ''' </summary>
    Private Shared Function TrimChatHistoryName(value As String, maxLength As Integer) As String
        Dim name = (If(value, "")).Trim()
        If name.Length <= maxLength Then Return name
        Return name.Substring(0, maxLength).Trim(" "c, "."c, "-"c, "_"c)
    End Function

    ''' <summary>
    ''' System and other roles, as well as messages with blank content, do not count.
    ''' </summary>
    Private Shared Function HasUserFacingChatMessages(messages As IEnumerable(Of BlazorChatMessage)) As Boolean
        If messages Is Nothing Then Return False

        Return messages.Any(Function(message)
                                If message Is Nothing Then Return False
                                If Not IsUserFacingChatRole(message.Role) Then Return False
                                Return Not String.IsNullOrWhiteSpace(If(message.Content, ""))
                            End Function)
    End Function

    Private Shared Function IsUserFacingChatRole(role As ChatMessageRole) As Boolean
        Return role = ChatMessageRole.User OrElse role = ChatMessageRole.Assistant
    End Function

    ''' <summary>
    ''' The title context is built here on the UI thread, because it reads form state, before work
    ''' moves to a pool thread. Any exception from generating or applying the title is caught and
    ''' discarded. The history then keeps its timestamped name.
    ''' </summary>
    Private Async Sub QueueChatHistoryTitleGeneration(historyName As String, messages As BlazorChatMessage())
        Dim loopBackName = historyName
        Dim titleContext = BuildChatHistoryTitleContext()
        Dim latestMessages = If(messages, Array.Empty(Of BlazorChatMessage)())

        Await Task.Run(Async Function()
                           Try
                               Dim title = Await GenerateChatHistoryTitleAsync(latestMessages, titleContext, CancellationToken.None)
                               ApplyGeneratedChatHistoryTitle(loopBackName, title)
                           Catch
                           End Try
                       End Function)
    End Sub

    ''' <summary>
    ''' Returns Nothing when there is no API key, when both the conversation and the context are
    ''' empty, or when the service replies with a non-success status. Each call uses its own
    ''' HttpClient with a 30-second timeout. ConfigureAwait(False) lets continuations run off the UI
    ''' thread. Bridgit_ApiBaseUrl is joined directly to "v1/responses", so it must end with a
    ''' slash.
    ''' </summary>
    Private Async Function GenerateChatHistoryTitleAsync(messages As BlazorChatMessage(), titleContext As String, cancellationToken As System.Threading.CancellationToken) As Task(Of String)
        Dim apiKey = ResolveOpenAiApiKey()
        If String.IsNullOrWhiteSpace(apiKey) Then
            Return Nothing
        End If

        Dim titleSource = BuildChatTitleSource(messages)
        If String.IsNullOrWhiteSpace(titleSource) AndAlso String.IsNullOrWhiteSpace(titleContext) Then
            Return Nothing
        End If

        Dim requestJson = JsonSerializer.SerializeToElement(New With {
            .model = "gpt-5.3-codex",
            .instructions = "Create concise save names. Return only one short title with no quotes, no trailing punctuation, and no bullets.",
            .input = "Create a concise title of 3 to 7 words for this saved chat. Focus on the user's task and avoid generic names like Chat.

Context:
" & If(String.IsNullOrWhiteSpace(titleContext), "(none)", titleContext) & "

Conversation:
" & titleSource,
            .max_output_tokens = 48,
            .store = False
        })

        Using client As New HttpClient()
            client.Timeout = TimeSpan.FromSeconds(30)
            client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", apiKey)

            Using request As New HttpRequestMessage(HttpMethod.Post, GlobalVars.VDMSettings.Bridgit_ApiBaseUrl & "v1/responses")
                request.Content = New StringContent(requestJson.ToString(), Encoding.UTF8, "application/json")

                Using response = Await client.SendAsync(request, cancellationToken).ConfigureAwait(False)
                    Dim body As String = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)

                    If Not response.IsSuccessStatusCode Then
                        Return Nothing
                    End If

                    Dim json = JObject.Parse(body)
                    Return ExtractResponsesOutputText(json)
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Builds lines such as "User: …" and "Assistant: …" from user and assistant messages only.
    ''' Each message is capped at 700 characters. Building stops once the text reaches
    ''' MaxChatTitleSourceCharacters, and the total is then trimmed to that limit.
    ''' </summary>
    Private Shared Function BuildChatTitleSource(messages As IEnumerable(Of BlazorChatMessage)) As String
        If messages Is Nothing Then Return ""

        Dim sb As New System.Text.StringBuilder()
        For Each message In messages
            If message Is Nothing OrElse Not IsUserFacingChatRole(message.Role) Then Continue For
            Dim text = NormalizeChatTitleSourceText(message.Content)
            If String.IsNullOrWhiteSpace(text) Then Continue For

            If sb.Length > 0 Then sb.AppendLine()
            sb.Append(message.Role.ToString()).Append(": ").Append(text)
            If sb.Length >= MaxChatTitleSourceCharacters Then Exit For
        Next

        Return TrimPromptText(sb.ToString(), MaxChatTitleSourceCharacters)
    End Function

    ''' <summary>
    ''' Gives the title request the context type, the cleaned view name and today's date, one per
    ''' line.
    ''' </summary>
    Private Function BuildChatHistoryTitleContext() As String
        Dim parts As New List(Of String)()
        Select Case _standaloneContextType
            Case BridgitChatType.FRViewer
                parts.Add("Context type: finished report summary")
            Case BridgitChatType.VizViewer
                parts.Add("Context type: dashboard summary")
            Case BridgitChatType.FRDesigner
                parts.Add("Context type: finished report designer")
            Case BridgitChatType.VizDesigner
                parts.Add("Context type: visualize designer")
            Case BridgitChatType.ReportBuilder
                parts.Add("Context type: query building")
        End Select

        Dim viewName = GetStandaloneContextEntityName()
        If Not String.IsNullOrWhiteSpace(viewName) Then
            parts.Add("View name: " & viewName)
        End If

        parts.Add("Run date: " & DateTime.Now.ToString("MMM d, yyyy"))

        If parts.Count = 0 Then Return ""
        Return String.Join(ControlChars.CrLf, parts)
    End Function

    ''' <summary>
    ''' A message that starts with the chat id marker is left out of the title source.
    ''' </summary>
    Private Shared Function NormalizeChatTitleSourceText(value As String) As String
        Dim text = (If(value, "")).Trim()
        If String.IsNullOrWhiteSpace(text) Then Return ""
        If text.StartsWith("[[BRIDGIT_CHAT_ID:", StringComparison.OrdinalIgnoreCase) Then Return ""
        text = System.Text.RegularExpressions.Regex.Replace(text, "\s+", " ")
        Return TrimPromptText(text, 700)
    End Function

    Private Shared Function TrimPromptText(value As String, maxLength As Integer) As String
        Dim text = (If(value, "")).Trim()
        If text.Length <= maxLength Then Return text
        Return text.Substring(0, maxLength).Trim()
    End Function

    ''' <summary>
    ''' Collects every non-blank "text" value under output[].content[], one per line. An item
    ''' without a content array is skipped, and a reply with no output array gives "".
    ''' </summary>
    Private Shared Function ExtractResponsesOutputText(json As JObject) As String
        Dim output = TryCast(json("output"), JArray)
        If output Is Nothing Then Return ""

        Dim sb As New System.Text.StringBuilder()
        For Each item In output
            Dim content = TryCast(item("content"), JArray)
            If content Is Nothing Then Continue For
            For Each part In content
                Dim text = If(part("text")?.ToString(), "")
                If Not String.IsNullOrWhiteSpace(text) Then
                    If sb.Length > 0 Then sb.AppendLine()
                    sb.Append(text.Trim())
                End If
            Next
        Next

        Return sb.ToString().Trim()
    End Function

    ''' <summary>
    ''' True for names that start with one of the default prefixes followed by a space, underscore,
    ''' hyphen or the end of the name. Also true for names that end in Report, Dashboard, Summary or
    ''' Design followed by an 8-digit and 6-digit timestamp. Names the user has given, and most
    ''' generated titles, fail this test, so they are not renamed again.
    ''' </summary>
    Private Shared Function IsAutoGeneratedHistoryName(historyName As String) As Boolean
        Dim value = (If(historyName, "")).Trim()
        If String.IsNullOrWhiteSpace(value) Then Return False

        Return System.Text.RegularExpressions.Regex.IsMatch(
            value,
            "^(Chat|Logs|Query Building|Finished Report|Visualize|Finished Reports Designer|Visualize Designer)(?:[\s_-]|$)|\b(Report|Dashboard|Summary|Design)\s+\d{8}_\d{6}$",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    Private Sub ApplyGeneratedChatHistoryTitle(oldName As String, generatedTitle As String)
        If IsDisposed OrElse Disposing Then Return
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() ApplyGeneratedChatHistoryTitle(oldName, generatedTitle)))
            Return
        End If

        If String.IsNullOrWhiteSpace(oldName) OrElse String.IsNullOrWhiteSpace(generatedTitle) Then Return

        Dim chatElement = FindChatHistoryElement(oldName)
        If chatElement Is Nothing OrElse Not IsAutoGeneratedHistoryName(chatElement.Text) Then Return

        Dim newName = EnsureUniqueChatHistoryName(generatedTitle, chatElement.Text)
        If String.IsNullOrWhiteSpace(newName) OrElse String.Equals(chatElement.Text, newName, StringComparison.OrdinalIgnoreCase) Then Return

        ' Files are moved before any in-memory name changes. If a move throws, the method returns
        ' and the element keeps its old name. The designer .vdmbh file is moved only when nothing
        ' already sits at its new path.
        Dim oldPath = BuildChatHistoryPath(chatElement.Text)
        Dim newPath = BuildChatHistoryPath(newName)
        Try
            If File.Exists(oldPath) Then
                File.Move(oldPath, newPath)
            End If

            Dim oldDesignerPath = Path.ChangeExtension(oldPath, ".vdmbh")
            Dim newDesignerPath = Path.ChangeExtension(newPath, ".vdmbh")
            If File.Exists(oldDesignerPath) AndAlso Not File.Exists(newDesignerPath) Then
                File.Move(oldDesignerPath, newDesignerPath)
            End If
        Catch
            Return
        End Try

        Dim previousName = chatElement.Text
        ' The open work context follows the rename so that later saves write to the new file.
        If String.Equals(_workContextHistoryName, previousName, StringComparison.OrdinalIgnoreCase) Then
            _workContextHistoryName = newName
        End If

        Dim oldSelecting = _selectingChatHistoryProgrammatically
        Try
            _selectingChatHistoryProgrammatically = True
            chatElement.Text = newName
        Finally
            _selectingChatHistoryProgrammatically = oldSelecting
        End Try

        MoveCachedChatHistoryMetadata(previousName, newName)
        If AccordionChatHistory.SelectedElement Is chatElement Then
            UpdateSelectedChatHistoryStatus(newName, ResolveChatHistoryMetadata(newName))
        End If

        ' The keys are copied to a list first so the dictionary can be changed inside the loop.
        ' Every context pointing at the old name is moved to the new one.
        For Each contextName In _standaloneContextHistoryNames.Keys.ToList()
            If String.Equals(_standaloneContextHistoryNames(contextName), previousName, StringComparison.OrdinalIgnoreCase) Then
                _standaloneContextHistoryNames(contextName) = newName
            End If
        Next
    End Sub

End Class
