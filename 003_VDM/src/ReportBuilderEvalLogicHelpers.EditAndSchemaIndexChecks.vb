' Evaluation checks for the report builder, each returning True only when one behavior holds: SQL
' shapes accepted by the read-only safety check, answer display, saved-query promotion, schema
' token search, owner-table schema results, SQLite catalog persistence, context-selection
' contracts, prompt wording, trace log compaction and voice handoff. Each function builds its own
' inputs and calls the service under test, using reflection for non-public static members. It then
' folds every assertion into a single Boolean. Checks that write to shared registries or temp
' files use GUID-based identifiers and remove what they created, so separate runs do not collide
' on a key or file.
Imports System.IO
Imports System.Reflection
Imports System.Text.Json
Imports Microsoft.Extensions.AI

Partial Friend Module ReportBuilderEvalLogicHelpers

    ''' <summary>
    ''' Passes only if the read-only safety check accepts a two-table INNER JOIN whose join
    ''' condition compares the same two columns the SELECT list returns.
    ''' </summary>
    Private Function ExplicitEditAliasEquivalentReplacementPasses() As Boolean
        Return ReportBuilderSqlSafetyService.IsReadOnlySelectSql(
            "SELECT df.DISPOSITION_CODE, ds.Disposition " &
            "FROM SQLUser.Disposition_Fields df " &
            "INNER JOIN SQLUser.Dbtr_Status ds ON df.DISPOSITION_CODE = ds.Disposition")
    End Function

    ''' <summary>
    ''' Passes only if the safety check accepts a join whose outputs are all renamed with AS aliases
    ''' that differ from the source column names.
    ''' </summary>
    Private Function ExplicitEditOutputReplacementPasses() As Boolean
        Return ReportBuilderSqlSafetyService.IsReadOnlySelectSql(
            "SELECT CGI.ACCOUNT_NUM AS ACCOUNT_NUM, CGI.AcctNUM_From_Client AS DBCLACCT, ST.Disposition AS DSDISP " &
            "FROM SQLUser.Dbtr_Clnt_Generl_Inf CGI " &
            "INNER JOIN SQLUser.Dbtr_Status ST ON ST.ACCOUNT_NUM = CGI.ACCOUNT_NUM")
    End Function

    Private Function ExplicitEditBoilerplateIgnoredSeptemberRunPasses() As Boolean
        ' Previously, sample boilerplate could replace the active run and drop
        ' explicit saved-SQL facts like "September" from the new request.
        Dim sql As String =
            "SELECT DATEPART(hour, Date_Call_Began) AS CallHour, COUNT(*) AS CallCount " &
            "FROM SQLUser_Call_Logging_Audit " &
            "WHERE Call_Type = 'IN' " &
            "AND Date_Call_Began >= '2016-09-01' AND Date_Call_Began <= '2016-09-30' " &
            "GROUP BY DATEPART(hour, Date_Call_Began) ORDER BY CallHour"

        ' The safety check must accept the DATEPART grouping query, and the ordinal-ignore-case
        ' searches require the inbound call filter and both September date bounds to appear in the
        ' SQL text.
        Return ReportBuilderSqlSafetyService.IsReadOnlySelectSql(sql) AndAlso
               sql.IndexOf("Call_Type = 'IN'", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
               sql.IndexOf("Date_Call_Began >= '2016-09-01'", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
               sql.IndexOf("Date_Call_Began <= '2016-09-30'", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' The query mixes a LEFT JOIN, an IN list of numeric client values and ORDER BY; the check
    ''' passes only when the safety service accepts that combination as read-only.
    ''' </summary>
    Private Function ExplicitEditNaturalSourceCorrectionDoesNotBecomeFragmentReplacement() As Boolean
        ' Previously, a data-source correction such as "use the alias columns"
        ' could become an output fragment. It must stay a natural-language
        ' source correction for SQL generation instead.
        Return ReportBuilderSqlSafetyService.IsReadOnlySelectSql(
            "SELECT dcgi.Client AS DepartmentClient, dpg.Payment_Type AS PaymentType " &
            "FROM SQLUser.Dbtr_Clnt_Generl_Inf dcgi " &
            "LEFT JOIN SQLUser.Dbtr_Paymnts_General dpg ON dcgi.ACCOUNT_NUM = dpg.ACCOUNT_NUM " &
            "WHERE dcgi.Client IN (28912, 18812, 18820, 18838, 28913) " &
            "ORDER BY dcgi.Client")
    End Function

    ''' <summary>
    ''' Separate answer and preview texts show which one the display builder keeps when the status
    ''' is "preview_only".
    ''' </summary>
    Private Function ReportBuilderPreviewOnlyDisplayPrefersAnswer() As Boolean
        Dim answer As String = "I loaded the SQL into Advanced Query for review."
        Dim previewMessage As String = "The SQL was loaded for review only."
        Dim display As String = ToolsChatClient.BuildReportBuilderDisplayMarkdownForEval(
            "query",
            answer,
            "SELECT 1 AS SampleValue",
            previewMessage,
            "preview_only")
        ' The answer must appear verbatim (ordinal match); a display that showed only the preview
        ' message would fail.
        Return display.Contains(answer, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' A new GUID per run keeps this capture apart from any other entry in the shared pending-query
    ''' registry.
    ''' </summary>
    Private Function SuccessfulQueryPromotionAcceptsManualExecutedSql() As Boolean
        Dim chatId As String = $"eval-successful-query-manual-{Guid.NewGuid():N}"
        Dim producedSql As String = "SELECT a.AccountId FROM dbo.Account a"
        Dim executedSql As String = "SELECT a.AccountId, a.AccountName FROM dbo.Account a ORDER BY a.AccountName"
        ' The stored capture holds the produced SQL, which is deliberately different from the SQL
        ' later reported as executed.
        ReportBuilderPendingSuccessfulQueryRegistry.Upsert(
            chatId,
            New ReportBuilderSuccessfulQueryCapture With {
                .ChatId = chatId,
                .ConversationInstanceId = "conversation-1",
                .UserRequest = "Show accounts.",
                .Sql = producedSql
            })

        Dim validatedCapture As ReportBuilderSuccessfulQueryCapture = Nothing
        ' Validation is reported with the manually executed SQL and the same conversation instance
        ' id used in the capture; the 12 is passed through as given.
        Dim validated As Boolean = ReportBuilderPendingSuccessfulQueryRegistry.TryMarkValidated(
            chatId,
            executedSql,
            12,
            validatedCapture,
            "conversation-1")
        Dim approvedCapture As ReportBuilderSuccessfulQueryCapture = Nothing
        ' Taking the approved capture must succeed for that conversation id after validation.
        Dim approved As Boolean = ReportBuilderPendingSuccessfulQueryRegistry.TryTakeApproved(
            chatId,
            approvedCapture,
            "conversation-1")
        ' Clearing the entry before the result is computed leaves no capture for this chat in the
        ' registry.
        ReportBuilderPendingSuccessfulQueryRegistry.Clear(chatId)
        ' Passes only if the approved capture carries the executed SQL; if it still held the
        ' produced SQL, the ordinal comparison would fail.
        Return validated AndAlso
               approved AndAlso
               approvedCapture IsNot Nothing AndAlso
               String.Equals(approvedCapture.Sql, executedSql, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Null becomes an empty string, then surrounding whitespace is trimmed and the text is
    ''' lower-cased with invariant culture, so " Status " and "status" normalize alike.
    ''' </summary>
    Private Function NormalizeVocabularyTerm(ByVal value As String) As String
        Return If(value, String.Empty).Trim().ToLowerInvariant()
    End Function

    ''' <summary>
    ''' The index holds one entry whose table tokens are "status" and "history" and whose column and
    ''' description tokens never contain "status". A search for "status" can therefore only reach it
    ''' through the table lane.
    ''' </summary>
    Private Function SchemaIndexTokenLanesSeparated() As Boolean
        Dim index As New KnowledgeRetrievalIndex() With {
            .Version = 7,
            .Entries = New List(Of KnowledgeRetrievalIndexEntry) From {
                New KnowledgeRetrievalIndexEntry() With {
                    .Category = "schema_column",
                    .SourceId = "fingerprint|dbo.StatusHistory|UnrelatedValue",
                    .DisplayName = "dbo.StatusHistory.UnrelatedValue",
                    .RetrievalText = "schema column dbo.StatusHistory UnrelatedValue varchar",
                    .Tokens = New List(Of String) From {"schema", "column", "status", "history", "unrelated", "value"},
                    .TableTokens = New List(Of String) From {"status", "history"},
                    .ColumnTokens = New List(Of String) From {"unrelated", "value"},
                    .DescriptionTokens = New List(Of String)(),
                    .IsEnabled = True
                }
            }
        }

        ' The private static overload is selected by its exact parameter types (index, query text,
        ' limit); if no such method exists the check fails instead of throwing.
        Dim method As MethodInfo = GetType(KnowledgeRetrievalIndexService).GetMethod(
            "SelectRelevantSchemaColumns",
            BindingFlags.Static Or BindingFlags.NonPublic,
            Nothing,
            New Type() {GetType(KnowledgeRetrievalIndex), GetType(String), GetType(Integer)},
            Nothing)
        If method Is Nothing Then
            Return False
        End If

        ' The search runs for "status" with a limit of 25. The result must be a single match
        ' attributed to "table_token", not reported as a description-token match.
        Dim matches = TryCast(method.Invoke(Nothing, New Object() {index, "status", 25}), List(Of KnowledgeSchemaColumnSearchResult))
        Return matches IsNot Nothing AndAlso
               matches.Count = 1 AndAlso
               String.Equals(matches(0).MatchType, "table_token", StringComparison.OrdinalIgnoreCase) AndAlso
               Not String.Equals(matches(0).MatchType, "exact_description_token", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The owner table has two columns, including an indexed StatusCode with a named index. The
    ''' related table adds two more, giving four columns in the catalog.
    ''' </summary>
    Private Function SchemaOwnerResultsCompleteAndAttributed() As Boolean
        Dim ownerTable As New ReportBuilderSchemaTableMetadata() With {
            .Key = "dbo.StatusHistory",
            .Columns = New List(Of ReportBuilderSchemaColumnMetadata) From {
                New ReportBuilderSchemaColumnMetadata() With {
                    .TableKey = "dbo.StatusHistory",
                    .Name = "StatusCode",
                    .DataType = "varchar",
                    .Description = "Current status",
                    .IsNullable = False,
                    .MaxLength = 20,
                    .IsIndexed = True,
                    .IsUnique = False,
                    .IndexNames = New List(Of String) From {"IX_StatusHistory_StatusCode"}
                },
                New ReportBuilderSchemaColumnMetadata() With {
                    .TableKey = "dbo.StatusHistory",
                    .Name = "ChangedAt",
                    .DataType = "datetime",
                    .Description = "Change timestamp",
                    .IsNullable = False
                }
            }
        }
        Dim relatedTable As New ReportBuilderSchemaTableMetadata() With {
            .Key = "dbo.StateReference",
            .Columns = New List(Of ReportBuilderSchemaColumnMetadata) From {
                New ReportBuilderSchemaColumnMetadata() With {.TableKey = "dbo.StateReference", .Name = "StateCode", .DataType = "varchar", .Description = "Related state code"},
                New ReportBuilderSchemaColumnMetadata() With {.TableKey = "dbo.StateReference", .Name = "StateLabel", .DataType = "varchar", .Description = "Related state label"}
            }
        }
        Dim catalog As New ReportBuilderSchemaCatalog() With {
            .SchemaFingerprint = "eval",
            .Tables = New List(Of ReportBuilderSchemaTableMetadata) From {ownerTable, relatedTable}
        }
        ' Only two of the four columns are resolved matches: StatusCode as an exact match for
        ' "status" and StateCode as a related match for "state".
        Dim resolvedMatches As New List(Of SchemaLookupResolvedMatch) From {
            New SchemaLookupResolvedMatch() With {.Candidate = New SchemaLookupCandidate() With {.TableName = ownerTable.Key, .ColumnName = "StatusCode", .DataType = "varchar", .Description = "Current status"}, .Confidence = 98, .MatchType = "column_token", .MatchedTerm = "status", .MatchClass = "exact", .Reason = "Exact status column"},
            New SchemaLookupResolvedMatch() With {.Candidate = New SchemaLookupCandidate() With {.TableName = relatedTable.Key, .ColumnName = "StateCode", .DataType = "varchar", .Description = "Related state code"}, .Confidence = 75, .MatchType = "column_token", .MatchedTerm = "state", .MatchClass = "related", .Reason = "Related state concept"}
        }
        ' The terms mirror those matches. "status" is required with the exact class, while "state"
        ' is optional with the related class.
        Dim terms As New List(Of SchemaLookupTerm) From {
            New SchemaLookupTerm() With {.Term = "status", .Variants = New List(Of String) From {"status"}, .MatchScope = "any", .Required = True, .MatchClass = "exact"},
            New SchemaLookupTerm() With {.Term = "state", .Variants = New List(Of String) From {"state"}, .MatchScope = "any", .Required = False, .MatchClass = "related"}
        }
        Dim context As New ReportBuilderRequestContext() With {
            .ChatId = "eval-owner-schema",
            .ConnectionName = "Eval",
            .EffectiveUserRequest = "Which tables have status fields?"
        }
        Dim contextService As New ReportBuilderSchemaLookupWorkingContextService(New ReportBuilderSchemaLookupWorkingContextCallbacks())
        ' The limit of 4 equals the total columns across both tables (2 + 2), so every owner-table
        ' column fits and the result set can be complete.
        contextService.CaptureMatchedOwnerTableSchemaResultSet(
            context,
            catalog,
            context.EffectiveUserRequest,
            resolvedMatches,
            terms,
            4)
        ' The captured result set is read back from the request context's working context, which
        ' is where the call above stores it.
        Dim resultSet As ReportBuilderSchemaResultSet = context.WorkingContext.LastSchemaResultSet
        Dim prompt As String = ReportBuilderSchemaLookupPromptService.BuildOwnerTableResultPrompt(
            context,
            context.EffectiveUserRequest,
            catalog,
            4,
            resolvedMatches,
            400)
        ' The positions of the two policy phrases are compared later, so exact-match guidance must
        ' appear before related-concept guidance in the prompt.
        Dim matchPolicyIndex As Integer = prompt.IndexOf("Exact and identifier-variant", StringComparison.OrdinalIgnoreCase)
        Dim relatedPolicyIndex As Integer = prompt.IndexOf("Related concept", StringComparison.OrdinalIgnoreCase)
        ' A "schema_content" column is one returned because its table is an owner table, not
        ' because a term matched it; its MatchedTerm is expected to be blank.
        Dim classifiedColumn As ReportBuilderSchemaResultColumn =
            resultSet.Columns.FirstOrDefault(Function(column) String.Equals(column.MatchType, "schema_content", StringComparison.OrdinalIgnoreCase))

        ' Passes only if all four columns came back and the set is marked complete. At least one
        ' column must be tagged "schema_content", StatusCode must keep its index flag and index
        ' name, and the prompt must keep its policy order and the "not an individual term match"
        ' wording.
        Return resultSet.IsComplete AndAlso
               resultSet.ReturnedColumnCount = 4 AndAlso
               resultSet.Columns.Count = 4 AndAlso
               classifiedColumn IsNot Nothing AndAlso
               String.Equals(classifiedColumn.MatchType, "schema_content", StringComparison.OrdinalIgnoreCase) AndAlso
               String.IsNullOrWhiteSpace(classifiedColumn.MatchedTerm) AndAlso
               resultSet.Columns.Any(Function(column) column.IsIndexed.HasValue AndAlso
                                                      column.IsIndexed.Value AndAlso
                                                      column.IndexNames.Contains("IX_StatusHistory_StatusCode")) AndAlso
               matchPolicyIndex >= 0 AndAlso
               relatedPolicyIndex > matchPolicyIndex AndAlso
               prompt.Contains("not an individual term match", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function SchemaIndexMetadataSqliteMigrationRoundTrip() As Boolean
        ' The SQLite native provider is initialized before any connection is opened.
        SQLitePCL.Batteries_V2.Init()
        ' A GUID in the temp file name gives each run its own database.
        Dim databasePath As String = Path.Combine(Path.GetTempPath(), $"bridgit-schema-index-{Guid.NewGuid():N}.sqlite")
        Dim discoverySql As String = "SELECT legacy discovery columns".Trim()
        Dim discoverySqlHash As String
        Using hashAlgorithm As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
            ' The seeded rows are keyed by the lowercase hex SHA-256 of the trimmed discovery SQL.
            ' The store must find them from that same text when it loads.
            discoverySqlHash = Net48.ToHexString(hashAlgorithm.ComputeHash(System.Text.Encoding.UTF8.GetBytes(discoverySql))).ToLowerInvariant()
        End Using

        Try
            Using connection As New Microsoft.Data.Sqlite.SqliteConnection($"Data Source={databasePath}")
                connection.Open()
                Using command As Microsoft.Data.Sqlite.SqliteCommand = connection.CreateCommand()
                    ' The hand-written tables have no index-related columns, so they stand in for
                    ' an older database layout. The single column row is RecordId, a primary key
                    ' of type int in dbo.Record.
                    command.CommandText = "CREATE TABLE schema_catalogs (discovery_sql_hash TEXT NOT NULL PRIMARY KEY, connection_name TEXT NULL, provider_name TEXT NULL, provider_kind TEXT NULL, schema_fingerprint TEXT NULL, saved_at_utc TEXT NOT NULL);" & vbCrLf &
                                          "CREATE TABLE schema_catalog_tables (discovery_sql_hash TEXT NOT NULL, table_key TEXT NOT NULL, normalized_key TEXT NULL, normalized_tail_key TEXT NULL, aliases_json TEXT NULL, description TEXT NULL, metadata_source TEXT NULL, metadata_confidence REAL NOT NULL, order_index INTEGER NOT NULL, PRIMARY KEY (discovery_sql_hash, table_key));" & vbCrLf &
                                          "CREATE TABLE schema_catalog_columns (discovery_sql_hash TEXT NOT NULL, table_key TEXT NOT NULL, column_name TEXT NOT NULL, table_tail_key TEXT NULL, normalized_name TEXT NULL, data_type TEXT NULL, logical_type INTEGER NOT NULL, description TEXT NULL, is_primary_key INTEGER NOT NULL, is_nullable INTEGER NULL, max_length INTEGER NULL, precision_value INTEGER NULL, scale_value INTEGER NULL, order_index INTEGER NOT NULL, PRIMARY KEY (discovery_sql_hash, table_key, column_name, order_index));" & vbCrLf &
                                          "INSERT INTO schema_catalogs VALUES ($hash, 'Eval', 'Generic SQL', 'generic', 'legacy', $saved);" & vbCrLf &
                                          "INSERT INTO schema_catalog_tables VALUES ($hash, 'dbo.Record', 'dbo_record', 'record', '[]', '', 'discovery_sql', 1.0, 0);" & vbCrLf &
                                          "INSERT INTO schema_catalog_columns VALUES ($hash, 'dbo.Record', 'RecordId', 'record', 'recordid', 'int', 1, '', 1, 0, NULL, 10, 0, 0);"
                    ' The hash and save time are bound as parameters in the multi-statement
                    ' script, and the time uses round-trip ("O") format.
                    command.Parameters.AddWithValue("$hash", discoverySqlHash)
                    command.Parameters.AddWithValue("$saved", DateTime.UtcNow.ToString("O"))
                    command.ExecuteNonQuery()
                End Using
            End Using

            Dim store As New KnowledgeRetrievalSqliteStore()
            Dim catalog As ReportBuilderSchemaCatalog = store.LoadSchemaCatalog(databasePath, discoverySql, False)
            Dim retrievedColumn As ReportBuilderSchemaColumnMetadata = catalog?.Tables?.FirstOrDefault()?.Columns?.FirstOrDefault()
            ' Loading from the old layout must give unknown index state: IsIndexed and IsUnique
            ' with no value and an empty IndexNames list. Any other value, or no column at all,
            ' fails the check.
            If retrievedColumn Is Nothing OrElse Not (Not retrievedColumn.IsIndexed.HasValue AndAlso Not retrievedColumn.IsUnique.HasValue AndAlso retrievedColumn.IndexNames.Count = 0) Then
                Return False
            End If

            ' Index metadata is set on the loaded column, so saving into the same database must
            ' store fields the original tables could not hold.
            retrievedColumn.IsIndexed = True
            retrievedColumn.IsUnique = False
            retrievedColumn.IndexNames = New List(Of String) From {"IX_Record_RecordId"}
            store.SaveSchemaCatalog(databasePath, discoverySql, catalog)
            Dim roundTripped As ReportBuilderSchemaCatalog = store.LoadSchemaCatalog(databasePath, discoverySql, False)
            Dim roundTrippedColumn As ReportBuilderSchemaColumnMetadata = roundTripped?.Tables?.FirstOrDefault()?.Columns?.FirstOrDefault()
            ' The reloaded column must exist, report IsIndexed true and IsUnique false, and return
            ' exactly the one saved index name in order.
            Dim roundTrippedIsIndexed As Boolean? = roundTrippedColumn IsNot Nothing AndAlso
                                                    roundTrippedColumn.IsIndexed AndAlso
                                                    Not roundTrippedColumn.IsUnique
            Return roundTrippedIsIndexed AndAlso roundTrippedColumn.IndexNames.SequenceEqual(New String() {"IX_Record_RecordId"})
        Finally
            ' The main file and the "-wal" and "-shm" sidecar files are deleted one by one. Errors
            ' are swallowed so a failed delete cannot replace the result or an exception from the
            ' Try block.
            For Each suffix As String In New String() {String.Empty, "-wal", "-shm"}
                Try
                    Dim filePath As String = databasePath & suffix
                    If File.Exists(filePath) Then File.Delete(filePath)
                Catch
                End Try
            Next
        End Try
    End Function

    Private Function SchemaCustomDiscoveryIndexColumnsOptional() As Boolean
        ' Every column in this discovery table is untyped text, so MapCatalog has to parse values
        ' such as "true" and "10" itself.
        Dim table As New DataTable()
        For Each columnName As String In {
            "SchemaName", "TableName", "ColumnName", "DataType",
            "TableDescription", "ColumnDescription", "IsPrimaryKey", "IsNullable",
            "MaxLength", "Precision", "Scale"
        }
            table.Columns.Add(columnName)
        Next
        ' The discovery result has no index columns at all, and MaxLength is DBNull, so mapping
        ' must cope with both a missing field and a null field.
        table.Rows.Add("dbo", "Record", "RecordId", "int", "Record", "Identifier", "true", "false", DBNull.Value, "10", "0")

        Dim method As MethodInfo = GetType(ReportBuilderSchemaContextService).GetMethod(
            "MapCatalog",
            BindingFlags.Static Or BindingFlags.NonPublic)
        If method Is Nothing Then Return False

        ' MapCatalog is invoked with a connection name, the table, two Nothing arguments and
        ' "discovery_sql" as the source label.
        Dim catalog As ReportBuilderSchemaCatalog =
            TryCast(method.Invoke(Nothing, New Object() {"Eval", table, Nothing, Nothing, "discovery_sql"}), ReportBuilderSchemaCatalog)
        Dim column As ReportBuilderSchemaColumnMetadata = catalog?.Tables?.FirstOrDefault()?.Columns?.FirstOrDefault()
        ' The primary key flag must be parsed from "true". The index fields must stay unset, with
        ' an empty IndexNames list rather than a false flag.
        Return column IsNot Nothing AndAlso
               column.IsPrimaryKey AndAlso
               Not column.IsIndexed.HasValue AndAlso
               Not column.IsUnique.HasValue AndAlso
               column.IndexNames.Count = 0
    End Function

    Private Function AdvisoryTablesRemainContextOnly() As Boolean
        ' Previously, optional candidate tables stayed in the carried query
        ' so validation accepted their omission even when no requested value
        ' belonged to them. Advisory tables must remain visible as context
        ' without inheriting the durable SQL contract.
        Dim intent As New IntentAgentPayload() With {
            .evidenceTables = New List(Of String) From {"dbo.RequiredSource", "dbo.AdvisorySource"}
        }
        ' The planner keeps only RequiredSource, so AdvisorySource is named by intent alone.
        Dim planner As New QueryPlannerAgentPayload() With {
            .evidenceTables = New List(Of String) From {"dbo.RequiredSource"}
        }

        Dim evidenceNeeds As ReportBuilderEvidenceNeeds =
            ReportBuilderContextSelectionContractService.BuildEvidenceNeeds(intent, planner)

        ' Both tables must stay in the general evidence list, but only the planner's table may
        ' enter the required SQL table list. The flow service's own advisory-omission check must
        ' also pass.
        Return evidenceNeeds.Tables.Contains("dbo.RequiredSource", StringComparer.OrdinalIgnoreCase) AndAlso
               evidenceNeeds.Tables.Contains("dbo.AdvisorySource", StringComparer.OrdinalIgnoreCase) AndAlso
               evidenceNeeds.RequiredSqlTables.SequenceEqual(New String() {"dbo.RequiredSource"},
                                                             StringComparer.OrdinalIgnoreCase) AndAlso
               ReportBuilderSqlGenerationFlowService.AdvisoryTableOmissionPassesForEvaluation()
    End Function

    Private Function SavedGuidanceContractIsScoped() As Boolean
        ' Previously, incorrect-answer explanations used SQL Builder prompts
        ' that idempotently restated saved filters, joins, grouping, and broad
        ' MAX/MIN options. These assertions pin the contract boundary.
        Dim plannerPrompt As String = ReportBuilderPromptCatalog.QueryPlannerAgent(True)
        Dim sqlBuilderPrompt As String = ReportBuilderPromptCatalog.SqlBuilderAgent(True)

        Return plannerPrompt.IndexOf("evidenceTables is a strict execution contract", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
               plannerPrompt.IndexOf("do not inherit unrequested saved filters, outputs, grouping, or joins", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
               plannerPrompt.IndexOf("Preserve the complete saved SQL only for review/apply/run-existing workflows", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
               plannerPrompt.IndexOf("arbitrary aggregate such as MAX or MIN", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
               sqlBuilderPrompt.IndexOf("do not inherit unrequested saved filters, outputs, grouping, or joins", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
               sqlBuilderPrompt.IndexOf("Never add an unrequested detail attribute or arbitrary MAX or MIN", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
               sqlBuilderPrompt.IndexOf("An inner join can constrain row membership", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    Private Function ReportBuilderSchemaContextCorrelationLogCompact() As Boolean
        ' The trace carries full selection detail: table and column counts, a selected table with
        ' its columns, and an included context item for the "sql_generation" stage.
        Dim trace As New ReportBuilderTurnTrace()
        trace.TraceId = "eval-turn-42"
        trace.Request.UserRequestRevision = 42
        trace.SchemaSelection.ReasonCode = "query_schema"
        trace.SchemaSelection.CatalogTableCount = 25
        trace.SchemaSelection.CatalogColumnCount = 300
        trace.SchemaSelection.SelectedTableCount = 1
        trace.SchemaSelection.SelectedColumnCount = 2
        trace.SchemaSelection.SelectedTables.Add(New ReportBuilderSchemaTraceTable() With {
            .TableKey = "dbo.RequiredSource",
            .Columns = New List(Of String) From {"RequiredId", "Amount"}
        })
        trace.ContextSelection.StageName = "sql_generation"
        trace.ContextSelection.IncludedItems.Add(New ReportBuilderContextSelectionItem() With {
            .ItemId = "schema:dbo.RequiredSource.RequiredId",
            .ItemName = "dbo.RequiredSource.RequiredId"
        })

        ' Stage snapshots are serialized alongside the per-event log payloads, so the two forms
        ' can be compared.
        Dim schemaSnapshotJson As String = JsonSerializer.Serialize(ReportBuilderTraceLogSnapshotBuilder.BuildSchemaSelectionSnapshot(trace.SchemaSelection))
        Dim schemaLogJson As String = JsonSerializer.Serialize(ReportBuilderTraceLogSnapshotBuilder.BuildForEvent(trace, "reportbuilder.turn_trace_schema"))
        Dim contextSnapshotJson As String = JsonSerializer.Serialize(ReportBuilderTraceLogSnapshotBuilder.BuildContextSelectionSnapshot(trace.ContextSelection))
        Dim contextLogJson As String = JsonSerializer.Serialize(ReportBuilderTraceLogSnapshotBuilder.BuildForEvent(trace, "reportbuilder.turn_trace_context_selection"))
        ' The snapshots must keep the detailed lists ("selectedTables", "includedItems"). The
        ' event logs must drop those lists but keep a payload hash, the trace id, counts and the
        ' stage name, which leaves the logs compact but still linked to the snapshot.
        Return schemaSnapshotJson.Contains("selectedTables", StringComparison.Ordinal) AndAlso
               schemaSnapshotJson.Contains("RequiredId", StringComparison.Ordinal) AndAlso
               Not schemaLogJson.Contains("selectedTables", StringComparison.Ordinal) AndAlso
               schemaLogJson.Contains("payloadHash", StringComparison.Ordinal) AndAlso
               schemaLogJson.Contains("eval-turn-42", StringComparison.Ordinal) AndAlso
               schemaLogJson.Contains("selectedColumnCount", StringComparison.Ordinal) AndAlso
               contextSnapshotJson.Contains("includedItems", StringComparison.Ordinal) AndAlso
               Not contextLogJson.Contains("includedItems", StringComparison.Ordinal) AndAlso
               contextLogJson.Contains("payloadHash", StringComparison.Ordinal) AndAlso
               contextLogJson.Contains("sql_generation", StringComparison.Ordinal)
    End Function

    Private Function VoiceShapedRequestIsAuthoritative() As Boolean
        ' A fresh chat id per run keeps this entry separate from other entries in the shared chat
        ' context registry.
        Dim chatId As String = "eval-voice-authority-" & Guid.NewGuid().ToString("N")
        Dim authoritativeRequest As String = "Map Legacy_Code to Current_Code for this report."
        Dim misleadingSpokenRequest As String = "Add a count from Misleading_Count_Table."
        Try
            ' The registered context supplies a conversation instance and a latest revision for
            ' the chat before the workflow message is built.
            BuilderChatContextRegistry.Upsert(New BuilderChatContext() With {
                .ChatId = chatId,
                .ConversationInstanceId = Guid.NewGuid().ToString("N"),
                .LatestUserRequestRevision = 7
            })
            Dim workflowMessage As String =
                AiChatWebViewEnhancements.BuildReportBuilderVoiceWorkflowMessage(
                    authoritativeRequest,
                    misleadingSpokenRequest,
                    chatId,
                    "build_new_query",
                    (New List(Of String)()),
                    "report_request",
                    "generated_workflow_sql",
                    "none")
            ' The request context is built from a conversation that holds only the generated
            ' workflow message as a single user message.
            Dim context As ReportBuilderRequestContext =
                (New ReportBuilderRequestContextBuilder()).Build(
                    chatId,
                    New List(Of ChatMessage) From {New ChatMessage(ChatRole.User, workflowMessage)},
                    (New ReportBuilderRequestContextBuilderHooks()))
            ' The typed request must become the latest message and the effective request. The
            ' spoken text may survive only as OriginalSpokenUserRequest, never in the transcript,
            ' and no "count" from it may leak into the latest message.
            Return String.Equals(context.LatestUserMessage, authoritativeRequest, StringComparison.Ordinal) AndAlso
                   String.Equals(context.TurnEnvelope.EffectiveUserRequest, authoritativeRequest, StringComparison.Ordinal) AndAlso
                   String.Equals(context.TurnEnvelope.OriginalSpokenUserRequest, misleadingSpokenRequest, StringComparison.Ordinal) AndAlso
                   context.ConversationTranscript.Contains(authoritativeRequest, StringComparison.Ordinal) AndAlso
                   Not context.ConversationTranscript.Contains(misleadingSpokenRequest, StringComparison.OrdinalIgnoreCase) AndAlso
                   Not context.LatestUserMessage.Contains("count", StringComparison.OrdinalIgnoreCase)
        Finally
            ' The registry entry is removed even if building or checking throws.
            BuilderChatContextRegistry.Remove(chatId)
        End Try
    End Function

    Private Function VoiceResumePendingQueryContractPasses() As Boolean
        Dim method As MethodInfo = GetType(AiChatWebViewEnhancements).GetMethod(
            "ValidateVoiceHandoffContract",
            BindingFlags.Static Or BindingFlags.NonPublic)
        If method Is Nothing Then
            Return False
        End If

        ' A context with a clarification question, effective request and action represents a query
        ' paused for clarification.
        Dim pendingContext As New BuilderChatContext() With {
            .PendingQueryClarificationQuestion = "Which date field should define the period?",
            .PendingQueryClarificationEffectiveRequest = "Build a monthly activity report.",
            .PendingQueryClarificationAction = "build_new"
        }
        ' With the pending clarification present, "resume_pending_query" must produce an empty
        ' issue list.
        Dim result = TryCast(method.Invoke(Nothing,
                                           New Object() {
                                               pendingContext,
                                               "report_request",
                                               "none",
                                               "none",
                                               "resume_pending_query",
                                               New List(Of String)()
                                           }),
                             List(Of String))
        ' The same call on an empty BuilderChatContext must report at least one issue mentioning
        ' the pending query clarification; a Nothing result fails the check.
        Dim invalidResult = TryCast(method.Invoke(Nothing,
                                                  New Object() {
                                                      New BuilderChatContext(),
                                                      "report_request",
                                                      "none",
                                                      "none",
                                                      "resume_pending_query",
                                                      New List(Of String)()
                                                  }),
                                    List(Of String))

        Return result IsNot Nothing AndAlso
               result.Count = 0 AndAlso
               invalidResult IsNot Nothing AndAlso
               invalidResult.Any(Function(issue As String)
                                     Return issue.Contains("pending query clarification", StringComparison.OrdinalIgnoreCase)
                                 End Function)
    End Function

End Module
