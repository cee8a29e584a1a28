' Checks whether report builder SQL has a filter or a row cap, and rewrites SQL to cap rows for
' previews using whichever syntax the connection's provider supports. ApplyGuard is the entry
' point: it trims its input, and when the request's pending action is a sample preview it goes
' through ApplyProviderPreviewLimit, which resolves provider capabilities and picks TOP, LIMIT,
' FETCH FIRST or SAMPLE, then logs both SQL versions. Clause detection rests on FindSqlKeyword, a
' character scanner that skips comments, literals and quoted identifiers and tracks parenthesis
' depth. Per-chat pending and approved SQL live in BuilderChatContext objects that are read from
' BuilderChatContextRegistry and written back with Upsert after each change.
Imports System.Text.RegularExpressions

''' <summary>
''' Provides the ReportBuilderUnboundedQueryGuardCallbacks contract.
''' </summary>
Friend NotInheritable Class ReportBuilderUnboundedQueryGuardCallbacks
    ''' <summary>
    ''' Takes a primary text and a fallback and returns the summary to use; when this is Nothing,
    ''' the local NormalizeSummary trims the primary text and falls back to the trimmed fallback.
    ''' </summary>
    Friend Property NormalizeSummary As Func(Of String, String, String)
    Friend Property BuildEffectiveTaskRequest As Func(Of ReportBuilderRequestContext, String)
    Friend Property ShouldBypassUnboundedQueryGuard As Func(Of ReportBuilderRequestContext, String, Boolean)
    Friend Property ClearPendingUnboundedRunSql As Action(Of ReportBuilderRequestContext, String)
End Class
''' <summary>
''' Provides the ReportBuilderUnboundedQueryDecision contract.
''' </summary>
Friend NotInheritable Class ReportBuilderUnboundedQueryDecision
    ''' <summary>
    ''' Defaults to an empty string rather than Nothing, so callers can test it without a null
    ''' check; ApplyGuard never sets it.
    ''' </summary>
    Friend Property ClarificationQuestion As String = ""
    Friend Property Sql As String = ""
    Friend Property Explanation As String = ""
