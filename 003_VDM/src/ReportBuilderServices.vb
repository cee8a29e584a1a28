' Text and JSON helpers for schema metadata come first: they strip SQL comments and quoting,
' normalise identifiers for comparison, build table summary lines and probe JSON elements by a
' list of fallback property names. The schema gap service reads a Query Planner payload to collect
' evidence terms, appends them to the original request for a retry, and decides whether a planner
' clarification question can be answered by choosing one field itself. That service gets the
' effective request text and the field-token sets only through optional callbacks, and a missing
' callback makes the dependent steps return empty. The retrieval service runs vector knowledge
' searches against one store held per instance. The repair coordinator sends SQL to the repair
' agent stage through the same invoker pattern as the SQL generator.
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions

Partial Module ReportBuilderSchemaMetadataHelpers
    ''' <summary>
    ''' Matches from "--" up to the end of the line, which is enough to remove a single-line SQL
    ''' comment.
    ''' </summary>
    Private ReadOnly SingleLineCommentRegex As New System.Text.RegularExpressions.Regex("--[^\r\n]*", System.Text.RegularExpressions.RegexOptions.Compiled)
    Private ReadOnly MultiLineCommentRegex As New System.Text.RegularExpressions.Regex("/\*[\s\S]*?\*/", System.Text.RegularExpressions.RegexOptions.Compiled)
    ''' <summary>
    ''' Runs of whitespace, underscores, hyphens, slashes, '#' and '$' are removed entirely, so
    ''' spelling variants of a name collapse to one key.
    ''' </summary>
    Private ReadOnly IdentifierNormalizeRegex As New System.Text.RegularExpressions.Regex("[\s_\-/#$]+", System.Text.RegularExpressions.RegexOptions.Compiled)

    ''' <summary>
    ''' A missing statistic is shown as "unknown" rather than blank. Numbers are formatted with the
    ''' current culture's ToString.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Friend Function SafeTableStat(value As Integer?) As String
        Return If(value.HasValue, value.Value.ToString(), "unknown")
    End Function

    <Runtime.CompilerServices.Extension()>
    Friend Function SafeTableStat(value As Long?) As String
        Return If(value.HasValue, value.Value.ToString(), "unknown")
    End Function

    <Runtime.CompilerServices.Extension()>
    Friend Function SafeTableStat(value As Decimal?) As String
        Return If(value.HasValue, value.Value.ToString(), "unknown")
    End Function

    <Runtime.CompilerServices.Extension()>
    Friend Function SafeTableStat(value As DateTime?) As String
        ' The timestamp is cut to minute precision; seconds are not shown.
        Return If(value.HasValue, value.Value.ToString("yyyy-MM-dd HH:mm"), "unknown")
    End Function

    <Runtime.CompilerServices.Extension()>
    Friend Function NormalizeTableToken(value As String) As String
        Return SanitizeSchemaDisplayText(value)
    End Function

    <Runtime.CompilerServices.Extension()>
    Friend Function NormalizeIdentifierToken(value As String) As String
        ' For example, "[Order_Date]" becomes "Order_Date", is uppercased to "ORDER_DATE" and ends
        ' as "ORDERDATE". "order-date" gives the same key, so the two compare equal.
        Dim normalized As String = SanitizeSchemaDisplayText(value)
        If String.IsNullOrWhiteSpace(normalized) Then
            Return ""
        End If

        Return IdentifierNormalizeRegex.Replace(normalized.ToUpperInvariant(), "")
    End Function

    <Runtime.CompilerServices.Extension()>
    Friend Function StripSqlText(value As String) As String
        Dim text As String = If(value Is Nothing, "", value)
        text = MultiLineCommentRegex.Replace(text, " ")
        text = SingleLineCommentRegex.Replace(text, " ")
        text = Regex.Replace(text, "\r\n?|\n", " ")
        text = Regex.Replace(text, "\s+", " ")
        Return text.Trim()
    End Function

    <Runtime.CompilerServices.Extension()>
    Friend Function SanitizeSchemaDisplayText(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return ""
        End If

        Dim text As String = value.StripSqlText()
        text = text.Replace("[", "").Replace("]", "").Replace("`", "").Replace("""", "").Trim()
        Return text
    End Function

    <Runtime.CompilerServices.Extension()>
    Friend Sub AddUnique(values As List(Of String), value As String, Optional emptyValue As String = "-")
        ' A blank value becomes emptyValue and is then dropped, as is a literal emptyValue such as
        ' "-". The duplicate check ignores case and keeps the first spelling. It is a linear scan
        ' over the whole list.
        Dim resolvedValue As String = If(String.IsNullOrWhiteSpace(value), emptyValue, value.Trim())
        If resolvedValue = emptyValue Then
            Return
        End If

        Dim exists As Boolean = False
        For Each existing As String In values
            If existing.Equals(resolvedValue, StringComparison.OrdinalIgnoreCase) Then
                exists = True
                Exit For
            End If
        Next

        If Not exists Then
            values.Add(resolvedValue)
        End If
    End Sub

    <Runtime.CompilerServices.Extension()>
    Friend Sub CloseTableBlock(lines As List(Of String), currentTableName As String, mappedViewDefinitions As List(Of String), currentTableFields As List(Of String))
        If String.IsNullOrWhiteSpace(currentTableName) Then
            Return
        End If

        Dim fieldsText As String = If(currentTableFields.Count = 0, "-", String.Join(", ", currentTableFields))
        Dim viewsText As String = If(mappedViewDefinitions.Count = 0, "-", String.Join(", ", mappedViewDefinitions))
        lines.Add(String.Format("TABLE: {0}; mapped views: {1}; indexed fields: {2}",
            currentTableName.NormalizeTableToken(),
            viewsText,
            fieldsText))
        lines.Add("")

        currentTableFields.Clear()
        mappedViewDefinitions.Clear()
    End Sub

    <Runtime.CompilerServices.Extension()>
    Friend Function TryGetFirstObject(root As JsonElement, propertyNames() As String) As JsonElement?
        For Each propertyName As String In propertyNames
            Dim candidate As JsonElement
            If root.TryGetProperty(propertyName, candidate) AndAlso candidate.ValueKind = JsonValueKind.Object Then
                Return candidate
            End If
        Next

        Return Nothing
    End Function

    <Runtime.CompilerServices.Extension()>
    Friend Function TryGetFirstValue(root As JsonElement, propertyNames() As String) As JsonElement?
        For Each propertyName As String In propertyNames
            Dim candidate As JsonElement
            If root.TryGetProperty(propertyName, candidate) Then
                Return candidate
            End If
        Next

        Return Nothing
    End Function

    <Runtime.CompilerServices.Extension()>
    Friend Function TryGetFirstString(root As JsonElement, propertyNames() As String, ByRef value As String) As Boolean
        value = ""
        ' Only the first property present is considered. If it is not a string, later names are
        ' not tried. Whitespace-only strings return False but still leave that text in value.
        Dim candidate As JsonElement? = root.TryGetFirstValue(propertyNames)
        If candidate Is Nothing OrElse candidate.Value.ValueKind <> JsonValueKind.String Then
            Return False
        End If

        value = candidate.Value.GetString()
        Return Not String.IsNullOrWhiteSpace(value)
    End Function

    <Runtime.CompilerServices.Extension()>
    Friend Function ToJsonArrayText(element As JsonElement) As String
        If element.ValueKind <> JsonValueKind.Array Then
            Return element.ToString()
        End If

        Dim values As New List(Of String)()
        For Each item As JsonElement In element.EnumerateArray()
            values.Add(item.ToString().Replace("\", "\\"))
        Next

        Return "[" & String.Join(",", values) & "]"
    End Function

    <Runtime.CompilerServices.Extension()>
    Friend Sub AddObjectStrings(target As List(Of String), root As JsonElement, propertyNames() As String)
        ' An array adds each item's text. A scalar adds its own text. An object adds "name=value"
        ' entries, so {"a":1} gives "a=1". Nothing is added when none of the names is present.
        Dim containerValue As JsonElement? = root.TryGetFirstValue(propertyNames)
        If containerValue Is Nothing Then
            Return
        End If

        Dim container As JsonElement = containerValue.Value
        If container.ValueKind = JsonValueKind.Array Then
            For Each item As JsonElement In container.EnumerateArray()
                target.Add(item.ToString())
            Next
            Return
        End If

        If container.ValueKind <> JsonValueKind.Object Then
            target.Add(container.ToString())
            Return
        End If

        For Each item As JsonProperty In container.EnumerateObject()
            target.Add(String.Format("{0}={1}",
                item.Name,
                item.Value.ToString()))
        Next
    End Sub

    <Runtime.CompilerServices.Extension()>
    Friend Function SummarizeQueryPlannerStateObject(stateObject As QueryPlannerStateObject) As String
        Return New String() {
            $"intent={If(String.IsNullOrWhiteSpace(stateObject.intentText), String.Empty, stateObject.intentText)}",
            $"group by={If(String.IsNullOrWhiteSpace(stateObject.groupByText), String.Empty, stateObject.groupByText)}",
            $"condition={If(String.IsNullOrWhiteSpace(stateObject.conditionText), String.Empty, stateObject.conditionText)}"
        }.Where(Function(part) Not String.IsNullOrWhiteSpace(part)).
          Select(Function(part) part.StripSqlText()).
          Where(Function(part) Not String.IsNullOrWhiteSpace(part)).
          Distinct(StringComparer.OrdinalIgnoreCase).
          Take(5).
          JoinWithWhitespace()
    End Function

    <Runtime.CompilerServices.Extension()>
    Friend Function JoinWithWhitespace(values As IEnumerable(Of String), Optional separator As String = " ") As String
        Return String.Join(separator, values)
    End Function
End Module

Friend NotInheritable Class ReportBuilderDictionarySource
    Inherits SqlSchemaSource

    Friend Sub New(dictionaryText As String)
        ' The base class is given the fixed source name "Dictionary.txt" along with the supplied
        ' text.
        MyBase.New("Dictionary.txt", dictionaryText)
    End Sub

    ''' <summary>
    ''' This source adds no text to the agent schema and returns an empty string.
    ''' </summary>
    Friend Overrides Function GetAgentSchemaText() As String
        Return ""
    End Function
