' Records failed report-builder validation or execution as a pending repair on the chat context,
' and logs the outcome and a learning candidate. It also sends SQL queries from the chat to the
' search button to be run. StoreReportBuilderPendingRepair and ClearReportBuilderPendingRepair
' manage a repair chain through BuilderChatContextRegistry, and
' DetermineReportBuilderRepairLessonKind later reads the first-issue fields they set. The run path
' goes through TryExecuteReportBuilderQueryAfterValidation, then
' PrepareReportBuilderProgrammaticRunContext, then btnSearch.PerformClick. Prepare fills the
' shared builderChatAutoRun fields, and RegisterReportBuilderRunEvidenceBeforeDispatch compares
' its inputs against them to label a dispatch programmatic or manual. The other helpers parse SQL
' projections and predicates, or build text deltas for the chat.
Imports System.Threading
Imports System.Text
Imports System.Text.RegularExpressions
Imports DevExpress.XtraBars.Ribbon
Imports Microsoft.Extensions.AI

Partial Public Class VDMMain
    Inherits RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' User request revision taken from the chat context when a programmatic run is prepared; it is
    ''' 0 when no context was registered.
    ''' </summary>
    Private builderChatAutoRunUserRequestRevision As Long

    ''' <summary>
    ''' Does nothing unless both the connection name and the chat id are non-blank. Failures while
    ''' getting the fingerprint or provider metadata are swallowed, so the outcome is still
    ''' persisted, with blank provider fields if needed.
    ''' </summary>
    Private Sub RecordReportBuilderRetrievalOutcome(connectionName As String, chatId As String, outcomeKind As String, outcomeScore As Double, issueSummary As String, resultRowCount As Integer, Optional expectedUserRequestRevision As Long = 0L)
        Dim normalizedConnectionName As String = If(connectionName, "").Trim()
        If Not String.IsNullOrWhiteSpace(normalizedConnectionName) AndAlso Not String.IsNullOrWhiteSpace(chatId) Then
            Dim providerInfo As ReportBuilderProviderInfo = Nothing
            Dim schemaFingerprint As String = ""
            Try
                ' The provider info and fingerprint come from this call when it supplies them;
                ' provider info missing afterwards is resolved from metadata instead.
                ReportBuilderSchemaFingerprintService.TryBuildFingerprint(normalizedConnectionName, providerInfo, schemaFingerprint)
                If providerInfo Is Nothing Then
                    providerInfo = ReportBuilderProviderMetadataService.ResolveProviderInfo(normalizedConnectionName)
                End If
            Catch ex As Exception
                ' If the fingerprint call threw, provider info is looked up once more here; if
                ' that also fails it stays Nothing.
                If providerInfo Is Nothing Then
                    Try
                        providerInfo = ReportBuilderProviderMetadataService.ResolveProviderInfo(normalizedConnectionName)
                    Catch ex2 As Exception
                        providerInfo = Nothing
                    End Try
                End If
            End Try
            ' When provider info is missing, the provider kind and version are stored as empty
            ' strings. The revision defaults to 0 when the caller does not pass one.
            ReportBuilderKnowledgeOutcomeTracker.PersistLatestOutcome(normalizedConnectionName, chatId, ResolveBuilderChatConversationInstanceId(chatId), If(providerInfo?.ProviderKind, ""), If(providerInfo?.ProviderVersion, ""), schemaFingerprint, outcomeKind, outcomeScore, issueSummary, resultRowCount, expectedUserRequestRevision)
        End If
    End Sub

    ''' <summary>
    ''' Serializes a candidate into an indented JSON fixture marked requiresReview, for manual
    ''' curation. A Nothing candidate yields an empty string.
    ''' </summary>
    Private Function BuildReportBuilderLearningCandidateFixtureJson(candidate As KnowledgeLearningCandidate) As String
        If candidate Is Nothing Then
            Return ""
        End If
        ' The effective user request wins over the raw one. For SQL, the failed SQL is preferred,
        ' then the plain SQL, then the corrected SQL.
        Dim userRequest As String = FirstReportBuilderLearningText(candidate.EffectiveUserRequest, candidate.UserRequest)
        Dim candidateSql As String = FirstReportBuilderLearningText(candidate.FailedSql, candidate.Sql, candidate.CorrectedSql)
        ' Example: if the normalized kind is "invalid_column" and Id is "abc", the id is
        ' "learning-invalid-column-abc". A blank Id gets a random 32-hex GUID, so repeated calls
        ' give different ids.
        Dim fixtureId As String = String.Format("learning-{0}-{1}", ConnectionKnowledgeStore.NormalizeLearningCandidateKind(candidate.CandidateKind).Replace("_", "-"), If(String.IsNullOrWhiteSpace(candidate.Id), Guid.NewGuid().ToString("N"), candidate.Id))
        Return Newtonsoft.Json.JsonConvert.SerializeObject(New With {
            .id = fixtureId,
            .category = "learning-candidate",
            .description = String.Format("Curate this candidate captured from {0}.", If(candidate.SourceEventType, "").Trim()),
            .input = New With {
                .requiresReview = True,
                .userRequest = userRequest,
                .sql = candidateSql,
                .connectionName = ResolveReportBuilderValidationConnectionName(candidate.SourceChatId)
            },
            .curation = New With {
                .notes = "Review the captured SQL, schema context, and expected behavior before moving this into fixtures.",
                .reasonCode = If(candidate.ReasonCode, ""),
                .candidateKind = If(candidate.CandidateKind, ""),
                .state = If(candidate.State, "")
            }
        }, Newtonsoft.Json.Formatting.Indented)
    End Function

    ''' <summary>
    ''' Returns the first value that is not blank, trimmed. Example: ("  ", " x ", "y") gives "x".
    ''' It returns "" for a Nothing array or when every value is blank.
    ''' </summary>
    Private Shared Function FirstReportBuilderLearningText(ParamArray values As String()) As String
        If values Is Nothing Then
            Return ""
        End If
        For Each value As String In values
            If Not String.IsNullOrWhiteSpace(value) Then
                Return value.Trim()
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Checks run in order, and the rule code always beats the feedback text. An exact
    ''' COMPARE_LITERAL comes first, then any code containing COLUMN, so "TABLE_COLUMN" gives
    ''' invalid_column. A null context leaves both strings empty and falls through to
    ''' output_shape_repair.
    ''' </summary>
    Private Shared Function DetermineReportBuilderRepairLessonKind(context As BuilderChatContext) As String
        Dim ruleCode As String = If(context?.PendingRepairIssueRuleCode, "").Trim()
        Dim feedback As String = If(context?.PendingRepairFeedback, "").Trim()
        If String.Equals(ruleCode, "COMPARE_LITERAL", StringComparison.OrdinalIgnoreCase) Then
            Return "literal_type_mismatch"
        ElseIf ruleCode.IndexOf("COLUMN", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return "invalid_column"
        ElseIf ruleCode.IndexOf("OBJECT", StringComparison.OrdinalIgnoreCase) >= 0 OrElse ruleCode.IndexOf("TABLE", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return "invalid_table"
        ElseIf feedback.IndexOf("join", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return "join_repair"
        Else
            Return "output_shape_repair"
        End If
    End Function

    ''' <summary>
    ''' Finds the first comparison on the given column. It allows an optional qualifier, then one of
    ''' the listed operators, then a parenthesized list without nested parentheses, a quoted string
    ''' with doubled quotes, or a bare token. Inner whitespace is collapsed. Example: "WHERE
    ''' o.Status   =  'A'" with Status gives "o.Status = 'A'". It returns "" when the inputs are
    ''' blank or nothing matches.
    ''' </summary>
    Private Shared Function ExtractComparablePredicateFragment(sql As String, columnName As String) As String
        Dim sqlText As String = If(sql, "").Trim()
        Dim column As String = If(columnName, "").Trim()
        If String.IsNullOrWhiteSpace(sqlText) OrElse String.IsNullOrWhiteSpace(column) Then
            Return ""
        End If
        ' The column name is regex-escaped, so characters such as "$" or "." match literally. The
        ' (?is) flags make the operators case-insensitive and let the pattern span newlines.
        Dim pattern As String = String.Format("(?is)(?:\b[A-Za-z_][A-Za-z0-9_$#]*\s*\.\s*)?\b{0}\b\s*(?:=|<>|!=|>=|<=|>|<|LIKE|NOT\s+LIKE|IN|NOT\s+IN)\s*(?:\([^\)]*\)|'(?:''|[^'])*'|[A-Za-z0-9_\.\[\]-]+)", Regex.Escape(column))
        Dim predicateMatch As Match = Regex.Match(sqlText, pattern)
        If predicateMatch.Success Then
            Return Regex.Replace(predicateMatch.Value, "\s+", " ").Trim()
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Accepts a failure only when typeValidation allows automatic repair or, with no
    ''' typeValidation, when databaseFailure is a DatabaseSql failure. Other failures and blank chat
    ''' id or SQL leave everything unchanged.
    ''' </summary>
    Private Sub StoreReportBuilderPendingRepair(chatId As String, connectionName As String, sql As String, feedback As String, validationSource As String, Optional typeValidation As ReportBuilderTypeValidationResult = Nothing, Optional databaseFailure As ReportBuilderDatabaseFailure = Nothing)
        If String.IsNullOrWhiteSpace(chatId) OrElse String.IsNullOrWhiteSpace(sql) Then
            Return
        End If
        If typeValidation IsNot Nothing Then
            If Not ReportBuilderSqlAuthority.CanAutomaticallyRepair(typeValidation) Then
                Return
            End If
        ElseIf databaseFailure Is Nothing OrElse databaseFailure.Kind <> ReportBuilderDatabaseFailureKind.DatabaseSql Then
            Return
        End If

        Dim context As BuilderChatContext = Nothing
        ' A chat with no registered context gets a new one here; the Upsert at the end registers
        ' it.
        If Not BuilderChatContextRegistry.TryGet(chatId, context) OrElse context Is Nothing Then
            context = New BuilderChatContext With {.ChatId = chatId, .ConnectionName = connectionName}
        End If
        ' Only the first issue feeds the PendingRepairIssue fields. A Nothing issue list counts as
        ' empty.
        Dim firstIssue As ReportBuilderTypeValidationIssue = If(typeValidation?.Issues, New List(Of ReportBuilderTypeValidationIssue)()).FirstOrDefault()
        Dim sqlSignature As String = ReportBuilderSqlAuthority.Signature(sql)
        ' The current repair chain continues only if the conversation instance, user request
        ' revision and connection all still match, and the failing SQL has the same signature as
        ' the SQL last returned in the chain. That last case means the returned repair failed
        ' again. Anything else starts a new chain with fresh counters.
        If Not (Not String.IsNullOrWhiteSpace(context.PendingRepairChainId) AndAlso
                String.Equals(context.PendingRepairConversationInstanceId, context.ConversationInstanceId, StringComparison.Ordinal) AndAlso
                context.PendingRepairSourceUserRequestRevision = context.LatestUserRequestRevision AndAlso
                String.Equals(context.PendingRepairConnectionName, connectionName, StringComparison.OrdinalIgnoreCase) AndAlso
                Not String.IsNullOrWhiteSpace(context.PendingRepairLastReturnedSqlSignature) AndAlso
                String.Equals(context.PendingRepairLastReturnedSqlSignature, sqlSignature, StringComparison.OrdinalIgnoreCase)) Then
            context.PendingRepairChainId = Guid.NewGuid().ToString("N")
            context.PendingRepairConversationInstanceId = If(context.ConversationInstanceId, "").Trim()
            context.PendingRepairSourceUserRequestRevision = context.LatestUserRequestRevision
            context.PendingRepairRootSqlSignature = sqlSignature
            context.PendingRepairLastReturnedSqlSignature = ""
            context.PendingRepairAutomaticAttemptCount = 0
            context.PendingRepairAttemptCount = 0
        End If
        context.PendingRepairFailedSql = sql.Trim()
        context.PendingRepairFeedback = If(feedback, "").Trim()
        context.PendingRepairValidationSource = If(validationSource, "").Trim()
        context.PendingRepairConnectionName = If(connectionName, "").Trim()
        ' Example: a new chain goes from 0 to 1, and a continued chain at 2 goes to 3. Math.Max
        ' keeps the count at least 1.
        context.PendingRepairAttemptCount = Math.Max(1, context.PendingRepairAttemptCount + 1)
        context.PendingRepairCreatedAtUtc = DateTime.UtcNow
        context.LastFailedSql = context.PendingRepairFailedSql
        context.LastFailureFeedback = context.PendingRepairFeedback
        context.LastFailureValidationSource = context.PendingRepairValidationSource
        context.LastFailureUpdatedAtUtc = context.PendingRepairCreatedAtUtc
        If context.WorkingContext Is Nothing Then
            context.WorkingContext = New ReportBuilderWorkingContext()
        End If
        If context.WorkingContext.ValidationEvidence Is Nothing Then
            context.WorkingContext.ValidationEvidence = New ReportBuilderValidationEvidence()
        End If
        ' Database failures carry no typeValidation, so they are recorded as "failed" with scope
        ' "unavailable". Otherwise the lowercased outcome enum name is used.
        context.WorkingContext.ValidationEvidence.LastOutcome = If(typeValidation Is Nothing, "failed", typeValidation.Outcome.ToString().ToLowerInvariant())
        context.WorkingContext.ValidationEvidence.LastValidationScope = If(typeValidation?.ValidationScope, "unavailable").Trim().ToLowerInvariant()
        context.WorkingContext.ValidationEvidence.LastValidationSource = If(validationSource, "").Trim()
        context.WorkingContext.ValidationEvidence.LastValidatedSqlSignature = sqlSignature
        context.WorkingContext.ValidationEvidence.LastSchemaFingerprint = If(typeValidation?.SchemaFingerprint, "").Trim()
        ' Evidence issues are replaced on every call, not added to, so they always describe the
        ' latest failure only.
        context.WorkingContext.ValidationEvidence.Issues.Clear()
        If firstIssue IsNot Nothing Then
            context.PendingRepairIssueRuleCode = If(firstIssue.RuleCode, "").Trim()
            context.PendingRepairIssueTableKey = If(firstIssue.TableKey, "").Trim()
            context.PendingRepairIssueColumnName = If(firstIssue.ColumnName, "").Trim()
            context.PendingRepairIssueRawType = If(firstIssue.RawType, "").Trim()
            context.PendingRepairIssueLogicalType = ReportBuilderSchemaMetadataHelpers.LogicalTypeToText(firstIssue.LogicalType)
            context.PendingRepairIssueSqlFragment = If(firstIssue.SqlFragment, "").Trim()
            context.PendingRepairIssueHint = If(firstIssue.Hint, "").Trim()
        Else
            context.PendingRepairIssueRuleCode = ""
            context.PendingRepairIssueTableKey = ""
            context.PendingRepairIssueColumnName = ""
            context.PendingRepairIssueRawType = ""
            context.PendingRepairIssueLogicalType = ""
            context.PendingRepairIssueSqlFragment = ""
            context.PendingRepairIssueHint = ""
        End If
        If typeValidation?.Issues IsNot Nothing Then
            For Each issue As ReportBuilderTypeValidationIssue In typeValidation.Issues
                If issue IsNot Nothing Then
                    context.WorkingContext.ValidationEvidence.Issues.Add(New ReportBuilderValidationIssueEvidence With {
                        .RuleCode = If(issue.RuleCode, "").Trim(),
                        .TableKey = If(issue.TableKey, "").Trim(),
                        .ColumnName = If(issue.ColumnName, "").Trim(),
                        .RawType = If(issue.RawType, "").Trim(),
                        .LogicalType = ReportBuilderSchemaMetadataHelpers.LogicalTypeToText(issue.LogicalType),
                        .SqlFragment = If(issue.SqlFragment, "").Trim(),
                        .Hint = If(issue.Hint, "").Trim()
                    })
                End If
            Next
        End If
        context.WorkingContext.ValidationEvidence.UpdatedAtUtc = DateTime.UtcNow
        ' Persisted only after all fields are set. The outcome and candidate are recorded after
        ' this call.
        BuilderChatContextRegistry.Upsert(context)
        ' The outcome kind is execution_failed only when the source is "database_execution"
        ' (case-insensitive); otherwise it is validation_failed. The score is fixed at -0.5 with
        ' zero rows, tied to the revision current at storage.
        RecordReportBuilderRetrievalOutcome(connectionName, chatId, If(String.Equals(validationSource, "database_execution", StringComparison.OrdinalIgnoreCase), "execution_failed", "validation_failed"), -0.5, feedback, 0, context.LatestUserRequestRevision)
        RecordReportBuilderLearningCandidate(connectionName, BuildReportBuilderPendingRepairLearningCandidate(context, connectionName, sql, feedback, validationSource, typeValidation))
    End Sub

    ''' <summary>
    ''' Resets every pending-repair field, including the chain id and counters, so the next store
    ''' always starts a new chain. The LastFailure fields and the validation evidence are kept.
    ''' </summary>
    Private Shared Sub ClearReportBuilderPendingRepair(context As BuilderChatContext)
        If context Is Nothing Then
            Return
        End If
        context.PendingRepairFailedSql = ""
        context.PendingRepairFeedback = ""
        context.PendingRepairValidationSource = ""
        context.PendingRepairConnectionName = ""
        context.PendingRepairAttemptCount = 0
        context.PendingRepairChainId = ""
        context.PendingRepairConversationInstanceId = ""
        context.PendingRepairSourceUserRequestRevision = 0L
        context.PendingRepairRootSqlSignature = ""
        context.PendingRepairLastReturnedSqlSignature = ""
        context.PendingRepairAutomaticAttemptCount = 0
        context.PendingRepairCreatedAtUtc = Nothing
        context.PendingRepairIssueRuleCode = ""
        context.PendingRepairIssueTableKey = ""
        context.PendingRepairIssueColumnName = ""
        context.PendingRepairIssueRawType = ""
        context.PendingRepairIssueLogicalType = ""
        context.PendingRepairIssueSqlFragment = ""
        context.PendingRepairIssueHint = ""
    End Sub

    ''' <summary>
    ''' Returns output column names in projection order, with case-insensitive duplicates removed
    ''' and the first one kept. Blank SQL, or SQL with no SELECT...FROM match, gives an empty list.
    ''' </summary>
    Private Function ExtractReportBuilderProjectedColumns(sql As String) As List(Of String)
        Dim columns As New List(Of String)()
        If String.IsNullOrWhiteSpace(sql) Then
            Return columns
        End If
        ' The lazy match takes the text between the first SELECT and the first FROM after it.
        Dim projectionMatch As Match = Regex.Match(sql, "(?is)\bSELECT\b\s+(?<projection>.*?)\bFROM\b")
        If Not projectionMatch.Success Then
            Return columns
        End If
        For Each token As String In SplitSqlProjectionTokens(projectionMatch.Groups("projection").Value)
            Dim projectionAlias As String = ExtractProjectionAlias(token)
            If Not String.IsNullOrWhiteSpace(projectionAlias) AndAlso Not columns.Any(Function(existing) String.Equals(existing, projectionAlias, StringComparison.OrdinalIgnoreCase)) Then
                columns.Add(projectionAlias)
            End If
        Next
        Return columns
    End Function

    ''' <summary>
    ''' Splits a projection on commas at paren depth 0 that are outside single quotes, double quotes
    ''' and brackets. Example: "a, COALESCE(b, c) AS x, 'p,q' AS y" gives three tokens. Tokens are
    ''' not trimmed, and the caller trims them.
    ''' </summary>
    Private Shared Function SplitSqlProjectionTokens(projection As String) As List(Of String)
        Dim tokens As New List(Of String)()
        If String.IsNullOrWhiteSpace(projection) Then
            Return tokens
        End If
        Dim current As New StringBuilder()
        Dim depth As Integer = 0
        Dim inSingleQuote As Boolean = False
        Dim inDoubleQuote As Boolean = False
        Dim inBracket As Boolean = False
        For Each ch As Char In projection
            Select Case ch
                ' A doubled quote inside a string flips the flag twice, so the quoted state does
                ' not change.
                Case "'"c
                    If Not inDoubleQuote AndAlso Not inBracket Then
                        inSingleQuote = Not inSingleQuote
                    End If
                Case """"c
                    If Not inSingleQuote AndAlso Not inBracket Then
                        inDoubleQuote = Not inDoubleQuote
                    End If
                Case "["c
                    If Not inSingleQuote AndAlso Not inDoubleQuote Then
                        inBracket = True
                    End If
                Case "]"c
                    If inBracket AndAlso Not inSingleQuote AndAlso Not inDoubleQuote Then
                        inBracket = False
                    End If
                Case "("c
                    If Not inSingleQuote AndAlso Not inDoubleQuote AndAlso Not inBracket Then
                        depth += 1
                    End If
                Case ")"c
                    ' A closing paren with no open paren is ignored, so depth never goes negative.
                    If Not inSingleQuote AndAlso Not inDoubleQuote AndAlso Not inBracket AndAlso depth > 0 Then
                        depth -= 1
                    End If
                Case ","c
                    If Not inSingleQuote AndAlso Not inDoubleQuote AndAlso Not inBracket AndAlso depth = 0 Then
                        tokens.Add(current.ToString())
                        current.Clear()
                        ' The comma itself is skipped, not appended to the next token.
                        Continue For
                    End If
            End Select
            current.Append(ch)
        Next
        ' A trailing comma adds no empty final token. Consecutive commas inside the text do give
        ' empty tokens, which yield no alias.
        If current.Length > 0 Then
            tokens.Add(current.ToString())
        End If
        Return tokens
    End Function

    ''' <summary>
    ''' Tries alias forms from most to least explicit: AS [name], AS word, trailing [name], then a
    ''' trailing identifier with an optional single qualifier. Examples: "SUM(x) AS [Total Sales]"
    ''' gives "Total Sales", "t.Name" gives "Name", and "COUNT(*)" gives "" because it ends in ")".
    ''' </summary>
    Private Shared Function ExtractProjectionAlias(token As String) As String
        If String.IsNullOrWhiteSpace(token) Then
            Return ""
        End If
        Dim text As String = token.Trim()
        Dim aliasMatch As Match = Regex.Match(text, "(?is)\bAS\s+\[(?<alias>[^\]]+)\]\s*$")
        If aliasMatch.Success Then
            Return aliasMatch.Groups("alias").Value.Trim()
        End If
        aliasMatch = Regex.Match(text, "(?is)\bAS\s+(?<alias>[A-Z0-9_]+)\s*$")
        If aliasMatch.Success Then
            Return aliasMatch.Groups("alias").Value.Trim()
        End If
        aliasMatch = Regex.Match(text, "\[(?<alias>[^\]]+)\]\s*$")
        If aliasMatch.Success Then
            Return aliasMatch.Groups("alias").Value.Trim()
        End If
        ' Also catches implicit aliases: "price * qty total" gives "total". Case-insensitive
        ' matching lets [A-Z] match lowercase letters.
        aliasMatch = Regex.Match(text, "(?is)(?:[A-Z0-9_]+\.)?(?<alias>[A-Z0-9_]+)\s*$")
        If aliasMatch.Success Then
            Return aliasMatch.Groups("alias").Value.Trim()
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Returns at most two lines: the description, and the first six result columns. Example: eight
    ''' columns list only the first six. Returns "" when neither is present.
    ''' </summary>
    Private Function BuildSuccessfulQueryDelta(successfulQuery As KnowledgeSuccessfulQuery) As String
        If successfulQuery Is Nothing Then
            Return ""
        End If
        Dim builder As New StringBuilder()
        If Not String.IsNullOrWhiteSpace(successfulQuery.Description) Then
            builder.AppendLine(String.Format("Description: {0}", successfulQuery.Description))
        End If
        If successfulQuery.ResultColumns IsNot Nothing AndAlso successfulQuery.ResultColumns.Count > 0 Then
            builder.AppendLine(String.Format("Columns: {0}", String.Join(", ", successfulQuery.ResultColumns.Take(6))))
        End If
        Return builder.ToString().Trim()
    End Function

    ''' <summary>
    ''' Formats each memory with content as "- [Kind/Importance/Scope] content". Entries with blank
    ''' content are dropped, and exact duplicate lines are removed ignoring case. Lines are joined
    ''' with CRLF, giving "" when none remain.
    ''' </summary>
    Private Function BuildMemoryDelta(memories As IEnumerable(Of KnowledgeUserMemory)) As String
        If memories Is Nothing Then
            Return ""
        End If
        Dim lines As List(Of String) = memories _
            .Where(Function(memory As KnowledgeUserMemory) memory IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(memory.Content)) _
            .Select(Function(memory As KnowledgeUserMemory) String.Format("- [{0}/{1}/{2}] {3}", memory.Kind, memory.Importance, memory.Scope, memory.Content.Trim())) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .ToList()
        Return String.Join(vbCrLf, lines)
    End Function

    ''' <summary>
    ''' Sends only when the chat id matches the active chat's Tag (case-insensitive) and there is
    ''' content. Other chats are silently skipped.
    ''' </summary>
    Private Sub InjectReportBuilderKnowledgeDelta(chatId As String, sectionTitle As String, content As String)
        If builderAiChat IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(chatId) AndAlso Not String.IsNullOrWhiteSpace(content) Then
            Dim activeChatId As String = TryCast(builderAiChat.Tag, String)
            If String.Equals(chatId, activeChatId, StringComparison.OrdinalIgnoreCase) Then
                ' The underline has one hyphen per title character. Example: "Memory" gives
                ' "Memory", CRLF, "------", CRLF, then the trimmed content.
                Dim message As String = String.Format("{0}{1}{2}{3}{4}", sectionTitle, vbCrLf, New String("-"c, sectionTitle.Length), vbCrLf, content.Trim())
                ' Sent as a system message with no attachments.
                builderAiChat.SendMessage(GlobalVars.NormalizePromptForChat(message), ChatRole.System, CType(Nothing, List(Of DevExpress.AIIntegration.Blazor.Chat.AIChatUploadFileInfo)))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Turns off RestoreGridLayout and clears the current view's DVGDetails and DVGSummary, when a
    ''' view exists.
    ''' </summary>
    Private Sub ResetAdvancedQueryGridLayoutState()
        GlobalVars.RestoreGridLayout = False
        If GlobalVars.RunInfo.View IsNot Nothing Then
            GlobalVars.RunInfo.View.DVGDetails = Nothing
            GlobalVars.RunInfo.View.DVGSummary = Nothing
        End If
    End Sub

    ''' <summary>
    ''' True only when a context is registered and its connection (ignoring case), conversation
    ''' instance (exact) and latest user request revision all equal the values captured with the
    ''' request. Any change makes the request stale.
    ''' </summary>
    Private Shared Function IsReportBuilderRequestCurrent(chatId As String, connectionName As String, conversationInstanceId As String, requestRevision As Long) As Boolean
        Dim context As BuilderChatContext = Nothing
        Return BuilderChatContextRegistry.TryGet(chatId, context) AndAlso context IsNot Nothing AndAlso String.Equals(context.ConnectionName, connectionName, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(context.ConversationInstanceId, conversationInstanceId, StringComparison.Ordinal) AndAlso context.LatestUserRequestRevision = requestRevision
    End Function

    ''' <summary>
    ''' Fire-and-forget form of the try method; the result is discarded.
    ''' </summary>
    Private Sub ExecuteReportBuilderQueryAfterValidation(chatId As String, validationGeneration As Integer, sql As String)
        TryExecuteReportBuilderQueryAfterValidation(chatId, validationGeneration, sql)
    End Sub

    ''' <summary>
    ''' Each gate returns False before any UI change, so a rejected call has no side effects.
    ''' </summary>
    Private Function TryExecuteReportBuilderQueryAfterValidation(chatId As String, validationGeneration As Integer, sql As String) As Boolean
        If String.IsNullOrWhiteSpace(chatId) OrElse String.IsNullOrWhiteSpace(sql) Then
            Return False
        End If
        If builderAiChat Is Nothing Then
            Return False
        End If
        Dim activeChatId As String = TryCast(builderAiChat.Tag, String)
        If Not String.Equals(chatId, activeChatId, StringComparison.Ordinal) Then
            Return False
        End If
        ' Stops a stale validation from running once a newer generation exists.
        If validationGeneration <> builderChatValidationGeneration Then
            Return False
        End If
        ' A notified generation at or above this one means this validation was already handled,
        ' which blocks a second run.
        If builderChatLastValidationGenerationNotified >= validationGeneration Then
            Return False
        End If
        If Not builderChatAutoRunEnabled Then
            Return False
        End If
        ' The data-protection check runs against the connection resolved for this chat, at the
        ' "before_dispatch" stage.
        If Not IsReportBuilderSqlDataProtected(chatId, ResolveReportBuilderValidationConnectionName(chatId), sql, "before_dispatch") Then
            Return False
        End If
        If btnSearch Is Nothing OrElse Not btnSearch.Enabled Then
            Return False
        End If
        ' Clears the status and switches the UI to the Details page before running.
        UpdateBuilderChatAutomationStatus("")
        GlobalVars.SetTabToDetails = True
        lblSelectedPage.Text = "Details"
        NavigationFrameMain.SelectedPage = NavPageDetails
        NavBarMain.SelectedItem = NavBarItemView
        ' The run context is set before the click so
        ' RegisterReportBuilderRunEvidenceBeforeDispatch, which compares against these fields, can
        ' mark the dispatch as programmatic.
        PrepareReportBuilderProgrammaticRunContext(chatId, ResolveReportBuilderValidationConnectionName(chatId), sql, validationGeneration)
        btnSearch.PerformClick()
        QueueBuilderChatComposerFocusRestore()
        Return True
    End Function

    ''' <summary>
    ''' Fills the shared builderChatAutoRun fields and publishes a run_dispatched status. A missing
    ''' chat id falls back to the active chat's Tag, a missing SQL to the editor text, and a missing
    ''' connection to the resolved one. With no chat id at all, nothing is changed.
    ''' </summary>
    Private Sub PrepareReportBuilderProgrammaticRunContext(chatId As String, connectionName As String, sql As String, Optional validationGeneration As Integer = 0)
        Dim effectiveChatId As String = If(chatId, "").Trim()
        If String.IsNullOrWhiteSpace(effectiveChatId) Then
            effectiveChatId = TryCast(If(builderAiChat Is Nothing, Nothing, builderAiChat.Tag), String)
        End If
        If String.IsNullOrWhiteSpace(effectiveChatId) Then
            Return
        End If
        Dim effectiveSql As String = If(sql, "").Trim()
        If String.IsNullOrWhiteSpace(effectiveSql) Then
            effectiveSql = ResolveCurrentAdvancedQueryEditorSql()
        End If
        Dim effectiveConnectionName As String = If(connectionName, "").Trim()
        If String.IsNullOrWhiteSpace(effectiveConnectionName) Then
            effectiveConnectionName = ResolveReportBuilderValidationConnectionName(effectiveChatId)
        End If
        Dim generation As Integer = validationGeneration
        ' A generation of 0 or less takes a new one by atomically incrementing the shared counter.
        ' Example: counter 7 gives 8, which is stored.
        If generation <= 0 Then
            generation = Interlocked.Increment(builderChatValidationGeneration)
        End If
        builderChatAutoRunValidationGeneration = generation
        builderChatAutoRunChatId = effectiveChatId
        builderChatAutoRunConnectionName = effectiveConnectionName
        builderChatAutoRunSql = effectiveSql
        ' A new run id for each preparation. Register later checks it against the context's
        ' LastWorkflowRunId.
        builderChatAutoRunRunId = Guid.NewGuid().ToString("N")
        Dim context As BuilderChatContext = Nothing
        BuilderChatContextRegistry.TryGet(effectiveChatId, context)
        builderChatAutoRunConversationInstanceId = If(context?.ConversationInstanceId, "")
        builderChatAutoRunUserRequestRevision = If(context Is Nothing, 0L, context.LatestUserRequestRevision)
        ' The status carries the run id and the parameter placeholders found in the SQL.
        ReportBuilderWorkflowStatusService.PublishStatus(effectiveChatId, "run_dispatched", "VDM accepted the report run request. Wait for the app's next run status before saying the run finished or failed.", effectiveSql, "", builderChatAutoRunRunId, ExtractVdmParameterPlaceholders(effectiveSql), False, "", "", 0L, effectiveConnectionName, False, Nothing)
    End Sub

    ''' <summary>
    ''' Records evidence for a query about to run. This happens only for advanced-query views not in
    ''' SQL-view mode, with a blank RunInfo.Type, an active chat, and editor SQL that looks
    ''' read-only.
    ''' </summary>
    Private Sub RegisterReportBuilderRunEvidenceBeforeDispatch()
        If builderAiChat Is Nothing Then
            Return
        End If
        Dim chatId As String = If(TryCast(builderAiChat.Tag, String), "").Trim()
        Dim editorSql As String = ResolveCurrentAdvancedQueryEditorSql()
        If GlobalVars.RunInfo IsNot Nothing AndAlso GlobalVars.RunInfo.View IsNot Nothing AndAlso GlobalVars.RunInfo.View.UseAdvancedQuery AndAlso Not GlobalVars.ViewSQLQuery AndAlso String.IsNullOrWhiteSpace(GlobalVars.RunInfo.Type) AndAlso Not String.IsNullOrWhiteSpace(chatId) AndAlso Not String.IsNullOrWhiteSpace(editorSql) AndAlso IsLikelyReadOnlySql(editorSql) Then
            Dim context As BuilderChatContext = Nothing
            BuilderChatContextRegistry.TryGet(chatId, context)
            Dim conversationInstanceId As String = If(context?.ConversationInstanceId, "").Trim()
            ' Programmatic requires all of these: an auto-run generation above 0, the same chat
            ' id, a non-blank run id that equals the context's LastWorkflowRunId, and prepared SQL
            ' that matches the editor SQL. Anything else counts as manual.
            Dim isProgrammaticRun As Boolean = builderChatAutoRunValidationGeneration > 0 AndAlso
                String.Equals(If(builderChatAutoRunChatId, "").Trim(), chatId, StringComparison.Ordinal) AndAlso
                Not String.IsNullOrWhiteSpace(builderChatAutoRunRunId) AndAlso
                context IsNot Nothing AndAlso
                String.Equals(context.LastWorkflowRunId, builderChatAutoRunRunId, StringComparison.Ordinal) AndAlso
                ReportBuilderSqlMatches(builderChatAutoRunSql, editorSql)
            Dim runId As String = If(isProgrammaticRun, If(builderChatAutoRunRunId, "").Trim(), "")
            If String.IsNullOrWhiteSpace(runId) Then
                runId = Guid.NewGuid().ToString("N")
            End If
            ' Programmatic runs reuse the validation generation. Manual runs take the next
            ' generation from the evidence registry, with a new run id.
            Dim dispatchGeneration As Long = If(isProgrammaticRun, CLng(builderChatAutoRunValidationGeneration), ReportBuilderRunEvidenceRegistry.NextDispatchGeneration())
            Dim evidence As New ReportBuilderRunEvidence With {
                .ChatId = chatId,
                .ConversationInstanceId = conversationInstanceId,
                .RunId = runId,
                .DispatchedSql = editorSql,
                .DispatchedSqlSignature = NormalizeReportBuilderSqlExecutionSignature(editorSql),
                .DispatchGeneration = dispatchGeneration,
                .DispatchedAtUtc = DateTime.UtcNow,
                .Source = If(isProgrammaticRun, "programmatic", "manual")
            }
            ' Registers the evidence with the resolved connection and placeholders, then logs the
            ' same identifiers for the chat.
            ReportBuilderRunEvidenceRegistry.RegisterDispatch(evidence, ResolveReportBuilderValidationConnectionName(chatId), ExtractVdmParameterPlaceholders(editorSql))
            BridgitChatLogger.LogEvent(chatId, "reportbuilder.run_evidence_dispatched", New With {evidence.RunId, evidence.ConversationInstanceId, evidence.DispatchedSqlSignature, evidence.DispatchGeneration, evidence.Source}, ResolveReportBuilderValidationConnectionName(chatId), BridgitChatType.ReportBuilder.ToString())
        End If
    End Sub
End Class
