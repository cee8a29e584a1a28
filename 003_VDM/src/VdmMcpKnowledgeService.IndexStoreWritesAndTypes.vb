' Keeps an external retrieval index in a SQLite database and checks saved SQL against SQL Server
' metadata. Replace rebuilds the whole corpus and Upload rewrites entries of existing documents.
' Each of them first checks the stored revision against the caller's, except when Replace creates
' the tables, and writes a fresh revision. Each runs the verify callback and a cancellation check
' before committing, so a caller holding a stale revision gets an McpException instead of
' overwriting newer data. The header is stored once as JSON and the entries as document rows. The
' validator passes a single unparameterized query through policy, authorization and session checks
' before asking SQL Server to describe its result shape.
Option Compare Text
Imports System.IO
Imports System.Text.Json
Imports Microsoft.Data.Sqlite
Imports ModelContextProtocol

Partial Friend NotInheritable Class VdmMcpKnowledgeService
    Partial Private NotInheritable Class ExternalIndexStore
        Implements IDisposable
        ''' <summary>
        ''' A Nothing existingRevision means the tables do not exist yet, so they are created.
        ''' Otherwise the stored revision must match before both tables are emptied. Returns the new
        ''' revision.
        ''' </summary>
        Friend Function Replace(header As ExternalIndex, existingRevision As String, token As Threading.CancellationToken, Optional verify As Action = Nothing) As String
            ' Format "N" gives 32 hex digits with no dashes.
            Dim newRevision = Guid.NewGuid().ToString("N")
            Using transaction = connection.BeginTransaction()
                If existingRevision Is Nothing Then
                    ' CHECK(id=1) limits corpus to a single row. The ordinal primary key numbers
                    ' document rows in insertion order.
                    Using sqlCommand = Command("CREATE TABLE corpus (id INTEGER PRIMARY KEY CHECK(id=1), revision TEXT NOT NULL, header TEXT NOT NULL);" &
                                            "CREATE TABLE documents (ordinal INTEGER PRIMARY KEY, id TEXT UNIQUE NOT NULL, category TEXT NOT NULL, source_id TEXT NOT NULL, text_revision TEXT NOT NULL, characters INTEGER NOT NULL, entry TEXT NOT NULL, vector BLOB);", transaction)
                        sqlCommand.ExecuteNonQuery()
                    End Using
                Else
                    RequireRevision(existingRevision, transaction)
                    Using sqlCommand = Command("DELETE FROM documents; DELETE FROM corpus;", transaction)
                        sqlCommand.ExecuteNonQuery()
                    End Using
                End If
                ' One command is reused for every entry, and BindEntry runs first on each pass.
                ' characters holds the retrieval text length, so a 120-character text stores 120.
                Using sqlCommand = Command("INSERT INTO documents (id,category,source_id,text_revision,characters,entry,vector) VALUES ($id,$category,$source_id,$text_revision,$characters,$entry,$vector)", transaction)
                    For Each entry In header.Index.Entries
                        BindEntry(sqlCommand, entry, token)
                        sqlCommand.Parameters.AddWithValue("$category", entry.Category)
                        sqlCommand.Parameters.AddWithValue("$source_id", entry.SourceId)
                        sqlCommand.Parameters.AddWithValue("$text_revision", TextRevision(entry))
                        sqlCommand.Parameters.AddWithValue("$characters", entry.RetrievalText.Length)
                        sqlCommand.ExecuteNonQuery()
                    Next
                End Using
                ' The entries are detached so the serialized header omits them, because they
                ' already live in documents. The Finally block puts them back even if
                ' serialization or the insert throws, leaving the caller's object as it was.
                Dim vectors = header.Index.Entries
                header.Index.Entries = New List(Of KnowledgeRetrievalIndexEntry)
                Try
                    Using sqlCommand = Command("INSERT INTO corpus (id,revision,header) VALUES (1,$revision,$header)", transaction)
                        sqlCommand.Parameters.AddWithValue("$revision", newRevision)
                        sqlCommand.Parameters.AddWithValue("$header", JsonSerializer.Serialize(header))
                        sqlCommand.ExecuteNonQuery()
                    End Using
                Finally
                    header.Index.Entries = vectors
                End Try
                ' verify runs after every write but before commit. If it throws, or cancellation
                ' was requested, disposing the uncommitted transaction rolls all the changes back.
                verify?.Invoke()
                token.ThrowIfCancellationRequested()
                transaction.Commit()
            End Using
            Return newRevision
        End Function
        ''' <summary>
        ''' Returns the new revision together with the pair produced by Counts. Every entry must
        ''' update exactly one existing row. A missing id throws and undoes the whole batch.
        ''' </summary>
        Friend Function Upload(entries As List(Of KnowledgeRetrievalIndexEntry), expectedRevision As String, token As Threading.CancellationToken, verify As Action) As (String, (Integer, Integer))
            Dim newRevision = Guid.NewGuid().ToString("N")
            Using transaction = connection.BeginTransaction()
                RequireRevision(expectedRevision, transaction)
                Using sqlCommand = Command("UPDATE documents SET entry=$entry, vector=$vector WHERE id=$id", transaction)
                    For Each entry In entries
                        BindEntry(sqlCommand, entry, token)
                        If sqlCommand.ExecuteNonQuery() <> 1 Then Throw New InvalidDataException("External knowledge document disappeared.")
                    Next
                End Using
                ' The revision changes even when entries is empty, so any holder of the old
                ' revision must reread it.
                Using sqlCommand = Command("UPDATE corpus SET revision=$revision WHERE id=1", transaction)
                    sqlCommand.Parameters.AddWithValue("$revision", newRevision)
                    sqlCommand.ExecuteNonQuery()
                End Using
                ' Counts reads inside the same transaction, so it sees these uncommitted updates.
                Dim documentCounts = Counts(transaction)
                verify()
                token.ThrowIfCancellationRequested()
                transaction.Commit()
                Return (newRevision, documentCounts)
            End Using
        End Function
        ''' <summary>
        ''' Under Option Compare Text this inequality ignores case.
        ''' </summary>
        Private Sub RequireRevision(expected As String, transaction As SqliteTransaction)
            Using sqlCommand = Command("SELECT revision FROM corpus WHERE id=1", transaction)
                If CStr(sqlCommand.ExecuteScalar()) <> expected Then Throw New McpException("External index revision changed. Inspect status and reassess.")
            End Using
        End Sub
        ''' <summary>
        ''' Passing Nothing runs the check outside any transaction, as a standalone read.
        ''' </summary>
        Friend Sub VerifyRevision(expected As String)
            RequireRevision(expected, Nothing)
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            connection.Dispose()
        End Sub
    End Class
    ''' <summary>
    ''' Serialized as JSON into corpus.header with Index.Entries emptied. Version starts at 2.
    ''' </summary>
    Private NotInheritable Class ExternalIndex
        Public Property Version As Integer = 2
        Public Property ProfileRevision As String
        Public Property SchemaRevision As String
        Public Property SchemaSource As String
        Public Property NativeRevision As String
        Public Property Dimensions As Integer
        Public Property Index As KnowledgeRetrievalIndex
        Public Property SchemaGranularity As String
    End Class
    Private NotInheritable Class ExternalPreparation
        Public Property Operation As String
        Public Property StartedAtUtc As DateTimeOffset
        Public Property CompletedAtUtc As DateTimeOffset?
        ''' <summary>
        ''' A new preparation reports the stage "starting" until it is changed, and ForwardProgress
        ''' starts at 1.
        ''' </summary>
        Public Property Stage As String = "starting"
        Public Property Job As Threading.Tasks.Task(Of Object)
        Public Property ErrorPayload As JsonElement?
        Public ForwardProgress As Integer = 1
    End Class
    Private NotInheritable Class McpKnowledgeCompatibilityValidator
        Implements IKnowledgeCompatibilityValidator
        Private ReadOnly configuration As VdmMcpRuntimeConfiguration
        Private ReadOnly authorize As Action
        Private ReadOnly verify As Action
        Private ReadOnly token As Threading.CancellationToken
        Friend Property MetadataQueryExecuted As Boolean
        Friend Sub New(session As VdmMcpRuntimeConfiguration, authorizeExecution As Action, verifySession As Action, cancellation As Threading.CancellationToken)
            configuration = session
            authorize = authorizeExecution
            verify = verifySession
            token = cancellation
        End Sub
        ''' <summary>
        ''' The result returns untouched, with the default summary and no outcome set, whenever the
        ''' check does not apply. That happens for an unknown connection name, blank SQL, any "?" or
        ''' "@" character, a policy rejection, or a connection that is not SQL Server.
        ''' </summary>
        Public Function Validate(connectionName As String, sql As String) As KnowledgeCompatibilityValidationResult Implements IKnowledgeCompatibilityValidator.Validate
            Dim result As New KnowledgeCompatibilityValidationResult With {.Summary = "Metadata validation is available for a single unparameterized SQL Server SELECT or CTE."}
            Dim connectionFactory As Func(Of Common.DbConnection) = Nothing
            If Not configuration.ConnectionFactories.TryGetValue(connectionName, connectionFactory) _
                OrElse String.IsNullOrWhiteSpace(sql) OrElse sql.Contains("?"c) OrElse sql.Contains("@"c) Then Return result
            Try
                VdmMcpSqlPolicy.ValidateSqlServerSelect(sql)
            Catch exception As McpException
                Return result
            End Try
            ' Authorization is demanded only once the SQL qualifies. It is checked again, along
            ' with the session, after the connection opens and before the query runs.
            If authorize Is Nothing Then Throw New McpException("Query execution access is required for metadata validation.")
            authorize()
            verify()
            Try
                Using connection = connectionFactory()
                    ' Matching the type's full name accepts both SqlClient libraries.
                    If Not {"Microsoft.Data.SqlClient.SqlConnection", "System.Data.SqlClient.SqlConnection"}.Contains(connection.GetType().FullName) Then Return result
                    result.ProviderKind = "sqlserver"
                    connection.OpenAsync(token).GetAwaiter().GetResult()
                    verify()
                    authorize()
                    Using command = connection.CreateCommand()
                        command.CommandText = ReportBuilderDatabaseValidationService.BuildDatabaseValidationSql("sqlserver", sql)
                        ' A blank generated query leaves the result with provider kind set but no
                        ' outcome.
                        If String.IsNullOrWhiteSpace(command.CommandText) Then Return result
                        ' The timeout is in seconds.
                        command.CommandTimeout = 5
                        Dim parameter = command.CreateParameter()
                        parameter.ParameterName = "@tsql"
                        parameter.Value = sql
                        command.Parameters.Add(parameter)
                        ' The flag is set before execution, so it records an attempt even if the
                        ' query then throws.
                        MetadataQueryExecuted = True
                        ' The scalar is either empty, meaning the shape was described, or a
                        ' message whose text before the first colon is an error number. For
                        ' example, "207:..." matches the list below, so the outcome is Failed and
                        ' the summary ends "(207).".
                        Dim errorMessage = Convert.ToString(command.ExecuteScalarAsync(token).GetAwaiter().GetResult())
                        result.ValidationScope = "full_result_shape"
                        If String.IsNullOrWhiteSpace(errorMessage) Then
                            result.Outcome = KnowledgeCompatibilityValidationOutcome.Passed
                            result.Summary = "SQL Server described the result shape."
                        ElseIf {"102", "156", "207", "208", "209", "4104"}.Any(Function(code) errorMessage.StartsWith(code & ":", StringComparison.Ordinal)) Then
                            result.Outcome = KnowledgeCompatibilityValidationOutcome.Failed
                            result.Summary = "SQL Server could not bind or parse the saved query (" & errorMessage.Split(":"c)(0) & ")."
                        Else
                            result.Summary = "SQL Server could not determine the shape. Evidence was left unchanged."
                        End If
                    End Using
                End Using
            Catch exception As Common.DbException
                ' A database error raised by cancellation surfaces as cancellation. Any other
                ' database error only changes the summary.
                token.ThrowIfCancellationRequested()
                result.Summary = "The metadata check was unavailable. Evidence was left unchanged."
            End Try
            Return result
        End Function
    End Class
End Class