End Class
''' <summary>
''' Provides the ReportBuilderUnboundedQueryGuardService behavior.
''' </summary>
Friend NotInheritable Class ReportBuilderUnboundedQueryGuardService
    ''' <summary>
    ''' Matches SQL that opens with a common table expression and then a top-level SELECT, e.g.
    ''' "WITH x AS (SELECT 1) SELECT * FROM x"; the greedy body runs to the last ")" before SELECT,
    ''' so several comma-separated CTEs also match.
    ''' </summary>
    Private Shared ReadOnly CteSqlPattern As Regex = New Regex("(?is)^\s*WITH\s+[A-Za-z_][A-Za-z0-9_]*(?:\s*\([^)]*\))?\s+AS\s*\([\s\S]+\)\s*SELECT\b", RegexOptions.Compiled)
    ''' <summary>
    ''' Captures parameter tokens written as ?Name?, where the name starts with a letter; the
    ''' captured value keeps both question marks, e.g. "?StartDate?".
    ''' </summary>
    Private Shared ReadOnly VdmParameterPlaceholderPattern As Regex = New Regex("\?([A-Za-z][A-Za-z0-9_]*)\?", RegexOptions.Compiled)

    ''' <summary>
    ''' Private constructor, so the type cannot be instantiated and every member is used through the
    ''' class.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Trims the SQL and explanation and applies a provider preview row limit when a sample preview is pending.
    ''' </summary>
    Friend Shared Function ApplyGuard(context As ReportBuilderRequestContext, sql As String, explanation As String, callbacks As ReportBuilderUnboundedQueryGuardCallbacks) As ReportBuilderUnboundedQueryDecision
        ' Null inputs become empty strings, so the decision never carries Nothing for Sql or
        ' Explanation.
        Dim normalizedSql As String = (If(sql, "")).Trim()
        Dim normalizedExplanation As String = (If(explanation, "")).Trim()
        Dim decision As New ReportBuilderUnboundedQueryDecision With {
            .Sql = normalizedSql,
            .Explanation = normalizedExplanation
        }

        ' ResolvePreviewRowCount returns the request's count when it is positive and 10 otherwise.
        Dim previewRowCount As Integer = ResolvePreviewRowCount(context)
        If previewRowCount > 0 Then
            ' A null context yields an empty action here, so the SQL is left as trimmed; context
            ' is only dereferenced below once this comparison has passed.
            If String.Equals(If(context?.PendingUnboundedAction, ""), "preview_sample", StringComparison.OrdinalIgnoreCase) Then
                ' Passing True replaces an existing top-level cap with the preview count, e.g.
                ' "SELECT TOP 500 * FROM t" on a TOP provider with a count of 10 becomes "SELECT
                ' TOP 10 * FROM t".
                decision.Sql = ApplyProviderPreviewLimit(context.ConnectionName, normalizedSql, previewRowCount, True)
            End If
        End If

        ' Logs the trimmed input next to the possibly rewritten SQL, so the log shows exactly what
        ' the preview cap changed; nothing is logged without a context.
        LogUnboundedQueryGuard(context, "read_only_no_volume_gate", normalizedSql, decision.Sql)
        Return decision
    End Function

    ''' <summary>
    ''' Records the trimmed SQL as the chat's approved unbounded query and clears its pending one.
    ''' It does nothing when the context, chat id or SQL is blank or the chat is not in the
    ''' registry. Both changes go onto the same chat object before the single Upsert, so they are
    ''' written back together.
    ''' </summary>
    Friend Shared Sub StoreApprovedUnboundedSql(context As ReportBuilderRequestContext, sql As String)
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) OrElse String.IsNullOrWhiteSpace(sql) Then
            Return
        End If

        Dim chatContext As BuilderChatContext = Nothing
        If BuilderChatContextRegistry.TryGet(context.ChatId, chatContext) AndAlso chatContext IsNot Nothing Then
            chatContext.LastApprovedUnboundedSql = sql.Trim()
            ReportBuilderStateLifecycleService.ClearPendingUnboundedSql(context, chatContext, "approved_unbounded_sql")
            BuilderChatContextRegistry.Upsert(chatContext)
        End If
    End Sub

    ''' <summary>
    ''' Treats any WHERE, even one inside a subquery, as a filter, but requires the row cap at top
    ''' level. For example, "SELECT * FROM (SELECT * FROM t WHERE a = 1) x" is not reported as
    ''' unbounded, while "SELECT * FROM t" is. Blank SQL returns False.
    ''' </summary>
    Friend Shared Function IsPotentiallyUnboundedQuery(sql As String) As Boolean
        If String.IsNullOrWhiteSpace(sql) Then
            Return False
        End If

        Return Not HasSqlWhereClause(sql) AndAlso Not HasTopLevelRowLimit(sql)
    End Function

    ''' <summary>
    ''' Only a WHERE at parenthesis depth zero counts, so one inside a subquery or CTE body is
    ''' ignored.
    ''' </summary>
    Friend Shared Function HasTopLevelWhereClause(sql As String) As Boolean
        Return FindTopLevelKeyword(sql, "WHERE", 0) >= 0
    End Function

    ''' <summary>
    ''' Scans at every depth, so a WHERE inside parentheses also counts; text in comments and quotes
    ''' is still skipped.
    ''' </summary>
    Friend Shared Function HasSqlWhereClause(sql As String) As Boolean
        Return FindSqlKeyword(sql, "WHERE", 0, False) >= 0
    End Function

    ''' <summary>
    ''' Returns True for a TOP in the outer select list, or a top-level LIMIT, FETCH FIRST or SAMPLE
    ''' anywhere in the statement.
    ''' </summary>
    Friend Shared Function HasTopLevelRowLimit(sql As String) As Boolean
        If String.IsNullOrWhiteSpace(sql) Then
            Return False
        End If

        Dim selectClause As String = ExtractTopLevelSelectClause(sql)
        ' Accepts "TOP 5" and "TOP (5)" followed by whitespace, a comma or the end of the select
        ' list; a TOP in a subquery is outside the extracted clause and is not seen.
        If Regex.IsMatch(selectClause, "(?is)\bTOP\s*(?:\(\s*\d+\s*\)|\d+)(?=\s|,|$)") Then
            Return True
        End If

        ' The keyword match is literal, so "FETCH FIRST" is found only with a single space between
        ' the two words, not with a line break or extra spaces.
        Return FindTopLevelKeyword(sql, "LIMIT", 0) >= 0 OrElse
            FindTopLevelKeyword(sql, "FETCH FIRST", 0) >= 0 OrElse
            FindTopLevelKeyword(sql, "SAMPLE", 0) >= 0
    End Function

    ''' <summary>
    ''' Returns the SQL unchanged when it is blank, when the limit is zero or negative, or when a
    ''' cap already exists and replacement was not requested. Otherwise it looks up the provider for
    ''' the connection name, passing an empty kind when none resolves, and delegates to the
    ''' capability-based overload.
    ''' </summary>
    Friend Shared Function ApplyProviderPreviewLimit(connectionName As String, sql As String, rowLimit As Integer, Optional replaceExisting As Boolean = False) As String
        If String.IsNullOrWhiteSpace(sql) OrElse rowLimit <= 0 Then
            Return sql
        End If
        If HasTopLevelRowLimit(sql) AndAlso Not replaceExisting Then
            Return sql
        End If

        Dim providerInfo As ReportBuilderProviderInfo = ReportBuilderProviderMetadataService.ResolveProviderInfo(connectionName)
        Dim capabilities As ReportBuilderProviderCapabilities = ReportBuilderProviderMetadataService.ResolveCapabilities(If(providerInfo?.ProviderKind, ""))
        Return ApplyProviderPreviewLimitForCapabilities(sql, rowLimit, capabilities, replaceExisting)
    End Function

    ''' <summary>
    ''' Tries the syntaxes in a fixed order (TOP, LIMIT, FETCH FIRST, SAMPLE), and the first one the
    ''' provider supports wins; with none supported the SQL comes back as given. For tail syntaxes
    ''' in replace mode, any trailing cap is stripped first, e.g. "SELECT * FROM t LIMIT 500;" with
    ''' a limit of 10 becomes "SELECT * FROM t LIMIT 10;".
    ''' </summary>
    Friend Shared Function ApplyProviderPreviewLimitForCapabilities(sql As String, rowLimit As Integer, capabilities As ReportBuilderProviderCapabilities, Optional replaceExisting As Boolean = False) As String
        If String.IsNullOrWhiteSpace(sql) OrElse rowLimit <= 0 OrElse capabilities Is Nothing Then
            Return sql
        End If
        If HasTopLevelRowLimit(sql) AndAlso Not replaceExisting Then
            Return sql
        End If

        If capabilities.SupportsTopSyntax Then
            ' Without replacement, InjectTopLimit only adds TOP; UpsertTopLimit rewrites a TOP
            ' that already sits right after SELECT or DISTINCT.
            Return If(replaceExisting, UpsertTopLimit(sql, rowLimit), InjectTopLimit(sql, rowLimit))
        End If
        If capabilities.SupportsLimitSyntax Then
            Return AppendTailLimitClause(If(replaceExisting, RemoveTailRowLimitClause(sql), sql), $"LIMIT {rowLimit}")
        End If
        If capabilities.SupportsFetchFirstSyntax Then
            Return AppendTailLimitClause(If(replaceExisting, RemoveTailRowLimitClause(sql), sql), $"FETCH FIRST {rowLimit} ROWS ONLY")
        End If
        If capabilities.SupportsSampleSyntax Then
            Return AppendSampleClause(If(replaceExisting, RemoveTailRowLimitClause(sql), sql), rowLimit)
        End If

        Return sql
    End Function

    ''' <summary>
    ''' Returns the text between the first top-level SELECT and the next top-level FROM, e.g. "TOP 5
    ''' a, b" for "SELECT TOP 5 a, b FROM t". A SELECT inside a CTE body is at depth one and is
    ''' skipped, so the outer query's list is returned. The offset 6 is the length of "SELECT".
    ''' </summary>
    Friend Shared Function ExtractTopLevelSelectClause(sql As String) As String
        If String.IsNullOrWhiteSpace(sql) Then
            Return ""
        End If

        Dim selectIndex As Integer = FindTopLevelKeyword(sql, "SELECT", 0)
        If selectIndex < 0 Then
            Return ""
        End If

        Dim fromIndex As Integer = FindTopLevelKeyword(sql, "FROM", selectIndex + 6)
        If fromIndex < 0 OrElse fromIndex <= selectIndex Then
            Return ""
        End If

        Return sql.Substring(selectIndex + 6, fromIndex - (selectIndex + 6)).Trim()
    End Function

    ''' <summary>
    ''' Returns everything from the top-level FROM to the end, including any WHERE, GROUP BY, ORDER
    ''' BY or cap, or an empty string when either keyword is missing.
    ''' </summary>
    Friend Shared Function ExtractTopLevelFromAndTail(sql As String) As String
        If String.IsNullOrWhiteSpace(sql) Then
            Return ""
        End If

        Dim selectIndex As Integer = FindTopLevelKeyword(sql, "SELECT", 0)
        If selectIndex < 0 Then
            Return ""
        End If

        Dim fromIndex As Integer = FindTopLevelKeyword(sql, "FROM", selectIndex + 6)
        If fromIndex < 0 Then
            Return ""
        End If

        Return sql.Substring(fromIndex).Trim()
    End Function

    Friend Shared Function FindTopLevelKeyword(text As String, keyword As String, startIndex As Integer) As Integer
        Return FindSqlKeyword(text, keyword, startIndex, True)
    End Function

    ''' <summary>
    ''' Returns the smallest index among the keywords found at top level, or -1 when none occurs;
    ''' the order of the keywords does not matter.
    ''' </summary>
    Friend Shared Function FindFirstTopLevelKeyword(text As String, keywords As IEnumerable(Of String), startIndex As Integer) As Integer
        If String.IsNullOrWhiteSpace(text) OrElse keywords Is Nothing Then
            Return -1
        End If

        Dim bestIndex As Integer = -1
        For Each keyword As String In keywords
            Dim keywordIndex As Integer = FindTopLevelKeyword(text, keyword, startIndex)
            If keywordIndex >= 0 Then
                If bestIndex < 0 OrElse keywordIndex < bestIndex Then
                    bestIndex = keywordIndex
                End If
            End If
        Next

        Return bestIndex
    End Function

    ''' <summary>
    ''' Scans one character at a time. Comment, literal, identifier and depth state always starts
    ''' cleared, so startIndex must point outside any literal, comment or parentheses. A match needs
    ''' a case-insensitive equal substring with no identifier character just before or after it.
    ''' Returns the index or -1. A negative startIndex is treated as 0.
    ''' </summary>
    Friend Shared Function FindSqlKeyword(text As String, keyword As String, startIndex As Integer, requireTopLevel As Boolean) As Integer
        If String.IsNullOrWhiteSpace(text) OrElse String.IsNullOrWhiteSpace(keyword) Then
            Return -1
        End If

        Dim keywordUpper As String = keyword.ToUpperInvariant()
        Dim parenthesisDepth As Integer = 0
        Dim inString As Boolean = False
        Dim inDoubleQuotedIdentifier As Boolean = False
        Dim inBracketIdentifier As Boolean = False
        Dim inBacktickIdentifier As Boolean = False
        Dim inLineComment As Boolean = False
        Dim inBlockComment As Boolean = False
        Dim index As Integer = Math.Max(0, startIndex)

        ' The loop stops once fewer characters remain than the keyword's length, so text shorter
        ' than the keyword returns -1.
        While index <= text.Length - keywordUpper.Length
            Dim current As Char = text(index)
            ' Chr(0) acts as a sentinel for "no next character", so two-character checks at the
            ' end of the text fail without an index error.
            Dim nextChar As Char = If(index + 1 < text.Length, text(index + 1), Chr(0))

            ' A line comment runs until a CR or LF, which covers both Windows and Unix line
            ' endings.
            If inLineComment Then
                If current = ControlChars.Cr OrElse current = ControlChars.Lf Then
                    inLineComment = False
                End If
                index += 1
                Continue While
            End If

            If inBlockComment Then
                If current = "*"c AndAlso nextChar = "/"c Then
                    inBlockComment = False
                    index += 2
                Else
                    index += 1
                End If
                Continue While
            End If

            If inString Then
                ' A doubled quote is an escaped quote inside the literal; skipping both characters
                ' keeps the literal open, so in 'O''Brien WHERE' the WHERE is not matched.
                If current = "'"c AndAlso nextChar = "'"c Then
                    index += 2
                    Continue While
                End If

                If current = "'"c Then
                    inString = False
                End If
                index += 1
                Continue While
            End If

            If inDoubleQuotedIdentifier Then
                ' A doubled double quote is an escaped quote inside the identifier, so the
                ' identifier stays open.
                If current = """"c Then
                    If nextChar = """"c Then
                        index += 2
                    Else
                        inDoubleQuotedIdentifier = False
                        index += 1
                    End If
                Else
                    index += 1
                End If
                Continue While
            End If

            If inBracketIdentifier Then
                ' "]]" is an escaped bracket inside a bracketed identifier, so only a single "]"
                ' closes it.
                If current = "]"c Then
                    If nextChar = "]"c Then
                        index += 2
                    Else
                        inBracketIdentifier = False
                        index += 1
                    End If
                Else
                    index += 1
                End If
                Continue While
            End If

            If inBacktickIdentifier Then
                If current = "`"c Then
                    If nextChar = "`"c Then
                        index += 2
                    Else
                        inBacktickIdentifier = False
                        index += 1
                    End If
                Else
                    index += 1
                End If
                Continue While
            End If

            ' The comment and quote openers are checked before depth and keyword matching, so
            ' keywords inside them are never reported at any depth.
            If current = "-"c AndAlso nextChar = "-"c Then
                inLineComment = True
                index += 2
                Continue While
            End If
            If current = "/"c AndAlso nextChar = "*"c Then
                inBlockComment = True
                index += 2
                Continue While
            End If
            If current = "'"c Then
                inString = True
                index += 1
                Continue While
            End If
            If current = """"c Then
                inDoubleQuotedIdentifier = True
                index += 1
                Continue While
            End If
            If current = "["c Then
                inBracketIdentifier = True
                index += 1
                Continue While
            End If
            If current = "`"c Then
                inBacktickIdentifier = True
                index += 1
                Continue While
            End If

            If current = "("c Then
                parenthesisDepth += 1
                index += 1
                Continue While
            End If
            ' A ")" with no matching "(" is ignored, so the depth never goes below zero and one
            ' stray parenthesis cannot hide later top-level keywords.
            If current = ")"c AndAlso parenthesisDepth > 0 Then
                parenthesisDepth -= 1
                index += 1
                Continue While
            End If

            ' Inside parentheses nothing is compared when only top-level matches are wanted; the
            ' parentheses themselves are still counted above.
            If requireTopLevel AndAlso parenthesisDepth <> 0 Then
                index += 1
                Continue While
            End If

            Dim keywordCandidate As String = text.Substring(index, keywordUpper.Length)
            If String.Equals(keywordCandidate, keywordUpper, StringComparison.OrdinalIgnoreCase) Then
                ' Word boundaries use IsSqlIdentifierCharacter, so "@WHERE", "#FROM" and "WHERE_X"
                ' are not treated as the keyword.
                Dim atBoundaryStart As Boolean = index = 0 OrElse Not IsSqlIdentifierCharacter(text(index - 1))
                Dim endIndex As Integer = index + keywordUpper.Length
                Dim atBoundaryEnd As Boolean = endIndex >= text.Length OrElse Not IsSqlIdentifierCharacter(text(endIndex))
                If atBoundaryStart AndAlso atBoundaryEnd Then
                    Return index
                End If
            End If

            index += 1
        End While

        Return -1
    End Function

    ''' <summary>
    ''' Letters, digits and the characters _ $ # @ % count as part of a name when keyword boundaries
    ''' are checked.
    ''' </summary>
    Private Shared Function IsSqlIdentifierCharacter(value As Char) As Boolean
        Return Char.IsLetterOrDigit(value) OrElse value = "_"c OrElse value = "$"c OrElse value = "#"c OrElse value = "@"c OrElse value = "%"c
    End Function

    ''' <summary>
    ''' Builds the clarification text: the prefix, or a default sentence when it is blank, then a
    ''' fixed list of the /filter, /sample and /nofilter choices. The /nofilter wording says "run"
    ''' when the request is a run and "allow" otherwise.
    ''' </summary>
    Private Shared Function BuildUnboundedQueryDecisionPrompt(context As ReportBuilderRequestContext, prefix As String, callbacks As ReportBuilderUnboundedQueryGuardCallbacks) As String
        Dim message As String = NormalizeSummary(callbacks, prefix, "This query does not include filter criteria.").Trim()
        Dim firstChoice As String = If(PendingUnboundedApprovalShouldRun(context), "/nofilter to run the full result set", "/nofilter to allow the unfiltered SQL")
        Return $"{message} Choose one: /filter to add filters, /sample to preview 10 rows, or {firstChoice}."
    End Function

    ''' <summary>
    ''' Treats the request as a run when its query action is run_current_sql or run_opened_report,
    ''' or when an opened-report run was requested.
    ''' </summary>
    Private Shared Function PendingUnboundedApprovalShouldRun(context As ReportBuilderRequestContext) As Boolean
        If context Is Nothing Then
            Return False
        End If

        Dim action As String = (If(context.QueryAction, "")).Trim()
        Return String.Equals(action, "run_current_sql", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(action, "run_opened_report", StringComparison.OrdinalIgnoreCase) OrElse
            context.OpenedReportRunRequested
    End Function

    ''' <summary>
    ''' A pending add_filters action wins over everything else and returns False. Next, a run_full
    ''' safety intent or pending action returns True. Otherwise only a valid /nofilter slash command
    ''' counts.
    ''' </summary>
    Private Shared Function IsExplicitFullResultRequest(context As ReportBuilderRequestContext, callbacks As ReportBuilderUnboundedQueryGuardCallbacks) As Boolean
        If context Is Nothing Then
            Return False
        End If

        If String.Equals((If(context.PendingUnboundedAction, "")).Trim(), "add_filters", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        If String.Equals((If(context.SafetyDecisionIntent, "")).Trim(), "run_full", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals((If(context.PendingUnboundedAction, "")).Trim(), "run_full", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        Dim directive As ReportBuilderSlashCommandDirective = context.SlashCommand
        Return directive IsNot Nothing AndAlso
               directive.IsValid AndAlso
               String.Equals((If(directive.CommandName, "")).Trim(), "nofilter", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Hands the SQL, explanation, a reason tag and the same summary normalizer to the lifecycle
    ''' service, then writes the chat context back. It does nothing when the context, chat id or SQL
    ''' is blank or the chat is not found.
    ''' </summary>
    Private Shared Sub StorePendingUnboundedSql(context As ReportBuilderRequestContext, sql As String, explanation As String, callbacks As ReportBuilderUnboundedQueryGuardCallbacks)
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) OrElse String.IsNullOrWhiteSpace(sql) Then
            Return
        End If

        Dim chatContext As BuilderChatContext = Nothing
        If BuilderChatContextRegistry.TryGet(context.ChatId, chatContext) AndAlso chatContext IsNot Nothing Then
            ReportBuilderStateLifecycleService.StorePendingUnboundedSql(
                context,
                chatContext,
                sql,
                explanation,
                "unbounded_guard_store_pending",
                Function(value, fallback) NormalizeSummary(callbacks, value, fallback))
            BuilderChatContextRegistry.Upsert(chatContext)
        End If
    End Sub

    ''' <summary>
    ''' For example, a request count of 25 gives 25, while 0, a negative count or a null context
    ''' gives 10.
    ''' </summary>
    Private Shared Function ResolvePreviewRowCount(context As ReportBuilderRequestContext) As Integer
        If context IsNot Nothing AndAlso context.PreviewRowCount > 0 Then
            Return context.PreviewRowCount
        End If

        Return 10
    End Function

    ''' <summary>
    ''' True only when auto-run is off, the action is modify_current, both SQL texts are present,
    ''' and the opened report was bounded while the new SQL is not. For example, "SELECT * FROM t
    ''' WHERE a = 1" changed to "SELECT * FROM t" returns True.
    ''' </summary>
    Private Shared Function DidModifyBoundedQueryToUnbounded(context As ReportBuilderRequestContext, sql As String) As Boolean
        If context Is Nothing OrElse context.ReportBuilderAutoRunEnabled Then
            Return False
        End If
        If Not String.Equals((If(context.QueryAction, "")).Trim(), "modify_current", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If
        If String.IsNullOrWhiteSpace(context.CurrentOpenedReportSql) OrElse String.IsNullOrWhiteSpace(sql) Then
            Return False
        End If

        Return Not IsPotentiallyUnboundedQuery(context.CurrentOpenedReportSql) AndAlso
               IsPotentiallyUnboundedQuery(sql)
    End Function

    ''' <summary>
    ''' Requires auto-run to be off and no opened-report run to be requested, and then accepts only
    ''' the build_new, build_new_query and modify_current actions.
    ''' </summary>
    Private Shared Function ShouldAllowSafeGeneratedUnboundedSql(context As ReportBuilderRequestContext) As Boolean
        If context Is Nothing OrElse context.ReportBuilderAutoRunEnabled OrElse context.OpenedReportRunRequested Then
            Return False
        End If

        Dim action As String = (If(context.QueryAction, "")).Trim()
        Return String.Equals(action, "build_new", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(action, "build_new_query", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(action, "modify_current", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Moves the cursor past SELECT, whitespace and an optional DISTINCT or DISTINCT ROW. If TOP n
    ''' or TOP (n) sits there, only that token is replaced, e.g. "SELECT DISTINCT TOP (50) a FROM t"
    ''' with 10 becomes "SELECT DISTINCT TOP 10 a FROM t". Otherwise the method falls back to
    ''' insertion.
    ''' </summary>
    Private Shared Function UpsertTopLimit(sql As String, rowLimit As Integer) As String
        Dim selectIndex As Integer = FindTopLevelKeyword(sql, "SELECT", 0)
        If selectIndex < 0 Then
            Return sql
        End If

        Dim cursor As Integer = selectIndex + 6
        While cursor < sql.Length AndAlso Char.IsWhiteSpace(sql(cursor))
            cursor += 1
        End While

        Dim distinctMatch As Match = Regex.Match(sql.Substring(cursor), "^(?is)DISTINCT\b(?:\s+ROW)?")
        If distinctMatch.Success Then
            cursor += distinctMatch.Length
            While cursor < sql.Length AndAlso Char.IsWhiteSpace(sql(cursor))
                cursor += 1
            End While
        End If

        Dim topMatch As Match = Regex.Match(sql.Substring(cursor), "^(?is)TOP\s*(?:\(\s*\d+\s*\)|\d+)(?=\s|,|$)")
        If topMatch.Success Then
            Return sql.Substring(0, cursor) & $"TOP {rowLimit}" & sql.Substring(cursor + topMatch.Length)
        End If

        Return InjectTopLimit(sql, rowLimit)
    End Function

    ''' <summary>
    ''' Leaves SQL that already has any top-level cap unchanged, and SQL with no top-level SELECT is
    ''' returned as is.
    ''' </summary>
    Private Shared Function InjectTopLimit(sql As String, rowLimit As Integer) As String
        If HasTopLevelRowLimit(sql) Then
            Return sql
        End If

        Dim selectIndex As Integer = FindTopLevelKeyword(sql, "SELECT", 0)
        If selectIndex < 0 Then
            Return sql
        End If

        Dim cursor As Integer = selectIndex + 6
        While cursor < sql.Length AndAlso Char.IsWhiteSpace(sql(cursor))
            cursor += 1
        End While

        Dim distinctMatch As Match = Regex.Match(sql.Substring(cursor), "^(?is)DISTINCT\b(?:\s+ROW)?")
        If distinctMatch.Success Then
            cursor += distinctMatch.Length
        End If

        ' Puts the TOP clause after SELECT, or after DISTINCT when present, and trims the rest of
        ' the text so the column list follows the limit, e.g. "SELECT a FROM t" becomes a SELECT
        ' with TOP 10 before "a FROM t".
        Return sql.Substring(0, cursor) & $" TOP {rowLimit} " & sql.Substring(cursor).TrimStart()
    End Function

    ''' <summary>
    ''' Appends the clause at the end but before a trailing semicolon, e.g. "SELECT * FROM t;" with
    ''' "LIMIT 10" becomes "SELECT * FROM t LIMIT 10;". Blank SQL or a blank clause returns the
    ''' input untouched.
    ''' </summary>
    Private Shared Function AppendTailLimitClause(sql As String, clause As String) As String
        Dim trimmed As String = (If(sql, "")).TrimEnd()
        If String.IsNullOrWhiteSpace(trimmed) OrElse String.IsNullOrWhiteSpace(clause) Then
            Return sql
        End If

        Dim endsWithSemicolon As Boolean = trimmed.EndsWith(";", StringComparison.Ordinal)
        If endsWithSemicolon Then
            trimmed = trimmed.Substring(0, trimmed.Length - 1).TrimEnd()
        End If

        Dim result As String = $"{trimmed} {clause}"
        If endsWithSemicolon Then
            result &= ";"
        End If
        Return result
    End Function

    ''' <summary>
    ''' Places SAMPLE before the first top-level WHERE, GROUP BY, HAVING or ORDER BY, or at the end
    ''' when none occurs, keeping any trailing semicolon. For example, "SELECT * FROM t WHERE a = 1"
    ''' with 10 becomes "SELECT * FROM t SAMPLE 10 WHERE a = 1".
    ''' </summary>
    Private Shared Function AppendSampleClause(sql As String, rowLimit As Integer) As String
        Dim trimmed As String = (If(sql, "")).TrimEnd()
        If String.IsNullOrWhiteSpace(trimmed) OrElse rowLimit <= 0 Then
            Return sql
        End If

        Dim endsWithSemicolon As Boolean = trimmed.EndsWith(";", StringComparison.Ordinal)
        If endsWithSemicolon Then
            trimmed = trimmed.Substring(0, trimmed.Length - 1).TrimEnd()
        End If

        Dim clauseIndex As Integer = FindFirstTopLevelKeyword(trimmed, {"WHERE", "GROUP BY", "HAVING", "ORDER BY"}, 0)
        Dim result As String
        If clauseIndex >= 0 Then
            result = trimmed.Substring(0, clauseIndex).TrimEnd() & $" SAMPLE {rowLimit} " & trimmed.Substring(clauseIndex).TrimStart()
        Else
            result = $"{trimmed} SAMPLE {rowLimit}"
        End If

        If endsWithSemicolon Then
            result &= ";"
        End If
        Return result
    End Function

    ''' <summary>
    ''' Strips a trailing LIMIT n with optional OFFSET m, a trailing FETCH FIRST n ROW(S) ONLY, a
    ''' trailing SAMPLE n, and a SAMPLE n placed before a WHERE, GROUP BY, HAVING or ORDER BY
    ''' clause, then puts back any semicolon. Only numeric counts are matched, and TOP is left for
    ''' UpsertTopLimit to handle.
    ''' </summary>
    Private Shared Function RemoveTailRowLimitClause(sql As String) As String
        Dim trimmed As String = (If(sql, "")).TrimEnd()
        If String.IsNullOrWhiteSpace(trimmed) Then
            Return sql
        End If

        Dim endsWithSemicolon As Boolean = trimmed.EndsWith(";", StringComparison.Ordinal)
        If endsWithSemicolon Then
            trimmed = trimmed.Substring(0, trimmed.Length - 1).TrimEnd()
        End If

        trimmed = Regex.Replace(trimmed, "(?is)\s+LIMIT\s+\d+(?:\s+OFFSET\s+\d+)?\s*$", "")
        trimmed = Regex.Replace(trimmed, "(?is)\s+FETCH\s+FIRST\s+\d+\s+ROWS?\s+ONLY\s*$", "")
        trimmed = Regex.Replace(trimmed, "(?is)\s+SAMPLE\s+\d+\s*$", "")
        ' The lookahead leaves the following clause keyword in place, and the single space keeps
        ' it apart from the table text, e.g. "t SAMPLE 10 WHERE" becomes "t WHERE".
        trimmed = Regex.Replace(trimmed, "(?is)\s+SAMPLE\s+\d+\s+(?=(WHERE|GROUP\s+BY|HAVING|ORDER\s+BY)\b)", " ")

        If endsWithSemicolon Then
            trimmed &= ";"
        End If
        Return trimmed
    End Function

    ''' <summary>
    ''' Accepts text that starts with SELECT or matches the CTE pattern after leading whitespace;
    ''' blank text, or text that opens with a comment or any other statement, returns False.
    ''' </summary>
    Private Shared Function LooksLikeReadOnlySql(text As String) As Boolean
        Dim normalized As String = (If(text, "")).TrimStart()
        If String.IsNullOrWhiteSpace(normalized) Then
            Return False
        End If

        If Regex.IsMatch(normalized, "^SELECT\b", RegexOptions.IgnoreCase) Then
            Return True
        End If

        If CteSqlPattern.IsMatch(normalized) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Returns each placeholder once, compared case-insensitively, in order of first appearance, so
    ''' "?From? and ?from?" yields only "?From?".
    ''' </summary>
    Private Shared Function ExtractVdmParameterPlaceholders(sql As String) As List(Of String)
        Return VdmParameterPlaceholderPattern.
            Matches(If(sql, "")).
            Cast(Of Match)().
            Select(Function(match) match.Value).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
    End Function

    ''' <summary>
    ''' A supplied callback decides the result entirely. Otherwise the result is the trimmed primary
    ''' text, or the trimmed fallback when the primary is blank, e.g. ("  ", "No filter") gives "No
    ''' filter".
    ''' </summary>
    Private Shared Function NormalizeSummary(callbacks As ReportBuilderUnboundedQueryGuardCallbacks, primary As String, fallback As String) As String
        If callbacks?.NormalizeSummary IsNot Nothing Then
            Return callbacks.NormalizeSummary.Invoke(primary, fallback)
        End If

        Dim value As String = (If(primary, "")).Trim()
        If String.IsNullOrWhiteSpace(value) Then
            value = (If(fallback, "")).Trim()
        End If
        Return value
    End Function

    ''' <summary>
    ''' Sends one event per call, tagged with the chat id, connection and report builder chat type;
    ''' null SQL values are logged as empty strings, and a null context skips logging.
    ''' </summary>
    Private Shared Sub LogUnboundedQueryGuard(context As ReportBuilderRequestContext, action As String, originalSql As String, guardedSql As String)
        If context Is Nothing Then
            Return
        End If

        BridgitChatLogger.LogEvent(context.ChatId, "reportbuilder.unbounded_query_guard", New With {
            .action = action,
            .original_sql = If(originalSql, ""),
            .guarded_sql = If(guardedSql, "")
        }, context.ConnectionName, BridgitChatType.ReportBuilder.ToString())
    End Sub

End Class
