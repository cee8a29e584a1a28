' Decides whether an intent-agent payload for the latest turn should be rewritten as a schema
' question, and rewrites it in place when it should. There are three entry points: one for
' narrowing the prior schema result set, one for a correction to a different explicit table, and
' one for a table fields/columns question. Each returns True only after it has overwritten the
' routing fields and asked the callbacks to clear any pending unbounded SQL run. Most of the
' language tests are local regexes, but result-set state, SQL state and some text tests come from
' the injected callbacks. When a callback member is not set, its wrapper answers False or empty.
' Option Compare Text makes plain string comparisons and Select Case matching case-insensitive in
' this file.
Option Compare Text

Imports System.Text.RegularExpressions

Friend NotInheritable Class ReportBuilderSchemaFollowupRoutingService
    ''' <summary>
    ''' Supplies every check that depends on conversation state. It is never Nothing after
    ''' construction, so the wrappers only need to test individual members.
    ''' </summary>
    Private ReadOnly _callbacks As ReportBuilderSchemaFollowupRoutingCallbacks

    ''' <summary>
    ''' A Nothing argument is replaced with a fresh callbacks instance, so callers may omit it.
    ''' </summary>
    Friend Sub New(callbacks As ReportBuilderSchemaFollowupRoutingCallbacks)
        _callbacks = If(callbacks, New ReportBuilderSchemaFollowupRoutingCallbacks())
    End Sub

    ''' <summary>
    ''' Converts the turn into a follow-up that narrows the existing schema result set, for example
    ''' "only the columns containing date". It requires a complete prior result set and no competing
    ''' memory, feedback or opened-report action. It also requires refinement text that is not a
    ''' query, layout, broad-search or different-table request. Returns False without touching the
    ''' payload whenever any guard fails.
    ''' </summary>
    Friend Function NormalizeSchemaResultSetRefinement(
            context As ReportBuilderRequestContext,
            payload As IntentAgentPayload) As Boolean

        If context Is Nothing OrElse payload Is Nothing OrElse Not HasCompleteLastSchemaResultSet(context) Then
            Return False
        End If

        If Not IsEmptyOrNone(payload.memoryAction) OrElse
           Not IsEmptyOrNone(payload.successfulQueryFeedbackAction) OrElse
           Not IsEmptyOrNone(payload.openedReportAction) Then
            Return False
        End If

        ' An explicit correction aimed at the current SQL belongs to SQL routing, not schema
        ' refinement.
        If String.Equals((If(payload.userCorrectionTarget, "")).Trim(), "current_sql", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        ' The different-table case is rejected here because NormalizeCorrectedSchemaObject accepts
        ' exactly that case, so the two normalizers do not claim the same turn.
        Dim schemaRefinementRequestText As String = BuildSchemaResultSetRefinementRequestText(context)
        If String.IsNullOrWhiteSpace(schemaRefinementRequestText) OrElse
           RequestTextAsksForExecutableQueryOutput(schemaRefinementRequestText) OrElse
            RequestTargetsReportLayoutSurface(schemaRefinementRequestText) OrElse
           RequestShouldBypassPriorResultSetRefinement(schemaRefinementRequestText) OrElse
           SchemaResultRequestNamesDifferentExplicitTable(schemaRefinementRequestText, context.WorkingContext.LastSchemaResultSet) Then
            Return False
        End If

        ' If the user is explicitly asking to modify the current SQL
        ' (add filter, limit rows, join, etc.), do not hijack it as a schema refinement.
        If Not String.IsNullOrWhiteSpace(ResolveCurrentSqlForModification(context)) AndAlso
           String.Equals((If(payload.queryAction, "")).Trim(), "modify_current", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        ' Builds the evidence from summary, effective request and action evidence, skipping
        ' blanks. For example "show only columns containing amount" matches both a schema noun
        ' (columns) and a filter verb (only, containing), so hasSchemaFilterEvidence is True.
        Dim refinementEvidence As String = String.Join(" ",
            {
                (If(payload.summary, "")).Trim(),
                (If(payload.effectiveUserRequest, "")).Trim(),
                (If(payload.latestTurnActionEvidence, "")).Trim()
            }.Where(Function(text) Not String.IsNullOrWhiteSpace(text))).Trim()
        Dim hasSchemaFilterEvidence As Boolean =
            Regex.IsMatch(refinementEvidence, "\b(?:schema|metadata|field|fields|column|columns|table|tables)\b", RegexOptions.IgnoreCase) AndAlso
            Regex.IsMatch(refinementEvidence, "\b(?:filter|narrow|only|contain|contains|containing|match|matching|search|find)\b", RegexOptions.IgnoreCase)

        ' Filter evidence alone is enough to pass both this gate and the next one; otherwise the
        ' payload must already be labelled schema and the callback must recognise the text as a
        ' refinement.
        If Not String.Equals((If(payload.intent, "")).Trim(), "schema", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals((If(payload.latestTurnDisposition, "")).Trim(), "schema_question", StringComparison.OrdinalIgnoreCase) AndAlso
           Not hasSchemaFilterEvidence Then
            Return False
        End If

        If Not LooksLikeSchemaResultSetRefinementText(schemaRefinementRequestText) AndAlso
           Not hasSchemaFilterEvidence Then
            Return False
        End If

        ' From here the payload is committed. The query, report and unbounded actions are switched
        ' off and the turn is marked as reusing the prior request.
        payload.intent = "schema"
        payload.queryAction = "none"
        payload.openedReportAction = "none"
        payload.pendingUnboundedAction = "none"
        payload.previewRowCount = 0
        payload.clarificationQuestion = ""
        payload.followUpMode = "uses_prior_request"
        payload.latestTurnDisposition = "schema_question"
        ' Unlike the correction path, an existing effective request is kept and only a blank one
        ' is filled from the latest message.
        If String.IsNullOrWhiteSpace(payload.effectiveUserRequest) Then
            payload.effectiveUserRequest = (If(context.LatestUserMessage, "")).Trim()
        End If
        payload.summary = NormalizeSummary(payload.summary, "The latest user request refines the prior schema result set.")
        ' Clearing pending unbounded SQL keeps a stale run confirmation from firing after the turn
        ' has become a schema question; the reason code names this routing path.
        ClearPendingUnboundedRunSql(context, "schema_result_set_refinement_routing")

        Return True
    End Function

    Friend Function NormalizeCorrectedSchemaObject(
            context As ReportBuilderRequestContext,
            payload As IntentAgentPayload) As Boolean

        If context Is Nothing OrElse payload Is Nothing OrElse Not HasCompleteLastSchemaResultSet(context) Then
            Return False
        End If

        If Not IsEmptyOrNone(payload.memoryAction) OrElse
           Not IsEmptyOrNone(payload.successfulQueryFeedbackAction) OrElse
           Not IsEmptyOrNone(payload.openedReportAction) Then
            Return False
        End If

        If String.Equals((If(payload.userCorrectionTarget, "")).Trim(), "current_sql", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Dim latestUserMessage As String = (If(context.LatestUserMessage, "")).Trim()
        Dim effectiveRequest As String = (If(payload.effectiveUserRequest, "")).Trim()
        ' The latest message and the agent's effective request are joined so that a table named in
        ' either counts.
        Dim schemaRequest As String = String.Join(" ", {latestUserMessage, effectiveRequest}.Where(Function(text) Not String.IsNullOrWhiteSpace(text))).Trim()
        If String.IsNullOrWhiteSpace(schemaRequest) OrElse
           RequestTextAsksForExecutableQueryOutput(schemaRequest) OrElse
           RequestTargetsReportLayoutSurface(schemaRequest) Then
            Return False
        End If

        If Not String.IsNullOrWhiteSpace(ResolveCurrentSqlForModification(context)) AndAlso
           String.Equals((If(payload.queryAction, "")).Trim(), "modify_current", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        ' No different table means this is not a correction; the refinement path may handle it
        ' instead.
        If Not SchemaResultRequestNamesDifferentExplicitTable(schemaRequest, context.WorkingContext.LastSchemaResultSet) Then
            Return False
        End If

        Dim correctedObjectHints As List(Of String) = ExtractSchemaObjectLookupHints(schemaRequest).ToList()
        If correctedObjectHints.Count = 0 Then
            Return False
        End If

        Dim priorSubstantive As String = (If(context.PriorSubstantiveUserMessage, "")).Trim()
        ' Either the latest message uses correction wording or the prior substantive message was
        ' about schema. With neither, a new table name is treated as an unrelated request.
        Dim latestLooksLikeCorrection As Boolean = Regex.IsMatch(latestUserMessage, "\b(?:sorry|meant|mean|correct(?:ed|ion)?|instead|this\s+one|that\s+one)\b", RegexOptions.IgnoreCase)
        Dim priorLooksSchemaContext As Boolean = Regex.IsMatch(priorSubstantive, "\b(?:schema|metadata|fields?|columns?)\b", RegexOptions.IgnoreCase)
        If Not latestLooksLikeCorrection AndAlso Not priorLooksSchemaContext Then
            Return False
        End If

        ' The longest hint wins, on the basis that it is the most specific name. Ties are broken
        ' by the set's enumeration order.
        Dim correctedObject As String = correctedObjectHints.OrderByDescending(Function(item) (If(item, "")).Length).FirstOrDefault()
        If String.IsNullOrWhiteSpace(correctedObject) Then
            Return False
        End If

        payload.intent = "schema"
        payload.queryAction = "none"
        payload.openedReportAction = "none"
        payload.pendingUnboundedAction = "none"
        payload.previewRowCount = 0
        payload.clarificationQuestion = ""
        payload.followUpMode = "uses_prior_request"
        payload.latestTurnDisposition = "schema_question"
        ' Evidence and effective request are overwritten, not merged, so the next stage sees the
        ' corrected table rather than the earlier one.
        payload.latestTurnActionEvidence = latestUserMessage
        payload.effectiveUserRequest = BuildCorrectedSchemaObjectEffectiveRequest(correctedObject, latestUserMessage)
        payload.summary = NormalizeSummary(payload.summary, "The latest user message corrects the prior schema lookup to a different explicit table.")
        ClearPendingUnboundedRunSql(context, "corrected_schema_object_routing")

        Return True
    End Function

    ''' <summary>
    ''' Builds the request text for a corrected table lookup. With a blank object it returns the
    ''' trimmed message. With a blank message it asks for all fields of the table. Otherwise it
    ''' names the table and appends the message, e.g. "Use corrected table order_lines. Preserve ...
    ''' exactly: only the date columns".
    ''' </summary>
    Friend Shared Function BuildCorrectedSchemaObjectEffectiveRequest(
            correctedObject As String,
            latestUserMessage As String) As String

        Dim cleanCorrectedObject As String = (If(correctedObject, "")).Trim()
        Dim cleanLatestMessage As String = (If(latestUserMessage, "")).Trim()
        If String.IsNullOrWhiteSpace(cleanCorrectedObject) Then
            Return cleanLatestMessage
        End If

        If String.IsNullOrWhiteSpace(cleanLatestMessage) Then
            Return $"Show all fields and columns for the corrected table {cleanCorrectedObject}."
        End If

        Return $"Use corrected table {cleanCorrectedObject}. Preserve the latest field, column, name, description, and matching constraints exactly: {cleanLatestMessage}"
    End Function

    ''' <summary>
    ''' Turns a stand-alone "list the fields in X table" question into a schema lookup. No prior
    ''' result set is required, but any query intent or query action makes it bail out.
    ''' </summary>
    Friend Function NormalizeTableFieldSchemaQuestion(
            context As ReportBuilderRequestContext,
            payload As IntentAgentPayload) As Boolean

        If context Is Nothing OrElse payload Is Nothing Then Return False
        If Not IsEmptyOrNone(payload.memoryAction) OrElse
           Not IsEmptyOrNone(payload.successfulQueryFeedbackAction) OrElse
           Not IsEmptyOrNone(payload.openedReportAction) Then
            Return False
        End If

        If String.Equals((If(payload.intent, "")).Trim(), "query", StringComparison.OrdinalIgnoreCase) OrElse
           Not IsEmptyOrNone(payload.queryAction) Then
            Return False
        End If

        Dim latestUserMessage As String = (If(context.LatestUserMessage, "")).Trim()
        If String.IsNullOrWhiteSpace(latestUserMessage) OrElse
           RequestTextAsksForExecutableQueryOutput(latestUserMessage) OrElse
            RequestTargetsReportLayoutSurface(latestUserMessage) Then
            Return False
        End If

        ' All three tests must hit. "list the fields in the Customer Orders table" passes through
        ' "fields", "table" and "list", while "what fields are there" fails because no object noun
        ' appears.
        Dim asksForFieldsOrColumns As Boolean =
            Regex.IsMatch(latestUserMessage, "\b(?:fields?|columns?|metadata)\b", RegexOptions.IgnoreCase)
        Dim mentionsSchemaObject As Boolean =
            Regex.IsMatch(latestUserMessage, "\b(?:table|tables|view|views|object|objects|source|sources)\b", RegexOptions.IgnoreCase)
        Dim asksForInsideOrContents As Boolean =
            Regex.IsMatch(latestUserMessage, "\b(?:what(?:'s|\s+is)?\s+inside|list|show|pull|get)\b", RegexOptions.IgnoreCase)
        If Not asksForFieldsOrColumns OrElse
           Not mentionsSchemaObject OrElse
           Not asksForInsideOrContents Then
            Return False
        End If

        ' Field codes mentioned earlier in the conversation take priority over the object phrase,
        ' because the follow-up words are usually generic.
        Dim priorFieldCodes As List(Of String) = ExtractPriorFieldCodeLookupTerms(context, payload)
        payload.intent = "schema"
        payload.queryAction = "none"
        payload.openedReportAction = "none"
        payload.pendingUnboundedAction = "none"
        payload.previewRowCount = 0
        payload.clarificationQuestion = ""
        ' The follow-up mode records whether earlier codes were reused: "uses_prior_request" when
        ' any were found, otherwise "new_request".
        payload.followUpMode = If(priorFieldCodes.Count = 0, "new_request", "uses_prior_request")
        payload.latestTurnDisposition = "schema_question"
        payload.latestTurnActionEvidence = latestUserMessage
        If priorFieldCodes.Count > 0 Then
            payload.effectiveUserRequest =
                BuildPriorFieldCodeSchemaLookupRequest(priorFieldCodes, latestUserMessage)
        Else
            ' When no usable object phrase is found, the raw latest message becomes the effective
            ' request.
            Dim schemaObjectPhrase As String = ExtractTableFieldSchemaObjectPhrase(latestUserMessage)
            payload.effectiveUserRequest =
                If(String.IsNullOrWhiteSpace(schemaObjectPhrase),
                   latestUserMessage,
                   $"Show all fields and columns for the schema table/object ""{schemaObjectPhrase}"". Prefer exact or close table/object-name matches for the full phrase before using broader prior table context. Latest request: {latestUserMessage}")
        End If
        payload.summary = NormalizeSummary(payload.summary, "The latest user request asks for fields or columns for a schema object.")
        ClearPendingUnboundedRunSql(context, "table_field_schema_question_routing")

        Return True
    End Function

    ''' <summary>
    ''' Builds a lookup request that pins earlier field codes as the search terms. Codes are trimmed
    ''' and de-duplicated case-insensitively, keeping first-seen order, and capped at 24.
    ''' </summary>
    Friend Shared Function BuildPriorFieldCodeSchemaLookupRequest(
            fieldCodes As IEnumerable(Of String),
            latestUserMessage As String) As String
        Dim cleanCodes As List(Of String) =
            If(fieldCodes, Enumerable.Empty(Of String)()).
                Where(Function(item) Not String.IsNullOrWhiteSpace(item)).
                Select(Function(item) item.Trim()).
                Distinct(StringComparer.OrdinalIgnoreCase).
                Take(24).
                ToList()
        Dim cleanLatestMessage As String = (If(latestUserMessage, "")).Trim()
        ' Without any code there is nothing to pin, so the message is passed through unchanged.
        If cleanCodes.Count = 0 Then Return cleanLatestMessage
        Dim latestRequestSuffix As String = If(
            String.IsNullOrWhiteSpace(cleanLatestMessage),
            "",
            $" Latest request: {cleanLatestMessage}")
        Return $"Perform a targeted schema lookup for the previously supplied field codes/names and return the matching SQL table names and column names for each code: {String.Join(", ", cleanCodes)}. Preserve these field-code terms as the required lookup terms instead of searching generic words from the follow-up request.{latestRequestSuffix}"
    End Function

    ''' <summary>
    ''' Collects candidate field codes in a fixed order: the prior substantive message, the
    ''' conversation state's objective, summary and unresolved asks, then the payload's copies of
    ''' those. Earlier sources therefore decide the order of the result.
    ''' </summary>
    Private Function ExtractPriorFieldCodeLookupTerms(
            context As ReportBuilderRequestContext,
            payload As IntentAgentPayload) As List(Of String)
        Dim source As New List(Of String)()
        AddIfNotBlank(source, context?.PriorSubstantiveUserMessage)
        AddIfNotBlank(source, context?.ConversationState?.ActiveObjective)
        AddIfNotBlank(source, context?.ConversationState?.TaskSummary)
        For Each item In If(context?.ConversationState?.UnresolvedAsks, New List(Of String)())
            AddIfNotBlank(source, item)
        Next
        AddIfNotBlank(source, payload?.stateActiveObjective)
        AddIfNotBlank(source, payload?.stateTaskSummary)
        For Each item In If(payload?.stateUnresolvedAsks, New List(Of String)())
            AddIfNotBlank(source, item)
        Next

        Dim lookups As New List(Of String)()
        For Each text As String In source
            ' The pattern is case-sensitive, so it only picks up tokens of four or more characters
            ' that start with an uppercase letter followed by uppercase letters, digits or
            ' underscores. From "map CUST_ID and ORDR_DT fields" it yields CUST_ID and ORDR_DT,
            ' while "map" and "fields" never match.
            For Each match As Match In Regex.Matches(text, "\b[A-Z][A-Z0-9_]{3,}\b")
                Dim candidate As String = match.Value.Trim()
                ' Generic all-caps words are dropped, and a code seen in an earlier source is not
                ' added again in any casing.
                If Not IsPriorFieldCodeLookupToken(candidate) OrElse
                   lookups.Contains(candidate, StringComparer.OrdinalIgnoreCase) Then
                    Continue For
                End If
                lookups.Add(candidate)
            Next
        Next
        Return lookups
    End Function

    Private Shared Sub AddIfNotBlank(values As List(Of String), value As String)
        If values IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(value) Then values.Add(value)
    End Sub

    ''' <summary>
    ''' Rejects generic vocabulary that the all-caps pattern would otherwise treat as a field code.
    ''' The value is uppercased first, so the list below only needs uppercase entries.
    ''' </summary>
    Private Shared Function IsPriorFieldCodeLookupToken(value As String) As Boolean
        Dim candidate As String = (If(value, "")).Trim().ToUpperInvariant()
        If candidate.Length < 4 Then Return False

        Select Case candidate
            Case "FACS", "FACTS", "FIELD", "FIELDS", "FIELDNAME", "FIELDNAMES",
                 "CODE", "CODES", "SQL", "TABLE", "TABLES", "COLUMN", "COLUMNS",
                 "SCHEMA", "CURRENT", "REPORT", "REPORTING", "CONNECTION", "LOOKUP",
                 "VIEW", "VIEWS", "OBJECT", "OBJECTS", "NAME", "NAMES", "DATA",
                 "DATABASE", "QUERY", "MATCH", "MATCHES", "MAPPING", "MAPPINGS"
                Return False
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Pulls the object name out of phrases such as "the Customer Orders table" or "in current
    ''' Sales view". The article form is tried first, and the prepositional form is used only when
    ''' the first finds nothing usable.
    ''' </summary>
    Private Function ExtractTableFieldSchemaObjectPhrase(latestUserMessage As String) As String
        Dim text As String = (If(latestUserMessage, "")).Trim()
        If String.IsNullOrWhiteSpace(text) Then Return ""
        ' The first pattern forbids articles and prepositions inside the captured words, so in
        ' "the fields in the Customer Orders table" it skips the span starting at "fields" and
        ' captures "Customer Orders". Both patterns allow one to six words before the object noun.
        Dim patterns As String() =
            {
                "\b(?:that|this|the|a|an)\s+(?<object>(?!(?:in|inside|for|from|of|that|this|the|a|an)(?![A-Za-z0-9_\-]))[A-Za-z][A-Za-z0-9_\-]*(?:\s+(?!(?:in|inside|for|from|of|that|this|the|a|an)(?![A-Za-z0-9_\-]))[A-Za-z][A-Za-z0-9_\-]*){0,5})\s+(?:table|tables|view|views|object|objects|source|sources)\b",
                "\b(?:in|inside|for|from)\s+(?:that|this|the|a|an)?\s*(?<object>[A-Za-z][A-Za-z0-9_\-]*(?:\s+[A-Za-z][A-Za-z0-9_\-]*){0,5})\s+(?:table|tables|view|views|object|objects|source|sources)\b"
            }
        For Each pattern In patterns
            Dim match As Match = Regex.Match(text, pattern, RegexOptions.IgnoreCase)
            If match.Success Then
                Dim candidate As String = CleanSchemaObjectPhrase(match.Groups("object").Value)
                If IsUsableSchemaObjectPhrase(candidate) Then Return candidate
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Collapses whitespace, strips one leading article or qualifier, and blanks out request
    ''' vocabulary. For example "current Sales fields" becomes "Sales fields" and then "Sales".
    ''' </summary>
    Private Function CleanSchemaObjectPhrase(value As String) As String
        Dim cleaned As String = Regex.Replace((If(value, "")).Trim(), "\s+", " ")
        If String.IsNullOrWhiteSpace(cleaned) Then Return ""
        cleaned = Regex.Replace(cleaned, "^(?:that|this|the|a|an|current|prior|previous)\s+", "", RegexOptions.IgnoreCase).Trim()
        cleaned = Regex.Replace(cleaned, "\b(?:fields?|columns?|metadata|schema|list|show|pull|get|what|inside|contents?)\b", " ", RegexOptions.IgnoreCase)
        Return Regex.Replace(cleaned, "\s+", " ").Trim()
    End Function

    ''' <summary>
    ''' Only tokens that are not stop words in the shared schema lookup service are counted.
    ''' </summary>
    Private Function IsUsableSchemaObjectPhrase(value As String) As Boolean
        Dim trimmed As String = (If(value, "")).Trim()
        If String.IsNullOrWhiteSpace(trimmed) Then Return False

        Dim tokens As List(Of String) =
            Regex.Matches(trimmed, "[A-Za-z][A-Za-z0-9_\-]*").
                Cast(Of Match)().
                Select(Function(match) match.Value).
                Where(Function(token) Not ReportBuilderSchemaLookupMatchingService.IsSchemaLookupStopWord(token)).
                ToList()
        ' Two or more remaining tokens count as a name. A single token must look like an
        ' identifier (snake_case such as order_lines, or camel case such as OrderLines), so
        ' "Sales" alone is rejected.
        If tokens.Count >= 2 Then Return True
        Return tokens.Count = 1 AndAlso (tokens(0).Contains("_") OrElse
                                        Regex.IsMatch(tokens(0), "[a-z][A-Z]") OrElse
                                        Regex.IsMatch(tokens(0), "[A-Z][a-z]+[A-Z]"))
    End Function

    ''' <summary>
    ''' The wrappers below give each callback a default: False for tests, an empty string or set for
    ''' text, and no action for clearing. Returned strings are trimmed and a Nothing result is
    ''' replaced with an empty value.
    ''' </summary>
    Private Function HasCompleteLastSchemaResultSet(context As ReportBuilderRequestContext) As Boolean
        Return _callbacks.HasCompleteLastSchemaResultSet IsNot Nothing AndAlso
               _callbacks.HasCompleteLastSchemaResultSet.Invoke(context)
    End Function

    Private Function BuildSchemaResultSetRefinementRequestText(context As ReportBuilderRequestContext) As String
        If _callbacks.BuildSchemaResultSetRefinementRequestText Is Nothing Then Return ""
        Return (If(_callbacks.BuildSchemaResultSetRefinementRequestText.Invoke(context), "")).Trim()
    End Function

    Private Function RequestTextAsksForExecutableQueryOutput(value As String) As Boolean
        Return _callbacks.RequestTextAsksForExecutableQueryOutput IsNot Nothing AndAlso
               _callbacks.RequestTextAsksForExecutableQueryOutput.Invoke(value)
    End Function

    Private Function SchemaResultRequestNamesDifferentExplicitTable(
            requestText As String,
            resultSet As ReportBuilderSchemaResultSet) As Boolean
        Return _callbacks.SchemaResultRequestNamesDifferentExplicitTable IsNot Nothing AndAlso
               _callbacks.SchemaResultRequestNamesDifferentExplicitTable.Invoke(requestText, resultSet)
    End Function

    Private Function ResolveCurrentSqlForModification(context As ReportBuilderRequestContext) As String
        If _callbacks.ResolveCurrentSqlForModification Is Nothing Then Return ""
        Return (If(_callbacks.ResolveCurrentSqlForModification.Invoke(context), "")).Trim()
    End Function

    Private Function LooksLikeSchemaResultSetRefinementText(value As String) As Boolean
        Return _callbacks.LooksLikeSchemaResultSetRefinementText IsNot Nothing AndAlso
               _callbacks.LooksLikeSchemaResultSetRefinementText.Invoke(value)
    End Function

    Private Function ExtractSchemaObjectLookupHints(value As String) As HashSet(Of String)
        If _callbacks.ExtractSchemaObjectLookupHints Is Nothing Then
            Return New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        End If
        Return If(_callbacks.ExtractSchemaObjectLookupHints.Invoke(value), New HashSet(Of String)(StringComparer.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Without a callback, the trimmed primary summary is kept and the fallback is used only when
    ''' it is blank.
    ''' </summary>
    Private Function NormalizeSummary(primary As String, fallback As String) As String
        If _callbacks.NormalizeSummary Is Nothing Then
            Dim cleanPrimary As String = (If(primary, "")).Trim()
            Return If(String.IsNullOrWhiteSpace(cleanPrimary), (If(fallback, "")).Trim(), cleanPrimary)
        End If
        Return (If(_callbacks.NormalizeSummary.Invoke(primary, fallback), "")).Trim()
    End Function

    Private Sub ClearPendingUnboundedRunSql(context As ReportBuilderRequestContext, reasonCode As String)
        _callbacks.ClearPendingUnboundedRunSql?.Invoke(context, reasonCode)
    End Sub

    ''' <summary>
    ''' Returns True when refinement text should not be applied to the prior result set: layout
    ''' requests, searches across the whole schema, or requests for matching objects. Blank text
    ''' returns False.
    ''' </summary>
    Private Shared Function RequestShouldBypassPriorResultSetRefinement(value As String) As Boolean
        Dim cleaned As String = (If(value, "")).Trim()
        If String.IsNullOrWhiteSpace(cleaned) Then Return False
        If RequestTargetsReportLayoutSurface(cleaned) Then Return True

        ' An explicit reference to the prior, current or these results within 40 characters
        ' returns False first, so "filter these results to tables with date" stays a refinement
        ' even though it also names tables. The dot does not cross line breaks, so the two words
        ' must be on the same line.
        If Regex.IsMatch(cleaned, "\b(?:prior|previous|current|existing|these|those)\b.{0,40}\b(?:results?|sets?)\b|\b(?:results?|sets?)\b.{0,40}\b(?:prior|previous|current|existing|these|those)\b", RegexOptions.IgnoreCase) Then
            Return False
        End If

        ' Covers whole-schema scope words near schema, catalog or metadata, and words such as
        ' "missing" or "other" that appear together with a schema noun anywhere in the text.
        Dim asksWholeSchemaSearch As Boolean =
            Regex.IsMatch(cleaned, "\b(?:whole|full|entire|complete|all|every|everything|anything|anywhere)\b.{0,40}\b(?:schema|catalog|metadata)\b|\b(?:schema|catalog|metadata)\b.{0,40}\b(?:whole|full|entire|complete|all|every|everything|anything|anywhere)\b", RegexOptions.IgnoreCase) OrElse
            (Regex.IsMatch(cleaned, "\b(?:additional|else|other|more|missed|missing|remaining|rest|beyond|outside)\b", RegexOptions.IgnoreCase) AndAlso
             Regex.IsMatch(cleaned, "\b(?:schema|catalog|metadata|tables?|views?|objects?|sources?|fields?|columns?)\b", RegexOptions.IgnoreCase))
        ' An object noun plus a search verb anywhere in the text, e.g. "find tables containing
        ' customer", also means a new search rather than a refinement.
        Dim asksForMatchingSchemaObjects As Boolean =
            Regex.IsMatch(cleaned, "\b(?:tables?|views?|objects?|sources?)\b", RegexOptions.IgnoreCase) AndAlso
            Regex.IsMatch(cleaned, "\b(?:contain|contains|containing|match|matches|matching|named|called|include|includes|including|with|find|list|show|get|return|pull)\b", RegexOptions.IgnoreCase)
        Return asksWholeSchemaSearch OrElse asksForMatchingSchemaObjects
    End Function

    ''' <summary>
    ''' Returns true when the request text asks about or targets a finished report/layout/dashboard
    ''' surface (e.g. expressions, calculated fields, formulas, chart definitions).
    ''' Such requests must not be normalized as schema table/field lookups.
    ''' </summary>
    Private Shared Function RequestTargetsReportLayoutSurface(value As String) As Boolean
        Dim cleaned As String = (If(value, "")).Trim()
        If String.IsNullOrWhiteSpace(cleaned) Then Return False

        Dim asksAboutLayoutSurface As Boolean =
            Regex.IsMatch(cleaned, "\b(?:finished\s+report|opened\s+report|current\s+report|report\s+layout|finished\s+layout|visuali[sz]e\s+layout|dashboard\s+layout|layout\s+xml|report\s+xml)\b", RegexOptions.IgnoreCase) OrElse
            Regex.IsMatch(cleaned, "\b(?:layout|report|dashboard|chart|pivot|control|label)\b.{0,50}\b(?:expression|expressions|calculated\s+fields?|calculation|formula|summary|scope|definition)\b", RegexOptions.IgnoreCase) OrElse
            Regex.IsMatch(cleaned, "\b(?:expression|expressions|calculated\s+fields?|calculation|formula|summary|scope|definition)\b.{0,50}\b(?:layout|report|dashboard|chart|pivot|control|label)\b", RegexOptions.IgnoreCase)

        ' The second test is looser: an expression word and a report word may appear at any
        ' distance apart.
        Dim asksAboutExpressionsOnSurface As Boolean =
            Regex.IsMatch(cleaned, "\b(?:calculated\s+fields?|expression|expressions|calculation|formula|definition|evaluation\s+scope)\b", RegexOptions.IgnoreCase) AndAlso
            Regex.IsMatch(cleaned, "\b(?:report|layout|finished|visuali[sz]e|dashboard)\b", RegexOptions.IgnoreCase)

        Return asksAboutLayoutSurface OrElse asksAboutExpressionsOnSurface
    End Function

    ''' <summary>
    ''' Treats Nothing, whitespace and "none" in any casing as "no action requested".
    ''' </summary>
    Private Shared Function IsEmptyOrNone(value As String) As Boolean
        Dim cleaned As String = (If(value, "")).Trim()
        Return String.IsNullOrWhiteSpace(cleaned) OrElse String.Equals(cleaned, "none", StringComparison.OrdinalIgnoreCase)
    End Function

End Class