End Class

Friend Interface IReportBuilderSchemaRetrievalService
    Function SearchKnowledge(query As String, matchCount As Integer, model As String) As SearchKnowledgeResult
End Interface

Friend Class ReportBuilderSchemaRetrievalService
    Implements IReportBuilderSchemaRetrievalService

    ''' <summary>
    ''' One vector store is created per service instance and shared by all of its searches; each
    ''' call only wraps it in a new provider.
    ''' </summary>
    Private ReadOnly _vectorStore As New SqlKnowledgeVectorStore()

    Public Function SearchKnowledge(query As String, matchCount As Integer, model As String) As SearchKnowledgeResult Implements IReportBuilderSchemaRetrievalService.SearchKnowledge
        Dim provider As New VectorKnowledgeSearchProvider(_vectorStore)
        Return provider.SearchKnowledge(query, matchCount, False, model)
    End Function
End Class

''' <summary>
''' Either callback may be left Nothing. The private wrappers near the end of the service turn a
''' missing callback into an empty result.
''' </summary>
Friend NotInheritable Class ReportBuilderPlannerSchemaGapCallbacks

    Friend Property BuildEffectiveTaskRequest As Func(Of ReportBuilderRequestContext, String)
    Friend Property ExtractKnowledgeFieldTokens As Func(Of String, HashSet(Of String))
