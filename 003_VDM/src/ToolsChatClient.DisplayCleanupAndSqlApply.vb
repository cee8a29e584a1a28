' Cleans up assistant reply text for display in the report builder, and decides whether SQL taken
' from an assistant response is applied and then run. The text helpers collapse whitespace, strip
' citation markers and placeholder replies, soften recommendation wording and shorten error
' messages. TryApplyReportBuilderSqlAsync gets a contract from the response, or parses one from
' its text and rebinds it to the pending draft. It then takes SQL from that contract or extracts
' it from the text, sets the report definition's schema refresh flag and awaits ReportChange. The
' decision to run compares a pending run request's revision with the latest user request revision,
' and checks ?name? placeholders against the opened report's enabled parameters. Option Compare
' Text makes the plain = string comparisons in this file case-insensitive.
Option Compare Text

Imports System.Text.RegularExpressions
Imports Microsoft.Extensions.AI

Partial Public NotInheritable Class ToolsChatClient
    Inherits DelegatingChatClient

#Region "Report Builder Response Helpers"

    ''' <summary>
    ''' Returns True only when the collapsed text contains at least one repair word and does not
    ''' open as a plain report description. For example, "The report shows totals after the join was
    ''' fixed" matches "join" and "fixed" but is still rejected by the final check.
    ''' </summary>
    Private Shared Function IsReportBuilderRepairDisplaySummaryUseful(text As String) As Boolean
        Dim normalized = Regex.Replace(If(text, ""), "\s+", " ").Trim()
        If String.IsNullOrWhiteSpace(normalized) Then
            Return False
        End If

        ' The \b boundaries match whole words only, so forms not in the list, such as "fixes" or
        ' "errors", do not count.
        Dim repairTerms = "\b(error|failed|failing|fix|fixed|repair|correct|corrected|revision|revised|validation|validated|binding|bound|alias|identifier|join|where|normalized|changed|preserved|prepared)\b"
        If Not Regex.IsMatch(normalized, repairTerms, RegexOptions.IgnoreCase) Then
            Return False
        End If

        Return Not Regex.IsMatch(normalized, "^(this|the) report (lists|shows|returns|includes)\b", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Shortens an error message for display. When it contains multi-part identifier binding
    ''' errors, only those are kept: up to three distinct ones, then a count of the rest. Five
    ''' distinct binding errors give the first three followed by " (2 more binding errors.)", and
    ''' four give " (1 more binding error.)". Any other message keeps its first two sentences,
    ''' capped at 360 characters.
    ''' </summary>
    Private Shared Function SummarizeReportBuilderDisplayError(errorText As String) As String
        Dim normalized = Regex.Replace(If(errorText, ""), "\s+", " ").Trim()
        If String.IsNullOrWhiteSpace(normalized) Then
            Return ""
        End If

        Dim bindingMatches = Regex.Matches(normalized, "The multi-part identifier ""[^""]+"" could not be bound\.", RegexOptions.IgnoreCase)
        If bindingMatches.Count > 0 Then
            ' Deduplicating case-insensitively makes a binding error repeated for the same
            ' identifier count once in both the shown list and the hidden count.
            Dim bindingFragments = bindingMatches _
                .Cast(Of Match) _
                .Select(Function(match) match.Value.Trim()) _
                .Distinct(StringComparer.OrdinalIgnoreCase) _
                .ToList()
            Dim shown = bindingFragments.Take(3).ToList()
            Dim hidden = bindingFragments.Count - shown.Count
            Dim summary = String.Join(" ", shown)
            If hidden > 0 Then
                summary &= String.Format(" ({0} more binding error{1}.)", hidden, If(hidden = 1, "", "s"))
            End If

            Return summary
        End If

        ' The lookbehind splits after ., ! or ? followed by whitespace and keeps the punctuation
        ' on each sentence.
        Dim parts = Regex.Split(normalized, "(?<=[.!?])\s+").Where(Function(part) Not String.IsNullOrWhiteSpace(part)).Select(Function(part) part.Trim()).Take(2).ToList()
        Dim displaySummary = If(parts.Count > 0, String.Join(" ", parts), normalized)
        ' 357 characters plus "..." gives at most 360 characters. A 400-character summary is cut
        ' to 357, trailing spaces are trimmed, and the ellipsis is appended.
        If displaySummary.Length > 360 Then
            displaySummary = displaySummary.Substring(0, 357).TrimEnd() & "..."
        End If

        Return displaySummary
    End Function

    ''' <summary>
    ''' Wraps loose strings in a new contract and passes Nothing as the second argument, so display
    ''' markdown can be built without a contract instance or chat state.
    ''' </summary>
    Friend Shared Function BuildReportBuilderDisplayMarkdownForEval(
        intent As String,
        answer As String,
        sql As String,
        explanation As String,
        sqlDisposition As String) As String
        Return BuildReportBuilderDisplayMarkdown(New ReportBuilderAssistantContract() With {
            .intent = intent,
            .answer = answer,
            .sql = sql,
            .explanation = explanation,
            .sqlDisposition = sqlDisposition
        }, Nothing)
    End Function

    ''' <summary>
    ''' The answer is preferred only when it is non-blank and the disposition is preview_only,
    ''' blocked or review_only after trimming and lower-casing, so " Blocked " also qualifies.
    ''' </summary>
    Private Shared Function ShouldPreferReportBuilderAnswerForPreviewOnly(
        sqlDisposition As String,
        answer As String) As Boolean
        If String.IsNullOrWhiteSpace(answer) Then
            Return False
        End If

        Dim disposition = (If(sqlDisposition, "")).Trim().ToLowerInvariant()
        Return disposition = "preview_only" OrElse disposition = "blocked" OrElse disposition = "review_only"
    End Function

    ''' <summary>
    ''' Both the SQL and the answer must contain a ?name? token, and the answer must also mention
    ''' "provide" and "parameter". This pattern allows no spaces inside the name, so "?Start Date?"
    ''' does not count here, unlike in ContainsVdmParameterPlaceholder.
    ''' </summary>
    Private Shared Function LooksLikeVdmParameterValueRequest(answer As String, sql As String) As Boolean
        Dim normalizedAnswer = (If(answer, "")).Trim()
        Dim normalizedSql = (If(sql, "")).Trim()
        If String.IsNullOrWhiteSpace(normalizedAnswer) OrElse String.IsNullOrWhiteSpace(normalizedSql) Then
            Return False
        End If

        If Not Regex.IsMatch(normalizedSql, "\?[A-Za-z][A-Za-z0-9_]*\?") Then
            Return False
        End If

        Return normalizedAnswer.IndexOf("provide", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
               normalizedAnswer.IndexOf("parameter", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
               Regex.IsMatch(normalizedAnswer, "\?[A-Za-z][A-Za-z0-9_]*\?")
    End Function

    Private Shared Function NormalizeSchemaCandidateRecommendationLanguage(text As String) As String
        If String.IsNullOrWhiteSpace(text) Then
            Return ""
        End If

        If Not LooksLikeSchemaCandidateAnswer(text) Then
            Return text
        End If

        Dim normalized = Regex.Replace(text, "\b(the\s+)?most\s+likely\s+additions\b", "available candidate columns", RegexOptions.IgnoreCase)
        normalized = Regex.Replace(normalized, "\brecommended\s+(?:additions|fields|columns)\b", "available candidate columns", RegexOptions.IgnoreCase)
        normalized = Regex.Replace(normalized, "\bI\s+(?:would\s+)?recommend\s+(?:adding\s+)?(?:these\s+)?(?:fields|columns)\b", "These available candidate columns may be relevant", RegexOptions.IgnoreCase)

        Return normalized
    End Function

    ''' <summary>
    ''' These are plain substring tests, so matches are broad: "columns include" contains "columns
    ''' in", and "schemas" contains "schema".
    ''' </summary>
    Private Shared Function LooksLikeSchemaCandidateAnswer(text As String) As Boolean
        Dim normalized = If(text, "")
        If String.IsNullOrWhiteSpace(normalized) Then
            Return False
        End If

        Return normalized.IndexOf("schema", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               normalized.IndexOf("available field", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               normalized.IndexOf("available column", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               normalized.IndexOf("candidate field", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               normalized.IndexOf("candidate column", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               normalized.IndexOf("columns in", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               normalized.IndexOf("fields in", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Each value is cleaned before the empty check, so placeholder values such as "N/A" drop out.
    ''' Duplicates are judged on the cleaned text, case-insensitively, and only the first four
    ''' survivors are kept, in input order.
    ''' </summary>
    Private Shared Function NormalizeReportBuilderDisplayList(values As IEnumerable(Of String)) As List(Of String)
        If values Is Nothing Then
            Return New List(Of String)()
        End If

        Return values _
            .Where(Function(value) Not String.IsNullOrWhiteSpace(value)) _
            .Select(Function(value) CleanupReportBuilderDisplayText(value)) _
            .Where(Function(value) Not String.IsNullOrWhiteSpace(value)) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .Take(4) _
            .ToList()
    End Function

    ''' <summary>
    ''' Line endings are unified to LF so the split below sees every line. The placeholder check
    ''' runs again after marker stripping, because removing markers can leave a placeholder or
    ''' nothing at all. The result is joined with CRLF.
    ''' </summary>
    Private Shared Function CleanupReportBuilderDisplayText(text As String) As String
        If String.IsNullOrWhiteSpace(text) Then
            Return ""
        End If

        Dim normalized = (If(text, String.Empty)).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
        If IsReportBuilderPlaceholderReply(normalized) Then
            Return ""
        End If

        ' Removes characters in the Unicode private-use range.
        normalized = Regex.Replace(normalized, "[\uE000-\uF8FF]", "")
        normalized = Regex.Replace(normalized, "filecite", "", RegexOptions.IgnoreCase)
        normalized = Regex.Replace(normalized, "turn\d+file\d+", "", RegexOptions.IgnoreCase)
        ' Drops any 【…】 segment that contains a dagger.
        normalized = Regex.Replace(normalized, "【[^】]*†[^】]*】", "")

        Dim lines = normalized.Split({vbLf}, StringSplitOptions.None).Select(Function(line) line.TrimEnd()).ToList()
        Dim cleanedLines As New List(Of String)(lines.Count)
        Dim blankCount As Integer = 0
        ' Runs of blank lines are kept up to two. Five consecutive blank lines become two, and any
        ' non-blank line resets the counter.
        For Each line In lines
            If String.IsNullOrWhiteSpace(line) Then
                blankCount += 1
                If blankCount <= 2 Then
                    cleanedLines.Add(String.Empty)
                End If
            Else
                blankCount = 0
                cleanedLines.Add(line)
            End If
        Next

        normalized = String.Join(vbCrLf, cleanedLines).Trim()
        If IsReportBuilderPlaceholderReply(normalized) Then
            Return ""
        End If

        Return normalized
    End Function

    ''' <summary>
    ''' Whitespace, dots, dashes, underscores and slashes collapse to single spaces, so "N/A",
    ''' "n.a." and "n-a" all become "n a". Empty or whitespace-only text is treated as a
    ''' placeholder.
    ''' </summary>
    Private Shared Function IsReportBuilderPlaceholderReply(text As String) As Boolean
        Dim normalized = Regex.Replace(If(text, ""), "[\s\.\-_/]+", " ").Trim().ToLowerInvariant()
        If String.IsNullOrWhiteSpace(normalized) Then
            Return True
        End If

        Return String.Equals(normalized, "none", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(normalized, "n a", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(normalized, "na", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(normalized, "no clarification", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(normalized, "no clarification needed", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(normalized, "not applicable", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function CleanupReportBuilderQueryExplanation(text As String) As String
        Dim value = (If(text, "")).Trim()
        If String.IsNullOrWhiteSpace(value) Then
            Return ""
        End If

        ' The question may hold up to 600 characters before its "?". Singleline lets the rest span
        ' several lines.
        Dim match = Regex.Match(value, "^\s*(?<question>(?:Should|Do|Would|Could|Can)\b[^?]{0,600}\?)\s*(?<rest>.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Not match.Success Then
            Return value
        End If

        Dim question = match.Groups("question").Value.Trim()
        Dim rest = match.Groups("rest").Value.Trim()
        If String.IsNullOrWhiteSpace(rest) Then
            Return value
        End If

        If question.StartsWith("Should I ", StringComparison.OrdinalIgnoreCase) OrElse
           question.StartsWith("Do you want me to ", StringComparison.OrdinalIgnoreCase) OrElse
           question.StartsWith("Would you like me to ", StringComparison.OrdinalIgnoreCase) OrElse
           question.StartsWith("Could I ", StringComparison.OrdinalIgnoreCase) OrElse
           question.StartsWith("Can I ", StringComparison.OrdinalIgnoreCase) Then
            Return rest
        End If

        Return value
    End Function

    ''' <summary>
    ''' Exits without changes when the native builder is enabled, when no contract can be found or
    ''' parsed, or when a parsed contract cannot be rebound to the pending draft. Otherwise it sets
    ''' the schema refresh flag, computes whether to run, and awaits ReportChange.
    ''' </summary>
    Private Async Function TryApplyReportBuilderSqlAsync(chatId As String, response As ChatResponse) As Task

        If NativeReportBuilderEnabled() Then
            Exit Function
        End If

        ' The context may be Nothing. Every later use checks for that before reading it.
        Dim context = TryGetChatContext(chatId)
        Dim contract = TryGetAssistantContract(response)
        If contract Is Nothing Then
            contract = ParseReportBuilderContract(response.Text)
            If contract Is Nothing Then
                Exit Function
            End If

            ' A contract parsed from free text has to attach to the pending draft. If that fails,
            ' nothing is applied.
            If Not RebindAssistantContractToPendingDraft(chatId, contract) Then
                Exit Function
            End If
        End If
        ' A contract counts as structured only when it has no mode, or mode None, and at least one
        ' action.
        Dim contractHasStructuredSql = ((contract.mode = Nothing) OrElse contract.mode = BuilderAssistantMode.None) AndAlso (contract.actions IsNot Nothing) AndAlso contract.actions.Count > 0

        ' For structured contracts the SQL comes only from contract.sql. Otherwise it stays
        ' Nothing until TryExtractSqlFromResponse fills it through ByRef.
        Dim sql As String = If(contractHasStructuredSql, CleanupExtractedSql(contract.sql), Nothing)
        ' AndAlso binds tighter than OrElse, so this reads (no structured SQL AndAlso extraction
        ' fails) OrElse sql is blank. When the contract has structured actions, the SQL is taken
        ' from the contract instead of being extracted from the response text.
        If (Not contractHasStructuredSql AndAlso Not TryExtractSqlFromResponse(response, sql)) OrElse String.IsNullOrWhiteSpace(sql) Then
            'AI-generated SQL may introduce new column names; force a schema refresh so the builder enables them before execution.
            General.CurrentReportDef.getSchema = True
            Dim latestUserRequestForAppliedCapability = If(
                context IsNot Nothing,
                ResolveLatestUserRequestForScopedTools(context, If(context.LastEffectiveUserRequest, "")),
                "")
            ' The run decision uses the revision number that MarkLatestUserRequestRevision returns
            ' for the latest request, so a run request made for an older request is ignored.
            Dim runCurrentSqlAfterApply = ShouldRunCurrentSqlRevisionAfterApply(
                context,
                MarkLatestUserRequestRevision(context, latestUserRequestForAppliedCapability),
                sql)
            TrackReportInfo("Report SQL change detected - schema refresh triggered for row-set name tracking.")

            Await ReportChange(contract, runCurrentSqlAfterApply, chatId)
        Else
            ' Reached only with non-blank SQL. This is the one branch that also updates the active
            ' query artifact and resets the repair counter.
            General.CurrentReportDef.getSchema = True
            Dim latestUserRequestForAppliedCapability = If(
                context IsNot Nothing,
                ResolveLatestUserRequestForScopedTools(context, If(context.LastEffectiveUserRequest, "")),
                "")
            Dim runCurrentSqlAfterApply = ShouldRunCurrentSqlRevisionAfterApply(
                context,
                MarkLatestUserRequestRevision(context, latestUserRequestForAppliedCapability),
                sql)
            ' The disposition label records whether the SQL came from structured contract actions
            ' or from extraction of the response text.
            TrackActiveQueryArtifactFromAppliedSql(
                context,
                sql,
                If(contractHasStructuredSql, "applied_structured_query_artifact", "extracted_sql_tool_call"))
            TrackReportInfo("Report SQL change detected - schema refresh triggered for row-set name tracking.")

            Await ReportChange(contract, runCurrentSqlAfterApply, chatId)
            If context IsNot Nothing Then
                ' A successful apply with SQL clears the pending repair attempt count for this
                ' chat.
                context.PendingRepairAttemptCount = 0
            End If
        End If

    End Function

    ''' <summary>
    ''' Returns True only when context and SQL exist and a current-SQL run was requested for the
    ''' same revision as the latest user request. In addition, the SQL must have no placeholders, or
    ''' all of its placeholders must match the opened report's parameters. A request recorded at
    ''' revision 7 with a latest revision of 8 returns False.
    ''' </summary>
    Private Shared Function ShouldRunCurrentSqlRevisionAfterApply(
        context As BuilderChatContext,
        latestUserRequestRevision As Long,
        sql As String) As Boolean
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(sql) Then
            Return False
        End If

        If Not context.PendingCurrentSqlRevisionRunRequested OrElse
           context.PendingCurrentSqlRevisionRunRequestRevision <> latestUserRequestRevision Then
            Return False
        End If

        If Not ContainsVdmParameterPlaceholder(sql) Then
            Return True
        End If

        Return VdmParameterPlaceholdersMatchOpenedReportParameters(context, sql)
    End Function

    ''' <summary>
    ''' Requires an opened report with enabled parameters, then checks that every normalized SQL
    ''' placeholder name is among them, case-insensitively. SQL using ?Region? and ?Year? against
    ''' opened parameters {Region} returns False. An empty placeholder set passes.
    ''' </summary>
    Private Shared Function VdmParameterPlaceholdersMatchOpenedReportParameters(
        context As BuilderChatContext,
        sql As String) As Boolean
        If context Is Nothing OrElse Not context.OpenedReportHasEnabledParameters Then
            Return False
        End If

        Dim sqlParameterNames = ExtractVdmParameterPlaceholderNames(sql) _
            .Select(Function(name) NormalizeVdmParameterName(name)) _
            .Where(Function(name) Not String.IsNullOrWhiteSpace(name)) _
            .ToHashSet(StringComparer.OrdinalIgnoreCase)
        If sqlParameterNames.Count = 0 Then
            Return True
        End If

        Dim openedParameterNames = (If(context.OpenedReportEnabledParameterNames, New List(Of String)())) _
            .Select(Function(name) NormalizeVdmParameterName(name)) _
            .Where(Function(name) Not String.IsNullOrWhiteSpace(name)) _
            .ToHashSet(StringComparer.OrdinalIgnoreCase)
        If openedParameterNames.Count = 0 Then
            Return False
        End If

        Return sqlParameterNames.All(Function(name) openedParameterNames.Contains(name))
    End Function

    ''' <summary>
    ''' Updates the active query artifact only when it, or the current SQL source, comes from an
    ''' example report or a successful query. The applied SQL is copied into the artifact and also
    ''' into CurrentReportQuerySql and LastGeneratedSql, so later checks see it. Any pending run
    ''' flag on the artifact is cleared.
    ''' </summary>
    Private Shared Sub TrackActiveQueryArtifactFromAppliedSql(
        context As BuilderChatContext,
        sql As String,
        disposition As String)
        If context Is Nothing OrElse context.WorkingContext Is Nothing OrElse String.IsNullOrWhiteSpace(sql) Then
            Return
        End If

        Dim artifact = context.WorkingContext.ActiveQueryArtifact
        If artifact Is Nothing Then
            Return
        End If

        Dim sourceKind = (If(artifact.SourceKind, "")).Trim()
        Dim currentSource = (If(context.CurrentReportQuerySqlSource, "")).Trim()
        Dim canTrack = String.Equals(sourceKind, "example_report", StringComparison.OrdinalIgnoreCase) OrElse
                       String.Equals(sourceKind, "successful_query", StringComparison.OrdinalIgnoreCase) OrElse
                       currentSource.StartsWith("saved-example:", StringComparison.OrdinalIgnoreCase) OrElse
                       currentSource.StartsWith("successful-query:", StringComparison.OrdinalIgnoreCase) OrElse
                       currentSource.StartsWith("successful_query:", StringComparison.OrdinalIgnoreCase)
        If Not canTrack Then
            Return
        End If

        artifact.CurrentSql = sql.Trim()
        artifact.RequiredParameterNames = ExtractVdmParameterPlaceholderNames(sql)
        artifact.PendingRunRequested = False
        artifact.LastDisposition = (If(disposition, "")).Trim()
        artifact.UpdatedAtUtc = DateTime.UtcNow
        context.CurrentReportQuerySql = artifact.CurrentSql
        context.LastGeneratedSql = artifact.CurrentSql
    End Sub

    ''' <summary>
    ''' A contract disposition of preview_only, review_only or blocked rules out an automatic run
    ''' before any other check.
    ''' </summary>
    Private Shared Function ShouldRunExampleDerivedSqlAfterApply(
        context As BuilderChatContext,
        latestUserRequest As String,
        contract As ReportBuilderAssistantContract,
        sql As String) As Boolean
        If IsReviewOnlySqlDisposition((If(contract?.sqlDisposition, "")).Trim()) Then
            Return False
        End If

        Return ShouldRunExampleDerivedSqlAfterApplyForTest(context, latestUserRequest, sql)
    End Function

    ''' <summary>
    ''' Checks run in order. Placeholders block an automatic run, and so does SQL not derived from
    ''' an example. A review-only request or a repair after a failed run also blocks it. Only then
    ''' must the latest request explicitly ask to run.
    ''' </summary>
    Friend Shared Function ShouldRunExampleDerivedSqlAfterApplyForTest(
        context As BuilderChatContext,
        latestUserRequest As String,
        sql As String) As Boolean
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(sql) Then
            Return False
        End If

        If ContainsVdmParameterPlaceholder(sql) Then
            Return False
        End If

        If Not IsExampleDerivedSqlContext(context, latestUserRequest) Then
            Return False
        End If

        If UserRequestedReviewOnly(latestUserRequest) OrElse IsRepairAfterFailedRunContext(context) Then
            Return False
        End If

        Return UserRequestedRun(latestUserRequest)
    End Function

    ''' <summary>
    ''' Any one signal is enough: the last workflow status is run_failed, or repair feedback is
    ''' pending, or failed SQL is pending repair.
    ''' </summary>
    Private Shared Function IsRepairAfterFailedRunContext(context As BuilderChatContext) As Boolean
        If context Is Nothing Then
            Return False
        End If

        Return String.Equals((If(context.LastWorkflowStatusKind, "")).Trim(), "run_failed", StringComparison.OrdinalIgnoreCase) OrElse
               Not String.IsNullOrWhiteSpace(context.PendingRepairFeedback) OrElse
               Not String.IsNullOrWhiteSpace(context.PendingRepairFailedSql)
    End Function

    ''' <summary>
    ''' Evidence is tried in order: a retrieved saved example, then the current SQL source prefix,
    ''' then example wording in either request.
    ''' </summary>
    Private Shared Function IsExampleDerivedSqlContext(
        context As BuilderChatContext,
        latestUserRequest As String) As Boolean
        If context Is Nothing Then
            Return False
        End If

        If Not String.IsNullOrWhiteSpace(context.LastRetrievedSavedExampleSql) OrElse
           Not String.IsNullOrWhiteSpace(context.LastRetrievedSavedExampleName) OrElse
           Not String.IsNullOrWhiteSpace(context.LastRetrievedSavedExampleSourceKind) Then
            Return True
        End If

        Dim source = ResolveExampleDerivedSqlSource(context)
        If source.StartsWith("saved-example:", StringComparison.OrdinalIgnoreCase) OrElse
           source.StartsWith("successful-query:", StringComparison.OrdinalIgnoreCase) OrElse
           source.StartsWith("successful_query:", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        ' Joining the latest and the last effective request lets the wording appear in either one.
        Dim combinedRequest = String.Join(" ", New String() {If(latestUserRequest, ""), If(context.LastEffectiveUserRequest, "")})
        Return Regex.IsMatch(combinedRequest,
                             "\b(?:saved\s+example|example-derived|example-based|successful\s+quer(?:y|ies))\b",
                             RegexOptions.IgnoreCase)
    End Function

    Private Shared Function ResolveExampleDerivedSqlSource(context As BuilderChatContext) As String
        If context Is Nothing Then
            Return ""
        End If

        Return (If(context.CurrentReportQuerySqlSource, "")).Trim()
    End Function

    Private Shared Function UserRequestedRun(value As String) As Boolean
        Dim text = If(value, "")
        If String.IsNullOrWhiteSpace(text) Then
            Return False
        End If

        ' Review-only wording wins. "Don't run it" matches "run it" below, but returns False here
        ' first.
        If UserRequestedReviewOnly(text) Then
            Return False
        End If

        ' A /run or /sample command must sit at the start or after whitespace.
        If Regex.IsMatch(text, "(^|\s)/(?:run|sample)\b", RegexOptions.IgnoreCase) Then
            Return True
        End If

        ' Needs a verb followed by a listed object: "run the query" matches, but "run a query"
        ' does not.
        Return Regex.IsMatch(text,
            "\b(?:run|execute|start)\s+(?:it|that|this|the\s+(?:report|query)|the\s+current\s+(?:report|query|sql)|the\s+saved\s+(?:example|report|query))\b",
            RegexOptions.IgnoreCase)
    End Function

    Private Shared Function UserRequestedReviewOnly(value As String) As Boolean
        Dim text = If(value, "")
        If String.IsNullOrWhiteSpace(text) Then
            Return False
        End If

        ' Catches negations such as "no auto-run", "don't execute" and "without running".
        If Regex.IsMatch(text, "\b(?:do\s+not|don't|dont|without|no)\s+(?:auto[-\s]*)?(?:run|running|execute|executing|start|starting)\b", RegexOptions.IgnoreCase) Then
            Return True
        End If

        Return Regex.IsMatch(text,
            "\b(?:review\s+only|for\s+review\s+only|prepare(?:d)?\s+(?:it\s+|this\s+|the\s+(?:query|report)\s+)?for\s+review)\b",
            RegexOptions.IgnoreCase)
    End Function

    Private Shared Function IsReviewOnlySqlDisposition(value As String) As Boolean
        Dim disposition = (If(value, "")).Trim()
        Return String.Equals(disposition, "preview_only", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(disposition, "review_only", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(disposition, "blocked", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function ContainsVdmParameterPlaceholder(sql As String) As Boolean
        ' Spaces are allowed inside the name, so "?Start Date?" counts as a placeholder.
        Return Regex.IsMatch(If(sql, ""), "\?[A-Za-z][A-Za-z0-9_ ]*\?")
    End Function

    Private Shared Function NormalizeVdmParameterName(value As String) As String
        ' Strips surrounding whitespace and question marks, so " ?Region? " and "Region" compare
        ' equal.
        Return (If(value, "")).Trim().Trim("?"c).Trim()
    End Function

    ''' <summary>
    ''' Returns names in order of first appearance, keeping that first spelling. "?Region? and
    ''' ?REGION?" yields just "Region", and a trailing space inside the marks is trimmed.
    ''' </summary>
    Private Shared Function ExtractVdmParameterPlaceholderNames(sql As String) As List(Of String)
        Dim names As New List(Of String)()
        For Each match As Match In Regex.Matches(If(sql, ""), "\?([A-Za-z][A-Za-z0-9_ ]*)\?")
            Dim name = match.Groups(1).Value.Trim()
            If Not String.IsNullOrWhiteSpace(name) AndAlso Not names.Contains(name, StringComparer.OrdinalIgnoreCase) Then
                names.Add(name)
            End If
        Next
        Return names
    End Function

    ''' <summary>
    ''' Collapses internal whitespace, removes case-insensitive duplicates and keeps the first
    ''' eight. Unlike the display list, placeholder replies are not removed.
    ''' </summary>
    Private Shared Function NormalizeReportBuilderKnowledgePhrases(values As IEnumerable(Of String)) As List(Of String)
        If values Is Nothing Then
            Return New List(Of String)()
        End If

        Return values _
            .Where(Function(value) Not String.IsNullOrWhiteSpace(value)) _
            .Select(Function(value) Regex.Replace(value.Trim(), "\s+", " ")) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .Take(8) _
            .ToList()
    End Function

    Private Shared Function TryExtractSqlFromResponse(response As ChatResponse, ByRef sql As String) As Boolean
        ' sql is reset before any return, so callers always get Nothing when extraction fails.
        sql = Nothing
        If response Is Nothing Then
            Return False
        End If
        Return TryExtractSqlText(response.Text, sql)
    End Function

    ''' <summary>
    ''' Tries three sources in order. First, a parsed contract with intent "query" and non-blank
    ''' SQL. Next, a code fence whose body starts with a SQL keyword or a comment. Last, the whole
    ''' text when it starts with SELECT or WITH.
    ''' </summary>
    Private Shared Function TryExtractSqlText(text As String, ByRef sql As String) As Boolean
        sql = Nothing
        If String.IsNullOrWhiteSpace(text) Then
            Return False
        End If

        Dim parsedContract = ParseReportBuilderContract(text)
        If parsedContract IsNot Nothing Then
            ' A contract with any other intent, or with blank SQL, falls through to text
            ' extraction.
            If String.Equals(If(parsedContract.intent, ""), "query", StringComparison.OrdinalIgnoreCase) Then
                Dim contractSql = CleanupExtractedSql(parsedContract.sql)
                If Not String.IsNullOrWhiteSpace(contractSql) Then
                    sql = contractSql
                    Return True
                End If
            End If
        End If

        ' (?is) makes the match case-insensitive and lets . cross lines. The lazy body stops at
        ' the first closing fence, and the language tag is optional.
        Dim match As Match = Regex.Match(
            text,
            "(?is)```(?:sql|tsql|mysql|pgsql|postgresql|sqlite)?\s*(SELECT\b.*?|WITH\b.*?|DECLARE\b.*?|EXEC\b.*?|CALL\b.*?|--.*?|/\*.*?)(?:\r?\n)?```")

        If match.Success Then
            sql = CleanupExtractedSql(match.Groups(1).Value)
            Return Not String.IsNullOrWhiteSpace(sql)
        End If

        ' Lines are trimmed and blank lines dropped before the keyword test, so the test sees the
        ' first non-blank content.
        Dim candidateLines = text.Replace(vbCrLf, vbLf).Split({vbLf}, StringSplitOptions.None).Select(Function(line) line.Trim()).Where(Function(line) Not String.IsNullOrWhiteSpace(line)).ToList()
        If candidateLines.Count = 0 Then
            Return False
        End If

        Dim combined = String.Join(vbCrLf, candidateLines)
        Dim combinedUpper = combined.TrimStart().ToUpperInvariant()
        ' A space must follow the keyword, so text whose first line is just "SELECT" does not
        ' qualify, because a line break follows it.
        If combinedUpper.StartsWith("SELECT ") OrElse combinedUpper.StartsWith("WITH ") Then
            sql = CleanupExtractedSql(combined)
            Return Not String.IsNullOrWhiteSpace(sql)
        End If

        Return False
    End Function

    Private Shared Function CleanupExtractedSql(sql As String) As String
        ' Blank input becomes "" rather than Nothing, so callers can test with IsNullOrWhiteSpace.
        If String.IsNullOrWhiteSpace(sql) Then
            Return ""
        End If

        Return Regex.Replace(sql.Trim(), "\s+$", "")
    End Function

    Private Shared Function CreateErrorResponse(message As String) As ChatResponse
        ' Wraps the message as a single assistant message.
        Return New ChatResponse(New ChatMessage(ChatRole.Assistant, message))
    End Function

    Private Shared Function BuildSchemaRefreshUnavailableMessage(snapshot As KnowledgeSchemaRefreshJobSnapshot) As String
        ' Falls back to "the selected connection" when the snapshot or its connection name is
        ' missing.
        Dim connectionName = If(snapshot Is Nothing OrElse String.IsNullOrWhiteSpace(snapshot.ConnectionName), "the selected connection", snapshot.ConnectionName)
        Return $"Bridgit is not available while Refresh Schema is running for {connectionName}. You can check progress from Edit Knowledge's Schema Refresh status item after the refresh starts or completes."
    End Function

#End Region

End Class
