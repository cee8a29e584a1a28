' Stores a retrieval index and a database schema catalog in one SQLite file and reads them back
' into their object graphs. A save replaces the metadata, entries, learned_links and
' validated_matches tables inside one transaction. List fields go in as JSON text and embeddings
' as raw float blobs, and a load can be narrowed to chosen categories. Schema catalogs are keyed
' by a SHA-256 hash of the trimmed discovery SQL, and their tables, columns and relationships
' carry order indexes so a load returns them in the order they were saved. Each write path opens a
' WAL-mode connection, creates or migrates the tables, commits, then tries to truncate the WAL.
' Read-only loads skip migration and adapt their SELECTs to older column layouts instead.
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Data.Sqlite
Imports Newtonsoft.Json

''' <summary>
''' Apart from the constant, the class holds no per-instance state. Every helper is Shared, and each
''' public call opens and disposes its own connection.
''' </summary>
Friend NotInheritable Class KnowledgeRetrievalSqliteStore
    ''' <summary>
    ''' SaveMetadata writes this under the metadata key storage_schema_version on every index save.
    ''' </summary>
    Private Const StorageSchemaVersion As Integer = 1

    ''' <summary>
    ''' Returns Nothing rather than throwing when the path is blank, the file does not exist or the
    ''' metadata table is absent, so callers can treat all three as "no index yet". The categories
    ''' filter narrows entries and validated matches only; learned links are loaded in full every
    ''' time. With readOnlyAccess the file is opened read-only and no column is ever added.
    ''' </summary>
    Public Function LoadIndex(databasePath As String, Optional categories As IEnumerable(Of String) = Nothing, Optional readOnlyAccess As Boolean = False) As KnowledgeRetrievalIndex
        If String.IsNullOrWhiteSpace(databasePath) OrElse Not File.Exists(databasePath) Then
            Return Nothing
        End If

        ' The Using disposes the connection on every exit, including the early Return when the
        ' schema is missing.
        Using connection = OpenConnection(databasePath, readOnlyAccess)
            ' Only the metadata table is probed. The queries below assume entries, learned_links
            ' and validated_matches exist beside it, which holds for files written by SaveIndex
            ' because InitializeSchema creates all of them together.
            If Not HasSchema(connection) Then
                Return Nothing
            End If

            ' A writable open adds description_tokens_json to files that predate that column. A
            ' read-only connection cannot alter the table, so LoadEntries checks for the column
            ' itself and selects NULL when it is missing.
            If Not readOnlyAccess Then
                EnsureEntryDescriptionTokenSupport(connection)
            End If

            ' Keys are matched case-insensitively. A NULL value becomes an empty string, which the
            ' Read helpers below treat the same as an absent key.
            Dim metadata = LoadMetadata(connection)
            ' Missing or unparseable values fall back to defaults. If index_version is absent,
            ' Version becomes 1. If updated_at_utc is absent, UpdatedAtUtc becomes the current UTC
            ' time.
            Dim index As New KnowledgeRetrievalIndex With {
                .Version = ReadInteger(metadata, "index_version", 1),
                .ConnectionName = ReadString(metadata, "connection_name"),
                .EmbeddingModel = ReadString(metadata, "embedding_model"),
                .UpdatedAtUtc = ReadDate(metadata, "updated_at_utc", DateTime.UtcNow)
            }
            ' The learned vocabulary's version and timestamp are kept in the same metadata table
            ' under their own keys, with the same defaults as the index header.
            index.LearnedVocabulary = New KnowledgeRetrievalLearnedVocabulary With {
                .Version = ReadInteger(metadata, "learned_vocabulary_version", 1),
                .UpdatedAtUtc = ReadDate(metadata, "learned_vocabulary_updated_at_utc", DateTime.UtcNow)
            }
            ' Links are not tied to a category, so they are loaded unfiltered regardless of the
            ' categories argument.
            index.LearnedVocabulary.Links = LoadLearnedLinks(connection)
            ' Each loader normalizes the categories sequence itself, so the raw argument is passed
            ' on unchanged.
            index.LearnedVocabulary.ValidatedMatches = LoadValidatedMatches(connection, categories)
            index.Entries = LoadEntries(connection, categories)
            Return index
        End Using
    End Function

    ''' <summary>
    ''' Replaces the whole stored index rather than merging into it: all four index tables are
    ''' emptied and refilled from the object graph. A blank path or a null index throws
    ''' ArgumentNullException before anything is touched. Catalog tables are left as they are.
    ''' </summary>
    Public Sub SaveIndex(databasePath As String, index As KnowledgeRetrievalIndex)
        If String.IsNullOrWhiteSpace(databasePath) Then
            Throw New ArgumentNullException(NameOf(databasePath))
        End If
        If index Is Nothing Then
            Throw New ArgumentNullException(NameOf(index))
        End If

        ' For a bare file name such as "index.db", GetDirectoryName returns an empty string and no
        ' directory is created; the file then lands relative to the current directory.
        Dim directoryPath = Path.GetDirectoryName(databasePath)
        If Not String.IsNullOrWhiteSpace(directoryPath) Then
            Directory.CreateDirectory(directoryPath)
        End If

        ' The writable connection turns on WAL journaling. InitializeSchema has to run before
        ' BeginTransaction because the column-table rebuild opens its own transaction, and
        ' Microsoft.Data.Sqlite does not allow nested transactions on one connection.
        Using connection = OpenConnection(databasePath)
            InitializeSchema(connection)
            ' If any insert throws, the Using disposes the uncommitted transaction and rolls it
            ' back. The deletes are undone too, so the previous index stays intact.
            Using transaction = connection.BeginTransaction()
                ' The tables are cleared before inserting because every table has a primary key;
                ' rows left over from the previous save would otherwise collide with the new ones.
                ClearTables(connection, transaction)
                SaveMetadata(connection, transaction, index)
                SaveLearnedLinks(connection, transaction, index.LearnedVocabulary)
                SaveValidatedMatches(connection, transaction, index.LearnedVocabulary)
                SaveEntries(connection, transaction, index.Entries)
                ' Until Commit, the deletes and inserts are visible only on this connection. Other
                ' readers keep seeing the old index.
                transaction.Commit()
            End Using
            ' Runs after the commit so that a checkpoint failure cannot undo a successful save.
            TryCheckpointWal(connection)
        End Using
    End Sub

    ''' <summary>
    ''' Returns the catalog saved for the same discovery SQL, matched by its hash. Returns Nothing
    ''' when an argument is blank, the file is missing, any of the three core catalog tables is
    ''' absent, or no header row exists for that hash. Relationships are optional and come back as
    ''' an empty list when their table is missing.
    ''' </summary>
    Public Function LoadSchemaCatalog(databasePath As String,
                                      discoverySql As String,
                                      Optional readOnlyAccess As Boolean = False) As ReportBuilderSchemaCatalog
        If String.IsNullOrWhiteSpace(databasePath) OrElse
           String.IsNullOrWhiteSpace(discoverySql) OrElse
           Not File.Exists(databasePath) Then
            Return Nothing
        End If

        Using connection = OpenConnection(databasePath, readOnlyAccess)
            ' All three tables must exist because the header, table and column queries below read
            ' them unconditionally.
            If Not HasTable(connection, "schema_catalogs") OrElse
               Not HasTable(connection, "schema_catalog_tables") OrElse
               Not HasTable(connection, "schema_catalog_columns") Then
                Return Nothing
            End If

            ' Adds is_indexed, is_unique and index_names_json to older column tables when the file
            ' is writable. On a read-only open, LoadSchemaCatalogColumns checks for these columns
            ' and selects NULL instead.
            If Not readOnlyAccess Then
                EnsureSchemaCatalogIndexMetadataSupport(connection)
            End If

            ' ComputeHash trims before hashing, so " SELECT 1 " and "SELECT 1" reach the same
            ' catalog, while any change inside the text gives a different hash and so a miss.
            Dim discoveryHash = ComputeHash(discoverySql)
            ' A missing header row means no catalog for this SQL. The child tables are not read at
            ' all in that case.
            Dim catalog = LoadSchemaCatalogHeader(connection, discoveryHash)
            If catalog Is Nothing Then
                Return Nothing
            End If

            ' Tables arrive in saved order (order_index, then table_key). Each one's Columns list
            ' is filled in the loop below.
            catalog.Tables = LoadSchemaCatalogTables(connection, discoveryHash)
            For Each table In catalog.Tables
                table.Columns = LoadSchemaCatalogColumns(connection, discoveryHash, table.Key)
            Next
            ' Relationships are read last and independently of the tables; nothing checks that
            ' their table names match a loaded table.
            catalog.Relationships = LoadSchemaCatalogRelationships(connection, discoveryHash)

            Return catalog
        End Using
    End Function

    ''' <summary>
    ''' Saves the catalog under the hash of discoverySql. ClearSchemaCatalogTables deletes rows for
    ''' every hash, not only this one, so after a save the file holds exactly this one catalog.
    ''' Blank arguments or a null catalog throw ArgumentNullException. The catalog's
    ''' LastRefreshedAtUtc is overwritten with the UTC value actually stored.
    ''' </summary>
    Public Sub SaveSchemaCatalog(databasePath As String,
                                 discoverySql As String,
                                 catalog As ReportBuilderSchemaCatalog)
        If String.IsNullOrWhiteSpace(databasePath) Then
            Throw New ArgumentNullException(NameOf(databasePath))
        End If
        If String.IsNullOrWhiteSpace(discoverySql) Then
            Throw New ArgumentNullException(NameOf(discoverySql))
        End If
        If catalog Is Nothing Then
            Throw New ArgumentNullException(NameOf(catalog))
        End If

        ' As in SaveIndex, a bare file name yields no directory part and nothing is created.
        Dim directoryPath = Path.GetDirectoryName(databasePath)
        If Not String.IsNullOrWhiteSpace(directoryPath) Then
            Directory.CreateDirectory(directoryPath)
        End If

        ' Same sequence as SaveIndex: migrate first, then clear and insert inside one transaction,
        ' then checkpoint.
        Using connection = OpenConnection(databasePath)
            InitializeSchema(connection)
            Using transaction = connection.BeginTransaction()
                ' Clearing happens inside the transaction, so a failed insert rolls back to the
                ' previously stored catalog.
                ClearSchemaCatalogTables(connection, transaction)
                SaveSchemaCatalogCore(connection, transaction, discoverySql, catalog)
                transaction.Commit()
            End Using
            TryCheckpointWal(connection)
        End Using
    End Sub

    ''' <summary>
    ''' Deletes every stored catalog and leaves the index tables alone. A blank path or a missing
    ''' file returns quietly instead of creating an empty database.
    ''' </summary>
    Public Sub ClearSchemaCatalog(databasePath As String)
        If String.IsNullOrWhiteSpace(databasePath) OrElse Not File.Exists(databasePath) Then
            Return
        End If

        ' Opened writable because rows are deleted; this also switches the file to WAL mode.
        Using connection = OpenConnection(databasePath)
            ' Creates any missing catalog table first, so the DELETE statements never hit a
            ' nonexistent table in an older file.
            InitializeSchema(connection)
            Using transaction = connection.BeginTransaction()
                ClearSchemaCatalogTables(connection, transaction)
                transaction.Commit()
            End Using
            TryCheckpointWal(connection)
        End Using
    End Sub

    Private Shared Function OpenConnection(databasePath As String, Optional readOnlyAccess As Boolean = False) As SqliteConnection
        ' Backslashes are turned into the platform separator, so Windows-style paths still resolve
        ' on Unix; on Windows the separator is a backslash and nothing changes.
        Dim builder As New SqliteConnectionStringBuilder With {
            .DataSource = databasePath.Replace("\"c, IO.Path.DirectorySeparatorChar),
            .Mode = If(readOnlyAccess, SqliteOpenMode.ReadOnly, SqliteOpenMode.ReadWriteCreate),
            .Cache = If(readOnlyAccess, SqliteCacheMode.Private, SqliteCacheMode.Shared),
            .Pooling = Not readOnlyAccess
        }

        ' Open throws if the file cannot be opened; for read-only mode that includes a file that
        ' does not exist.
        Dim connection As New SqliteConnection(builder.ToString())
        connection.Open()

        If readOnlyAccess Then
            Return connection
        End If

        ' journal_mode=WAL is stored in the database file, so later connections also use WAL.
        ' synchronous=NORMAL applies only to this connection and is set again on every writable
        ' open.
        Using pragma = connection.CreateCommand()
            ' Under WAL, readers are not blocked by a writer, which suits loads running while a
            ' save is in progress. With synchronous NORMAL, WAL stays consistent after a crash but
            ' may lose the last commits on a power loss.
            pragma.CommandText = "PRAGMA journal_mode=WAL; PRAGMA synchronous=NORMAL;"
            pragma.ExecuteNonQuery()
        End Using

        Return connection
    End Function

    ''' <summary>
    ''' TRUNCATE copies the WAL back into the main file and resets the WAL file to zero bytes, so
    ''' the database sits in a single file after a save. Does nothing for a null connection.
    ''' </summary>
    Private Shared Sub TryCheckpointWal(connection As SqliteConnection)
        If connection Is Nothing Then
            Return
        End If

        ' The empty Catch swallows every exception, so a failed checkpoint never reaches the
        ' caller and the data simply stays in the WAL.
        Try
            Using command = connection.CreateCommand()
                command.CommandText = "PRAGMA wal_checkpoint(TRUNCATE);"
                command.ExecuteNonQuery()
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Only the metadata table marks a file as holding an index; LoadIndex uses this as its "is
    ''' this an index database" test.
    ''' </summary>
    Private Shared Function HasSchema(connection As SqliteConnection) As Boolean
        Using command = connection.CreateCommand()
            ' sqlite_master lists every schema object; filtering on type='table' keeps an index or
            ' view that happens to be named metadata from counting.
            command.CommandText = "SELECT COUNT(*) FROM sqlite_master WHERE type='table' AND name='metadata';"
            Return Convert.ToInt32(command.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>
    ''' Safe to run on every write because each CREATE uses IF NOT EXISTS. The three Ensure calls
    ''' then bring older layouts up to the current one, so a new file and an upgraded file end with
    ''' the same columns.
    ''' </summary>
    Private Shared Sub InitializeSchema(connection As SqliteConnection)
        Using command = connection.CreateCommand()
            ' Several statements are sent in one command text and run in order. The entries
            ' primary key (category, source_id) makes each source unique within a category. The
            ' column-table key includes order_index, so the same column name can appear twice
            ' under one table.
            command.CommandText = "CREATE TABLE IF NOT EXISTS metadata (
    key TEXT NOT NULL PRIMARY KEY,
    value TEXT NULL
);
CREATE TABLE IF NOT EXISTS entries (
    category TEXT NOT NULL,
    source_id TEXT NOT NULL,
    display_name TEXT NULL,
    normalized_text TEXT NULL,
    retrieval_text TEXT NULL,
    source_signature TEXT NULL,
    tokens_json TEXT NULL,
    synonym_tokens_json TEXT NULL,
    identifier_tokens_json TEXT NULL,
    table_tokens_json TEXT NULL,
    column_tokens_json TEXT NULL,
    description_tokens_json TEXT NULL,
    dimension_tokens_json TEXT NULL,
    measure_tokens_json TEXT NULL,
    date_tokens_json TEXT NULL,
    grouping_tokens_json TEXT NULL,
    output_kinds_json TEXT NULL,
    source_affinity_tokens_json TEXT NULL,
    behavior_use_count INTEGER NOT NULL,
    behavior_recency_utc TEXT NULL,
    importance TEXT NULL,
    scope TEXT NULL,
    is_enabled INTEGER NOT NULL,
    is_preferred INTEGER NOT NULL,
    learned_tokens_json TEXT NULL,
    embedding_blob BLOB NULL,
    embedding_model TEXT NULL,
    embedding_updated_at_utc TEXT NULL,
    embedding_source_signature TEXT NULL,
    PRIMARY KEY (category, source_id)
);
CREATE TABLE IF NOT EXISTS learned_links (
    token TEXT NOT NULL,
    related_token TEXT NOT NULL,
    sources_json TEXT NULL,
    weight REAL NOT NULL,
    confidence REAL NOT NULL,
    evidence_count INTEGER NOT NULL,
    last_validated_at_utc TEXT NULL,
    PRIMARY KEY (token, related_token)
);
CREATE TABLE IF NOT EXISTS validated_matches (
    category TEXT NOT NULL,
    source_id TEXT NOT NULL,
    shape_signature TEXT NULL,
    request_signature TEXT NOT NULL,
    request_text TEXT NULL,
    request_tokens_json TEXT NULL,
    validation_source TEXT NULL,
    evidence_count INTEGER NOT NULL,
    last_validated_at_utc TEXT NOT NULL,
    PRIMARY KEY (category, source_id, request_signature)
);
CREATE TABLE IF NOT EXISTS schema_catalogs (
    discovery_sql_hash TEXT NOT NULL PRIMARY KEY,
    connection_name TEXT NULL,
    provider_name TEXT NULL,
    provider_kind TEXT NULL,
    schema_fingerprint TEXT NULL,
    saved_at_utc TEXT NOT NULL
);
CREATE TABLE IF NOT EXISTS schema_catalog_tables (
    discovery_sql_hash TEXT NOT NULL,
    table_key TEXT NOT NULL,
    normalized_key TEXT NULL,
    normalized_tail_key TEXT NULL,
    aliases_json TEXT NULL,
    description TEXT NULL,
    metadata_source TEXT NULL,
    metadata_confidence REAL NOT NULL,
    order_index INTEGER NOT NULL,
    PRIMARY KEY (discovery_sql_hash, table_key)
);
CREATE TABLE IF NOT EXISTS schema_catalog_columns (
    discovery_sql_hash TEXT NOT NULL,
    table_key TEXT NOT NULL,
    column_name TEXT NOT NULL,
    table_tail_key TEXT NULL,
    normalized_name TEXT NULL,
    data_type TEXT NULL,
    logical_type INTEGER NOT NULL,
    description TEXT NULL,
    is_primary_key INTEGER NOT NULL,
    is_nullable INTEGER NULL,
    max_length INTEGER NULL,
    precision_value INTEGER NULL,
    scale_value INTEGER NULL,
    is_indexed INTEGER NULL,
    is_unique INTEGER NULL,
    index_names_json TEXT NULL,
    order_index INTEGER NOT NULL,
    PRIMARY KEY (discovery_sql_hash, table_key, column_name, order_index)
);
CREATE TABLE IF NOT EXISTS schema_catalog_relationships (
    discovery_sql_hash TEXT NOT NULL,
    from_table TEXT NOT NULL,
    from_column TEXT NOT NULL,
    to_table TEXT NOT NULL,
    to_column TEXT NOT NULL,
    relationship_type TEXT NULL,
    source TEXT NULL,
    confidence REAL NOT NULL,
    order_index INTEGER NOT NULL,
    PRIMARY KEY (discovery_sql_hash, from_table, from_column, to_table, to_column)
);"
            ' On an existing file, any CREATE whose table already exists does nothing, even if
            ' that table's layout is older; the calls below handle those cases.
            command.ExecuteNonQuery()
        End Using

        ' Must run before the next call. It rebuilds the column table without is_indexed,
        ' is_unique and index_names_json, and EnsureSchemaCatalogIndexMetadataSupport then adds
        ' them back. In the opposite order those columns would be missing after a rebuild.
        EnsureSchemaCatalogColumnDuplicateSupport(connection)
        ' After this call, SaveSchemaCatalogTables can always insert the three index columns.
        EnsureSchemaCatalogIndexMetadataSupport(connection)
        ' After this call, SaveEntries can always insert description_tokens_json.
        EnsureEntryDescriptionTokenSupport(connection)
    End Sub

    ''' <summary>
    ''' Adds the entries column that older files lack; LoadIndex also calls this on writable opens.
    ''' </summary>
    Private Shared Sub EnsureEntryDescriptionTokenSupport(connection As SqliteConnection)
        EnsureNullableColumn(connection, "entries", "description_tokens_json", "TEXT NULL")
    End Sub

    ''' <summary>
    ''' Adds the three index-metadata columns one by one, so a table missing only some of them gets
    ''' just those.
    ''' </summary>
    Private Shared Sub EnsureSchemaCatalogIndexMetadataSupport(connection As SqliteConnection)
        EnsureNullableColumn(connection, "schema_catalog_columns", "is_indexed", "INTEGER NULL")
        EnsureNullableColumn(connection, "schema_catalog_columns", "is_unique", "INTEGER NULL")
        EnsureNullableColumn(connection, "schema_catalog_columns", "index_names_json", "TEXT NULL")
    End Sub

    ''' <summary>
    ''' Adds a column only when the table exists and does not have it yet, which makes repeated
    ''' calls harmless. Table and column names are written into the SQL text directly because SQLite
    ''' cannot bind identifiers as parameters, so every caller passes fixed names.
    ''' </summary>
    Private Shared Sub EnsureNullableColumn(connection As SqliteConnection,
                                            tableName As String,
                                            columnName As String,
                                            columnDefinition As String)
        ' Checks run left to right. A null connection or blank names return before any query, and
        ' a missing table returns before HasColumn would read an empty table_info result.
        If connection Is Nothing OrElse
           String.IsNullOrWhiteSpace(tableName) OrElse
           String.IsNullOrWhiteSpace(columnName) OrElse
           Not HasTable(connection, tableName) OrElse
           HasColumn(connection, tableName, columnName) Then
            Return
        End If

        ' This runs outside any transaction, so each ALTER commits on its own.
        Using command = connection.CreateCommand()
            ' Rows already in the table read NULL in the new column, which is why every definition
            ' passed in is nullable.
            command.CommandText = $"ALTER TABLE {tableName} ADD COLUMN {columnName} {columnDefinition};"
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Detects whether order_index belongs to the primary key of schema_catalog_columns. If it does
    ''' not, the table is rebuilt with the key (discovery_sql_hash, table_key, column_name,
    ''' order_index), so one table can store two columns with the same name. Does nothing when the
    ''' table is missing.
    ''' </summary>
    Private Shared Sub EnsureSchemaCatalogColumnDuplicateSupport(connection As SqliteConnection)
        If connection Is Nothing OrElse Not HasTable(connection, "schema_catalog_columns") Then
            Return
        End If

        ' Collects only the names of primary-key columns, not every column.
        Dim columnNames As New List(Of String)()
        Using command = connection.CreateCommand()
            command.CommandText = "PRAGMA table_info(schema_catalog_columns);"
            Using reader = command.ExecuteReader()
                While reader.Read()
                    If Not reader.IsDBNull(5) AndAlso reader.GetInt32(5) > 0 Then
                        columnNames.Add(ReadNullableString(reader, 1))
                    End If
                End While
            End Using
        End Using

        ' Compared without case, so a key column written as ORDER_INDEX also counts and skips the
        ' rebuild.
        If columnNames.Any(Function(columnName) String.Equals(columnName, "order_index", StringComparison.OrdinalIgnoreCase)) Then
            Return
        End If

        ' The create, copy, drop and rename run in one transaction so they succeed or fail
        ' together; a failure leaves the old table in place. Callers run this before opening their
        ' own transaction.
        Using transaction = connection.BeginTransaction()
            Using command = connection.CreateCommand()
                command.Transaction = transaction
                ' The copy reads order_index from the old table, so that column must already exist
                ' there. The new table lists only the fourteen columns below; any is_indexed,
                ' is_unique or index_names_json values are not copied, and those columns come back
                ' empty when the next Ensure call adds them.
                command.CommandText = "CREATE TABLE schema_catalog_columns_new (
    discovery_sql_hash TEXT NOT NULL,
    table_key TEXT NOT NULL,
    column_name TEXT NOT NULL,
    table_tail_key TEXT NULL,
    normalized_name TEXT NULL,
    data_type TEXT NULL,
    logical_type INTEGER NOT NULL,
    description TEXT NULL,
    is_primary_key INTEGER NOT NULL,
    is_nullable INTEGER NULL,
    max_length INTEGER NULL,
    precision_value INTEGER NULL,
    scale_value INTEGER NULL,
    order_index INTEGER NOT NULL,
    PRIMARY KEY (discovery_sql_hash, table_key, column_name, order_index)
);
INSERT INTO schema_catalog_columns_new (discovery_sql_hash, table_key, column_name, table_tail_key, normalized_name, data_type, logical_type, description, is_primary_key, is_nullable, max_length, precision_value, scale_value, order_index)
SELECT discovery_sql_hash, table_key, column_name, table_tail_key, normalized_name, data_type, logical_type, description, is_primary_key, is_nullable, max_length, precision_value, scale_value, order_index
FROM schema_catalog_columns;
DROP TABLE schema_catalog_columns;
ALTER TABLE schema_catalog_columns_new RENAME TO schema_catalog_columns;"
                ' SQLite cannot change a table's primary key in place, so the data is copied into
                ' a new table, the old one is dropped, and the new one takes its name.
                command.ExecuteNonQuery()
            End Using
            transaction.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Empties the four index tables with DELETE rather than DROP, which keeps their layouts and
    ''' any migrated columns.
    ''' </summary>
    Private Shared Sub ClearTables(connection As SqliteConnection, transaction As SqliteTransaction)
        ' The names are fixed literals, which is why interpolating them into the SQL text works.
        For Each tableName In {"metadata", "entries", "learned_links", "validated_matches"}
            Using command = connection.CreateCommand()
                command.Transaction = transaction
                command.CommandText = $"DELETE FROM {tableName};"
                command.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Deletes catalog rows for every discovery hash, not only the one about to be saved. Child
    ''' tables are listed before schema_catalogs.
    ''' </summary>
    Private Shared Sub ClearSchemaCatalogTables(connection As SqliteConnection, transaction As SqliteTransaction)
        ' schema_catalog_relationships must already exist here; every caller runs InitializeSchema
        ' first, which guarantees it.
        For Each tableName In {"schema_catalog_relationships", "schema_catalog_columns", "schema_catalog_tables", "schema_catalogs"}
            Using command = connection.CreateCommand()
                command.Transaction = transaction
                command.CommandText = $"DELETE FROM {tableName};"
                command.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Reads every key/value row into a case-insensitive dictionary. If two keys differ only by
    ''' case, the later row read overwrites the earlier one.
    ''' </summary>
    Private Shared Function LoadMetadata(connection As SqliteConnection) As Dictionary(Of String, String)
        ' The comparer lets the Read helpers find "index_version" whatever case the stored key
        ' uses.
        Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Using command = connection.CreateCommand()
            command.CommandText = "SELECT key, value FROM metadata;"
            Using reader = command.ExecuteReader()
                While reader.Read()
                    ' A NULL value becomes "", which ReadString returns and ReadInteger and
                    ' ReadDate treat as missing.
                    result(reader.GetString(0)) = If(reader.IsDBNull(1), "", reader.GetString(1))
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Writes seven fixed keys. Numbers use the invariant culture and times are converted to UTC in
    ''' round-trip "O" format, so the Read helpers can parse them back on any machine culture.
    ''' </summary>
    Private Shared Sub SaveMetadata(connection As SqliteConnection, transaction As SqliteTransaction, index As KnowledgeRetrievalIndex)
        ' A null LearnedVocabulary is replaced by a new KnowledgeRetrievalLearnedVocabulary, so
        ' its version and timestamp keys still get written, taking that type's default values. A
        ' null ConnectionName or EmbeddingModel is stored as "".
        Dim metadata As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"storage_schema_version", StorageSchemaVersion.ToString(CultureInfo.InvariantCulture)},
            {"index_version", index.Version.ToString(CultureInfo.InvariantCulture)},
            {"connection_name", If(index.ConnectionName, "")},
            {"embedding_model", If(index.EmbeddingModel, "")},
            {"updated_at_utc", index.UpdatedAtUtc.ToUniversalTime().ToString("O", CultureInfo.InvariantCulture)},
            {"learned_vocabulary_version", If(index.LearnedVocabulary, New KnowledgeRetrievalLearnedVocabulary()).Version.ToString(CultureInfo.InvariantCulture)},
            {"learned_vocabulary_updated_at_utc", If(index.LearnedVocabulary, New KnowledgeRetrievalLearnedVocabulary()).UpdatedAtUtc.ToUniversalTime().ToString("O", CultureInfo.InvariantCulture)}
        }

        ' The command belongs to the save transaction. Without the Transaction assignment,
        ' Microsoft.Data.Sqlite rejects a command run while a transaction is open on its
        ' connection.
        Using command = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandText = "INSERT INTO metadata (key, value) VALUES ($key, $value);"
            ' Parameters are created once and only their values change per row, so one command
            ' text serves every insert.
            Dim keyParameter = command.Parameters.Add("$key", SqliteType.Text)
            Dim valueParameter = command.Parameters.Add("$value", SqliteType.Text)

            ' One INSERT per key. The table was just cleared, so the metadata key primary key
            ' cannot collide.
            For Each item In metadata
                keyParameter.Value = item.Key
                valueParameter.Value = If(item.Value, "")
                command.ExecuteNonQuery()
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Loads every link row. NULL text becomes "", NULL numbers become 0, a NULL timestamp becomes
    ''' Nothing, and sources_json goes through DeserializeList.
    ''' </summary>
    Private Shared Function LoadLearnedLinks(connection As SqliteConnection) As List(Of KnowledgeRetrievalLearnedLink)
        Dim results As New List(Of KnowledgeRetrievalLearnedLink)()
        Using command = connection.CreateCommand()
            command.CommandText = "SELECT token, related_token, sources_json, weight, confidence, evidence_count, last_validated_at_utc FROM learned_links;"
            Using reader = command.ExecuteReader()
                While reader.Read()
                    ' ParseUtc never fails: an unparseable last_validated_at_utc loads as the
                    ' current UTC time instead of Nothing.
                    results.Add(New KnowledgeRetrievalLearnedLink With {
                        .Token = If(reader.IsDBNull(0), "", reader.GetString(0)),
                        .RelatedToken = If(reader.IsDBNull(1), "", reader.GetString(1)),
                        .Sources = DeserializeList(Of String)(If(reader.IsDBNull(2), "", reader.GetString(2))),
                        .Weight = If(reader.IsDBNull(3), 0R, reader.GetDouble(3)),
                        .Confidence = If(reader.IsDBNull(4), 0R, reader.GetDouble(4)),
                        .EvidenceCount = If(reader.IsDBNull(5), 0, reader.GetInt32(5)),
                        .LastValidatedAtUtc = If(reader.IsDBNull(6), CType(Nothing, DateTime?), ParseUtc(reader.GetString(6)))
                    })
                End While
            End Using
        End Using
        Return results
    End Function

    ''' <summary>
    ''' Writes one row per non-null link. Returns early when the vocabulary or its Links list is
    ''' null or empty. Two links with the same token and related_token violate the primary key; the
    ''' INSERT throws and the whole save rolls back.
    ''' </summary>
    Private Shared Sub SaveLearnedLinks(connection As SqliteConnection,
                                        transaction As SqliteTransaction,
                                        learnedVocabulary As KnowledgeRetrievalLearnedVocabulary)
        ' With nothing to write the table stays empty, because ClearTables already ran.
        If learnedVocabulary Is Nothing OrElse learnedVocabulary.Links Is Nothing OrElse learnedVocabulary.Links.Count = 0 Then
            Return
        End If

        Using command = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandText = "INSERT INTO learned_links (
    token, related_token, sources_json, weight, confidence, evidence_count, last_validated_at_utc
) VALUES (
    $token, $related_token, $sources_json, $weight, $confidence, $evidence_count, $last_validated_at_utc
);"
            Dim tokenParameter = command.Parameters.Add("$token", SqliteType.Text)
            Dim relatedTokenParameter = command.Parameters.Add("$related_token", SqliteType.Text)
            Dim sourcesParameter = command.Parameters.Add("$sources_json", SqliteType.Text)
            Dim weightParameter = command.Parameters.Add("$weight", SqliteType.Real)
            Dim confidenceParameter = command.Parameters.Add("$confidence", SqliteType.Real)
            Dim evidenceCountParameter = command.Parameters.Add("$evidence_count", SqliteType.Integer)
            Dim lastValidatedAtUtcParameter = command.Parameters.Add("$last_validated_at_utc", SqliteType.Text)

            ' Null links are skipped without a row. A null Token or RelatedToken is stored as "",
            ' so two such links with the same other token collide on the primary key.
            For Each link In learnedVocabulary.Links.Where(Function(item) item IsNot Nothing)
                tokenParameter.Value = If(link.Token, "")
                relatedTokenParameter.Value = If(link.RelatedToken, "")
                sourcesParameter.Value = SerializeList(link.Sources)
                weightParameter.Value = link.Weight
                confidenceParameter.Value = link.Confidence
                evidenceCountParameter.Value = link.EvidenceCount
                ' A missing timestamp is stored as SQL NULL rather than "", so LoadLearnedLinks
                ' turns it back into Nothing instead of parsing an empty string.
                lastValidatedAtUtcParameter.Value = If(link.LastValidatedAtUtc.HasValue, CType(link.LastValidatedAtUtc.Value.ToUniversalTime().ToString("O", CultureInfo.InvariantCulture), Object), DBNull.Value)
                command.ExecuteNonQuery()
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Loads validated matches, optionally only for the given categories. Rows match only when the
    ''' stored category text equals the trimmed, lowercased filter value, because SQLite's "=" and
    ''' IN compare text case-sensitively by default.
    ''' </summary>
    Private Shared Function LoadValidatedMatches(connection As SqliteConnection,
                                                 categories As IEnumerable(Of String)) As List(Of KnowledgeRetrievalValidatedMatch)
        Dim results As New List(Of KnowledgeRetrievalValidatedMatch)()
        ' Blank values are dropped and the rest trimmed, lowercased and de-duplicated. {" Reports
        ' ", "reports", ""} becomes ["reports"]. A null or all-blank sequence gives an empty list,
        ' which means no WHERE clause and all rows.
        Dim normalizedCategories = If(categories, Enumerable.Empty(Of String)()) _
            .Where(Function(value) Not String.IsNullOrWhiteSpace(value)) _
            .Select(Function(value) value.Trim().ToLowerInvariant()) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .ToList()

        Using command = connection.CreateCommand()
            Dim sql = "SELECT category, source_id, shape_signature, request_signature, request_text, request_tokens_json, validation_source, evidence_count, last_validated_at_utc FROM validated_matches"
            ' Each category gets its own bound parameter rather than being concatenated into the
            ' SQL, so category text never becomes part of the statement.
            If normalizedCategories.Count > 0 Then
                Dim placeholders As New List(Of String)()
                For index = 0 To normalizedCategories.Count - 1
                    ' Parameter names are numbered by position. Two categories give
                    ' $validatedCategory0 and $validatedCategory1, and the clause below reads
                    ' "WHERE category IN ($validatedCategory0, $validatedCategory1)".
                    Dim parameterName = "$validatedCategory" & index.ToString(CultureInfo.InvariantCulture)
                    placeholders.Add(parameterName)
                    command.Parameters.AddWithValue(parameterName, normalizedCategories(index))
                Next
                ' Only the generated placeholder names are concatenated; the values stay in the
                ' parameters.
                sql &= " WHERE category IN (" & String.Join(", ", placeholders) & ")"
            End If
            command.CommandText = sql & ";"

            Using reader = command.ExecuteReader()
                While reader.Read()
                    ' NULL text columns load as "" and NULL evidence_count as 0. The column is
                    ' declared NOT NULL, but a NULL last_validated_at_utc would load as the
                    ' current UTC time, as would an unparseable one through ParseUtc.
                    results.Add(New KnowledgeRetrievalValidatedMatch With {
                        .Category = If(reader.IsDBNull(0), "", reader.GetString(0)),
                        .SourceId = If(reader.IsDBNull(1), "", reader.GetString(1)),
                        .ShapeSignature = If(reader.IsDBNull(2), "", reader.GetString(2)),
                        .RequestSignature = If(reader.IsDBNull(3), "", reader.GetString(3)),
                        .RequestText = If(reader.IsDBNull(4), "", reader.GetString(4)),
                        .RequestTokens = DeserializeList(Of String)(If(reader.IsDBNull(5), "", reader.GetString(5))),
                        .ValidationSource = If(reader.IsDBNull(6), "", reader.GetString(6)),
                        .EvidenceCount = If(reader.IsDBNull(7), 0, reader.GetInt32(7)),
                        .LastValidatedAtUtc = If(reader.IsDBNull(8), DateTime.UtcNow, ParseUtc(reader.GetString(8)))
                    })
                End While
            End Using
        End Using
        Return results
    End Function

    ''' <summary>
    ''' Writes one row per non-null validated match, or nothing when the vocabulary or its list is
    ''' null or empty. The primary key is (category, source_id, request_signature), so duplicates
    ''' throw and roll back the whole index save.
    ''' </summary>
    Private Shared Sub SaveValidatedMatches(connection As SqliteConnection,
                                            transaction As SqliteTransaction,
                                            learnedVocabulary As KnowledgeRetrievalLearnedVocabulary)
        ' ClearTables has already emptied validated_matches, so an early return leaves it empty
        ' rather than stale.
        If learnedVocabulary Is Nothing OrElse learnedVocabulary.ValidatedMatches Is Nothing OrElse learnedVocabulary.ValidatedMatches.Count = 0 Then
            Return
        End If

        Using command = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandText = "INSERT INTO validated_matches (
    category, source_id, shape_signature, request_signature, request_text, request_tokens_json, validation_source, evidence_count, last_validated_at_utc
) VALUES (
    $category, $source_id, $shape_signature, $request_signature, $request_text, $request_tokens_json, $validation_source, $evidence_count, $last_validated_at_utc
);"
            Dim categoryParameter = command.Parameters.Add("$category", SqliteType.Text)
            Dim sourceIdParameter = command.Parameters.Add("$source_id", SqliteType.Text)
            Dim shapeSignatureParameter = command.Parameters.Add("$shape_signature", SqliteType.Text)
            Dim requestSignatureParameter = command.Parameters.Add("$request_signature", SqliteType.Text)
            Dim requestTextParameter = command.Parameters.Add("$request_text", SqliteType.Text)
            Dim requestTokensParameter = command.Parameters.Add("$request_tokens_json", SqliteType.Text)
            Dim validationSourceParameter = command.Parameters.Add("$validation_source", SqliteType.Text)
            Dim evidenceCountParameter = command.Parameters.Add("$evidence_count", SqliteType.Integer)
            Dim lastValidatedAtUtcParameter = command.Parameters.Add("$last_validated_at_utc", SqliteType.Text)

            ' Null items are skipped.
            For Each item In learnedVocabulary.ValidatedMatches.Where(Function(matchItem) matchItem IsNot Nothing)
                categoryParameter.Value = If(item.Category, "")
                sourceIdParameter.Value = If(item.SourceId, "")
                shapeSignatureParameter.Value = If(item.ShapeSignature, "")
                ' A null RequestSignature is stored as "" to satisfy NOT NULL. Two matches for the
                ' same category and source with null signatures therefore collide on the primary
                ' key.
                requestSignatureParameter.Value = If(item.RequestSignature, "")
                requestTextParameter.Value = If(item.RequestText, "")
                requestTokensParameter.Value = SerializeList(item.RequestTokens)
                validationSourceParameter.Value = If(item.ValidationSource, "")
                evidenceCountParameter.Value = item.EvidenceCount
                ' LastValidatedAtUtc is a plain DateTime, so every row gets a timestamp. A
                ' DateTime of Unspecified kind is treated as local time by ToUniversalTime.
                lastValidatedAtUtcParameter.Value = item.LastValidatedAtUtc.ToUniversalTime().ToString("O", CultureInfo.InvariantCulture)
                command.ExecuteNonQuery()
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Loads entries with the same category normalization and filtering as LoadValidatedMatches.
    ''' Every JSON list column goes through DeserializeList, so NULL, blank or malformed JSON yields
    ''' an empty list rather than an error.
    ''' </summary>
    Private Shared Function LoadEntries(connection As SqliteConnection,
                                        categories As IEnumerable(Of String)) As List(Of KnowledgeRetrievalIndexEntry)
        Dim results As New List(Of KnowledgeRetrievalIndexEntry)()
        Dim normalizedCategories = If(categories, Enumerable.Empty(Of String)()) _
            .Where(Function(value) Not String.IsNullOrWhiteSpace(value)) _
            .Select(Function(value) value.Trim().ToLowerInvariant()) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .ToList()

        ' A read-only open of an older file may lack description_tokens_json. Selecting the
        ' literal NULL in its place keeps every later ordinal in the reader at the same position.
        Dim descriptionTokensColumn = If(HasColumn(connection, "entries", "description_tokens_json"), "description_tokens_json", "NULL")
        Using command = connection.CreateCommand()
            ' The column order here fixes the ordinals read below; adding or moving a column means
            ' updating both this list and the reader mapping.
            Dim sql = "SELECT
    category, source_id, display_name, normalized_text, retrieval_text, source_signature,
    tokens_json, synonym_tokens_json, identifier_tokens_json, table_tokens_json, column_tokens_json, " & descriptionTokensColumn & ",
    dimension_tokens_json, measure_tokens_json, date_tokens_json, grouping_tokens_json, output_kinds_json,
    source_affinity_tokens_json, behavior_use_count, behavior_recency_utc, importance, scope,
    is_enabled, is_preferred, learned_tokens_json, embedding_blob, embedding_model,
    embedding_updated_at_utc, embedding_source_signature
