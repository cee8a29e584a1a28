' Rewrites an intent-agent payload in place when the latest user turn plainly edits the read-only
' SQL that is already open, routing it to a "modify_current" query action.
' NormalizeLatestTurnFilter and NormalizeSchemaFieldAdd each return True only when they changed
' the payload. Both leave it untouched when it already carries a memory, feedback or opened-report
' action, when an unbounded run or clarification question is pending, or when the current SQL
' fails the read-only check. Host state reaches the service only through the callbacks object, and
' the rest is regex heuristics plus builders for the effective request text passed onward.
Imports System.Text.RegularExpressions

''' <summary>
''' Every property is optional. The service tests each one for Nothing before invoking it, so an
''' empty instance is valid. With no LooksLikeReadOnlySql, both entry points always return False.
''' </summary>
Friend NotInheritable Class ReportBuilderCurrentSqlRoutingCallbacks
    Friend Property ResolvePendingUnboundedRunSql As Func(Of ReportBuilderRequestContext, String)
    Friend Property ResolveCurrentSqlForModification As Func(Of ReportBuilderRequestContext, String)
    Friend Property LooksLikeReadOnlySql As Func(Of String, Boolean)
    Friend Property NormalizeSummary As Func(Of String, String, String)
    Friend Property HasActiveSavedExampleUnresolvedParameters As Func(Of ReportBuilderRequestContext, Boolean)
End Class

