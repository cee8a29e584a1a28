' Stores and reloads one MCP discovery snapshot per connection in a single-row SQLite sidecar
' database. Save takes a lock on the sidecar path. It updates an existing file in place inside one
' transaction that reads the row back before committing, and builds a missing file at a staged
' path handed over by PublishNewSidecar. Load prefers the profile sidecar and falls back to the
' legacy location. Migrate copies a legacy file into the profile location once, using the SQLite
' backup API. Every read checks that the stored connection id matches the requested one.
Option Compare Text

Imports Microsoft.Data.Sqlite
Imports System.IO
Imports System.Text.Json

''' <summary>
''' Owns the MCP database catalog sidecar.
''' </summary>
Friend Module VdmMcpSchemaCache
    Private Function CachePath(ByVal root As String, ByVal id As String) As String
        Return CheckedPath(VdmMcpKnowledgeService.ProfileSidecarPath(root, id, "mcp-schema.db"))
    End Function

    Private Function LegacyCachePath(ByVal root As String, ByVal id As String) As String
        Return CheckedPath(VdmMcpKnowledgeService.LegacySidecarPath(root, id, "mcp-schema.db"))
    End Function

    ''' <summary>
    ''' Checks the database file together with SQLite's journal, WAL and shared-memory companions,
    ''' so every file SQLite may create beside the database passes CheckPaths.
    ''' </summary>
    Private Function CheckedPath(ByVal path As String) As String
        For Each p In {path, path & "-journal", path & "-wal", path & "-shm"}
            VdmMcpKnowledgeService.CheckPaths(p)
        Next

        Return path
    End Function

    ''' <summary>
    ''' Returns without work when the profile sidecar already exists or there is no legacy file to
    ''' copy.
    ''' </summary>
    Friend Sub Migrate(ByVal root As String, ByVal id As String)
        Dim path = CachePath(root, id)
        If File.Exists(path) Then
            Return
        End If

        Dim legacyPath = LegacyCachePath(root, id)
        If Not File.Exists(legacyPath) Then
            Return
        End If

        Using ConnectionKnowledgeProfilePersistence.Acquire(path)
            ' Checked again under the lock because another caller may have created the sidecar
            ' between the first check and acquiring the lock.
            If File.Exists(path) Then
                Return
            End If

            Using source = Open(legacyPath, SqliteOpenMode.ReadOnly)
                ' The copy is written to the staged path supplied by PublishNewSidecar, not to the
                ' final path; an exception thrown inside the lambda aborts the copy.
                VdmMcpKnowledgeService.PublishNewSidecar(path, Sub(staged)
                                                                   Using target = Open(staged, SqliteOpenMode.ReadWriteCreate)
                                                                       source.BackupDatabase(target)
                                                                       Using finish = target.CreateCommand()
                                                                           finish.CommandText = "PRAGMA journal_mode=DELETE"
                                                                           If Not String.Equals(TryCast(finish.ExecuteScalar(), String), "delete", StringComparison.OrdinalIgnoreCase) Then
                                                                               Throw New InvalidDataException("The MCP schema copy could not be finalized.")
                                                                           End If
                                                                       End Using
                                                                   End Using

                                                                   ' Passing "unknown" skips the provider check in
                                                                   ' ReadCache. A Nothing result here means the legacy
                                                                   ' database has no row, so an empty catalog is never
                                                                   ' migrated.
                                                                   If ReadCache(staged, id, "unknown") Is Nothing Then
                                                                       Throw New InvalidDataException("The existing MCP schema catalog is empty.")
                                                                   End If
                                                               End Sub)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Pooling is off so that disposing the connection closes the file itself instead of keeping it
    ''' open in a pool.
    ''' </summary>
    Private Function Open(ByVal path As String, ByVal mode As SqliteOpenMode) As SqliteConnection
        Dim builder As New SqliteConnectionStringBuilder With {
            .DataSource = path,
            .Mode = mode,
            .Pooling = False
        }
        Dim connection As New SqliteConnection(builder.ToString())
        connection.Open()
        Return connection
    End Function

    ''' <summary>
    ''' verify runs inside WriteCache before the commit. For a new sidecar it runs a second time
    ''' after the staged file is fully written.
    ''' </summary>
    Friend Sub Save(ByVal root As String, ByVal snapshot As VdmMcpConnectionSnapshot, ByVal verify As Action)
        Dim path = CachePath(root, snapshot.ConnectionId)
        Using ConnectionKnowledgeProfilePersistence.Acquire(path)
            If File.Exists(path) Then
                WriteCache(path, snapshot, verify)
            Else
                VdmMcpKnowledgeService.PublishNewSidecar(path, Sub(staged)
                                                                   WriteCache(staged, snapshot, verify)
                                                                   verify()
                                                               End Sub)
            End If
        End Using
    End Sub

    Private Sub WriteCache(ByVal path As String, ByVal snapshot As VdmMcpConnectionSnapshot, ByVal verify As Action)
        Using connection = Open(path, SqliteOpenMode.ReadWriteCreate)
            Using transaction = connection.BeginTransaction()
                Using command = connection.CreateCommand()
                    command.Transaction = transaction
                    ' CHECK(id=1) limits the table to a single row, which every query here
                    ' addresses by id 1.
                    command.CommandText = "CREATE TABLE IF NOT EXISTS discovery(id INTEGER PRIMARY KEY CHECK(id=1), snapshot TEXT NOT NULL, catalog TEXT)"
                    command.ExecuteNonQuery()
                    command.CommandText = "SELECT snapshot FROM discovery WHERE id=1"
                    Dim existing = TryCast(command.ExecuteScalar(), String)
                    ' ReadSnapshot throws if the existing row belongs to another connection. The
                    ' transaction is then never committed, so the row is left untouched.
                    If existing IsNot Nothing Then
                        ReadSnapshot(existing, snapshot.ConnectionId)
                    End If

                    command.CommandText = "INSERT OR REPLACE INTO discovery(id,snapshot,catalog) VALUES(1,$snapshot,$catalog)"
                    ' When a catalog is present, Objects is left out of the stored snapshot,
                    ' because ReadCache rebuilds it from the catalog.
                    Dim metadata As New VdmMcpConnectionSnapshot() With {
                        .ConnectionId = snapshot.ConnectionId,
                        .ProviderType = snapshot.ProviderType,
                        .StateAtCapture = snapshot.StateAtCapture,
                        .CapturedAtUtc = snapshot.CapturedAtUtc,
                        .SchemaRefreshedAtUtc = snapshot.SchemaRefreshedAtUtc,
                        .Source = snapshot.Source,
                        .MetadataWarnings = snapshot.MetadataWarnings
                    }
                    If snapshot.DiscoveryCatalog Is Nothing Then
                        metadata.Objects = snapshot.Objects
                    End If

                    Dim snapshotText = JsonSerializer.Serialize(metadata)
                    Dim catalogText = If(snapshot.DiscoveryCatalog Is Nothing, Nothing, JsonSerializer.Serialize(snapshot.DiscoveryCatalog))
                    command.Parameters.AddWithValue("$snapshot", snapshotText)
                    ' A missing catalog is stored as SQL NULL, which ReadCache tests with
                    ' IsDBNull.
                    command.Parameters.AddWithValue("$catalog", If(catalogText Is Nothing, CObj(DBNull.Value), catalogText))
                    command.ExecuteNonQuery()
                    ' verify runs before the commit, so an exception it throws discards the write.
                    verify()
                    command.CommandText = "SELECT snapshot,catalog FROM discovery WHERE id=1"

                    Using reader = command.ExecuteReader()
                        ' Under Option Compare Text, these string comparisons ignore case.
                        If Not reader.Read() OrElse
                           reader.GetString(0) <> snapshotText OrElse
                           If(If(reader.IsDBNull(1), Nothing, reader.GetString(1)), Nothing) <> catalogText Then
                            Throw New InvalidDataException("The MCP schema catalog failed read-back verification.")
                        End If
                    End Using

                    ' The commit is reached only after the read-back matches. Any earlier
                    ' exception disposes the transaction without committing it.
                    transaction.Commit()
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns Nothing when neither the profile sidecar nor the legacy file exists.
    ''' </summary>
    Friend Function Load(ByVal root As String, ByVal id As String, ByVal runtimeProvider As String) As VdmMcpConnectionSnapshot
        Dim path = CachePath(root, id)
        If Not File.Exists(path) Then
            path = LegacyCachePath(root, id)
        End If

        Return If(File.Exists(path), ReadCache(path, id, runtimeProvider), Nothing)
    End Function

    Private Function ReadCache(ByVal path As String, ByVal id As String, ByVal runtimeProvider As String) As VdmMcpConnectionSnapshot
        Using connection = Open(path, SqliteOpenMode.ReadOnly)
            Using command = connection.CreateCommand()
                command.CommandText = "SELECT snapshot,catalog FROM discovery WHERE id=1"
                Using reader = command.ExecuteReader()
                    ' A database with the table but no row yields Nothing rather than an error.
                    If Not reader.Read() Then
                        Return Nothing
                    End If

                    Dim snapshot = ReadSnapshot(reader.GetString(0), id)
                    ' A provider mismatch yields Nothing (a cache miss) rather than an exception.
                    ' Under Option Compare Text, a stored "Sqlite" matches a runtime value of
                    ' "sqlite".
                    If runtimeProvider <> "unknown" AndAlso snapshot.ProviderType <> runtimeProvider Then
                        Return Nothing
                    End If

                    If Not reader.IsDBNull(1) Then
                        Dim catalog = JsonSerializer.Deserialize(Of ReportBuilderSchemaCatalog)(reader.GetString(1))
                        ' A catalog stored for another connection is treated as corrupt data and
                        ' throws, unlike a provider mismatch, which is a plain cache miss.
                        If Not String.Equals(catalog.ConnectionName, id, StringComparison.OrdinalIgnoreCase) Then
                            Throw New InvalidDataException("MCP discovery catalog profile mismatch.")
                        End If

                        snapshot.DiscoveryCatalog = catalog
                        ' The object list is always rebuilt from the catalog when one is stored,
                        ' which replaces anything deserialized into Objects.
                        snapshot.Objects = VdmMcpSnapshotBuilder.CatalogObjects(catalog, True)
                    End If

                    Return snapshot
                End Using
            End Using
        End Using
    End Function

    Private Function ReadSnapshot(ByVal json As String, ByVal id As String) As VdmMcpConnectionSnapshot
        Dim snapshot = JsonSerializer.Deserialize(Of VdmMcpConnectionSnapshot)(json)
        ' A JSON text that deserializes to null is rejected the same way as a row whose connection
        ' id differs, ignoring case.
        If snapshot Is Nothing OrElse Not String.Equals(snapshot.ConnectionId, id, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("MCP discovery cache profile mismatch.")
        End If

        Return snapshot
    End Function
End Module
