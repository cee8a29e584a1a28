' Runs each MDS source query against its own connection, loads the rows into a DataTable and
' passes each table to the MDS SQL Server staging step, one source at a time and in list order.
' StageSourcesAsync drives the loop and ReadSourceAsync does the binding, policy check, open and
' execution for one Source. The caller's verify callback and the cancellation token are checked
' between these steps. Database errors are tagged in Exception.Data with the step that failed
' before being rethrown.
Imports System.Data.Common
Imports Microsoft.Data.SqlClient

Friend NotInheritable Class VdmMcpMdsRun

    Friend Const NoMdsDatabaseMessage As String = "No MDS SQL Database is configured. Select one in VDM Settings > MDS > SQL Database, then restart MCP sharing."

    ' The validator's dry run proves only that a source is well-formed, not that it returns columns.
    ' Every source is therefore executed and its real result set captured and verified here before it is staged.
    Friend Shared Async Function StageSourcesAsync(mds As DbConnection, sources As IReadOnlyList(Of Source), verify As Action, token As Threading.CancellationToken) As Task
        ' Staging needs a SqlConnection, so any other provider is rejected before any source is
        ' read.
        Dim sql = TryCast(mds, SqlConnection)
        If sql Is Nothing Then Throw New ModelContextProtocol.McpException("The MDS SQL Database must be a SQL Server connection.")
        For Each source In sources
            token.ThrowIfCancellationRequested()
            verify()
            Dim results = Await ReadSourceAsync(source, verify, token).ConfigureAwait(False)
            token.ThrowIfCancellationRequested()
            verify()
            Try
                Await AdvancedQueryMdsStaging.StageAsync(sql, results, token).ConfigureAwait(False)
            Catch ex As DbException
                ' The tag carries the source number, so a failure while staging source 2 is
                ' recorded as "mds_staging_source2". Throw without an argument keeps the original
                ' stack trace.
                ex.Data("VDM.MCP.execution_stage") = $"mds_staging_source{source.Number}"
                Throw
            End Try
        Next
    End Function

    ' Opens its own connection through the source's factory, binds the source's execution values to its own
    ' command, and applies the approval gate for the configured access level before the query can run and
    ' its data be staged.
    Private Shared Async Function ReadSourceAsync(source As Source, verify As Action, token As Threading.CancellationToken) As Task(Of DataTable)
        Dim validated = False
        ' Tracks the last step reached so the DbException handler can record it. It starts at
        ' binding because Bind and ValidateReport run before the connection is opened.
        Dim stage = $"mds_source{source.Number}_parameter_binding"
        Try
            Using connection = source.Factory.Invoke()
                Using command = connection.CreateCommand()
                    command.CommandType = CommandType.Text
                    command.CommandText = VdmMcpParameterService.Bind(command, AdvancedQuerySqlNormalizer.NormalizeSavedSqlCharacters(source.Sql), source.Values)
                    ' Zero removes the ADO.NET command timeout, so a long query is stopped only by
                    ' the token registration below.
                    command.CommandTimeout = 0
                    VdmMcpSqlPolicy.ValidateReport(connection.GetType(), command.CommandText, source.Approval.AccessLevel, validated)
                    verify()
                    stage = $"mds_source{source.Number}_connection_open"
                    Await connection.OpenAsync(token).ConfigureAwait(False)
                    stage = $"mds_source{source.Number}_query_execution"
                    ' Cancels a running command when the token fires. Errors from Cancel are
                    ' swallowed so the callback does not throw.
                    Using registration = token.Register(Sub()
                                                            Try
                                                                command.Cancel()
                                                            Catch
                                                            End Try
                                                        End Sub)
                        token.ThrowIfCancellationRequested()
                        Using reader = Await command.ExecuteReaderAsync(token).ConfigureAwait(False)
                            Dim results = New DataTable(source.Name)
                            results.Load(reader)
                            token.ThrowIfCancellationRequested()
                            ' A statement that returns no result set loads as a table with no
                            ' columns, so it is refused before anything is staged.
                            If results.Columns.Count = 0 Then Throw New ModelContextProtocol.McpException($"MDS source query {source.Number} ({source.Name}) returned no columns, so there is nothing to stage. The MDS query was not run.")
                            results.TableName = source.Name
                            Return results
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As DbException
            ex.Data("VDM.MCP.execution_stage") = stage
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The private constructor prevents instances; the class is used only through its shared
    ''' members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Inputs for one source. Factory is expected to return an unopened connection, which
    ''' ReadSourceAsync opens and disposes.
    ''' </summary>
    Friend NotInheritable Class Source
        Friend Property Number As Integer
        Friend Property Name As String
        Friend Property ConnectionId As String
        Friend Property Sql As String
        Friend Property Factory As Func(Of DbConnection)
        Friend Property Approval As VdmMcpExecutionApproval
        Friend Property Values As Dictionary(Of String, VdmMcpBoundValue)
    End Class

    Friend Shared Function SourceName(query As VdmMcpViewQuery, number As Integer) As String
        ' When MqName is Nothing, number 3 gives "Results3". An empty MqName is kept as it is, and
        ' invariant culture fixes the digit format.
        Return If(query.MqName, "Results" & number.ToString(Globalization.CultureInfo.InvariantCulture))
    End Function

End Class
