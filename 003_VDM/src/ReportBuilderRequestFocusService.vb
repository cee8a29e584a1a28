' Works out the request text and schema focus for a report-builder turn: it turns slash commands
' and the latest message into an effective request, builds explain prompts from the current SQL or
' report context, plans lookups for a bare /schema command and assembles a selection seed. Every
' SQL, read-only and prompt step goes through the callbacks object given to the constructor. Each
' private wrapper returns an empty string, an empty list or False when its delegate is unset or
' returns Nothing. Table names for /schema are merged in a fixed priority order without
' case-sensitive duplicates, so the first spelling seen is kept.
Option Compare Text

Imports System.Text.RegularExpressions

Friend NotInheritable Class ReportBuilderRequestFocusService
    Private ReadOnly _callbacks As ReportBuilderRequestFocusCallbacks

    Friend Sub New(callbacks As ReportBuilderRequestFocusCallbacks)
        ' A null argument is replaced by an empty callbacks object, so _callbacks is never Nothing
        ' and every wrapper below can read it without a null check.
        _callbacks = If(callbacks, New ReportBuilderRequestFocusCallbacks())
    End Sub

    ''' <summary>
    ''' True when report context text is present or the resolved SQL passes the read-only check;
    ''' with no read-only delegate, only the report context can make it true.
    ''' </summary>
    Friend Function HasExplainableReportOrQueryContext(context As ReportBuilderRequestContext) As Boolean
        If context Is Nothing Then
            Return False
        End If

        Return Not String.IsNullOrWhiteSpace(context.CurrentReportContext) _
            OrElse LooksLikeReadOnlySql(ResolveCurrentSqlForModification(context))
    End Function

    ''' <summary>
    ''' SQL wins over report context: read-only SQL gives a prompt with the SQL in a fenced block,
    ''' otherwise the trimmed report context gives a metadata-focused prompt, and with neither the
    ''' result is empty.
    ''' </summary>
    Friend Function BuildExplainCurrentReportOrQueryContext(context As ReportBuilderRequestContext) As String
        If context Is Nothing Then
            Return ""
        End If

        Dim currentSql = ResolveCurrentSqlForModification(context)
        If Not LooksLikeReadOnlySql(currentSql) Then
            Dim currentReportContext = If(context.CurrentReportContext, "").Trim()
            If String.IsNullOrWhiteSpace(currentReportContext) Then
                Return ""
            End If

            Return String.Join(vbCrLf, {
                "/explain current report context:",
                "- Explain the opened report definition in user-facing terms.",
                "- If no current query text is available, say that directly and explain whatever report metadata, layout, visualization, or embedded expression context is present.",
                "- Do not execute the report or change SQL.",
                currentReportContext
            }).Trim()
        End If

        Dim parts As New List(Of String) From {
            "/explain current SQL context:",
            "- Explain this SQL/report definition in user-facing terms.",
            "- Cover the main data source, output fields, joins, filters, grouping, sorting, parameters, and report surfaces when present.",
            "- Do not execute the query or change SQL.",
            "```sql",
            currentSql,
            "```"
        }

        Return String.Join(vbCrLf, parts).Trim()
    End Function

    ''' <summary>
    ''' A non-blank request that begins with the parsed slash command is replaced by the command's
    ''' argument text, or by the fixed bare /schema request; any other non-blank request goes
    ''' through the query handoff step. A blank request uses the argument text, then the bare
    ''' /schema request, then the pending unbounded request for run, sample, nofilter and full, and
    ''' finally the trimmed latest message.
    ''' </summary>
    Friend Function NormalizeEffectiveUserRequest(context As ReportBuilderRequestContext, effectiveUserRequest As String) As String
        Dim normalized = If(effectiveUserRequest, "").Trim()
        If Not String.IsNullOrWhiteSpace(normalized) Then
            If context IsNot Nothing AndAlso
                    context.SlashCommand IsNot Nothing AndAlso
                    context.SlashCommand.IsSlashCommand AndAlso
                    context.SlashCommand.IsValid Then

                Dim slashPrefix = "/" & If(context.SlashCommand.CommandName, "").Trim()
                ' Only text that itself begins with the command is swapped out; a request already
                ' rewritten into plain words is kept.
                If normalized.TrimStart().StartsWith(slashPrefix, StringComparison.OrdinalIgnoreCase) Then
                    Dim argumentText = If(context.SlashCommand.ArgumentText, "").Trim()
                    If Not String.IsNullOrWhiteSpace(argumentText) Then
                        Return argumentText
                    End If
                    ' A command with no arguments that is not a bare /schema leaves the slash text
                    ' itself to continue to the handoff step.
                    If IsBareSchemaSlashCommand(context) Then
                        Return BuildBareSchemaSlashCommandEffectiveRequest(context)
                    End If
                End If
            End If

            Return PreserveLatestUserRequestForQueryHandoff(context, normalized)
        End If

        If context IsNot Nothing AndAlso
                context.SlashCommand IsNot Nothing AndAlso
                context.SlashCommand.IsSlashCommand AndAlso
                context.SlashCommand.IsValid Then
            Dim argumentText = If(context.SlashCommand.ArgumentText, "").Trim()
            If Not String.IsNullOrWhiteSpace(argumentText) Then
                Return argumentText
            End If

            ' A /schema that is not bare falls out of this Select with nothing returned and ends
            ' at the latest-message fallback below.
            Select Case If(context.SlashCommand.CommandName, "").Trim().ToLowerInvariant()
                Case "schema"
                    If IsBareSchemaSlashCommand(context) Then
                        Return BuildBareSchemaSlashCommandEffectiveRequest(context)
                    End If

                Case "run", "sample", "nofilter", "full"
                    Dim pendingUnboundedRequest = ResolvePendingUnboundedUserRequest(context)
                    If Not String.IsNullOrWhiteSpace(pendingUnboundedRequest) Then
                        Return pendingUnboundedRequest
                    End If
            End Select
        End If

        Return If(context?.LatestUserMessage, "").Trim()
    End Function

    ''' <summary>
    ''' Returns Nothing unless the turn is a bare /schema; otherwise it asks for tables with columns
    ''' and relationships when any table context is found, or for the whole table inventory when
    ''' none is.
    ''' </summary>
    Friend Function TryBuildBareSchemaSlashCommandRetrievalPlan(context As ReportBuilderRequestContext) As SchemaLookupRetrievalPlanPayload
        If Not IsBareSchemaSlashCommand(context) Then
            Return Nothing
        End If

        Dim tableNames = ResolveBareSchemaSlashCommandTableNames(context)
        If tableNames.Count > 0 Then
            Return New SchemaLookupRetrievalPlanPayload With {
                .retrievalMode = "table_and_relationships",
                .tableNames = tableNames,
                .includeColumns = True,
                .includeRelationships = True,
                .summary = "Bare /schema resolved to the current report/query or most recent schema table context."
            }
        End If

        Return New SchemaLookupRetrievalPlanPayload With {
            .retrievalMode = "table_inventory",
            .tableNames = New List(Of String)(),
            .includeColumns = False,
            .includeRelationships = False,
            .summary = "Bare /schema had no current table context, so it should return the live schema table inventory."
        }
    End Function

    ''' <summary>
    ''' The context's stored effective request wins; if it is blank, the trimmed latest message is
    ''' used.
    ''' </summary>
    Friend Function BuildEffectiveTaskRequest(context As ReportBuilderRequestContext) As String
        If context Is Nothing Then
            Return ""
        End If

        Dim effectiveUserRequest = If(context.EffectiveUserRequest, "").Trim()
        If Not String.IsNullOrWhiteSpace(effectiveUserRequest) Then
            Return effectiveUserRequest
        End If

        Return If(context.LatestUserMessage, "").Trim()
    End Function

    ''' <summary>
    ''' Blank parts are dropped and the rest are joined with single spaces in this order, so the
    ''' request text always leads the seed.
    ''' </summary>
    Friend Function BuildSelectionSeed(context As ReportBuilderRequestContext) As String
        If context Is Nothing Then
            Return ""
        End If

        Dim seedParts As New List(Of String) From {
            BuildEffectiveTaskRequest(context),
            If(context.PriorSubstantiveUserMessage, "").Trim(),
            If(context.PriorAssistantMessage, "").Trim(),
            If(context.CurrentReportContext, "").Trim(),
            ResolveCurrentSqlForModification(context),
            BuildWorkingContextPrompt(context, "Schema Context Selection"),
            If(context.ViewName, "").Trim(),
            If(context.ConnectionName, "").Trim()
        }

        Return String.Join(" ", seedParts.Where(Function(part) Not String.IsNullOrWhiteSpace(part))).Trim()
    End Function

    ''' <summary>
    ''' For build_new or modify_current turns, the latest user message is appended when the
    ''' effective request would lose it. Example: request "Show sales by region", latest "also add
    ''' last year totals" gives the request, a blank line, the preserved-details header, a blank
    ''' line and the latest message.
    ''' </summary>
    Private Function PreserveLatestUserRequestForQueryHandoff(context As ReportBuilderRequestContext,
                                                              effectiveUserRequest As String) As String
        Dim normalizedRequest = If(effectiveUserRequest, "").Trim()
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(normalizedRequest) Then
            Return normalizedRequest
        End If

        Dim queryAction = If(context.QueryAction, "").Trim()
        If Not String.Equals(queryAction, "build_new", StringComparison.OrdinalIgnoreCase) _
            AndAlso Not String.Equals(queryAction, "modify_current", StringComparison.OrdinalIgnoreCase) Then
            Return normalizedRequest
        End If

        Dim latestUserMessage = If(context.LatestUserMessage, "").Trim()
        ' The containment test compares lower-cased, whitespace-collapsed text, so a request that
        ' already quotes the latest message with different spacing or casing is left alone.
        If String.IsNullOrWhiteSpace(latestUserMessage) _
            OrElse String.Equals(normalizedRequest, latestUserMessage, StringComparison.OrdinalIgnoreCase) _
            OrElse NormalizedHandoffText(normalizedRequest).Contains(NormalizedHandoffText(latestUserMessage)) Then
            Return normalizedRequest
        End If

        Dim preservedLatestRequest = latestUserMessage
        If String.IsNullOrWhiteSpace(preservedLatestRequest) Then
            Return normalizedRequest
        End If

        Return String.Join(vbCrLf & vbCrLf, {
            normalizedRequest,
            "Original latest user request details preserved for downstream query planning:",
            preservedLatestRequest
        })
    End Function

    ''' <summary>
    ''' Lower-cases the text and collapses each run of whitespace to one space, so "Add  Totals"
    ''' plus a line break plus "too" becomes "add totals too".
    ''' </summary>
    Private Shared Function NormalizedHandoffText(value As String) As String
        Dim normalized = If(value, "").Trim().ToLowerInvariant()
        If String.IsNullOrWhiteSpace(normalized) Then
            Return ""
        End If

        Return Regex.Replace(normalized, "\s+", " ")
    End Function

    ''' <summary>
    ''' Needs a valid parsed schema command with no argument text and a raw latest message that is
    ''' only /schema with optional surrounding whitespace in any case; "please /schema" does not
    ''' count.
    ''' </summary>
    Private Shared Function IsBareSchemaSlashCommand(context As ReportBuilderRequestContext) As Boolean
        If context Is Nothing OrElse context.SlashCommand Is Nothing Then
            Return False
        End If
        If Not context.SlashCommand.IsSlashCommand OrElse Not context.SlashCommand.IsValid Then
            Return False
        End If
        If Not String.Equals(If(context.SlashCommand.CommandName, "").Trim(), "schema", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If
        If Not String.IsNullOrWhiteSpace(context.SlashCommand.ArgumentText) Then
            Return False
        End If

        Return Regex.IsMatch(If(context.LatestUserMessage, ""), "^\s*/schema\s*$", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Uses the same table lookup as TryBuildBareSchemaSlashCommandRetrievalPlan, so the request
    ''' text and the plan agree on whether table context exists.
    ''' </summary>
    Private Function BuildBareSchemaSlashCommandEffectiveRequest(context As ReportBuilderRequestContext) As String
        If ResolveBareSchemaSlashCommandTableNames(context).Count > 0 Then
            Return "Show schema details for the current report/query or most recent resolved table context, including available columns and relationships when relevant."
        End If

        Return "List the available tables in the live schema catalog."
    End Function

    ''' <summary>
    ''' Gathers table names by priority: working-context current query tables, then top-level and
    ''' all tables of the current SQL (only when it passes the read-only check), then resolved table
    ''' scope keys, then resolved schema mapping keys.
    ''' </summary>
    Private Function ResolveBareSchemaSlashCommandTableNames(context As ReportBuilderRequestContext) As List(Of String)
        Dim tableNames As New List(Of String)()
        If context Is Nothing Then
            Return tableNames
        End If

        AddDistinctTableNames(tableNames, context.WorkingContext?.CurrentSqlState?.CurrentQueryTables)

        Dim currentSql = ResolveCurrentSqlForModification(context)
        If LooksLikeReadOnlySql(currentSql) Then
            AddDistinctTableNames(tableNames, ExtractTopLevelSqlTableSequence(currentSql))
            AddDistinctTableNames(tableNames, ExtractSqlTableSequence(currentSql))
        End If

        ' Null scope or mapping items map to an empty key, which AddDistinctTableNames skips.
        AddDistinctTableNames(tableNames, If(context.WorkingContext?.ResolvedTableScope, New List(Of ReportBuilderResolvedTableScope)()) _
            .Select(Function(item) If(item?.TableKey, "")))

        AddDistinctTableNames(tableNames, If(context.WorkingContext?.ResolvedSchemaMappings, New List(Of ReportBuilderResolvedSchemaMapping)()) _
            .Select(Function(item) If(item?.TableKey, "")))

        Return tableNames
    End Function

    ''' <summary>
    ''' Trims each name and skips blanks and names already present in any case. Example: target
    ''' ["Orders"] and source [" orders ", "Customers"] give ["Orders", "Customers"].
    ''' </summary>
    Private Shared Sub AddDistinctTableNames(target As List(Of String), source As IEnumerable(Of String))
        If target Is Nothing OrElse source Is Nothing Then
            Return
        End If

        For Each name In source
            Dim normalizedTableName = If(name, "").Trim()
            If String.IsNullOrWhiteSpace(normalizedTableName) OrElse
                    target.Any(Function(existing) String.Equals(existing, normalizedTableName, StringComparison.OrdinalIgnoreCase)) Then
                Continue For
            End If

            target.Add(normalizedTableName)
        Next
    End Sub

    ''' <summary>
    ''' Each wrapper below turns a missing delegate or a Nothing result into an empty value, so
    ''' callers never need a null check.
    ''' </summary>
    Private Function ResolveCurrentSqlForModification(context As ReportBuilderRequestContext) As String
        If _callbacks.ResolveCurrentSqlForModification Is Nothing Then
            Return ""
        End If

        Return If(_callbacks.ResolveCurrentSqlForModification.Invoke(context), "")
    End Function

    Private Function LooksLikeReadOnlySql(sql As String) As Boolean
        Return _callbacks.LooksLikeReadOnlySql IsNot Nothing AndAlso _callbacks.LooksLikeReadOnlySql.Invoke(sql)
    End Function

    ''' <summary>
    ''' With no delegate set, only surrounding whitespace is removed and maxCharacters is ignored; a
    ''' delegate's result is passed through as is.
    ''' </summary>
    Private Function TrimForPrompt(value As String, maxCharacters As Integer) As String
        If _callbacks.TrimForPrompt Is Nothing Then
            Return If(value, "").Trim()
        End If

        Return _callbacks.TrimForPrompt.Invoke(value, maxCharacters)
    End Function

    Private Function ResolvePendingUnboundedUserRequest(context As ReportBuilderRequestContext) As String
        If _callbacks.ResolvePendingUnboundedUserRequest Is Nothing Then
            Return ""
        End If

        Return If(_callbacks.ResolvePendingUnboundedUserRequest.Invoke(context), "")
    End Function

    Private Function ExtractTopLevelSqlTableSequence(sql As String) As List(Of String)
        If _callbacks.ExtractTopLevelSqlTableSequence Is Nothing Then
            Return New List(Of String)()
        End If

        Return If(_callbacks.ExtractTopLevelSqlTableSequence.Invoke(sql), New List(Of String)())
    End Function

    Private Function ExtractSqlTableSequence(sql As String) As List(Of String)
        If _callbacks.ExtractSqlTableSequence Is Nothing Then
            Return New List(Of String)()
        End If

        Return If(_callbacks.ExtractSqlTableSequence.Invoke(sql), New List(Of String)())
    End Function

    Private Function BuildWorkingContextPrompt(context As ReportBuilderRequestContext, stageName As String) As String
        If _callbacks.BuildWorkingContextPrompt Is Nothing Then
            Return ""
        End If

        Return If(_callbacks.BuildWorkingContextPrompt.Invoke(context, stageName), "")
    End Function
End Class
