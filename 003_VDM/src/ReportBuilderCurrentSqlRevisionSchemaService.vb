' Decides whether the narrow current-SQL revision path should search the schema for fields the
' user wants to add, builds the request text for that search, filters the matches it returns and
' logs the search. Behaviour that depends on the wider builder comes from two optional delegates
' on a callbacks object. When a delegate is missing, the narrow path counts as off, and a local
' trim is used in place of the TrimForPrompt delegate. The methods share only those callbacks and
' keep no other state between calls.
Option Compare Text

Imports System.Text.RegularExpressions

''' <summary>
''' Either delegate may be left Nothing; the service checks each one before calling it.
''' </summary>
Friend NotInheritable Class ReportBuilderCurrentSqlRevisionSchemaCallbacks
    Public Property ShouldUseNarrowCurrentSqlRevisionPath As Func(Of ReportBuilderRequestContext, Boolean)
    Public Property TrimForPrompt As Func(Of String, Integer, String)
End Class

Friend NotInheritable Class ReportBuilderCurrentSqlRevisionSchemaService
    Private ReadOnly _callbacks As ReportBuilderCurrentSqlRevisionSchemaCallbacks

    Public Sub New(callbacks As ReportBuilderCurrentSqlRevisionSchemaCallbacks)
        ' A Nothing argument is replaced with an empty callbacks object, so members can read
        ' _callbacks without a null check.
        _callbacks = If(callbacks, New ReportBuilderCurrentSqlRevisionSchemaCallbacks())
    End Sub

    ''' <summary>
    ''' True only when the narrow path is active, the edit kind is not one of the kinds listed
    ''' below, and the combined request text has both a verb from the first list and a noun from the
    ''' second. For example, "also show the balance" passes, while "sort by date" fails because it
    ''' has no listed verb.
    ''' </summary>
    Friend Function ShouldSearchMissingFields(context As ReportBuilderRequestContext, effectiveTaskRequest As String) As Boolean
        If Not ShouldUseNarrowCurrentSqlRevisionPath(context) Then
            Return False
        End If

        Select Case (If(context?.CurrentSqlEditKind, "")).Trim().ToLowerInvariant()
            Case "add_filter", "remove_filter", "change_sort", "change_grouping", "format", "run_existing", "remove_column"
                Return False
        End Select

        ' The two parts are joined with a space and trimmed, so either one alone is enough to go
        ' on.
        Dim requestText = String.Join(" ", {If(context?.LatestUserMessage, ""), If(effectiveTaskRequest, "")}).Trim()
        If String.IsNullOrWhiteSpace(requestText) Then
            Return False
        End If

        Return System.Text.RegularExpressions.Regex.IsMatch(requestText, "\b(?:add|include|also|want|need|return|select|show|bring)\b", System.Text.RegularExpressions.RegexOptions.IgnoreCase) AndAlso
               System.Text.RegularExpressions.Regex.IsMatch(requestText, "\b(?:field|fields|column|columns|code|name|balance|status|disposition|amount|date|number|num|id)\b", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Uses the effective request when the latest message is blank. It adds the effective request
    ''' as a second section only when it differs, ignoring case, from the latest message, so the
    ''' same text is not repeated.
    ''' </summary>
    Friend Function BuildFieldLookupRequest(context As ReportBuilderRequestContext, effectiveTaskRequest As String) As String
        Dim latestMessage = (If(context?.LatestUserMessage, "")).Trim()
        Dim effectiveRequest = (If(effectiveTaskRequest, "")).Trim()
        Dim lines As New List(Of String) From {
            "Find live schema columns for output fields the user asked to add or include while modifying the current SQL.",
            "Search for requested fields that may be outside the current SQL table context. Include close field-name variants, but do not invent schema names.",
            "",
            "Latest user request:",
            If(String.IsNullOrWhiteSpace(latestMessage), effectiveRequest, latestMessage)
        }

        If Not String.IsNullOrWhiteSpace(effectiveRequest) AndAlso
           Not String.Equals(effectiveRequest, latestMessage, StringComparison.OrdinalIgnoreCase) Then
            lines.Add("")
            lines.Add("Effective query request:")
            lines.Add(effectiveRequest)
        End If

        Return String.Join(vbCrLf, lines).Trim()
    End Function

    ''' <summary>
    ''' Rejects a match that has no candidate, confidence below 55, a source already validated
    ''' against the current SQL, or a blank column name. Otherwise it accepts the match only when
    ''' the column is found in neither the focused schema prompt nor the current SQL.
    ''' </summary>
    Friend Function ShouldAppendSchemaMatch(
        match As SchemaLookupResolvedMatch,
        focusedSchemaPrompt As String,
        currentSql As String) As Boolean

        If match Is Nothing OrElse match.Candidate Is Nothing Then
            Return False
        End If
        If match.Confidence < 55 Then
            Return False
        End If
        If String.Equals(match.Source, "current_sql_schema_validated", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Dim columnName = (If(match.Candidate.ColumnName, "")).Trim()
        If String.IsNullOrWhiteSpace(columnName) Then
            Return False
        End If

        Return Not TextContainsSchemaColumn(focusedSchemaPrompt, columnName) AndAlso
               Not TextContainsSchemaColumn(currentSql, columnName)
    End Function

    ''' <summary>
    ''' Without a context nothing is logged. Otherwise one event records the lookup terms and every
    ''' supplemental match in full, but only a count for the primary matches; Nothing collections
    ''' and members become empty values, False or zero.
    ''' </summary>
    Friend Sub LogSearch(
        context As ReportBuilderRequestContext,
        effectiveTaskRequest As String,
        catalog As ReportBuilderSchemaCatalog,
        lookupTerms As List(Of SchemaLookupTerm),
        matches As List(Of SchemaLookupResolvedMatch),
        supplementalMatches As List(Of SchemaLookupResolvedMatch),
        outcome As String)

        If context Is Nothing Then
            Return
        End If

        BridgitChatLogger.LogEvent(
            context.ChatId,
            "reportbuilder.current_sql_revision_schema_search",
            New With {
                .connectionName = context.ConnectionName,
                .outcome = If(outcome, ""),
                .schemaFingerprint = If(catalog?.SchemaFingerprint, ""),
                .effectiveTaskRequest = If(effectiveTaskRequest, ""),
                .lookupTerms = If(lookupTerms, New List(Of SchemaLookupTerm)()).Select(Function(term) New With {
                    .Term = If(term?.Term, ""),
                    .Variants = If(term?.Variants, New List(Of String)()),
                    .MatchScope = If(term?.MatchScope, ""),
                    .Required = If(term?.Required, False)
                }).ToList(),
                .matchCount = If(matches, New List(Of SchemaLookupResolvedMatch)()).Count,
                .supplementalMatchCount = If(supplementalMatches, New List(Of SchemaLookupResolvedMatch)()).Count,
                .supplementalMatches = If(supplementalMatches, New List(Of SchemaLookupResolvedMatch)()).Select(Function(match) New With {
                    .TableName = If(match?.Candidate?.TableName, ""),
                    .ColumnName = If(match?.Candidate?.ColumnName, ""),
                    .DataType = If(match?.Candidate?.DataType, ""),
                    .Confidence = If(match?.Confidence, 0),
                    .Source = If(match?.Source, ""),
                    .MatchType = If(match?.MatchType, ""),
                    .MatchedTerm = If(match?.MatchedTerm, ""),
                    .Reason = If(match?.Reason, "")
                }).ToList()
            },
            context.ConnectionName,
            BridgitChatType.ReportBuilder.ToString())
    End Sub

    ''' <summary>
    ''' With no callback the narrow path counts as off, which makes ShouldSearchMissingFields return
    ''' False.
    ''' </summary>
    Private Function ShouldUseNarrowCurrentSqlRevisionPath(context As ReportBuilderRequestContext) As Boolean
        Return _callbacks.ShouldUseNarrowCurrentSqlRevisionPath IsNot Nothing AndAlso
               _callbacks.ShouldUseNarrowCurrentSqlRevisionPath.Invoke(context)
    End Function

    ''' <summary>
    ''' The local trim removes outer whitespace, cuts the text to maxLength characters and trims
    ''' again; a maxLength of zero or less means no limit.
    ''' </summary>
    Private Function TrimForPrompt(value As String, maxLength As Integer) As String
        If _callbacks.TrimForPrompt Is Nothing Then
            Dim normalized = (If(value, "")).Trim()
            If maxLength > 0 AndAlso normalized.Length > maxLength Then
                Return normalized.Substring(0, maxLength).Trim()
            End If
            Return normalized
        End If
        Return _callbacks.TrimForPrompt.Invoke(value, maxLength)
    End Function

    ''' <summary>
    ''' First tries a plain case-insensitive substring search, then searches the normalized forms of
    ''' both strings. The normalized search is skipped when the normalized column is shorter than
    ''' three characters, so short names count only on the plain match.
    ''' </summary>
    Private Shared Function TextContainsSchemaColumn(text As String, columnName As String) As Boolean
        If String.IsNullOrWhiteSpace(text) OrElse String.IsNullOrWhiteSpace(columnName) Then
            Return False
        End If
        If text.IndexOf(columnName.Trim(), StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return True
        End If

        Dim normalizedText = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(text)
        Dim normalizedColumn = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(columnName)
        If normalizedColumn.Length < 3 Then
            Return False
        End If
        Return normalizedText.IndexOf(normalizedColumn, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

End Class
