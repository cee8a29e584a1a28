' Runs one SQL text against a DbConnection and turns what comes back into a size-bounded,
' JSON-ready anonymous object. ExecuteAsync binds parameters, checks the SQL against the access
' policy, opens the connection under a linked timeout token, then streams each result set through
' ReadValue, which caps every cell. Row count, byte budget and result-set count all feed one
' shared limited flag, and any cell that was cut sets a shared clipped flag. When a DataSet is
' supplied, the first result set is also copied into a "Details" table, with stricter rules on
' names, types and clipping. DbExceptions leave tagged with the stage reached.
Imports System.Data.Common
Imports ModelContextProtocol

Friend NotInheritable Class VdmMcpQueryExecutor
    ''' <summary>
    ''' Character cap per text cell; ReadValue reads one extra character past it so that it can tell
    ''' when a value was cut.
    ''' </summary>
    Private Const MaxCellCharacters As Integer = 4096
    ''' <summary>
    ''' Total JSON byte budget for all cell values in one call, 131072 bytes, shared across every
    ''' result set.
    ''' </summary>
    Private Const MaxResultBytes As Integer = 128 * 1024

    Public Sub New()

    End Sub

    ''' <summary>
    ''' verifyApproval is called three times: before the connection opens, after cancellation is
    ''' wired, and after the reader is closed. Any exception it throws stops the run. The stage
    ''' variable records how far execution got, for the catch block.
    ''' </summary>
    Friend Shared Async Function ExecuteAsync(
            connection As DbConnection, connectionId As String, sql As String, maxRows As Integer,
            timeoutSeconds As Integer, approval As VdmMcpExecutionApproval, verifyApproval As Action,
            cancellationToken As Threading.CancellationToken,
            Optional parameterValues As Dictionary(Of String, VdmMcpBoundValue) = Nothing,
            Optional reportData As DataSet = Nothing,
            Optional diagnostics As VdmMcpDiagnosticStore = Nothing) As Threading.Tasks.Task(Of Object)

        Dim isStoredProcedure As Boolean = False
        Dim stage As String = "parameter_binding"
        Try
            ' SQL cancellation is best-effort.
            Using command = connection.CreateCommand()
                command.CommandType = CommandType.Text
                Dim namedParameters = If(
                    parameterValues,
                    New Dictionary(Of String, VdmMcpBoundValue)(StringComparer.OrdinalIgnoreCase))
                Dim normalizedSql = AdvancedQuerySqlNormalizer.NormalizeSavedSqlCharacters(sql)
                ' Bind both adds parameters to the command and returns the SQL text the command
                ' will run, so policy validation checks the bound text and not the raw input.
                command.CommandText = VdmMcpParameterService.Bind(command, normalizedSql, namedParameters)
                command.CommandTimeout = timeoutSeconds
                VdmMcpSqlPolicy.ValidateReport(
                    connection.GetType(), command.CommandText, approval.AccessLevel, isStoredProcedure)
                ' The linked source fires on caller cancellation or after timeoutSeconds,
                ' whichever comes first, so one token covers both opening and reading.
                Using linked As Threading.CancellationTokenSource = Threading.CancellationTokenSource.CreateLinkedTokenSource(cancellationToken)
                    linked.CancelAfter(TimeSpan.FromSeconds(timeoutSeconds))
                    Dim cancel = linked.Token
                    verifyApproval()
                    stage = "connection_open"
                    Await connection.OpenAsync(cancel).ConfigureAwait(False)
                    stage = "query_execution"
                    ' Registration is made only after the connection opens. Exceptions from
                    ' command.Cancel are swallowed so a failed cancel cannot mask the
                    ' OperationCanceledException that the later ThrowIfCancellationRequested
                    ' checks raise.
                    Using registration As Threading.CancellationTokenRegistration = cancel.Register(
                    Sub()
                        Try
                            command.Cancel()
                        Catch
                        End Try
                    End Sub)
                        cancel.ThrowIfCancellationRequested()
                        verifyApproval()
                        Dim returnedSets As New List(Of Object)()
                        Dim totalReturned As Integer = 0
                        Dim outputBudget As Integer = MaxResultBytes
                        Dim limited As Boolean = False
                        Dim clipped As Boolean = False
                        Dim recordsAffected As Integer? = Nothing

                        If diagnostics IsNot Nothing Then
                            diagnostics.RecordQueryCharacters(connectionId, connection.GetType().FullName, command.CommandText)
                        End If

                        ' SequentialAccess requires columns to be read in increasing ordinal
                        ' order, once each. The per-row loop and ReadValue keep that order by
                        ' calling IsDBNull and then a single getter per ordinal.
                        Using reader = Await command.ExecuteReaderAsync(
                        CommandBehavior.SequentialAccess, cancel).ConfigureAwait(False)
                            ' Result sets with no fields (FieldCount 0) add nothing to
                            ' returnedSets, but the loop still advances past them.
                            Do
                                cancel.ThrowIfCancellationRequested()
                                If reader.FieldCount > 0 Then
                                    Dim columns As New List(Of Object)()
                                    ' At most 128 columns are returned; more_columns on the set
                                    ' tells the consumer when some were dropped.
                                    Dim shownColumnCount As Integer = System.Math.Min(reader.FieldCount, 128)
                                    For i As Integer = 0 To shownColumnCount - 1
                                        columns.Add(New With {.ordinal = i, .name = Clip(reader.GetName(i), 256),
                                                             .type = Clip(reader.GetDataTypeName(i), 128)})
                                    Next
                                    Dim rows As New List(Of Object())()
                                    Dim detailTable As DataTable = Nothing
                                    ' Report copying is stricter than the preview: it rejects wide
                                    ' results, blank or duplicate aliases, and field types outside
                                    ' primitives, String, Decimal, Date, Guid and Byte(), before
                                    ' any row is read.
                                    If reportData IsNot Nothing Then
                                        If reader.FieldCount > shownColumnCount Then
                                            Throw New McpException("Finished Report data supports at most 128 columns.")
                                        End If

                                        detailTable = New DataTable("Details")
                                        For i As Integer = 0 To shownColumnCount - 1
                                            Dim name = reader.GetName(i)
                                            If String.IsNullOrWhiteSpace(name) OrElse detailTable.Columns.Contains(name) Then _
                                                Throw New McpException("Finished Report fields require unique, nonempty SQL column aliases.")
                                            Dim fieldType = reader.GetFieldType(i)
                                            If Not fieldType.IsPrimitive AndAlso fieldType IsNot GetType(String) AndAlso fieldType IsNot GetType(Decimal) AndAlso fieldType IsNot GetType(Date) AndAlso fieldType IsNot GetType(Guid) AndAlso fieldType IsNot GetType(Byte()) Then _
                                            Throw New McpException("The query includes a field type not yet supported by detached Finished Reports.")
                                            detailTable.Columns.Add(name, fieldType)
                                        Next
                                    End If

                                    While Await reader.ReadAsync(cancel).ConfigureAwait(False)
                                        ' The limit test runs only after ReadAsync has returned
                                        ' another row. With maxRows 5 and exactly 5 rows, limited
                                        ' stays False; a sixth row sets it. With maxRows 0, the
                                        ' first row sets it.
                                        If totalReturned >= maxRows OrElse outputBudget <= 0 Then
                                            limited = True
                                            Exit While
                                        End If
                                        Dim values(shownColumnCount - 1) As Object
                                        For i As Integer = 0 To shownColumnCount - 1
                                            values(i) = ReadValue(reader, i, clipped)
                                            ' Each value costs its JSON size plus one separator
                                            ' byte. Example: with 10 bytes left and two cells
                                            ' serializing to 8 and 5 bytes, the budget goes
                                            ' 10-9-6=-5, so this row is dropped and limited is
                                            ' set.
                                            outputBudget -= System.Text.Json.JsonSerializer.SerializeToUtf8Bytes(values(i)).Length + 1
                                        Next
                                        ' A row that overspends is not added, so the returned rows
                                        ' never exceed the budget. The budget check comes after
                                        ' reading so partially read rows are discarded whole.
                                        If outputBudget < 0 Then
                                            limited = True
                                            Exit While
                                        End If
                                        rows.Add(values)
                                        If detailTable IsNot Nothing Then
                                            ' ReadValue hands back Byte() data as Base64 text and
                                            ' nulls as Nothing; this turns them back into byte
                                            ' arrays and DBNull so the DataTable columns get their
                                            ' declared types.
                                            Dim copiedValues = values.
                                            Select(Function(value, index) If(value Is Nothing, DBNull.Value, If(
                                                detailTable.Columns(index).DataType Is GetType(Byte()),
                                                Convert.FromBase64String(CStr(value)), value))).
                                            ToArray()
                                            detailTable.Rows.Add(copiedValues)
                                        End If
                                        totalReturned += 1
                                    End While

                                    If detailTable IsNot Nothing Then
                                        ' clipped is shared across all result sets and never
                                        ' reset, so a clipped cell anywhere earlier in the call
                                        ' also blocks report data here.
                                        If clipped Then _
                                        Throw New McpException("A report preview cell exceeds the supported size. Select smaller scalar fields; clipped values cannot become report data.")
                                        ' A second result set with fields fails here, after its
                                        ' rows have already been read, because the first set
                                        ' already filled reportData.
                                        If reportData.Tables.Count > 0 Then _
                                        Throw New McpException("The first Finished Report milestone supports one query returning one result set.")
                                        reportData.Tables.Add(detailTable)
                                    End If

                                    returnedSets.Add(New With {.columns = columns, .rows = rows, .more_columns = reader.FieldCount > shownColumnCount})
                                End If

                                ' Once any limit is hit, the remaining result sets are not read,
                                ' and recordsAffected stays Nothing.
                                If limited Then Exit Do

                                ' RecordsAffected is read only after the last result set has been
                                ' consumed.
                                If Not Await reader.NextResultAsync(cancel).ConfigureAwait(False) Then
                                    recordsAffected = reader.RecordsAffected
                                    Exit Do
                                End If

                                ' This cap counts only result sets that had fields. The eleventh
                                ' such set is never read, and the result is marked limited.
                                If returnedSets.Count >= 10 Then
                                    limited = True
                                    Exit Do
                                End If
                            Loop
                        End Using

                        ' The cancel check and approval check run again after the reader closes,
                        ' so a late timeout or withdrawn approval still discards the gathered
                        ' results.
                        cancel.ThrowIfCancellationRequested()
                        verifyApproval()
                        ' status is "results_limited" whenever any of the row, byte or result-set
                        ' caps stopped reading early; otherwise it is "completed".
                        Return New With {
                                    .connection_id = connectionId, .server_type = connection.GetType().FullName,
                                    .permission_model = If(isStoredProcedure, "database_permissions", "read_only"),
                                    .stored_procedure = isStoredProcedure, .report_only = True, .mutation_admitted = False,
                                    .status = If(limited, "results_limited", "completed"), .result_sets = returnedSets,
                                    .returned_rows_total = totalReturned, .limited = limited, .values_clipped = clipped,
                                    .records_affected = recordsAffected, .max_rows = maxRows, .timeout_seconds = timeoutSeconds,
                                    .note = If(
                                isStoredProcedure,
                                "A stored procedure was executed using this connection's existing database permissions. MCP does not inspect its internals. Limits apply to returned results, not procedure side effects or database work.",
                                "A read-only report query was executed. Limits apply to returned results, not database work or total matching rows.")}
                    End Using
                End Using
            End Using
        Catch e As DbException
            ' Only DbExceptions are tagged. The stage tells callers whether binding and
            ' validation, opening, or query execution failed; the original exception is rethrown
            ' unchanged.
            e.Data("VDM.MCP.execution_stage") = stage
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing for NULL, capped text for strings, capped Base64 for binary, raw values for
    ''' listed scalar types, and capped invariant-culture text for everything else. clipped is only
    ''' ever set to True, never cleared.
    ''' </summary>
    Private Shared Function ReadValue(reader As DbDataReader, ordinal As Integer, ByRef clipped As Boolean) As Object
        If reader.IsDBNull(ordinal) Then Return Nothing
        Dim fieldType = reader.GetFieldType(ordinal)

        If fieldType Is GetType(String) Then
            If TypeOf reader Is Microsoft.Data.Sqlite.SqliteDataReader Then
                ' SQLite returns text through one UTF-8 string pointer; there is
                ' no native safe chunk-reader API. Clip immediately so protocol
                ' memory is bounded even though the provider necessarily loads
                ' the field as one .NET string.
                Dim sqliteText = reader.GetString(ordinal)
                ' The SQLite path loads the whole string first and detects clipping by its full
                ' length.
                If sqliteText.Length > MaxCellCharacters Then
                    clipped = True
                End If
                Return Clip(sqliteText, MaxCellCharacters)
            End If

            ' Character text is retrieved as a fixed chunk with sequential access.
            Dim characters = New Char(MaxCellCharacters) {}
            ' The buffer has MaxCellCharacters+1 slots (VB array bounds are inclusive), so a
            ' 5000-character value reads 4097 characters, sets clipped, and returns the first
            ' 4096.
            Dim characterCount = CInt(reader.GetChars(ordinal, 0, characters, 0, characters.Length))
            If characterCount > MaxCellCharacters Then
                clipped = True
            End If
            Return New String(characters, 0, Math.Min(characterCount, MaxCellCharacters))
        End If

        If fieldType Is GetType(Byte()) Then
            If TypeOf reader Is Microsoft.Data.Sqlite.SqliteDataReader Then
                ' For SQLite the whole blob is loaded, then only its first 2048 bytes are encoded.
                Dim sqliteBinary = CType(reader.GetValue(ordinal), Byte())
                If sqliteBinary.Length > 2048 Then
                    clipped = True
                End If
                Return Convert.ToBase64String(sqliteBinary, 0, Math.Min(sqliteBinary.Length, 2048))
            End If

            ' A chunk of 2,048 raw bytes becomes 2,732 base64 characters.
            ' That keeps raw and Base64 view bounded without allocating a
            ' protocol value for a large BLOB.
            Dim buffer = New Byte(2048) {}
            ' The buffer holds 2049 bytes, so any blob longer than 2048 bytes reads one extra byte
            ' and is marked clipped.
            Dim length = CInt(reader.GetBytes(ordinal, 0, buffer, 0, buffer.Length))
            If length > 2048 Then
                clipped = True
            End If
            Return Convert.ToBase64String(buffer, 0, Math.Min(length, 2048))
        End If

        Dim value = reader.GetValue(ordinal)

        ' Non-finite floating-point values and unknown ADO.NET types are kept
        ' as bounded text so the consumer can see the limitation instead of
        ' having an exception hide the rest of the result.
        If TypeOf value Is Double AndAlso Not Net48.IsFinite(CDbl(value)) _
       OrElse TypeOf value Is Single AndAlso Not Net48.IsFinite(CSng(value)) Then
            ' NaN and infinities become text such as "NaN", because System.Text.Json refuses them
            ' by default and the budget serialization in ExecuteAsync would otherwise throw.
            Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
        End If

        If TypeOf value Is Boolean OrElse TypeOf value Is Byte OrElse TypeOf value Is SByte OrElse
        TypeOf value Is Int16 OrElse TypeOf value Is UInt16 OrElse TypeOf value Is Int32 OrElse
        TypeOf value Is UInt32 OrElse TypeOf value Is Int64 OrElse TypeOf value Is UInt64 OrElse
        TypeOf value Is Decimal OrElse TypeOf value Is Double OrElse TypeOf value Is Single OrElse
        TypeOf value Is Date OrElse TypeOf value Is DateTimeOffset OrElse TypeOf value Is Guid Then
            ' These types pass through unchanged because the JSON serializer handles them
            ' natively.
            Return value
        End If

        Dim diagnostic = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
        If diagnostic.Length > MaxCellCharacters Then
            clipped = True
        End If
        ' Any other type falls back to its invariant-culture string, which is capped like text.
        Return Clip(diagnostic, MaxCellCharacters)
    End Function

    Private Shared Function Clip(value As String, maximum As Integer) As String
        ' Cuts by UTF-16 code units; values at or under the maximum are returned as the same
        ' instance.
        Return If(value.Length > maximum, value.Substring(0, maximum), value)
    End Function

End Class
