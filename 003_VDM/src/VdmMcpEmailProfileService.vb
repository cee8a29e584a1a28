' Runs the email-profile operations of one MCP session: it lists setup instructions, refreshes
' scheduler email-profile metadata, and creates, opens, updates, validates and saves profile
' drafts. Drafts are kept in memory by id, and Run handles every operation under a single lock.
' Open parses the line-based profile file into a draft, keeping its raw lines, encoding and
' content digest. Update patches a copy of a draft and stores it under a new revision. Save
' renders the draft back into bytes and writes it atomically through a per-profile lock file, but
' only if the file on disk still matches the digest taken when the draft was read. Credential
' records are copied unchanged and are never decrypted or returned.
Option Compare Text
Imports System.Globalization
Imports System.IO
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions

''' <summary>
''' A draft id is valid only within the instance that issued it, because the drafts dictionary
''' belongs to that instance.
''' </summary>
Friend NotInheritable Class VdmMcpEmailProfileService
    ''' <summary>
    ''' Size cap of 256 KiB, applied both when a file is read and when a draft is rendered for
    ''' saving.
    ''' </summary>
    Private Const MaximumBytes As Integer = 262144
    Private ReadOnly session As VdmMcpRuntimeConfiguration
    ''' <summary>
    ''' Receives the captured scheduler email-profile list after a successful refresh.
    ''' </summary>
    Private ReadOnly publish As Action(Of List(Of VdmMcpSchedulerEmailProfile))
    ''' <summary>
    ''' When set, it is given the final file move or replace to run; when Nothing, CommitAction runs
    ''' that step inline.
    ''' </summary>
    Private ReadOnly publishFile As Action(Of Action)
    Private ReadOnly gate As New Object()
    ''' <summary>
    ''' Maps draft Id to its latest draft. Update and save replace an entry under the same Id, and
    ''' no code here removes entries, so the 20-draft cap counts every draft opened or created in
    ''' this instance.
    ''' </summary>
    Private ReadOnly drafts As New Dictionary(Of String, ProfileDraft)(StringComparer.Ordinal)
    ''' <summary>
    ''' Set to False by Clear and never set back, so once the session is cleared every later Run
    ''' call throws.
    ''' </summary>
    Private active As Boolean = True

    Friend Sub New(configuration As VdmMcpRuntimeConfiguration, publishMetadata As Action(Of List(Of VdmMcpSchedulerEmailProfile)), Optional commitFile As Action(Of Action) = Nothing)
        session = configuration
        publish = publishMetadata
        publishFile = commitFile
    End Sub
    Friend Sub Clear()
        ' Does not take the lock; the volatile write lets a Run call that is already waiting see
        ' the cleared state as soon as it gets the lock.
        Threading.Volatile.Write(active, False)
    End Sub
    ''' <summary>
    ''' Steps run in a fixed order: session check, access check, the caller's verify, then
    ''' cancellation. Verify and cancellation are checked again just before each step that publishes
    ''' metadata or stores a draft, so nothing changes after either one fails.
    ''' </summary>
    Friend Function Run(operation As String, request As VdmMcpEmailProfileRequest, verify As Action, token As Threading.CancellationToken) As Object
        SyncLock gate
            ' Create, update and save need Manage access; every other operation needs only Browse.
            Dim writes As Boolean = {"create", "update", "save"}.Contains(operation)
            If Not Threading.Volatile.Read(active) Then Throw New ModelContextProtocol.McpException("The MCP email-profile session changed. Reopen the profile in the current session.")
            ' The access check compares enum values, so any access level at or above the required
            ' one passes.
            If session.SchedulerAccess < If(writes, VdmMcpSchedulerAccess.Manage, VdmMcpSchedulerAccess.Browse) Then Throw New ModelContextProtocol.McpException("Email profile setup requires Scheduler Browse/Manage; creation, changes and saving require Manage.")
            verify()
            token.ThrowIfCancellationRequested()
            Select Case operation
                Case "instructions" : Return Instructions()
                Case "refresh"
                    If String.IsNullOrWhiteSpace(session.EmailProfileRoot) Then Throw New ModelContextProtocol.McpException("Configure the VDM profiles directory before starting MCP.")
                    ' The result is thrown away; the call runs only for its name and root checks,
                    ' which throw if the configured directory cannot be resolved.
                    Resolve("MCP-directory-check")
                    Dim captured = VdmMcpSchedulerEmailProfiles.CaptureEmailDirectory(session.EmailProfileRoot)
                    token.ThrowIfCancellationRequested()
                    verify()
                    publish(captured)
                    Return New With {.profiles = captured, .total = captured.Count, .credentials_included = False, .email_sent = False, .authentication_tested = False, .note = "Only MCP's non-secret scheduler email-profile metadata was refreshed. Existing drafts still require their current source revision. Never put SMTP passwords, Graph client secrets, access tokens or other secrets in MCP arguments or chat. Enter/change credentials locally in VDM's Email Profiles editor. MCP only configures non-secret SMTP or Microsoft Graph settings and preserves existing encrypted credential records without decoding them."}
                Case "create", "open"
                    ' Literal limit that must match maximum_drafts reported by Instructions.
                    If drafts.Count >= 20 Then Throw New ModelContextProtocol.McpException("This MCP session already has 20 email-profile drafts. Restart sharing to clear them.")
                    Dim profilePath = Resolve(request.ProfileName), draft As ProfileDraft
                    If operation = "open" Then
                        draft = ReadDraft(profilePath)
                    Else
                        If File.Exists(profilePath) Then Throw New ModelContextProtocol.McpException("That email profile already exists. Open it to edit; creation never overwrites an existing profile.")
                        draft = New ProfileDraft With {.Name = Path.GetFileNameWithoutExtension(profilePath), .TargetPath = profilePath}
                        ' Every advertised field starts empty in Values, but only MailSSL,
                        ' EmailTransport and patched settings go into Changes. Render adds the
                        ' remaining fields because the draft has no OriginalBytes.
                        For Each nativeName In VdmMcpEmailProfileFields.NativeNames.Values : draft.Values(nativeName) = "" : Next
                        draft.Values("MailSSL") = "False" : draft.Changes("MailSSL") = "False"
                        draft.Values("EmailTransport") = NativeTransport(request.Transport) : draft.Changes("EmailTransport") = draft.Values("EmailTransport")
                        ' The check runs after the transport has already been set. Later updates
                        ' can still change the transport through settings, because Patch maps the
                        ' "transport" key.
                        If If(request.Settings?.ContainsKey("transport"), False) Then Throw New ModelContextProtocol.McpException("Use create_email_profile's transport argument; use settings for the other non-secret fields.")
                        Patch(draft, request.Settings)
                    End If
                    ' The draft becomes visible only after this final check, so a failed create or
                    ' open leaves the 20-draft count unchanged.
                    verify() : token.ThrowIfCancellationRequested()
                    drafts.Add(draft.Id, draft)
                    Return Describe(draft)
                Case Else
                    Dim profile As ProfileDraft = Nothing
                    If request.ProfileId Is Nothing OrElse Not drafts.TryGetValue(request.ProfileId, profile) Then Throw New ModelContextProtocol.McpException("Choose a current profile_id from create_email_profile or open_email_profile.")
                    ' Get skips the revision check. Every other draft operation requires the
                    ' caller's expected_revision.
                    If operation = "get" Then Return Describe(profile)
                    If request.ExpectedRevision <> profile.Revision Then Throw New ModelContextProtocol.McpException("The email-profile draft revision changed. Read get_email_profile and reassess before editing or saving.")
                    If operation = "validate" Then
                        CheckSource(profile)
                        Return Describe(profile)
                    ElseIf operation = "update" Then
                        CheckSource(profile)
                        ' Patch works on a clone, so a setting that fails validation partway
                        ' through leaves the stored draft and its revision unchanged.
                        Dim edited = profile.Clone() : Patch(edited, request.Settings) : edited.Revision = Guid.NewGuid().ToString("N")
                        verify() : token.ThrowIfCancellationRequested()
                        drafts(profile.Id) = edited
                        Return Describe(edited)
                    ElseIf operation <> "save" Then
                        Throw New ModelContextProtocol.McpException("Unknown email-profile operation.")
                    End If
                    ' A draft with issues is returned as it is rather than raising an error;
                    ' can_save in the result shows why nothing was written.
                    If FindIssues(profile).Count > 0 Then Return Describe(profile)
                    ' A draft with OriginalBytes comes from a file on disk, so replacing that file
                    ' needs an explicit opt-in.
                    If profile.OriginalBytes IsNot Nothing AndAlso Not request.OverwriteExisting Then Throw New ModelContextProtocol.McpException("Editing a saved email profile requires overwrite_existing=true and the current expected_revision. It affects every job that selects this profile by name.")
                    ' Parsing the written bytes again gives the stored draft fresh OriginalBytes,
                    ' Lines and SourceRevision and empties Changes. Later saves therefore need
                    ' overwrite_existing, and an unchanged draft renders back to the same bytes.
                    Dim savedBytes = Commit(profile, verify, token), saved = Parse(profile.TargetPath, savedBytes)
                    ' Id and CreatedByMcp carry over from the old draft, so credential guidance
                    ' for a profile created here stays the same after it is saved.
                    saved.Id = profile.Id : saved.Revision = Guid.NewGuid().ToString("N") : saved.CreatedByMcp = profile.CreatedByMcp
                    drafts(profile.Id) = saved
                    Return New With {.saved = New With {.profile_name = saved.Name, .file_path = saved.TargetPath, .source_revision = saved.SourceRevision, .credentials_preserved = profile.OriginalBytes IsNot Nothing, .credentials_written_by_mcp = False, .email_sent = False}, .profile = Describe(saved),
                        .next_step = "Enter any missing credentials locally in VDM's Email Profiles editor, save there, then call refresh_scheduler_email_profiles. Reopen the profile after any local save before further MCP edits. Saving does not test authentication or delivery."}
            End Select
        End SyncLock
    End Function
    Private Function Resolve(name As String) As String
        ' Rejects blank names, surrounding whitespace, names over 120 characters and anything with
        ' a directory part. For example, "a/b" and " Alerts" both throw.
        If String.IsNullOrWhiteSpace(name) OrElse name <> name.Trim() OrElse name.Length > 120 OrElse Path.GetFileName(name) <> name OrElse name.Contains("/"c) OrElse name.Contains("\"c) Then Throw New ModelContextProtocol.McpException("Supply an email profile name without directories.")
        ' "Alerts" becomes "Alerts.vdmem"; "Alerts.VDMEM" is kept as given because the suffix test
        ' ignores case.
        Dim fileName = If(name.EndsWith(".vdmem", StringComparison.OrdinalIgnoreCase), name, name & ".vdmem")
        Dim baseName = Path.GetFileNameWithoutExtension(fileName)
        ' ".vdmem" leaves an empty base name and "x." leaves "x.", so both are refused.
        If String.IsNullOrWhiteSpace(baseName) OrElse baseName.EndsWith(".", StringComparison.Ordinal) Then Throw New ModelContextProtocol.McpException("Choose a valid email profile name.")
        Return VdmMcpSchedulerFiles.Resolve(session.EmailProfileRoot, fileName, ".vdmem")
    End Function
    Private Function ReadDraft(path As String) As ProfileDraft
        ' Other readers may share the file while it is read; writers are blocked.
        Using stream As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)
            Return Parse(path, ReadBytes(stream))
        End Using
    End Function
    Private Shared Function ReadBytes(stream As Stream) As Byte()
        ' Checking the length first keeps the CInt below in range and stops oversized files before
        ' any buffer is allocated.
        If stream.Length > MaximumBytes Then Throw New ModelContextProtocol.McpException("Email profiles are limited to 256 KiB.")
        ' An empty file gives a zero-length array. ReadExactly throws if the stream ends before
        ' the buffer is full.
        Dim bytes(CInt(stream.Length) - 1) As Byte : stream.ReadExactly(bytes) : Return bytes
    End Function
    Private Shared Function Parse(filePath As String, bytes As Byte()) As ProfileDraft
        ' SourceRevision is the digest of the exact file bytes. CheckSource and Commit compare it
        ' again later to detect changes made elsewhere.
        Dim draft As New ProfileDraft With {.Name = Path.GetFileNameWithoutExtension(filePath), .TargetPath = filePath, .OriginalBytes = bytes, .SourceRevision = Digest(bytes), .CreatedByMcp = False}, offset As Integer = 0
        ' Checks for the standard UTF-8, UTF-16 little-endian and UTF-16 big-endian byte-order
        ' marks. Each chosen encoding writes the same mark back through GetPreamble in Render.
        ' Files without a mark keep the draft's default strict UTF-8 with no mark.
        If bytes.Take(3).SequenceEqual(New Byte() {239, 187, 191}) Then
            draft.Encoding = New UTF8Encoding(True, True) : offset = 3
        ElseIf bytes.Take(2).SequenceEqual(New Byte() {255, 254}) Then
            draft.Encoding = New UnicodeEncoding(False, True, True) : offset = 2
        ElseIf bytes.Take(2).SequenceEqual(New Byte() {254, 255}) Then
            draft.Encoding = New UnicodeEncoding(True, True, True) : offset = 2
        End If
        Try
            Dim native = draft.Encoding.GetString(bytes, offset, bytes.Length - offset), names As New HashSet(Of String)(StringComparer.Ordinal)
            ' Each match is one line together with its terminator. The empty match that the $
            ' alternative makes at the end of the text is skipped by the length check. For
            ' example, "!!A!!x\r\n!!B!!y" gives "!!A!!x\r\n" and "!!B!!y".
            For Each lineMatch As Match In Regex.Matches(native, "[^\r\n]*(?:\r\n|\r|\n|$)")
                If lineMatch.Length = 0 Then Continue For
                Dim raw = lineMatch.Value,
                    ending = If(raw.EndsWith(vbCrLf, StringComparison.Ordinal), vbCrLf, If(raw.EndsWith(vbLf, StringComparison.Ordinal), vbLf, If(raw.EndsWith(vbCr, StringComparison.Ordinal), vbCr, ""))),
                    fields = raw.Substring(0, raw.Length - ending.Length).Split({"!!"}, StringSplitOptions.None)
                ' Each record must look like "!!Key!!Value", which splits into {"", "Key",
                ' "Value"}. A blank line splits into a single field and is rejected.
                If fields.Length < 3 OrElse fields(0) <> "" Then Throw New ModelContextProtocol.McpException("The native email-profile layout is unsupported. Review it locally in VDM; no file was changed.")
                Dim key = fields(1)
                draft.Lines.Add(New ProfileLine With {.Raw = raw, .Key = key, .Ending = ending})
                ' Advertised fields and the two credential records must have exactly three parts
                ' and appear only once, so an edit can target a single line. Other keys are kept
                ' as raw lines without checks.
                If VdmMcpEmailProfileFields.NativeNames.Values.Contains(key) OrElse {"MailServerPassword", "GraphClientSecret"}.Contains(key) Then
                    If fields.Length <> 3 OrElse Not names.Add(key) Then Throw New ModelContextProtocol.McpException("The email profile contains ambiguous native records. Review it locally in VDM; no file was changed.")
                End If
                ' Only advertised fields are decrypted. Credential records stay encrypted, and an
                ' empty value stays empty.
                If VdmMcpEmailProfileFields.NativeNames.Values.Contains(key) Then draft.Values(key) = If(fields(2) = "", "", New Simple3Des("NorvaVel").DecryptData(fields(2)))
            Next
            ' The default is set in Values only and not in Changes, so it is not written back
            ' unless the transport is changed.
            If Not draft.Values.ContainsKey("EmailTransport") OrElse String.IsNullOrWhiteSpace(draft.Values("EmailTransport")) Then draft.Values("EmailTransport") = "Smtp"
            ' "0" and "1" are accepted alongside the names; IsGraph treats "1" as Microsoft Graph.
            If Not {"Smtp", "MicrosoftGraph", "0", "1"}.Contains(draft.Values("EmailTransport"), StringComparer.OrdinalIgnoreCase) Then Throw New ModelContextProtocol.McpException("The profile has an unsupported email transport. Review it locally in VDM.")
        Catch ex As ModelContextProtocol.McpException
            Throw
        Catch
            Throw New ModelContextProtocol.McpException("The profile's non-secret settings could not be read. Review it locally in VDM; credential contents are never returned.")
        End Try
        Return draft
    End Function
    Private Shared Function NativeTransport(value As String) As String
        ' Matching ignores case and surrounding spaces; Nothing becomes "" and is rejected.
        Select Case If(value, "").Trim().ToLowerInvariant()
            Case "smtp" : Return "Smtp"
            Case "microsoft_graph" : Return "MicrosoftGraph"
            Case Else : Throw New ModelContextProtocol.McpException("transport must be smtp or microsoft_graph. Never supply credentials in settings or chat.")
        End Select
    End Function
    Private Shared Sub Patch(draft As ProfileDraft, settings As Dictionary(Of String, JsonElement))
        If settings Is Nothing Then Return
        ' Every key is checked before any value is applied, so an unknown key never causes a
        ' partial patch.
        If settings.Keys.Any(Function(key) Not VdmMcpEmailProfileFields.NativeNames.ContainsKey(key)) Then Throw New ModelContextProtocol.McpException("Only advertised non-secret settings are accepted. Passwords, client secrets and tokens must be entered locally in VDM, never in MCP/chat.")
        For Each pair In settings
            Dim text As String
            Select Case pair.Key
                Case "smtp_port"
                    Dim port As Integer
                    ' A JSON number is required. TryGetInt32 fails for values such as 25.5, and
                    ' the result must be from 1 through 65535.
                    If pair.Value.ValueKind <> JsonValueKind.Number OrElse Not pair.Value.TryGetInt32(port) OrElse port < 1 OrElse port > 65535 Then Throw New ModelContextProtocol.McpException("smtp_port must be an integer from 1 through 65535.")
                    text = port.ToString(CultureInfo.InvariantCulture)
                Case "smtp_enable_ssl"
                    If pair.Value.ValueKind <> JsonValueKind.True AndAlso pair.Value.ValueKind <> JsonValueKind.False Then Throw New ModelContextProtocol.McpException("smtp_enable_ssl must be a JSON Boolean.")
                    ' Boolean.ToString gives "True" or "False", the same form that create writes
                    ' for MailSSL and that Describe parses.
                    text = pair.Value.GetBoolean().ToString()
                Case Else
                    If pair.Value.ValueKind <> JsonValueKind.String Then Throw New ModelContextProtocol.McpException("Non-secret text settings require JSON strings. Omit a field to preserve its current value.")
                    text = pair.Value.GetString()
                    ' Control characters, including line breaks, are refused, so each value stays
                    ' on one line.
                    If text.Length > 4096 OrElse text.Any(AddressOf Char.IsControl) Then Throw New ModelContextProtocol.McpException("Email settings must be single-line text of at most 4096 characters.")
                    If pair.Key = "transport" Then text = NativeTransport(text)
            End Select
            Dim nativeName = VdmMcpEmailProfileFields.NativeNames(pair.Key)
            ' A change is recorded only when the value differs ordinally from the current one.
            ' Setting a value to what it already is therefore leaves Changes empty, and Render
            ' returns the original bytes.
            If Not draft.Values.ContainsKey(nativeName) OrElse Not String.Equals(draft.Values(nativeName), text, StringComparison.Ordinal) Then draft.Values(nativeName) = text : draft.Changes(nativeName) = text
        Next
    End Sub
    ''' <summary>
    ''' A missing key reads as an empty string.
    ''' </summary>
    Private Shared Function Value(draft As ProfileDraft, native As String) As String
        Dim existing As String = Nothing : Return If(draft.Values.TryGetValue(native, existing), existing, "")
    End Function
    Private Shared Function IsGraph(draft As ProfileDraft) As Boolean
        Return {"MicrosoftGraph", "1"}.Contains(Value(draft, "EmailTransport"), StringComparer.OrdinalIgnoreCase)
    End Function
    Private Shared Function FindIssues(draft As ProfileDraft) As List(Of Object)
        ' Graph profiles need sender, recipients, tenant and client IDs; SMTP profiles need
        ' sender, server and port.
        Dim issues As New List(Of Object), required = If(IsGraph(draft), {"sender", "default_recipients", "graph_tenant_id", "graph_client_id"}, {"sender", "smtp_server", "smtp_port"})
        For Each logicalName In required
            If String.IsNullOrWhiteSpace(Value(draft, VdmMcpEmailProfileFields.NativeNames(logicalName))) Then issues.Add(New With {Key .field = logicalName, Key .code = "missing_setting", Key .action = "Ask the user for this non-secret setting; do not invent it."})
        Next
        For Each logicalName In {"sender", "default_recipients"}
            Dim text = Value(draft, VdmMcpEmailProfileFields.NativeNames(logicalName))
            If String.IsNullOrWhiteSpace(text) Then Continue For
            Try
                If logicalName = "sender" Then
                    Dim unusedSender As New MailAddress(text)
                Else
                    ' Each piece between semicolons is added separately. MailAddressCollection.Add
                    ' also parses commas, and an empty piece, such as one after a trailing ";",
                    ' throws and is reported as invalid_address.
                    Dim unusedRecipients As New MailAddressCollection() : For Each recipient As String In text.Split(";"c) : unusedRecipients.Add(recipient.Trim()) : Next
                End If
            Catch
                issues.Add(New With {Key .field = logicalName, Key .code = "invalid_address", Key .action = "Use a valid sender address or comma/semicolon-separated recipient addresses. No email was sent."})
            End Try
        Next
        ' A blank port has already been reported as missing, so only a value that is present but
        ' invalid is reported here.
        If Not IsGraph(draft) AndAlso Value(draft, "MailServerPort") <> "" Then
            Dim port As Integer
            If Not Integer.TryParse(Value(draft, "MailServerPort"), port) OrElse port < 1 OrElse port > 65535 Then issues.Add(New With {Key .field = "smtp_port", Key .code = "invalid_port", Key .action = "Supply an integer from 1 through 65535."})
        End If
        Return issues
    End Function
    Private Shared Function Describe(draft As ProfileDraft) As Object
        Dim settings As New Dictionary(Of String, Object)(StringComparer.Ordinal)
        ' Raw text is copied for every advertised field first, then transport, smtp_port and
        ' smtp_enable_ssl are replaced with typed values. An unparseable port or SSL value is
        ' shown as null.
        For Each pair In VdmMcpEmailProfileFields.NativeNames : settings(pair.Key) = Value(draft, pair.Value) : Next
        settings("transport") = If(IsGraph(draft), "microsoft_graph", "smtp")
        Dim port As Integer : settings("smtp_port") = If(Integer.TryParse(Value(draft, "MailServerPort"), port), CType(port, Object), Nothing)
        Dim ssl As Boolean : settings("smtp_enable_ssl") = If(Boolean.TryParse(Value(draft, "MailSSL"), ssl), CType(ssl, Object), Nothing)
        Dim issues = FindIssues(draft)
        ' CreatedByMcp is False for drafts opened from disk, which get the preserved-credentials
        ' wording. Drafts created here are told to enter credentials locally.
        Return New With {
            .profile_id = draft.Id, .profile_name = draft.Name, .expected_revision = draft.Revision, .source_revision = draft.SourceRevision, .settings = settings, .configuration_valid = issues.Count = 0, .can_save = issues.Count = 0, .missing_or_invalid_settings = issues,
            .credential_status = If(Not draft.CreatedByMcp, "preserved_not_inspected", If(IsGraph(draft), "local_entry_required", "local_entry_or_relay_review_required")),
            .local_credential_guidance = If(Not draft.CreatedByMcp, "Existing credential records are preserved without inspection. Editing other settings does not require re-entering credentials. Change credentials locally in VDM only if needed.", If(IsGraph(draft), "Enter the Graph client secret locally in VDM. Tenant ID and client ID are setup identifiers, not the client secret.", "Enter any required SMTP password locally in VDM. A server may permit an unauthenticated relay; confirm that locally rather than inventing credentials.")),
            .credential_policy = "Never put SMTP passwords, Graph client secrets, access tokens or other secrets in MCP arguments or chat. Enter/change credentials locally in VDM's Email Profiles editor. MCP only configures non-secret SMTP or Microsoft Graph settings and preserves existing encrypted credential records without decoding them.",
            .authentication_tested = False, .delivery_ready = CType(Nothing, Boolean?), .email_sent = False, .displayed_in_vdm = False,
            .edits_preserve_credentials = True, .save_requires_overwrite_existing = draft.OriginalBytes IsNot Nothing,
            .next_step = If(issues.Count > 0, "Ask only for the missing/invalid non-secret setup fields. Never ask for passwords or client secrets in chat.", "Save the profile with its current expected_revision; existing files also require overwrite_existing=true. Complete credentials locally in VDM, then explicitly refresh scheduler email-profile metadata.")}
    End Function
    Private Sub CheckSource(draft As ProfileDraft)
        Try
            ' Resolving the name again re-checks it against the current profile root.
            Dim path = Resolve(draft.Name)
            ' A new draft only needs the name to still be free; an opened draft needs the file
            ' bytes to still match SourceRevision.
            If draft.OriginalBytes Is Nothing Then
                If File.Exists(path) Then Throw New ModelContextProtocol.McpException("This profile name now exists. Open it before editing; it was not overwritten.")
            Else
                Using stream As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)
                    If Digest(ReadBytes(stream)) <> draft.SourceRevision Then Throw New ModelContextProtocol.McpException("The saved email profile changed, possibly through local credential entry. Reopen it before editing; no credentials or settings were overwritten.")
                End Using
            End If
        Catch ex As IO.IOException
            Throw New ModelContextProtocol.McpException("The email profile is missing, unavailable or locked. Review the current profile and reopen it when available; no credentials/settings were changed.")
        Catch ex As UnauthorizedAccessException
            Throw New ModelContextProtocol.McpException("The email profile is inaccessible with the current filesystem permissions. No credentials/settings were changed.")
        End Try
    End Sub
    ''' <summary>
    ''' Writes rendered bytes to a temporary file under a lock file for this target, re-checks the
    ''' source, then moves or replaces the target. It returns the bytes now stored, which are the
    ''' original bytes when nothing changed.
    ''' </summary>
    Private Function Commit(draft As ProfileDraft, verify As Action, token As Threading.CancellationToken) As Byte()
        Dim targetPath = Resolve(draft.Name) : Directory.CreateDirectory(session.EmailProfileRoot)
        Dim writeRoot = Path.Combine(session.EmailProfileRoot, ".McpEmailProfileWrites")
        ' The work directory is refused if it exists as a reparse point, so temporary files and
        ' backups are never written through a link.
        If Directory.Exists(writeRoot) AndAlso (File.GetAttributes(writeRoot) And FileAttributes.ReparsePoint) <> 0 Then Throw New ModelContextProtocol.McpException("Linked email-profile work directories are unavailable.")
        Directory.CreateDirectory(writeRoot)
        ' The lock name is the digest of the upper-cased target path, so names that differ only in
        ' case share the same lock file.
        Dim lockName = Digest(Encoding.UTF8.GetBytes(targetPath.ToUpperInvariant())), tempPath = Path.Combine(writeRoot, Guid.NewGuid().ToString("N") & ".tmp")
        Try
            ' With FileShare.None, a second save of the same target gets an IOException here,
            ' which is reported through the locked-profile message.
            Using writeGate As New FileStream(Path.Combine(writeRoot, lockName & ".lock"), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
                Dim bytes = Render(draft)
                If bytes.Length > MaximumBytes Then Throw New ModelContextProtocol.McpException("Email profiles are limited to 256 KiB.")
                ' CreateNew with a unique name ensures no existing file is reused. Flush(True)
                ' pushes the bytes to disk before the target is touched.
                Using stream As New FileStream(tempPath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                    stream.Write(bytes) : stream.Flush(True)
                End Using
                ' Parsing the rendered bytes confirms they can be read back before the target is
                ' changed; the name and root are then checked again.
                Parse(targetPath, bytes) : token.ThrowIfCancellationRequested() : verify() : Resolve(draft.Name)
                If draft.OriginalBytes Is Nothing Then
                    CommitAction(Sub() Net48.Move(tempPath, targetPath, False), verify, token)
                Else
                    ' The handle allows Delete sharing so File.Replace can still swap the file
                    ' while this handle keeps open the content that is about to be hashed.
                    Using source As New FileStream(targetPath, FileMode.Open, FileAccess.Read, FileShare.Read Or FileShare.Delete)
                        If Digest(ReadBytes(source)) <> draft.SourceRevision Then Throw New ModelContextProtocol.McpException("The saved email profile changed. Reopen it before saving; newer credentials/settings were not overwritten.")
                        token.ThrowIfCancellationRequested() : verify()
                        ' When the rendered bytes equal the original, nothing is written. The
                        ' backup made by File.Replace goes into the work directory under the lock
                        ' name and is overwritten on each save.
                        If Not bytes.SequenceEqual(draft.OriginalBytes) Then CommitAction(Sub() File.Replace(tempPath, targetPath, Path.Combine(writeRoot, lockName & ".previous")), verify, token)
                    End Using
                End If
                Return bytes
            End Using
        Catch ex As IO.IOException
            ' McpExceptions thrown inside the Try are not IOExceptions, so they pass through with
            ' their own messages.
            Throw New ModelContextProtocol.McpException("The email profile is unavailable, locked, or its name already exists. No lock was bypassed. Inspect/open the current profile before retrying.")
        Catch ex As UnauthorizedAccessException
            Throw New ModelContextProtocol.McpException("VDM cannot write this email profile with the current filesystem permissions. No credential contents are returned.")
        Finally
            ' After a successful move or replace the temporary file no longer exists, so this only
            ' removes files left behind by failed or skipped writes.
            If File.Exists(tempPath) Then File.Delete(tempPath)
        End Try
    End Function
    ''' <summary>
    ''' The final verify and cancellation check run inside the wrapped action, immediately before
    ''' the file operation, even when publishFile decides when to call it.
    ''' </summary>
    Private Sub CommitAction(action As Action, verify As Action, token As Threading.CancellationToken)
        Dim verified As Action = Sub()
                                     verify() : token.ThrowIfCancellationRequested() : action()
                                 End Sub
        If publishFile Is Nothing Then verified() Else publishFile(verified)
    End Sub
    Private Shared Function Render(draft As ProfileDraft) As Byte()
        ' An opened draft with no changes is returned byte for byte, including credential and
        ' unknown records.
        If draft.OriginalBytes IsNot Nothing AndAlso draft.Changes.Count = 0 Then Return draft.OriginalBytes
        Dim builder As New StringBuilder(), handled As New HashSet(Of String)(StringComparer.Ordinal)
        ' New records use the file's first line ending, or CRLF when the file has none.
        Dim ending = If(draft.Lines.FirstOrDefault(Function(line) line.Ending <> "")?.Ending, vbCrLf)
        For Each line In draft.Lines
            ' Only changed lines are rewritten, each with its own original ending. Credential and
            ' unknown records are copied from their raw text.
            If draft.Changes.ContainsKey(line.Key) Then
                builder.Append("!!").Append(line.Key).Append("!!").Append(New Simple3Des("NorvaVel").EncryptData(draft.Changes(line.Key))).Append(line.Ending) : handled.Add(line.Key)
            Else
                builder.Append(line.Raw)
            End If
        Next
        ' Changed fields that had no line in the file are appended.
        Dim additions = draft.Changes.Where(Function(pair) Not handled.Contains(pair.Key)).ToList()
        ' A new draft also writes every remaining advertised field with its current value, plus
        ' empty credential records for local entry later.
        If draft.OriginalBytes Is Nothing Then
            For Each nativeName In VdmMcpEmailProfileFields.NativeNames.Values
                If Not draft.Changes.ContainsKey(nativeName) Then additions.Add(New KeyValuePair(Of String, String)(nativeName, Value(draft, nativeName)))
            Next
            For Each hiddenName In {"MailServerPassword", "GraphClientSecret"} : additions.Add(New KeyValuePair(Of String, String)(hiddenName, "")) : Next
        End If
        ' If the last line had no terminator, one is added first so an appended record does not
        ' join the previous line.
        If additions.Count > 0 AndAlso builder.Length > 0 AndAlso Not {ChrW(10), ChrW(13)}.Contains(builder(builder.Length - 1)) Then builder.Append(ending)
        For Each pair In additions : builder.Append("!!").Append(pair.Key).Append("!!").Append(New Simple3Des("NorvaVel").EncryptData(pair.Value)).Append(ending) : Next
        ' The preamble restores any byte-order mark that was read; the default UTF-8 encoding has
        ' an empty preamble.
        Return draft.Encoding.GetPreamble().Concat(draft.Encoding.GetBytes(builder.ToString())).ToArray()
    End Function
    ''' <summary>
    ''' Hex text of Net48.HashData, used both as SourceRevision and as the lock file name. Revision
    ''' comparisons in this file use the file's text compare mode.
    ''' </summary>
    Private Shared Function Digest(bytes As Byte()) As String
        Return Net48.ToHexString(Net48.HashData(bytes))
    End Function
    Private Shared Function Instructions() As Object
        Return New With {.supported_transports = {"smtp", "microsoft_graph"}, .non_secret_fields = VdmMcpEmailProfileFields.NativeNames.Keys.ToArray(), .required_smtp = {"sender", "smtp_server", "smtp_port"}, .required_graph = {"sender", "default_recipients", "graph_tenant_id", "graph_client_id"}, .local_only_credentials = {"SMTP password", "Microsoft Graph client secret", "access/refresh tokens"}, .credential_policy = "Never put SMTP passwords, Graph client secrets, access tokens or other secrets in MCP arguments or chat. Enter/change credentials locally in VDM's Email Profiles editor. MCP only configures non-secret SMTP or Microsoft Graph settings and preserves existing encrypted credential records without decoding them.", .workflow = {"Read setup instructions and list_scheduler_email_profiles.", "Create a profile draft or open a saved profile; only supply non-secret settings.", "Inspect missing_or_invalid_settings, ask for missing setup information, update with the current expected_revision and validate.", "Save; an existing profile requires overwrite_existing=true. Existing credential and opaque records are preserved.", "The user enters any credentials locally in VDM's Email Profiles editor and saves there. MCP never opens the editor automatically.", "Call refresh_scheduler_email_profiles to make current safe metadata selectable by scheduler tools. Reopen drafts after local saves."}, .limits = New With {.maximum_drafts = 20, .maximum_file_bytes = MaximumBytes}, .email_sent = False, .authentication_tested = False, .delivery_test_tool_available = False, .note = "Saving a profile affects jobs that select that profile by name on future runs. Configuration validation does not establish valid credentials or delivery readiness. No profile deletion, rename, send-test action or credential-storage migration is included."}
    End Function
    ''' <summary>
    ''' Holds one editable profile. OriginalBytes is Nothing until the draft is read from or saved
    ''' to disk, which decides both overwrite rules and how Render builds its output.
    ''' </summary>
    Private NotInheritable Class ProfileDraft
        ''' <summary>
        ''' Id stays the same across updates and saves; Revision is replaced on each successful
        ''' update or save.
        ''' </summary>
        Friend Id, Revision As String
        Friend Name, TargetPath, SourceRevision As String
        Friend OriginalBytes As Byte()
        Friend CreatedByMcp As Boolean
        Friend Encoding As Text.Encoding
        ''' <summary>
        ''' Values holds the current plaintext of each advertised field; Changes holds only the
        ''' fields Render must write.
        ''' </summary>
        Friend Values, Changes As Dictionary(Of String, String)
        ''' <summary>
        ''' Parsed records in file order. Only Parse adds to this list.
        ''' </summary>
        Friend Lines As List(Of ProfileLine)
        Public Sub New()
            Id = Guid.NewGuid().ToString("N") : Revision = Guid.NewGuid().ToString("N") : CreatedByMcp = True : Encoding = New Text.UTF8Encoding(False, True)
            Values = New Dictionary(Of String, String)(StringComparer.Ordinal) : Changes = New Dictionary(Of String, String)(StringComparer.Ordinal) : Lines = New List(Of ProfileLine)()
        End Sub
        Friend Function Clone() As ProfileDraft
            ' MemberwiseClone shares Lines and OriginalBytes with the copy, while Values and
            ' Changes get their own dictionaries so a patch does not change the stored draft.
            Dim copy = DirectCast(MemberwiseClone(), ProfileDraft) : copy.Values = New Dictionary(Of String, String)(Me.Values, StringComparer.Ordinal) : copy.Changes = New Dictionary(Of String, String)(Me.Changes, StringComparer.Ordinal) : Return copy
        End Function
    End Class
    ''' <summary>
    ''' Raw includes the line ending; Ending is kept separately so a rewritten value can reuse it.
    ''' </summary>
    Private NotInheritable Class ProfileLine
        Friend Raw, Key, Ending As String
    End Class
End Class
