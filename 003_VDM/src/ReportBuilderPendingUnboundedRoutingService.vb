' Reroutes an intent payload while an unfiltered query waits for the user's decision to run it in
' full, add filters, or be asked again. Each Normalize or Infer method first requires pending run
' SQL from a callback. It then classifies the latest user message with regular expressions, as a
' short full-run phrase, a bare yes or no, or filter-like text. It also checks whether the prior
' assistant message offered both filters and a sample. The two Apply methods hold the shared
' payload rewrites and are called by the detectors. All payload changes are made in place.
Imports System.Text.RegularExpressions

''' <summary>
''' Each callback is optional; a missing one resolves to "" or the local summary default.
''' </summary>
Friend NotInheritable Class ReportBuilderPendingUnboundedRoutingCallbacks
    Friend Property ResolvePendingUnboundedRunSql As Func(Of ReportBuilderRequestContext, String)
    Friend Property ResolvePendingUnboundedUserRequest As Func(Of ReportBuilderRequestContext, String)
    Friend Property NormalizeSummary As Func(Of String, String, String)
End Class

Friend NotInheritable Class ReportBuilderPendingUnboundedRoutingService
    Private ReadOnly _callbacks As ReportBuilderPendingUnboundedRoutingCallbacks

    Friend Sub New(callbacks As ReportBuilderPendingUnboundedRoutingCallbacks)
        _callbacks = If(callbacks, New ReportBuilderPendingUnboundedRoutingCallbacks())
    End Sub

    ''' <summary>
    ''' Does not check for pending SQL itself, so callers decide when it applies. The latest user
    ''' message is copied as action evidence, and the effective request is replaced only when a
    ''' stored pending request resolves to non-blank text.
    ''' </summary>
    Friend Sub ApplyRunFullDecision(context As ReportBuilderRequestContext, payload As IntentAgentPayload)
        If payload Is Nothing Then Exit Sub

        payload.intent = "query"
        payload.queryAction = "run_current_sql"
        payload.openedReportAction = "none"
        payload.pendingUnboundedAction = "run_full"
        payload.previewRowCount = 0
        payload.memoryAction = "none"
        payload.clarificationQuestion = ""
        payload.followUpMode = "uses_prior_request"
        payload.latestTurnDisposition = "pending_decision"
        payload.latestTurnActionEvidence = (If(context?.LatestUserMessage, "")).Trim()
        Dim pendingRequest = ResolvePendingUnboundedUserRequest(context)
        If Not String.IsNullOrWhiteSpace(pendingRequest) Then
            payload.effectiveUserRequest = pendingRequest
        End If
        payload.summary = NormalizeSummary(payload.summary, "The user approved the pending unfiltered query.")
    End Sub

    ''' <summary>
    ''' A model-supplied effective request is kept, and one is built from the latest message only
    ''' when it is blank.
    ''' </summary>
    Friend Sub ApplyAddFiltersDecision(context As ReportBuilderRequestContext, payload As IntentAgentPayload)
        If payload Is Nothing Then Exit Sub

        payload.intent = "query"
        payload.queryAction = "modify_current"
        payload.pendingUnboundedAction = "add_filters"
        payload.clarificationQuestion = ""
        payload.summary = NormalizeSummary(payload.summary, "The user provided filter criteria for the pending unfiltered query.")
        If String.IsNullOrWhiteSpace(payload.effectiveUserRequest) Then
            payload.effectiveUserRequest = BuildPendingUnboundedFilterEffectiveRequest(context)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the payload was rewritten, which needs pending SQL and a short
    ''' full-run phrase.
    ''' </summary>
    Friend Function NormalizeFullRunDecision(context As ReportBuilderRequestContext, payload As IntentAgentPayload) As Boolean
        If context Is Nothing OrElse payload Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(ResolvePendingUnboundedRunSql(context)) Then Return False
        If Not LooksLikeShortPendingUnboundedFullRunDecision(context.LatestUserMessage) Then Return False

        ApplyRunFullDecision(context, payload)
        Return True
    End Function

    ''' <summary>
    ''' Brings the query fields into line with the pendingUnboundedAction the model chose. Any value
    ''' other than add_filters or run_full leaves the payload untouched.
    ''' </summary>
    Friend Sub NormalizeRouting(context As ReportBuilderRequestContext, payload As IntentAgentPayload)
        If context Is Nothing OrElse payload Is Nothing OrElse
                String.IsNullOrWhiteSpace(ResolvePendingUnboundedRunSql(context)) Then Exit Sub

        If String.Equals((If(payload.pendingUnboundedAction, "")).Trim(), "add_filters", StringComparison.OrdinalIgnoreCase) Then
            payload.intent = "query"
            payload.queryAction = "modify_current"
            payload.clarificationQuestion = ""
            If String.IsNullOrWhiteSpace(payload.effectiveUserRequest) Then
                payload.effectiveUserRequest = BuildPendingUnboundedFilterEffectiveRequest(context)
            End If
        ElseIf String.Equals((If(payload.pendingUnboundedAction, "")).Trim(), "run_full", StringComparison.OrdinalIgnoreCase) Then
            payload.intent = "query"
            payload.queryAction = "run_current_sql"
            payload.clarificationQuestion = ""
        End If
    End Sub

    ''' <summary>
    ''' A bare "yes" to a two-option offer cannot pick one option, so the turn becomes an answer
    ''' that asks the user to choose. For example, "Sure!" after a message mentioning filters and a
    ''' sample leads to this.
    ''' </summary>
    Friend Sub NormalizeAmbiguousAffirmation(context As ReportBuilderRequestContext, payload As IntentAgentPayload)
        If context Is Nothing OrElse payload Is Nothing OrElse
                String.IsNullOrWhiteSpace(ResolvePendingUnboundedRunSql(context)) Then Exit Sub

        If IsBareAffirmative(context.LatestUserMessage) AndAlso
                PriorAssistantOfferedFilterOrSampleChoice(context.PriorAssistantMessage) Then
            payload.intent = "answer"
            payload.queryAction = "none"
            payload.pendingUnboundedAction = "none"
            payload.previewRowCount = 0
            payload.clarificationQuestion = "Did you want me to add filters first, or show a 10-row sample?"
            payload.summary = NormalizeSummary(payload.summary, "The user gave an ambiguous affirmative response to a multiple-option unbounded-query safety prompt.")
        End If
    End Sub

    ''' <summary>
    ''' A bare "no" to the filter and sample offer counts as approving the full run. The effective
    ''' request falls back to fixed text when no stored request resolves.
    ''' </summary>
    Friend Function NormalizeMitigationDecline(context As ReportBuilderRequestContext, payload As IntentAgentPayload) As Boolean
        If context Is Nothing OrElse payload Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(ResolvePendingUnboundedRunSql(context)) Then Return False
        If Not IsBareNegative(context.LatestUserMessage) OrElse
                Not PriorAssistantOfferedFilterOrSampleChoice(context.PriorAssistantMessage) Then
            Return False
        End If

        payload.intent = "query"
        payload.queryAction = "run_current_sql"
        payload.pendingUnboundedAction = "run_full"
        payload.previewRowCount = 0
        payload.clarificationQuestion = ""
        payload.summary = NormalizeSummary(payload.summary, "The user declined the offered filter/sample mitigations for the pending unbounded query, so proceed with the full pending query.")
        payload.effectiveUserRequest = NormalizeSummary(ResolvePendingUnboundedUserRequest(context), "Run the pending unfiltered query as-is.")
        Return True
    End Function

    ''' <summary>
    ''' Only fills a gap: filter text is inferred only when the model chose no pending action.
    ''' </summary>
    Friend Sub InferFilterReply(context As ReportBuilderRequestContext, payload As IntentAgentPayload)
        If context Is Nothing OrElse payload Is Nothing OrElse
                String.IsNullOrWhiteSpace(ResolvePendingUnboundedRunSql(context)) Then Exit Sub

        Dim action = (If(payload.pendingUnboundedAction, "")).Trim()
        If String.IsNullOrWhiteSpace(action) OrElse String.Equals(action, "none", StringComparison.OrdinalIgnoreCase) Then
            If LooksLikeFilterInstruction(context.LatestUserMessage) Then
                ApplyAddFiltersDecision(context, payload)
            End If
        End If
    End Sub

    ''' <summary>
    ''' With pending "all orders" and message "status = open", this returns the "Modify…'all orders'
    ''' by adding these filters: status = open" form. The shorter form is used when the stored
    ''' request is blank or equals the message. A blank message returns the stored request, which
    ''' may be "".
    ''' </summary>
    Private Function BuildPendingUnboundedFilterEffectiveRequest(context As ReportBuilderRequestContext) As String
        Dim filterText = (If(context?.LatestUserMessage, "")).Trim()
        Dim pendingRequest = ResolvePendingUnboundedUserRequest(context)
        If String.IsNullOrWhiteSpace(filterText) Then Return pendingRequest
        If Not String.IsNullOrWhiteSpace(pendingRequest) AndAlso
                Not String.Equals(pendingRequest, filterText, StringComparison.OrdinalIgnoreCase) Then
            Return $"Modify the pending unfiltered query for the original request '{pendingRequest}' by adding these filters: {filterText}"
        End If
        Return $"Add these filters to the pending unfiltered query: {filterText}"
    End Function

    Private Shared Function LooksLikeShortPendingUnboundedFullRunDecision(value As String) As Boolean
        Dim text = (If(value, "")).Trim()
        If String.IsNullOrWhiteSpace(text) Then Return False
        ' Removes leading whitespace or slashes and trailing whitespace or punctuation, so "/run
        ' full!" becomes "run full".
        text = Regex.Replace(text, "^[\s/]+|[\s\.\!\?]+$", "").Trim().ToLowerInvariant()
        text = Regex.Replace(text, "\s+", " ")
        ' Messages of more than five words are rejected before the anchored match, and the anchors
        ' already reject extras such as "run full report". The \s* also accepts joined forms such
        ' as "runfull".
        If String.IsNullOrWhiteSpace(text) OrElse Regex.Matches(text, "\b[\w']+\b").Count > 5 Then Return False
        Return Regex.IsMatch(text,
                             "^(?:" &
                             "no\s*filter|no\s*filters|nofilter|unfiltered|" &
                             "full\s*run|run\s*full|run\s*all|run\s*unfiltered|run\s*without\s*filters|" &
                             "proceed\s*as\s*is|as\s*is" &
                             ")$",
                             RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' The whole message must be one listed word or phrase with optional trailing .!?, so "yes
    ''' please" does not match.
    ''' </summary>
    Private Shared Function IsBareAffirmative(value As String) As Boolean
        Dim text = (If(value, "")).Trim()
        If String.IsNullOrWhiteSpace(text) Then Return False
        Return Regex.IsMatch(text,
                             "^(?:yes|yeah|yep|y|ok|okay|sure|please do|go ahead)[.!?]*$",
                             RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' The same whole-message rule applies, and "neither" counts as declining both offered options.
    ''' </summary>
    Private Shared Function IsBareNegative(value As String) As Boolean
        Dim text = (If(value, "")).Trim()
        If String.IsNullOrWhiteSpace(text) Then Return False
        Return Regex.IsMatch(text,
                             "^(?:no|nope|nah|n|no thanks|no thank you|neither)[.!?]*$",
                             RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Needs both a filter mention and a sample or preview mention; either one alone returns False.
    ''' </summary>
    Private Shared Function PriorAssistantOfferedFilterOrSampleChoice(value As String) As Boolean
        Dim text = (If(value, "")).Trim()
        If String.IsNullOrWhiteSpace(text) Then Return False
        Return Regex.IsMatch(text, "\bfilter(?:s| criteria)?\b", RegexOptions.IgnoreCase) AndAlso
               Regex.IsMatch(text, "\b(?:sample|preview|row limit|limited preview|10-row)\b", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Any one heuristic is enough to return True. Examples are a keyword such as where or between,
    ''' any comparison sign including a bare "=", a date word followed by a date or year such as
    ''' "after 2023", active or inactive, or a slash date.
    ''' </summary>
    Private Shared Function LooksLikeFilterInstruction(value As String) As Boolean
        Dim text = (If(value, "")).Trim()
        If String.IsNullOrWhiteSpace(text) Then Return False
        If Regex.IsMatch(text, "\b(?:where|filter|filters|between)\b", RegexOptions.IgnoreCase) Then Return True
        If Regex.IsMatch(text, "(?:>=|<=|<>|!=|=|>|<)|\b(?:greater than|less than|more than|at least|at most|equal to|contains|starts with|ends with|named)\b", RegexOptions.IgnoreCase) Then Return True
        If Regex.IsMatch(text, "\b(?:before|after|since|from|through|thru|date|dates?)\b\s+(?:\d{1,2}/\d{1,2}/\d{2,4}|\d{4}-\d{1,2}-\d{1,2}|\d{4}\b|today\b|yesterday\b|last\b|this\b)", RegexOptions.IgnoreCase) Then Return True
        Return Regex.IsMatch(text, "\b(?:active|inactive)\b", RegexOptions.IgnoreCase) OrElse
               Regex.IsMatch(text, "\b\d{1,2}/\d{1,2}/\d{2,4}\b", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' A missing callback returns "", so every method that checks pending SQL then exits without
    ''' changes.
    ''' </summary>
    Private Function ResolvePendingUnboundedRunSql(context As ReportBuilderRequestContext) As String
        If _callbacks.ResolvePendingUnboundedRunSql Is Nothing Then Return ""
        Return If(_callbacks.ResolvePendingUnboundedRunSql.Invoke(context), "").Trim()
    End Function

    Private Function ResolvePendingUnboundedUserRequest(context As ReportBuilderRequestContext) As String
        If _callbacks.ResolvePendingUnboundedUserRequest Is Nothing Then Return ""
        Return If(_callbacks.ResolvePendingUnboundedUserRequest.Invoke(context), "").Trim()
    End Function

    ''' <summary>
    ''' Same default as the clarification service: the trimmed primary text, or the trimmed fallback
    ''' when the primary is blank.
    ''' </summary>
    Private Function NormalizeSummary(primary As String, fallback As String) As String
        If _callbacks.NormalizeSummary Is Nothing Then
            Dim value = (If(primary, "")).Trim()
            If String.IsNullOrWhiteSpace(value) Then value = (If(fallback, "")).Trim()
            Return value
        End If
        Return If(_callbacks.NormalizeSummary.Invoke(primary, fallback), "").Trim()
    End Function
End Class
