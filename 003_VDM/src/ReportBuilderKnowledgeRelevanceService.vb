' Decides whether one retrieved knowledge item (a repair lesson, an example report, a user memory,
' a successful query or its join skeleton) is relevant enough to include for the current
' report-building stage. Each public check rejects empty or disabled items first, then branches on
' the policy: without focused SQL overlap it either accepts outright or asks for schema-grounded
' evidence, and with it it compares request text against item text through shared token sets.
' Those sets come from one tokenizer that lowercases identifier runs, splits on underscores and
' drops SQL keywords, narrowed further by stop-token lists. The injected callbacks supply the
' effective task request, prior conversation SQL and a filter-grounding verdict, each with a
' fallback when absent.
Imports System.Text.RegularExpressions

''' <summary>
''' Holds no mutable state besides the callbacks, so one instance can serve any number of checks in
''' any order.
''' </summary>
Friend NotInheritable Class ReportBuilderKnowledgeRelevanceService

    Private ReadOnly _callbacks As ReportBuilderKnowledgeRelevanceCallbacks

    Public Sub New(callbacks As ReportBuilderKnowledgeRelevanceCallbacks)
        ' A null argument is replaced by a fresh callbacks object, so the Invoke helpers below
        ' never dereference a null _callbacks.
        _callbacks = If(callbacks, New ReportBuilderKnowledgeRelevanceCallbacks())
    End Sub

    ''' <summary>
    ''' Decides whether a retrieved repair lesson should be offered at this stage; lessons with a
    ''' DisabledAtUtc value are always rejected.
    ''' </summary>
    Friend Function IsRepairLessonRelevantToStage(
        item As KnowledgeRetrievalRankedItem(Of KnowledgeRepairLesson),
        context As ReportBuilderRequestContext,
        stageName As String,
        policy As KnowledgeContextPolicy) As Boolean

        If item Is Nothing OrElse item.Item Is Nothing OrElse item.Item.DisabledAtUtc IsNot Nothing Then Return False
        If policy Is Nothing OrElse Not policy.RequiresFocusedSqlOverlap Then
            If policy IsNot Nothing AndAlso policy.RequiresSchemaGroundedKnowledge Then
                Return HasSchemaGroundedRepairLessonEvidence(context, item.Item)
            End If

            ' With no policy, or one that does not require focused overlap, the lesson only needs
            ' its affected column or two fragment tokens to appear in the request; repair feedback
            ' joins that text only when the policy marks a repair stage.
            Return HasStrongRepairLessonOverlap(BuildRepairLessonOverlapText(context, If(policy IsNot Nothing AndAlso policy.IsRepairStage, True, False)), item.Item)
        End If

        Dim lesson = item.Item
        Dim requestText = BuildRepairLessonOverlapText(context, policy.IsRepairStage)
        ' Outside repair stages a literal_type_mismatch lesson is shown only when the user is
        ' comparing that column against a value, so a mere mention of the column is not enough.
        If Not policy.IsRepairStage AndAlso IsLiteralTypeMismatchLesson(lesson) AndAlso
           Not HasLiteralComparisonIntent(context, lesson, requestText) Then
            Return False
        End If

        If HasStrongRepairLessonOverlap(requestText, lesson) Then Return True
        ' Non-repair stages stop here; only repair stages get the second chance below against the
        ' failure feedback and the SQL being repaired.
        If Not policy.IsRepairStage Then Return False

        Dim repairText = String.Join(" ",
                                     If(context?.RepairFeedback, ""),
                                     If(context?.CurrentOpenedReportSql, ""),
                                     InvokeResolveExistingConversationSql(context))
        Return HasStrongRepairLessonOverlap(repairText, lesson)

    End Function

    ''' <summary>
    ''' Decides whether a saved example report fits the stage; an example with a blank SqlTemplate
    ''' is never accepted.
    ''' </summary>
    Friend Function IsExampleReportRelevantToStage(
        item As KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport),
        context As ReportBuilderRequestContext,
        policy As KnowledgeContextPolicy) As Boolean

        If item Is Nothing OrElse item.Item Is Nothing OrElse
           String.IsNullOrWhiteSpace(item.Item.SqlTemplate) Then Return False
        If policy Is Nothing OrElse Not policy.RequiresFocusedSqlOverlap Then
            If policy IsNot Nothing AndAlso policy.RequiresSchemaGroundedKnowledge Then
                Return HasSchemaGroundedExampleEvidence(context, item.Item)
            End If

            Return True
        End If

        Dim report = item.Item
        ' Every descriptive field plus the SQL template forms the comparison text, so a table or
        ' column named only in the SQL can still match.
        Dim exampleText = String.Join(" ",
                                      If(report.Name, ""),
                                      If(report.Description, ""),
                                      If(report.UserRequest, ""),
                                      If(report.FinishedReportDescription, ""),
                                      If(report.VisualizeDescription, ""),
                                      If(report.SqlTemplate, ""))
        Dim requestText = BuildFocusedRequestOverlapText(context)
        Dim lexicalOverlap = ReportBuilderKnowledgeTextScoringService.CountTokenOverlap(requestText, exampleText, 4)
        Dim identifierOverlap = ReportBuilderKnowledgeTextScoringService.CountIdentifierOverlap(requestText, exampleText)

        ' First route: the request shares a subject word with the example's name, view or tables,
        ' and the texts also share at least 3 lexical tokens or 2 identifiers.
        If HasSubjectAnchorOverlap(requestText, BuildExampleSubjectAnchorText(report)) AndAlso
           (lexicalOverlap >= 3 OrElse identifierOverlap >= 2) Then
            Return True
        End If

        ' Second route: a strong semantic retrieval score counts only when the subject anchor also
        ' overlaps.
        If ReportBuilderKnowledgeTraceService.HasStrongSemanticKnowledgeMatch(item) AndAlso
           HasSubjectAnchorOverlap(requestText, BuildExampleSubjectAnchorText(report)) Then
            Return True
        End If

        ' Last route: multi-table examples can still qualify on field-token evidence even without
        ' a subject anchor.
        Return HasSavedExampleSqlEvidenceOverlap(requestText, report, exampleText, lexicalOverlap, identifierOverlap)

    End Function

    ''' <summary>
    ''' Decides whether a stored user memory is worth including; memories with blank content are
    ''' rejected, and any other memory passes when focused overlap is not required.
    ''' </summary>
    Friend Function IsMemoryRelevantToStage(
        item As KnowledgeRetrievalRankedItem(Of KnowledgeUserMemory),
        context As ReportBuilderRequestContext,
        policy As KnowledgeContextPolicy) As Boolean

        If item Is Nothing OrElse item.Item Is Nothing OrElse
           String.IsNullOrWhiteSpace(item.Item.Content) Then Return False
        If policy Is Nothing OrElse Not policy.RequiresFocusedSqlOverlap Then Return True

        Dim memory = item.Item
        Dim kind = If(memory.Kind, "").Trim().ToLowerInvariant()
        ' Under focused overlap, any kind containing identity or personal is dropped, whatever its
        ' overlap.
        If kind.Contains("identity") OrElse kind.Contains("personal") Then Return False
        Dim requestText = BuildFocusedRequestOverlapText(context)
        Dim memoryText = String.Join(" ", If(memory.Kind, ""), If(memory.Scope, ""), If(memory.Content, ""))
        Dim overlap = ReportBuilderKnowledgeTextScoringService.CountTokenOverlap(requestText, memoryText, 4) +
                      ReportBuilderKnowledgeTextScoringService.CountIdentifierOverlap(requestText, memoryText)
        ' With no token or identifier overlap at all, only a strong semantic match can admit the
        ' memory.
        If overlap <= 0 Then Return ReportBuilderKnowledgeTraceService.HasStrongSemanticKnowledgeMatch(item)
        ' SQL-oriented kinds need a single shared token; other kinds need two, so a kind of
        ' preference with overlap 1 is rejected while sql_hint with overlap 1 is accepted.
        If kind.Contains("sql") OrElse kind.Contains("schema") OrElse
           kind.Contains("query") OrElse kind.Contains("output") Then Return True
        Return overlap >= 2

    End Function

    ''' <summary>
    ''' Decides whether a previously successful query may be reused; disabled queries and blank SQL
    ''' are rejected.
    ''' </summary>
    Friend Function IsSuccessfulQueryRelevantToStage(
        item As KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery),
        context As ReportBuilderRequestContext,
        policy As KnowledgeContextPolicy) As Boolean

        If item Is Nothing OrElse item.Item Is Nothing OrElse
           item.Item.DisabledAtUtc IsNot Nothing OrElse
           String.IsNullOrWhiteSpace(item.Item.Sql) Then Return False
        If policy Is Nothing OrElse Not policy.RequiresFocusedSqlOverlap Then
            If policy IsNot Nothing AndAlso policy.RequiresSchemaGroundedKnowledge Then
                Return HasSchemaGroundedSuccessfulQueryEvidence(context, item.Item)
            End If

            Return True
        End If

        Dim requestText = BuildFocusedRequestOverlapText(context)
        ' Both routes require the filter-grounding callback to approve the SQL; when that callback
        ' is absent it counts as approved, and the remaining checks decide.
        If InvokeAreSqlFiltersGroundedForDirectReuse(context, item.Item.Sql) AndAlso
           ReportBuilderKnowledgeTraceService.HasStrongSemanticKnowledgeMatch(item) Then Return True
        ' Without a strong semantic match the query must pass all four checks: grounded filters,
        ' output/pattern field overlap, a shared subject word, and enough field overlap with the
        ' full query text.
        Return InvokeAreSqlFiltersGroundedForDirectReuse(context, item.Item.Sql) AndAlso
               HasFullSuccessfulQueryPatternShapeOverlap(context, item.Item, policy) AndAlso
               HasSubjectAnchorOverlap(requestText, BuildSuccessfulQuerySubjectAnchorText(item.Item)) AndAlso
               HasStrongSuccessfulQueryContextOverlap(context, item.Item, policy)

    End Function

    ''' <summary>
    ''' Decides whether a successful query's join skeleton can guide join construction; it needs a
    ''' signature from which at least one join can be extracted.
    ''' </summary>
    Friend Function IsJoinSkeletonSupportRelevantToStage(
        item As KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery),
        context As ReportBuilderRequestContext,
        policy As KnowledgeContextPolicy) As Boolean

        If item Is Nothing OrElse item.Item Is Nothing OrElse
           item.Item.DisabledAtUtc IsNot Nothing OrElse
           String.IsNullOrWhiteSpace(item.Item.JoinSkeletonSignature) OrElse
           ReportBuilderSqlShapeService.ExtractJoinSkeletonJoins(item.Item.JoinSkeletonSignature).Count = 0 Then Return False
        If policy Is Nothing OrElse Not policy.RequiresFocusedSqlOverlap Then Return True

        Dim requestText = BuildFocusedRequestOverlapText(context)
        ' An empty focused request gives nothing to compare, so the skeleton is rejected rather
        ' than accepted by default.
        If String.IsNullOrWhiteSpace(requestText) Then Return False
        If ReportBuilderKnowledgeTraceService.HasStrongSemanticKnowledgeMatch(item) Then Return True
        ' The comparison text also includes the table sequence extracted from the query's SQL, so
        ' table names count as overlap.
        Dim sourceText = String.Join(" ",
                                     If(item.Item.UserRequest, ""),
                                     If(item.Item.Description, ""),
                                     If(item.Item.Explanation, ""),
                                     String.Join(" ", If(item.Item.ResultColumns, New List(Of String)())),
                                     If(item.Item.JoinSkeletonSignature, ""),
                                     String.Join(" ", ReportBuilderSqlShapeService.ExtractSqlTableSequence(item.Item.Sql)))
        ' Without a shared subject word, the only way in is at least 2 shared identifiers.
        If Not HasSubjectAnchorOverlap(requestText, BuildSuccessfulQuerySubjectAnchorText(item.Item)) Then
            Return ReportBuilderKnowledgeTextScoringService.CountIdentifierOverlap(requestText, sourceText) >= 2
        End If

        Dim requestFields = ExtractKnowledgeFieldTokens(requestText)
        Dim sourceFields = ExtractKnowledgeFieldTokens(sourceText)
        If requestFields.Count = 0 Then
            Return ReportBuilderKnowledgeTextScoringService.CountIdentifierOverlap(requestText, sourceText) >= 2
        End If

        ' With a subject anchor, 2 shared field tokens or 2 shared identifiers are enough.
        Return requestFields.Intersect(sourceFields, StringComparer.OrdinalIgnoreCase).Count >= 2 OrElse
               ReportBuilderKnowledgeTextScoringService.CountIdentifierOverlap(requestText, sourceText) >= 2

    End Function

    ''' <summary>
    ''' Returns a new set on each call, so callers may intersect or mutate it freely; SQL keywords
    ''' and workflow stop tokens are removed from the grounding tokens.
    ''' </summary>
    Friend Function ExtractKnowledgeFieldTokens(text As String) As HashSet(Of String)
        Dim tokens = ExtractFilterGroundingTokens(text)
        For Each keyword In GetSqlFilterKeywordTokens()
            tokens.Remove(keyword)
        Next

        For Each stopToken In ReportBuilderKnowledgeTextScoringService.GetKnowledgeWorkflowStopTokens()
            tokens.Remove(stopToken)
        Next

        Return tokens
    End Function

    ''' <summary>
    ''' Builds the broadest context text, adding the prior assistant message, current report context
    ''' and repair feedback to what the focused text carries; the result is trimmed and may be
    ''' empty.
    ''' </summary>
    Friend Function BuildStageOverlapText(context As ReportBuilderRequestContext) As String
        If context Is Nothing Then Return ""
        Return String.Join(" ",
                           InvokeBuildEffectiveTaskRequest(context),
                           If(context.LatestUserMessage, ""),
                           If(context.PriorSubstantiveUserMessage, ""),
                           If(context.PriorAssistantMessage, ""),
                           If(context.CurrentReportContext, ""),
                           If(context.CurrentOpenedReportSql, ""),
                           InvokeResolveExistingConversationSql(context),
                           If(context.RepairFeedback, ""),
                           If(context.ViewName, "")).Trim()
    End Function

    ''' <summary>
    ''' Builds the text repair lessons are matched against; blank parts are skipped before joining,
    ''' and repair feedback is appended only when requested.
    ''' </summary>
    Friend Function BuildRepairLessonOverlapText(
        context As ReportBuilderRequestContext,
        includeRepairFeedback As Boolean) As String
        If context Is Nothing Then Return ""
        Dim parts As New List(Of String) From {
            InvokeBuildEffectiveTaskRequest(context),
            If(context.LatestUserMessage, ""),
            If(context.CurrentOpenedReportSql, ""),
            InvokeResolveExistingConversationSql(context),
            If(context.ViewName, "")
        }

        If includeRepairFeedback Then
            parts.Add(If(context.RepairFeedback, ""))
        End If

        Return String.Join(" ", parts.Where(Function(part) Not String.IsNullOrWhiteSpace(part))).Trim()
    End Function

    ''' <summary>
    ''' Builds the text most focused checks use: the user's request and messages, the SQL in play
    ''' and the view name, leaving out assistant text, report context and repair feedback.
    ''' </summary>
    Friend Function BuildFocusedRequestOverlapText(context As ReportBuilderRequestContext) As String
        If context Is Nothing Then Return ""
        Return String.Join(" ",
                           InvokeBuildEffectiveTaskRequest(context),
                           If(context.LatestUserMessage, ""),
                           If(context.PriorSubstantiveUserMessage, ""),
                           If(context.CurrentOpenedReportSql, ""),
                           InvokeResolveExistingConversationSql(context),
                           If(context.ViewName, "")).Trim()
    End Function

    ''' <summary>
    ''' Compares the lesson kind case-insensitively; a null kind is treated as empty and so never
    ''' matches.
    ''' </summary>
    Private Shared Function IsLiteralTypeMismatchLesson(lesson As KnowledgeRepairLesson) As Boolean
        Return lesson IsNot Nothing AndAlso
               String.Equals(If(lesson.LessonKind, ""), "literal_type_mismatch", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns true when either the user's own words compare the affected column with a value, or
    ''' the SQL already in play filters on that column.
    ''' </summary>
    Private Function HasLiteralComparisonIntent(
        context As ReportBuilderRequestContext,
        lesson As KnowledgeRepairLesson,
        requestText As String) As Boolean

        If lesson Is Nothing Then Return False
        ' Only the effective task request and latest user message are checked here, so earlier
        ' messages cannot create comparison intent.
        Dim originalRequestText = String.Join(" ", InvokeBuildEffectiveTaskRequest(context), If(context?.LatestUserMessage, "")).Trim()
        Dim affectedTokens = ExtractKnowledgeFieldTokens(If(lesson.AffectedColumn, ""))
        If affectedTokens.Count > 0 AndAlso
           affectedTokens.Intersect(ExtractKnowledgeFieldTokens(originalRequestText), StringComparer.OrdinalIgnoreCase).Any() AndAlso
           HasLiteralComparisonNearAffectedField(originalRequestText, affectedTokens) Then Return True
        Dim sqlText = String.Join(" ", If(context?.CurrentOpenedReportSql, ""), InvokeResolveExistingConversationSql(context))
        ' With no affected-column tokens this always returns false.
        Return HasSqlPredicateForAffectedField(sqlText, affectedTokens)

    End Function

    ''' <summary>
    ''' Tokens shorter than 3 characters are skipped to avoid matching short fragments such as id.
    ''' </summary>
    Private Shared Function HasLiteralComparisonNearAffectedField(text As String, affectedTokens As HashSet(Of String)) As Boolean

        If String.IsNullOrWhiteSpace(text) OrElse affectedTokens Is Nothing OrElse affectedTokens.Count = 0 Then Return False
        For Each affectedToken In affectedTokens.Where(Function(value) Not String.IsNullOrWhiteSpace(value) AndAlso value.Length >= 3)
            Dim escaped = Regex.Escape(affectedToken)
            ' Column name, then up to 8 intervening words, then an operator or comparison word;
            ' for example, "status = open" matches the token status.
            Dim beforeValuePattern = $"\b{escaped}\b(?:\W+\w+){{0,8}}\W*(?:=|<>|>=|<=|\b(?:filter|where|equal|equals|matching|match|between|greater|less)\b)"
            ' The mirror order, operator or comparison word first, then the column; for example,
            ' "where status" matches because zero intervening words are allowed.
            Dim afterValuePattern = $"(?:=|<>|>=|<=|\b(?:filter|where|equal|equals|matching|match|between|greater|less)\b)(?:\W+\w+){{0,8}}\W*\b{escaped}\b"
            ' Column name followed by digits, optionally with number, num, id or code between; for
            ' example, "customer id 42" matches the token customer.
            Dim namedIdPattern = $"\b{escaped}\b(?:\W+(?:number|num|id|code))?\W+\d+\b"
            If Regex.IsMatch(text, beforeValuePattern, RegexOptions.IgnoreCase) OrElse
               Regex.IsMatch(text, afterValuePattern, RegexOptions.IgnoreCase) OrElse
               Regex.IsMatch(text, namedIdPattern, RegexOptions.IgnoreCase) Then Return True
        Next

        Return False

    End Function

    ''' <summary>
    ''' Looks for the affected column inside the first WHERE clause of the SQL text and a comparison
    ''' operator anywhere in that clause.
    ''' </summary>
    Private Function HasSqlPredicateForAffectedField(sqlText As String, affectedTokens As HashSet(Of String)) As Boolean

        If String.IsNullOrWhiteSpace(sqlText) OrElse affectedTokens Is Nothing OrElse affectedTokens.Count = 0 Then Return False
        ' Lazy capture up to the first GROUP BY, ORDER BY or HAVING, or the end; Singleline lets
        ' the predicate span lines. For "SELECT a FROM t WHERE OrderDate >= '2020-01-01' ORDER BY
        ' a" the predicate is the OrderDate comparison.
        Dim whereMatch = Regex.Match(sqlText, "\bWHERE\b(?<predicate>.*?)(?:\bGROUP\s+BY\b|\bORDER\s+BY\b|\bHAVING\b|$)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Not whereMatch.Success Then Return False
        Dim predicate = whereMatch.Groups("predicate").Value
        Dim predicateTokens = ExtractKnowledgeFieldTokens(predicate)
        If Not affectedTokens.Intersect(predicateTokens, StringComparer.OrdinalIgnoreCase).Any() Then Return False
        ' The operator only has to appear somewhere in the predicate, not next to the affected
        ' column.
        Return Regex.IsMatch(predicate, "=|<>|>=|<=|\b(?:IN|BETWEEN|LIKE)\b", RegexOptions.IgnoreCase)

    End Function

    ''' <summary>
    ''' Treats a lesson as matching when any affected-column token appears in the request, or when
    ''' its SQL fragments and guidance share at least 2 tokens with it.
    ''' </summary>
    Private Function HasStrongRepairLessonOverlap(requestText As String, lesson As KnowledgeRepairLesson) As Boolean

        If lesson Is Nothing OrElse String.IsNullOrWhiteSpace(requestText) Then Return False

        Dim requestTokens = ExtractKnowledgeFieldTokens(requestText)
        ' If the request yields no usable tokens after stop-token removal, nothing can overlap.
        If requestTokens.Count = 0 Then Return False

        Dim affectedTokens = ExtractKnowledgeFieldTokens(If(lesson.AffectedColumn, ""))
        If affectedTokens.Count > 0 AndAlso affectedTokens.Intersect(requestTokens, StringComparer.OrdinalIgnoreCase).Any() Then
            Return True
        End If

        Dim lessonText = String.Join(" ",
                                     If(lesson.FailedSqlFragment, ""),
                                     If(lesson.CorrectedSqlFragment, ""),
                                     If(lesson.Guidance, ""))
        Dim lessonTokens = ExtractKnowledgeFieldTokens(lessonText)
        Return lessonTokens.Intersect(requestTokens, StringComparer.OrdinalIgnoreCase).Count >= 2

    End Function

    ''' <summary>
    ''' Schema-grounded variant of the lesson check, using schema tokens, which also drop the schema
    ''' stop tokens.
    ''' </summary>
    Private Function HasSchemaGroundedRepairLessonEvidence(context As ReportBuilderRequestContext, lesson As KnowledgeRepairLesson) As Boolean
        If lesson Is Nothing Then Return False
        Dim requestText = BuildSchemaKnowledgeRequestText(context)
        If String.IsNullOrWhiteSpace(requestText) Then Return False
        ' Both the affected table and column count here, so naming either in the request is
        ' enough.
        Dim affectedTokens = ExtractSchemaKnowledgeTokens(String.Join(" ", If(lesson.AffectedTable, ""), If(lesson.AffectedColumn, "")))
        If affectedTokens.Count > 0 AndAlso
           affectedTokens.Intersect(ExtractSchemaKnowledgeTokens(requestText), StringComparer.OrdinalIgnoreCase).Any() Then Return True
        ' The validator issue summary joins the lesson text here, and 2 shared schema tokens are
        ' required.
        Dim lessonText = String.Join(" ", If(lesson.FailedSqlFragment, ""), If(lesson.CorrectedSqlFragment, ""), If(lesson.ValidatorIssueSummary, ""), If(lesson.Guidance, ""))
        Return CountSchemaKnowledgeOverlap(requestText, lessonText) >= 2
    End Function

    ''' <summary>
    ''' Accepts an example when the request names it or its source view, or shares any schema token
    ''' with the view, tables or SQL template.
    ''' </summary>
    Private Function HasSchemaGroundedExampleEvidence(context As ReportBuilderRequestContext, report As KnowledgeExampleReport) As Boolean
        If report Is Nothing Then Return False
        Dim requestText = BuildSchemaKnowledgeRequestText(context)
        If String.IsNullOrWhiteSpace(requestText) Then Return False
        If HasExplicitKnowledgeNameReference(requestText, report.Name, report.SourceViewName) Then Return True
        Dim schemaText = String.Join(" ",
                                     If(report.SourceViewName, ""),
                                     String.Join(" ", ReportBuilderSqlShapeService.ExtractSqlTableSequence(report.SqlTemplate)),
                                     If(report.SqlTemplate, ""))
        Return CountSchemaKnowledgeOverlap(requestText, schemaText) > 0
    End Function

    ''' <summary>
    ''' Accepts a successful query when the request names the example it was promoted to, or shares
    ''' any schema token with its columns, tables, signatures or SQL.
    ''' </summary>
    Private Function HasSchemaGroundedSuccessfulQueryEvidence(context As ReportBuilderRequestContext, query As KnowledgeSuccessfulQuery) As Boolean
        If query Is Nothing Then Return False
        Dim requestText = BuildSchemaKnowledgeRequestText(context)
        If String.IsNullOrWhiteSpace(requestText) Then Return False
        If HasExplicitKnowledgeNameReference(requestText, query.PromotedExampleReportName, query.PromotedExampleReportId) Then Return True
        Dim schemaText = String.Join(" ",
                                     String.Join(" ", If(query.ResultColumns, New List(Of String)())),
                                     String.Join(" ", ReportBuilderSqlShapeService.ExtractSqlTableSequence(query.Sql)),
                                     If(query.OutputShapeSignature, ""),
                                     If(query.PatternSignature, ""),
                                     If(query.Sql, ""))
        Return CountSchemaKnowledgeOverlap(requestText, schemaText) > 0
    End Function

    ''' <summary>
    ''' A candidate matches when its normalized form (3 or more characters) occurs inside the
    ''' normalized request, or when it has at least 2 schema tokens and all of those needed 2 appear
    ''' in the request.
    ''' </summary>
    Private Function HasExplicitKnowledgeNameReference(requestText As String, ParamArray candidateNames As String()) As Boolean
        Dim normalizedRequest = ReportBuilderKnowledgeTextScoringService.NormalizeSearchText(requestText)
        If String.IsNullOrWhiteSpace(normalizedRequest) Then Return False
        ' A null candidate array is treated as empty, which returns false.
        For Each candidateName In If(candidateNames, Array.Empty(Of String)())
            Dim normalizedName = ReportBuilderKnowledgeTextScoringService.NormalizeSearchText(candidateName)
            If normalizedName.Length >= 3 AndAlso normalizedRequest.Contains(normalizedName) Then Return True
            Dim requestTokens = ExtractSchemaKnowledgeTokens(requestText)
            Dim candidateTokens = ExtractSchemaKnowledgeTokens(candidateName)
            If candidateTokens.Count >= 2 AndAlso requestTokens.Intersect(candidateTokens, StringComparer.OrdinalIgnoreCase).Count >= 2 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns the number of shared schema tokens, or 0 when either side yields none.
    ''' </summary>
    Private Function CountSchemaKnowledgeOverlap(requestText As String, candidateText As String) As Integer
        Dim requestTokens = ExtractSchemaKnowledgeTokens(requestText)
        Dim candidateTokens = ExtractSchemaKnowledgeTokens(candidateText)
        If requestTokens.Count = 0 OrElse candidateTokens.Count = 0 Then Return 0
        Return requestTokens.Intersect(candidateTokens, StringComparer.OrdinalIgnoreCase).Count
    End Function

    ''' <summary>
    ''' Request text for schema checks, which includes the current report context but not
    ''' conversation SQL, repair feedback or assistant text.
    ''' </summary>
    Private Function BuildSchemaKnowledgeRequestText(context As ReportBuilderRequestContext) As String
        If context Is Nothing Then Return ""
        Return String.Join(" ",
                           InvokeBuildEffectiveTaskRequest(context),
                           If(context.LatestUserMessage, ""),
                           If(context.PriorSubstantiveUserMessage, ""),
                           If(context.CurrentReportContext, ""),
                           If(context.CurrentOpenedReportSql, ""),
                           If(context.ViewName, "")).Trim()
    End Function

    ''' <summary>
    ''' Field tokens with the schema stop tokens removed as well.
    ''' </summary>
    Private Function ExtractSchemaKnowledgeTokens(text As String) As HashSet(Of String)
        Dim tokens = ExtractKnowledgeFieldTokens(text)
        For Each stopToken In ReportBuilderKnowledgeTextScoringService.GetSchemaKnowledgeStopTokens()
            tokens.Remove(stopToken)
        Next
        Return tokens
    End Function

    ''' <summary>
    ''' Checks whether a successful query's output shape and pattern fit the request, with a filter
    ''' safeguard.
    ''' </summary>
    Private Function HasFullSuccessfulQueryPatternShapeOverlap(
        context As ReportBuilderRequestContext,
        query As KnowledgeSuccessfulQuery,
        policy As KnowledgeContextPolicy) As Boolean

        If context Is Nothing OrElse query Is Nothing Then Return False
        Dim requestText = BuildFocusedRequestOverlapText(context)
        ' When the request asks for filtering, a query with no top-level WHERE clause is rejected
        ' outright.
        If RequestHasGroundedFilterRequirement(context) AndAlso
           String.IsNullOrWhiteSpace(ReportBuilderSqlShapeService.ExtractTopLevelWhereClause(query.Sql)) Then Return False

        Dim requestTokens = ExtractKnowledgeFieldTokens(requestText)
        Dim sourceText = String.Join(" ",
                                     String.Join(" ", If(query.ResultColumns, New List(Of String)())),
                                     If(query.OutputShapeSignature, ""),
                                     If(query.PatternSignature, ""))
        Dim sourceTokens = ExtractKnowledgeFieldTokens(sourceText)
        Dim fieldOverlap = requestTokens.Intersect(sourceTokens, StringComparer.OrdinalIgnoreCase).Count
        ' The threshold is never below 2: a policy minimum of 1 gives 2, and a minimum of 3 gives
        ' 3.
        Dim minimumFieldOverlap = If(policy Is Nothing, 2, Math.Max(2, policy.MinSuccessfulQueryFieldOverlap))
        If fieldOverlap >= minimumFieldOverlap Then Return True
        ' Matching on description words alone is allowed only when no filter is required, since
        ' such a match says nothing about filters.
        If Not RequestHasGroundedFilterRequirement(context) AndAlso
           HasNamedSuccessfulQueryPatternOverlap(context, query) Then Return True

        ' Final route: the query's WHERE columns must appear in the request and at least one
        ' output field must overlap.
        Dim sqlWhere = ReportBuilderSqlShapeService.ExtractTopLevelWhereClause(query.Sql)
        If Not String.IsNullOrWhiteSpace(sqlWhere) Then
            Dim groundingTokens = ExtractFilterGroundingTokens(requestText)
            If ExtractSqlFilterPredicateTokens(sqlWhere).Intersect(groundingTokens, StringComparer.OrdinalIgnoreCase).Any() AndAlso
               fieldOverlap >= 1 Then Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Compares subject words of the user's own messages with the query's description, request,
    ''' promoted name and explanation.
    ''' </summary>
    Private Function HasNamedSuccessfulQueryPatternOverlap(
        context As ReportBuilderRequestContext,
        query As KnowledgeSuccessfulQuery) As Boolean

        If context Is Nothing OrElse query Is Nothing Then Return False
        Dim requestText = String.Join(" ", InvokeBuildEffectiveTaskRequest(context), If(context.LatestUserMessage, ""), If(context.PriorSubstantiveUserMessage, ""))
        Dim sourceText = String.Join(" ", If(query.Description, ""), If(query.UserRequest, ""), If(query.PromotedExampleReportName, ""), If(query.Explanation, ""))
        ' Subject tokens include singular/plural variants, so a request saying order and a query
        ' saying orders already share two tokens, order and orders, and pass the threshold of 2.
        Dim requestSubjects = New HashSet(Of String)(ExtractKnowledgeSubjectTokens(requestText).Where(Function(token) token.Length >= 3), StringComparer.OrdinalIgnoreCase)
        Dim sourceSubjects = New HashSet(Of String)(ExtractKnowledgeSubjectTokens(sourceText).Where(Function(token) token.Length >= 3), StringComparer.OrdinalIgnoreCase)
        If requestSubjects.Count = 0 OrElse sourceSubjects.Count = 0 Then Return False
        Return requestSubjects.Intersect(sourceSubjects, StringComparer.OrdinalIgnoreCase).Count >= 2

    End Function

    ''' <summary>
    ''' Treats the request as filter-bearing when it uses a filtering or comparison word, a
    ''' four-digit year from 1900 to 2099, or a slash date; "sales in 2023" qualifies, "top
    ''' customers" does not.
    ''' </summary>
    Private Function RequestHasGroundedFilterRequirement(context As ReportBuilderRequestContext) As Boolean
        Dim requestText = String.Join(" ", InvokeBuildEffectiveTaskRequest(context), If(context?.LatestUserMessage, ""))
        If String.IsNullOrWhiteSpace(requestText) Then Return False
        If Regex.IsMatch(requestText, "\b(?:filter|where|only|listed|since|before|after|between|from|through|greater|less|equal|equals)\b", RegexOptions.IgnoreCase) Then Return True
        Return Regex.IsMatch(requestText, "\b(?:19|20)\d{2}\b") OrElse
               Regex.IsMatch(requestText, "\b\d{1,2}/\d{1,2}/\d{2,4}\b")
    End Function

    ''' <summary>
    ''' The anchor is the example's name, source view and the table names in its SQL template.
    ''' </summary>
    Private Shared Function BuildExampleSubjectAnchorText(report As KnowledgeExampleReport) As String
        If report Is Nothing Then Return ""
        Return String.Join(" ",
                           If(report.Name, ""),
                           If(report.SourceViewName, ""),
                           String.Join(" ", ReportBuilderSqlShapeService.ExtractSqlTableSequence(report.SqlTemplate)))
    End Function

    ''' <summary>
    ''' Extra evidence for multi-table examples; templates with fewer than 2 tables are rejected.
    ''' </summary>
    Private Function HasSavedExampleSqlEvidenceOverlap(
        requestText As String,
        report As KnowledgeExampleReport,
        exampleText As String,
        lexicalOverlap As Integer,
        identifierOverlap As Integer) As Boolean

        If report Is Nothing OrElse String.IsNullOrWhiteSpace(requestText) OrElse String.IsNullOrWhiteSpace(report.SqlTemplate) Then Return False
        Dim sqlTables = ReportBuilderSqlShapeService.ExtractSqlTableSequence(report.SqlTemplate)
        If sqlTables.Count < 2 Then Return False

        Dim sourceText = String.Join(" ", If(exampleText, ""), String.Join(" ", sqlTables))
        Dim requestFields = ExtractKnowledgeFieldTokens(requestText)
        ' With no request fields, 2 shared identifiers decide.
        If requestFields.Count = 0 Then Return identifierOverlap >= 2
        Dim sourceFields = ExtractKnowledgeFieldTokens(sourceText)
        Dim fieldOverlap = requestFields.Intersect(sourceFields, StringComparer.OrdinalIgnoreCase).Count
        ' Three shared field tokens between the request and the example text plus table names are
        ' enough by themselves.
        If fieldOverlap >= 3 Then Return True

        Dim sqlFields = ExtractKnowledgeFieldTokens(String.Join(" ", sqlTables))
        Dim sqlFieldOverlap = requestFields.Intersect(sqlFields, StringComparer.OrdinalIgnoreCase).Count
        ' Otherwise 2 shared identifiers, or 2 shared fields backed by lexical overlap of 2 or by
        ' a field that names one of the tables.
        Return identifierOverlap >= 2 OrElse (fieldOverlap >= 2 AndAlso (lexicalOverlap >= 2 OrElse sqlFieldOverlap > 0))
    End Function

    ''' <summary>
    ''' The anchor is the query's description, original request and the table names in its SQL.
    ''' </summary>
    Private Shared Function BuildSuccessfulQuerySubjectAnchorText(query As KnowledgeSuccessfulQuery) As String
        If query Is Nothing Then Return ""
        Return String.Join(" ",
                           If(query.Description, ""),
                           If(query.UserRequest, ""),
                           String.Join(" ", ReportBuilderSqlShapeService.ExtractSqlTableSequence(query.Sql)))
    End Function

    ''' <summary>
    ''' True when the request and the candidate share a subject word, counting singular/plural
    ''' variants.
    ''' </summary>
    Private Function HasSubjectAnchorOverlap(requestText As String, candidateAnchorText As String) As Boolean
        Dim requestSubjectTokens = ExtractKnowledgeSubjectTokens(requestText)
        ' If every request word is a weak anchor, the check falls back to raw grounding tokens so
        ' such requests can still match.
        If requestSubjectTokens.Count = 0 Then
            Dim requestFilterTokens = ExtractFilterGroundingTokens(requestText)
            Dim candidateFilterTokens = ExtractFilterGroundingTokens(candidateAnchorText)
            Return requestFilterTokens.Count > 0 AndAlso candidateFilterTokens.Count > 0 AndAlso
                   requestFilterTokens.Intersect(candidateFilterTokens, StringComparer.OrdinalIgnoreCase).Any()
        End If

        Dim anchorTokens = ExtractKnowledgeSubjectTokens(candidateAnchorText)
        Return anchorTokens.Count > 0 AndAlso requestSubjectTokens.Intersect(anchorTokens, StringComparer.OrdinalIgnoreCase).Any()
    End Function

    ''' <summary>
    ''' Checks field overlap between the request and the query's full text, including its SQL.
    ''' </summary>
    Private Function HasStrongSuccessfulQueryContextOverlap(
        context As ReportBuilderRequestContext,
        query As KnowledgeSuccessfulQuery,
        policy As KnowledgeContextPolicy) As Boolean

        If query Is Nothing Then Return False
        Dim requestText = BuildFocusedRequestOverlapText(context)
        Dim queryText = String.Join(" ",
                                    If(query.UserRequest, ""),
                                    If(query.Description, ""),
                                    If(query.Explanation, ""),
                                    String.Join(" ", If(query.ResultColumns, New List(Of String)())),
                                    If(query.Sql, ""))

        Dim requestFields = ExtractKnowledgeFieldTokens(requestText)
        Dim queryFields = ExtractKnowledgeFieldTokens(queryText)
        If requestFields.Count = 0 Then
            Return ReportBuilderKnowledgeTextScoringService.CountIdentifierOverlap(requestText, queryText) >= 2
        End If

        ' Unlike the shape check, a policy here may lower the threshold to 1; with no policy it is
        ' 2.
        Dim minimumFieldOverlap = If(policy Is Nothing, 2, Math.Max(1, policy.MinSuccessfulQueryFieldOverlap))
        Return requestFields.Intersect(queryFields, StringComparer.OrdinalIgnoreCase).Count >= minimumFieldOverlap
    End Function

    ''' <summary>
    ''' Grounding tokens minus weak anchor tokens, then widened with singular/plural variants.
    ''' </summary>
    Private Function ExtractKnowledgeSubjectTokens(text As String) As HashSet(Of String)
        Dim tokens = ExtractFilterGroundingTokens(text)
        For Each stopToken In ReportBuilderKnowledgeTextScoringService.GetWeakKnowledgeAnchorTokens()
            tokens.Remove(stopToken)
        Next

        AddKnowledgeSubjectVariants(tokens)
        Return tokens
    End Function

    ''' <summary>
    ''' Adds one naive singular or plural form for each token, so "orders" gains "order", "item"
    ''' gains "items", and "abc" gains nothing.
    ''' </summary>
    Private Shared Sub AddKnowledgeSubjectVariants(tokens As HashSet(Of String))
        If tokens Is Nothing OrElse tokens.Count = 0 Then Return

        Dim variants = New List(Of String)()
        ' Enumerates a snapshot and collects variants first, because adding to the set while
        ' enumerating it would throw.
        For Each token In tokens.ToList()
            If token.EndsWith("s", StringComparison.OrdinalIgnoreCase) AndAlso token.Length > 4 Then
                variants.Add(token.Substring(0, token.Length - 1))
            ElseIf token.Length > 3 Then
                variants.Add(token & "s")
            End If
        Next

        For Each [variant] In variants
            If Not String.IsNullOrWhiteSpace([variant]) Then tokens.Add([variant])
        Next
    End Sub

    ''' <summary>
    ''' Tokens of a WHERE clause with quoted literals blanked, so literal values are not mistaken
    ''' for column names.
    ''' </summary>
    Private Shared Function ExtractSqlFilterPredicateTokens(whereClause As String) As HashSet(Of String)
        ' Doubled quotes are consumed inside a literal, so Status = 'O''Neil' leaves only the
        ' token status.
        Dim sanitizedWhere = Regex.Replace(If(whereClause, ""), "'(?:''|[^'])*'", " ")
        Dim tokens = ExtractFilterGroundingTokens(sanitizedWhere)
        For Each keyword In GetSqlFilterKeywordTokens()
            tokens.Remove(keyword)
        Next
        Return tokens
    End Function

    ''' <summary>
    ''' Creates a new case-insensitive set for each call.
    ''' </summary>
    Private Shared Function ExtractFilterGroundingTokens(text As String) As HashSet(Of String)
        Dim tokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        AddFilterGroundingTokens(tokens, text)
        Return tokens
    End Function

    ''' <summary>
    ''' Each alphanumeric or underscore run is added whole and as underscore parts, so customer_id
    ''' gives customer_id, customer and id; characters outside A-Z, 0-9 and underscore split tokens.
    ''' </summary>
    Private Shared Sub AddFilterGroundingTokens(tokens As HashSet(Of String), text As String)
        If tokens Is Nothing OrElse String.IsNullOrWhiteSpace(text) Then Return

        For Each match As Match In Regex.Matches(text, "[A-Za-z0-9_]+")
            Dim value = match.Value.Trim().ToLowerInvariant()
            If String.IsNullOrWhiteSpace(value) Then Continue For

            AddSingleFilterToken(tokens, value)
            For Each part In value.Split({"_"c}, StringSplitOptions.RemoveEmptyEntries)
                AddSingleFilterToken(tokens, part)
            Next
        Next

    End Sub

    ''' <summary>
    ''' SQL keywords are filtered out here, so no grounding token set ever contains them.
    ''' </summary>
    Private Shared Sub AddSingleFilterToken(tokens As HashSet(Of String), token As String)
        If tokens Is Nothing OrElse String.IsNullOrWhiteSpace(token) Then Return

        Dim normalized = token.Trim().ToLowerInvariant()
        If normalized.Length = 0 OrElse GetSqlFilterKeywordTokens().Contains(normalized) Then Return

        tokens.Add(normalized)
    End Sub

    ''' <summary>
    ''' The Static local is built once and shared by all calls; callers only read it, so it must not
    ''' be modified.
    ''' </summary>
    Private Shared Function GetSqlFilterKeywordTokens() As HashSet(Of String)
        Static keywordTokens As New HashSet(Of String)(New String() {
            "and", "or", "not", "null", "is", "in", "like", "between", "exists",
            "select", "from", "where", "join", "inner", "left", "right", "full", "outer", "on",
            "case", "when", "then", "else", "end", "as",
            "coalesce", "ltrim", "rtrim", "cast", "convert", "dateadd", "datediff", "getdate", "dbo"
        }, StringComparer.OrdinalIgnoreCase)
        Return keywordTokens
    End Function

    Private Function InvokeBuildEffectiveTaskRequest(context As ReportBuilderRequestContext) As String
        ' Without the callback, the trimmed EffectiveUserRequest is used, with null treated as
        ' empty.
        If _callbacks.BuildEffectiveTaskRequest Is Nothing Then Return If(context?.EffectiveUserRequest, "").Trim()
        Return _callbacks.BuildEffectiveTaskRequest.Invoke(context)
    End Function

    Private Function InvokeResolveExistingConversationSql(context As ReportBuilderRequestContext) As String
        ' Without the callback there is no earlier conversation SQL, so an empty string is used.
        If _callbacks.ResolveExistingConversationSql Is Nothing Then Return ""
        Return _callbacks.ResolveExistingConversationSql.Invoke(context)
    End Function

    Private Function InvokeAreSqlFiltersGroundedForDirectReuse(context As ReportBuilderRequestContext, sql As String) As Boolean
        ' Without the callback every SQL counts as filter-grounded, so reuse then depends only on
        ' the other checks.
        If _callbacks.AreSqlFiltersGroundedForDirectReuse Is Nothing Then Return True
        Return _callbacks.AreSqlFiltersGroundedForDirectReuse.Invoke(context, sql)
    End Function

End Class
