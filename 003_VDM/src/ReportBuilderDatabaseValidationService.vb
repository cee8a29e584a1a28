' Checks generated report SQL against the live database before a draft is applied and returns a
' Passed, Skipped or Failed result. Validate runs a chain of gates: empty input, VDM placeholders
' and date tokens, a read-only shape check, provider support, then connection availability and
' open state. Each gate returns the same Skipped result with its own summary and logs a bypass
' reason. Past the gates, it runs the statement from BuildDatabaseValidationSql. SQL Server
' queries sys.dm_exec_describe_first_result_set, PostgreSQL runs EXPLAIN, and Oracle and
' InterSystems execute with SchemaOnly. ReportBuilderDatabaseFailure classifies exceptions, and
' only DatabaseSql failures become Failed results carrying a repair hint.
Option Compare Text

Imports System.Data.Common
Imports System.Text.RegularExpressions

''' <summary>
''' Provider-specific database validation for Report Builder before draft apply.
''' The service validates generated SQL through the provider's normal query-contract
''' metadata path; it does not fold host faults into SQL repair.
''' </summary>
Friend NotInheritable Class ReportBuilderDatabaseValidationService
    ''' <summary>
    ''' Validate clamps whatever timeout it is given to between 1 and 15 seconds, so this value
    ''' passes through unchanged.
    ''' </summary>
    Friend Const DefaultPreApplyTimeoutSeconds As Integer = 3
    ''' <summary>
    ''' Matches parameter placeholders such as "?StartDate?": a letter first, then letters, digits
    ''' or underscores between question marks.
    ''' </summary>
    Private Shared ReadOnly VdmParameterPlaceholderPattern As New Regex("\?[A-Za-z][A-Za-z0-9_]*\?", RegexOptions.Compiled)
    ''' <summary>
    ''' Finds @ tokens that are not preceded or followed by a word character, so "x@y" does not
    ''' match. Matches are only candidates that IsVdmAdvancedQueryDateToken then filters.
    ''' </summary>
    Private Shared ReadOnly VdmAdvancedQueryDateTokenPattern As New Regex("(?<![A-Za-z0-9_])@[A-Za-z0-9_]+(?![A-Za-z0-9_])", RegexOptions.Compiled)

    Friend Function Validate(connectionName As String, sql As String, chatId As String, timeoutSeconds As Integer) As ReportBuilderTypeValidationResult
        Dim providerInfo = ResolveProviderInfo(connectionName)
        Dim providerKind = (If(providerInfo?.ProviderKind, "")).Trim()
        Dim providerName = (If(providerInfo?.ProviderName, "")).Trim()
        ' Every bypass below reuses this Skipped result and only changes its Summary.
        Dim result = BuildSkippedResult(providerName, providerKind, "")

        If String.IsNullOrWhiteSpace(connectionName) OrElse String.IsNullOrWhiteSpace(sql) Then
            result.Summary = "Connection name or SQL was empty."
            LogBypassed(chatId, connectionName, providerKind, "empty_connection_or_sql")
            Return result
        End If

        ' Removes one trailing semicolon so the EXPLAIN prefix and the @tsql parameter each
        ' receive a single statement.
        Dim validationSql = TrimSqlTerminator(sql)
        ' A SQL Server dynamic read-only batch can only be checked for syntax, so its scope is
        ' labelled syntax_only in results and logs.
        Dim dynamicReadOnlySyntaxValidation = ReportBuilderSqlSafetyService.SupportsDynamicReadOnlyBatch(providerKind) AndAlso
                                              ReportBuilderSqlSafetyService.IsSqlServerDynamicReadOnlyBatch(validationSql)
        Dim validationScope = If(dynamicReadOnlySyntaxValidation, "syntax_only", "full_result_shape")

        ' Placeholders and date tokens are checked before the shape gate, so SQL that relies on
        ' runtime substitution is never sent to the database.
        If HasVdmParameterPlaceholder(validationSql) Then
            result.Summary = "Database validation was skipped because VDM parameters are resolved by the normal Advanced Query runtime."
            LogBypassed(chatId, connectionName, providerKind, "vdm_parameters_deferred_to_runtime")
            Return result
        End If

        If ContainsVdmAdvancedQueryDateToken(validationSql) Then
            result.Summary = "Database validation was skipped because VDM date tokens must be resolved by the normal Advanced Query runtime."
            LogBypassed(chatId, connectionName, providerKind, "vdm_reserved_date_token_requires_normal_advanced_query_resolution")
            Return result
        End If

        If Not IsSafeDatabaseValidationSql(providerKind, validationSql) Then
            result.Summary = "Database validation was skipped because the SQL shape was not a safe read-only SELECT or CTE."
            LogBypassed(chatId, connectionName, providerKind, "not_safe_readonly_select_shape")
            Return result
        End If

        ' An empty statement means the provider is unsupported or the SQL failed the safety check,
        ' and DetermineBypassReason picks which reason to log.
        Dim validationSqlStatement = BuildDatabaseValidationSql(providerKind, validationSql)
        If String.IsNullOrWhiteSpace(validationSqlStatement) Then
            result.Summary = "Database validation is not supported for the active provider."
            LogBypassed(chatId, connectionName, providerKind, DetermineBypassReason(providerKind, validationSql))
            Return result
        End If

        Dim connection = ResolveConnection(connectionName)
        If connection Is Nothing OrElse connection.DConnection Is Nothing OrElse connection.DConnection.Connection Is Nothing Then
            result.Summary = $"Connection '{connectionName}' is not available."
            LogBypassed(chatId, connectionName, providerKind, "connection_not_available")
            Return result
        End If

        Dim dbConnection = TryCast(connection.DConnection.Connection, DbConnection)
        If dbConnection Is Nothing Then
            result.Summary = "Database validation was skipped because the connection does not expose a DbConnection."
            LogBypassed(chatId, connectionName, providerKind, "connection_does_not_expose_dbconnection")
            Return result
        End If

        ' Never opens a connection itself; validation only runs on a connection that is already
        ' open.
        If dbConnection.State <> ConnectionState.Open Then
            result.Summary = "Database validation was skipped because the active connection is not open."
            LogBypassed(chatId, connectionName, providerKind, "connection_not_open")
            Return result
        End If

        ' Set to True immediately before each Execute call, so FromException can tell a failure in
        ' command setup (Infrastructure) from one raised by the running query.
        Dim commandExecutionStarted = False
        Try
            Using command = dbConnection.CreateCommand()
                command.CommandText = validationSqlStatement
                ' Example: 0 becomes 1, 3 stays 3, and 30 becomes 15.
                command.CommandTimeout = Math.Max(1, Math.Min(timeoutSeconds, 15))

                ' For SQL Server the SQL travels as the @tsql parameter, and the DMV query returns
                ' "number:message" for the first error. With no row, ExecuteScalar gives Nothing,
                ' which Convert.ToString turns into "", so validation passes.
                If String.Equals(providerKind, "sqlserver", StringComparison.OrdinalIgnoreCase) Then
                    Dim shapeParameter = command.CreateParameter()
                    shapeParameter.ParameterName = "@tsql"
                    shapeParameter.Value = validationSql
                    command.Parameters.Add(shapeParameter)
                    commandExecutionStarted = True
                    Dim issueText = Convert.ToString(command.ExecuteScalar())

                    If String.IsNullOrWhiteSpace(issueText) Then
                        GoTo PassedValidation
                    End If

                    Dim issueNumber = ParseValidationErrorNumber(issueText)
                    Dim issueMessage = ParseValidationErrorMessage(issueText)
                    ' When a dynamic batch's only problem is that its result shape cannot be
                    ' described, the check counts as a syntax-only pass instead of a failure.
                    If dynamicReadOnlySyntaxValidation AndAlso
                       IsDynamicMetadataIndeterminateError(issueNumber, issueMessage) Then
                        LogValidation(chatId, connectionName, providerKind, "passed", issueMessage, "syntax_only")
                        Return New ReportBuilderTypeValidationResult() With {
                            .Outcome = ReportBuilderTypeValidationOutcome.Passed,
                            .ProviderName = providerName,
                            .ProviderKind = providerKind,
                            .IssueCount = 0,
                            .SkippedFragmentCount = 0,
                            .Summary = "Database syntax validation passed for the read-only dynamic batch; the provider could not describe its dynamic result shape without execution.",
                            .ValidationScope = "syntax_only"
                        }
                    End If

                    Return BuildFailedResult(providerName, providerKind, issueMessage, validationSql, chatId, connectionName, validationScope)
                End If

                ' SchemaOnly asks Oracle and InterSystems for column metadata without fetching
                ' rows. The GoTo leaves the Using block, which still disposes the reader.
                If UsesSchemaOnlyValidation(providerKind) Then
                    commandExecutionStarted = True
                    Using reader = command.ExecuteReader(CommandBehavior.SingleResult Or CommandBehavior.SchemaOnly)
                        GoTo PassedValidation
                    End Using
                End If

                ' Among the supported providers only PostgreSQL reaches this point, so the
                ' statement here is the EXPLAIN form, and its reader is opened and closed without
                ' being read.
                commandExecutionStarted = True
                Using reader = command.ExecuteReader(CommandBehavior.SingleResult)
                End Using

PassedValidation:
                LogValidation(chatId, connectionName, providerKind, "passed", "", validationScope)
                Return New ReportBuilderTypeValidationResult() With {
                    .Outcome = ReportBuilderTypeValidationOutcome.Passed,
                    .ProviderName = providerName,
                    .ProviderKind = providerKind,
                    .IssueCount = 0,
                    .SkippedFragmentCount = 0,
                    .Summary = If(dynamicReadOnlySyntaxValidation,
                        "Database syntax validation passed for the read-only dynamic batch.",
                        "Database validation passed."),
                    .ValidationScope = validationScope
                }
            End Using
        Catch ex As Exception
            ' Cleaned before classification, so the same text appears in both the skipped summary
            ' and the failed hint.
            Dim issueText = CleanValidationError(ex)
            ' Connection state is read after the failure, so a connection that dropped during the
            ' command keeps the Infrastructure kind.
            Dim failure = ReportBuilderDatabaseFailure.FromException(ex, commandExecutionStarted,
                                                                      dbConnection.State = ConnectionState.Open)
            ' Infrastructure and cancelled failures both return Skipped; the log outcome is
            ' "cancelled" for cancellations and "skipped" otherwise.
            If failure.Kind <> ReportBuilderDatabaseFailureKind.DatabaseSql Then
                result.Summary = $"Database validation was skipped because the provider validation method failed: {issueText}"
                LogValidation(chatId, connectionName, providerKind,
                              If(failure.Kind = ReportBuilderDatabaseFailureKind.Cancelled, "cancelled", "skipped"),
                              issueText,
                              "unavailable")
                Return result
            End If

            Return BuildFailedResult(providerName, providerKind, issueText, validationSql, chatId, connectionName, validationScope)
        End Try
    End Function

    Friend Shared Function BuildDatabaseValidationSql(providerKind As String, sql As String) As String
        Dim kind = (If(providerKind, "")).Trim().ToLowerInvariant()
        Dim baseSql = TrimSqlTerminator(sql)

        If String.IsNullOrWhiteSpace(baseSql) OrElse Not IsSafeDatabaseValidationSql(kind, baseSql) Then Return ""

        Select Case kind
            Case "postgresql"
                Return $"EXPLAIN {baseSql}"
            Case "sqlserver"
                Return "SELECT TOP (1) CONVERT(varchar(20), error_number) + ':' + COALESCE(error_message, '') FROM sys.dm_exec_describe_first_result_set(@tsql, NULL, 0) WHERE error_number IS NOT NULL"
            Case "oracle"
                Return baseSql
            Case "intersystems"
                Return baseSql
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Probes with a trivial query, so the answer depends only on whether the provider kind has a
    ''' validation statement.
    ''' </summary>
    Friend Shared Function IsDatabaseValidationSupported(providerKind As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(BuildDatabaseValidationSql(providerKind, "SELECT 1"))
    End Function

    ''' <summary>
    ''' The checks run in order, so an empty kind is reported as unknown_provider before any shape
    ''' check.
    ''' </summary>
    Friend Shared Function DetermineBypassReason(providerKind As String, sql As String) As String
        If String.IsNullOrWhiteSpace(providerKind) Then Return "unknown_provider"
        If ReportBuilderSqlSafetyService.SupportsDynamicReadOnlyBatch(providerKind) AndAlso
           ReportBuilderSqlSafetyService.IsSqlServerDynamicReadOnlyBatch(sql) Then
            Return "dynamic_readonly_batch_validation_not_supported"
        End If
        If Not IsSafeDatabaseValidationSql(providerKind, sql) Then Return "not_safe_readonly_select_shape"
        Return "provider_not_supported"
    End Function

    Friend Shared Function IsSafeDatabaseValidationSql(sql As String) As Boolean
        Return IsSafeDatabaseValidationSql("", sql)
    End Function

    ''' <summary>
    ''' Scrubbing first stops semicolons or keywords inside literals and comments from counting.
    ''' Example: "SELECT ';DROP' FROM t" passes, while "SELECT 1; SELECT 2" fails. The dynamic-batch
    ''' exemption tests the raw SQL, not the scrubbed text.
    ''' </summary>
    Friend Shared Function IsSafeDatabaseValidationSql(providerKind As String, sql As String) As Boolean
        Dim scrubbed = ScrubSqlForValidationSafety(sql)
        If String.IsNullOrWhiteSpace(scrubbed) Then Return False
        If ReportBuilderSqlSafetyService.SupportsDynamicReadOnlyBatch(providerKind) AndAlso
           ReportBuilderSqlSafetyService.IsSqlServerDynamicReadOnlyBatch(sql) Then
            Return True
        End If

        ' Reject statements separated by semicolons even in validation-only mode.
        If Regex.IsMatch(scrubbed, ";\s*\S") Then Return False
        ' Only plain SELECT or WITH CTE queries after scrubbing.
        If Not Regex.IsMatch(scrubbed, "^\s*(?:SELECT|WITH)\b", RegexOptions.IgnoreCase) Then Return False
        ' Word boundaries make only whole keywords count, so a name like updated_at does not block
        ' a query.
        Return Not Regex.IsMatch(scrubbed,
                               "\b(?:INSERT|UPDATE|DELETE|MERGE|CREATE|ALTER|DROP|TRUNCATE|EXEC|EXECUTE|CALL|GRANT|REVOKE)\b",
                               RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Example: "SELECT 1 ;  " becomes "SELECT 1", while "SELECT 1;;" loses only the last semicolon
    ''' and becomes "SELECT 1;".
    ''' </summary>
    Friend Shared Function TrimSqlTerminator(sql As String) As String
        Return Regex.Replace(If(sql, "").Trim(), ";\s*$", "").Trim()
    End Function

    Friend Shared Function HasVdmParameterPlaceholder(sql As String) As Boolean
        Return VdmParameterPlaceholderPattern.IsMatch(If(sql, ""))
    End Function

    ''' <summary>
    ''' Only tokens that IsVdmAdvancedQueryDateToken accepts count, so an ordinary @ variable does
    ''' not trigger a skip.
    ''' </summary>
    Friend Shared Function ContainsVdmAdvancedQueryDateToken(sql As String) As Boolean
        If String.IsNullOrWhiteSpace(sql) Then Return False
        For Each match As Match In VdmAdvancedQueryDateTokenPattern.Matches(sql)
            If IsVdmAdvancedQueryDateToken(match.Value) Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' A lookup failure yields empty provider info, which later resolves to an empty kind and an
    ''' unsupported-provider skip.
    ''' </summary>
    Private Shared Function ResolveProviderInfo(connectionName As String) As ReportBuilderProviderInfo
        Try
            Return ReportBuilderProviderMetadataService.ResolveProviderInfo(connectionName)
        Catch
            Return New ReportBuilderProviderInfo()
        End Try
    End Function

    ''' <summary>
    ''' A lookup failure returns Nothing, which Validate reports as connection_not_available.
    ''' </summary>
    Private Shared Function ResolveConnection(connectionName As String) As ConnectionSchema
        Try
            Return GlobalVars.AppConnections.ReturnConnection(connectionName)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Both providers listed here are validated by executing the SQL itself under SchemaOnly rather
    ''' than through a wrapper statement.
    ''' </summary>
    Private Shared Function UsesSchemaOnlyValidation(providerKind As String) As Boolean
        Dim kind = (If(providerKind, "")).Trim().ToLowerInvariant()
        If kind = "oracle" Then Return True
        If kind = "intersystems" Then Return True
        Return False
    End Function

    Private Shared Function IsVdmAdvancedQueryDateToken(token As String) As Boolean
        Dim normalizedToken = (If(token, "")).Trim().ToUpperInvariant()
        If Not normalizedToken.StartsWith("@", StringComparison.Ordinal) Then Return False

        Return Regex.IsMatch(normalizedToken,
            "^(?:@DATE|@.*(?:DAY|DAYS|WEEK|WEEKS|MONTH|MONTHS|QUARTER|QUARTERS|YEAR|YEARS|TODAY).*)$",
            RegexOptions.IgnoreCase)
    End Function

    Private Shared Function ScrubSqlForValidationSafety(sql As String) As String
        Dim scrubbed = Regex.Replace(If(sql, ""), "'(?:''|[^'])*'", "''")
        scrubbed = Regex.Replace(scrubbed, """(?:""""|[^""])*""", """""")
        scrubbed = Regex.Replace(scrubbed, "--[^\r\n]*", "")
        scrubbed = Regex.Replace(scrubbed, "/\*.*?\*/", "", RegexOptions.Singleline)
        Return scrubbed.Trim()
    End Function

    Private Shared Function BuildSkippedResult(providerName As String, providerKind As String, summary As String) As ReportBuilderTypeValidationResult
        Return New ReportBuilderTypeValidationResult() With {
            .Outcome = ReportBuilderTypeValidationOutcome.Skipped,
            .ProviderName = (If(providerName, "")).Trim(),
            .ProviderKind = (If(providerKind, "")).Trim(),
            .Summary = (If(summary, "")).Trim(),
            .ValidationScope = "unavailable"
        }
    End Function

    ''' <summary>
    ''' Builds a single-issue Failed result whose hint carries the provider error for repair. The
    ''' SQL fragment is cut to 800 characters, and the failure is logged.
    ''' </summary>
    Private Shared Function BuildFailedResult(providerName As String,
                                              providerKind As String,
                                              errorText As String,
                                              sql As String,
                                              chatId As String,
                                              connectionName As String,
                                              Optional validationScope As String = "full_result_shape") As ReportBuilderTypeValidationResult
        Dim normalizedError = (If(errorText, "")).Trim()
        Dim result As New ReportBuilderTypeValidationResult() With {
            .Outcome = ReportBuilderTypeValidationOutcome.Failed,
            .Provenance = ReportBuilderValidationProvenance.Database,
            .ProviderName = (If(providerName, "")).Trim(),
            .ProviderKind = (If(providerKind, "")).Trim(),
            .IssueCount = 1,
            .Summary = $"Database validation rejected the generated SQL before apply: {normalizedError}",
            .ValidationScope = (If(validationScope, "full_result_shape")).Trim()
        }

        result.Issues.Add(New ReportBuilderTypeValidationIssue() With {
            .Severity = ReportBuilderTypeValidationSeverity.Error,
            .ProviderName = result.ProviderName,
            .SqlFragment = TrimForIssue(sql, 800),
            .Hint = $"Provider error: {normalizedError} Repair the SQL using this provider error. Preserve unrelated query shape, joins, filters, aliases, and output order unless the database error requires a targeted change.",
            .RuleCode = "database_validation_error"
        })

        LogValidation(chatId, connectionName, providerKind, "failed", normalizedError, result.ValidationScope)
        Return result
    End Function

    ''' <summary>
    ''' Example: "207:Invalid column" gives 207. Text with no colon, a leading colon or a
    ''' non-numeric prefix gives 0.
    ''' </summary>
    Private Shared Function ParseValidationErrorNumber(value As String) As Integer
        Dim normalized = (If(value, "")).Trim()
        Dim separatorIndex = normalized.IndexOf(":"c)
        If separatorIndex <= 0 Then Return 0

        Dim parsed As Integer
        If Integer.TryParse(normalized.Substring(0, separatorIndex), parsed) Then Return parsed
        Return 0
    End Function

    ''' <summary>
    ''' Returns the text after the first colon. With no colon, or a colon as the last character, the
    ''' whole trimmed text is returned.
    ''' </summary>
    Private Shared Function ParseValidationErrorMessage(value As String) As String
        Dim normalized = (If(value, "")).Trim()
        Dim separatorIndex = normalized.IndexOf(":"c)
        If separatorIndex < 0 OrElse separatorIndex >= normalized.Length - 1 Then Return normalized
        Return normalized.Substring(separatorIndex + 1).Trim()
    End Function

    ''' <summary>
    ''' Only error number 11514 qualifies; the message argument is not examined.
    ''' </summary>
    Private Shared Function IsDynamicMetadataIndeterminateError(errorNumber As Integer, errorMessage As String) As Boolean
        Return errorNumber = 11514
    End Function

    ''' <summary>
    ''' A maxLength of zero or less turns off truncation.
    ''' </summary>
    Private Shared Function TrimForIssue(value As String, maxLength As Integer) As String
        Dim normalized = (If(value, "")).Trim()
        If maxLength > 0 AndAlso normalized.Length > maxLength Then Return normalized.Substring(0, maxLength)
        Return normalized
    End Function

    ''' <summary>
    ''' Joins the outer message with one inner level only and collapses all whitespace runs to
    ''' single spaces.
    ''' </summary>
    Private Shared Function CleanValidationError(ex As Exception) As String
        If ex Is Nothing Then Return "Unknown database error."

        Dim cleaned = ex.Message
        If ex.InnerException IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(ex.InnerException.Message) Then
            cleaned = cleaned & " " & ex.InnerException.Message
        End If
        cleaned = Regex.Replace(cleaned, "\s+", " ").Trim()
        Return If(String.IsNullOrWhiteSpace(cleaned), "Unknown database error.", cleaned)
    End Function

    Friend Shared Function IsValidationInfrastructureError(errorText As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Without a chat id nothing is logged, so validation still works for callers that have no
    ''' chat.
    ''' </summary>
    Private Shared Sub LogValidation(chatId As String,
                                     connectionName As String,
                                     providerKind As String,
                                     outcome As String,
                                     errorMessage As String,
                                     Optional validationScope As String = "unavailable")
        If String.IsNullOrWhiteSpace(chatId) Then Return

        BridgitChatLogger.LogEvent(chatId, "reportbuilder.database_validation",
                                   New With {
                                       .Outcome = (If(outcome, "")).Trim(),
                                       .ProviderKind = (If(providerKind, "")).Trim(),
                                       .ValidationScope = (If(validationScope, "unavailable")).Trim(),
                                       .ErrorMessage = (If(errorMessage, "")).Trim()
                                   },
                                   connectionName, BridgitChatType.ReportBuilder.ToString())
    End Sub

    ''' <summary>
    ''' Bypass events always log the scope as "unavailable", because no database check ran.
    ''' </summary>
    Private Shared Sub LogBypassed(chatId As String,
                                   connectionName As String,
                                   providerKind As String,
                                   reason As String)
        If String.IsNullOrWhiteSpace(chatId) Then Return

        BridgitChatLogger.LogEvent(chatId, "reportbuilder.database_validation_bypassed",
                                   New With {
                                       .Reason = (If(reason, "")).Trim(),
                                       .ProviderKind = (If(providerKind, "")).Trim(),
                                       .ValidationScope = "unavailable"
                                   },
                                   connectionName, BridgitChatType.ReportBuilder.ToString())
    End Sub
End Class
