' Runs one SQL text command against an open-capable connection and turns its result sets into a
' size-bounded preview made of anonymous objects, optionally copying one result set into a report
' DataSet. ExecuteAsync binds parameters, checks report policy, opens and optionally prepares the
' connection, then streams rows through ReadValue, which clips each cell. Rows stop at maxRows or
' at a shared byte budget, and at most ten column-bearing result sets are kept. The approval
' callback is re-run after each await stage, and a timeout-linked token both aborts the awaits and
' cancels the running command.
Imports System.Data
Imports System.Data.Common
Imports System.Text.Json
Imports Microsoft.Data.Sqlite

''' <summary>
'''  Executes MCP queries and stored procedures with bounded result previews.
''' </summary>
Friend NotInheritable Class VdmMcpQueryExecutor

    ''' <summary>
    ''' Character cap per text cell; also sizes the streaming buffer, which is one element longer so
    ''' an overflow can be detected.
    ''' </summary>
    Private Const MaxCellCharacters As Integer = 4096
    ''' <summary>
    ''' Shared budget in serialized JSON bytes for all preview cells across all result sets of one
    ''' execution.
    ''' </summary>
    Private Const MaxResultBytes As Integer = 131072

    ''' <summary>
    ''' Reads one cell as a JSON-friendly value, clipping text to MaxCellCharacters and binary to
    ''' 2048 bytes of Base64. The ByRef flag is only ever set to True, never reset, so callers can
    ''' pass one flag across every cell and get a cumulative "something was clipped" result.
    ''' </summary>
    Private Shared Function ReadValue(reader As DbDataReader, ordinal As Integer, ByRef clipped As Boolean) As Object
        If reader.IsDBNull(ordinal) Then Return Nothing

        ' Some providers, especially SQLite, do not support every ordinal
        ' streaming operation. Other providers read only a bounded part of
        ' the value instead of materializing the whole CLOB/BLOB value.
        Dim fieldType = reader.GetFieldType(ordinal)
        If fieldType Is GetType(String) Then
            If TypeOf reader Is SqliteDataReader OrElse TypeOf reader Is DataTableReader Then
                Dim text = reader.GetString(ordinal)
                If text.Length > MaxCellCharacters Then clipped = True
                Return Clip(text, MaxCellCharacters)
            End If

            ' A VB array bound is the upper index, so this holds 4097 chars; reading more than
            ' 4096 is the only way the next check can be true.
            Dim buffer = New Char(MaxCellCharacters) {}
            Dim read = CInt(reader.GetChars(ordinal, 0, buffer, 0, buffer.Length))
            If read > MaxCellCharacters Then clipped = True
            Return New String(buffer, 0, Math.Min(read, MaxCellCharacters))
        End If
        If fieldType Is GetType(Byte()) Then
            If TypeOf reader Is SqliteDataReader Then
                Dim bytes = CType(reader.GetValue(ordinal), Byte())
                If bytes.Length > 2048 Then clipped = True
                Return Convert.ToBase64String(bytes, 0, Math.Min(bytes.Length, 2048))
            End If

            ' 2049 bytes, so a value longer than 2048 bytes yields read = 2049 and marks the cell
            ' clipped while only 2048 bytes are encoded.
            Dim buffer = New Byte(2048) {}
            Dim read = CInt(reader.GetBytes(ordinal, 0, buffer, 0, buffer.Length))
            If read > 2048 Then clipped = True
            Return Convert.ToBase64String(buffer, 0, Math.Min(read, 2048))
        End If

        Dim value = reader.GetValue(ordinal)
        ' NaN and infinities are returned as invariant text ("NaN", "Infinity") because
        ' System.Text.Json rejects non-finite numbers by default, which would fail the size
        ' measurement below.
        If value IsNot Nothing AndAlso ((TypeOf value Is Double AndAlso Not Net48.IsFinite(CDbl(value))) OrElse (TypeOf value Is Single AndAlso Not Net48.IsFinite(CSng(value)))) Then Return Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture)
        ' Scalars stay typed so the serializer writes them as JSON numbers, booleans or ISO
        ' strings; any other type falls through to clipped invariant text.
        If TypeOf value Is Boolean OrElse TypeOf value Is Byte OrElse TypeOf value Is SByte OrElse TypeOf value Is Short OrElse TypeOf value Is UShort OrElse TypeOf value Is Integer OrElse TypeOf value Is UInteger OrElse TypeOf value Is Long OrElse TypeOf value Is ULong OrElse TypeOf value Is Decimal OrElse TypeOf value Is Double OrElse TypeOf value Is Single OrElse TypeOf value Is Date OrElse TypeOf value Is DateTimeOffset OrElse TypeOf value Is Guid Then Return value
        Dim invariantText = Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture)
        If invariantText.Length > MaxCellCharacters Then clipped = True
        Return Clip(invariantText, MaxCellCharacters)
    End Function

    ''' <summary>
    ''' Plain prefix cut; an input at or under the maximum comes back unchanged.
    ''' </summary>
    Private Shared Function Clip(value As String, maximum As Integer) As String
        Return If(value.Length > maximum, value.Substring(0, maximum), value)
    End Function

    ''' <summary>
    ''' Returns an anonymous result object describing columns, rows, truncation flags and an access
    ''' disclosure. Policy or report-shape problems raise McpException; database errors are rethrown
    ''' tagged with the stage where they happened.
    ''' </summary>
    Friend Shared Async Function ExecuteAsync(connection As DbConnection, connectionId As String, sql As String, maxRows As Integer, timeoutSeconds As Integer, approval As VdmMcpExecutionApproval, verifyApproval As Action, cancellationToken As Threading.CancellationToken, Optional parameterValues As Dictionary(Of String, VdmMcpBoundValue) = Nothing, Optional reportData As DataSet = Nothing, Optional diagnostics As VdmMcpDiagnosticStore = Nothing, Optional prepareConnection As Func(Of DbConnection, Threading.CancellationToken, Threading.Tasks.Task) = Nothing) As Task(Of Object)

        ' Tracks the last stage entered so the DbException handler can record whether binding,
        ' opening, staging or execution failed.
        Dim validationStage = "parameter_binding"
        Try
            Using command = connection.CreateCommand()
                ' This is the single command-execution call site, so report policy
                ' cannot be bypassed by a future tool refactor.
                command.CommandType = CommandType.Text
                Dim normalizedSql = AdvancedQuerySqlNormalizer.NormalizeSavedSqlCharacters(sql)
                ' Parameters are bound against the normalized text, and the returned text replaces
                ' the SQL, so policy validation sees exactly what will run.
                command.CommandText = VdmMcpParameterService.Bind(command,
                                                                  normalizedSql,
                                                                  If(parameterValues, New Dictionary(Of String, VdmMcpBoundValue)(StringComparer.OrdinalIgnoreCase)))
                command.CommandTimeout = timeoutSeconds
                Dim usesProtectedReport = False
                ' Policy is checked before any connection is opened; usesProtectedReport comes
                ' back True when a stored procedure path is allowed, which later switches the
                ' access level and disclosure.
                VdmMcpSqlPolicy.ValidateReport(connection.GetType(), command.CommandText, approval.AccessLevel, usesProtectedReport)

                ' Timeout, user cancellation, and MCP cancellation all stop the query.
                Using executionLink = Threading.CancellationTokenSource.CreateLinkedTokenSource(cancellationToken)
                    ' The same timeoutSeconds is applied both to the command and to this token, so
                    ' open, staging and reading all share one wall-clock limit.
                    executionLink.CancelAfter(TimeSpan.FromSeconds(timeoutSeconds))
                    Dim executionToken = executionLink.Token
                    ' Approval is re-checked before opening, after staging, before reading and
                    ' after reading, so a revoked approval stops work at the next boundary.
                    verifyApproval()
                    validationStage = "connection_open"
                    Await connection.OpenAsync(executionToken).ConfigureAwait(False)
                    If prepareConnection IsNot Nothing Then
                        validationStage = "mds_staging"
                        Await prepareConnection(connection, executionToken).ConfigureAwait(False)
                        executionToken.ThrowIfCancellationRequested()
                        verifyApproval()
                    End If
                    validationStage = "query_execution"
                    ' Cancelling the token also cancels the provider command; errors from Cancel
                    ' are swallowed so the cancellation callback itself never throws.
                    Using executionRegistration = executionToken.Register(Sub()
                                                                              Try
                                                                                  command.Cancel()
                                                                              Catch
                                                                              End Try
                                                                          End Sub)
                        executionToken.ThrowIfCancellationRequested()
                        verifyApproval()
                        Dim rows As New List(Of Object)
                        ' reported counts kept rows across all result sets; cappedByBytes is set
                        ' for any early stop (row cap, byte cap or result-set cap), not only the
                        ' byte budget.
                        Dim reported = 0, remainingResultBytes = MaxResultBytes, cappedByBytes = False, clipped = False
                        Dim affected As Integer? = Nothing
                        If diagnostics IsNot Nothing Then diagnostics.RecordQueryCharacters(connectionId, connection.GetType().FullName, command.CommandText)
                        ' SequentialAccess requires columns to be read in ascending ordinal order,
                        ' which the per-row loop below keeps.
                        Using reader = Await command.ExecuteReaderAsync(CommandBehavior.SequentialAccess, executionToken).ConfigureAwait(False)
                            Do
                                executionToken.ThrowIfCancellationRequested()
                                If reader.FieldCount > 0 Then
                                    ' Column metadata belongs to the result set being read.
                                    '
                                    ' Microsoft's DbDataReader.NextResultAsync() documentation states that
                                    ' "all the column information is reset", so columns from prior result sets
                                    ' (or from a no-column statement such as PRAGMA journal_mode=WAL) must never
                                    ' be able to zero later rows in an otherwise valid script result.
                                    Dim columns = New List(Of Object)
                                    ' Preview and report columns stop at 128; the extra columns
                                    ' are dropped from the preview and flagged as
                                    ' columns_truncated.
                                    Dim columnCount = Math.Min(reader.FieldCount, 128)
                                    For index = 0 To columnCount - 1
                                        columns.Add(New With {.ordinal = index, .name = Clip(reader.GetName(index), 256), .data_type = Clip(reader.GetDataTypeName(index), 128)})
                                    Next
                                    Dim resultRows = New List(Of Object())
                                    Dim details As DataTable = Nothing
                                    ' Identify result sets that can enter MDS before bounded
                                    ' preview rows are materialized.
                                    If reportData IsNot Nothing Then
                                        ' Report data must not silently lose columns, so a wide
                                        ' result set fails instead of being cut.
                                        If reader.FieldCount > columnCount Then Throw New ModelContextProtocol.McpException("Finished Report data supports at most 128 columns.")
                                        details = New DataTable("Details")
                                        For index = 0 To columnCount - 1
                                            Dim columnName = reader.GetName(index)
                                            ' DataTable column names must be unique and nonempty,
                                            ' and the names are compared through the DataTable's
                                            ' own Contains check.
                                            If String.IsNullOrWhiteSpace(columnName) OrElse details.Columns.Contains(columnName) Then Throw New ModelContextProtocol.McpException("Finished Report fields require unique, nonempty SQL column aliases.")
                                            Dim fieldType = reader.GetFieldType(index)
                                            ' Only primitive, String, Decimal, DateTime, Guid and
                                            ' byte-array columns are allowed into the report
                                            ' table.
                                            If Not fieldType.IsPrimitive AndAlso fieldType IsNot GetType(String) AndAlso fieldType IsNot GetType(Decimal) AndAlso fieldType IsNot GetType(DateTime) AndAlso fieldType IsNot GetType(Guid) AndAlso fieldType IsNot GetType(Byte()) Then Throw New ModelContextProtocol.McpException("The query includes a field type not yet supported by detached Finished Reports.")
                                            details.Columns.Add(columnName, fieldType)
                                        Next
                                    End If
                                    Do While Await reader.ReadAsync(executionToken).ConfigureAwait(False)
                                        ' The check happens after a further row was read, so a
                                        ' true condition proves more rows exist. With maxRows = 0,
                                        ' the first row read ends the loop and reports
                                        ' results_limited.
                                        If reported >= maxRows OrElse remainingResultBytes <= 0 Then
                                            cappedByBytes = True
                                            Exit Do
                                        End If
                                        Dim row = New Object(columnCount - 1) {}
                                        For index = 0 To columnCount - 1
                                            row(index) = ReadValue(reader, index, clipped)
                                            ' Each cell costs its JSON byte length plus one. For
                                            ' example, 42 costs 2+1 = 3 and "abc" costs 5+1 = 6,
                                            ' so that row uses 9 bytes of the 131072.
                                            remainingResultBytes -= JsonSerializer.SerializeToUtf8Bytes(row(index)).Length + 1
                                        Next
                                        ' A row that pushes the budget below zero is dropped
                                        ' whole, so partial rows never appear in the preview.
                                        If remainingResultBytes < 0 Then
                                            cappedByBytes = True
                                            Exit Do
                                        End If
                                        resultRows.Add(row)
                                        If details IsNot Nothing Then
                                            ' Nulls become DBNull for the DataTable, and Base64
                                            ' preview strings are decoded back into bytes for
                                            ' byte-array columns.
                                            Dim convertedRow = row.Select(Function(value, index) If(value Is Nothing, DBNull.Value, If(details.Columns(index).DataType Is GetType(Byte()), CObj(Convert.FromBase64String(CStr(value))), value))).ToArray()
                                            details.Rows.Add(convertedRow)
                                        End If
                                        reported += 1
                                    Loop
                                    If details IsNot Nothing Then
                                        ' clipped is cumulative, so a clipped cell anywhere in
                                        ' this execution blocks report creation.
                                        If clipped Then Throw New ModelContextProtocol.McpException("A report preview cell exceeds the supported size. Select smaller scalar fields; clipped values cannot become report data.")
                                        ' A second column-bearing result set would add a second
                                        ' table, so report mode accepts exactly one.
                                        If reportData.Tables.Count > 0 Then Throw New ModelContextProtocol.McpException("The first Finished Report milestone supports one query returning one result set.")
                                        reportData.Tables.Add(details)
                                    End If
                                    ' Each entry of rows is one result set, not one data row.
                                    rows.Add(New With {.columns = columns, .rows = resultRows, .columns_truncated = reader.FieldCount > columnCount})
                                End If
                                ' Once any cap is hit, later result sets are not read at all, and
                                ' records_affected stays null.
                                If cappedByBytes Then Exit Do
                                ' RecordsAffected is taken only after the last result set has been
                                ' consumed.
                                If Not Await reader.NextResultAsync(executionToken).ConfigureAwait(False) Then
                                    affected = reader.RecordsAffected
                                    Exit Do
                                ElseIf rows.Count >= 10 Then
                                    cappedByBytes = True
                                    Exit Do
                                End If
                            Loop
                        End Using
                        ' A cancellation that came in during the final read is surfaced here
                        ' rather than returned as a completed result.
                        executionToken.ThrowIfCancellationRequested()
                        verifyApproval()
                        ' The note picks the stored-procedure text first, then the ACE-specific
                        ' text, then the generic read-only text.
                        Dim disclosure = If(usesProtectedReport, "A stored procedure was executed using this connection's existing database permissions. MCP does not inspect its internals. Limits apply to returned results, not procedure side effects or database work.", If(TypeOf connection Is VdmMcpAceConnection, "A read-only ACE query was executed. The ACE report runner may cap rows before MCP applies its own returned-result limits.", "A read-only report query was executed. Limits apply to returned results, not database work or total matching rows."))
                        Return New With {.connection_id = connectionId, .provider_type = connection.GetType().FullName, .access_level = If(usesProtectedReport, "database_permissions", "read_only"), .stored_procedure_executed = usesProtectedReport, .sql_executed = True, .needs_parameters = False, .execution_status = If(cappedByBytes, "results_limited", "completed"), .result_sets = rows, .returned_rows = reported, .results_truncated = cappedByBytes, .cells_truncated = clipped, .records_affected = affected, .max_rows = maxRows, .timeout_seconds = timeoutSeconds, .note = disclosure}
                    End Using
                End Using
            End Using
        Catch ex As DbException
            ' Preserve the precise validation/execution boundary at
            ' the service layer by attaching a stable diagnostic key
            ' to the exception instead of matching database text.
            If ex.Data("VDM.MCP.execution_stage") Is Nothing Then ex.Data("VDM.MCP.execution_stage") = validationStage
            ' Only database exceptions get the stage key, and an existing key is kept. A bare
            ' Throw keeps the original stack trace.
            Throw
        End Try
    End Function
End Class
