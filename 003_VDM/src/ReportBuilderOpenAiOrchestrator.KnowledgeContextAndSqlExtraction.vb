' Covers several jobs for the report-builder orchestrator. It builds the request text for an
' assistant-offered revision that is still pending. It records SQL that the model returned into
' the active knowledge-derived artifact, the working context and the chat registry entry. It
' registers stored report parameters for a chat, and it reads the reply text out of a response
' JSON object. It pulls read-only SQL out of free-form user messages and finds earlier user or
' assistant turns in the chat history. Most other members pass their arguments unchanged to the
' rendering, selection, SQL-shape, scoring and parameter services, so any change in behaviour for
' those belongs in the service.
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions

Partial Friend NotInheritable Class ReportBuilderOpenAiOrchestrator

    ''' <summary>
    ''' Builds the effective request as paragraphs separated by a blank line: a fixed instruction
    ''' first, then the prior request summary and the offered revision text, each only when it isn't
    ''' blank. For example, a summary of "sales by region" with an empty contract answer gives the
    ''' instruction paragraph followed by "Prior user request or concern: sales by region".
    ''' </summary>
    Private Shared Function BuildPendingAssistantOfferEffectiveRequest(
        context As ReportBuilderRequestContext,
        contract As ReportBuilderAssistantPayload) As String

        Dim summary = NormalizeSummary(context.EffectiveUserRequest, context.LatestUserMessage)
        ' The contract may be Nothing, and so may its answer; both collapse to an empty string, so
        ' the offer paragraph is simply left out.
        Dim offerSummary = If(contract?.answer, "").Trim()
        Dim parts As New List(Of String) From {
            "Apply the pending assistant-offered revision to the current SQL."
        }

        If Not String.IsNullOrWhiteSpace(summary) Then
            parts.Add($"Prior user request or concern: {summary}")
        End If

        If Not String.IsNullOrWhiteSpace(offerSummary) Then
            parts.Add($"Assistant-offered revision details: {offerSummary}")
        End If

        Return String.Join(vbCrLf & vbCrLf, parts).Trim()
    End Function

    ''' <summary>
    ''' Copies the SQL from the model's contract into every place that holds the current query, but
    ''' only when that query is tied to reused knowledge. Reused knowledge means an active
    ''' saved-example artifact, or an opened report whose source starts with a saved-example or
    ''' successful-query prefix. Blank SQL, or a missing context or contract, leaves all of that
    ''' state untouched.
    ''' </summary>
    Private Shared Sub TrackActiveQueryArtifactFromContract(
        context As ReportBuilderRequestContext,
        contract As ReportBuilderAssistantPayload)

        If context Is Nothing OrElse contract Is Nothing Then Return
        Dim sqlCandidate = If(contract.sql, "").Trim()
        If String.IsNullOrWhiteSpace(sqlCandidate) Then Return

        Dim currentOpenedReportSqlSource = If(context.CurrentOpenedReportSqlSource, "").Trim()
        Dim savedExampleIntentSource = currentOpenedReportSqlSource.StartsWith("saved-example:", StringComparison.OrdinalIgnoreCase)
        ' Both the colon and the underscore spellings of the successful-query prefix are accepted,
        ' and the comparison ignores case.
        Dim successfulQueryIntentSource =
            currentOpenedReportSqlSource.StartsWith("successful-query:", StringComparison.OrdinalIgnoreCase) OrElse
            currentOpenedReportSqlSource.StartsWith("successful_query:", StringComparison.OrdinalIgnoreCase)
        ' SQL that has none of these three origins returns here, so it never reaches the artifact,
        ' the working context or the registry.
        If Not ReportBuilderRetrievedSavedExampleService.IsActiveSavedExampleDerivedArtifact(context) AndAlso
           Not savedExampleIntentSource AndAlso
           Not successfulQueryIntentSource Then
            Return
        End If

        Dim disposition = If(contract.sqlDisposition, "").Trim()
        ' An empty disposition is treated as "apply", which also causes LastAppliedSql to be
        ' updated below.
        If String.IsNullOrWhiteSpace(disposition) Then disposition = "apply"
        ReportBuilderRetrievedSavedExampleService.UpdateActiveQueryArtifactSql(
            context,
            sqlCandidate,
            disposition,
            False,
            Nothing)
        ' OpenedReportSql and LastGeneratedSql take the candidate whatever the disposition is;
        ' LastAppliedSql changes only for "apply". So a disposition such as "preview" leaves the
        ' last applied SQL where it was.
        If context.WorkingContext?.CurrentSqlState IsNot Nothing Then
            context.WorkingContext.CurrentSqlState.OpenedReportSql = sqlCandidate
            context.WorkingContext.CurrentSqlState.LastGeneratedSql = sqlCandidate
            If String.Equals(disposition, "apply", StringComparison.OrdinalIgnoreCase) Then
                context.WorkingContext.CurrentSqlState.LastAppliedSql = sqlCandidate
            End If
            context.WorkingContext.CurrentSqlState.UpdatedAtUtc = DateTime.UtcNow
        End If
        ' This runs even when WorkingContext or its CurrentSqlState is Nothing; in that case none
        ' of the SQL fields above were set.
        PersistWorkingContext(context)

        If Not String.IsNullOrWhiteSpace(context.ChatId) Then
            Dim chatContext As BuilderChatContext = Nothing
            ' The registry entry is changed only when one exists for this chat. Its query source
            ' is filled only while it is blank, so a source recorded earlier is never overwritten
            ' here.
            If BuilderChatContextRegistry.TryGet(context.ChatId, chatContext) AndAlso chatContext IsNot Nothing Then
                chatContext.CurrentReportQuerySql = sqlCandidate
                If String.IsNullOrWhiteSpace(chatContext.CurrentReportQuerySqlSource) AndAlso
                   Not String.IsNullOrWhiteSpace(context.CurrentOpenedReportSqlSource) Then
                    chatContext.CurrentReportQuerySqlSource = context.CurrentOpenedReportSqlSource
                End If
                chatContext.LastGeneratedSql = sqlCandidate
                chatContext.WorkingContext = context.WorkingContext
                ' The modified entry is written back through Upsert after all its fields are set.
                BuilderChatContextRegistry.Upsert(chatContext)
            End If
        End If
    End Sub

    ''' <summary>
    ''' These parameter helpers pass their arguments straight to VdmParameters, so placeholder
    ''' extraction, normalisation and value substitution all live there.
    ''' </summary>
    Private Shared Function ExtractVdmParameterPlaceholders(sql As String) As List(Of String)
        Return VdmParameters.ExtractParameterPlaceholders(sql)
    End Function

    Private Shared Function NormalizeVdmParameterValues(values As IEnumerable(Of VdmParameterValuePayload)) As List(Of VdmParameterValuePayload)
        Return VdmParameters.NormalizeParameterValues(values)
    End Function

    Private Shared Function ApplySuppliedVdmParameterValues(context As ReportBuilderRequestContext, sql As String) As String
        Return VdmParameters.ApplySuppliedValues(context, sql)
    End Function

    ''' <summary>
    ''' Returns False without registering anything when the context, the chat id or the SQL is
    ''' missing, or when there are no stored parameters. Otherwise it registers one bundle for the
    ''' chat and returns the result of TryApply.
    ''' </summary>
    Private Shared Function ApplyStoredReportParameters(
        context As ReportBuilderRequestContext,
        parameters As IEnumerable(Of ViewParameter),
        sql As String,
        Optional variableFilters As IEnumerable(Of VDMVariableFilter) = Nothing) As Boolean

        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) OrElse String.IsNullOrWhiteSpace(sql) Then
            Return False
        End If

        Dim storedParameters = ConnectionKnowledgeStore.CloneKnowledgeParameters(parameters)
        Dim storedVariableFilters = ConnectionKnowledgeStore.CloneKnowledgeVariableFilters(variableFilters)
        ' A bundle that has variable filters but no parameters stops here, before the log event is
        ' written.
        If storedParameters.Count = 0 Then
            Return False
        End If

        ' PreserveExactParameters is always True for bundles built here.
        Dim applied = ReportBuilderStoredParameterApplyRegistry.TryApply(
            context.ChatId,
            New ReportBuilderStoredParameterBundle() With {
                .Parameters = storedParameters,
                .VariableFilters = storedVariableFilters,
                .PreserveExactParameters = True
            })
        ' Only a successful apply marks the context as having enabled parameters and merges their
        ' names in; a failed apply leaves the existing names untouched.
        If applied Then
            context.OpenedReportHasEnabledParameters = True
            context.OpenedReportEnabledParameterNames =
                MergeStoredParameterNames(context.OpenedReportEnabledParameterNames, storedParameters)
        End If
        ' The event is logged whether or not the apply succeeded. It records the counts from the
        ' lists returned above and the placeholders found in the SQL.
        BridgitChatLogger.LogEvent(
            context.ChatId,
            "reportbuilder.stored_parameters_apply",
            New With {
                .Applied = applied,
                .ParameterCount = storedParameters.Count,
                .VariableFilterCount = storedVariableFilters.Count,
                .ParameterTokens = ExtractVdmParameterPlaceholders(sql)
            },
            context.ConnectionName,
            BridgitChatType.ReportBuilder.ToString())
        Return applied
    End Function

    ''' <summary>
    ''' Trims whitespace first and then any '?' at either end. "  ?Start?  " becomes "Start", but "?
    ''' Start ?" becomes " Start " because the inner spaces are left in place.
    ''' </summary>
    Private Shared Function NormalizeStoredParameterName(value As String) As String
        Return If(value, "").Trim().Trim("?"c)
    End Function

    ''' <summary>
    ''' Returns bracketed names, as in "?Name?". Existing names come first, followed by the names of
    ''' enabled parameters. Duplicates are compared on the normalised form without regard to case,
    ''' and the first spelling seen is kept. For example, existing {"start"} with parameters Start
    ''' (enabled), End (disabled) and Region (enabled) gives {"?start?", "?Region?"}.
    ''' </summary>
    Private Shared Function MergeStoredParameterNames(
        existingNames As IEnumerable(Of String),
        parameters As IEnumerable(Of ViewParameter)) As List(Of String)

        Dim merged As New List(Of String)()
        ' A Nothing list of existing names is treated as empty, and so is a Nothing parameter list
        ' below.
        For Each existingName In If(existingNames, Enumerable.Empty(Of String))
            Dim normalized = NormalizeStoredParameterName(existingName)
            If String.IsNullOrWhiteSpace(normalized) OrElse
               merged.Any(Function(item) String.Equals(NormalizeStoredParameterName(item), normalized, StringComparison.OrdinalIgnoreCase)) Then
                Continue For
            End If
            merged.Add("?" & normalized & "?")
        Next

        For Each parameter In If(parameters, Enumerable.Empty(Of ViewParameter))
            ' Disabled parameters and Nothing entries add no names.
            If parameter Is Nothing OrElse Not parameter.Enabled Then
                Continue For
            End If
            Dim normalized = NormalizeStoredParameterName(parameter.Name)
            If String.IsNullOrWhiteSpace(normalized) OrElse
               merged.Any(Function(item) String.Equals(NormalizeStoredParameterName(item), normalized, StringComparison.OrdinalIgnoreCase)) Then
                Continue For
            End If
            merged.Add("?" & normalized & "?")
        Next

        Return merged
    End Function

    Private Shared Function BuildVdmParameterValueRequest(parameters As IReadOnlyList(Of String), Optional actionText As String = "apply this query") As String
        Return VdmParameters.BuildValueRequest(parameters, actionText)
    End Function

    Private Shared Function PreserveRepairVdmDateTokens(context As ReportBuilderRequestContext, repairedSql As String) As String
        Return VdmParameters.PreserveRepairDateTokens(context, repairedSql)
    End Function

    Private Shared Function ExtractVdmAdvancedQueryDateTokens(sql As String) As List(Of String)
        Return VdmParameters.ExtractAdvancedQueryDateTokens(sql)
    End Function

    Private Shared Function PreserveRepairParameterValues(context As ReportBuilderRequestContext, repairedSql As String) As String
        Return VdmParameters.PreserveRepairParameterValues(context, repairedSql)
    End Function

    ''' <summary>
    ''' Blanks LastSuccessfulQueryId on the chat's registry entry. A blank chat id, or a chat with
    ''' no entry, changes nothing.
    ''' </summary>
    Private Shared Sub ClearSavedQueryFeedbackContext(chatId As String)
        If String.IsNullOrWhiteSpace(chatId) Then
            Return
        End If

        Dim chatContext As BuilderChatContext = Nothing
        If BuilderChatContextRegistry.TryGet(chatId, chatContext) AndAlso chatContext IsNot Nothing Then
            chatContext.LastSuccessfulQueryId = ""
            BuilderChatContextRegistry.Upsert(chatContext)
        End If
    End Sub

    ''' <summary>
    ''' Returns the reply text trimmed. A non-blank top-level "output_text" is used first. Otherwise
    ''' the first non-blank "text" found by walking output items and then their content entries in
    ''' order is returned. For example, content entries with text "  " and then "Hi" give "Hi".
    ''' </summary>
    Private Shared Function ExtractOutputText(json As JsonObject) As String
        If json Is Nothing Then
            Return ""
        End If

        Dim topLevel = GetStringValue(json, "output_text")
        If Not String.IsNullOrWhiteSpace(topLevel) Then
            Return topLevel.Trim()
        End If

        ' The JsonObject indexer gives Nothing for a missing property, so a missing "output" and a
        ' non-array "output" both return an empty string.
        Dim output = TryCast(json("output"), JsonArray)
        If output Is Nothing Then
            Return ""
        End If

        ' Output items and content entries that aren't JSON objects, or that have no content
        ' array, are skipped rather than ending the search.
        For Each itemNode In output
            Dim item = TryCast(itemNode, JsonObject)
            If item Is Nothing Then
                Continue For
            End If

            Dim contentArray = TryCast(item("content"), JsonArray)
            If contentArray Is Nothing Then
                Continue For
            End If

            For Each contentNode In contentArray
                Dim contentObject = TryCast(contentNode, JsonObject)
                If contentObject Is Nothing Then
                    Continue For
                End If

                Dim text = GetStringValue(contentObject, "text")
                If Not String.IsNullOrWhiteSpace(text) Then
                    Return text.Trim()
                End If
            Next
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Returns an empty string when the property is missing, or when its value isn't a JSON string.
    ''' In the second case GetValue(Of String) throws, and the exception is caught.
    ''' </summary>
    Private Shared Function GetStringValue(json As JsonObject, propertyName As String) As String
        If json Is Nothing OrElse json(propertyName) Is Nothing Then
            Return ""
        End If

        Try
            Return json(propertyName).GetValue(Of String)()
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Replaces a Nothing payload with a new instance. It then uses reflection to pass a string
    ''' property named clarificationQuestion, readable and writable, through
    ''' NormalizeAgentClarificationQuestion. Payloads without such a property come back unchanged,
    ''' and any exception during that step is swallowed.
    ''' </summary>
    Private Shared Function EnsurePayload(Of TPayload As New)(payload As TPayload) As TPayload
        If payload Is Nothing Then
            payload = New TPayload()
        End If
        Try
            Dim prop = payload.GetType().GetProperty("clarificationQuestion")
            If prop Is Nothing OrElse Not prop.CanRead OrElse Not prop.CanWrite OrElse
               prop.PropertyType IsNot GetType(String) Then
                Return payload
            End If
            Dim current = TryCast(prop.GetValue(payload), String)
            Dim normalized = NormalizeAgentClarificationQuestion(current)
            prop.SetValue(payload, normalized)
        Catch
        End Try
        Return payload
    End Function

    ''' <summary>
    ''' From here to GetDirectReuseTokens each member only forwards its arguments to a knowledge
    ''' rendering, selection, SQL-shape or scoring service, and returns that service's result as is.
    ''' </summary>
    Private Shared Function BuildProfileGuidanceContext(profile As ConnectionKnowledgeProfile) As String
        Return ReportBuilderKnowledgeContextRenderingService.BuildProfileGuidanceContext(profile)
    End Function

    Private Shared Function BuildJoinRuleContext(rules As IEnumerable(Of KnowledgeJoinRule)) As String
        Return ReportBuilderKnowledgeContextRenderingService.BuildJoinRuleContext(rules)
    End Function

    Private Shared Function BuildSelectedJoinRuleContext(rules As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeJoinRule))) As String
        Return ReportBuilderKnowledgeContextRenderingService.BuildSelectedJoinRuleContext(rules)
    End Function

    Private Shared Function BuildExplicitExampleContext(
        examples As IEnumerable(Of KnowledgeExampleReport),
        layoutScope As ReportBuilderImportedLayoutScope,
        Optional renderMode As ReportBuilderExampleRenderMode = ReportBuilderExampleRenderMode.GuidanceCompact) As String

        Return ExampleContextRendering.BuildExplicitContext(examples, layoutScope, renderMode)
    End Function

    ''' <summary>
    ''' Example choice and the checks on direct reuse of templates and successful queries live in
    ''' DirectKnowledgeReuseSelection.
    ''' </summary>
    Private Shared Function SelectRelevantExamples(context As ReportBuilderRequestContext) As ReportBuilderExampleSelection
        Return DirectKnowledgeReuseSelection.SelectRelevantExamples(context)
    End Function

    Private Shared Function SelectDirectReusableExampleTemplate(
        examples As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport)),
        latestUserMessage As String) As KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport)

        Return DirectKnowledgeReuseSelection.SelectDirectReusableExampleTemplate(examples, latestUserMessage)
    End Function

    Private Shared Function SelectAuthoritativeSuccessfulQuery(queries As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery)), latestUserMessage As String) As KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery)
        Return DirectKnowledgeReuseSelection.SelectAuthoritativeSuccessfulQuery(queries, latestUserMessage)
    End Function

    Private Shared Function AreSqlFiltersGroundedForDirectReuse(
        context As ReportBuilderRequestContext,
        sql As String) As Boolean

        Return DirectKnowledgeReuseSelection.AreSqlFiltersGroundedForDirectReuse(context, sql)
    End Function

    ''' <summary>
    ''' Clause and table-sequence extraction from SQL text is done by ReportBuilderSqlShapeService.
    ''' </summary>
    Private Shared Function ExtractTopLevelWhereClause(sql As String) As String
        Return ReportBuilderSqlShapeService.ExtractTopLevelWhereClause(sql)
    End Function

    Private Shared Function BuildSuccessfulQueryContext(queries As IEnumerable(Of KnowledgeSuccessfulQuery), selectionSeed As String) As String
        Return SuccessfulQueryContextRendering.BuildContext(queries, selectionSeed)
    End Function

    Private Shared Function BuildSelectedSuccessfulQueryContext(queries As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery))) As String
        Return SuccessfulQueryContextRendering.BuildSelectedContext(queries)
    End Function

    Private Shared Function BuildSelectedSuccessfulQuerySummaryContext(queries As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery))) As String
        Return SuccessfulQueryContextRendering.BuildSelectedSummaryContext(queries)
    End Function

    Private Shared Function BuildSelectedJoinSkeletonSupportContext(queries As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery))) As String
        Return SuccessfulQueryContextRendering.BuildSelectedJoinSkeletonSupportContext(queries)
    End Function

    Private Shared Function ExtractJoinSkeletonTables(signature As String) As List(Of String)
        Return ReportBuilderSqlShapeService.ExtractJoinSkeletonTables(signature)
    End Function

    Private Shared Function ExtractJoinSkeletonJoins(signature As String) As List(Of String)
        Return ReportBuilderSqlShapeService.ExtractJoinSkeletonJoins(signature)
    End Function

    Private Shared Function BuildSelectedRepairLessonContext(lessons As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeRepairLesson))) As String
        Return ReportBuilderKnowledgeContextRenderingService.BuildSelectedRepairLessonContext(lessons)
    End Function

    Private Shared Function BuildSuccessfulQueryDescription(query As KnowledgeSuccessfulQuery) As String
        Return ReportBuilderKnowledgeContextRenderingService.BuildSuccessfulQueryDescription(query)
    End Function

    Private Shared Function BuildResultColumnsSummary(columns As IEnumerable(Of String)) As String
        Return ReportBuilderKnowledgeContextRenderingService.BuildResultColumnsSummary(columns)
    End Function

    Private Shared Function BuildSuccessfulQueryShapeSignature(query As KnowledgeSuccessfulQuery) As String
        Return ReportBuilderKnowledgeContextRenderingService.BuildSuccessfulQueryShapeSignature(query)
    End Function

    Private Shared Function ExtractSqlTableSequence(sql As String) As List(Of String)
        Return ReportBuilderSqlShapeService.ExtractSqlTableSequence(sql)
    End Function

    Private Shared Function ExtractTopLevelSqlTableSequence(sql As String) As List(Of String)
        Return ReportBuilderSqlShapeService.ExtractTopLevelSqlTableSequence(sql)
    End Function

    Private Shared Function ExtractTopLevelJoinPredicates(sql As String) As List(Of String)
        Return ReportBuilderSqlShapeService.ExtractTopLevelJoinPredicates(sql)
    End Function

    Private Shared Function IsTopLevelSqlIndex(sql As String, targetIndex As Integer) As Boolean
        Return ReportBuilderSqlShapeService.IsTopLevelSqlIndex(sql, targetIndex)
    End Function

    Private Shared Function ExtractTopLevelOrderByClause(sql As String) As String
        Return ReportBuilderSqlShapeService.ExtractTopLevelOrderByClause(sql)
    End Function

    Private Shared Function BuildSqlPreview(sql As String, maxLength As Integer) As String
        Return ReportBuilderKnowledgeContextRenderingService.BuildSqlPreview(sql, maxLength)
    End Function

    Private Shared Function TrimForPrompt(text As String, maxLength As Integer) As String
        Return ReportBuilderKnowledgeContextRenderingService.TrimForPrompt(text, maxLength)
    End Function

    Private Shared Function BuildMemoryContext(memories As IEnumerable(Of KnowledgeUserMemory), selectionSeed As String) As String
        Return ReportBuilderKnowledgeContextRenderingService.BuildMemoryContext(memories, selectionSeed)
    End Function

    Private Shared Function BuildSelectedMemoryContext(memories As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeUserMemory))) As String
        Return ReportBuilderKnowledgeContextRenderingService.BuildSelectedMemoryContext(memories)
    End Function

    ''' <summary>
    ''' The candidate scores and the token and identifier overlap counts all come from
    ''' ReportBuilderKnowledgeTextScoringService.
    ''' </summary>
    Private Shared Function ScoreExampleCandidate(selectionSeed As String, candidate As KnowledgeExampleReport) As Integer
        Return ReportBuilderKnowledgeTextScoringService.ScoreExampleCandidate(selectionSeed, candidate)
    End Function

    Private Shared Function ScoreSuccessfulQueryCandidate(selectionSeed As String, candidate As KnowledgeSuccessfulQuery) As Integer
        Return ReportBuilderKnowledgeTextScoringService.ScoreSuccessfulQueryCandidate(selectionSeed, candidate)
    End Function

    Private Shared Function ScoreMemoryCandidate(selectionSeed As String, candidate As KnowledgeUserMemory) As Integer
        Return ReportBuilderKnowledgeTextScoringService.ScoreMemoryCandidate(selectionSeed, candidate)
    End Function

    Private Shared Function ScoreKnowledgeCandidate(selectionSeed As String, candidateText As String) As Integer
        Return ReportBuilderKnowledgeTextScoringService.ScoreKnowledgeCandidate(selectionSeed, candidateText)
    End Function

    Private Shared Function CountTokenOverlap(leftText As String, rightText As String, minimumLength As Integer) As Integer
        Return ReportBuilderKnowledgeTextScoringService.CountTokenOverlap(leftText, rightText, minimumLength)
    End Function

    Private Shared Function CountIdentifierOverlap(leftText As String, rightText As String) As Integer
        Return ReportBuilderKnowledgeTextScoringService.CountIdentifierOverlap(leftText, rightText)
    End Function

    Private Shared Function ExtractScoringTokens(text As String, minimumLength As Integer) As HashSet(Of String)
        Return ReportBuilderKnowledgeTextScoringService.ExtractScoringTokens(text, minimumLength)
    End Function

    Private Shared Function ExtractIdentifierTokens(text As String) As HashSet(Of String)
        Return ReportBuilderKnowledgeTextScoringService.ExtractIdentifierTokens(text)
    End Function

    Private Shared Function NormalizeSearchText(text As String) As String
        Return ReportBuilderKnowledgeTextScoringService.NormalizeSearchText(text)
    End Function

    Private Shared Function GetDirectReuseTokens(text As String) As HashSet(Of String)
        Return ReportBuilderKnowledgeTextScoringService.GetDirectReuseTokens(text)
    End Function

    ''' <summary>
    ''' Returns the chat's last generated SQL, trimmed, only when it passes the loose read-only
    ''' check: a leading SELECT, a CTE, or a dynamic read-only batch. No structure check is applied,
    ''' and any other case gives an empty string.
    ''' </summary>
    Private Shared Function ResolveExistingConversationSql(context As ReportBuilderRequestContext) As String
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then
            Return ""
        End If

        Dim chatContext As BuilderChatContext = Nothing
        If BuilderChatContextRegistry.TryGet(context.ChatId, chatContext) AndAlso
           chatContext IsNot Nothing AndAlso
           LooksLikeReadOnlySql(chatContext.LastGeneratedSql) Then
            Return chatContext.LastGeneratedSql.Trim()
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Tries its sources in a fixed order and returns the first that qualifies: the whole message,
    ''' then each fenced match in turn, then the first line-started match, then the first inline
    ''' match. A fenced match has to pass only the read-only prefix check, but the whole message and
    ''' the last two matches must also pass the structure check.
    ''' </summary>
    Friend Shared Function ExtractReadOnlySqlFromMessage(text As String) As String
        If String.IsNullOrWhiteSpace(text) Then
            Return ""
        End If

        ' Text that matches the error-log patterns returns empty before any SQL search, so an
        ' error report that quotes a SELECT does not yield that SELECT.
        If LooksLikeRuntimeErrorLogMessage(text) Then
            Return ""
        End If

        ' Because "SELECT 1" has no FROM, INFORMATION_SCHEMA or VALUES it fails the structure
        ' check here. Inside a fenced match the same text would still be returned.
        If LooksLikeReadOnlySql(text) AndAlso HasReadOnlySqlStructure(text) Then
            Return text.Trim()
        End If

        For Each fencedMatch As Match In FencedSqlPattern.Matches(text)
            Dim candidate = NormalizeEmbeddedSqlCandidate(fencedMatch.Groups("sql").Value, requireStructure:=False)
            If Not String.IsNullOrWhiteSpace(candidate) Then
                Return candidate
            End If
        Next

        ' Only the first line-started match is tried; if it fails to qualify, the search goes on
        ' to the inline pattern.
        Dim lineStartedMatch = LineStartedSqlPattern.Match(text)
        If lineStartedMatch.Success Then
            Dim lineStartedSql = NormalizeEmbeddedSqlCandidate(lineStartedMatch.Groups("sql").Value, requireStructure:=True)
            If Not String.IsNullOrWhiteSpace(lineStartedSql) Then
                Return lineStartedSql
            End If
        End If

        Dim inlineMatch = InlineSqlPattern.Match(text)
        If inlineMatch.Success Then
            Dim inlineSql = NormalizeEmbeddedSqlCandidate(inlineMatch.Groups("sql").Value, requireStructure:=True)
            If Not String.IsNullOrWhiteSpace(inlineSql) Then
                Return inlineSql
            End If
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Trims the candidate and cuts it just after the first semicolon, keeping the semicolon. The
    ''' result must pass the read-only prefix check, and the structure check as well when one is
    ''' required. For example, "SELECT a FROM t; SELECT b FROM u" becomes "SELECT a FROM t;".
    ''' </summary>
    Private Shared Function NormalizeEmbeddedSqlCandidate(candidate As String, requireStructure As Boolean) As String
        Dim cleaned = If(candidate, "").Trim()
        If String.IsNullOrWhiteSpace(cleaned) Then
            Return ""
        End If

        Dim semicolonIndex = cleaned.IndexOf(";"c)
        If semicolonIndex >= 0 Then
            cleaned = cleaned.Substring(0, semicolonIndex + 1).Trim()
        End If

        If Not LooksLikeReadOnlySql(cleaned) Then
            Return ""
        End If

        If requireStructure AndAlso Not HasReadOnlySqlStructure(cleaned) Then
            Return ""
        End If

        Return cleaned
    End Function

    ''' <summary>
    ''' Flags text that starts with "Error" or "Message Error", starts with "[SQLCODE:", or contains
    ''' "SQLCODE: &lt;n&gt;", "Error searching view", "[Location: &lt;Prepare&gt;]" or "[%msg:
    ''' &lt;". Case is ignored throughout.
    ''' </summary>
    Friend Shared Function LooksLikeRuntimeErrorLogMessage(text As String) As Boolean
        Dim normalized = If(text, "").Trim()
        If String.IsNullOrWhiteSpace(normalized) Then
            Return False
        End If

        Return Regex.IsMatch(
            normalized,
            "^(?:Message\s*)?Error\b|^\[SQLCODE:|\bSQLCODE:\s*<[-0-9]+>|\bError\s+searching\s+view\b|\[Location:\s*<Prepare>\]|\[%msg:\s*<",
            RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Only leading whitespace is trimmed. The \b means "select * from t" passes but "SELECTION"
    ''' does not; otherwise the text must be a CTE or a batch that the safety service accepts as a
    ''' dynamic read-only batch.
    ''' </summary>
    Private Shared Function LooksLikeReadOnlySql(text As String) As Boolean
        Dim normalized = If(text, "").TrimStart()
        If String.IsNullOrWhiteSpace(normalized) Then
            Return False
        End If

        If Regex.IsMatch(normalized, "^SELECT\b", RegexOptions.IgnoreCase) Then
            Return True
        End If

        If IsCteSql(normalized) Then
            Return True
        End If

        Return ReportBuilderSqlSafetyService.IsSqlServerDynamicReadOnlyBatch(normalized)
    End Function

    ''' <summary>
    ''' Returns an empty string when there is no context or connection name, when the lookup throws,
    ''' or when it yields no provider info.
    ''' </summary>
    Private Shared Function ResolveProviderKind(context As ReportBuilderRequestContext) As String
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ConnectionName) Then
            Return ""
        End If

        Try
            Dim info = ReportBuilderProviderMetadataService.ResolveProviderInfo(context.ConnectionName)
            Return If(info?.ProviderKind, "").Trim()
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' SELECT text must contain FROM, INFORMATION_SCHEMA or VALUES as a word and must also have a
    ''' plausible read-only shape. CTE text needs only the plausible shape. Anything else returns
    ''' False here, including dynamic batches that LooksLikeReadOnlySql accepts.
    ''' </summary>
    Private Shared Function HasReadOnlySqlStructure(text As String) As Boolean
        Dim normalized = If(text, "").Trim()
        If String.IsNullOrWhiteSpace(normalized) Then
            Return False
        End If

        If Regex.IsMatch(normalized, "^SELECT\b", RegexOptions.IgnoreCase) Then
            Return Regex.IsMatch(normalized, "\b(?:FROM|INFORMATION_SCHEMA|VALUES)\b", RegexOptions.IgnoreCase) AndAlso
                ReportBuilderSqlSafetyService.HasPlausibleReadOnlySqlShape(normalized)
        End If

        If IsCteSql(normalized) Then
            Return ReportBuilderSqlSafetyService.HasPlausibleReadOnlySqlShape(normalized)
        End If

        Return False
    End Function

    ''' <summary>
    ''' A Nothing input is matched as an empty string, so it does not throw.
    ''' </summary>
    Private Shared Function IsCteSql(text As String) As Boolean
        Return CteSqlPattern.IsMatch(If(text, ""))
    End Function

    Private Shared Function BuildClarificationRecoveryGuidance(context As ReportBuilderRequestContext) As String
        Return ""
    End Function

    ''' <summary>
    ''' Scans the history from the newest entry back and returns the text of the most recent entry
    ''' that begins with exactly "Assistant: ". The prefix is compared case-sensitively, and no
    ''' match gives an empty string.
    ''' </summary>
    Private Shared Function GetPriorAssistantMessage(historyParts As IEnumerable(Of String)) As String
        If historyParts Is Nothing Then
            Return ""
        End If

        For Each part In historyParts.Reverse()
            If part.StartsWith("Assistant: ", StringComparison.Ordinal) Then
                Return part.Substring("Assistant: ".Length).Trim()
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Skips the most recent non-blank "User: " entry, then returns the newest earlier user message
    ''' that is substantive. For example, with the entries "User: sales by region", "Assistant:
    ''' ...", "User: thanks" and "User: add totals", the text "add totals" is skipped, "thanks" is
    ''' rejected, and "sales by region" is returned.
    ''' </summary>
    Private Shared Function GetPriorSubstantiveUserMessage(historyParts As IEnumerable(Of String)) As String
        If historyParts Is Nothing Then
            Return ""
        End If

        Dim skippedLatestUserMessage = False
        For Each part In historyParts.Reverse()
            If Not part.StartsWith("User: ", StringComparison.Ordinal) Then
                Continue For
            End If

            Dim content = part.Substring("User: ".Length).Trim()
            ' A blank user entry is passed over without counting as the latest message, so the
            ' entry skipped below is the newest one that has content.
            If String.IsNullOrWhiteSpace(content) Then
                Continue For
            End If
            If Not skippedLatestUserMessage Then
                skippedLatestUserMessage = True
                Continue For
            End If
            If IsSubstantiveUserMessage(content) Then
                Return content
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Lowercases the text, turns every character other than a letter, digit, whitespace or
    ''' apostrophe into a space, and collapses runs of spaces. The message counts as substantive
    ''' unless what remains is empty or is exactly one of the listed greetings or acknowledgements.
    ''' So "Thanks!!" and "ok." are rejected, but "thanks, now add totals" is kept.
    ''' </summary>
    Private Shared Function IsSubstantiveUserMessage(content As String) As Boolean
        Dim normalized = If(content, "").Trim().ToLowerInvariant()
        If String.IsNullOrWhiteSpace(normalized) Then
            Return False
        End If

        normalized = Regex.Replace(normalized, "[^\p{L}\p{N}\s']", " ")
        normalized = Regex.Replace(normalized, "\s+", " ").Trim()
        If String.IsNullOrWhiteSpace(normalized) Then
            Return False
        End If

        Return Not Regex.IsMatch(
            normalized,
            "^(?:hi|hello|hey|good morning|morning|good afternoon|good evening|thanks|thank you|ok|okay|sounds good)$",
            RegexOptions.IgnoreCase)
    End Function
End Class
