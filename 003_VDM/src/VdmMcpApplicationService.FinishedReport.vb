' Handles finished-report requests for an MCP session. Configuration and report services are
' copied under the lock, then the operation is routed: instructions, inspection reads and other
' run operations go to their services. "create" and "inspect_saved" build a report dataset, either
' from a saved VoV capture or by validating and running the draft's or saved view's queries live.
' The dataset is then passed to creation or inspection. Option Compare Text makes every "=" and
' "<>" string test here, such as operation = "save", case-insensitive.
Option Compare Text

Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports ModelContextProtocol
Imports ModelContextProtocol.Protocol
Imports Microsoft.Data.SqlClient

#Disable Warning IDE0060
Partial Friend NotInheritable Class VdmMcpApplicationService
    Implements IVdmMcpApplicationTools, IVdmMcpEmailProfileTools, IVdmMcpSavedCalendarTools,
        IVdmMcpArtifactHistoryTools, IVdmMcpQueryFeedbackTools, IVdmMcpQuaneVoTools
    Public Async Function FinishedReportAsync(operation As String, request As VdmMcpFinishedReportRequest,
            cancellationToken As Threading.CancellationToken) As Task(Of Object) _
        Implements IVdmMcpApplicationTools.FinishedReportAsync
        ' Both references are read in one SyncLock, so the rest of the call uses a matching pair
        ' even if the session is reconfigured meanwhile.
        Dim materializedConfiguration As VdmMcpRuntimeConfiguration = Nothing
        Dim reportService As VdmMcpFinishedReportService = Nothing
        SyncLock syncRoot
            materializedConfiguration = configuration
            reportService = Me.reports
        End SyncLock
        If materializedConfiguration Is Nothing OrElse reportService Is Nothing Then _
            Throw New McpException("The MCP application session is not configured.")
        ' Instructions need no connection or draft, so they return before Context is first called.
        If operation = "instructions" Then Return Await reportService.InstructionsAsync(cancellationToken).ConfigureAwait(False)
        Context(request.ConnectionId)
        ' The same Context call is repeated as a progress callback while long work runs.
        Dim progress As Action =
            Sub() Context(request.ConnectionId)
        Dim inspections As VdmMcpSavedReportService = Nothing
        SyncLock syncRoot
            inspections = reportInspections
        End SyncLock
        ' Inspection page and artifact reads skip draft loading and the row and timeout limits
        ' checked below.
        If {"inspection_pages", "inspection_artifact"}.Contains(operation, StringComparer.OrdinalIgnoreCase) Then _
            Return Await inspections.ReadAsync(operation, request, progress, cancellationToken).ConfigureAwait(False)
        Dim inspectsSaved = operation = "inspect_saved"
        ' Any operation other than "create" or "inspect_saved" goes to RunAsync; only "save" also
        ' passes its result through History.ObserveResult.
        If operation <> "create" AndAlso Not inspectsSaved Then
            Dim runResult As Object = Await reportService.RunAsync(
                operation, request, materializedConfiguration.ViewRoot,
                materializedConfiguration.ApplicationVersion, progress, cancellationToken).ConfigureAwait(False)
            Return If(operation = "save",
                History(materializedConfiguration).ObserveResult(runResult, "view", request.ConnectionId, Nothing, Nothing, False, Nothing),
                runResult)
        End If
        Dim draft = GetDraft(materializedConfiguration, request.ConnectionId, request.ViewId, False)
        ' Limits apply per report table: MaxRows 0 or 1001 is rejected, and so is a timeout of 61.
        If request.MaxRows < 1 OrElse request.MaxRows > 1000 _
            Then Throw New McpException("max_rows must be between 1 and 1000 per report table.")
        If request.TimeoutSeconds < 1 OrElse request.TimeoutSeconds > 60 _
            Then Throw New McpException("timeout_seconds must be between 1 and 60.")
        Dim savedReport = draft.NativeDocument
        If inspectsSaved Then
            If savedReport Is Nothing Then _
                Throw New McpException("Open a complete saved view containing a Finished Report with open_view first.")
            ' A preflight issue is returned as the tool result rather than thrown.
            Dim savedIssue = VdmMcpSavedReportService.Preflight(savedReport, request.AllowScripts, request.ReportParameterValues)
            If savedIssue IsNot Nothing Then Return savedIssue
            inspections.RequireCapacity()
        End If
        ' AndAlso binds tighter than OrElse, so this branch runs for any saved VoV report, or when
        ' inspecting a saved report with UseSavedData.
        If savedReport IsNot Nothing AndAlso (savedReport.IsVoV OrElse inspectsSaved AndAlso request.UseSavedData) Then
            If Not request.UseSavedData Then Throw New McpException(
                "VoV initialization requires use_saved_data=true, explicitly selecting its saved dataset for preview. It does not execute the native VoV pipeline.")
            If request.ParameterValues IsNot Nothing AndAlso request.ParameterValues.Count > 0 _
                Then Throw New McpException("Saved VoV preview cannot apply parameter_values to captured results. Run and save the desired VoV data in VDM first.")
            ' Every connection the capture came from must pass authorization before its saved data
            ' is read.
            For Each captureConnectionId In savedReport.ConnectionIds
                schemas.AuthorizeExecution(captureConnectionId)
            Next
            Dim savedProgress As Action =
                Sub() Context(request.ConnectionId)
            ' ReadVoV runs on the thread pool; Item1 and Item2 fill the dataset and
            ' execution-summary slots that live queries fill further down.
            Dim capture = Await Task.Run(Function() VdmMcpFinishedReportSource.ReadVoV(savedReport, request.MaxRows, cancellationToken),
                                         cancellationToken).ConfigureAwait(False)
            If inspectsSaved Then Return Await inspections.InspectAsync(
                savedReport, capture.Item1, capture.Item2, New Dictionary(Of String, VdmMcpBoundValue)(),
                request, savedProgress, cancellationToken).ConfigureAwait(False)
            Return Await reportService.CreateAsync(request.ConnectionId, New List(Of VdmMcpViewQuery)(),
                                                   New List(Of VdmMcpViewParameter)(), capture.Item1,
                                                   capture.Item2, New Dictionary(Of String, VdmMcpBoundValue)(),
                                                   savedProgress, cancellationToken, savedReport).ConfigureAwait(False)
        End If
        ' Reaching here with UseSavedData means the saved report is not VoV and this is not an
        ' inspection.
        If request.UseSavedData Then Throw New McpException("use_saved_data is supported only for a captured native VoV dataset.")
        ' Query source: with no saved report, the draft's queries and parameters; when inspecting
        ' a saved report without a "McpQueryView" section, its advanced query; otherwise its
        ' design query. The null-conditional never sees Nothing, because the first case handles
        ' it.
        Dim reportView As VdmMcpViewDocument = If(savedReport Is Nothing, New VdmMcpViewDocument() With {
            .Queries = draft.Queries, .Parameters = draft.Parameters
        }, If(inspectsSaved AndAlso Not savedReport.Sections.Contains("McpQueryView"),
            VdmMcpSavedReportLayout.ReadAdvancedQuery(savedReport, request.ConnectionId),
            savedReport?.ReadDesignQuery(request.ConnectionId)))
        ' Summary mode is refused only for inspection without saved data, which is the only way to
        ' get here while inspecting.
        If inspectsSaved AndAlso VdmMcpSavedReportLayout.Mode(savedReport) = "Summary" Then
            Throw New McpException("A saved Summary report needs its native saved Summary dataset; use_saved_data=true avoids inventing or changing the view's summary calculations.")
        End If
        Dim reportQueries = reportView.Queries
        RequireQueries(request.ConnectionId, reportQueries)
        ' FindIndex gives the first MDS query's position, or -1 when there is none.
        Dim mdsQueryIndex = reportQueries.FindIndex(Function(query) query.IsMdsQuery)
        If mdsQueryIndex >= 0 AndAlso materializedConfiguration.MdsSqlFactory Is Nothing _
            Then Throw New McpException("No MDS SQL Database is configured. Select one in VDM Settings > MDS > SQL Database, then restart MCP sharing.")
        ' Parameters are resolved for every query before any SQL runs, so missing or undefined
        ' inputs are found for all queries at once.
        Dim upfront = reportQueries.Select(
            Function(draftQuery) VdmMcpParameterService.Resolve(
                draftQuery.Sql, reportView.Parameters, request.ParameterValues)).ToArray()
        ' Authorization and a connection factory are required for every query before execution or
        ' validation starts.
        For queryIndex = 0 To reportQueries.Count - 1
            schemas.AuthorizeExecution(reportQueries(queryIndex).ConnectionId)
            If Not materializedConfiguration.ConnectionFactories.ContainsKey(reportQueries(queryIndex).ConnectionId) _
                Then Throw New McpException("An approved report query has no independent connection factory.")
        Next
        If upfront.Any(Function(input) input.Missing.Count > 0 OrElse input.Undefined.Count > 0) Then
            ' With one query, ExecuteQueryCoreAsync builds the parameter prompt itself; with
            ' several, a combined list is returned, numbering queries from 1.
            If reportQueries.Count = 1 Then Return Await ExecuteQueryCoreAsync(
                reportQueries(0).ConnectionId, reportQueries(0).Sql, request.MaxRows, request.TimeoutSeconds,
                cancellationToken, reportView.Parameters, request.ParameterValues, Nothing, 1, Nothing, False, Nothing,
                Nothing, Nothing, Nothing).ConfigureAwait(False)
            Return New With {
                .sql_executed = False, .needs_parameters = True, .execution_status = "parameter_input_required",
                .queries = upfront.Select(Function(input, inputIndex) New With {
                    .query = inputIndex + 1, .connection_id = reportQueries(inputIndex).ConnectionId,
                    .missing = input.Missing, .undefined = input.Undefined}),
                .note = "No queries executed. Ask for all missing inputs and define missing parameter types before retrying. Never invent values."
            }
        End If
        ' With several queries, each one is bound and checked by SQL policy before any runs, so a
        ' later query's violation stops the batch before earlier queries execute. A single query
        ' skips this pass.
        If reportQueries.Count > 1 Then
            For queryIndex = 0 To reportQueries.Count - 1
                Dim fixedQuery = reportQueries(queryIndex)
                Dim accessRule = schemas.AuthorizeExecution(fixedQuery.ConnectionId)
                If fixedQuery.IsMdsQuery Then
                    ' MDS queries are bound on a standalone SqlCommand with no connection and
                    ' checked by the MDS policy; Continue For still disposes the command.
                    Using validationCommand = New SqlCommand()
                        validationCommand.CommandText = VdmMcpParameterService.Bind(
                            validationCommand,
                            AdvancedQuerySqlNormalizer.NormalizeSavedSqlCharacters(fixedQuery.Sql),
                            upfront(queryIndex).Values)
                        VdmMcpSqlPolicy.ValidateMdsQuery(validationCommand.CommandText)
                        Continue For
                    End Using
                End If
                ' The factory's connection is created only to build a provider-specific command
                ' and to pass its type to Validate; nothing is executed here.
                Using connection = materializedConfiguration.ConnectionFactories(fixedQuery.ConnectionId).Invoke()
                    Using command = connection.CreateCommand()
                        Dim queryText = AdvancedQuerySqlNormalizer.NormalizeSavedSqlCharacters(fixedQuery.Sql)
                        command.CommandText = VdmMcpParameterService.Bind(
                            command, queryText, upfront(queryIndex).Values)
                        VdmMcpSqlPolicy.Validate(connection.GetType(), command.CommandText, accessRule.AccessLevel)
                    End Using
                End Using
            Next
        End If
        Dim retainedProgress As Action = Sub() Context(request.ConnectionId)
        Dim dataset = New DataSet("VDMData")
        Dim queries As New List(Of Object)()
        ' One linked token carries both caller cancellation and a single deadline shared by all
        ' queries. With a 30-second timeout and three queries, all three together must finish
        ' within 30 seconds.
        Using cumulativeCancellation = Threading.CancellationTokenSource.CreateLinkedTokenSource(cancellationToken)
            If request.TimeoutSeconds < 1 OrElse request.TimeoutSeconds > 60 _
                Then Throw New McpException("timeout_seconds must be between 1 and 60.")
            cumulativeCancellation.CancelAfter(TimeSpan.FromSeconds(request.TimeoutSeconds))
            For queryIndex = 0 To reportQueries.Count - 1
                ' When an MDS query exists, only it runs, and the full query list is passed along
                ' as the last argument. For queries [A, MDS, C], only index 1 runs.
                If mdsQueryIndex >= 0 AndAlso queryIndex <> mdsQueryIndex Then Continue For
                retainedProgress()
                Dim fixedQuery = reportQueries(queryIndex)
                ' A single query or an MDS query yields "Details"; otherwise MqName is used,
                ' falling back to "Results" plus the 1-based position. The third of three queries
                ' without MqName becomes "Results3".
                Dim resultName = If(reportQueries.Count = 1 OrElse mdsQueryIndex >= 0, "Details",
                    If(fixedQuery.MqName, "Results" & (queryIndex + 1).ToString(Globalization.CultureInfo.InvariantCulture)))
                Dim queryData = New DataSet("VDMData")
                Using queryData
                    ' The execution result is serialized to a JsonElement so its fields can be
                    ' read by name.
                    Dim execution = JsonSerializer.SerializeToElement(
                        Await ExecuteQueryCoreAsync(
                            fixedQuery.ConnectionId, fixedQuery.Sql, request.MaxRows, request.TimeoutSeconds,
                            cumulativeCancellation.Token, reportView.Parameters, request.ParameterValues, Nothing, 1, queryData,
                            False, Nothing, Nothing, Nothing,
                            If(mdsQueryIndex >= 0, reportQueries, Nothing)).ConfigureAwait(False))
                    ' A result that stopped at input preflight aborts the whole report, not just
                    ' this query.
                    If Not execution.GetProperty("sql_executed").GetBoolean() Then Throw New McpException(
                        "Report initialization stopped after its input preflight. No report draft was created; do not automatically retry source SQL.")
                    If queryData.Tables.Count <> 1 Then Throw New McpException(
                        "Each native report query must return one tabular result, including an empty table with fields. No report was created; do not automatically retry source SQL.")
                    Dim resultTable = queryData.Tables(0)
                    ' A DataTable can belong to only one DataSet, so it is removed from the
                    ' per-query set before being added to the combined one.
                    queryData.Tables.Remove(resultTable)
                    resultTable.TableName = resultName
                    dataset.Tables.Add(resultTable)
                    queries.Add(New With {
                        .query_index = queryIndex + 1, .connection_id = fixedQuery.ConnectionId, .table_name = resultName, .execution =
                        New With {.sql_executed = True, .returned_rows = execution.GetProperty("returned_rows").GetInt32(),
                                  .results_truncated = execution.GetProperty("results_truncated").GetBoolean(),
                                  .provider_type = execution.GetProperty("provider_type").GetString(),
                                  .stored_procedure_executed = execution.GetProperty("stored_procedure_executed").GetBoolean(),
                                  .note = execution.GetProperty("note").GetString()}})
                End Using
            Next
        End Using
        ' The overall truncation flag is true if any query's result was truncated; each anonymous
        ' entry is serialized again to read its nested flag.
        Dim liveExecution = New With {
            .sql_executed = True, .data_origin = "live_queries", .queries = queries,
            .results_truncated = queries.Any(Function(item)
                  Dim rowsItem = JsonSerializer.SerializeToElement(item).GetProperty("execution")
                  Return rowsItem.GetProperty("results_truncated").GetBoolean()
              End Function)
        }
        ' Bound values from all queries are merged by name, ignoring case; a later query's value
        ' replaces an earlier one with the same name.
        Dim retainedInput = New Dictionary(Of String, VdmMcpBoundValue)(StringComparer.OrdinalIgnoreCase)
        For Each binding In upfront
            For Each item In binding.Values
                retainedInput(item.Key) = item.Value
            Next
        Next
        retainedProgress()
        ' Live results follow the same final routing as saved VoV data: inspection for
        ' "inspect_saved", otherwise report creation with the queries and parameters that produced
        ' them.
        If inspectsSaved Then Return Await inspections.InspectAsync(
            savedReport, dataset, liveExecution, retainedInput, request, retainedProgress, cancellationToken).ConfigureAwait(False)
        Return Await reportService.CreateAsync(request.ConnectionId, reportQueries,
            reportView.Parameters, dataset, liveExecution, retainedInput, retainedProgress, cancellationToken, savedReport).ConfigureAwait(False)
    End Function
End Class
#Enable Warning IDE0060
