' Manages a connection's knowledge profiles on disk: a native profile JSON file, an MCP-owned
' sidecar beside it, and an older hash-named sidecar that is migrated forward. Every path is built
' from the configured knowledge root and checked for reparse points along each ancestor. Files are
' read with a size limit and parsed strictly, and each one gets a hash revision. Reads and
' migrations take persistence locks on the native path first, then on the owned path. Edits to a
' category collection are checked for required fields, enabled state and collisions, using the
' store's own upsert rules. Option Compare Text makes the `=`, `<>` and `Select Case` string tests
' in this file case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Text
Imports ModelContextProtocol
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Friend NotInheritable Class VdmMcpKnowledgeService

    ''' <summary>
    ''' Returns the fields that an item in this category must carry. Example reports need
    ''' UserRequest only when the item is being created, so an update may leave it out. An unknown
    ''' category gets an empty array, which means nothing is required.
    ''' </summary>
    Private Shared Function RequiredFields(category As String, creating As Boolean) As String()
        Select Case category
            Case "join_rules" : Return {"FromTable", "FromColumn", "ToTable", "ToColumn"}
            Case "schema_vocabulary" : Return {"Term"}
            Case "memories" : Return {"Content"}
            Case "example_reports" : Return If(creating, {"Name", "UserRequest", "SqlTemplate"}, {"Name", "SqlTemplate"})
            Case Else : Return Array.Empty(Of String)()
        End Select
    End Function

    ''' <summary>
    ''' Join rules and vocabulary keep a boolean flag. Successful queries and repair lessons mark a
    ''' disabled entry with a timestamp and a reason, and enabling clears both. A join or vocabulary
    ''' item whose QuarantinedAtUtc has text cannot be re-enabled here.
    ''' </summary>
    Private Shared Sub SetEnabled(item As JObject, category As String, enabled As Boolean)
        Select Case category
            Case "join_rules", "schema_vocabulary"
                If enabled AndAlso HasText(item("QuarantinedAtUtc")) Then Throw New McpException("A quarantined join requires native Knowledge Center validation before reactivation.")
                item("IsEnabled") = enabled
            Case "successful_queries", "repair_lessons"
                item("DisabledAtUtc") = If(enabled, JValue.CreateNull(), New JValue(DateTime.UtcNow.ToString("O")))
                item("DisabledReason") = If(enabled, String.Empty, "Disabled through MCP by explicit user request.")
            Case Else : Throw New McpException("This category has no native enabled state.")
        End Select
    End Sub

    ''' <summary>
    ''' Returns the live JArray held inside the profile, so changes to it change the profile. A
    ''' missing or null property is first replaced by an empty array. Every entry must be an object
    ''' with a non-blank string Id, and Ids must be unique ignoring case, so "a1" beside "A1"
    ''' throws.
    ''' </summary>
    Private Shared Function Collection(profile As JObject, category As String) As JArray
        Dim propertyName = Collections(category)
        If profile(propertyName) Is Nothing OrElse profile(propertyName).Type = JTokenType.Null Then profile(propertyName) = New JArray()
        Dim items = TryCast(profile(propertyName), JArray)
        If items Is Nothing Then Throw New McpException("Unsupported native collection layout.")
        Dim ids As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each entry In items
            Dim item = TryCast(entry, JObject)
            If item Is Nothing OrElse Not HasText(item("Id")) OrElse Not ids.Add(CStr(item("Id"))) Then
                Throw New McpException("Legacy or duplicate knowledge identifiers require native Knowledge Center handling.")
            End If
        Next
        Return items
    End Function

    ''' <summary>
    ''' LINQ Contains uses default string equality, so this test is case-sensitive, unlike the
    ''' Select Case tests in this file.
    ''' </summary>
    Private Shared Function CanCreate(category As String) As Boolean
        Return New String() {"join_rules", "schema_vocabulary", "example_reports", "memories"}.Contains(category)
    End Function

    ''' <summary>
    ''' Copies every other entry (the item is excluded by reference), lets the store's upsert merge
    ''' the item into that copy, and compares counts. This only passes when the item is already in
    ''' items. Example: 5 items including the edited one gives a copy of 4. An upsert that appends
    ''' brings it back to 5, which passes. An upsert that folds the item into an existing entry
    ''' leaves 4, which throws.
    ''' </summary>
    Private Shared Sub RejectNativeCollision(items As JArray, item As JObject, category As String)
        Dim proposed As Object = New JArray(items.OfType(Of JObject)().Where(Function(value) Not ReferenceEquals(value, item)).
            Select(Function(value) value.DeepClone()))
        Dim count As Integer
        Select Case category
            Case "join_rules"
                Dim entries = DirectCast(proposed, JToken).ToObject(Of List(Of KnowledgeJoinRule))()
                ConnectionKnowledgeStore.UpsertJoinRule(entries, item.ToObject(Of KnowledgeJoinRule)())
                count = entries.Count
            Case "schema_vocabulary"
                ' The count includes the item being saved, so 500 entries pass and a 501st is
                ' refused.
                If items.Count > 500 Then
                    Throw New McpException("Native vocabulary capacity is reached. Review existing entries in Knowledge Center first.")
                End If
                Dim entries = DirectCast(proposed, JToken).ToObject(Of List(Of KnowledgeSchemaVocabularyEntry))()
                ConnectionKnowledgeStore.UpsertSchemaVocabularyEntry(entries, item.ToObject(Of KnowledgeSchemaVocabularyEntry)())
                count = entries.Count
            Case "example_reports"
                Dim entries = DirectCast(proposed, JToken).ToObject(Of List(Of KnowledgeExampleReport))()
                ConnectionKnowledgeStore.UpsertExampleReport(entries, item.ToObject(Of KnowledgeExampleReport)())
                count = entries.Count
            Case "memories"
                ' Same rule as for vocabulary, with a limit of 200 memories.
                If items.Count > 200 Then
                    Throw New McpException("Native profile-memory capacity is reached. Review existing entries in Knowledge Center first.")
                End If
                Dim entries = DirectCast(proposed, JToken).ToObject(Of List(Of KnowledgeUserMemory))()
                ConnectionKnowledgeStore.UpsertUserMemory(entries, item.ToObject(Of KnowledgeUserMemory)())
                count = entries.Count
            ' Other categories have no native upsert to compare with, so they skip the collision
            ' check.
            Case Else : Return
        End Select

        If count <> items.Count Then
            Throw New McpException("This edit duplicates another native knowledge entry. Refresh and edit the existing entry instead; nothing was saved.")
        End If
    End Sub

    ''' <summary>
    ''' True when either XML field has text, or when any of the three design collections is present
    ''' and not null according to IsNullValue.
    ''' </summary>
    Private Shared Function HasNativeDesign(item As JObject) As Boolean
        Return HasText(item("FinishedReportXml")) OrElse HasText(item("VisualizeXml")) OrElse
               {"Parameters", "VariableFilters", "EmbeddedExpressions"}.Any(Function(name) Not IsNullValue(item(name)))
    End Function

    Private Function ResolvePath(connectionId As String) As String
        Return NativeKnowledgePath(configuration.KnowledgeRoot, connectionId)
    End Function

    ''' <summary>
    ''' The root must be fully qualified. The connection id is sanitized into a single folder name.
    ''' ".", ".." and names ending in a dot are refused, because Windows trims trailing dots and
    ''' such names would point at a parent or at another folder. A sanitized name F gives
    ''' root\F\F.knowledge.json.
    ''' </summary>
    Private Shared Function NativeKnowledgePath(root As String, connectionId As String) As String
        If Not Net48.IsPathFullyQualified(If(root, String.Empty)) Then Throw New McpException("No captured knowledge directory is available. Restart MCP sharing.")
        Dim folder = ConnectionKnowledgeStore.SanitizePathSegment(connectionId)
        If folder = "." OrElse folder = ".." OrElse folder.EndsWith(".", StringComparison.Ordinal) Then Throw New McpException("Unsupported knowledge profile path.")
        Return Path.Combine(root, folder, folder & ".knowledge.json")
    End Function

    ''' <summary>
    ''' Keeps only the schema and joins parts of the detailed settings.
    ''' </summary>
    Friend Function ReadDiscoverySettings(connectionId As String) As (Schema As String, Joins As String)
        Dim settings = ReadDiscoverySettingsDetail(connectionId)
        Return (settings.Schema, settings.Joins)
    End Function

    ''' <summary>
    ''' Walks from the full path up through each parent until GetDirectoryName returns Nothing at
    ''' the root. It throws if any existing component is a reparse point, such as a symbolic link or
    ''' junction. Components that do not exist yet are skipped, so a path that is still to be
    ''' created passes.
    ''' </summary>
    Friend Shared Sub CheckPaths(filePath As String)
        Dim current = Path.GetFullPath(filePath)
        While Not String.IsNullOrEmpty(current)
            If (File.Exists(current) OrElse Directory.Exists(current)) AndAlso
               (File.GetAttributes(current) And FileAttributes.ReparsePoint) <> 0 Then
                Throw New McpException("Linked knowledge paths are unsupported.")
            End If

            current = Path.GetDirectoryName(current)
        End While
    End Sub

    Private Shared Function ReadBytes(filePath As String) As Byte()
        Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
            ' 16777216 bytes is 16 MiB. The length is checked before anything is copied.
            If stream.Length > 16777216L Then Throw New McpException("The knowledge profile exceeds the supported size.")
            Using buffer As New MemoryStream()
                stream.CopyTo(buffer)
                Return buffer.ToArray()
            End Using
        End Using
    End Function

    Private Shared Function Parse(bytes() As Byte) As JObject
        ' The decoder throws on invalid UTF-8, and a leading byte-order mark is removed after
        ' decoding. Dates stay plain strings, nesting is limited to 64 levels, and duplicate
        ' property names cause an error.
        Using reader As New JsonTextReader(New StringReader(New UTF8Encoding(False, True).GetString(bytes).TrimStart(ChrW(&HFEFF))))
            reader.DateParseHandling = DateParseHandling.None
            reader.MaxDepth = 64
            Dim profile = JObject.Load(reader, New JsonLoadSettings() With {.DuplicatePropertyNameHandling = DuplicatePropertyNameHandling.Error})
            ' Any token read after the root object means the file holds more than one JSON value.
            If reader.Read() Then Throw New McpException("Unsupported trailing profile content.")
            Return profile
        End Using
    End Function

    ''' <summary>
    ''' The hex digest serves both as a file revision and as the legacy sidecar file name.
    ''' </summary>
    Private Shared Function Hash(bytes() As Byte) As String
        Return Net48.ToHexString(Net48.HashData(bytes))
    End Function

    ''' <summary>
    ''' Only string tokens count, so a number, null or whitespace-only string gives False.
    ''' </summary>
    Private Shared Function HasText(value As JToken) As Boolean
        Return value IsNot Nothing AndAlso value.Type = JTokenType.String AndAlso Not String.IsNullOrWhiteSpace(CType(value, String))
    End Function

    Private Function ResolveOwnedPath(connectionId As String) As String
        Return OwnedKnowledgePath(configuration.KnowledgeRoot, connectionId)
    End Function

    Private Shared Function OwnedKnowledgePath(root As String, connectionId As String) As String
        Return ProfileSidecarPath(root, connectionId, "mcp.json")
    End Function

    ''' <summary>
    ''' The sidecar sits in the native profile folder. Its name is the raw connection id unless the
    ''' id contains % or an invalid file-name character; then it is percent-escaped. Example: "a/b"
    ''' becomes a%2Fb.knowledge.mcp.json. Because % also triggers escaping, a raw id "a%2Fb" becomes
    ''' a%252Fb and does not collide with it.
    ''' </summary>
    Friend Shared Function ProfileSidecarPath(root As String, connectionId As String, extension As String) As String
        Dim nativeFolder = Path.GetDirectoryName(NativeKnowledgePath(root, connectionId))
        Dim ownedFolder = If(connectionId.Contains("%"c) OrElse connectionId.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0,
                             Uri.EscapeDataString(connectionId), connectionId)
        Return Path.Combine(nativeFolder, ownedFolder & ".knowledge." & extension)
    End Function

    ''' <summary>
    ''' The id is upper-cased before hashing, so ids that differ only in case share one legacy file
    ''' under root\MCP.
    ''' </summary>
    Friend Shared Function LegacySidecarPath(root As String, connectionId As String, extension As String) As String
        Dim fileName = Hash(Encoding.UTF8.GetBytes(connectionId.ToUpperInvariant()))
        Return Path.Combine(root, "MCP", fileName & "." & extension)
    End Function

    ''' <summary>
    ''' Uses the preferred sidecar if it exists, otherwise the legacy location, which may be missing
    ''' too. ReadKnowledgeSource handles a missing file.
    ''' </summary>
    Private Shared Function ReadOwnedKnowledgePath(root As String, connectionId As String, preferred As String) As String
        CheckPaths(preferred)
        If Not File.Exists(preferred) Then Return LegacySidecarPath(root, connectionId, "mcp-knowledge.json")
        Return preferred
    End Function

    ''' <summary>
    ''' The first check, made without locks, skips the common case cheaply. It is repeated under the
    ''' locks because another caller may have migrated in between. The locks are taken in the same
    ''' native-then-owned order as LoadAt.
    ''' </summary>
    Friend Shared Sub MigrateOwnedKnowledge(root As String, connectionId As String)
        Dim nativePath = NativeKnowledgePath(root, connectionId)
        Dim ownedPath = OwnedKnowledgePath(root, connectionId)
        Dim legacyPath = LegacySidecarPath(root, connectionId, "mcp-knowledge.json")
        If File.Exists(ownedPath) OrElse Not File.Exists(legacyPath) Then Return
        Using ConnectionKnowledgeProfilePersistence.Acquire(nativePath)
            Using ConnectionKnowledgeProfilePersistence.Acquire(ownedPath)
                CheckPaths(ownedPath)
                CheckPaths(legacyPath)
                If File.Exists(ownedPath) OrElse Not File.Exists(legacyPath) Then Return
                ' Throws if the legacy file does not parse or names another connection, so nothing
                ' is copied in that case.
                ReadKnowledgeSource(legacyPath, connectionId)

                CheckPaths(ownedPath & ".bak")
                CheckPaths(legacyPath & ".bak")
                ' The backup is published before the main sidecar. The main file, whose existence
                ' marks the migration as done, therefore appears last. The legacy files are left
                ' in place.
                If File.Exists(legacyPath & ".bak") AndAlso Not File.Exists(ownedPath & ".bak") Then
                    PublishNewSidecar(ownedPath & ".bak",
                        Sub(temporaryPath) File.Copy(legacyPath & ".bak", temporaryPath, False))
                End If

                PublishNewSidecar(ownedPath,
                    Sub(temporaryPath) File.Copy(legacyPath, temporaryPath, False))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The stage callback writes a uniquely named temporary file in the target folder. File.Move
    ''' does not overwrite, so an existing file at the target makes the move fail rather than be
    ''' replaced. The Finally block removes the temporary file whenever staging or the move fails.
    ''' </summary>
    Friend Shared Sub PublishNewSidecar(path As String, stage As Action(Of String))
        Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        CheckPaths(path)
        Dim temporaryPath = path & "." & Guid.NewGuid().ToString("N") & ".tmp"
        Try
            stage(temporaryPath)
            File.Move(temporaryPath, path)
        Finally
            If File.Exists(temporaryPath) Then File.Delete(temporaryPath)
        End Try
    End Sub

    Private Function LoadCombined(connectionId As String) As VdmMcpKnowledgeSources
        Return LoadAt(configuration.KnowledgeRoot, connectionId)
    End Function

    ''' <summary>
    ''' Reads both documents under both locks. A file that is absent yields the revision "missing".
    ''' </summary>
    Friend Shared Function LoadAt(root As String, connectionId As String) As VdmMcpKnowledgeSources
        Dim nativePath = NativeKnowledgePath(root, connectionId)
        Dim ownedPath = OwnedKnowledgePath(root, connectionId)
        Using ConnectionKnowledgeProfilePersistence.Acquire(nativePath)
            Using ConnectionKnowledgeProfilePersistence.Acquire(ownedPath)
                Dim native = ReadKnowledgeSource(nativePath, connectionId, allowUnnamedNative:=True)
                Dim owned = ReadKnowledgeSource(ReadOwnedKnowledgePath(root, connectionId, ownedPath), connectionId)
                Return New VdmMcpKnowledgeSources(native.Profile, owned.Profile, native.Revision, owned.Revision)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' A missing file returns a stub profile that holds only ConnectionName, together with the
    ''' revision "missing". A file that exists is hashed from the exact bytes that were parsed.
    ''' </summary>
    Private Shared Function ReadKnowledgeSource(filePath As String, connectionId As String, Optional allowUnnamedNative As Boolean = False) As (Profile As JObject, Revision As String)
        CheckPaths(filePath)
        If Not File.Exists(filePath) Then Return (New JObject(New JProperty("ConnectionName", connectionId)), "missing")
        Dim bytes = ReadBytes(filePath)
        Dim profile = Parse(bytes)
        ' Native writers may blank the name while writing. Keep that recoverable, but
        ' never roam to another connection that merely sanitizes to the same path.
        Dim storedConnectionName = CStr(profile("ConnectionName"))
        ' Example: a native file with a blank name, loaded for "Sales", passes only if sanitizing
        ' "Sales" leaves it unchanged. If sanitizing changes the id, other ids could share the
        ' folder, so the file is refused. Owned sidecars never accept a mismatched name.
        If Not String.Equals(storedConnectionName, connectionId, StringComparison.OrdinalIgnoreCase) AndAlso
           (Not allowUnnamedNative OrElse Not String.IsNullOrWhiteSpace(storedConnectionName) OrElse
            connectionId <> ConnectionKnowledgeStore.SanitizePathSegment(connectionId)) Then
            Throw New McpException("Saved knowledge belongs to a different connection.")
        End If
        Return (profile, Hash(bytes))
    End Function

    ''' <summary>
    ''' Holds both locks while access is checked and the sources are loaded. The schema fingerprint
    ''' is empty when no catalog is found.
    ''' </summary>
    Friend Function CaptureQueryFeedbackContext(connectionId As String, providerKind As String, verify As Action,
                                                token As Threading.CancellationToken,
                                                Optional schema As VdmMcpConnectionSnapshot = Nothing) As (KnowledgeRevision As String, SchemaFingerprint As String)
        Dim nativePath = ResolvePath(connectionId)
        Using ConnectionKnowledgeProfilePersistence.Acquire(nativePath)
            Using ConnectionKnowledgeProfilePersistence.Acquire(ResolveOwnedPath(connectionId))
                CheckFeedbackAccess(verify, token)
                Dim sources = LoadCombined(connectionId)
                Dim catalog = FeedbackCatalog(connectionId, nativePath, providerKind, sources.NativeDocument, schema)
                Return (sources.Revision, If(catalog?.SchemaFingerprint, String.Empty))
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Cancellation is checked first, then the caller's verify action. Only Manage access together
    ''' with read-write persistence may continue.
    ''' </summary>
    Private Sub CheckFeedbackAccess(verify As Action, token As Threading.CancellationToken)
        token.ThrowIfCancellationRequested()
        verify()
        If configuration.KnowledgeAccess <> VdmMcpKnowledgeAccess.Manage OrElse
           ConnectionKnowledgePersistenceScope.Mode <> KnowledgePersistenceMode.ReadWrite Then
            Throw New McpException("Saving query feedback requires Knowledge Manage access to the saved profile.")
        End If
    End Sub

    ''' <summary>
    ''' A catalog on the snapshot is preferred. With no snapshot, schema?.Source is Nothing, which
    ''' is not equal to the live source name, so the SQLite index is read. For X.knowledge.json the
    ''' index is X.knowledge.index.db.
    ''' </summary>
    Private Shared Function FeedbackCatalog(connectionId As String, filePath As String, providerKind As String,
                                            nativeProfile As JObject, schema As VdmMcpConnectionSnapshot) As ReportBuilderSchemaCatalog
        Dim catalog = schema?.DiscoveryCatalog
        If catalog Is Nothing AndAlso schema?.Source <> "live_provider_schema" Then
            Dim indexPath = Path.ChangeExtension(filePath, "index.db")
            ' The database and its -wal, -shm and -journal files are each checked for links before
            ' being opened.
            For Each suffix In {"", "-wal", "-shm", "-journal"}
                CheckPaths(indexPath & suffix)
            Next
            catalog = KnowledgeRetrievalSqliteStore.ReadFeedbackCatalogHeader(indexPath, CStr(nativeProfile?(DiscoverySchemaField)))
        End If
        ' The connection name must always match. The provider kind is compared only when the
        ' catalog records one.
        If catalog IsNot Nothing AndAlso
           (Not String.Equals(catalog.ConnectionName, connectionId, StringComparison.OrdinalIgnoreCase) OrElse
            (Not String.IsNullOrEmpty(catalog.ProviderKind) AndAlso Not String.Equals(catalog.ProviderKind, providerKind, StringComparison.OrdinalIgnoreCase))) Then
            Throw New McpException("The saved schema catalog does not match this connection and provider.")
        End If
        Return catalog
    End Function
End Class
