' Turns a saved example query picked from retrieval into the working state of a report-builder
' request, and decides from the request's disposition and pending action whether that SQL is
' adapted, applied or run. SeedForAdaptation and SaveRunContext write the chosen SQL into the
' request context's working context. SaveRunContext and MarkRunParameterPrompt also keep per-chat
' state in BuilderChatContextRegistry, which IsLastRetrievedSql later reads to recognise SQL that
' matches the last retrieval. UpdateActiveQueryArtifactSql keeps the active query artifact's SQL
' and its ?name? placeholder list in step as the query changes. Parameter-value tracking applies
' only to the source kinds "example_report" and "successful_query".
Option Compare Text

Imports System.Text.RegularExpressions

Friend NotInheritable Class ReportBuilderRetrievedSavedExampleService

    ''' <summary>
    ''' Never Nothing after construction, because the constructor substitutes a default callbacks
    ''' instance; the private helpers still check each delegate for Nothing before invoking it.
    ''' </summary>
    Private ReadOnly _callbacks As ReportBuilderRetrievedSavedExampleCallbacks

    Public Sub New(callbacks As ReportBuilderRetrievedSavedExampleCallbacks)
        _callbacks = If(callbacks, New ReportBuilderRetrievedSavedExampleCallbacks())
    End Sub

    ''' <summary>
    ''' Null becomes "" and surrounding whitespace is trimmed, so whitespace-only input also yields
    ''' "".
    ''' </summary>
    Friend Function NormalizeSqlForReview(sql As String) As String
        Dim normalizedSql = If(sql, "").Trim()
        If String.IsNullOrWhiteSpace(normalizedSql) Then
            Return ""
        End If

        Return normalizedSql
    End Function

    ''' <summary>
    ''' Puts the request into "modify_current" mode over the selected SQL and resets the saved
    ''' example mode, search text and cached knowledge selection. A null context does nothing. The
    ''' source label is built from the candidate: SourceKind "example_report" with Id "42" gives
    ''' "saved-example:example_report:42", and a null candidate gives "saved-example::".
    ''' </summary>
    Friend Sub SeedForAdaptation(context As ReportBuilderRequestContext,
                                 selected As SavedExampleQueryCandidate,
                                 selectedSql As String)
        If context Is Nothing Then
            Return
        End If

        context.CurrentOpenedReportSql = If(selectedSql, "").Trim()
        context.CurrentOpenedReportSqlSource = $"saved-example:{If(selected?.SourceKind, "").Trim()}:{If(selected?.Id, "").Trim()}"
        context.QueryAction = "modify_current"
        context.SavedExampleMode = "none"
        context.SavedExampleSearchText = ""
        context.CachedKnowledgeSelection = Nothing
        ' EnsureWorkingContext has to run first, because the next line dereferences
        ' WorkingContext.ActiveSavedExampleArtifact without a null check; a null selected leaves
        ' that artifact unchanged.
        EnsureWorkingContext(context)
        SeedSavedExampleArtifact(context.WorkingContext.ActiveSavedExampleArtifact, selected, context.CurrentOpenedReportSql)
    End Sub

    Friend Function ShouldAdaptQuery(context As ReportBuilderRequestContext) As Boolean
        If context Is Nothing Then
            Return False
        End If

        ' Only the disposition "adapt_as_guidance", trimmed and compared case-insensitively,
        ' counts; a null context or disposition gives False.
        Return String.Equals(If(context.SavedExampleDisposition, "").Trim(), "adapt_as_guidance", StringComparison.OrdinalIgnoreCase)
    End Function

    Friend Function ShouldApplySql(context As ReportBuilderRequestContext) As Boolean
        If context Is Nothing Then
            Return False
        End If

        ' A pending "preview_sample" or "run_full" action returns True whatever the disposition
        ' is; otherwise only the disposition "apply_sql" does.
        Dim pendingAction = If(context.PendingUnboundedAction, "").Trim()
        If String.Equals(pendingAction, "preview_sample", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(pendingAction, "run_full", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        Return String.Equals(If(context.SavedExampleDisposition, "").Trim(), "apply_sql", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Only the source kind is checked, so a "successful_query" candidate returns False here even
    ''' though it is parameter-tracked elsewhere.
    ''' </summary>
    Friend Function IsParameterizedExampleReport(candidate As SavedExampleQueryCandidate) As Boolean
        Return candidate IsNot Nothing AndAlso
               String.Equals(If(candidate.SourceKind, "").Trim(), "example_report", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Requires a non-blank ChatId; without one neither the request context nor the registry is
    ''' touched. When the chat has no registered context, a new one is built from the request's
    ''' connection, view and working context; its WorkingContext is replaced further down anyway.
    ''' </summary>
    Friend Sub SaveRunContext(context As ReportBuilderRequestContext,
                              candidate As SavedExampleQueryCandidate,
                              sql As String)
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then
            Return
        End If

        Dim ctx As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, ctx) OrElse ctx Is Nothing Then
            ctx = New BuilderChatContext() With {
                .ChatId = context.ChatId,
                .ConnectionName = If(context.ConnectionName, ""),
                .ViewName = If(context.ViewName, ""),
                .WorkingContext = If(context.WorkingContext, New ReportBuilderWorkingContext())
            }
        End If

        ' The trimmed kind feeds both the source label and the tracking decision below.
        Dim sourceKind = If(candidate?.SourceKind, "").Trim()
        Dim selectedSql = If(sql, "").Trim()
        context.CurrentOpenedReportSql = selectedSql
        context.CurrentOpenedReportSqlSource = $"saved-example:{sourceKind}:{If(candidate?.Id, "").Trim()}"
        ' These checks create each part of the working context that the seeding calls below write
        ' into; SeedActiveQueryArtifact and SeedSavedExampleArtifact return silently on a null
        ' artifact, so without them the update would be lost.
        If context.WorkingContext Is Nothing Then
            context.WorkingContext = New ReportBuilderWorkingContext()
        End If

        If context.WorkingContext.CurrentSqlState Is Nothing Then
            context.WorkingContext.CurrentSqlState = New ReportBuilderCurrentSqlState()
        End If

        If context.WorkingContext.ActiveQueryArtifact Is Nothing Then
            context.WorkingContext.ActiveQueryArtifact = New ReportBuilderActiveQueryArtifact()
        End If

        If context.WorkingContext.ActiveSavedExampleArtifact Is Nothing Then
            context.WorkingContext.ActiveSavedExampleArtifact = New ReportBuilderSavedExampleArtifact()
        End If

        ' Opened and last-generated SQL are the same text here, and the active query artifact gets
        ' it as both base and current SQL with disposition "retrieved", which also clears its
        ' resolved parameter values and pending-run flag.
        context.WorkingContext.CurrentSqlState.OpenedReportSql = selectedSql
        context.WorkingContext.CurrentSqlState.LastGeneratedSql = selectedSql
        context.WorkingContext.CurrentSqlState.UpdatedAtUtc = DateTime.UtcNow
        SeedActiveQueryArtifact(context.WorkingContext.ActiveQueryArtifact, sourceKind, If(candidate?.Id, ""), If(candidate?.Name, ""), selectedSql, selectedSql, "retrieved")
        SeedSavedExampleArtifact(context.WorkingContext.ActiveSavedExampleArtifact, candidate, selectedSql)
        ctx.CurrentReportQuerySql = selectedSql
        ctx.CurrentReportQuerySqlSource = context.CurrentOpenedReportSqlSource
        ctx.LastGeneratedSql = selectedSql
        ' The chat context now refers to the same working context object as the request, so later
        ' changes made through either one are seen by both.
        ctx.WorkingContext = context.WorkingContext
        ' For tracked kinds the retrieved SQL is remembered so IsLastRetrievedSql and
        ' MarkRunParameterPrompt can act on it; for other kinds it is cleared, so both of those
        ' return early. Both branches reset pending parameter values to an empty case-insensitive
        ' dictionary and clear the run-requested flag.
        If IsParameterValueTrackedSourceKind(sourceKind) Then
            ctx.LastRetrievedSavedExampleSourceKind = sourceKind
            ctx.LastRetrievedSavedExampleName = If(candidate?.Name, "").Trim()
            ctx.LastRetrievedSavedExampleSql = selectedSql
            ctx.PendingRetrievedSavedExampleParameterValues = New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
            ctx.PendingRetrievedSavedExampleRunRequested = False
        Else
            ctx.LastRetrievedSavedExampleSourceKind = ""
            ctx.LastRetrievedSavedExampleName = ""
            ctx.LastRetrievedSavedExampleSql = ""
            ctx.PendingRetrievedSavedExampleParameterValues = New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
            ctx.PendingRetrievedSavedExampleRunRequested = False
        End If

        ' Writes the chat context back, whether it was found or newly created above.
        BuilderChatContextRegistry.Upsert(ctx)
    End Sub

    ''' <summary>
    ''' Blank sql is ignored. Otherwise a missing working context or artifact is created, but the
    ''' artifact is updated only when its source kind is tracked or the opened SQL came from a label
    ''' starting with "saved-example:", "successful-query:" or "successful_query:". When
    ''' pendingRunRequested or resolvedValues is Nothing, the artifact keeps its current value for
    ''' it.
    ''' </summary>
    Friend Shared Sub UpdateActiveQueryArtifactSql(context As ReportBuilderRequestContext,
                                                   sql As String,
                                                   disposition As String,
                                                   Optional pendingRunRequested As Boolean? = Nothing,
                                                   Optional resolvedValues As IDictionary(Of String, List(Of String)) = Nothing)
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(sql) Then
            Return
        End If

        If context.WorkingContext Is Nothing Then
            context.WorkingContext = New ReportBuilderWorkingContext()
        End If

        If context.WorkingContext.ActiveQueryArtifact Is Nothing Then
            context.WorkingContext.ActiveQueryArtifact = New ReportBuilderActiveQueryArtifact()
        End If

        Dim artifact = context.WorkingContext.ActiveQueryArtifact
        Dim openOrigin = If(context.CurrentOpenedReportSqlSource, "").Trim()
        Dim followsOpenedSavedQuery = openOrigin.StartsWith("saved-example:", StringComparison.OrdinalIgnoreCase) OrElse
            openOrigin.StartsWith("successful-query:", StringComparison.OrdinalIgnoreCase) OrElse
            openOrigin.StartsWith("successful_query:", StringComparison.OrdinalIgnoreCase)
        If Not IsParameterValueTrackedSourceKind(artifact.SourceKind) AndAlso
           Not followsOpenedSavedQuery Then
            Return
        End If

        artifact.CurrentSql = sql.Trim()
        ' The placeholder list is recomputed from the new SQL, e.g. "WHERE a = ?Region? AND b =
        ' ?region?" gives ["Region"].
        artifact.RequiredParameterNames = ExtractParameterPlaceholderNames(sql)
        artifact.LastDisposition = If(disposition, "").Trim()
        artifact.UpdatedAtUtc = DateTime.UtcNow
        If pendingRunRequested.HasValue Then
            artifact.PendingRunRequested = pendingRunRequested.Value
        End If

        If resolvedValues IsNot Nothing Then
            ' CloneParameterValues builds a new dictionary and new lists, so later edits to the
            ' caller's dictionary do not reach the artifact.
            artifact.ResolvedParameterValues = CloneParameterValues(resolvedValues)
        End If

        context.CurrentOpenedReportSql = artifact.CurrentSql
        ' The source label is filled in only when it is still empty and the kind is tracked, e.g.
        ' kind "successful_query" with id "7" gives "saved-example:successful_query:7".
        If String.IsNullOrWhiteSpace(context.CurrentOpenedReportSqlSource) AndAlso
           IsParameterValueTrackedSourceKind(artifact.SourceKind) Then
            context.CurrentOpenedReportSqlSource = $"saved-example:{artifact.SourceKind}:{artifact.SourceId}"
        End If
    End Sub

    ''' <summary>
    ''' True only for a tracked kind with non-blank current SQL; a null context, working context or
    ''' artifact gives False.
    ''' </summary>
    Friend Shared Function IsActiveSavedExampleDerivedArtifact(context As ReportBuilderRequestContext) As Boolean
        Dim artifact = context?.WorkingContext?.ActiveQueryArtifact
        Return artifact IsNot Nothing AndAlso
               IsParameterValueTrackedSourceKind(artifact.SourceKind) AndAlso
               Not String.IsNullOrWhiteSpace(artifact.CurrentSql)
    End Function

    ''' <summary>
    ''' Returns "" for a missing or untracked artifact, so callers get SQL only from a
    ''' saved-example-derived artifact.
    ''' </summary>
    Friend Shared Function ResolveActiveQueryArtifactSql(context As ReportBuilderRequestContext) As String
        Dim artifact = context?.WorkingContext?.ActiveQueryArtifact
        If artifact Is Nothing OrElse Not IsParameterValueTrackedSourceKind(artifact.SourceKind) Then
            Return ""
        End If

        Return If(artifact.CurrentSql, "").Trim()
    End Function

    ''' <summary>
    ''' Compares sql with the SQL that SaveRunContext stored for this chat, and only when that SQL
    ''' came from a tracked kind; a missing chat context, ChatId or sql gives False.
    ''' </summary>
    Friend Function IsLastRetrievedSql(context As ReportBuilderRequestContext, sql As String) As Boolean
        If context Is Nothing OrElse
           String.IsNullOrWhiteSpace(context.ChatId) OrElse
           String.IsNullOrWhiteSpace(sql) Then
            Return False
        End If

        Dim ctx As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, ctx) OrElse ctx Is Nothing Then
            Return False
        End If

        If Not IsParameterValueTrackedSourceKind(ctx.LastRetrievedSavedExampleSourceKind) Then
            Return False
        End If

        Dim retrievedSql = If(ctx.LastRetrievedSavedExampleSql, "").Trim()
        If String.IsNullOrWhiteSpace(retrievedSql) Then
            Return False
        End If

        Return SqlSignaturesMatch(sql, retrievedSql)
    End Function

    ''' <summary>
    ''' Sets the run-requested flag only when the chat has tracked retrieved SQL on record; the next
    ''' SaveRunContext call resets it to False.
    ''' </summary>
    Friend Sub MarkRunParameterPrompt(context As ReportBuilderRequestContext)
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then
            Return
        End If

        Dim ctx As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, ctx) OrElse ctx Is Nothing OrElse Not IsParameterValueTrackedSourceKind(ctx.LastRetrievedSavedExampleSourceKind) OrElse String.IsNullOrWhiteSpace(ctx.LastRetrievedSavedExampleSql) Then
            Return
        End If

        ctx.PendingRetrievedSavedExampleRunRequested = True
        BuilderChatContextRegistry.Upsert(ctx)
    End Sub

    ''' <summary>
    ''' Case-insensitive after trimming; null or any other kind gives False.
    ''' </summary>
    Private Shared Function IsParameterValueTrackedSourceKind(sourceKind As String) As Boolean
        Dim value = If(sourceKind, "").Trim()
        Return String.Equals(value, "example_report", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(value, "successful_query", StringComparison.OrdinalIgnoreCase)
    End Function

#Region "Transfer and artifact helpers"

    ''' <summary>
    ''' Creates only the working context and saved example artifact that SeedForAdaptation needs;
    ''' other parts stay as they are.
    ''' </summary>
    Private Shared Sub EnsureWorkingContext(context As ReportBuilderRequestContext)
        If context Is Nothing Then
            Return
        End If

        If context.WorkingContext Is Nothing Then
            context.WorkingContext = New ReportBuilderWorkingContext()
        End If

        If context.WorkingContext.ActiveSavedExampleArtifact Is Nothing Then
            context.WorkingContext.ActiveSavedExampleArtifact = New ReportBuilderSavedExampleArtifact()
        End If
    End Sub

    ''' <summary>
    ''' Overwrites every copied field with the candidate's trimmed value, with null turned into "".
    ''' A null artifact or candidate leaves things unchanged. Stored parameter names lose their
    ''' surrounding '?', blanks are dropped, and duplicates that differ only in case are removed
    ''' before sorting: "?Region?", "region" and " Year " give ["Region", "Year"].
    ''' </summary>
    Private Shared Sub SeedSavedExampleArtifact(artifact As ReportBuilderSavedExampleArtifact,
                                                candidate As SavedExampleQueryCandidate,
                                                selectedSql As String)
        If artifact Is Nothing OrElse candidate Is Nothing Then
            Return
        End If

        artifact.SourceKind = If(candidate.SourceKind, "").Trim()
        artifact.SourceId = If(candidate.Id, "").Trim()
        artifact.SourceName = If(candidate.Name, "").Trim()
        artifact.SourceViewName = If(candidate.SourceViewName, "").Trim()
        artifact.SourceFilePath = If(candidate.SourceFilePath, "").Trim()
        artifact.Description = If(candidate.Description, "").Trim()
        artifact.UserRequest = If(candidate.UserRequest, "").Trim()
        artifact.Sql = If(selectedSql, "").Trim()
        artifact.FinishedReportDescription = If(candidate.FinishedReportDescription, "").Trim()
        artifact.FinishedReportXml = If(candidate.FinishedReportXml, "").Trim()
        artifact.VisualizeDescription = If(candidate.VisualizeDescription, "").Trim()
        artifact.VisualizeXml = If(candidate.VisualizeXml, "").Trim()
        artifact.EmbeddedExpressions = ConnectionKnowledgeStore.CloneEmbeddedExpressions(candidate.EmbeddedExpressions)
        artifact.StoredParameterNames = ConnectionKnowledgeStore.CloneKnowledgeParameters(candidate.Parameters) _
            .Select(Function(parameter) NormalizeParameterName(parameter?.Name)) _
            .Where(Function(name) Not String.IsNullOrWhiteSpace(name)) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .OrderBy(Function(name) name, StringComparer.OrdinalIgnoreCase) _
            .ToList()
        artifact.UpdatedAtUtc = DateTime.UtcNow
    End Sub

    ''' <summary>
    ''' Fully resets the artifact: required parameter names are derived from the trimmed current
    ''' SQL, resolved values start empty and no run is pending.
    ''' </summary>
    Private Shared Sub SeedActiveQueryArtifact(artifact As ReportBuilderActiveQueryArtifact,
                                               sourceKind As String,
                                               sourceId As String,
                                               sourceName As String,
                                               baseSql As String,
                                               currentSql As String,
                                               disposition As String)
        If artifact Is Nothing Then
            Return
        End If

        artifact.SourceKind = If(sourceKind, "").Trim()
        artifact.SourceId = If(sourceId, "").Trim()
        artifact.SourceName = If(sourceName, "").Trim()
        artifact.BaseSql = If(baseSql, "").Trim()
        artifact.CurrentSql = If(currentSql, "").Trim()
        artifact.RequiredParameterNames = ExtractParameterPlaceholderNames(artifact.CurrentSql)
        artifact.ResolvedParameterValues = New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        artifact.PendingRunRequested = False
        artifact.LastDisposition = If(disposition, "").Trim()
        artifact.UpdatedAtUtc = DateTime.UtcNow
    End Sub

    Private Shared Function ExtractParameterPlaceholderNames(sql As String) As List(Of String)
        Dim names As New List(Of String)()
        ' Matches a name between two '?' that starts with a letter and continues with letters,
        ' digits or underscores. Names keep the order of their first appearance and case-only
        ' duplicates are skipped, e.g. "?Start_Date? .. ?x1? .. ?start_date?" gives ["Start_Date",
        ' "x1"], while "?1a?" is not matched.
        For Each match As Match In Regex.Matches(If(sql, ""), "\?([A-Za-z][A-Za-z0-9_]*)\?")
            Dim name = match.Groups(1).Value.Trim()
            If String.IsNullOrWhiteSpace(name) OrElse names.Contains(name, StringComparer.OrdinalIgnoreCase) Then
                Continue For
            End If

            names.Add(name)
        Next

        Return names
    End Function

    ''' <summary>
    ''' Whitespace is trimmed first, then every leading and trailing '?', so " ??Year? " becomes
    ''' "Year".
    ''' </summary>
    Private Shared Function NormalizeParameterName(value As String) As String
        Return If(value, "").Trim().Trim("?"c)
    End Function

    ''' <summary>
    ''' Keys are trimmed and blank keys are skipped; keys that collide after trimming keep the later
    ''' entry. Values drop blanks, are trimmed and are de-duplicated case-insensitively, and a null
    ''' list becomes empty: {" Region ": ["North", " north ", ""]} gives {"Region": ["North"]}.
    ''' </summary>
    Private Shared Function CloneParameterValues(values As IDictionary(Of String, List(Of String))) As Dictionary(Of String, List(Of String))
        Dim result As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        If values Is Nothing Then
            Return result
        End If

        For Each pair In values
            Dim name = If(pair.Key, "").Trim()
            If String.IsNullOrWhiteSpace(name) Then
                Continue For
            End If

            result(name) = If(pair.Value, New List(Of String)()) _
                .Where(Function(item) Not String.IsNullOrWhiteSpace(item)) _
                .Select(Function(item) item.Trim()) _
                .Distinct(StringComparer.OrdinalIgnoreCase) _
                .ToList()
        Next

        Return result
    End Function

#End Region

#Region "SQL comparison helpers"

    ''' <summary>
    ''' Tries the store's normalised signatures first, then a looser comparison that also ignores
    ''' spacing around "||".
    ''' </summary>
    Private Shared Function SqlSignaturesMatch(leftSql As String, rightSql As String) As Boolean
        Dim leftSignature = ConnectionKnowledgeStore.NormalizeExampleSqlSignature(leftSql)
        Dim rightSignature = ConnectionKnowledgeStore.NormalizeExampleSqlSignature(rightSql)
        If String.Equals(leftSignature, rightSignature, StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        Return String.Equals(
            NormalizeRetrievedSqlComparisonSignature(leftSignature),
            NormalizeRetrievedSqlComparisonSignature(rightSignature),
            StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function NormalizeRetrievedSqlComparisonSignature(signature As String) As String
        Dim normalized = If(signature, "").Trim()
        If String.IsNullOrWhiteSpace(normalized) Then
            Return ""
        End If

        ' Removes whitespace around each concatenation operator, so "a || b" and "a||b" compare
        ' equal.
        Return Regex.Replace(normalized, "\s*\|\|\s*", "||")
    End Function

#End Region

#Region "SQL alias and identifier helpers"

    ''' <summary>
    ''' Maps each table after FROM or JOIN to its alias. A table name can be bracketed or plain and
    ''' can have up to four dotted parts. The first alias seen for a table is kept, keywords such as
    ''' WHERE or ON are rejected as aliases, and an alias followed by '.' is not taken. For example,
    ''' "FROM dbo.Orders o JOIN Customers AS c ON" gives {"dbo.Orders": "o", "Customers": "c"}. Keys
    ''' keep their spacing as written, so "dbo . Orders" is a different key.
    ''' </summary>
    Private Shared Function BuildSqlAliasMap(sql As String) As Dictionary(Of String, String)
        Dim aliasMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If String.IsNullOrWhiteSpace(sql) Then
            Return aliasMap
        End If

        Dim pattern = "\b(?:FROM|JOIN)\s+(?<table>(?:\[[^\]]+\]|[A-Za-z_][A-Za-z0-9_$#]*)(?:\s*\.\s*(?:\[[^\]]+\]|[A-Za-z_][A-Za-z0-9_$#]*)){0,3})\s+(?:AS\s+)?(?!JOIN\b)(?<alias>\[[^\]]+\]|[A-Za-z_][A-Za-z0-9_$#]*)(?!\s*\.)"
        For Each match As Match In Regex.Matches(sql, pattern, RegexOptions.IgnoreCase)
            If Not match.Success Then
                Continue For
            End If

            Dim tableName = If(match.Groups("table").Value, "").Trim()
            Dim aliasName = If(match.Groups("alias").Value, "").Trim()
            If String.IsNullOrWhiteSpace(tableName) OrElse
               String.IsNullOrWhiteSpace(aliasName) OrElse
               IsSqlAliasKeyword(aliasName) OrElse
               aliasMap.ContainsKey(tableName) Then
                Continue For
            End If

            aliasMap.Add(tableName, aliasName)
        Next

        Return aliasMap
    End Function

    ''' <summary>
    ''' Splits on dots, escapes each part and rejoins it with optional whitespace around the dots,
    ''' so "dbo . Orders" gives a pattern that matches both "dbo.Orders" and "dbo . Orders"; a blank
    ''' identifier gives "".
    ''' </summary>
    Private Shared Function BuildSqlIdentifierReferencePattern(identifier As String) As String
        Dim normalizedIdentifier = If(identifier, "").Trim()
        If String.IsNullOrWhiteSpace(normalizedIdentifier) Then
            Return ""
        End If

        Dim parts = Regex.Split(normalizedIdentifier, "\s*\.\s*") _
            .Where(Function(part) Not String.IsNullOrWhiteSpace(part)) _
            .Select(Function(part) Regex.Escape(part.Trim())) _
            .ToList()
        If parts.Count = 0 Then
            Return ""
        End If

        Return String.Join("\s*\.\s*", parts)
    End Function

    Private Shared Function IsSqlAliasKeyword(value As String) As Boolean
        ' Brackets are stripped before the comparison, so "[Where]" is also treated as a keyword.
        Select Case If(value, "").Trim("["c, "]"c).ToUpperInvariant()
            Case "AS", "ON", "INNER", "LEFT", "RIGHT", "FULL", "CROSS", "OUTER", "JOIN", "WHERE",
                 "GROUP", "ORDER", "HAVING", "UNION"
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Shared Function EscapeSqlBracketIdentifier(value As String) As String
        ' Doubles each closing bracket so the value can sit inside [ ], e.g. "a]b" becomes "a]]b".
        Return If(value, "").Replace("]", "]]")
    End Function

    Private Function NormalizeSearchText(value As String) As String
        ' Without a callback, the text is only trimmed, with null turned into "".
        If _callbacks.NormalizeSearchText Is Nothing Then
            Return If(value, "").Trim()
        End If

        Return _callbacks.NormalizeSearchText.Invoke(value)
    End Function

    Private Function ExtractReferenceNumbers(context As ReportBuilderRequestContext) As List(Of Integer)
        ' Without a callback, an empty list is returned rather than Nothing.
        If _callbacks.ExtractReferenceNumbers Is Nothing Then
            Return New List(Of Integer)()
        End If

        Return _callbacks.ExtractReferenceNumbers.Invoke(context)
    End Function

#End Region

End Class