Friend NotInheritable Class ReportBuilderCurrentSqlRoutingService

    ''' <summary>
    ''' Never Nothing after construction, so the wrapper methods below only need to check the
    ''' individual delegates.
    ''' </summary>
    Private ReadOnly _callbacks As ReportBuilderCurrentSqlRoutingCallbacks

    Friend Sub New(callbacks As ReportBuilderCurrentSqlRoutingCallbacks)
        _callbacks = If(callbacks, New ReportBuilderCurrentSqlRoutingCallbacks())
    End Sub

    ''' <summary>
    ''' Tries two rewrites in a fixed order. The first is a revision of SQL that the agent wanted to
    ''' rerun as-is; the second is a filter instruction. It returns True only when the payload was
    ''' rewritten, so False covers both "not applicable" and "already correct".
    ''' </summary>
    Friend Function NormalizeLatestTurnFilter(context As ReportBuilderRequestContext, payload As IntentAgentPayload) As Boolean
        If context Is Nothing OrElse payload Is Nothing Then Return False
        ' IsEmptyOrNone treats the literal "none" like a blank. An agent value of "none" therefore
        ' does not block the rewrite.
        If Not IsEmptyOrNone(payload.memoryAction) _
            OrElse Not IsEmptyOrNone(payload.successfulQueryFeedbackAction) _
            OrElse Not IsEmptyOrNone(payload.openedReportAction) Then
            Return False
        End If
        ' A pending unbounded run or clarification question means this turn may be answering it,
        ' so the payload is left as the agent produced it.
        If Not String.IsNullOrWhiteSpace(ResolvePendingUnboundedRunSql(context)) _
            OrElse Not String.IsNullOrWhiteSpace(context.PendingQueryClarificationQuestion) Then
            Return False
        End If

        Dim currentSql = ResolveCurrentSqlForModification(context)
        If Not LooksLikeReadOnlySql(currentSql) Then
            Return False
        End If

        Dim latest = If(context.LatestUserMessage, "").Trim()
        If IsAnswerOnlyRequest(payload) Then
            Return False
        End If

        ' Rerunning the existing SQL while a saved example still has unresolved parameters is left
        ' unchanged, even if the wording sounds like a revision.
        If String.Equals(If(payload.queryAction, "").Trim(), "run_current_sql", StringComparison.OrdinalIgnoreCase) _
            AndAlso String.Equals(If(payload.currentSqlEditKind, "").Trim(), "run_existing", StringComparison.OrdinalIgnoreCase) _
            AndAlso HasActiveSavedExampleUnresolvedParameters(context) Then
            Return False
        End If

        ' A plain "run_existing" with no revision wording is a genuine rerun and keeps the agent's
        ' routing.
        If String.Equals(If(payload.queryAction, "").Trim(), "run_current_sql", StringComparison.OrdinalIgnoreCase) _
            AndAlso String.Equals(If(payload.currentSqlEditKind, "").Trim(), "run_existing", StringComparison.OrdinalIgnoreCase) _
            AndAlso Not LooksLikeRunExistingCurrentSqlRevision(latest, payload) Then
            Return False
        End If

        ' This also fires when queryAction is run_current_sql with an edit kind other than
        ' run_existing. In that case the edit kind is kept, and only run_existing is cleared
        ' below.
        If LooksLikeRunExistingCurrentSqlRevision(latest, payload) Then
            payload.intent = "query"
            payload.openedReportAction = "none"
            payload.queryAction = "modify_current"
            payload.pendingUnboundedAction = "none"
            payload.previewRowCount = 0
            payload.clarificationQuestion = ""
            payload.followUpMode = "uses_prior_request"
            ' An existing non-empty correction target is respected; only a blank or "none" is
            ' replaced.
            If IsEmptyOrNone(payload.userCorrectionTarget) Then payload.userCorrectionTarget = "current_sql"
            If String.Equals(If(payload.currentSqlEditKind, "").Trim(), "run_existing", StringComparison.OrdinalIgnoreCase) Then
                payload.currentSqlEditKind = "none"
            End If
            payload.effectiveUserRequest = BuildCurrentSqlRevisionEffectiveRequest(latest, payload.effectiveUserRequest)
            payload.summary = NormalizeSummary(payload.summary, "The latest user request revises the current SQL before it is rerun.")
            Return True
        End If

        ' Remove-all is checked first and bypasses the concrete-filter test. "drop the date
        ' filters" has no field/value pair but still qualifies.
        Dim removesAllFilters = LooksLikeRemoveAllFiltersInstruction(latest, payload)
        If Not removesAllFilters AndAlso Not LooksLikeConcreteFilterInstruction(latest) Then
            Return False
        End If

        ' If the agent already emitted a consistent filter payload, nothing is changed and the
        ' method returns False, even though the turn is a filter change.
        If IsCurrentSqlFilterContractAligned(payload, removesAllFilters) Then
            Return False
        End If

        payload.intent = "query"
        payload.openedReportAction = "none"
        payload.queryAction = "modify_current"
        ' Removing every filter yields an unbounded query, so run_full is set here. No separate
        ' confirmation step is needed, as the summary text records.
        payload.pendingUnboundedAction = If(removesAllFilters, "run_full", "none")
        payload.previewRowCount = 0
        payload.clarificationQuestion = ""
        payload.followUpMode = "uses_prior_request"
        If removesAllFilters Then
            ' An inline /nofilter or /full token is stripped first. If nothing remains, the fixed
            ' instruction is used instead.
            payload.effectiveUserRequest = NormalizeSummary(StripInlineNoFilterToken(latest), "Remove all filters from the current SQL.")
            payload.summary = NormalizeSummary(payload.summary, "The latest user request removes all filters from the current SQL and approves the resulting unfiltered query.")
        Else
            payload.effectiveUserRequest = BuildLatestTurnFilterEffectiveRequest(latest)
            payload.summary = NormalizeSummary(payload.summary, "The latest user request is a concrete filter change to the current SQL.")
        End If

        Return True
    End Function

    ''' <summary>
    ''' Decides whether the agent's payload already expresses the filter edit. It requires intent
    ''' query, modify_current, target current_sql, pendingStateTarget none, and not a reply to a
    ''' pending question. For remove-all, either a remove_filter edit kind or run_full is accepted;
    ''' otherwise the edit kind must be add_filter.
    ''' </summary>
    Private Shared Function IsCurrentSqlFilterContractAligned(payload As IntentAgentPayload, removesAllFilters As Boolean) As Boolean
        If payload Is Nothing Then Return False
        If Not String.Equals(If(payload.intent, "").Trim(), "query", StringComparison.OrdinalIgnoreCase) Then Return False
        If Not String.Equals(If(payload.queryAction, "").Trim(), "modify_current", StringComparison.OrdinalIgnoreCase) Then Return False
        If Not String.Equals(If(payload.userCorrectionTarget, "").Trim(), "current_sql", StringComparison.OrdinalIgnoreCase) Then Return False
        If Not String.Equals(If(payload.pendingStateTarget, "").Trim(), "none", StringComparison.OrdinalIgnoreCase) Then Return False
        If payload.isReplyToPendingQuestion Then Return False

        Dim editKind = If(payload.currentSqlEditKind, "").Trim()
        If removesAllFilters Then
            Return String.Equals(editKind, "remove_filter", StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(If(payload.pendingUnboundedAction, "").Trim(), "run_full", StringComparison.OrdinalIgnoreCase)
        End If

        Return String.Equals(editKind, "add_filter", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Applies the same guards as the filter path, and also requires the edit kind to be blank,
    ''' none or add_column. There is no "already aligned" check, so every qualifying turn returns
    ''' True and overwrites the correction target and edit kind. It also sets requiresSchemaLookup.
    ''' </summary>
    Friend Function NormalizeSchemaFieldAdd(context As ReportBuilderRequestContext, payload As IntentAgentPayload) As Boolean
        If context Is Nothing OrElse payload Is Nothing Then Return False
        If Not IsEmptyOrNone(payload.memoryAction) _
            OrElse Not IsEmptyOrNone(payload.successfulQueryFeedbackAction) _
            OrElse Not IsEmptyOrNone(payload.openedReportAction) Then
            Return False
        End If
        If Not String.IsNullOrWhiteSpace(ResolvePendingUnboundedRunSql(context)) _
            OrElse Not String.IsNullOrWhiteSpace(context.PendingQueryClarificationQuestion) Then
            Return False
        End If
        If Not LooksLikeReadOnlySql(ResolveCurrentSqlForModification(context)) Then
            Return False
        End If

        Dim editKind = If(payload.currentSqlEditKind, "").Trim()
        If Not String.IsNullOrWhiteSpace(editKind) _
            AndAlso Not String.Equals(editKind, "none", StringComparison.OrdinalIgnoreCase) _
            AndAlso Not String.Equals(editKind, "add_column", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Dim latest = If(context.LatestUserMessage, "").Trim()
        Dim requestedColumn = ResolveSchemaGroundedFieldAddColumn(context, latest)
        ' A bare acceptance such as "yes please" names no column. The column is then looked for in
        ' the prior assistant message, for example an offer saying a field "can be added".
        If String.IsNullOrWhiteSpace(requestedColumn) AndAlso LooksLikeAssistantOfferAcceptance(latest) Then
            requestedColumn = ResolveSchemaGroundedFieldAddColumn(context, If(context.PriorAssistantMessage, "").Trim())
        End If
        ' Without a matched column, the rewrite still proceeds on generic field-add wording. In
        ' that case the effective request simply carries no column note.
        If String.IsNullOrWhiteSpace(requestedColumn) AndAlso Not LooksLikeCurrentQueryFieldAddRequest(latest) Then
            Return False
        End If

        payload.intent = "query"
        payload.openedReportAction = "none"
        payload.queryAction = "modify_current"
        payload.pendingUnboundedAction = "none"
        payload.previewRowCount = 0
        payload.requiresSchemaLookup = True
        payload.userCorrectionTarget = "current_sql"
        payload.currentSqlEditKind = "add_column"
        payload.clarificationQuestion = ""
        payload.followUpMode = "uses_prior_request"
        payload.effectiveUserRequest = BuildSchemaFieldAddEffectiveRequest(context, payload.effectiveUserRequest, requestedColumn)
        payload.summary = NormalizeSummary(payload.summary, "The latest user request asks to add a schema-grounded field to the current query.")
        Return True
    End Function

    ''' <summary>
    ''' The user's own message is tested first with a 40-character gap. After that, the agent's
    ''' summary, rewrite and evidence are tested with a 60-character gap and the extra verb
    ''' "removal". The noun must be plural: "drop the date filters" matches, but "clear every
    ''' filter" does not.
    ''' </summary>
    Private Shared Function LooksLikeRemoveAllFiltersInstruction(latestUserMessage As String, payload As IntentAgentPayload) As Boolean
        Dim latest = If(latestUserMessage, "").Trim()
        If String.IsNullOrWhiteSpace(latest) Then Return False
        If Regex.IsMatch(latest, "\b(?:remove|clear|drop|delete)\b.{0,40}\b(?:all\s+)?(?:filters|where\s+clauses?|criteria|conditions)\b", RegexOptions.IgnoreCase) Then
            Return True
        End If

        ' The null-conditional access keeps this safe even though both callers have already
        ' rejected a Nothing payload.
        Dim evidence = String.Join(" ", {
            If(payload?.summary, ""),
            If(payload?.effectiveUserRequest, ""),
            If(payload?.latestTurnActionEvidence, "")
        }).Trim()

        Return Regex.IsMatch(evidence, "\b(?:remove|removal|clear|drop|delete)\b.{0,60}\b(?:all\s+)?(?:filters|where\s+clauses?|criteria|conditions)\b", RegexOptions.IgnoreCase)
    End Function

    Private Shared Function StripInlineNoFilterToken(value As String) As String
        Dim text = If(value, "").Trim()
        If String.IsNullOrWhiteSpace(text) Then Return ""
        ' The lookbehind strips only a standalone token. "remove filters /nofilter" becomes
        ' "remove filters", while "a/full" is left intact because a letter precedes the slash.
        text = Regex.Replace(text, "(?<![A-Za-z0-9_])/(?:nofilter|full)\b", " ", RegexOptions.IgnoreCase)
        text = Regex.Replace(text, "\s+", " ").Trim()
        Return text
    End Function

    ''' <summary>
    ''' Works in two stages: a keyword or date gate, then criterion extraction. "where status is
    ''' open" passes. "only open orders" passes the gate but has no criterion or date, so it fails.
    ''' "field is in" fails because "in" is not a value.
    ''' </summary>
    Private Shared Function LooksLikeConcreteFilterInstruction(value As String) As Boolean
        Dim text = If(value, "").Trim()
        If String.IsNullOrWhiteSpace(text) Then Return False
        If Not Regex.IsMatch(text, "\b(?:where|filter|filters|only|between|from|through|thru|before|after|since|equals?|equal\s+to)\b|=", RegexOptions.IgnoreCase) AndAlso
           Not Regex.IsMatch(text, "\b\d{1,2}/\d{1,2}/\d{2,4}\b", RegexOptions.IgnoreCase) Then
            Return False
        End If

        Dim fieldName As String = ""
        Dim fieldValue As String = ""
        If TryExtractLatestFilterCriterion(text, fieldName, fieldValue) Then
            Return Not IsNonValueFilterToken(fieldValue)
        End If

        ' Reached only when no field/value pair was found, so a date such as 3/15/2024 alone is
        ' enough.
        Return Regex.IsMatch(text, "\b\d{1,2}/\d{1,2}/\d{2,4}\b", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' The revision verb and the query-object noun may come from different sources in the combined
    ''' evidence. For example, "fix it" from the user plus "query" from the agent's summary
    ''' qualifies. It requires run_current_sql with no pending unbounded or opened-report action.
    ''' </summary>
    Private Shared Function LooksLikeRunExistingCurrentSqlRevision(latestUserMessage As String, payload As IntentAgentPayload) As Boolean
        If payload Is Nothing Then Return False
        If Not String.Equals(If(payload.queryAction, "").Trim(), "run_current_sql", StringComparison.OrdinalIgnoreCase) Then Return False
        If Not IsEmptyOrNone(payload.pendingUnboundedAction) _
            OrElse Not IsEmptyOrNone(payload.openedReportAction) Then
            Return False
        End If

        Dim evidence = String.Join(" ", {
            If(latestUserMessage, ""),
            If(payload.summary, ""),
            If(payload.effectiveUserRequest, ""),
            If(payload.latestTurnActionEvidence, "")
        }).Trim()
        If String.IsNullOrWhiteSpace(evidence) Then Return False

        If Not Regex.IsMatch(evidence, "\b(?:revise|revision|update|change|adjust|modify|edit|replace|swap|remove|drop|add|include|exclude|fix|correct|clean\s+up|cleanup|rewrite|rework)\b", RegexOptions.IgnoreCase) Then
            Return False
        End If

        Return Regex.IsMatch(evidence, "\b(?:current|existing|opened|report|query|sql|filter|filters|criteria|where|condition|predicate|join|sort|order|group|matching|comparison|logic|column|field|output)\b", RegexOptions.IgnoreCase)
    End Function

    Private Shared Function BuildCurrentSqlRevisionEffectiveRequest(latestUserMessage As String, effectiveUserRequest As String) As String
        Dim latest = If(latestUserMessage, "").Trim()
        Dim intentRewrite = If(effectiveUserRequest, "").Trim()
        ' Falls back to the raw message so the rewrite slot in the template is never blank.
        If String.IsNullOrWhiteSpace(intentRewrite) Then intentRewrite = latest

        Return $"Modify the current query according to the latest requested revision before rerunning it. Preserve existing selected fields, joins, grouping, sorting, labels, and filters unless the latest request explicitly changes them. Intent Agent rewrite: {intentRewrite}. Latest request: {latest}"
    End Function

    ''' <summary>
    ''' Three gates must all pass: a verb, a field-like noun and an anchoring phrase. "add the date
    ''' listed field to the report" passes. Note that \b does not split at underscores, so
    ''' "Date_Listed" alone does not satisfy the noun gate.
    ''' </summary>
    Private Shared Function LooksLikeCurrentQueryFieldAddRequest(value As String) As Boolean
        Dim text = If(value, "").Trim()
        If String.IsNullOrWhiteSpace(text) Then Return False
        If Not Regex.IsMatch(text, "\b(?:add|include|put|place|insert|show|want|need)\b", RegexOptions.IgnoreCase) Then Return False
        If Not Regex.IsMatch(text, "\b(?:field|column|number|name|code|date|listed)\b", RegexOptions.IgnoreCase) Then Return False
        Return Regex.IsMatch(text, "\b(?:same\s+table|date\s+listed|Date_Listed|field\s+is|column\s+is|in\s+that\s+one|to\s+the\s+(?:front|output|report|query))\b", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' The whole message must be one acceptance phrase followed only by periods, exclamation marks
    ''' or spaces. "yes, add it" fails because of the comma.
    ''' </summary>
    Private Shared Function LooksLikeAssistantOfferAcceptance(value As String) As Boolean
        Dim text = If(value, "").Trim()
        If String.IsNullOrWhiteSpace(text) Then Return False
        Return Regex.IsMatch(text, "^(?:yes|yes please|please|sure|ok|okay|do it|add it|include it|that works|sounds good)[.! ]*$", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Returns "" when no schema result set is cached or the text has neither add wording nor offer
    ''' wording. Otherwise it returns the first column, in schema order, that the text mentions.
    ''' </summary>
    Private Shared Function ResolveSchemaGroundedFieldAddColumn(context As ReportBuilderRequestContext, text As String) As String
        Dim requestText = If(text, "").Trim()
        If context?.WorkingContext?.LastSchemaResultSet?.Columns Is Nothing OrElse String.IsNullOrWhiteSpace(requestText) Then Return ""
        If Not LooksLikeSchemaGroundedFieldAddText(requestText) AndAlso Not LooksLikeAssistantFieldAddOffer(requestText) Then Return ""
        For Each column In context.WorkingContext.LastSchemaResultSet.Columns
            Dim columnName = If(column?.ColumnName, "").Trim()
            If String.IsNullOrWhiteSpace(columnName) Then Continue For
            If TextMentionsColumn(requestText, columnName) Then Return columnName
        Next
        Return ""
    End Function

    Private Shared Function LooksLikeSchemaGroundedFieldAddText(value As String) As Boolean
        Dim text = If(value, "").Trim()
        If String.IsNullOrWhiteSpace(text) Then Return False
        Return Regex.IsMatch(text, "\b(?:add|include|need|want|use|show|put|place|insert)\b", RegexOptions.IgnoreCase)
    End Function

    Private Shared Function LooksLikeAssistantFieldAddOffer(value As String) As Boolean
        Dim text = If(value, "").Trim()
        If String.IsNullOrWhiteSpace(text) Then Return False
        Return Regex.IsMatch(text, "\b(?:can|could)\s+be\s+(?:added|included)\b|\b(?:want|like)\s+to\s+include\b|\badd(?:ed)?\s+(?:it|this|that)\s+to\s+the\s+(?:current\s+)?(?:query|report|field\s+list)\b", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Both sides are normalized, so the column Date_Listed matches "date listed" or "date-listed".
    ''' The lookarounds stop a match inside a longer word, such as "update listed".
    ''' </summary>
    Private Shared Function TextMentionsColumn(text As String, columnName As String) As Boolean
        Dim userText = NormalizeIdentifierText(text)
        Dim column = NormalizeIdentifierText(columnName)
        If String.IsNullOrWhiteSpace(userText) OrElse String.IsNullOrWhiteSpace(column) Then Return False
        Return Regex.IsMatch(userText, $"(?<![a-z0-9]){Regex.Escape(column)}(?![a-z0-9])", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Lowercases and collapses every run of non-alphanumeric characters to a single space.
    ''' "Date_Listed" becomes "date listed".
    ''' </summary>
    Private Shared Function NormalizeIdentifierText(value As String) As String
        Dim text = If(value, "").Trim().ToLowerInvariant()
        If String.IsNullOrWhiteSpace(text) Then Return ""
        text = Regex.Replace(text, "[^a-z0-9]+", " ")
        text = Regex.Replace(text, "\s+", " ").Trim()
        Return text
    End Function

    Private Shared Function BuildSchemaFieldAddEffectiveRequest(context As ReportBuilderRequestContext,
                                                                effectiveUserRequest As String,
                                                                requestedColumn As String) As String
        Dim latest = If(context?.LatestUserMessage, "").Trim()
        Dim intentRewrite = If(effectiveUserRequest, "").Trim()
        If String.IsNullOrWhiteSpace(intentRewrite) Then intentRewrite = latest
        ' The note is omitted when no column was resolved, for example on the generic field-add
        ' path.
        Dim columnNote = ""
        If Not String.IsNullOrWhiteSpace(requestedColumn) Then
            columnNote = $" Requested schema-grounded field: {requestedColumn.Trim()}."
        End If

        Return $"Modify the current query by adding the requested schema-grounded field or column.{columnNote} Resolve any referenced locator fields locally from the full schema catalog first, then prefer the requested field in the same resolved table when the latest request says it is in the same table. Preserve existing selected fields, joins, grouping, sorting, labels, and filters unless the latest request explicitly changes them. Intent Agent rewrite: {intentRewrite}. Latest request: {latest}"
    End Function

    Private Shared Function BuildLatestTurnFilterEffectiveRequest(latest As String) As String
        Dim fieldName As String = ""
        Dim fieldValue As String = ""
        ' The same extraction used by the concrete-filter test decides whether an explicit "where
        ' X equals Y" instruction can be written.
        If TryExtractLatestFilterCriterion(latest, fieldName, fieldValue) Then
            Return $"Add a filter to the current query where {fieldName} equals {fieldValue}. Preserve the existing selected fields, joins, grouping, sorting, and labels unless the latest request explicitly changes them. Latest request: {latest.Trim()}"
        End If

        Return "Add the latest requested filter to the current query. Preserve the existing selected fields, joins, grouping, sorting, and labels unless the latest request explicitly changes them. Latest request: " & latest.Trim()
    End Function

    ''' <summary>
    ''' Returns the last "field is/equals value" pair in the text. This lets a later correction win:
    ''' in "status is open, actually region is West", the last match gives field "actually region",
    ''' which normalizes to "region", with value "West".
    ''' </summary>
    Private Shared Function TryExtractLatestFilterCriterion(latest As String,
                                                            ByRef fieldName As String,
                                                            ByRef fieldValue As String) As Boolean
        fieldName = ""
        fieldValue = ""

        Dim text = If(latest, "").Trim()
        If String.IsNullOrWhiteSpace(text) Then Return False

        ' The field group is lazy and can span spaces, so it may absorb leading words.
        ' NormalizeFilterFieldName trims those afterwards. Values may be quoted strings, numbers
        ' with commas, or single words.
        Dim matches = Regex.Matches(
            text,
            "(?<field>[A-Za-z_][A-Za-z0-9_ ]{0,60}?)\s+(?:is|=|equals?|equal\s+to)\s+(?<value>'[^']+'|""[^""]+""|\d[\d,]*(?:\.\d+)?|[A-Za-z][A-Za-z0-9_-]*)",
            RegexOptions.IgnoreCase)
        If matches.Count = 0 Then Return False

        Dim match = matches.Cast(Of Match)().Last()
        ' Sentences such as "check whether the report definition is present" describe the report
        ' rather than filter it, so they yield no criterion.
        If LooksLikeReportPresenceStatement(text, match) Then Return False

        fieldName = NormalizeFilterFieldName(match.Groups("field").Value)
        fieldValue = NormalizeFilterValue(match.Groups("value").Value)
        If IsNonValueFilterToken(fieldValue) Then Return False

        Return Not String.IsNullOrWhiteSpace(fieldName) AndAlso Not String.IsNullOrWhiteSpace(fieldValue)
    End Function

    Private Shared Function NormalizeFilterFieldName(value As String) As String
        ' Filler words are removed and at most the last three words are kept. "show rows for
        ' customer account region" becomes "customer account region".
        Dim name = Regex.Replace(If(value, ""), "\b(?:where|when|and|or|the|a|an|actually|with|for)\b", " ", RegexOptions.IgnoreCase)
        name = Regex.Replace(name, "\s+", " ").Trim()
        If String.IsNullOrWhiteSpace(name) Then Return ""

        Dim words = name.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        If words.Length > 3 Then
            name = String.Join(" ", words.Skip(words.Length - 3))
        End If

        Return name.Trim()
    End Function

    ''' <summary>
    ''' True only for an answer intent carrying no query action, edit kind, correction target,
    ''' schema lookup or clarification question. Such payloads are never rewritten into SQL edits.
    ''' </summary>
    Private Shared Function IsAnswerOnlyRequest(payload As IntentAgentPayload) As Boolean
        If payload Is Nothing Then Return False
        If Not String.Equals(If(payload.intent, "").Trim(), "answer", StringComparison.OrdinalIgnoreCase) Then Return False
        Return IsEmptyOrNone(payload.queryAction) _
            AndAlso IsEmptyOrNone(payload.currentSqlEditKind) _
            AndAlso IsEmptyOrNone(payload.userCorrectionTarget) _
            AndAlso Not payload.requiresSchemaLookup _
            AndAlso String.IsNullOrWhiteSpace(If(payload.clarificationQuestion, "").Trim())
    End Function

    ''' <summary>
    ''' All three conditions are required: the value must be "present", the field phrase must name a
    ''' report-like noun, and the text must contain an inspect/describe verb.
    ''' </summary>
    Private Shared Function LooksLikeReportPresenceStatement(text As String,
                                                             match As Match) As Boolean
        If match Is Nothing OrElse Not match.Success Then Return False

        Dim fieldPhrase = If(match.Groups("field").Value, "").Trim()
        ' Only one leading and one trailing quote are removed, so a quoted 'present' is recognised
        ' too.
        Dim rawValue = Regex.Replace(If(match.Groups("value").Value, ""), "^['""]|['""]$", "").Trim()
        If Not String.Equals(rawValue, "present", StringComparison.OrdinalIgnoreCase) Then Return False
        If Not Regex.IsMatch(fieldPhrase, "\b(?:field|fields|query|definition|report|draft|selected|linked|layout|surface|surfaces)\b", RegexOptions.IgnoreCase) Then Return False

        Return Regex.IsMatch(
            text,
            "\b(?:if|whether|state|summari[sz]e|describe|explain|inspect|understand|what\s+is)\b",
            RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Thousands separators are dropped from numeric values, so "1,250" becomes "1250". Decimals
    ''' and non-numeric text pass through unchanged.
    ''' </summary>
    Private Shared Function NormalizeFilterValue(value As String) As String
        Dim filterValue = If(value, "").Trim()
        If Regex.IsMatch(filterValue, "^\d[\d,]*(?:\.\d+)?$") Then
            Return filterValue.Replace(",", "")
        End If

        Return filterValue
    End Function

    ''' <summary>
    ''' Prepositions, articles and structural nouns captured as the value mean the pair is not a
    ''' real filter. A blank value also counts as a non-value.
    ''' </summary>
    Private Shared Function IsNonValueFilterToken(value As String) As Boolean
        Dim cleaned = Regex.Replace(If(value, ""), "^['""]|['""]$", "").Trim().ToLowerInvariant()
        If String.IsNullOrWhiteSpace(cleaned) Then Return True
        Return Regex.IsMatch(
            cleaned,
            "^(?:in|on|at|by|from|to|the|a|an|same|that|this|one|field|column|table|query|report|output)$",
            RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Null and surrounding whitespace are normalized, so callers can rely on IsNullOrWhiteSpace.
    ''' </summary>
    Private Function ResolvePendingUnboundedRunSql(context As ReportBuilderRequestContext) As String
        If _callbacks.ResolvePendingUnboundedRunSql Is Nothing Then Return ""
        Return If(_callbacks.ResolvePendingUnboundedRunSql.Invoke(context), "").Trim()
    End Function

    Private Function ResolveCurrentSqlForModification(context As ReportBuilderRequestContext) As String
        If _callbacks.ResolveCurrentSqlForModification Is Nothing Then Return ""
        Return If(_callbacks.ResolveCurrentSqlForModification.Invoke(context), "").Trim()
    End Function

    ''' <summary>
    ''' A missing callback means the SQL is treated as not read-only, which blocks both entry
    ''' points.
    ''' </summary>
    Private Function LooksLikeReadOnlySql(sql As String) As Boolean
        Return _callbacks.LooksLikeReadOnlySql IsNot Nothing AndAlso _callbacks.LooksLikeReadOnlySql.Invoke(sql)
    End Function

    Private Function HasActiveSavedExampleUnresolvedParameters(context As ReportBuilderRequestContext) As Boolean
        Return _callbacks.HasActiveSavedExampleUnresolvedParameters IsNot Nothing AndAlso _callbacks.HasActiveSavedExampleUnresolvedParameters.Invoke(context)
    End Function

    ''' <summary>
    ''' Without a callback, a non-blank existing summary is kept and the fixed fallback sentence is
    ''' used only when it is blank. The callback's result is trimmed and null-coalesced the same
    ''' way.
    ''' </summary>
    Private Function NormalizeSummary(primary As String, fallback As String) As String
        If _callbacks.NormalizeSummary Is Nothing Then
            Dim value = If(primary, "").Trim()
            If String.IsNullOrWhiteSpace(value) Then value = If(fallback, "").Trim()
            Return value
        End If
        Return If(_callbacks.NormalizeSummary.Invoke(primary, fallback), "").Trim()
    End Function

    ''' <summary>
    ''' Blank, Nothing and any casing of "none" all count as unset.
    ''' </summary>
    Private Shared Function IsEmptyOrNone(value As String) As Boolean
        Dim text = If(value, "").Trim()
        Return String.IsNullOrWhiteSpace(text) OrElse String.Equals(text, "none", StringComparison.OrdinalIgnoreCase)
    End Function

End Class
