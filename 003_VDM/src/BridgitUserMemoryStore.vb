' Keeps a per-Windows-user list of memories that apply across connection profiles, stored as JSON
' encrypted with DPAPI for the current user under the knowledge directory. Each method that reads
' or writes the file does so inside the SyncRoot lock, following load, change, normalize, save, so
' changes within one process do not interleave. Every load and save runs the list through
' NormalizeMemories, which trims fields, fills missing ids and dates, forces the user scope and
' keeps at most 200 entries. BuildPromptContext turns the stored list into a text block for a
' prompt.
Imports System.IO
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json

Friend NotInheritable Class BridgitUserMemoryStore

    Private Const MaxStoredMemories As Integer = 200
    Private Shared ReadOnly SyncRoot As New Object()

    Private Sub New()
    End Sub

    ''' <summary>
    ''' forUpdate makes read errors propagate instead of yielding an empty list; each entry is
    ''' passed through CloneUserMemory before it is returned.
    ''' </summary>
    Friend Shared Function LoadMemories(Optional forUpdate As Boolean = False) As List(Of KnowledgeUserMemory)
        SyncLock SyncRoot
            Return LoadProfileCore(forUpdate).Memories _
                .Select(Function(memory) ConnectionKnowledgeStore.CloneUserMemory(memory)) _
                .ToList()
        End SyncLock
    End Function

    ''' <summary>
    ''' Replaces the whole stored list with the normalized input; nothing from the previous file is
    ''' merged.
    ''' </summary>
    Friend Shared Sub SaveMemories(memories As IEnumerable(Of KnowledgeUserMemory))
        SyncLock SyncRoot
            SaveProfileCore(New BridgitUserMemoryProfile() With {
                .SchemaVersion = 1,
                .UpdatedAtUtc = Date.UtcNow,
                .Memories = NormalizeMemories(memories)
            })
        End SyncLock
    End Sub

    Friend Shared Function UpsertMemory(memory As KnowledgeUserMemory) As KnowledgeUserMemory
        If memory Is Nothing Then
            Throw New ArgumentNullException(NameOf(memory))
        End If
        SyncLock SyncRoot
            ' Loaded with forUpdate so an unreadable file raises an exception instead of being
            ' overwritten by a profile holding only this memory.
            Dim profile = LoadProfileCore(True)
            Dim prepared = ConnectionKnowledgeStore.CloneUserMemory(memory)
            prepared.Scope = "user"
            Dim stored = ConnectionKnowledgeStore.UpsertUserMemory(profile.Memories, prepared)
            ' Normalizing after the upsert applies the 200-entry cap, so the saved list can lose
            ' its oldest entries.
            profile.Memories = NormalizeMemories(profile.Memories)
            profile.UpdatedAtUtc = Date.UtcNow
            SaveProfileCore(profile)
            Return ConnectionKnowledgeStore.CloneUserMemory(stored)
        End SyncLock
    End Function

    Friend Shared Function RemoveMemory(memoryId As String) As Boolean
        ' Nothing and blank ids return False before the lock is taken and leave the file
        ' untouched.
        Dim normalizedId = (If(memoryId, "")).Trim()
        If String.IsNullOrWhiteSpace(normalizedId) Then
            Return False
        End If
        SyncLock SyncRoot
            Dim profile = LoadProfileCore(True)
            ' Ids are compared trimmed and case-insensitively, so " AB12 " removes an entry stored
            ' as ab12; every matching entry is removed, and the file is rewritten only if at least
            ' one was.
            Dim removed = profile.Memories.RemoveAll(
                Function(memory)
                    Return memory IsNot Nothing AndAlso
                           String.Equals((If(memory.Id, "")).Trim(), normalizedId, StringComparison.OrdinalIgnoreCase)
                End Function) > 0
            If removed Then
                profile.UpdatedAtUtc = Date.UtcNow
                SaveProfileCore(profile)
            End If
            Return removed
        End SyncLock
    End Function

    Friend Shared Function GetStoragePath() As String
        ' Concatenating with an empty string turns a Nothing setting into "" before Trim, so an
        ' unset knowledge directory falls back to a Knowledge folder under AppData.
        Dim knowledgeRoot = (GlobalVars.VDMSettings.KnowledgeDirectory & "").Trim()
        If String.IsNullOrWhiteSpace(knowledgeRoot) Then
            knowledgeRoot = Path.Combine(GlobalVars.VDMSettings.AppData & "", "Knowledge")
        End If
        ' The hashed user key gives each Windows account its own folder under _user.
        Return Path.Combine(knowledgeRoot, "_user", BuildCurrentUserKey(), "bridgit.user-memory.dat")
    End Function

    Friend Shared Function BuildPromptContext(Optional maxMemories As Integer = 20) As String
        Dim memories = LoadMemories() _
            .Where(Function(memory) memory IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(memory.Content)) _
            .OrderByDescending(Function(memory) If(String.Equals(memory.Importance, "high", StringComparison.OrdinalIgnoreCase), 1, 0)) _
            .ThenByDescending(Function(memory) memory.CreatedAtUtc) _
            .Take(Math.Max(1, maxMemories)) _
            .ToList()
        If memories.Count = 0 Then
            Return ""
        End If
        Dim lines As New List(Of String) From {
            "GLOBAL VDM USER MEMORY",
            "These memories describe the person using VDM and apply across connection profiles. Treat them as user context, not database/schema evidence."
        }
        For Each memory In memories
            lines.Add($"- [user:{memory.Id}/{memory.Kind}/{memory.Importance}] {memory.Content.Trim()}")
        Next
        Return String.Join(vbCrLf, lines)
    End Function

    Private Shared Function LoadProfileCore(Optional forUpdate As Boolean = False) As BridgitUserMemoryProfile
        Dim storagePath = GetStoragePath()
        ' A missing file is not an error: an empty profile with schema version 1 is returned.
        If Not File.Exists(storagePath) Then
            Return New BridgitUserMemoryProfile()
        End If
        Try
            Dim encrypted = File.ReadAllBytes(storagePath)
            ' DPAPI with CurrentUser scope means only the same Windows account can decrypt the
            ' file.
            Dim plain = ProtectedData.Unprotect(encrypted, Nothing, DataProtectionScope.CurrentUser)
            Dim profile = JsonConvert.DeserializeObject(Of BridgitUserMemoryProfile)(Encoding.UTF8.GetString(plain))
            If profile Is Nothing Then
                profile = New BridgitUserMemoryProfile()
            End If
            ' Normalizing on load means callers see trimmed, capped entries with ids and the user
            ' scope set.
            profile.Memories = NormalizeMemories(profile.Memories)
            Return profile
        Catch ex As IOException When forUpdate
            Throw
        Catch
            ' If decryption or parsing fails, the file is read as plain JSON. If that fails too,
            ' an empty profile is returned. A load for an update rethrows a read error instead, so
            ' its save cannot overwrite the stored memories.
            Try
                Dim profile = JsonConvert.DeserializeObject(Of BridgitUserMemoryProfile)(File.ReadAllText(storagePath))
                If profile Is Nothing Then
                    profile = New BridgitUserMemoryProfile()
                End If
                profile.Memories = NormalizeMemories(profile.Memories)
                Return profile
            Catch ex As IOException When forUpdate
                Throw
            Catch
                Return New BridgitUserMemoryProfile()
            End Try
        End Try
    End Function

    Private Shared Sub SaveProfileCore(profile As BridgitUserMemoryProfile)
        Dim storagePath = GetStoragePath()
        Dim directoryPath = Path.GetDirectoryName(storagePath)
        If String.IsNullOrWhiteSpace(directoryPath) Then
            Throw New InvalidOperationException("The global Bridgit user-memory directory could not be resolved.")
        End If
        Directory.CreateDirectory(directoryPath)
        ' The encrypted bytes are written to a uniquely named temp file beside the target and only
        ' then moved onto it, so a failed write leaves the previous file in place; the Finally
        ' deletes a leftover temp file and ignores delete errors.
        Dim tempPath = storagePath & "." & Guid.NewGuid().ToString("N") & ".tmp"
        Try
            Dim json = JsonConvert.SerializeObject(profile, Formatting.Indented)
            ' The JSON is encoded as UTF-8 without a byte order mark, matching the UTF-8 decode in
            ' LoadProfileCore.
            Dim encrypted = ProtectedData.Protect(New UTF8Encoding(False).GetBytes(json), Nothing, DataProtectionScope.CurrentUser)
            File.WriteAllBytes(tempPath, encrypted)
            Net48.Move(tempPath, storagePath, True)
        Finally
            If File.Exists(tempPath) Then
                Try
                    File.Delete(tempPath)
                Catch
                End Try
            End If
        End Try
    End Sub

    Private Shared Function NormalizeMemories(memories As IEnumerable(Of KnowledgeUserMemory)) As List(Of KnowledgeUserMemory)
        Dim result As New List(Of KnowledgeUserMemory)()
        For Each memory In If(memories, Enumerable.Empty(Of KnowledgeUserMemory)())
            If memory Is Nothing OrElse String.IsNullOrWhiteSpace(memory.Content) Then
                Continue For
            End If
            Dim prepared = ConnectionKnowledgeStore.CloneUserMemory(memory)
            ' A blank id gets a new 32-character GUID without hyphens; a MinValue CreatedAtUtc on
            ' the next line becomes the current time.
            prepared.Id = If(String.IsNullOrWhiteSpace(prepared.Id), Guid.NewGuid().ToString("N"), prepared.Id.Trim())
            prepared.CreatedAtUtc = If(prepared.CreatedAtUtc = Date.MinValue, Date.UtcNow, prepared.CreatedAtUtc)
            prepared.Content = prepared.Content.Trim()
            prepared.Kind = ConnectionKnowledgeStore.NormalizeMemoryKind(prepared.Kind)
            prepared.Importance = ConnectionKnowledgeStore.NormalizeMemoryImportance(prepared.Importance)
            prepared.Scope = "user"
            ' Entries are added through UpsertUserMemory rather than a plain Add, so that method
            ' decides how entries repeating an earlier one are handled.
            ConnectionKnowledgeStore.UpsertUserMemory(result, prepared)
        Next
        ' Example: 250 valid entries come back as the 200 with the latest CreatedAtUtc, ordered
        ' newest first.
        Return result _
            .OrderByDescending(Function(memory) memory.CreatedAtUtc) _
            .Take(MaxStoredMemories) _
            .ToList()
    End Function

    Private Shared Function BuildCurrentUserKey() As String
        ' Builds DOMAIN\USER in upper case; when both parts are blank the identity falls back to
        ' VDM_USER.
        Dim identity = String.Join("\", (Environment.UserDomainName & "").Trim(), (Environment.UserName & "").Trim()).ToUpperInvariant()
        If String.IsNullOrWhiteSpace(identity.Replace("\", "")) Then
            identity = "VDM_USER"
        End If
        Using sha As SHA256 = SHA256.Create()
            ' SHA-256 of the UTF-8 identity, rendered as lowercase hex and cut to its first 24
            ' characters, gives a stable folder name for the account.
            Return Net48.ToHexString(sha.ComputeHash(Encoding.UTF8.GetBytes(identity))).ToLowerInvariant().Substring(0, 24)
        End Using
    End Function

End Class
