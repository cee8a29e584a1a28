' Parses, validates, copies and writes back line-based scheduler job files, and lists, resolves
' and saves those files inside a configured directory. ReadSnapshot turns "!!"-delimited lines
' into a document of top-level records, views and per-view executions, and Lines flattens that
' tree back into lines in the same marker format. Read and Save both go through ReadSnapshot, so a
' saved file must pass the same size, nesting, count and uniqueness rules that loading enforces.
' Resolve and RejectReparse keep every caller-supplied filename inside the shared root. Option
' Compare Text makes every `=`, `<>` and Select Case string comparison here case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Holds one parsed job: top-level records plus views, each of which owns its executions; all the
''' data is kept as raw record lines.
''' </summary>
Friend NotInheritable Class VdmMcpSchedulerDocument
    Friend Property Id As String = System.Guid.NewGuid().ToString("N")
    Friend Property Revision As String = System.Guid.NewGuid().ToString("N")
    Friend Property Name As String
    Friend Property Records As New List(Of String)
    Friend Property Views As New List(Of VdmMcpSchedulerView)
    Friend Property SourcePath As String
    Friend Property SourceRevision As String

    ''' <summary>
    ''' Copies the record and view lists, so edits to the clone leave the source untouched, and
    ''' keeps Id and Revision so the clone still identifies the same document.
    ''' </summary>
    Friend Function Clone() As VdmMcpSchedulerDocument
        Return New VdmMcpSchedulerDocument With {
            .Id = Me.Id,
            .Revision = Me.Revision,
            .Name = Me.Name,
            .Records = New List(Of String)(Me.Records),
            .Views = Me.Views.Select(Function(view) view.Clone()).ToList(),
            .SourcePath = Me.SourcePath,
            .SourceRevision = Me.SourceRevision
        }
    End Function

    Friend Shared Function Read(path As String) As VdmMcpSchedulerDocument
        ' The size check before reading rejects large files without loading them into memory.
        If Not File.Exists(path) OrElse (New FileInfo(path)).Length > 4 * 1024 * 1024 Then
            Throw New ModelContextProtocol.McpException("Job was not found or exceeds the 4 MiB native job limit.")
        End If
        Dim bytes = File.ReadAllBytes(path)
        ' Checked again after reading because the file can change between the FileInfo check and
        ' the read.
        If bytes.Length > 4 * 1024 * 1024 Then Throw New ModelContextProtocol.McpException("Native job exceeds the 4 MiB file limit.")
        Return ReadSnapshot(bytes, path)
    End Function

    ' Bytes read elsewhere (artifact history) go through the same parse and the same size rule.
    Friend Shared Function ReadSnapshot(bytes As Byte(), path As String) As VdmMcpSchedulerDocument
        If bytes Is Nothing OrElse bytes.Length > 4 * 1024 * 1024 Then Throw New ModelContextProtocol.McpException("Native job exceeds the 4 MiB file limit.")
        ' SourceRevision is the hex form of a hash of the exact bytes, so any byte change gives a
        ' different revision; Id is left at its fresh default and differs on every read.
        Dim result As New VdmMcpSchedulerDocument With {.Name = IO.Path.GetFileNameWithoutExtension(path), .SourcePath = path, .SourceRevision = Net48.ToHexString(Net48.HashData(bytes))}
        Dim currentView As VdmMcpSchedulerView = Nothing
        Dim currentRun As VdmMcpSchedulerExecution = Nothing
        Using reader As New StreamReader(New MemoryStream(bytes), Encoding.UTF8, True)
            While Not reader.EndOfStream
                Dim line = reader.ReadLine()
                ' Blank lines are skipped wherever they appear, so they never become records.
                If line = "" Then Continue While
                ' Each kept line must split into at least three parts, e.g. "!!Version!!1.0" gives
                ' "", "Version", "1.0", and "!!StartSchedulerView!!" gives "",
                ' "StartSchedulerView", "". ValidateUnique relies on this when it reads parts(1).
                If line.Length > 256 * 1024 OrElse Not line.StartsWith("!!", StringComparison.Ordinal) OrElse line.Split(New String() {"!!"}, StringSplitOptions.None).Length < 3 Then Throw New ModelContextProtocol.McpException("Invalid native job record.")
                ' Under Option Compare Text these markers match in any letter case.
                Select Case line
                    Case "!!StartSchedulerView!!"
                        If currentView IsNot Nothing Then Throw New ModelContextProtocol.McpException("Nested scheduler views are invalid.")
                        currentView = New VdmMcpSchedulerView()
                    Case "!!StartSchedulerExecution!!"
                        If currentView Is Nothing OrElse currentRun IsNot Nothing Then Throw New ModelContextProtocol.McpException("Invalid scheduler execution nesting.")
                        currentRun = New VdmMcpSchedulerExecution()
                    Case "!!EndSchedulerExecution!!"
                        If currentRun Is Nothing Then Throw New ModelContextProtocol.McpException("Unmatched scheduler execution end.")
                        currentView.Executions.Add(currentRun)
                        currentRun = Nothing
                    Case "!!EndSchedulerView!!"
                        If currentView Is Nothing OrElse currentRun IsNot Nothing Then Throw New ModelContextProtocol.McpException("Unmatched scheduler view end.")
                        result.Views.Add(currentView)
                        currentView = Nothing
                    Case Else
                        ' A record goes to the innermost open block: the open execution, else the
                        ' open view, else the document.
                        Dim target = If(currentRun IsNot Nothing, currentRun.Records, If(currentView IsNot Nothing, currentView.Records, result.Records))
                        target.Add(line)
                End Select
                ' Checked after every line, so an oversized file fails as soon as the 51st view or
                ' 201st execution closes.
                If result.Views.Count > 50 OrElse result.Views.Sum(Function(item) item.Executions.Count) > 200 Then Throw New ModelContextProtocol.McpException("Jobs support at most 50 views and 200 executions.")
            End While
        End Using
        Dim parsedVersion As Version = Nothing
        ' A view or execution left open at end of input is rejected, and the top level must
        ' contain a parseable Version record; a missing one yields "" from Value, which TryParse
        ' rejects.
        If currentView IsNot Nothing OrElse currentRun IsNot Nothing OrElse Not Version.TryParse(Value(result.Records, "Version"), parsedVersion) Then Throw New ModelContextProtocol.McpException("Native job is incomplete or has an invalid version.")
        ValidateUnique(result.Records)
        For Each view In result.Views
            ValidateUnique(view.Records)
            ' Every view needs a non-empty View record.
            If Value(view.Records, "View") = "" Then Throw New ModelContextProtocol.McpException("A native scheduler view is missing its file reference.")
            For Each report In view.Executions
                ValidateUnique(report.Records, True)
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Keys compare ordinally, so "Name" and "name" count as different records. In execution mode,
    ''' Parameter records are keyed by their second field: "!!Parameter!!A!!1" and
    ''' "!!Parameter!!B!!2" give "Parameter:A" and "Parameter:B", so both are allowed, but a second
    ''' "A" fails.
    ''' </summary>
    Private Shared Sub ValidateUnique(records As List(Of String), Optional parameters As Boolean = False)
        Dim keys As New HashSet(Of String)(StringComparer.Ordinal)
        For Each record As String In records
            Dim parts = record.Split(New String() {"!!"}, StringSplitOptions.None)
            Dim key = parts(1)
            If parameters AndAlso key = "Parameter" Then key &= ":" & parts(2)
            If Not keys.Add(key) Then Throw New ModelContextProtocol.McpException("Duplicate native scheduler record: " & key)
        Next
    End Sub

    ''' <summary>
    ''' Returns everything after the first record whose prefix matches; a missing key and an empty
    ''' value both give "".
    ''' </summary>
    Friend Shared Function Value(records As List(Of String), key As String) As String
        Dim prefix = "!!" & key & "!!"
        Dim item = records.FirstOrDefault(Function(candidate) candidate.StartsWith(prefix, StringComparison.Ordinal))
        If item IsNot Nothing Then Return item.Substring(prefix.Length)
        Return ""
    End Function

    ''' <summary>
    ''' Replaces only the first record with that key, keeping its position, or appends one at the
    ''' end when none exists.
    ''' </summary>
    Friend Shared Sub SetValue(records As List(Of String), key As String, value As String)
        Dim prefix = "!!" & key & "!!"
        Dim index = records.FindIndex(Function(item) item.StartsWith(prefix, StringComparison.Ordinal))
        If index < 0 Then
            records.Add(prefix & value)
        Else
            records(index) = prefix & value
        End If
    End Sub

    ''' <summary>
    ''' Reverses ReadSnapshot: all top-level records come first, then each view wrapped in its
    ''' markers with its executions nested inside. Top-level records that sat between views in the
    ''' source file come out before the first view.
    ''' </summary>
    Friend Function Lines() As String()
        Dim result As New List(Of String)(Records)
        For Each view In Views
            result.Add("!!StartSchedulerView!!")
            result.AddRange(view.Records)
            For Each run In view.Executions
                result.Add("!!StartSchedulerExecution!!")
                result.AddRange(run.Records)
                result.Add("!!EndSchedulerExecution!!")
            Next
            result.Add("!!EndSchedulerView!!")
        Next
        Return result.ToArray()
    End Function
End Class

Friend NotInheritable Class VdmMcpSchedulerView
    Friend Property Id As String = System.Guid.NewGuid().ToString("N")
    Friend Property SourceRevision As String
    Friend Property Records As New List(Of String)
    Friend Property Executions As New List(Of VdmMcpSchedulerExecution)

    Friend Function Clone() As VdmMcpSchedulerView
        Return New VdmMcpSchedulerView With {
            .Id = Me.Id,
            .SourceRevision = Me.SourceRevision,
            .Records = New List(Of String)(Me.Records),
            .Executions = Me.Executions.Select(Function(run) run.Clone()).ToList()
        }
    End Function
End Class

Friend NotInheritable Class VdmMcpSchedulerExecution
    Friend Property Id As String = System.Guid.NewGuid().ToString("N")
    Friend Property Records As New List(Of String)

    Friend Function Clone() As VdmMcpSchedulerExecution
        Return New VdmMcpSchedulerExecution With {
            .Id = Me.Id,
            .Records = New List(Of String)(Me.Records)
        }
    End Function
End Class

Partial Friend NotInheritable Class VdmMcpSchedulerEmailProfiles
    ''' <summary>
    ''' Reads summary metadata from up to 500 ".vdmem" files directly in the Email subfolder; a
    ''' blank or missing directory yields an empty list.
    ''' </summary>
    Friend Shared Function Capture(profilesDirectory As String) As List(Of VdmMcpSchedulerEmailProfile)
        Dim profiles As New List(Of VdmMcpSchedulerEmailProfile)
        If String.IsNullOrWhiteSpace(profilesDirectory) Then Return profiles
        Dim root As String = IO.Path.Combine(profilesDirectory, "Email")
        If Not IO.Directory.Exists(root) Then Return profiles

        For Each path In IO.Directory.EnumerateFiles(root, "*.vdmem").Take(500)
            Dim item As New VdmMcpSchedulerEmailProfile With {.Name = IO.Path.GetFileNameWithoutExtension(path), .Transport = "unknown"}
            Try
                ' Oversized or linked files are skipped without being added, because Continue For
                ' bypasses profiles.Add.
                If (New IO.FileInfo(path)).Length > 256 * 1024 OrElse (IO.File.GetAttributes(path) And FileAttributes.ReparsePoint) <> 0 Then Continue For
                Dim metadata As New Dictionary(Of String, String)(StringComparer.Ordinal)
                Dim decryptor As New Simple3Des("NorvaVel")
                For Each line In IO.File.ReadLines(path)
                    Dim parts = line.Split(New String() {"!!"}, StringSplitOptions.None)
                    ' Only three-part lines with one of the three known keys are decrypted; a
                    ' later duplicate key overwrites an earlier one.
                    If parts.Length = 3 AndAlso {"MailFrom", "MailRecipient", "EmailTransport"}.Contains(parts(1)) Then
                        metadata(parts(1)) = If(parts(2) = "", "", decryptor.DecryptData(parts(2)))
                    End If
                Next
                Dim value As String = Nothing
                metadata.TryGetValue("MailFrom", item.FromAddress)
                metadata.TryGetValue("MailRecipient", item.DefaultRecipients)
                metadata.TryGetValue("EmailTransport", value)
                Dim transport As EmailTransport
                ' A missing, unparseable or undefined transport value (a number outside the enum,
                ' for example) falls back to "Smtp".
                item.Transport = If([Enum].TryParse(value, True, transport) AndAlso [Enum].IsDefined(GetType(EmailTransport), transport), transport.ToString(), "Smtp")
                item.MetadataAvailable = True
            Catch
                item.FromAddress = Nothing
                item.DefaultRecipients = Nothing
            End Try
            profiles.Add(item)
        Next
        Return profiles
    End Function
End Class

Friend NotInheritable Class VdmMcpSchedulerFiles
    ''' <summary>
    ''' Returns a full path for a relative name only if it stays under root, ends with the extension
    ''' and crosses no link. For example, root "C:\jobs" and "a/b.vdmj" give "C:\jobs\a\b.vdmj".
    ''' </summary>
    Friend Shared Function Resolve(root As String, relative As String, extension As String) As String
        If String.IsNullOrWhiteSpace(root) Then Throw New ModelContextProtocol.McpException("Configure the scheduler/view directory in VDM before sharing it.")
        If String.IsNullOrWhiteSpace(relative) OrElse relative.Length > 240 OrElse Path.IsPathRooted(relative) OrElse relative.IndexOf(ChrW(0)) >= 0 Then
            Throw New ModelContextProtocol.McpException("Supply a relative filename inside the shared directory.")
        End If
        Dim parts = relative.Replace("/", "\").Split("\"c)
        ' Segments are rejected when empty ("a\\b"), "." or "..", when they end in a dot, carry
        ' leading or trailing spaces, or contain invalid filename characters.
        If parts.Any(Function(part) part = "" OrElse part = "." OrElse part = ".." OrElse part.EndsWith(".", StringComparison.Ordinal) OrElse part <> part.Trim() OrElse part.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0) Then
            Throw New ModelContextProtocol.McpException("Invalid relative filename; traversal and device paths are unavailable.")
        End If
        Dim base = Net48.TrimEndingDirectorySeparator(Path.GetFullPath(root))
        Dim result = Path.GetFullPath(Path.Combine(base, relative))
        ' The separator appended to base keeps a sibling such as "C:\jobs2" from passing as being
        ' inside "C:\jobs".
        If Not result.StartsWith(base & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) OrElse Not result.EndsWith(extension, StringComparison.OrdinalIgnoreCase) Then
            Throw New ModelContextProtocol.McpException("Filename must remain inside the shared directory with extension " & extension)
        End If
        ' Each existing component from root down to the file is checked, so a linked folder
        ' anywhere on the path is refused.
        RejectReparse(base)
        Dim current = base
        For Each part In parts
            current = Path.Combine(current, part)
            RejectReparse(current)
        Next
        Return result
    End Function

    Private Shared Sub RejectReparse(path As String)
        If (IO.File.Exists(path) OrElse IO.Directory.Exists(path)) AndAlso (IO.File.GetAttributes(path) And FileAttributes.ReparsePoint) <> 0 Then
            Throw New ModelContextProtocol.McpException("Linked files/directories are unavailable through scheduler MCP tools.")
        End If
    End Sub

    ''' <summary>
    ''' Lists matching files recursively as root-relative names sorted case-insensitively, then
    ''' pages them; count is the total before paging.
    ''' </summary>
    Friend Shared Function List(root As String, extension As String, offset As Integer, limit As Integer) As Object
        If offset < 0 OrElse limit < 1 OrElse limit > 100 Then Throw New ModelContextProtocol.McpException("Use offset >= 0 and limit between 1 and 100.")
        If String.IsNullOrWhiteSpace(root) OrElse Not Directory.Exists(root) Then Return New With {.files = Array.Empty(Of String)(), .count = 0, .offset = offset, .limit = limit}
        RejectReparse(Path.GetFullPath(root))
        ' Linked subdirectories and files are skipped, and unreadable folders are ignored rather
        ' than failing the listing.
        Dim options As New EnumerationOptions With {.RecurseSubdirectories = True, .AttributesToSkip = FileAttributes.ReparsePoint, .IgnoreInaccessible = True}
        ' Taking 10001 detects an over-limit directory without enumerating every file.
        Dim paths = Net48.EnumerateFiles(root, "*" & extension, options).Take(10001).ToArray()
        If paths.Length > 10000 Then Throw New ModelContextProtocol.McpException("The shared directory exceeds the 10000-file discovery limit. Use a narrower VDM directory.")
        Dim names = paths.Select(Function(file) Net48.GetRelativePath(root, file)).OrderBy(Function(name) name, StringComparer.OrdinalIgnoreCase).ToArray()
        Return New With {
            .files = names.Skip(offset).Take(limit).ToArray(),
            .count = names.Length,
            .offset = offset,
            .limit = limit
        }
    End Function

    ''' <summary>
    ''' Writes a new job only; an existing file with the same name is never replaced.
    ''' </summary>
    Friend Shared Function Save(root As String, name As String, document As VdmMcpSchedulerDocument, token As Threading.CancellationToken) As Object
        ' "weekly" becomes "weekly.vdmj"; a null name reaches Resolve and is rejected there.
        If name IsNot Nothing AndAlso Not name.EndsWith(".vdmj", StringComparison.OrdinalIgnoreCase) Then name &= ".vdmj"
        Dim resolved = Resolve(root, name, ".vdmj")
        ' A name with a folder part resolves to a different file name, so only bare filenames
        ' pass.
        If Path.GetFileName(resolved) <> name Then Throw New ModelContextProtocol.McpException("Saving requires a job filename without subdirectories.")
        Directory.CreateDirectory(root)
        ' The temporary name starts with a dot and ends in ".tmp", so listings filtered to ".vdmj"
        ' do not show it.
        Dim temp = Path.Combine(root, "." & Guid.NewGuid().ToString("N") & ".tmp")
        Try
            File.WriteAllLines(temp, document.Lines(), New UTF8Encoding(False))
            If (New FileInfo(temp)).Length > 4 * 1024 * 1024 Then Throw New ModelContextProtocol.McpException("Native job exceeds the 4 MiB file limit.")
            ' Re-parsing the written file ensures that what is saved loads again under the same
            ' rules.
            VdmMcpSchedulerDocument.Read(temp)
            token.ThrowIfCancellationRequested()
            Try
                ' Moving a complete file into place means a failed write never leaves a partial
                ' job under the target name.
                Net48.Move(temp, resolved, False)
            Catch exception As IOException When File.Exists(resolved)
                Throw New ModelContextProtocol.McpException("A job with that filename already exists. Choose a new job_name; existing jobs are never overwritten.")
            End Try
        Finally
            ' Removes the temporary file whenever the move did not happen, whether through
            ' validation failure, cancellation or a name clash.
            If File.Exists(temp) Then File.Delete(temp)
        End Try
        Return New With {.file = Path.GetFileName(resolved), .file_path = resolved, .overwritten = False, .made_active = False}
    End Function
End Class
