' Persists VdmMcpSettings as settings.json under an absolute directory and publishes the MCP URL
' and API key as per-user environment variables. Load records a hash of the bytes it read as the
' revision. Save holds an exclusive .lock file, refuses to write if the file's current hash
' differs, then writes a temp file, moves it to settings.json and adopts the new hash. When the
' file exists, Load must precede Save on the same instance, because the initial "missing" revision
' matches only an absent file. Option Compare Text makes every = and <> string comparison here
' case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports Microsoft.Win32

Friend NotInheritable Class VdmMcpSettingsStore
    Friend Const UrlVariable As String = "VDM_MCP_URL"
    Friend Const ApiKeyVariable As String = "VDM_MCP_API_KEY"
    Friend Const LegacyTokenVariable As String = "VDM_MCP_TOKEN"

    Private ReadOnly filePath As String
    ''' <summary>
    ''' Holds either the hex hash of the bytes last loaded or saved, or "missing" when no file was
    ''' present.
    ''' </summary>
    Private revision As String = "missing"

    ''' <summary>
    ''' These are shared by all instances and guarded by notificationLock: queued marks a running
    ''' broadcast task, and pending marks a change not yet broadcast.
    ''' </summary>
    Private Shared notificationQueued As Boolean
    Private Shared notificationPending As Boolean
    <DllImport("user32.dll", CharSet:=CharSet.Unicode, SetLastError:=True, EntryPoint:="SendMessageTimeout")>
    Private Shared Function SendMessageTimeout(window As IntPtr, message As UInteger, wParam As UIntPtr, lParam As String,
        flags As UInteger, timeout As UInteger, ByRef result As UIntPtr) As IntPtr
    End Function

    Private Shared ReadOnly options As JsonSerializerOptions = New JsonSerializerOptions() With {.WriteIndented = True}
    Private Shared ReadOnly notificationLock As New Object()

    Friend Sub New(directory As String)
        If String.IsNullOrWhiteSpace(directory) OrElse Not Net48.IsPathFullyQualified(directory) Then Throw New ArgumentException("An absolute MCP settings directory is required.")
        filePath = Path.Combine(directory, "settings.json")
    End Sub

    Friend ReadOnly Property SettingsPath As String
        Get
            Return filePath
        End Get
    End Property

    Friend Function Load() As VdmMcpSettings
        ' The revision stays "missing" here, so the first Save succeeds only if the file is still
        ' absent.
        If Not File.Exists(filePath) Then Return New VdmMcpSettings() With {.Token = VdmMcpSettings.NewToken()}
        Dim bytes As Byte() = ReadBytes()
        revision = Net48.ToHexString(Net48.HashData(bytes))
        Dim settings As VdmMcpSettings = JsonSerializer.Deserialize(Of VdmMcpSettings)(bytes)
        If settings Is Nothing Then Throw New InvalidDataException("Empty MCP settings.")
        settings.Validate()
        ' A stored hash is only format-checked. Otherwise the key, protected with DPAPI for the
        ' current Windows user, is decrypted into Token and hashed. Because Token stays set, the
        ' next Save recomputes ApiKeyHash from it.
        If settings.ApiKeyHash IsNot Nothing Then
            ValidateToken(settings.ApiKeyHash)
        Else
            If String.IsNullOrWhiteSpace(settings.ProtectedToken) Then Throw New InvalidDataException("Saved MCP API key hash is missing.")
            settings.Token = Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(settings.ProtectedToken), Nothing, DataProtectionScope.CurrentUser))
            settings.ApiKeyHash = VdmMcpSettings.HashToken(settings.Token)
        End If
        settings.ProtectedToken = Nothing
        Return settings
    End Function

    Friend Sub Save(value As VdmMcpSettings, Optional backupExisting As Boolean = False)
        value.Validate()
        ' An in-memory Token overrides the stored hash. With neither present, ValidateToken throws
        ' ArgumentException before the disk is touched.
        If value.Token IsNot Nothing Then value.ApiKeyHash = VdmMcpSettings.HashToken(value.Token)
        ValidateToken(value.ApiKeyHash)
        Directory.CreateDirectory(Path.GetDirectoryName(filePath))
        ' FileShare.None makes a second opener of the lock file fail, so the revision check and
        ' the replacement act as one step for writers using this lock.
        Using [lock] As New FileStream(filePath & ".lock", FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
            Dim currentRevision As String = If(File.Exists(filePath), Net48.ToHexString(Net48.HashData(ReadBytes())), "missing")
            If currentRevision <> revision Then Throw New IOException("MCP settings changed in another VDM instance. Restart VDM to reload before saving.")
            value.ProtectedToken = Nothing
            Dim json As Byte() = JsonSerializer.SerializeToUtf8Bytes(value, options)
            ' 1048576 bytes is 1 MiB, the same ceiling that ReadBytes applies when loading.
            If json.Length > 1048576 Then Throw New InvalidDataException("MCP settings exceed the size limit.")
            Dim tempPath As String = $"{filePath}.{Guid.NewGuid():N}.tmp"
            Try
                Using stream As New FileStream(tempPath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                    stream.Write(json)
                    ' Flush(True) pushes the bytes to disk before the move, so settings.json only
                    ' receives fully written content.
                    stream.Flush(True)
                End Using
                ' Each backup gets its own GUID name, so backups accumulate instead of overwriting
                ' each other.
                If backupExisting AndAlso File.Exists(filePath) Then File.Copy(filePath, $"{filePath}.{Guid.NewGuid():N}.bak")
                Net48.Move(tempPath, filePath, True)
                ' Adopting the written bytes' hash lets this instance save again without
                ' reloading.
                revision = Net48.ToHexString(Net48.HashData(json))
            Finally
                ' Removes the temp file when writing or moving threw.
                If File.Exists(tempPath) Then File.Delete(tempPath)
            End Try
        End Using
    End Sub

    Private Function ReadBytes() As Byte()
        Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
            ' The length is checked before copying, so an oversized file is never read into
            ' memory.
            If stream.Length > 1048576 Then Throw New InvalidDataException("MCP settings exceed the size limit.")
            Using buffer As New MemoryStream()
                stream.CopyTo(buffer)
                Return buffer.ToArray()
            End Using
        End Using
    End Function

    Friend Shared Sub ValidateToken(value As String)
        ' 64 hex characters encode 256 bits, and Uri.IsHexDigit accepts both letter cases.
        If value Is Nothing OrElse value.Length <> 64 OrElse value.Any(Function(c) Not Uri.IsHexDigit(c)) Then
            Throw New ArgumentException("MCP requires a 256-bit hexadecimal API key or hash.")
        End If
    End Sub

    Friend Shared Function Address(port As Integer) As String
        Return $"http://127.0.0.1:{port}/mcp"
    End Function

    Friend Shared Sub WriteUserEnvironment(name As String, value As String)
        Dim clear As Boolean = value Is Nothing
        ' Only the URL and API key variables may be set. The legacy token name is accepted only
        ' for clearing, with value Nothing.
        If name <> UrlVariable AndAlso name <> ApiKeyVariable AndAlso Not (name = LegacyTokenVariable AndAlso clear) Then Throw New ArgumentException("Unsupported MCP environment variable.")
        If Not clear AndAlso String.IsNullOrWhiteSpace(value) Then Throw New ArgumentException("An MCP environment value is required.")
        Dim changed As Boolean
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Environment", True)
            ' The raw stored text is compared ordinally, so an unchanged value causes neither a
            ' registry write nor a broadcast.
            Dim current As Object = key.GetValue(name, Nothing, RegistryValueOptions.DoNotExpandEnvironmentNames)
            changed = If(clear, current IsNot Nothing, Not String.Equals(TryCast(current, String), value, StringComparison.Ordinal))
            If changed Then
                If clear Then
                    key.DeleteValue(name, False)
                Else
                    key.SetValue(name, value, RegistryValueKind.String)
                End If
            End If
        End Using
        ' The registry write reaches only processes started later, so this process is updated
        ' separately. Nothing removes the variable.
        Environment.SetEnvironmentVariable(name, value, EnvironmentVariableTarget.Process)
        If changed Then QueueEnvironmentNotification()
    End Sub

    Friend Shared Function ReadUserEnvironment(name As String) As String
        ' Reads the persisted registry value, not this process's environment. A missing or
        ' non-string value yields Nothing.
        Return TryCast(Registry.GetValue("HKEY_CURRENT_USER\Environment", name, Nothing), String)
    End Function

    ''' <summary>
    ''' The legacy variable is tried only when the primary one is blank, so a present but wrong key
    ''' is never rescued by a matching legacy token.
    ''' </summary>
    Friend Shared Function ReadClientApiKey(reader As Func(Of String, String), hash As String) As String
        Dim value As String = reader(ApiKeyVariable)
        If VdmMcpSettings.MatchesToken(value, hash) Then Return value
        If String.IsNullOrWhiteSpace(value) Then
            Dim legacyValue As String = reader(LegacyTokenVariable)
            If VdmMcpSettings.MatchesToken(legacyValue, hash) Then Return legacyValue
        End If
        Return Nothing
    End Function

    Private Shared Sub QueueEnvironmentNotification()
        ' Every call marks a change as pending, but only the first call starts a task. Later calls
        ' are served by the task that is already running.
        SyncLock notificationLock
            notificationPending = True
            If notificationQueued Then Return
            notificationQueued = True
        End SyncLock
        Task.Run(Sub()
                     Dim result As UIntPtr
                     Do
                         SyncLock notificationLock
                             ' Pending is cleared before sending, so a change that arrives during
                             ' the send sets it again and forces another pass.
                             notificationPending = False
                         End SyncLock
                         Try
                             SendMessageTimeout(New IntPtr(&HFFFF), 26UI, UIntPtr.Zero, "Environment", 2UI, 100UI, result)
                         Catch
                         End Try
                         SyncLock notificationLock
                             ' Continue Do leaves the SyncLock, which releases the lock, and
                             ' broadcasts again. Swallowed send failures still reach this check.
                             If notificationPending Then Continue Do
                             notificationQueued = False
                         End SyncLock
                         Exit Do
                     Loop
                 End Sub)
    End Sub
End Class