End Class

Friend NotInheritable Class ReportBuilderPlannerSchemaGapService

    Private ReadOnly _callbacks As ReportBuilderPlannerSchemaGapCallbacks

    Friend Sub New(callbacks As ReportBuilderPlannerSchemaGapCallbacks)
        ' A null callbacks object becomes an empty holder, so _callbacks itself is never Nothing.
        _callbacks = If(callbacks, New ReportBuilderPlannerSchemaGapCallbacks())
    End Sub

    Private Shared Sub AddStructuredEvidenceTerms(terms As List(Of String), plannerPayload As QueryPlannerAgentPayload)
        If terms Is Nothing OrElse plannerPayload Is Nothing Then
            Return
        End If

        ' Terms are appended in a fixed group order: tables, fields, outputs, joins.
        ' ExtractRetryTerms keeps the first copy of a duplicate, so earlier groups win.
        AddEvidenceValues(terms, plannerPayload.evidenceTables, True)
        AddEvidenceValues(terms, plannerPayload.evidenceFields, True)
        AddEvidenceValues(terms, plannerPayload.evidenceOutputs, False)
        AddEvidenceValues(terms, plannerPayload.evidenceJoins, True)
    End Sub

    Private Shared Sub AddEvidenceValues(terms As List(Of String), values As IEnumerable(Of String), qualifiedFirst As Boolean)
        ' Blank values are dropped and the rest are trimmed. Duplicates are removed only within
        ' this one group, ignoring case.
        Dim normalizedValues = If(values, Enumerable.Empty(Of String)()).
            Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
            Select(Function(value) value.Trim()).
            Distinct(StringComparer.OrdinalIgnoreCase)

        ' With qualifiedFirst, dotted names come first and each half is sorted alphabetically:
        ' {"Name","Orders.Id","Date"} gives Orders.Id, Date, Name. Outputs keep their source
        ' order.
        Dim orderedValues = If(qualifiedFirst,
                               normalizedValues.OrderByDescending(Function(value) value.Contains(".")).ThenBy(Function(value) value, StringComparer.OrdinalIgnoreCase),
                               normalizedValues)
        terms.AddRange(orderedValues)
    End Sub

    Private Shared Sub AddQuotedRetryTerms(terms As List(Of String), text As String)
        If terms Is Nothing OrElse String.IsNullOrWhiteSpace(text) Then
            Return
        End If

        ' The closing quote must be the same character as the opening one, and the text between
        ' them must be 2 to 80 characters with no quote marks. For example, 'ship date' yields
        ' "ship date".
        For Each match As Match In Regex.Matches(text, "(?<quote>[""'])(?<term>[^""']{2,80})\k<quote>")
            Dim candidate = CleanRetryTerm(match.Groups("term").Value)
            If Not String.IsNullOrWhiteSpace(candidate) Then
                terms.Add(candidate)
            End If
        Next
    End Sub

    Private Shared Sub AddMissingFieldRetryPhrases(terms As List(Of String), text As String)
        If terms Is Nothing OrElse String.IsNullOrWhiteSpace(text) Then
            Return
        End If

        ' The first pattern takes the text after a field-like noun. The second takes the text
        ' after a "missing" or "cannot find" phrase and is lazy, so it stops at the first word
        ' boundary where an optional trailing noun may follow.
        Dim patterns = {
            "\b(?:field|column|attribute|date|amount|status|type|code|number|name|label|description)\s+(?:called|named|for|matching|like)?\s*(?<term>[A-Za-z][A-Za-z0-9_ /.-]{2,80})",
            "\b(?:missing|unavailable|not\s+found|cannot\s+find|can't\s+find|cannot\s+ground|can't\s+ground)\s+(?:the\s+)?(?<term>[A-Za-z][A-Za-z0-9_ /.-]{2,80}?)(?:\s+(?:field|column|attribute|date|amount|status|type|code|number|name|label|description))?\b"
        }

        For Each pattern In patterns
            For Each match As Match In Regex.Matches(text, pattern, RegexOptions.IgnoreCase)
                ' The greedy term can run on past the field name. "column named Ship_Date in
                ' orders" captures "Ship_Date in orders", and CleanRetryTerm then cuts it back to
                ' "Ship_Date".
                Dim candidate = CleanRetryTerm(match.Groups("term").Value)
                If Not String.IsNullOrWhiteSpace(candidate) Then
                    terms.Add(candidate)
                End If
            Next
        Next
    End Sub

    Private Shared Function CleanRetryTerm(value As String) As String
        ' Whitespace is collapsed first. Surrounding punctuation and parentheses are then trimmed
        ' before any prefix is tested.
        Dim candidate = Regex.Replace(If(value, ""), "\s+", " ").Trim(" "c, "."c, ","c, ";"c, ":"c, "?"c, "!"c, ")"c, "("c)

        If String.IsNullOrWhiteSpace(candidate) Then
            Return ""
        End If

        ' These steps remove a leading "the" plus a field noun, then a leading verb such as
        ' "named", then everything from the first connective word. For example, "the column called
        ' Ship Date from orders" becomes "Ship Date".
        candidate = Regex.Replace(candidate, "^(?:the\s+)?(?:field|column|attribute|date|amount|status|type|code|number|name|label|description)\s+(?:called|named|for|matching|like)?\s*", "", RegexOptions.IgnoreCase).Trim()
        candidate = Regex.Replace(candidate, "^(?:called|named|for|matching|like)\s+", "", RegexOptions.IgnoreCase).Trim()
        candidate = Regex.Replace(candidate, "\b(?:before|after|instead|rather|because|unless|without|with|from|using|in|on|to|and|or|but)\b[\s\S]*$", "", RegexOptions.IgnoreCase).Trim()

        ' The length is checked after cleaning, so a phrase that was cut down to under 3
        ' characters is rejected.
        If candidate.Length < 3 OrElse candidate.Length > 80 Then
            Return ""
        End If

        ' A lone article, question word or schema word is not a useful search term and is
        ' rejected.
        If Regex.IsMatch(candidate, "^(?:the|a|an|this|that|these|those|which|what|where|schema|table|column|field|fields|columns|called|named|for|matching|like)$", RegexOptions.IgnoreCase) Then
            Return ""
        End If

        Return candidate
    End Function

    Friend Function BuildRetryRequest(originalRequest As String, retryTerms As IEnumerable(Of String)) As String
        Dim safeRetryTerms = retryTerms
        If safeRetryTerms Is Nothing Then
            safeRetryTerms = Enumerable.Empty(Of String)()
        End If

        ' Terms are trimmed, their inner whitespace is collapsed, and duplicates are removed
        ' ignoring case. The first spelling is kept.
        Dim candidateTerms = safeRetryTerms.
            Where(Function(term) Not String.IsNullOrWhiteSpace(term)).
            Select(Function(term) Regex.Replace(term.Trim(), "\s+", " ")).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
        ' With no usable terms the request is returned only trimmed, and a Nothing request gives
        ' "".
        If candidateTerms.Count = 0 Then
            Return If(originalRequest, "").Trim()
        End If

        ' Example: "Show sales" with the terms "Orders.Total" and " orders.total " gives "Show
        ' sales", a blank line, then "Additional required schema evidence declared by the Query
        ' Planner Agent: Orders.Total".
        Return ($"{If(originalRequest, "").Trim()}{vbCrLf}{vbCrLf}Additional required schema evidence declared by the Query Planner Agent: {String.Join(", ", candidateTerms)}")
    End Function

    Friend Function ExtractRetryTerms(plannerPayload As QueryPlannerAgentPayload) As List(Of String)
        Dim terms As New List(Of String)()
        If plannerPayload Is Nothing Then
            Return terms
        End If

        ' Only the planner's structured evidence lists are used here; the quoted-text and phrase
        ' extractors are not called.
        AddStructuredEvidenceTerms(terms, plannerPayload)

        ' Duplicates across groups are removed here, keeping the first copy in group order. At
        ' most 40 terms are kept.
        Return terms.
            Where(Function(term) Not String.IsNullOrWhiteSpace(term)).
            Select(Function(term) Regex.Replace(term.Trim(), "\s+", " ")).
            Distinct(StringComparer.OrdinalIgnoreCase).
            Take(40).
            ToList()
    End Function

    ''' <summary>
    ''' Returns the field to use in place of asking the user, or "" to keep the planner's
    ''' clarification. The explicit-replacement path is tried first. After that, the backtick-quoted
    ''' names in the question are ranked by token overlap with the request.
    ''' </summary>
    Friend Function TrySuppressGroundedClarification(context As ReportBuilderRequestContext, plannerPayload As QueryPlannerAgentPayload, schemaPrompt As String) As String
        If context Is Nothing OrElse plannerPayload Is Nothing OrElse String.IsNullOrWhiteSpace(plannerPayload.clarificationQuestion) OrElse String.IsNullOrWhiteSpace(schemaPrompt) Then
            Return ""
        End If

        Dim explicitReplacementField = TrySuppressExplicitReplacementClarification(context, plannerPayload, schemaPrompt)
        If Not String.IsNullOrWhiteSpace(explicitReplacementField) Then
            Return explicitReplacementField
        End If

        ' Only names in backticks count. At least two distinct names are needed, so there is a
        ' choice to make.
        Dim groundedFields = Regex.Matches(plannerPayload.clarificationQuestion, "`(?<name>[^`]+)`").
            Cast(Of Match)().
            Select(Function(match) match.Groups("name").Value.Trim()).
            Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
        If groundedFields.Count < 2 Then
            Return ""
        End If

        ' A missing token callback gives an empty set, which ends the check here.
        Dim requestTokens = ExtractKnowledgeFieldTokens(BuildEffectiveTaskRequest(context))
        If requestTokens.Count = 0 Then
            Return ""
        End If

        ' A candidate must occur, ignoring case, as a substring of the schema prompt. Its score is
        ' the number of its tokens shared with the request. Ties are ordered by name only so the
        ' result is repeatable.
        Dim ranked = groundedFields.
            Where(Function(candidate) schemaPrompt.IndexOf(candidate, StringComparison.OrdinalIgnoreCase) >= 0).
            Select(Function(candidate) New With {
                .Name = candidate,
                .Score = ExtractKnowledgeFieldTokens(candidate).Intersect(requestTokens, StringComparer.OrdinalIgnoreCase).Count()
            }).
            OrderByDescending(Function(item) item.Score).
            ThenBy(Function(item) item.Name, StringComparer.OrdinalIgnoreCase).
            ToList()
        If ranked.Count < 2 Then
            Return ""
        End If

        Dim best = ranked(0)
        Dim runnerUp = ranked(1)
        ' The winner needs at least two shared tokens and a strictly higher score than the
        ' runner-up. For example, scores 2 and 1 choose the first; 2 and 2, or 1 and 0, keep the
        ' question.
        If best.Score >= 2 AndAlso best.Score > runnerUp.Score Then
            Return best.Name
        End If

        Return ""
    End Function

    Private Function TrySuppressExplicitReplacementClarification(context As ReportBuilderRequestContext, plannerPayload As QueryPlannerAgentPayload, schemaPrompt As String) As String
        Dim effectiveRequest = BuildEffectiveTaskRequest(context)
        Dim questionText = If(plannerPayload?.clarificationQuestion, "").Trim()
        If String.IsNullOrWhiteSpace(effectiveRequest) OrElse String.IsNullOrWhiteSpace(questionText) Then
            Return ""
        End If

        ' The request must say use, replace or substitute, followed within 180 characters by
        ' "instead", "in its place" or "replacement".
        If Not Regex.IsMatch(effectiveRequest, "\b(?:use|replace|substitute)\b[\s\S]{0,180}\b(?:in\s+its\s+place|instead|replacement)\b", RegexOptions.IgnoreCase) Then
            Return ""
        End If

        ' The question must mention a replacement, followed within 180 characters by omit, exclude
        ' or "only the other", before a field is chosen.
        If Not Regex.IsMatch(questionText, "\b(?:replacement|replace|returned\s+as|in\s+place)\b[\s\S]{0,180}\b(?:omit|omitted|exclude|excluded|only\s+the\s+other)\b", RegexOptions.IgnoreCase) Then
            Return ""
        End If

        Dim requestFields = ExtractQualifiedFieldReferences(effectiveRequest)
        If requestFields.Count = 0 Then
            Return ""
        End If

        Dim questionFields = ExtractQualifiedFieldReferences(questionText)
        ' The first field in the request that matches a question field and appears in the schema
        ' prompt is chosen. It may appear as written, or with a "SQLUser." prefix when it has two
        ' parts.
        Dim selectedField = requestFields.
            Where(Function([field]) questionFields.Any(Function(questionField) FieldReferencesMatch([field], questionField))).
            FirstOrDefault(Function([field]) schemaPrompt.IndexOf([field], StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                                             schemaPrompt.IndexOf(EnsureSqlUserQualifiedField([field]), StringComparison.OrdinalIgnoreCase) >= 0)
        If String.IsNullOrWhiteSpace(selectedField) Then
            Return ""
        End If

        Return selectedField
    End Function

    Private Shared Function ExtractQualifiedFieldReferences(value As String) As List(Of String)
        Dim fields As New List(Of String)()
        ' Captures names with two or three dot-separated identifiers, such as "Orders.ShipDate" or
        ' "Sales.Orders.ShipDate". Single bare names are not captured.
        For Each match As Match In Regex.Matches(If(value, ""), "\b(?<field>(?:[A-Za-z_][A-Za-z0-9_$#]*\.){1,2}[A-Za-z_][A-Za-z0-9_$#]*)\b")
            Dim candidate = match.Groups("field").Value.Trim()
            If Not String.IsNullOrWhiteSpace(candidate) Then
                fields.Add(candidate)
            End If
        Next

        Return fields.Distinct(StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ''' <summary>
    ''' Only the last two parts are compared, after normalisation. "SQLUser.Orders.Ship_Date" and
    ''' "orders.shipdate" both reduce to "ORDERS.SHIPDATE" and so match. A name with fewer than two
    ''' parts never matches.
    ''' </summary>
    Private Shared Function FieldReferencesMatch(left As String, right As String) As Boolean
        Dim leftParts = If(left, "").Split("."c).Where(Function(part) Not String.IsNullOrWhiteSpace(part)).ToArray()
        Dim rightParts = If(right, "").Split("."c).Where(Function(part) Not String.IsNullOrWhiteSpace(part)).ToArray()
        If leftParts.Length < 2 OrElse rightParts.Length < 2 Then
            Return False
        End If

        Dim leftTail = String.Join(".", leftParts.Skip(Math.Max(0, leftParts.Length - 2)).Select(Function(part) ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(part)))
        Dim rightTail = String.Join(".", rightParts.Skip(Math.Max(0, rightParts.Length - 2)).Select(Function(part) ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(part)))
        Return String.Equals(leftTail, rightTail, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' A two-part "Table.Field" becomes "SQLUser.Table.Field". Any other count of parts is returned
    ''' trimmed and unchanged.
    ''' </summary>
    Private Shared Function EnsureSqlUserQualifiedField([field] As String) As String
        Dim parts = If([field], "").Split("."c).
            Where(Function(part) Not String.IsNullOrWhiteSpace(part)).
            ToArray()
        If parts.Length = 2 Then
            Return ($"SQLUser.{[field]}")
        End If

        Return If([field], "").Trim()
    End Function

    ''' <summary>
    ''' Both conditions are required. "The field ship date is not available" qualifies through
    ''' "field" and "not available", while a question that only mentions a table does not.
    ''' </summary>
    Private Shared Function IsSchemaGapClarification(text As String) As Boolean
        If String.IsNullOrWhiteSpace(text) Then
            Return False
        End If

        Dim mentionsSchema = Regex.IsMatch(text, "\b(?:schema|field|fields|column|columns|table|tables|metadata|ground|grounded)\b", RegexOptions.IgnoreCase)
        Dim mentionsMissingEvidence = Regex.IsMatch(text, "\b(?:missing|not\s+available|unavailable|not\s+found|cannot\s+find|can't\s+find|cannot\s+ground|can't\s+ground|does\s+not\s+expose|not\s+exposed|not\s+in)\b", RegexOptions.IgnoreCase)
        Return mentionsSchema AndAlso mentionsMissingEvidence
    End Function

    ''' <summary>
    ''' A missing callback gives "", which makes every check that needs the request text bail out.
    ''' </summary>
    Private Function BuildEffectiveTaskRequest(context As ReportBuilderRequestContext) As String
        If _callbacks.BuildEffectiveTaskRequest Is Nothing Then
            Return ""
        End If

        Return _callbacks.BuildEffectiveTaskRequest.Invoke(context)
    End Function

    ''' <summary>
    ''' A missing callback gives an empty case-insensitive set, so no candidate can score and no
    ''' request tokens exist.
    ''' </summary>
    Private Function ExtractKnowledgeFieldTokens(value As String) As HashSet(Of String)
        If _callbacks.ExtractKnowledgeFieldTokens Is Nothing Then
            Return New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        End If

        Return _callbacks.ExtractKnowledgeFieldTokens.Invoke(value)
    End Function

End Class

Friend NotInheritable Class ReportBuilderRepairCoordinator

    Private ReadOnly _invoker As ReportBuilderAgentInvoker

    Friend Sub New(agentClient As IReportBuilderAgentClient, turnStateStore As IReportBuilderTurnStateStore)
        _invoker = New ReportBuilderAgentInvoker(agentClient, turnStateStore)
    End Sub

    Friend Function RepairAsync(
        chatId As String,
        model As String,
        inputText As String,
        schema As JsonObject,
        cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of AgentInvocationResult(Of SqlBuilderAgentPayload))
        ' Uses a fixed "sql-repair" stage key and the repair prompt. It passes False where the SQL
        ' generator passes True for the first of the two trailing flags.
        Return _invoker.InvokeAsync(Of SqlBuilderAgentPayload)(chatId, "SQL Repair Agent", "sql-repair", model, ReportBuilderPromptCatalog.SqlRepairAgent(), inputText, schema, cancellationToken, False, True)
    End Function

End Class
