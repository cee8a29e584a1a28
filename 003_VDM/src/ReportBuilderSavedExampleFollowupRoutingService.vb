' Decides whether a follow-up reply in the report builder's saved-example flow, such as "3" or
' "what filters do those use", should be rewritten as a retrieval of saved examples instead of an
' edit of the current SQL. NormalizeNumberReference and NormalizeCollectiveFilter read the request
' context, change the intent payload in place, and return True only after rewriting it through
' ApplySavedExampleRetrievalDecision. Reference numbers come from the latest user message, cut
' down to its wrapped workflow request, and otherwise from the effective user request. Context
' checks (active selection, current SQL, text normalization) go through injected callbacks, and
' each one falls back to a default when it is not set.
Imports System.Text.RegularExpressions

Friend NotInheritable Class ReportBuilderSavedExampleFollowupRoutingService

    ''' <summary>
    ''' Never Nothing after construction, though any delegate inside it may be unset; each wrapper
    ''' method at the end of the class supplies a fallback for that case.
    ''' </summary>
    Private ReadOnly _callbacks As ReportBuilderSavedExampleFollowupRoutingCallbacks

    Friend Sub New(callbacks As ReportBuilderSavedExampleFollowupRoutingCallbacks)
        ' A Nothing argument becomes an empty callbacks object, so later code only has to check
        ' individual delegates.
        _callbacks = If(callbacks, New ReportBuilderSavedExampleFollowupRoutingCallbacks())
    End Sub

    ''' <summary>
    ''' Leaves the payload untouched and returns False when there is no active selection context,
    ''' when the payload asks to edit the current SQL without a confirmed saved choice, when no
    ''' reference number is found, or when the intent contract does not confirm a numbered
    ''' selection.
    ''' </summary>
    Friend Function NormalizeNumberReference(context As ReportBuilderRequestContext, payload As IntentAgentPayload) As Boolean
        If context Is Nothing OrElse payload Is Nothing OrElse Not HasActiveSavedExampleSelectionContext(context) Then
            Return False
        End If

        ' Passing True cuts off any appended "Original spoken ..." block, so numbers in a
        ' transcript or parameter text cannot count as the selection.
        Dim latestText = ExtractLatestWorkflowRequestText(context.LatestUserMessage, True)
        Dim latestLowerText = NormalizeSearchText(latestText)
        ' True only when the payload is a reply to a pending saved_example_selection, with
        ' reference kind numbered_selection and action retrieve_saved_example, and a number can be
        ' pulled from the latest text, the action evidence or the effective request.
        Dim hasStructuredSavedChoice = IntentContractConfirmsSavedExampleNumberSelection(context, payload, latestLowerText)
        ' Any one of three payload signals counts as a current-SQL edit; currentSqlEditKind counts
        ' unless it is blank or "none".
        Dim payloadRequestsCurrentEdit =
            String.Equals((If(payload.queryAction, "")).Trim(), "modify_current", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals((If(payload.userCorrectionTarget, "")).Trim(), "current_sql", StringComparison.OrdinalIgnoreCase) OrElse
            Not IsEmptyOrNone(payload.currentSqlEditKind)

        If payloadRequestsCurrentEdit AndAlso Not hasStructuredSavedChoice Then
            ' The skip is logged so the trace shows why the numbered reply was not turned into a
            ' retrieval.
            LogSkippedSavedExampleOverride(context, "current_sql_edit_contract")
            Return False
        End If

        ' Numbers come from the context rather than the payload, so this needs the original user
        ' message even when the payload text was rewritten.
        Dim numbers = ExtractReferenceNumbers(context)
        If numbers.Count = 0 Then
            Return False
        End If

        Dim priorAssistantLowerText = NormalizeSearchText(If(context.PriorAssistantMessage, ""))
        Dim probableListSelection =
            Regex.IsMatch(latestLowerText, "^\d{1,2}$", RegexOptions.IgnoreCase) AndAlso
            Regex.IsMatch(priorAssistantLowerText, "\bwhich\b.{0,30}\bquery\b.{0,20}\bpull\b|\bmore than one saved example\b", RegexOptions.IgnoreCase)
        If Not hasStructuredSavedChoice Then
            Return False
        End If

        Dim currentSql = ResolveCurrentSqlForModification(context)
        Dim payloadRequestedCurrentModification =
            Not String.IsNullOrWhiteSpace(currentSql) AndAlso
            (String.Equals((If(payload.queryAction, "")).Trim(), "modify_current", StringComparison.OrdinalIgnoreCase) OrElse
             String.Equals((If(payload.userCorrectionTarget, "")).Trim(), "current_sql", StringComparison.OrdinalIgnoreCase) OrElse
             Not IsEmptyOrNone(payload.currentSqlEditKind))
        If payloadRequestedCurrentModification AndAlso Not probableListSelection AndAlso Not hasStructuredSavedChoice Then
            LogSkippedSavedExampleOverride(context, "current_sql_available")
            Return False
        End If

        ' The payload is changed in place; the caller sees the rewritten fields along with the
        ' True result.
        ApplySavedExampleRetrievalDecision(context, payload)
        Return True
    End Function

    ''' <summary>
    ''' Covers replies that refer to all of the listed saved examples at once
    ''' (savedExampleReferenceKind collective_reference). It only proceeds when the payload already
    ''' answers the pending saved_example_selection with retrieve_saved_example.
    ''' </summary>
    Friend Function NormalizeCollectiveFilter(context As ReportBuilderRequestContext, payload As IntentAgentPayload) As Boolean
        If context Is Nothing OrElse payload Is Nothing Then
            Return False
        End If

        If Not String.Equals((If(payload.pendingStateTarget, "")).Trim(), "saved_example_selection", StringComparison.OrdinalIgnoreCase) OrElse
           Not payload.isReplyToPendingQuestion OrElse
           Not String.Equals((If(payload.savedExampleReferenceKind, "")).Trim(), "collective_reference", StringComparison.OrdinalIgnoreCase) OrElse
           Not String.Equals((If(payload.queryAction, "")).Trim(), "retrieve_saved_example", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        ' The latest workflow request and the effective request are joined, so filter wording in
        ' either one can qualify the reply as an inspection request.
        Dim requestText = NormalizeSearchText(String.Join(" ", {ExtractLatestWorkflowRequestText(context.LatestUserMessage), If(context.EffectiveUserRequest, "")}))
        Dim payloadRequestsCurrentEdit =
            String.Equals((If(payload.queryAction, "")).Trim(), "modify_current", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals((If(payload.userCorrectionTarget, "")).Trim(), "current_sql", StringComparison.OrdinalIgnoreCase) OrElse
            Not IsEmptyOrNone(payload.currentSqlEditKind)
        ' An edit signal from userCorrectionTarget or currentSqlEditKind blocks the rewrite unless
        ' the text reads like asking which filters the saved examples use.
        If payloadRequestsCurrentEdit AndAlso Not LooksLikeSavedExampleFilterInspectionRequest(requestText) Then
            Return False
        End If
        If IsBuildOrModifyQueryAction(payload) AndAlso
           Not LooksLikeSavedExampleFilterInspectionRequest(requestText) Then
            Return False
        End If

        If Not String.IsNullOrWhiteSpace(ResolveCurrentSqlForModification(context)) AndAlso
           String.Equals((If(payload.queryAction, "")).Trim(), "modify_current", StringComparison.OrdinalIgnoreCase) AndAlso
           Not Regex.IsMatch(requestText, "\b(?:example|examples|saved|successful\s+quer(?:y|ies)|stored)\b", RegexOptions.IgnoreCase) Then
            Return False
        End If

        ' This is checked after the cheaper payload tests; an unset callback counts as no active
        ' selection.
        If Not HasActiveSavedExampleSelectionContext(context) Then
            Return False
        End If

        ApplySavedExampleRetrievalDecision(context, payload)
        ' On top of the common retrieval fields, this clears the pending unbounded action, the
        ' preview row count and the clarification question, so the turn runs as a direct
        ' inspection. A default summary fills only an empty one.
        payload.pendingUnboundedAction = "none"
        payload.previewRowCount = 0
        If String.IsNullOrWhiteSpace(payload.summary) Then
            payload.summary = "Inspect filters across the previously listed saved examples."
        End If
        payload.clarificationQuestion = ""
        Return True
    End Function

    ''' <summary>
    ''' Spoken context is stripped only when the trace routing already recorded a numbered
    ''' saved-example selection. The effective request is consulted only if the latest message gives
    ''' no numbers. A Nothing context yields an empty list, because the text helper turns Nothing
    ''' into "".
    ''' </summary>
    Friend Function ExtractReferenceNumbers(context As ReportBuilderRequestContext) As List(Of Integer)
        Dim values = ExtractReferenceNumbers(ExtractLatestWorkflowRequestText(context?.LatestUserMessage, ShouldStripOriginalSpokenContextForNumberedSelection(context)))
        If values.Count = 0 AndAlso context IsNot Nothing Then
            values = ExtractReferenceNumbers(ExtractLatestWorkflowRequestText(context.EffectiveUserRequest))
        End If

        Return values
    End Function

    ''' <summary>
    ''' Corrective numbers win outright. Otherwise the method collects digits, "number
    ''' &lt;word&gt;", number words after a verb or list noun, and ordinals anywhere in the text.
    ''' Example: "grab the second one" gives 1 from "grab … one" and 2 from "second", returning [1,
    ''' 2].
    ''' </summary>
    Private Shared Function ExtractReferenceNumbers(text As String) As List(Of Integer)
        Dim result As New List(Of Integer)()
        If String.IsNullOrWhiteSpace(text) Then
            Return result
        End If

        Dim correctiveNumbers = ExtractCorrectiveReferenceNumbers(text)
        If correctiveNumbers.Count > 0 Then
            Return correctiveNumbers
        End If

        ' Matches one or two digits, optionally after "#" or "number", with no letter or digit on
        ' either side. The lookbehind rejects digits right after "digit." (for instance the 5 in
        ' "2.5"). Example: "pull #3" gives 3.
        For Each match As Match In Regex.Matches(text, "(?<![A-Za-z0-9])(?:#|number\s*)?(?<!\d\.)(?<number>\d{1,2})(?![A-Za-z0-9])", RegexOptions.IgnoreCase)
            Dim prefixIndex = match.Index - 1
            ' Skips amounts such as "$5".
            If prefixIndex >= 0 AndAlso text(prefixIndex) = "$"c Then
                Continue For
            End If

            Dim suffixIndex = match.Index + match.Length
            ' Skips a number followed by ",digit" or ".digit", so "1,500" or "2.5" does not yield
            ' 1 or 2.
            If suffixIndex + 1 < text.Length AndAlso
               text(suffixIndex) = ","c AndAlso
               Char.IsDigit(text(suffixIndex + 1)) Then
                Continue For
            End If
            If suffixIndex + 1 < text.Length AndAlso
               text(suffixIndex) = "."c AndAlso
               Char.IsDigit(text(suffixIndex + 1)) Then
                Continue For
            End If

            Dim number = 0
            ' Zero is dropped because positions in the list start at 1.
            If Integer.TryParse(match.Groups("number").Value, number) AndAlso number > 0 Then
                result.Add(number)
            End If
        Next

        Dim numberWords As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase) From {
            {"one", 1}, {"two", 2}, {"three", 3}, {"four", 4}, {"five", 5}, {"six", 6},
            {"seven", 7}, {"eight", 8}, {"nine", 9}, {"ten", 10}, {"eleven", 11}, {"twelve", 12}
        }

        ' Example: "number four" gives 4.
        For Each match As Match In Regex.Matches(text, "\bnumber\s+(?<word>one|two|three|four|five|six|seven|eight|nine|ten|eleven|twelve)\b", RegexOptions.IgnoreCase)
            Dim number = 0
            If numberWords.TryGetValue(match.Groups("word").Value, number) Then
                result.Add(number)
            End If
        Next

        ' A number word within 30 characters after a verb or list noun counts. Example: "use area
        ' three" gives 3.
        For Each match As Match In Regex.Matches(text, "\b(?:grab|pull|take|use|show|select|choose|review|open|load|get|query|category|area|group)\b.{0,30}\b(?<word>one|two|three|four|five|six|seven|eight|nine|ten|eleven|twelve)\b", RegexOptions.IgnoreCase)
            Dim number = 0
            If numberWords.TryGetValue(match.Groups("word").Value, number) Then
                result.Add(number)
            End If
        Next

        Dim ordinalWords As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase) From {
            {"first", 1}, {"second", 2}, {"third", 3}, {"fourth", 4}, {"fifth", 5}, {"sixth", 6},
            {"seventh", 7}, {"eighth", 8}, {"ninth", 9}, {"tenth", 10}, {"eleventh", 11}, {"twelfth", 12}
        }

        ' Any ordinal word anywhere in the text counts, whatever surrounds it, and is added in the
        ' dictionary's order.
        For Each pair In ordinalWords
            If Regex.IsMatch(text, $"\b{Regex.Escape(pair.Key)}\b", RegexOptions.IgnoreCase) Then
                result.Add(pair.Value)
            End If
        Next

        ' Distinct keeps the first occurrence of each value, so the list stays in the order the
        ' numbers were found.
        Return result.Distinct().ToList()
    End Function

    Private Shared Function ExtractCorrectiveReferenceNumbers(text As String) As List(Of Integer)
        Dim value = If(text, "")
        If String.IsNullOrWhiteSpace(value) Then
            Return New List(Of Integer)()
        End If

        Dim matches As New List(Of Tuple(Of Integer, Integer))()
        ' The lookarounds reject a number after "$", a number right after a digit plus "." or ",",
        ' and a number followed by a decimal or thousands part.
        For Each match As Match In Regex.Matches(value, "\b(?:no|actually|instead|correction|correct|meant|wanted|asked|told\s+you|give\s+me)\b.{0,80}\b(?:#|number\s*)?(?<!\$)(?<!\d[.,])(?<number>\d{1,2})\b(?![.,]\d)", RegexOptions.IgnoreCase)
            Dim number = 0
            If Integer.TryParse(match.Groups("number").Value, number) AndAlso number > 0 Then
                matches.Add(Tuple.Create(match.Index, number))
            End If
        Next

        Dim numberWords As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase) From {
            {"one", 1}, {"two", 2}, {"three", 3}, {"four", 4}, {"five", 5}, {"six", 6},
            {"seven", 7}, {"eight", 8}, {"nine", 9}, {"ten", 10}, {"eleven", 11}, {"twelve", 12},
            {"first", 1}, {"second", 2}, {"third", 3}, {"fourth", 4}, {"fifth", 5}, {"sixth", 6},
            {"seventh", 7}, {"eighth", 8}, {"ninth", 9}, {"tenth", 10}, {"eleventh", 11}, {"twelfth", 12}
        }
        For Each match As Match In Regex.Matches(value, "\b(?:no|actually|instead|correction|correct|meant|wanted|asked|told\s+you|give\s+me)\b.{0,80}\b(?:number\s*)?(?<word>one|two|three|four|five|six|seven|eight|nine|ten|eleven|twelve|first|second|third|fourth|fifth|sixth|seventh|eighth|ninth|tenth|eleventh|twelfth)\b", RegexOptions.IgnoreCase)
            Dim number = 0
            If numberWords.TryGetValue(match.Groups("word").Value, number) AndAlso number > 0 Then
                matches.Add(Tuple.Create(match.Index, number))
            End If
        Next

        If matches.Count = 0 Then
            Return New List(Of Integer)()
        End If

        ' Matches are ordered by where their cue word starts, and the last one is taken. OrderBy
        ' is stable, so when a digit match and a word match start at the same cue, the word match
        ' (added later) wins.
        Return {matches.OrderBy(Function(item) item.Item1).Last().Item2}.ToList()
    End Function


    ''' <summary>
    ''' Sets a fixed set of fields that mark the turn as a saved-example retrieval and clears the
    ''' search text. A non-empty pendingUnboundedAction is kept; an empty one becomes "none". The
    ''' action evidence is always overwritten with the latest message, while effectiveUserRequest is
    ''' filled only when blank.
    ''' </summary>
    Private Shared Sub ApplySavedExampleRetrievalDecision(context As ReportBuilderRequestContext, payload As IntentAgentPayload)
        payload.intent = "query"
        payload.queryAction = "retrieve_saved_example"
        payload.openedReportAction = "none"
        payload.savedExampleMode = "retrieve"
        payload.savedExampleSearchText = ""
        If IsEmptyOrNone(payload.pendingUnboundedAction) Then
            payload.pendingUnboundedAction = "none"
        End If
        payload.memoryAction = "none"
        payload.latestTurnDisposition = "action_request"
        payload.latestTurnActionEvidence = If(context?.LatestUserMessage, "").Trim()
        If String.IsNullOrWhiteSpace(payload.effectiveUserRequest) Then
            payload.effectiveUserRequest = If(context?.LatestUserMessage, "").Trim()
        End If
    End Sub

    Private Shared Function LooksLikeSavedExampleNumberSelection(value As String) As Boolean
        Dim normalized = (If(value, "")).Trim()
        If String.IsNullOrWhiteSpace(normalized) Then
            Return False
        End If

        If Regex.IsMatch(normalized, "^(?:please\s+)?(?:grab|pull|take|use|show|select|review|open|load|get|query)\s+(?:the\s+)?(?:(?:saved\s+)?(?:example|report|query|option|category|area|group)\s+|number\s+|#\s*)?(?:\d{1,2}|one|two|three|four|five|six|seven|eight|nine|ten|eleven|twelve|first|second|third|fourth|fifth|sixth|seventh|eighth|ninth|tenth|eleventh|twelfth)\b(?:\s*(?:please|for\s+review|from\s+the\s+list|looks\s+good|that\s+one|one))?$", RegexOptions.IgnoreCase) Then
            Return True
        End If

        If Regex.IsMatch(normalized, "^(?:please\s+)?(?:grab|pull|take|use|show|select|review|open|load|get|query)\s+(?:that\s+|the\s+)?(?:first|second|third|fourth|fifth|sixth|seventh|eighth|ninth|tenth|eleventh|twelfth)\s+(?:(?:saved\s+)?(?:example|report|query|option|category|area|group))\b(?:\s*(?:please|for\s+review|from\s+the\s+list|looks\s+good|that\s+one|one))?$", RegexOptions.IgnoreCase) Then
            Return True
        End If

        Return Regex.IsMatch(normalized, "\b(?:grab|pull|take|use|show|select|review|open|load|get|query)\b.{0,40}\b(?:(?:saved\s+)?(?:example|report|query|option|category|area|group)\s+|number\s+|#\s*)(?:\d{1,2}|one|two|three|four|five|six|seven|eight|nine|ten|eleven|twelve|first|second|third|fourth|fifth|sixth|seventh|eighth|ninth|tenth|eleventh|twelfth)\b", RegexOptions.IgnoreCase)
    End Function

    Private Shared Function ExplicitlyMentionsSavedExampleSelection(value As String) As Boolean
        Dim normalized = (If(value, "")).Trim()
        If String.IsNullOrWhiteSpace(normalized) Then
            Return False
        End If

        Return Regex.IsMatch(normalized, "\b(?:saved\s+)?(?:example|examples|saved\s+quer(?:y|ies)|stored\s+quer(?:y|ies)|option|category|categories|area|areas|group|groups)\b|#", RegexOptions.IgnoreCase)
    End Function

    Private Shared Function ExtractLatestWorkflowRequestText(value As String, Optional stripOriginalSpokenContext As Boolean = False) As String
        Dim normalized = (If(value, "")).Trim()
        If String.IsNullOrWhiteSpace(normalized) Then
            Return ""
        End If

        ' When the message wraps a "Workflow request:" header, the request runs up to a blank line
        ' followed by "Original spoken user request", or to the end. Example: "Workflow request:
        ' pull 2", blank line, "Original spoken user request: …" gives "pull 2".
        Dim match = Regex.Match(
            normalized,
            "(?is)\bWorkflow request:\s*(?<request>.*?)(?:\r?\n\s*\r?\n\s*Original spoken user request\b|$)")
        If match.Success Then
            Dim request = match.Groups("request").Value.Trim()
            ' An empty captured request falls through to the other rules instead of returning "".
            If Not String.IsNullOrWhiteSpace(request) Then
                Return request
            End If
        End If

        If stripOriginalSpokenContext Then
            Dim contextMatch = Regex.Match(
                normalized,
                "(?is)\r?\n\s*\r?\n\s*Original spoken (?:user request for exact parameter values|transcript):")
            ' Index > 0 requires some text before the heading, so a message that begins with the
            ' heading is returned whole.
            If contextMatch.Success AndAlso contextMatch.Index > 0 Then
                Return normalized.Substring(0, contextMatch.Index).Trim()
            End If
        End If

        Return normalized
    End Function

    Private Shared Function IntentContractConfirmsSavedExampleNumberSelection(context As ReportBuilderRequestContext, payload As IntentAgentPayload, latestText As String) As Boolean
        If context Is Nothing OrElse payload Is Nothing Then
            Return False
        End If

        If Not String.Equals((If(payload.pendingStateTarget, "")).Trim(), "saved_example_selection", StringComparison.OrdinalIgnoreCase) OrElse
           Not payload.isReplyToPendingQuestion OrElse
           Not String.Equals((If(payload.savedExampleReferenceKind, "")).Trim(), "numbered_selection", StringComparison.OrdinalIgnoreCase) OrElse
           Not String.Equals((If(payload.queryAction, "")).Trim(), "retrieve_saved_example", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        ' Uses the full private extraction, so corrective phrasing also counts. A number found in
        ' any of the three joined sources confirms the selection.
        Return ExtractReferenceNumbers(String.Join(" ", {
            If(latestText, ""),
            If(payload.latestTurnActionEvidence, ""),
            If(payload.effectiveUserRequest, "")
        }).Trim()).Count > 0
    End Function

    ''' <summary>
    ''' Reads the routing record in the context trace rather than the payload; all three routing
    ''' fields must match.
    ''' </summary>
    Private Shared Function ShouldStripOriginalSpokenContextForNumberedSelection(context As ReportBuilderRequestContext) As Boolean
        If context Is Nothing Then
            Return False
        End If

        Dim routing = context.Trace?.Routing
        If routing Is Nothing Then
            Return False
        End If

        Return String.Equals((If(routing.PendingStateTarget, "")).Trim(), "saved_example_selection", StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals((If(routing.SavedExampleReferenceKind, "")).Trim(), "numbered_selection", StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals((If(routing.QueryAction, "")).Trim(), "retrieve_saved_example", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' With a Nothing context nothing is logged; missing values are logged as empty strings.
    ''' </summary>
    Private Shared Sub LogSkippedSavedExampleOverride(context As ReportBuilderRequestContext, reason As String)
        If context Is Nothing Then
            Return
        End If

        BridgitChatLogger.LogEvent(If(context.ChatId, ""), "reportbuilder.saved_example_override_skipped", New With {
            .reason = If(reason, ""),
            .queryAction = If(context.QueryAction, ""),
            .currentSqlEditKind = If(context.CurrentSqlEditKind, ""),
            .latestUserMessage = If(context.LatestUserMessage, "")
        }, If(context.ConnectionName, ""), BridgitChatType.ReportBuilder.ToString())
    End Sub

    Private Shared Function IsBuildOrModifyQueryAction(payload As IntentAgentPayload) As Boolean
        Dim action = (If(payload?.queryAction, "")).Trim()
        Return String.Equals(action, "build_new", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(action, "modify_current", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' A filter word is required. It then needs either a question or inspection verb up to 120
    ''' characters before it, or a preposition followed by a collective or saved-example word after
    ''' it. Example: "what filters do these use" matches the first form.
    ''' </summary>
    Private Shared Function LooksLikeSavedExampleFilterInspectionRequest(value As String) As Boolean
        Dim normalized = (If(value, "")).Trim()
        If String.IsNullOrWhiteSpace(normalized) Then
            Return False
        End If
        If Not Regex.IsMatch(normalized, "\b(?:filter|filters|where|predicate|criteria)\b", RegexOptions.IgnoreCase) Then
            Return False
        End If

        If Regex.IsMatch(normalized, "\b(?:what|which|show|list|summarize|review|inspect|compare|identify|tell)\b.{0,120}\b(?:filter|filters|where|predicate|criteria)\b", RegexOptions.IgnoreCase) Then
            Return True
        End If

        Return Regex.IsMatch(normalized, "\b(?:filter|filters|where|predicate|criteria)\b.{0,60}\b(?:for|in|on|from|used\s+by|used\s+in)\b.{0,60}\b(?:both|all|those|these|them|example|examples|saved|successful\s+quer(?:y|ies)|stored\s+quer(?:y|ies))\b", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' An unset callback means no active selection, so both entry points return False.
    ''' </summary>
    Private Function HasActiveSavedExampleSelectionContext(context As ReportBuilderRequestContext) As Boolean
        Return _callbacks.HasActiveSavedExampleSelectionContext IsNot Nothing AndAlso _callbacks.HasActiveSavedExampleSelectionContext.Invoke(context)
    End Function

    ''' <summary>
    ''' An unset callback or a Nothing result gives "", which callers treat as having no current
    ''' SQL.
    ''' </summary>
    Private Function ResolveCurrentSqlForModification(context As ReportBuilderRequestContext) As String
        If _callbacks.ResolveCurrentSqlForModification Is Nothing Then
            Return ""
        End If

        Return (If(_callbacks.ResolveCurrentSqlForModification.Invoke(context), "")).Trim()
    End Function

    ''' <summary>
    ''' Without a callback the text is only trimmed; the result is never Nothing.
    ''' </summary>
    Private Function NormalizeSearchText(value As String) As String
        If _callbacks.NormalizeSearchText Is Nothing Then
            Return (If(value, "")).Trim()
        End If

        Return (If(_callbacks.NormalizeSearchText.Invoke(value), "")).Trim()
    End Function

    ''' <summary>
    ''' "none" in any letter case counts as empty, matching how the payload fills unused fields.
    ''' </summary>
    Private Shared Function IsEmptyOrNone(value As String) As Boolean
        Dim normalized = (If(value, "")).Trim()
        Return String.IsNullOrWhiteSpace(normalized) OrElse
               String.Equals(normalized, "none", StringComparison.OrdinalIgnoreCase)
    End Function

End Class
