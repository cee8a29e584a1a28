' Answers follow-up questions against the last schema lookup result held in a request's working
' context. Keyword and regex checks on the user's text decide whether a request narrows the prior
' field list, asks for the whole list again, or should be routed elsewhere (executable SQL, report
' layout, broader schema searches). For refinements, NormalizeTerms cleans the lookup terms,
' BuildMatchedColumns filters the prior columns with them, and BuildRefinementAnswer renders the
' Markdown. When ShouldRenderFullDirectly is true, BuildFullAnswer renders every column instead.
' Token extraction, stop words, scope and separator normalization, and text profiles come from the
' injected callbacks, and each wrapper has a fallback for a missing delegate.
Option Compare Text

Imports System.Text.RegularExpressions

Friend NotInheritable Class ReportBuilderSchemaResultSetRefinementService

    ''' <summary>
    ''' Never Nothing after construction, but any delegate inside it may be, so every call goes
    ''' through a private wrapper that checks it first.
    ''' </summary>
    Private ReadOnly _callbacks As ReportBuilderSchemaResultSetRefinementCallbacks

    Friend Sub New(callbacks As ReportBuilderSchemaResultSetRefinementCallbacks)
        ' A null argument is replaced with a default callbacks instance so the wrappers can always
        ' dereference _callbacks.
        _callbacks = If(callbacks, New ReportBuilderSchemaResultSetRefinementCallbacks())
    End Sub

    ''' <summary>
    ''' True only when the last result set exists, is flagged complete, and has at least one column
    ''' with both a table key and a column name; a set of only blank rows counts as incomplete.
    ''' </summary>
    Friend Function HasCompleteResultSet(context As ReportBuilderRequestContext) As Boolean
        Dim resultSet As ReportBuilderSchemaResultSet = context?.WorkingContext?.LastSchemaResultSet
        Return resultSet IsNot Nothing AndAlso
               resultSet.IsComplete AndAlso
               resultSet.Columns IsNot Nothing AndAlso
               resultSet.Columns.Any(Function(item) item IsNot Nothing AndAlso
                                                     Not String.IsNullOrWhiteSpace(item.TableKey) AndAlso
                                                     Not String.IsNullOrWhiteSpace(item.ColumnName))
    End Function

    ''' <summary>
    ''' Joins the latest message and the effective request with one space, dropping either when
    ''' blank; for example "  only names " and Nothing give "only names". A null context gives an
    ''' empty string.
    ''' </summary>
    Friend Function BuildRequestText(context As ReportBuilderRequestContext) As String
        If context Is Nothing Then Return ""

        Return String.Join(" ", {(If(context.LatestUserMessage, "")).Trim(), (If(context.EffectiveUserRequest, "")).Trim()}.Where(Function(text) Not String.IsNullOrWhiteSpace(text))).Trim()
    End Function

    ''' <summary>
    ''' The exclusion checks run before the keyword test, so text such as "only write a query" is
    ''' not treated as a refinement even though it contains "only". "only fields that mention tax"
    ''' passes every exclusion and then matches on "only".
    ''' </summary>
    Friend Function LooksLikeRefinementText(value As String) As Boolean
        Dim text As String = (If(value, "")).Trim()
        If String.IsNullOrWhiteSpace(text) Then Return False
        If RequestTextAsksForExecutableQueryOutput(text) Then Return False
        If RequestTargetsReportLayoutSurface(text) Then Return False
        If RequestBroadensBeyondPriorResultSet(text) Then Return False
        If RequestTargetsSchemaObjectsInsteadOfPriorFields(text) Then Return False

        ' Word boundaries keep the keywords from matching inside longer words, and "related to"
        ' may span any whitespace.
        Return Regex.IsMatch(text, "\b(?:filter|narrow|limit|only|contain|contains|containing|match|matching|search|find|word|term|related\s+to|mention|mentions|mentioned)\b", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Decides whether the text asks to search past the prior result set. A whole-schema phrase
    ''' always wins; a phrase about other objects counts only when the text does not also point back
    ''' at the prior results.
    ''' </summary>
    Friend Function RequestBroadensBeyondPriorResultSet(value As String) As Boolean
        Dim text As String = (If(value, "")).Trim()
        If String.IsNullOrWhiteSpace(text) Then Return False

        ' Matches a prior-set word and a result/set/field/column noun within 30 characters of each
        ' other, in either order, such as "previous results" or "columns from those".
        Dim explicitPriorResultSet As Boolean = Regex.IsMatch(
            text,
            "\b(?:prior|previous|current|existing|these|those)\b.{0,30}\b(?:results?|sets?|fields?|columns?)\b|\b(?:results?|sets?|fields?|columns?)\b.{0,30}\b(?:prior|previous|current|existing|these|those)\b",
            RegexOptions.IgnoreCase)
        ' Matches a scope word and schema, catalog or metadata within 40 characters in either
        ' order, such as "search the whole schema".
        Dim wholeSchemaScope As Boolean = Regex.IsMatch(
            text,
            "\b(?:whole|full|entire|complete|all|every|everything|anything|anywhere)\b.{0,40}\b(?:schema|catalog|metadata)\b|\b(?:schema|catalog|metadata)\b.{0,40}\b(?:whole|full|entire|complete|all|every|everything|anything|anywhere)\b",
            RegexOptions.IgnoreCase)
        ' Both patterns must match somewhere in the text, not next to each other, so "other"
        ' anywhere plus "tables" anywhere is enough.
        Dim expandsBeyondCurrentObjects As Boolean = Regex.IsMatch(
                text,
                "\b(?:additional|else|other|more|missed|missing|remaining|rest|beyond|outside)\b",
                RegexOptions.IgnoreCase) AndAlso Regex.IsMatch(
                text,
                "\b(?:schema|catalog|metadata|tables?|views?|objects?|sources?|fields?|columns?)\b",
                RegexOptions.IgnoreCase)

        ' "filter the previous results to other fields" sets explicitPriorResultSet and
        ' expandsBeyondCurrentObjects but not wholeSchemaScope, so it returns False and stays a
        ' refinement of the prior set.
        If explicitPriorResultSet AndAlso Not wholeSchemaScope Then Return False
        Return wholeSchemaScope OrElse expandsBeyondCurrentObjects
    End Function

    ''' <summary>
    ''' Spots requests that want tables, views or other objects rather than fields of the prior
    ''' result. "find tables containing tax" returns True; "find tables in the previous results" is
    ''' stopped by the prior-results check.
    ''' </summary>
    Friend Function RequestTargetsSchemaObjectsInsteadOfPriorFields(value As String) As Boolean
        Dim text As String = (If(value, "")).Trim()
        If String.IsNullOrWhiteSpace(text) Then Return False
        If Not Regex.IsMatch(text, "\b(?:tables?|views?|objects?|sources?)\b", RegexOptions.IgnoreCase) Then Return False
        ' Layout questions are left to the layout routing, even when they mention tables or
        ' objects.
        If RequestTargetsReportLayoutSurface(text) Then Return False
        If Regex.IsMatch(text, "\b(?:prior|previous|current|existing|these|those)\b.{0,40}\b(?:results?|sets?)\b|\b(?:results?|sets?)\b.{0,40}\b(?:prior|previous|current|existing|these|those)\b", RegexOptions.IgnoreCase) Then Return False

        ' Any of these match words or retrieval verbs is enough once an object noun is present;
        ' "with" alone qualifies, so "tables with tax" returns True.
        Return Regex.IsMatch(text, "\b(?:contain|contains|containing|match|matches|matching|named|called|include|includes|including|with)\b", RegexOptions.IgnoreCase) OrElse
            Regex.IsMatch(text, "\b(?:find|list|show|get|return|pull)\b", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' True when the slash-command callback says so, or when an action verb and a SQL/query/report
    ''' noun appear within 50 characters of each other in either order. "write a query for orders"
    ''' matches, and so does "return results", because "return" pairs with "results".
    ''' </summary>
    Friend Function RequestTextAsksForExecutableQueryOutput(value As String) As Boolean
        Dim text As String = (If(value, "")).Trim()
        If String.IsNullOrWhiteSpace(text) Then Return False

        Return SlashCommandArgumentRequestsExecutableSql(text) OrElse
               Regex.IsMatch(
                   text,
                   "\b(?:build|create|write|generate|make|prepare|run|execute|fetch|return|add|include|use)\b.{0,50}\b(?:sql|query|rows?|results?|report)\b|\b(?:sql|query|report)\b.{0,50}\b(?:build|create|write|generate|run|execute|modify|update|add|include|use)\b",
                   RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Cleans incoming lookup terms: drops nulls, keeps only variants that are long enough, not
    ''' stop terms and tied to the term's anchor tokens, and drops terms left with no variants. The
    ''' first kept variant becomes the term text.
    ''' </summary>
    Friend Function NormalizeTerms(terms As IEnumerable(Of SchemaLookupTerm), requestText As String) As List(Of SchemaLookupTerm)
        Dim normalizedTerms As New List(Of SchemaLookupTerm)()
        ' Worked out once for the whole request, so every term gets the same requested scope.
        Dim requestedScope As String = ResolveRequestedScope(requestText)

        For Each term As SchemaLookupTerm In If(terms, Enumerable.Empty(Of SchemaLookupTerm)())
            If term Is Nothing Then Continue For
            Dim anchorTokens As HashSet(Of String) = BuildAnchorTokens(term)
            ' Distinct keeps the first spelling of case-insensitive duplicates, so the first
            ' surviving variant in the input order becomes .Term.
            Dim variants As List(Of String) = (If(term.Variants, New List(Of String)())).
                Where(Function(value) ShouldKeepVariant(value, anchorTokens)).
                Distinct(StringComparer.OrdinalIgnoreCase).
                ToList()
            If variants.Count = 0 Then Continue For

            Dim matchScope As String = NormalizeSchemaLookupMatchScope(term.MatchScope)
            ' A scope stated in the request overrides each term's own scope, except terms scoped
            ' to table_name. With "column names containing tax", a term scoped "description"
            ' becomes "column_name", while a "table_name" term keeps its scope.
            If Not String.IsNullOrWhiteSpace(requestedScope) AndAlso
               Not String.Equals(matchScope, "table_name", StringComparison.OrdinalIgnoreCase) Then
                matchScope = requestedScope
            End If
            normalizedTerms.Add(New SchemaLookupTerm() With {
                .Term = variants.First(),
                .Variants = variants,
                .MatchScope = matchScope,
                .Required = term.Required
            })
        Next

        ' Terms that end up with the same text and scope collapse to the first one; its Required
        ' flag wins, and later duplicates' variants are discarded.
        Return normalizedTerms.
            GroupBy(Function(term) $"{term.Term}|{term.MatchScope}", StringComparer.OrdinalIgnoreCase).
            Select(Function(group) group.First()).
            ToList()
    End Function

    ''' <summary>
    ''' Deduplicates the prior columns on table key plus column name, sorts them by table and then
    ''' column, and keeps those the terms match. The result is empty when there are no usable
    ''' columns or no terms.
    ''' </summary>
    Friend Function BuildMatchedColumns(resultSet As ReportBuilderSchemaResultSet, terms As List(Of SchemaLookupTerm)) As List(Of ReportBuilderSchemaResultColumn)
        Dim columns As List(Of ReportBuilderSchemaResultColumn) = resultSet?.Columns
        If columns Is Nothing Then columns = New List(Of ReportBuilderSchemaResultColumn)()

        Dim matchedColumns As List(Of ReportBuilderSchemaResultColumn) = columns.
            Where(Function(item) item IsNot Nothing AndAlso
                                 Not String.IsNullOrWhiteSpace(item.TableKey) AndAlso
                                 Not String.IsNullOrWhiteSpace(item.ColumnName)).
            GroupBy(Function(item) $"{item.TableKey}|{item.ColumnName}", StringComparer.OrdinalIgnoreCase).
            Select(Function(group) group.First()).
            OrderBy(Function(item) item.TableKey, StringComparer.OrdinalIgnoreCase).
            ThenBy(Function(item) item.ColumnName, StringComparer.OrdinalIgnoreCase).
            ToList()
        If matchedColumns.Count = 0 OrElse terms Is Nothing OrElse terms.Count = 0 Then Return New List(Of ReportBuilderSchemaResultColumn)()

        ' Relies on no term in the list being Nothing; Required is read directly.
        Dim requiredTerms As List(Of SchemaLookupTerm) = terms.Where(Function(term) term.Required).ToList()

        ' If any term is required, a column must match every required term and optional terms are
        ' ignored. Otherwise one matching term is enough. With required "tax" and optional "rate",
        ' a column matching only "rate" is dropped.
        Return matchedColumns.
            Where(Function(column) If(requiredTerms.Count > 0,
                                      requiredTerms.All(Function(term) ColumnMatchesTerm(column, term)),
                                      terms.Any(Function(term) ColumnMatchesTerm(column, term)))).
            ToList()
    End Function

    ''' <summary>
    ''' Renders the Markdown refinement answer: a heading naming the table and terms, a count line,
    ''' then a numbered field list. Table-name-scoped terms are left out of the label because they
    ''' name the table, not what the fields matched.
    ''' </summary>
    Friend Function BuildRefinementAnswer(resultSet As ReportBuilderSchemaResultSet, matchedColumns As List(Of ReportBuilderSchemaResultColumn), terms As List(Of SchemaLookupTerm)) As String
        Dim termLabel As String = String.Join(", ", (If(terms, New List(Of SchemaLookupTerm)())).
            Where(Function(term) Not String.Equals(NormalizeSchemaLookupMatchScope(term?.MatchScope), "table_name", StringComparison.OrdinalIgnoreCase)).
            Select(Function(term) term.Term).
            Where(Function(term) Not String.IsNullOrWhiteSpace(term)).
            Distinct(StringComparer.OrdinalIgnoreCase))
        ' Used when every term was table-scoped or blank, so the heading still reads as a
        ' sentence.
        If String.IsNullOrWhiteSpace(termLabel) Then termLabel = "the requested terms"
        Dim resultColumns As List(Of ReportBuilderSchemaResultColumn) = resultSet?.Columns
        If resultColumns Is Nothing Then resultColumns = New List(Of ReportBuilderSchemaResultColumn)()
        ' The heading's table comes from the whole prior result set, not from the matched columns,
        ' so a single-table prior set keeps its table name even when nothing matched.
        Dim requestTables As List(Of String) = resultColumns.
            Where(Function(column) column IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(column.TableKey)).
            Select(Function(column) column.TableKey.Trim()).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
        Dim tableLabel As String = If(requestTables.Count = 1, requestTables(0), "Prior schema result")

        Dim builder As New Text.StringBuilder()
        builder.AppendLine($"## {tableLabel} fields matching {termLabel}")
        builder.AppendLine()

        ' An empty or missing match list still returns the heading plus a one-line "no fields"
        ' message, never an empty string.
        If matchedColumns Is Nothing OrElse matchedColumns.Count = 0 Then
            builder.AppendLine($"No fields in the prior schema result set matched {termLabel}.")
            Return builder.ToString().Trim()
        End If

        ' The total prefers the result set's ReturnedColumnCount when it is positive and otherwise
        ' counts the stored columns, e.g. "Matched **3** of **40**" when 40 were returned but
        ' fewer were kept.
        builder.AppendLine($"Matched **{matchedColumns.Count}** of **{If(resultSet IsNot Nothing AndAlso resultSet.ReturnedColumnCount > 0, resultSet.ReturnedColumnCount, If(resultSet?.Columns, New List(Of ReportBuilderSchemaResultColumn)()).Count)}** field(s) from the prior schema result set.")
        builder.AppendLine()
        ' Reads TableKey without a null check; this is fine for lists from BuildMatchedColumns,
        ' which drops blank table keys. Table-qualified names are shown only when the matches span
        ' more than one table.
        Dim singleTableResult As Boolean = matchedColumns.Select(Function(column) column.TableKey.Trim()).Distinct(StringComparer.OrdinalIgnoreCase).Count() = 1
        Dim itemNumber As Integer = 1
        For Each column As ReportBuilderSchemaResultColumn In matchedColumns
            ' Refinement lines never show data types and always show a description or a
            ' placeholder.
            builder.AppendLine(BuildSchemaColumnListLine(itemNumber, column, Not singleTableResult, False, True))
            itemNumber += 1
        Next

        Return builder.ToString().Trim()
    End Function

    ''' <summary>
    ''' Decides whether to re-render the whole prior result instead of filtering it. Each guard
    ''' returns False early: no complete result set, a source stage other than explicit-table or
    ''' table-owner lookup, layout talk, a different table named, term-matched column selection, or
    ''' a field filter. The order matters because the table-owner shortcut must come after all of
    ''' these.
    ''' </summary>
    Friend Function ShouldRenderFullDirectly(context As ReportBuilderRequestContext) As Boolean
        If context Is Nothing OrElse context.WorkingContext Is Nothing Then Return False

        Dim resultSet As ReportBuilderSchemaResultSet = context.WorkingContext.LastSchemaResultSet
        If resultSet Is Nothing OrElse Not resultSet.IsComplete OrElse resultSet.Columns Is Nothing OrElse resultSet.Columns.Count = 0 Then Return False

        Dim explicitTable As Boolean = String.Equals(If(resultSet.SourceStage, "").Trim(), "schema_lookup_explicit_tables", StringComparison.OrdinalIgnoreCase)
        Dim tableOwnerResult As Boolean = String.Equals(If(resultSet.SourceStage, "").Trim(), "schema_lookup_table_owners", StringComparison.OrdinalIgnoreCase)
        If Not explicitTable AndAlso Not tableOwnerResult Then Return False

        ' String.Join treats Nothing elements as empty strings, so a missing message leaves only a
        ' stray space, which Trim removes.
        Dim requestText As String = String.Join(" ", {context.LatestUserMessage, context.EffectiveUserRequest}).Trim()
        If String.IsNullOrWhiteSpace(requestText) Then Return False
        If RequestTargetsReportLayoutSurface(requestText) Then Return False
        If RequestNamesDifferentExplicitTable(requestText, resultSet) Then Return False

        Dim columnMode As String = If(resultSet.ColumnSelectionMode, "").Trim()
        ' A set already narrowed to matching terms is never re-rendered as a "full" list.
        If String.Equals(columnMode, "matching_terms", StringComparison.OrdinalIgnoreCase) Then Return False

        If RequestFiltersFieldSet(requestText) Then Return False
        ' Table-owner results render in full once no filter is requested, without needing words
        ' like "all".
        If tableOwnerResult Then Return True

        If String.Equals(columnMode, "all", StringComparison.OrdinalIgnoreCase) Then Return True

        ' "all fields", "every column" and "12 fields" set this flag. It still needs
        ' asksForResultSetDetail to return True.
        Dim asksForFullRender As Boolean = Regex.IsMatch(requestText, "\b(?:all|every|each|full|complete|entire)\b", RegexOptions.IgnoreCase) OrElse
                                             Regex.IsMatch(requestText, "\b\d+\s*(?:fields?|columns?)\b", RegexOptions.IgnoreCase)
        Dim asksForResultSetDetail As Boolean = Regex.IsMatch(requestText, "\b(?:fields?|columns?|descriptions?|inventory|list)\b", RegexOptions.IgnoreCase)
        ' A reference to the result table counts only when the text asks for field detail and does
        ' not read as a refinement, so "Orders fields" renders in full but "only Orders fields
        ' mentioning tax" does not.
        Dim referencesPriorResultSet As Boolean = asksForResultSetDetail AndAlso
                                                   Not LooksLikeRefinementText(requestText) AndAlso
                                                   RequestReferencesResultSetTable(requestText, resultSet)
        Return asksForResultSetDetail AndAlso (asksForFullRender OrElse referencesPriorResultSet)
    End Function

    ''' <summary>
    ''' True when the text mentions fields, columns, descriptions, metadata or names and also states
    ''' a filter condition on them.
    ''' </summary>
    Friend Function RequestFiltersFieldSet(value As String) As Boolean
        Dim text As String = (If(value, "")).Trim()
        If String.IsNullOrWhiteSpace(text) Then Return False
        If Not Regex.IsMatch(text, "\b(?:fields?|columns?|descriptions?|metadata|names?)\b", RegexOptions.IgnoreCase) Then Return False

        ' The leading pronoun group is optional, so any of these verbs anywhere in the text
        ' counts, e.g. "fields called status".
        If Regex.IsMatch(text, "\b(?:that|which|where|whose)?\s*(?:contain|contains|containing|match|matches|matching|include|includes|including|mention|mentions|mentioned|named|called)\b", RegexOptions.IgnoreCase) Then Return True

        ' Catches "have X fields" phrasing: "tables that have customer fields" matches. The
        ' negative lookahead rejects generic words after have/has, so "which tables have the
        ' fields" does not match.
        Return Regex.IsMatch(text, "\b(?:have|has|having)\s+(?!(?:all|any|available|complete|current|each|entire|every|existing|full|get|give|list|me|one|prior|previous|pull|schema|show|table|the|these|those|what|which|whose)\b)[A-Za-z][A-Za-z0-9_-]*(?:\s+related)?\s+(?:fields?|columns?)\b", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' True when the request contains a separator-joined identifier (dot, underscore or hyphen)
    ''' that matches none of the prior set's table or column tokens. For a set built from
    ''' dbo.Orders, a request naming sales.Invoices returns True.
    ''' </summary>
    Friend Function RequestNamesDifferentExplicitTable(requestText As String, resultSet As ReportBuilderSchemaResultSet) As Boolean
        If String.IsNullOrWhiteSpace(requestText) OrElse resultSet Is Nothing OrElse resultSet.Columns Is Nothing Then Return False

        ' Each table key is stored in three forms (normalized, separatorless, compact lowercase
        ' alphanumerics), both for the full key and for its last dotted segment, so "dbo.Orders"
        ' and "Orders" both count as known.
        Dim resultTokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim resultColumnTokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each column As ReportBuilderSchemaResultColumn In resultSet.Columns.
            Where(Function(item) item IsNot Nothing)
            If Not String.IsNullOrWhiteSpace(column.TableKey) Then
                Dim tableKey As String = column.TableKey.Trim()
                resultTokens.Add(ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(tableKey))
                resultTokens.Add(NormalizeSchemaLookupSeparatorless(ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(tableKey)))
                resultTokens.Add(CompactRequestIdentifier(tableKey))

                Dim lastPart As String = tableKey.Split("."c).LastOrDefault()
                resultTokens.Add(ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(lastPart))
                resultTokens.Add(NormalizeSchemaLookupSeparatorless(ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(lastPart)))
                resultTokens.Add(CompactRequestIdentifier(lastPart))
            End If

            If Not String.IsNullOrWhiteSpace(column.ColumnName) Then
                resultColumnTokens.Add(ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(column.ColumnName))
                resultColumnTokens.Add(NormalizeSchemaLookupSeparatorless(ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(column.ColumnName)))
                resultColumnTokens.Add(CompactRequestIdentifier(column.ColumnName))

                If Not String.IsNullOrWhiteSpace(column.TableKey) Then
                    Dim qualifierKey As String = column.TableKey.Trim()
                    ' Column names are also stored qualified by the full key and by its last
                    ' segment, so "Orders.Total" in the request is recognised as a known column.
                    For Each qualifiedName As String In {$"{qualifierKey}.{column.ColumnName.Trim()}", $"{qualifierKey.Split("."c).LastOrDefault()}.{column.ColumnName.Trim()}"}
                        resultColumnTokens.Add(ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(qualifiedName))
                        resultColumnTokens.Add(NormalizeSchemaLookupSeparatorless(ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(qualifiedName)))
                        resultColumnTokens.Add(CompactRequestIdentifier(qualifiedName))
                    Next
                End If
            End If
        Next

        ' Only identifiers with at least one separator are checked, so ordinary words in the
        ' request never trigger a mismatch.
        For Each match As Match In Regex.Matches(requestText, "\b[A-Za-z][A-Za-z0-9]*(?:[._-][A-Za-z][A-Za-z0-9]*)+\b", RegexOptions.IgnoreCase)
            Dim normalizedMatch As String = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(match.Value)
            Dim separatorlessMatch As String = NormalizeSchemaLookupSeparatorless(normalizedMatch)
            Dim compactMatch As String = CompactRequestIdentifier(match.Value)
            ' Normalized identifiers shorter than 4 characters are ignored, and a hit in any of
            ' the three forms in either set counts as known.
            If Not String.IsNullOrWhiteSpace(normalizedMatch) AndAlso
               normalizedMatch.Length >= 4 AndAlso
               Not resultColumnTokens.Contains(normalizedMatch) AndAlso
               Not resultColumnTokens.Contains(separatorlessMatch) AndAlso
               Not resultColumnTokens.Contains(compactMatch) AndAlso
               Not resultTokens.Contains(normalizedMatch) AndAlso
               Not resultTokens.Contains(separatorlessMatch) AndAlso
               Not resultTokens.Contains(compactMatch) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Renders every usable column of the last result set as a Markdown list, with a heading, a
    ''' count and the search basis. It returns an empty string when there is nothing to list.
    ''' Callers use it when ShouldRenderFullDirectly is true.
    ''' </summary>
    Friend Function BuildFullAnswer(context As ReportBuilderRequestContext) As String
        If context Is Nothing OrElse context.WorkingContext Is Nothing Then Return ""
        Dim resultSet As ReportBuilderSchemaResultSet = context.WorkingContext.LastSchemaResultSet
        If resultSet Is Nothing OrElse resultSet.Columns Is Nothing OrElse resultSet.Columns.Count = 0 Then Return ""

        ' Same cleanup and ordering as BuildMatchedColumns, so numbering follows table and then
        ' column name.
        Dim columns As List(Of ReportBuilderSchemaResultColumn) = resultSet.Columns.
            Where(Function(item) item IsNot Nothing AndAlso
                                 Not String.IsNullOrWhiteSpace(item.TableKey) AndAlso
                                 Not String.IsNullOrWhiteSpace(item.ColumnName)).
            GroupBy(Function(item) $"{item.TableKey}|{item.ColumnName}", StringComparer.OrdinalIgnoreCase).
            Select(Function(group) group.First()).
            OrderBy(Function(item) item.TableKey, StringComparer.OrdinalIgnoreCase).
            ThenBy(Function(item) item.ColumnName, StringComparer.OrdinalIgnoreCase).
            ToList()
        If columns.Count = 0 Then Return ""

        Dim tables As List(Of String) = columns.
            Select(Function(column) column.TableKey.Trim()).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
        ' Unlike ShouldRenderFullDirectly, this comparison does not trim SourceStage.
        Dim tableOwnerResult As Boolean = String.Equals(If(resultSet.SourceStage, ""), "schema_lookup_table_owners", StringComparison.OrdinalIgnoreCase)
        Dim tableLabel As String = If(tables.Count = 1, tables(0), "Schema fields")

        Dim builder As New Text.StringBuilder()
        builder.AppendLine($"## {tableLabel} fields")
        builder.AppendLine()
        ' The count is taken after deduplication, so it can be lower than the number of rows
        ' stored in Columns.
        builder.AppendLine($"Complete local schema result: **{columns.Count} field(s)**.")
        If Not String.IsNullOrWhiteSpace(resultSet.SearchBasis) Then
            builder.AppendLine($"Search basis: {resultSet.SearchBasis.Trim()}.")
        End If
        builder.AppendLine()

        Dim requestText As String = BuildRequestText(context)
        ' Table-owner results always show types. Other results show types only when asked, and
        ' then show descriptions only when asked too; without a type request, descriptions or
        ' their placeholder always appear.
        Dim asksForDataTypes As Boolean = tableOwnerResult OrElse RequestAsksForDataTypes(requestText)
        Dim asksForDescriptions As Boolean = Not asksForDataTypes OrElse RequestAsksForDescriptions(requestText)

        Dim itemNumber As Integer = 1
        If tableOwnerResult Then
            ' Two passes: columns not classed "related" come first, then "related" ones. Each pass
            ' gets its own subheading only when it has columns, and itemNumber carries on across
            ' both, so the numbering is continuous.
            For Each includeRelatedGroup As Boolean In New Boolean() {False, True}
                Dim groupedColumns As List(Of ReportBuilderSchemaResultColumn) = (From column In columns
                                                                      Where String.Equals(ReportBuilderSchemaLookupMatchingService.NormalizeSchemaLookupMatchClass(column.MatchClass), "related", StringComparison.OrdinalIgnoreCase) = includeRelatedGroup).ToList()
                If groupedColumns.Count = 0 Then Continue For

                builder.AppendLine(If(includeRelatedGroup, "### Related concept owner tables", "### Exact and identifier-variant owner tables"))
                builder.AppendLine()
                For Each column As ReportBuilderSchemaResultColumn In groupedColumns
                    ' Owner lists always include types, description placeholders and the complete
                    ' metadata with the match suffix.
                    builder.AppendLine(BuildSchemaColumnListLine(itemNumber, column, tables.Count <> 1, True, True, True))
                    itemNumber += 1
                Next

                builder.AppendLine()
            Next
        Else
            For Each column As ReportBuilderSchemaResultColumn In columns
                builder.AppendLine(BuildSchemaColumnListLine(itemNumber, column, tables.Count <> 1, asksForDataTypes, asksForDescriptions))
                itemNumber += 1
            Next
        End If

        Return builder.ToString().Trim()
    End Function

    ''' <summary>
    ''' True when the text is about a finished report, layout, dashboard or chart definition rather
    ''' than schema fields. Callers use it to route such questions away from field answers.
    ''' </summary>
    Friend Function RequestTargetsReportLayoutSurface(value As String) As Boolean
        Dim text As String = (If(value, "")).Trim()
        If String.IsNullOrWhiteSpace(text) Then Return False

        ' Matches fixed layout phrases, or a presentation noun and a definition noun within 50
        ' characters of each other in either order, e.g. "chart ... formula".
        Dim asksAboutPresentationLayout As Boolean = Regex.IsMatch(
            text,
            "\b(?:finished\s+report|opened\s+report|current\s+report|report\s+layout|finished\s+layout|visuali[sz]e\s+layout|dashboard\s+layout|layout\s+xml|report\s+xml)\b",
            RegexOptions.IgnoreCase) OrElse
            Regex.IsMatch(
                text,
                "\b(?:layout|report|dashboard|chart|pivot|control|label)\b.{0,50}\b(?:expression|expressions|calculated\s+fields?|calculation|formula|summary|scope|definition)\b",
                RegexOptions.IgnoreCase) OrElse
            Regex.IsMatch(
                text,
                "\b(?:expression|expressions|calculated\s+fields?|calculation|formula|summary|scope|definition)\b.{0,50}\b(?:layout|report|dashboard|chart|pivot|control|label)\b",
                RegexOptions.IgnoreCase)
        ' Matches when both words appear anywhere in the text, e.g. "expression" and "report" far
        ' apart.
        Dim asksAboutPresentationDefinitions As Boolean = Regex.IsMatch(
            text,
            "\b(?:calculated\s+fields?|expression|expressions|calculation|formula|definition|evaluation\s+scope)\b",
            RegexOptions.IgnoreCase) AndAlso
            Regex.IsMatch(
                text,
                "\b(?:report|layout|finished|visuali[sz]e|dashboard)\b",
                RegexOptions.IgnoreCase)

        Return asksAboutPresentationLayout OrElse asksAboutPresentationDefinitions
    End Function

    ''' <summary>
    ''' Matches type words or a type name before fields/columns, e.g. "varchar columns". Bare
    ''' "types?" also matches, so any mention of "type" turns types on.
    ''' </summary>
    Private Shared Function RequestAsksForDataTypes(requestText As String) As Boolean
        Dim text As String = (If(requestText, "")).Trim()
        If String.IsNullOrWhiteSpace(text) Then Return False
        Return Regex.IsMatch(
            text,
            "\b(?:data\s*types?|datatypes?|types?)\b|\b(?:numeric|text|string|date|datetime|float|decimal|integer|int|nvarchar|varchar)\s+(?:fields?|columns?)\b",
            RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Null text is treated as empty, giving False.
    ''' </summary>
    Private Shared Function RequestAsksForDescriptions(requestText As String) As Boolean
        Return Regex.IsMatch(
            If(requestText, ""),
            "\b(?:descriptions?|definitions?|meaning|metadata)\b",
            RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Formats one numbered list line. With table name, type and placeholder on and no DataType or
    ''' Description, column AMT of dbo.Orders at index 2 renders as "2. `dbo.Orders.AMT` (unknown
    ''' type) - no description listed in live metadata". TableKey and ColumnName must be non-null.
    ''' </summary>
    Private Shared Function BuildSchemaColumnListLine(index As Integer, column As ReportBuilderSchemaResultColumn, includeTableName As Boolean, includeDataType As Boolean, includeDescriptionPlaceholder As Boolean, Optional includeCompleteMetadata As Boolean = False) As String
        Dim fieldName As String = If(includeTableName,
                                     $"{column.TableKey.Trim()}.{column.ColumnName.Trim()}",
                                     column.ColumnName.Trim())
        Dim dataType As String = (If(column.DataType, "")).Trim()
        Dim description As String = (If(column.Description, "")).Trim()
        ' The "unknown type" text is only used when types are shown, so a blank type never leaves
        ' empty parentheses.
        If includeDataType AndAlso String.IsNullOrWhiteSpace(dataType) Then dataType = "unknown type"

        Dim fieldLine As String = $"{index}. `{fieldName}`"
        If includeDataType Then fieldLine = $"{fieldLine} ({dataType})"
        ' Nullability and index status always appear, with an "unknown" wording when their values
        ' are missing. Primary key, length, precision, uniqueness and index names appear only when
        ' present.
        If includeCompleteMetadata Then
            Dim metadataParts As New List(Of String)()
            If column.IsPrimaryKey Then
                metadataParts.Add("primary key")
            End If
            metadataParts.Add(If(column.IsNullable.HasValue,
                                 If(column.IsNullable.Value, "nullable", "not nullable"),
                                 "nullability unknown"))
            If column.MaxLength.HasValue Then metadataParts.Add($"max length {column.MaxLength.Value}")
            If column.Precision.HasValue Then
                metadataParts.Add(If(column.Scale.HasValue,
                                     $"precision {column.Precision.Value}, scale {column.Scale.Value}",
                                     $"precision {column.Precision.Value}"))
            End If
            metadataParts.Add(If(column.IsIndexed.HasValue,
                                 If(column.IsIndexed.Value, "indexed", "not indexed"),
                                 "index status unknown"))
            If column.IsUnique.HasValue Then
                metadataParts.Add(If(column.IsUnique.Value, "unique index", "not uniquely indexed"))
            End If
            If column.IndexNames IsNot Nothing AndAlso column.IndexNames.Count > 0 Then
                metadataParts.Add($"indexes {String.Join(", ", column.IndexNames)}")
            End If
            fieldLine = $"{fieldLine}; {String.Join("; ", metadataParts)}"
        End If

        Dim matchSuffix As String = ""
        ' The match suffix is tied to complete metadata, so only table-owner renders say whether a
        ' row was a schema-content row or a direct term match.
        If includeCompleteMetadata Then
            matchSuffix = If(
                String.Equals(column.MatchType, "schema_content", StringComparison.OrdinalIgnoreCase),
                " [schema contents; not an individual term match]",
                $" [direct {ReportBuilderSchemaLookupMatchingService.NormalizeSchemaLookupMatchClass(column.MatchClass)} match: {If(column.SourceReason, "").Trim()}]")
        End If

        ' The description comes before the match suffix, so the bracketed match note always ends
        ' the line.
        If Not String.IsNullOrWhiteSpace(description) Then Return $"{fieldLine} - {description}{matchSuffix}"
        If includeDescriptionPlaceholder Then Return $"{fieldLine} - no description listed in live metadata{matchSuffix}"
        Return fieldLine & matchSuffix
    End Function

    ''' <summary>
    ''' Reads a match scope from the request wording. Description phrasing is checked first, so
    ''' "descriptions that mention the name field" gives "description", not "column_name". The empty
    ''' string means no override.
    ''' </summary>
    Private Function ResolveRequestedScope(requestText As String) As String
        Dim text As String = (If(requestText, "")).Trim()
        If String.IsNullOrWhiteSpace(text) Then Return ""

        If Regex.IsMatch(
            text,
            "\b(?:descriptions?|definition|definitions)\b.{0,60}\b(?:mention|mentions|mentioned|contain|contains|containing|include|includes|including|with)\b|\b(?:mention|mentions|mentioned|contain|contains|containing|include|includes|including)\b.{0,60}\b(?:descriptions?|definition|definitions)\b",
            RegexOptions.IgnoreCase) Then
            Return "description"
        End If

        ' Also matches "named" or "called" anywhere, so "fields called status" resolves to
        ' column_name.
        If Regex.IsMatch(
            text,
            "\b(?:in|within|from|by)\s+(?:the\s+)?(?:column\s+|field\s+)?names?\b|\b(?:column\s+|field\s+)?names?\b.{0,60}\b(?:mention|mentions|mentioned|contain|contains|containing|include|includes|including|match|matches|matching)\b|\b(?:named|called)\b",
            RegexOptions.IgnoreCase) Then
            Return "column_name"
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Anchors are the term's own tokens minus stop terms and loose modifiers; "tax date" keeps
    ''' only "tax". If nothing survives, the whole normalized term is used when it has at least 3
    ''' characters. An empty set means no anchor constraint.
    ''' </summary>
    Private Function BuildAnchorTokens(term As SchemaLookupTerm) As HashSet(Of String)
        Dim anchors As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each token As String In ExtractSchemaTextTokens(If(term?.Term, ""))
            If IsStopTerm(token) OrElse IsLooseModifierTerm(token) Then Continue For
            anchors.Add(token)
        Next

        ' Without the ExtractSchemaTextTokens callback the token list is empty, so anchors always
        ' come from this fallback.
        If anchors.Count = 0 Then
            Dim compactTerm As String = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(If(term?.Term, ""))
            If compactTerm.Length >= 3 AndAlso Not IsStopTerm(compactTerm) Then anchors.Add(compactTerm)
        End If

        Return anchors
    End Function

    ''' <summary>
    ''' Keeps variants of at least 3 normalized characters that are not stop terms. A variant is
    ''' also kept when there are no anchors, when it is a single-token abbreviation, or when it
    ''' overlaps an anchor.
    ''' </summary>
    Private Function ShouldKeepVariant(value As String, anchorTokens As HashSet(Of String)) As Boolean
        Dim compactVariant As String = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(value)
        If compactVariant.Length < 3 OrElse IsStopTerm(compactVariant) Then Return False
        If anchorTokens Is Nothing OrElse anchorTokens.Count = 0 Then Return True
        If ExtractSchemaTextTokens(value).Count = 1 AndAlso IsCompactAbbreviationVariant(compactVariant) Then Return True

        Return VariantOverlapsAnchor(value, anchorTokens)
    End Function

    ''' <summary>
    ''' Overlap means equal, equal once separators are removed, containing the anchor as a token, or
    ''' containing it as a substring in either the compact or the separatorless form. Anchors under
    ''' 3 characters are skipped.
    ''' </summary>
    Private Function VariantOverlapsAnchor(value As String, anchorTokens As HashSet(Of String)) As Boolean
        If anchorTokens Is Nothing OrElse anchorTokens.Count = 0 Then Return True
        Dim compactVariant As String = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(value)
        If compactVariant.Length < 3 Then Return False

        Dim variantTokens As List(Of String) = ExtractSchemaTextTokens(value)
        Dim separatorlessVariant As String = NormalizeSchemaLookupSeparatorless(compactVariant)
        For Each anchor As String In anchorTokens
            Dim compactAnchor As String = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(anchor)
            Dim separatorlessAnchor As String = NormalizeSchemaLookupSeparatorless(compactAnchor)
            If compactAnchor.Length < 3 Then Continue For
            If String.Equals(compactVariant, compactAnchor, StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(separatorlessVariant, separatorlessAnchor, StringComparison.OrdinalIgnoreCase) OrElse
               variantTokens.Contains(compactAnchor, StringComparer.OrdinalIgnoreCase) OrElse
               compactVariant.IndexOf(compactAnchor, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               separatorlessVariant.IndexOf(separatorlessAnchor, StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Accepts 3 to 6 character values made only of A-Z and digits, with at least one letter and no
    ''' vowel. These regexes are case-sensitive, so a normalized "DPT" passes while "DEPT" fails on
    ''' the E.
    ''' </summary>
    Private Function IsCompactAbbreviationVariant(value As String) As Boolean
        Dim compactValue As String = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(value)
        If compactValue.Length < 3 OrElse compactValue.Length > 6 Then Return False
        If IsStopTerm(compactValue) OrElse IsLooseModifierTerm(compactValue) Then Return False

        Return Regex.IsMatch(compactValue, "^[A-Z0-9]+$") AndAlso
               Regex.IsMatch(compactValue, "[A-Z]") AndAlso
               Not Regex.IsMatch(compactValue, "[AEIOU]")
    End Function

    ''' <summary>
    ''' Option Compare Text makes these = comparisons case-insensitive. The list holds words that
    ''' only qualify a concept, so they cannot anchor a term on their own.
    ''' </summary>
    Private Shared Function IsLooseModifierTerm(value As String) As Boolean
        Dim term As String = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(value)
        If term = "DATE" OrElse term = "DATES" OrElse
           term = "DTE" OrElse term = "TIME" OrElse term = "TIMES" OrElse term = "TIM" OrElse
           term = "STATUS" OrElse term = "STAT" OrElse term = "CODE" OrElse term = "CODES" OrElse
           term = "FLAG" OrElse term = "FLAGS" OrElse term = "INDICATOR" OrElse term = "INDICATORS" OrElse
           term = "AMOUNT" OrElse term = "AMOUNTS" OrElse term = "AMT" OrElse
           term = "REASON" OrElse term = "REASONS" OrElse term = "REAS" OrElse
           term = "TYPE" OrElse term = "TYPES" OrElse term = "ID" OrElse term = "IDS" OrElse
           term = "NUMBER" OrElse term = "NUMBERS" OrElse term = "NUM" Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' The empty string counts as a stop term, which drops blank tokens. The local list covers
    ''' refinement verbs and schema nouns, and anything else falls through to the callback's stop
    ''' words.
    ''' </summary>
    Private Function IsStopTerm(value As String) As Boolean
        Dim term As String = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(value)
        If term = "" OrElse
           term = "FILTER" OrElse term = "NARROW" OrElse term = "LIMIT" OrElse term = "ONLY" OrElse
           term = "JUST" OrElse term = "ONES" OrElse term = "ONE" OrElse term = "WORD" OrElse
           term = "TERM" OrElse term = "MATCH" OrElse term = "MATCHING" OrElse term = "SEARCH" OrElse
           term = "FIND" OrElse term = "FOUND" OrElse term = "DOWN" OrElse
           term = "CURRENT" OrElse term = "PRIOR" OrElse term = "PREVIOUS" OrElse
           term = "RESULT" OrElse term = "RESULTS" OrElse term = "SET" OrElse term = "SETS" OrElse term = "LOCAL" OrElse
           term = "COMPLETE" OrElse term = "FULL" OrElse
           term = "FIELD" OrElse term = "FIELDS" OrElse term = "COLUMN" OrElse term = "COLUMNS" OrElse
           term = "SCHEMA" OrElse term = "TABLE" OrElse term = "TABLES" OrElse
           term = "DESCRIPTION" OrElse term = "DESCRIPTIONS" OrElse
           term = "CONTAIN" OrElse term = "CONTAINS" OrElse term = "CONTAINING" OrElse
           term = "WITH" OrElse term = "THAT" OrElse term = "THE" Then
            Return True
        End If
        Return IsSchemaLookupStopWord(value)
    End Function

    ''' <summary>
    ''' Abbreviation variants are checked only against the column name and skip the anchor test.
    ''' Other variants must overlap an anchor and then match within the term's scope. The first hit
    ''' returns True.
    ''' </summary>
    Private Function ColumnMatchesTerm(column As ReportBuilderSchemaResultColumn, term As SchemaLookupTerm) As Boolean
        If column Is Nothing OrElse term Is Nothing Then Return False
        Dim anchorTokens As HashSet(Of String) = BuildAnchorTokens(term)

        ' Anchors are rebuilt here from term.Term, which NormalizeTerms set to the first kept
        ' variant, so the anchors can differ from those used while normalizing.
        For Each [variant] As String In If(term.Variants, New List(Of String)())
            Dim compactVariant As String = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken([variant])
            If compactVariant.Length < 3 OrElse IsStopTerm(compactVariant) Then Continue For

            If IsCompactAbbreviationVariant(compactVariant) Then
                If TextMatchesVariant(column.ColumnName, compactVariant) Then Return True
                Continue For
            End If

            If anchorTokens.Count > 0 AndAlso Not VariantOverlapsAnchor([variant], anchorTokens) Then Continue For
            If ColumnMatchesVariant(column, term.MatchScope, [variant]) Then Return True
        Next

        Return False
    End Function

    Private Function ColumnMatchesVariant(column As ReportBuilderSchemaResultColumn, matchScope As String, variantValue As String) As Boolean
        Dim scope As String = NormalizeSchemaLookupMatchScope(matchScope)
        ' Option Compare Text makes these scope comparisons case-insensitive. An empty or unknown
        ' scope searches column name, description, table key, matched term and source reason.
        If scope = "description" Then Return TextMatchesVariant(column.Description, variantValue)
        If scope = "column_name" Then Return TextMatchesVariant(column.ColumnName, variantValue)
        If scope = "table_name" Then Return TextMatchesVariant(column.TableKey, variantValue)

        Return TextMatchesVariant(column.ColumnName, variantValue) OrElse
               TextMatchesVariant(column.Description, variantValue) OrElse
               TextMatchesVariant(column.TableKey, variantValue) OrElse
               TextMatchesVariant(column.MatchedTerm, variantValue) OrElse
               TextMatchesVariant(column.SourceReason, variantValue)
    End Function

    ''' <summary>
    ''' A variant matches when it equals a profile token or appears inside the compact or
    ''' separatorless text. Substring matching means "tax" also matches "TaxRate" or "SurTax".
    ''' </summary>
    Private Function TextMatchesVariant(value As String, variantValue As String) As Boolean
        Dim [variant] As String = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(variantValue)
        If [variant].Length < 3 OrElse IsStopTerm([variant]) Then Return False

        Dim profile As SchemaLookupTextProfile = BuildSchemaLookupTextProfile(value)
        Return profile.Tokens.Contains([variant], StringComparer.OrdinalIgnoreCase) OrElse
            profile.Compact.IndexOf([variant], StringComparison.OrdinalIgnoreCase) >= 0 OrElse
            profile.SeparatorlessCompact.IndexOf(NormalizeSchemaLookupSeparatorless([variant]), StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Strips everything but ASCII letters and digits and lowercases the result, so
    ''' "dbo.Order_Items" becomes "dboorderitems". Null gives an empty string.
    ''' </summary>
    Private Shared Function CompactRequestIdentifier(value As String) As String
        Return Regex.Replace(If(value, ""), "[^A-Za-z0-9]", "").Trim().ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Looks for any prior table key inside the request text after both are normalized. A full key
    ''' needs at least 3 characters and the last dotted segment at least 4, so very short table
    ''' names cannot match ordinary words.
    ''' </summary>
    Private Function RequestReferencesResultSetTable(requestText As String, resultSet As ReportBuilderSchemaResultSet) As Boolean
        If String.IsNullOrWhiteSpace(requestText) OrElse resultSet Is Nothing OrElse resultSet.Columns Is Nothing Then Return False

        Dim normalizedText As String = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(requestText)
        Dim separatorlessText As String = NormalizeSchemaLookupSeparatorless(normalizedText)
        If String.IsNullOrWhiteSpace(normalizedText) AndAlso String.IsNullOrWhiteSpace(separatorlessText) Then Return False

        For Each tableKey As String In resultSet.Columns.
            Where(Function(column) column IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(column.TableKey)).
            Select(Function(column) column.TableKey.Trim()).
            Distinct(StringComparer.OrdinalIgnoreCase)
            Dim normalizedTableKey As String = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(tableKey)
            Dim separatorlessTableKey As String = NormalizeSchemaLookupSeparatorless(normalizedTableKey)
            If normalizedTableKey.Length >= 3 AndAlso normalizedText.IndexOf(normalizedTableKey, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
            If separatorlessTableKey.Length >= 3 AndAlso separatorlessText.IndexOf(separatorlessTableKey, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True

            Dim normalizedTableName As String = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(tableKey.Split("."c).LastOrDefault())
            Dim separatorlessTableName As String = NormalizeSchemaLookupSeparatorless(normalizedTableName)
            If normalizedTableName.Length >= 4 AndAlso normalizedText.IndexOf(normalizedTableName, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
            If separatorlessTableName.Length >= 4 AndAlso separatorlessText.IndexOf(separatorlessTableName, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' With no callback delegate, slash-command detection returns False and only the regex in
    ''' RequestTextAsksForExecutableQueryOutput applies.
    ''' </summary>
    Private Function SlashCommandArgumentRequestsExecutableSql(value As String) As Boolean
        Return _callbacks.SlashCommandArgumentRequestsExecutableSql IsNot Nothing AndAlso
               _callbacks.SlashCommandArgumentRequestsExecutableSql.Invoke(value)
    End Function

    Private Function NormalizeSchemaLookupMatchScope(value As String) As String
        ' The fallback only trims, so scope names are compared as given.
        If _callbacks.NormalizeSchemaLookupMatchScope Is Nothing Then Return If(value, "").Trim()
        Return _callbacks.NormalizeSchemaLookupMatchScope.Invoke(value)
    End Function

    Private Function ExtractSchemaTextTokens(value As String) As List(Of String)
        ' With no delegate, no tokens are produced, so token-based anchors and token matches fall
        ' back to compact-string checks.
        If _callbacks.ExtractSchemaTextTokens Is Nothing Then Return New List(Of String)()
        Return _callbacks.ExtractSchemaTextTokens.Invoke(value)
    End Function

    Private Function NormalizeSchemaLookupSeparatorless(value As String) As String
        ' The fallback returns the value unchanged, so separatorless checks repeat the compact
        ' checks.
        If _callbacks.NormalizeSchemaLookupSeparatorless Is Nothing Then Return If(value, "")
        Return _callbacks.NormalizeSchemaLookupSeparatorless.Invoke(value)
    End Function

    Private Function IsSchemaLookupStopWord(value As String) As Boolean
        ' With no delegate only the local stop list in IsStopTerm applies.
        Return _callbacks.IsSchemaLookupStopWord IsNot Nothing AndAlso
               _callbacks.IsSchemaLookupStopWord.Invoke(value)
    End Function

    Private Function BuildSchemaLookupTextProfile(value As String) As SchemaLookupTextProfile
        ' With no delegate an empty profile is returned, and TextMatchesVariant then reads its
        ' members as they are initialised.
        If _callbacks.BuildSchemaLookupTextProfile Is Nothing Then Return New SchemaLookupTextProfile()
        Return _callbacks.BuildSchemaLookupTextProfile.Invoke(value)
    End Function

End Class