FROM entries"
            ' Parameter names use the $category prefix. This is a separate command from
            ' LoadValidatedMatches, so the two prefixes never meet.
            If normalizedCategories.Count > 0 Then
                Dim placeholders As New List(Of String)()
                For index = 0 To normalizedCategories.Count - 1
                    Dim parameterName = "$category" & index.ToString(CultureInfo.InvariantCulture)
                    placeholders.Add(parameterName)
                    command.Parameters.AddWithValue(parameterName, normalizedCategories(index))
                Next
                sql &= " WHERE category IN (" & String.Join(", ", placeholders) & ")"
            End If
            command.CommandText = sql & ";"

            Using reader = command.ExecuteReader()
                While reader.Read()
                    ' Ordinal 11 is description_tokens_json, or the selected NULL, which gives an
                    ' empty list. NULL is_enabled and is_preferred read as False.
                    ' learned_tokens_json deserializes into KnowledgeRetrievalWeightedToken
                    ' objects. The embedding blob is cast to Byte() and decoded 4 bytes per
                    ' Single. Timestamps that are NULL load as Nothing, and unparseable ones as
                    ' the current UTC time.
                    results.Add(New KnowledgeRetrievalIndexEntry With {
                        .Category = If(reader.IsDBNull(0), "", reader.GetString(0)),
                        .SourceId = If(reader.IsDBNull(1), "", reader.GetString(1)),
                        .DisplayName = If(reader.IsDBNull(2), "", reader.GetString(2)),
                        .NormalizedText = If(reader.IsDBNull(3), "", reader.GetString(3)),
                        .RetrievalText = If(reader.IsDBNull(4), "", reader.GetString(4)),
                        .SourceSignature = If(reader.IsDBNull(5), "", reader.GetString(5)),
                        .Tokens = DeserializeList(Of String)(If(reader.IsDBNull(6), "", reader.GetString(6))),
                        .SynonymTokens = DeserializeList(Of String)(If(reader.IsDBNull(7), "", reader.GetString(7))),
                        .IdentifierTokens = DeserializeList(Of String)(If(reader.IsDBNull(8), "", reader.GetString(8))),
                        .TableTokens = DeserializeList(Of String)(If(reader.IsDBNull(9), "", reader.GetString(9))),
                        .ColumnTokens = DeserializeList(Of String)(If(reader.IsDBNull(10), "", reader.GetString(10))),
                        .DescriptionTokens = DeserializeList(Of String)(If(reader.IsDBNull(11), "", reader.GetString(11))),
                        .DimensionTokens = DeserializeList(Of String)(If(reader.IsDBNull(12), "", reader.GetString(12))),
                        .MeasureTokens = DeserializeList(Of String)(If(reader.IsDBNull(13), "", reader.GetString(13))),
                        .DateTokens = DeserializeList(Of String)(If(reader.IsDBNull(14), "", reader.GetString(14))),
                        .GroupingTokens = DeserializeList(Of String)(If(reader.IsDBNull(15), "", reader.GetString(15))),
                        .OutputKinds = DeserializeList(Of String)(If(reader.IsDBNull(16), "", reader.GetString(16))),
                        .SourceAffinityTokens = DeserializeList(Of String)(If(reader.IsDBNull(17), "", reader.GetString(17))),
                        .BehaviorUseCount = If(reader.IsDBNull(18), 0, reader.GetInt32(18)),
                        .BehaviorRecencyUtc = If(reader.IsDBNull(19), CType(Nothing, DateTime?), ParseUtc(reader.GetString(19))),
                        .Importance = If(reader.IsDBNull(20), "", reader.GetString(20)),
                        .Scope = If(reader.IsDBNull(21), "", reader.GetString(21)),
                        .IsEnabled = Not reader.IsDBNull(22) AndAlso reader.GetInt32(22) <> 0,
                        .IsPreferred = Not reader.IsDBNull(23) AndAlso reader.GetInt32(23) <> 0,
                        .LearnedTokens = DeserializeList(Of KnowledgeRetrievalWeightedToken)(If(reader.IsDBNull(24), "", reader.GetString(24))),
                        .Embedding = DeserializeEmbedding(If(reader.IsDBNull(25), Nothing, CType(reader(25), Byte()))),
                        .EmbeddingModel = If(reader.IsDBNull(26), "", reader.GetString(26)),
                        .EmbeddingUpdatedAtUtc = If(reader.IsDBNull(27), CType(Nothing, DateTime?), ParseUtc(reader.GetString(27))),
                        .EmbeddingSourceSignature = If(reader.IsDBNull(28), "", reader.GetString(28))
                    })
                End While
            End Using
        End Using
        Return results
    End Function

    ''' <summary>
    ''' Inserts one row per non-null entry. A null sequence writes nothing, leaving entries empty
    ''' after ClearTables. The primary key (category, source_id) means two entries with the same
    ''' pair throw and roll back the whole save, and a null Category or SourceId is stored as "" and
    ''' counts toward that collision.
    ''' </summary>
    Private Shared Sub SaveEntries(connection As SqliteConnection, transaction As SqliteTransaction, entries As IEnumerable(Of KnowledgeRetrievalIndexEntry))
        ' The INSERT always names description_tokens_json; InitializeSchema has already added the
        ' column before this runs.
        If entries Is Nothing Then
            Return
        End If

        Using command = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandText = "INSERT INTO entries (
    category, source_id, display_name, normalized_text, retrieval_text, source_signature,
    tokens_json, synonym_tokens_json, identifier_tokens_json, table_tokens_json, column_tokens_json, description_tokens_json,
    dimension_tokens_json, measure_tokens_json, date_tokens_json, grouping_tokens_json, output_kinds_json,
    source_affinity_tokens_json, behavior_use_count, behavior_recency_utc, importance, scope,
    is_enabled, is_preferred, learned_tokens_json, embedding_blob, embedding_model,
    embedding_updated_at_utc, embedding_source_signature
) VALUES (
    $category, $source_id, $display_name, $normalized_text, $retrieval_text, $source_signature,
    $tokens_json, $synonym_tokens_json, $identifier_tokens_json, $table_tokens_json, $column_tokens_json, $description_tokens_json,
    $dimension_tokens_json, $measure_tokens_json, $date_tokens_json, $grouping_tokens_json, $output_kinds_json,
    $source_affinity_tokens_json, $behavior_use_count, $behavior_recency_utc, $importance, $scope,
    $is_enabled, $is_preferred, $learned_tokens_json, $embedding_blob, $embedding_model,
    $embedding_updated_at_utc, $embedding_source_signature
);"
            Dim category = command.Parameters.Add("$category", SqliteType.Text)
            Dim sourceId = command.Parameters.Add("$source_id", SqliteType.Text)
            Dim displayName = command.Parameters.Add("$display_name", SqliteType.Text)
            Dim normalizedText = command.Parameters.Add("$normalized_text", SqliteType.Text)
            Dim retrievalText = command.Parameters.Add("$retrieval_text", SqliteType.Text)
            Dim sourceSignature = command.Parameters.Add("$source_signature", SqliteType.Text)
            Dim tokensJson = command.Parameters.Add("$tokens_json", SqliteType.Text)
            Dim synonymTokensJson = command.Parameters.Add("$synonym_tokens_json", SqliteType.Text)
            Dim identifierTokensJson = command.Parameters.Add("$identifier_tokens_json", SqliteType.Text)
            Dim tableTokensJson = command.Parameters.Add("$table_tokens_json", SqliteType.Text)
            Dim columnTokensJson = command.Parameters.Add("$column_tokens_json", SqliteType.Text)
            Dim descriptionTokensJson = command.Parameters.Add("$description_tokens_json", SqliteType.Text)
            Dim dimensionTokensJson = command.Parameters.Add("$dimension_tokens_json", SqliteType.Text)
            Dim measureTokensJson = command.Parameters.Add("$measure_tokens_json", SqliteType.Text)
            Dim dateTokensJson = command.Parameters.Add("$date_tokens_json", SqliteType.Text)
            Dim groupingTokensJson = command.Parameters.Add("$grouping_tokens_json", SqliteType.Text)
            Dim outputKindsJson = command.Parameters.Add("$output_kinds_json", SqliteType.Text)
            Dim sourceAffinityTokensJson = command.Parameters.Add("$source_affinity_tokens_json", SqliteType.Text)
            Dim behaviorUseCount = command.Parameters.Add("$behavior_use_count", SqliteType.Integer)
            Dim behaviorRecencyUtc = command.Parameters.Add("$behavior_recency_utc", SqliteType.Text)
            Dim importance = command.Parameters.Add("$importance", SqliteType.Text)
            Dim scope = command.Parameters.Add("$scope", SqliteType.Text)
            Dim isEnabled = command.Parameters.Add("$is_enabled", SqliteType.Integer)
            Dim isPreferred = command.Parameters.Add("$is_preferred", SqliteType.Integer)
            Dim learnedTokensJson = command.Parameters.Add("$learned_tokens_json", SqliteType.Text)
            Dim embeddingBlob = command.Parameters.Add("$embedding_blob", SqliteType.Blob)
            Dim embeddingModel = command.Parameters.Add("$embedding_model", SqliteType.Text)
            Dim embeddingUpdatedAtUtc = command.Parameters.Add("$embedding_updated_at_utc", SqliteType.Text)
            Dim embeddingSourceSignature = command.Parameters.Add("$embedding_source_signature", SqliteType.Text)

            ' Null entries are skipped without writing a row.
            For Each entry In entries.Where(Function(item) item IsNot Nothing)
                category.Value = If(entry.Category, "")
                sourceId.Value = If(entry.SourceId, "")
                displayName.Value = If(entry.DisplayName, "")
                normalizedText.Value = If(entry.NormalizedText, "")
                retrievalText.Value = If(entry.RetrievalText, "")
                sourceSignature.Value = If(entry.SourceSignature, "")
                tokensJson.Value = SerializeList(entry.Tokens)
                synonymTokensJson.Value = SerializeList(entry.SynonymTokens)
                identifierTokensJson.Value = SerializeList(entry.IdentifierTokens)
                tableTokensJson.Value = SerializeList(entry.TableTokens)
                columnTokensJson.Value = SerializeList(entry.ColumnTokens)
                descriptionTokensJson.Value = SerializeList(entry.DescriptionTokens)
                dimensionTokensJson.Value = SerializeList(entry.DimensionTokens)
                measureTokensJson.Value = SerializeList(entry.MeasureTokens)
                dateTokensJson.Value = SerializeList(entry.DateTokens)
                groupingTokensJson.Value = SerializeList(entry.GroupingTokens)
                outputKindsJson.Value = SerializeList(entry.OutputKinds)
                sourceAffinityTokensJson.Value = SerializeList(entry.SourceAffinityTokens)
                behaviorUseCount.Value = entry.BehaviorUseCount
                behaviorRecencyUtc.Value = If(entry.BehaviorRecencyUtc.HasValue, CType(entry.BehaviorRecencyUtc.Value.ToUniversalTime().ToString("O", CultureInfo.InvariantCulture), Object), DBNull.Value)
                importance.Value = If(entry.Importance, "")
                scope.Value = If(entry.Scope, "")
                ' Booleans are stored as 1 or 0, which LoadEntries reads back as "not zero".
                isEnabled.Value = If(entry.IsEnabled, 1, 0)
                isPreferred.Value = If(entry.IsPreferred, 1, 0)
                learnedTokensJson.Value = SerializeList(entry.LearnedTokens)
                ' SerializeEmbedding returns Nothing for a null or empty embedding.
                Dim embeddingBytes = SerializeEmbedding(entry.Embedding)
                ' An empty embedding is stored as SQL NULL rather than a zero-length blob;
                ' LoadEntries turns either into an empty list.
                embeddingBlob.Value = If(embeddingBytes IsNot Nothing AndAlso embeddingBytes.Length > 0, CType(embeddingBytes, Object), DBNull.Value)
                embeddingModel.Value = If(entry.EmbeddingModel, "")
                embeddingUpdatedAtUtc.Value = If(entry.EmbeddingUpdatedAtUtc.HasValue, CType(entry.EmbeddingUpdatedAtUtc.Value.ToUniversalTime().ToString("O", CultureInfo.InvariantCulture), Object), DBNull.Value)
                embeddingSourceSignature.Value = If(entry.EmbeddingSourceSignature, "")
                command.ExecuteNonQuery()
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Checks sqlite_master for a table with the trimmed name. A null connection or blank name
    ''' returns False without querying.
    ''' </summary>
    Private Shared Function HasTable(connection As SqliteConnection, tableName As String) As Boolean
        If connection Is Nothing OrElse String.IsNullOrWhiteSpace(tableName) Then
            Return False
        End If

        Using command = connection.CreateCommand()
            command.CommandText = "SELECT COUNT(*) FROM sqlite_master WHERE type='table' AND name=$name;"
            ' The name is bound as a parameter here, unlike in HasColumn, because it is compared
            ' as a value rather than used as an identifier.
            command.Parameters.AddWithValue("$name", tableName.Trim())
            Return Convert.ToInt32(command.ExecuteScalar()) > 0
        End Using
    End Function

    Private Shared Function HasColumn(connection As SqliteConnection, tableName As String, columnName As String) As Boolean
        Using command = connection.CreateCommand()
            command.CommandText = $"PRAGMA table_info({tableName});"
            Using reader = command.ExecuteReader()
                While reader.Read()
                    If String.Equals(ReadNullableString(reader, 1), columnName, StringComparison.OrdinalIgnoreCase) Then
                        Return True
                    End If
                End While
            End Using
        End Using
        Return False
    End Function

    ''' <summary>
    ''' Reads the single header row for a hash, or returns Nothing when there is none. The hash is
    ''' the primary key, so LIMIT 1 never hides another row.
    ''' </summary>
    Private Shared Function LoadSchemaCatalogHeader(connection As SqliteConnection, discoveryHash As String) As ReportBuilderSchemaCatalog
        Using command = connection.CreateCommand()
            ' A NULL saved_at_utc becomes a Nothing LastRefreshedAtUtc; other NULL text fields
            ' become "" through ReadNullableString.
            command.CommandText = "SELECT connection_name, provider_name, provider_kind, schema_fingerprint, saved_at_utc FROM schema_catalogs WHERE discovery_sql_hash=$hash LIMIT 1;"
            command.Parameters.AddWithValue("$hash", discoveryHash)
            Using reader = command.ExecuteReader()
                If Not reader.Read() Then
                    Return Nothing
                End If

                ' The reader is still open when the object is built, and the Usings dispose it and
                ' the command on the way out.
                Return New ReportBuilderSchemaCatalog With {
                    .ConnectionName = ReadNullableString(reader, 0),
                    .ProviderName = ReadNullableString(reader, 1),
                    .ProviderKind = ReadNullableString(reader, 2),
                    .SchemaFingerprint = ReadNullableString(reader, 3),
                    .LastRefreshedAtUtc = If(reader.IsDBNull(4), CType(Nothing, DateTime?), ParseUtc(reader.GetString(4)))
                }
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the tables for one hash in saved order, with Columns left unset; LoadSchemaCatalog
    ''' fills Columns afterwards.
    ''' </summary>
    Private Shared Function LoadSchemaCatalogTables(connection As SqliteConnection, discoveryHash As String) As List(Of ReportBuilderSchemaTableMetadata)
        Dim results As New List(Of ReportBuilderSchemaTableMetadata)()
        Using command = connection.CreateCommand()
            ' order_index restores the order SaveSchemaCatalogTables wrote, and table_key only
            ' breaks ties, which a single save never produces.
            command.CommandText = "SELECT table_key, normalized_key, normalized_tail_key, aliases_json, description, metadata_source, metadata_confidence FROM schema_catalog_tables WHERE discovery_sql_hash=$hash ORDER BY order_index, table_key;"
            command.Parameters.AddWithValue("$hash", discoveryHash)
            Using reader = command.ExecuteReader()
                While reader.Read()
                    ' A NULL metadata_confidence loads as 0, and aliases_json goes through
                    ' DeserializeList.
                    results.Add(New ReportBuilderSchemaTableMetadata With {
                        .Key = ReadNullableString(reader, 0),
                        .NormalizedKey = ReadNullableString(reader, 1),
                        .NormalizedTailKey = ReadNullableString(reader, 2),
                        .Aliases = DeserializeList(Of String)(ReadNullableString(reader, 3)),
                        .Description = ReadNullableString(reader, 4),
                        .MetadataSource = ReadNullableString(reader, 5),
                        .MetadataConfidence = If(reader.IsDBNull(6), 0R, reader.GetDouble(6))
                    })
                End While
            End Using
        End Using
        Return results
    End Function

    ''' <summary>
    ''' Returns one table's columns in saved order. The SELECT adapts to older files that lack the
    ''' index-metadata columns, so this works on read-only connections where those columns were
    ''' never added.
    ''' </summary>
    Private Shared Function LoadSchemaCatalogColumns(connection As SqliteConnection, discoveryHash As String, tableKey As String) As List(Of ReportBuilderSchemaColumnMetadata)
        Dim results As New List(Of ReportBuilderSchemaColumnMetadata)()
        Using command = connection.CreateCommand()
            Dim isIndexedColumn = If(HasColumn(connection, "schema_catalog_columns", "is_indexed"), "is_indexed", "NULL")
            Dim isUniqueColumn = If(HasColumn(connection, "schema_catalog_columns", "is_unique"), "is_unique", "NULL")
            Dim indexNamesColumn = If(HasColumn(connection, "schema_catalog_columns", "index_names_json"), "index_names_json", "NULL")
            ' The key includes order_index, so a repeated column name under one table comes back
            ' as separate rows; ordering by order_index keeps them in saved order.
            command.CommandText = "SELECT column_name, table_tail_key, normalized_name, data_type, logical_type, description, is_primary_key, is_nullable, max_length, precision_value, scale_value, " & isIndexedColumn & ", " & isUniqueColumn & ", " & indexNamesColumn & " FROM schema_catalog_columns WHERE discovery_sql_hash=$hash AND table_key=$tableKey ORDER BY order_index, column_name;"
            command.Parameters.AddWithValue("$hash", discoveryHash)
            command.Parameters.AddWithValue("$tableKey", If(tableKey, ""))
            Using reader = command.ExecuteReader()
                While reader.Read()
                    ' TableKey comes from the argument, not the row, and a null key becomes ""
                    ' both in the query and on each column. A NULL logical_type becomes enum value
                    ' 0. is_nullable, is_indexed and is_unique keep NULL as Nothing instead of
                    ' False.
                    results.Add(New ReportBuilderSchemaColumnMetadata With {
                        .TableKey = If(tableKey, ""),
                        .Name = ReadNullableString(reader, 0),
                        .TableTailKey = ReadNullableString(reader, 1),
                        .NormalizedName = ReadNullableString(reader, 2),
                        .DataType = ReadNullableString(reader, 3),
                        .LogicalType = CType(If(reader.IsDBNull(4), 0, reader.GetInt32(4)), ReportBuilderLogicalTypeKind),
                        .Description = ReadNullableString(reader, 5),
                        .IsPrimaryKey = Not reader.IsDBNull(6) AndAlso reader.GetInt32(6) <> 0,
                        .IsNullable = ReadNullableBoolean(reader, 7),
                        .MaxLength = ReadNullableInteger(reader, 8),
                        .Precision = ReadNullableInteger(reader, 9),
                        .Scale = ReadNullableInteger(reader, 10),
                        .IsIndexed = ReadNullableBoolean(reader, 11),
                        .IsUnique = ReadNullableBoolean(reader, 12),
                        .IndexNames = DeserializeList(Of String)(ReadNullableString(reader, 13))
                    })
                End While
            End Using
        End Using
        Return results
    End Function

    ''' <summary>
    ''' Returns an empty list, not Nothing, when the relationships table is absent or has no rows
    ''' for this hash.
    ''' </summary>
    Private Shared Function LoadSchemaCatalogRelationships(connection As SqliteConnection, discoveryHash As String) As List(Of ReportBuilderSchemaRelationshipMetadata)
        Dim results As New List(Of ReportBuilderSchemaRelationshipMetadata)()
        ' LoadSchemaCatalog requires only three catalog tables; this check covers files without
        ' the fourth.
        If Not HasTable(connection, "schema_catalog_relationships") Then
            Return results
        End If

        Using command = connection.CreateCommand()
            ' Rows come back in save order. There is no tie-breaker because a single save gives
            ' each relationship a distinct order_index.
            command.CommandText = "SELECT from_table, from_column, to_table, to_column, relationship_type, source, confidence FROM schema_catalog_relationships WHERE discovery_sql_hash=$hash ORDER BY order_index;"
            command.Parameters.AddWithValue("$hash", discoveryHash)
            Using reader = command.ExecuteReader()
                While reader.Read()
                    results.Add(New ReportBuilderSchemaRelationshipMetadata With {
                        .FromTable = ReadNullableString(reader, 0),
                        .FromColumn = ReadNullableString(reader, 1),
                        .ToTable = ReadNullableString(reader, 2),
                        .ToColumn = ReadNullableString(reader, 3),
                        .RelationshipType = ReadNullableString(reader, 4),
                        .Source = ReadNullableString(reader, 5),
                        .Confidence = If(reader.IsDBNull(6), 0R, reader.GetDouble(6))
                    })
                End While
            End Using
        End Using
        Return results
    End Function

    ''' <summary>
    ''' Writes the header row, then tables with their columns, then relationships, all on the
    ''' caller's transaction. Null strings are stored as "".
    ''' </summary>
    Private Shared Sub SaveSchemaCatalogCore(connection As SqliteConnection,
                                             transaction As SqliteTransaction,
                                             discoverySql As String,
                                             catalog As ReportBuilderSchemaCatalog)
        ' Same trimmed hash as LoadSchemaCatalog computes, so a catalog saved here is found again
        ' by the same SQL text.
        Dim discoveryHash = ComputeHash(discoverySql)

        Using command = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandText = "INSERT INTO schema_catalogs (discovery_sql_hash, connection_name, provider_name, provider_kind, schema_fingerprint, saved_at_utc) VALUES ($hash, $connectionName, $providerName, $providerKind, $schemaFingerprint, $savedAtUtc);"
            command.Parameters.AddWithValue("$hash", discoveryHash)
            command.Parameters.AddWithValue("$connectionName", If(catalog.ConnectionName, ""))
            command.Parameters.AddWithValue("$providerName", If(catalog.ProviderName, ""))
            command.Parameters.AddWithValue("$providerKind", If(catalog.ProviderKind, ""))
            command.Parameters.AddWithValue("$schemaFingerprint", If(catalog.SchemaFingerprint, ""))
            ' When the catalog has no timestamp, the current UTC time is used, so saved_at_utc is
            ' always filled as its NOT NULL declaration requires.
            Dim lastRefreshedAtUtc = If(catalog.LastRefreshedAtUtc.HasValue, catalog.LastRefreshedAtUtc.Value.ToUniversalTime(), DateTime.UtcNow)
            ' Writes the stored value back into the caller's object, so after a save
            ' LastRefreshedAtUtc is in UTC and matches what a later load returns.
            catalog.LastRefreshedAtUtc = lastRefreshedAtUtc
            command.Parameters.AddWithValue("$savedAtUtc", lastRefreshedAtUtc.ToString("O", CultureInfo.InvariantCulture))
            command.ExecuteNonQuery()
        End Using

        ' Tables and relationships are saved independently; a null Tables or Relationships list
        ' simply writes no rows of that kind.
        SaveSchemaCatalogTables(connection, transaction, discoveryHash, catalog.Tables)
        SaveSchemaCatalogRelationships(connection, transaction, discoveryHash, catalog.Relationships)
    End Sub

    ''' <summary>
    ''' Inserts each table and, right after it, that table's columns, using two reusable commands on
    ''' the same transaction. Tables with a blank key and null tables are skipped. A duplicate table
    ''' key under one hash violates the primary key and aborts the save.
    ''' </summary>
    Private Shared Sub SaveSchemaCatalogTables(connection As SqliteConnection,
                                               transaction As SqliteTransaction,
                                               discoveryHash As String,
                                               tables As IEnumerable(Of ReportBuilderSchemaTableMetadata))
        ' A null sequence writes no tables and no columns; the header row is already written.
        If tables Is Nothing Then
            Return
        End If

        Using tableCommand = connection.CreateCommand()
            tableCommand.Transaction = transaction
            tableCommand.CommandText = "INSERT INTO schema_catalog_tables (discovery_sql_hash, table_key, normalized_key, normalized_tail_key, aliases_json, description, metadata_source, metadata_confidence, order_index) VALUES ($hash, $tableKey, $normalizedKey, $normalizedTailKey, $aliasesJson, $description, $metadataSource, $metadataConfidence, $orderIndex);"
            Dim hashParameter = tableCommand.Parameters.Add("$hash", SqliteType.Text)
            Dim tableKeyParameter = tableCommand.Parameters.Add("$tableKey", SqliteType.Text)
            Dim normalizedKeyParameter = tableCommand.Parameters.Add("$normalizedKey", SqliteType.Text)
            Dim normalizedTailKeyParameter = tableCommand.Parameters.Add("$normalizedTailKey", SqliteType.Text)
            Dim aliasesJsonParameter = tableCommand.Parameters.Add("$aliasesJson", SqliteType.Text)
            Dim descriptionParameter = tableCommand.Parameters.Add("$description", SqliteType.Text)
            Dim metadataSourceParameter = tableCommand.Parameters.Add("$metadataSource", SqliteType.Text)
            Dim metadataConfidenceParameter = tableCommand.Parameters.Add("$metadataConfidence", SqliteType.Real)
            Dim orderIndexParameter = tableCommand.Parameters.Add("$orderIndex", SqliteType.Integer)

            Using columnCommand = connection.CreateCommand()
                columnCommand.Transaction = transaction
                columnCommand.CommandText = "INSERT INTO schema_catalog_columns (discovery_sql_hash, table_key, column_name, table_tail_key, normalized_name, data_type, logical_type, description, is_primary_key, is_nullable, max_length, precision_value, scale_value, is_indexed, is_unique, index_names_json, order_index) VALUES ($hash, $tableKey, $columnName, $tableTailKey, $normalizedName, $dataType, $logicalType, $description, $isPrimaryKey, $isNullable, $maxLength, $precisionValue, $scaleValue, $isIndexed, $isUnique, $indexNamesJson, $orderIndex);"
                Dim columnHashParameter = columnCommand.Parameters.Add("$hash", SqliteType.Text)
                Dim columnTableKeyParameter = columnCommand.Parameters.Add("$tableKey", SqliteType.Text)
                Dim columnNameParameter = columnCommand.Parameters.Add("$columnName", SqliteType.Text)
                Dim tableTailKeyParameter = columnCommand.Parameters.Add("$tableTailKey", SqliteType.Text)
                Dim normalizedNameParameter = columnCommand.Parameters.Add("$normalizedName", SqliteType.Text)
                Dim dataTypeParameter = columnCommand.Parameters.Add("$dataType", SqliteType.Text)
                Dim logicalTypeParameter = columnCommand.Parameters.Add("$logicalType", SqliteType.Integer)
                Dim columnDescriptionParameter = columnCommand.Parameters.Add("$description", SqliteType.Text)
                Dim isPrimaryKeyParameter = columnCommand.Parameters.Add("$isPrimaryKey", SqliteType.Integer)
                Dim isNullableParameter = columnCommand.Parameters.Add("$isNullable", SqliteType.Integer)
                Dim maxLengthParameter = columnCommand.Parameters.Add("$maxLength", SqliteType.Integer)
                Dim precisionParameter = columnCommand.Parameters.Add("$precisionValue", SqliteType.Integer)
                Dim scaleParameter = columnCommand.Parameters.Add("$scaleValue", SqliteType.Integer)
                Dim isIndexedParameter = columnCommand.Parameters.Add("$isIndexed", SqliteType.Integer)
                Dim isUniqueParameter = columnCommand.Parameters.Add("$isUnique", SqliteType.Integer)
                Dim indexNamesJsonParameter = columnCommand.Parameters.Add("$indexNamesJson", SqliteType.Text)
                Dim columnOrderIndexParameter = columnCommand.Parameters.Add("$orderIndex", SqliteType.Integer)

                ' Counts only tables actually written. For [A, Nothing, "  ", B], A gets
                ' order_index 0 and B gets 1, so the stored indexes have no gaps.
                Dim indexValue As Integer = 0
                ' The same filter decides which tables get written at all, so a column's table_key
                ' always names a stored table row.
                For Each table In tables.Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.Key))
                    hashParameter.Value = discoveryHash
                    tableKeyParameter.Value = table.Key
                    normalizedKeyParameter.Value = If(table.NormalizedKey, "")
                    normalizedTailKeyParameter.Value = If(table.NormalizedTailKey, "")
                    aliasesJsonParameter.Value = SerializeList(table.Aliases)
                    descriptionParameter.Value = If(table.Description, "")
                    metadataSourceParameter.Value = If(table.MetadataSource, "")
                    metadataConfidenceParameter.Value = table.MetadataConfidence
                    ' Each table row is inserted before its columns, keeping the columns next to
                    ' their table in the write sequence.
                    orderIndexParameter.Value = indexValue
                    tableCommand.ExecuteNonQuery()

                    ' Column indexes restart at 0 for every table. Together with the key including
                    ' order_index, this lets one table hold a repeated column name.
                    Dim columnIndex As Integer = 0
                    ' A null Columns list counts as empty. Null columns and columns with a blank
                    ' Name are skipped and do not advance columnIndex.
                    For Each column In If(table.Columns, New List(Of ReportBuilderSchemaColumnMetadata)()).Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.Name))
                        columnHashParameter.Value = discoveryHash
                        columnTableKeyParameter.Value = table.Key
                        columnNameParameter.Value = column.Name
                        tableTailKeyParameter.Value = If(column.TableTailKey, "")
                        normalizedNameParameter.Value = If(column.NormalizedName, "")
                        dataTypeParameter.Value = If(column.DataType, "")
                        logicalTypeParameter.Value = CInt(column.LogicalType)
                        columnDescriptionParameter.Value = If(column.Description, "")
                        isPrimaryKeyParameter.Value = If(column.IsPrimaryKey, 1, 0)
                        isNullableParameter.Value = If(column.IsNullable.HasValue, CType(If(column.IsNullable.Value, 1, 0), Object), DBNull.Value)
                        maxLengthParameter.Value = If(column.MaxLength.HasValue, CType(column.MaxLength.Value, Object), DBNull.Value)
                        precisionParameter.Value = If(column.Precision.HasValue, CType(column.Precision.Value, Object), DBNull.Value)
                        scaleParameter.Value = If(column.Scale.HasValue, CType(column.Scale.Value, Object), DBNull.Value)
                        isIndexedParameter.Value = If(column.IsIndexed.HasValue, CType(If(column.IsIndexed.Value, 1, 0), Object), DBNull.Value)
                        isUniqueParameter.Value = If(column.IsUnique.HasValue, CType(If(column.IsUnique.Value, 1, 0), Object), DBNull.Value)
                        indexNamesJsonParameter.Value = SerializeList(column.IndexNames)
                        ' Counting from zero here is what LoadSchemaCatalogColumns sorts on to
                        ' restore the original column order.
                        columnOrderIndexParameter.Value = columnIndex
                        columnCommand.ExecuteNonQuery()
                        columnIndex += 1
                    Next

                    indexValue += 1
                Next
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Inserts non-null relationships in sequence. Null endpoint fields are stored as "". Two
    ''' relationships with the same hash, from and to table and column violate the primary key and
    ''' roll back the save.
    ''' </summary>
    Private Shared Sub SaveSchemaCatalogRelationships(connection As SqliteConnection,
                                                      transaction As SqliteTransaction,
                                                      discoveryHash As String,
                                                      relationships As IEnumerable(Of ReportBuilderSchemaRelationshipMetadata))
        If relationships Is Nothing Then
            Return
        End If

        Using command = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandText = "INSERT INTO schema_catalog_relationships (discovery_sql_hash, from_table, from_column, to_table, to_column, relationship_type, source, confidence, order_index) VALUES ($hash, $fromTable, $fromColumn, $toTable, $toColumn, $relationshipType, $source, $confidence, $orderIndex);"
            Dim hashParameter = command.Parameters.Add("$hash", SqliteType.Text)
            Dim fromTableParameter = command.Parameters.Add("$fromTable", SqliteType.Text)
            Dim fromColumnParameter = command.Parameters.Add("$fromColumn", SqliteType.Text)
            Dim toTableParameter = command.Parameters.Add("$toTable", SqliteType.Text)
            Dim toColumnParameter = command.Parameters.Add("$toColumn", SqliteType.Text)
            Dim relationshipTypeParameter = command.Parameters.Add("$relationshipType", SqliteType.Text)
            Dim sourceParameter = command.Parameters.Add("$source", SqliteType.Text)
            Dim confidenceParameter = command.Parameters.Add("$confidence", SqliteType.Real)
            Dim orderIndexParameter = command.Parameters.Add("$orderIndex", SqliteType.Integer)

            ' Increments only after a row is written, so skipped nulls leave no gap in
            ' order_index.
            Dim indexValue As Integer = 0
            ' There is no blank-field filter here, unlike for tables; a relationship with every
            ' endpoint null is still written with "" values.
            For Each relationship In relationships.Where(Function(item) item IsNot Nothing)
                hashParameter.Value = discoveryHash
                fromTableParameter.Value = If(relationship.FromTable, "")
                fromColumnParameter.Value = If(relationship.FromColumn, "")
                toTableParameter.Value = If(relationship.ToTable, "")
                toColumnParameter.Value = If(relationship.ToColumn, "")
                relationshipTypeParameter.Value = If(relationship.RelationshipType, "")
                sourceParameter.Value = If(relationship.Source, "")
                confidenceParameter.Value = relationship.Confidence
                orderIndexParameter.Value = indexValue
                command.ExecuteNonQuery()
                indexValue += 1
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Turns a sequence into a JSON array string with Newtonsoft.Json. A null sequence is written
    ''' as "[]" rather than "null".
    ''' </summary>
    Private Shared Function SerializeList(Of T)(values As IEnumerable(Of T)) As String
        ' Empty lists and null lists store the same text, so a load cannot tell them apart; both
        ' come back as empty lists.
        Return JsonConvert.SerializeObject(If(values, Enumerable.Empty(Of T)()))
    End Function

    ''' <summary>
    ''' Parses a JSON array into a List(Of T). Blank input returns a new empty list.
    ''' </summary>
    Private Shared Function DeserializeList(Of T)(json As String) As List(Of T)
        If String.IsNullOrWhiteSpace(json) Then
            Return New List(Of T)()
        End If

        ' Malformed JSON is caught and becomes an empty list, so one corrupt column never stops
        ' the whole load.
        Try
            Return JsonConvert.DeserializeObject(Of List(Of T))(json)
        Catch
            Return New List(Of T)()
        End Try
    End Function

    ''' <summary>
    ''' Packs the floats into a byte array, 4 bytes each, in the machine's native byte order because
    ''' Buffer.BlockCopy copies raw memory. Three floats give 12 bytes. A null or empty input
    ''' returns Nothing, which SaveEntries stores as SQL NULL.
    ''' </summary>
    Private Shared Function SerializeEmbedding(values As IEnumerable(Of Single)) As Byte()
        Dim array = If(values, Enumerable.Empty(Of Single)()).ToArray()
        If array.Length = 0 Then
            Return Nothing
        End If

        ' VB array bounds are inclusive, so the upper bound is length*4 - 1; for 3 floats that is
        ' bytes(11), 12 elements.
        Dim bytes(array.Length * 4 - 1) As Byte
        ' The count argument is in bytes, not elements, for both arrays.
        Buffer.BlockCopy(array, 0, bytes, 0, bytes.Length)
        Return bytes
    End Function

    ''' <summary>
    ''' Reverses SerializeEmbedding: each 4 bytes become one Single, so a 12-byte blob yields 3
    ''' values. Nothing or an empty array returns an empty list.
    ''' </summary>
    Private Shared Function DeserializeEmbedding(bytes As Byte()) As List(Of Single)
        If bytes Is Nothing OrElse bytes.Length = 0 Then
            Return New List(Of Single)()
        End If

        ' Integer division sizes the array: 12 \ 4 - 1 = 2, giving values(0) to values(2).
        Dim values(bytes.Length \ 4 - 1) As Single
        Buffer.BlockCopy(bytes, 0, values, 0, bytes.Length)
        Return values.ToList()
    End Function

    ''' <summary>
    ''' Returns "" for SQL NULL, so catalog string properties loaded through it are never Nothing.
    ''' </summary>
    Private Shared Function ReadNullableString(reader As SqliteDataReader, ordinal As Integer) As String
        If reader Is Nothing OrElse reader.IsDBNull(ordinal) Then
            Return ""
        End If
        Return reader.GetString(ordinal)
    End Function

    ''' <summary>
    ''' Keeps SQL NULL as Nothing so an unknown length, precision or scale is not confused with 0.
    ''' </summary>
    Private Shared Function ReadNullableInteger(reader As SqliteDataReader, ordinal As Integer) As Integer?
        If reader Is Nothing OrElse reader.IsDBNull(ordinal) Then
            Return Nothing
        End If
        Return reader.GetInt32(ordinal)
    End Function

    ''' <summary>
    ''' Any non-zero integer reads as True, and SQL NULL stays Nothing, meaning unknown.
    ''' </summary>
    Private Shared Function ReadNullableBoolean(reader As SqliteDataReader, ordinal As Integer) As Boolean?
        If reader Is Nothing OrElse reader.IsDBNull(ordinal) Then
            Return Nothing
        End If
        Return reader.GetInt32(ordinal) <> 0
    End Function

    ''' <summary>
    ''' Hashes the trimmed UTF-8 text of the value with SHA-256; a null value is hashed as an empty
    ''' string. Save and load both call this, so they agree on the catalog key.
    ''' </summary>
    Private Shared Function ComputeHash(value As String) As String
        Using sha As SHA256 = SHA256.Create()
            ' Trimming happens before encoding, so leading and trailing whitespace never changes
            ' the key.
            Dim bytes = sha.ComputeHash(Encoding.UTF8.GetBytes((If(value, "")).Trim()))
            ' The digest bytes go through Net48.ToHexString and are lowercased, so stored keys
            ' come out the same whatever case that helper returns.
            Return Net48.ToHexString(bytes).ToLowerInvariant()
        End Using
    End Function

    ''' <summary>
    ''' Returns "" both for a missing key and for a null stored value, so callers cannot tell the
    ''' two apart.
    ''' </summary>
    Private Shared Function ReadString(metadata As IDictionary(Of String, String), key As String) As String
        Dim value As String = Nothing
        If metadata IsNot Nothing AndAlso metadata.TryGetValue(key, value) Then
            Return If(value, "")
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Parses with the invariant culture, the culture SaveMetadata writes with. "7" gives 7, while
    ''' "", "abc" or an overflowing number returns defaultValue.
    ''' </summary>
    Private Shared Function ReadInteger(metadata As IDictionary(Of String, String), key As String, defaultValue As Integer) As Integer
        Dim parsed As Integer
        If Integer.TryParse(ReadString(metadata, key), NumberStyles.Integer, CultureInfo.InvariantCulture, parsed) Then
            Return parsed
        End If
        Return defaultValue
    End Function

    ''' <summary>
    ''' Only a blank or missing value returns defaultValue. A non-blank value that cannot be parsed
    ''' goes to ParseUtc and comes back as the current UTC time, not as defaultValue.
    ''' </summary>
    Private Shared Function ReadDate(metadata As IDictionary(Of String, String), key As String, defaultValue As DateTime) As DateTime
        Dim rawValue = ReadString(metadata, key)
        ' Whitespace-only text counts as missing here, since ReadString returns it unchanged.
        If String.IsNullOrWhiteSpace(rawValue) Then
            Return defaultValue
        End If
        ' ParseUtc does the parsing and the conversion to UTC.
        Return ParseUtc(rawValue)
    End Function

    ''' <summary>
    ''' Parses text into a UTC DateTime. Text that cannot be parsed gives the current UTC time
    ''' instead of an error, so callers never see an exception for a bad timestamp.
    ''' </summary>
    Private Shared Function ParseUtc(value As String) As DateTime
        Dim parsed As DateTime
        ' RoundtripKind keeps the kind recorded in the text. The "O" strings this class writes end
        ' in Z and parse as UTC, so ToUniversalTime leaves them unchanged. Text without an offset
        ' parses as Unspecified, and ToUniversalTime treats that as local time.
        If DateTime.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, parsed) Then
            Return parsed.ToUniversalTime()
        End If
        ' Every caller gets the same fallback, so a corrupt timestamp looks like a value written
        ' just now.
        Return DateTime.UtcNow
    End Function
End Class
