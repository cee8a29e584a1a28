' Parses a saved native VDM view file into a line-based model, checks its record structure,
' collects every connection profile it refers to, and can later re-check or copy the exact bytes
' read at open time. Read resolves and size-checks the file, then ReadSnapshot parses the bytes,
' hashes them into Revision and, for View-of-Views files, walks the embedded child snapshots
' through ValidateEmbeddedVoV. VerifySource compares the file on disk against that Revision, and
' SaveCopy publishes the captured bytes under a new name without replacing an existing file.
' VdmMcpLibraryRequest holds arguments for library operations. Option Compare Text makes every =
' and Select Case string test here case-insensitive, while the HashSets use their own comparers.
Option Compare Text
Imports System.Security.Cryptography
Imports System.Threading
Imports ModelContextProtocol
Imports System.Text.RegularExpressions
''' <summary>Native VDM view text model.</summary>
Friend NotInheritable Class VdmMcpNativeViewDocument
    ''' <summary>
    ''' Raw file content captured at open; SaveCopy writes these bytes, not whatever is on disk
    ''' later.
    ''' </summary>
    Friend Property Bytes As Byte()
    Friend Property Lines As String()
    Friend Property SavedPath As String
    ''' <summary>
    ''' Always contains the connectionId passed to ReadSnapshot, because the profile set is seeded
    ''' with it; the set ignores case, so duplicates differing only by case collapse.
    ''' </summary>
    Friend Property ConnectionIds As String()
    ''' <summary>
    ''' Distinct section names found outside Start/End blocks, including the Start block names
    ''' themselves, sorted ordinally.
    ''' </summary>
    Friend Property Sections As String()
    ''' <summary>
    ''' Hex form of Net48.HashData over Bytes; VerifySource compares it ordinally against a fresh
    ''' hash of the file.
    ''' </summary>
    Friend Property Revision As String
    Friend Property QueryOnly As Boolean
    Friend Property QueryDocument As VdmMcpViewDocument
    Friend Property IsVoV As Boolean
    Friend Property HasMdsQuery As Boolean
    ''' <summary>
    ''' The size is checked before reading and again on the read bytes, since the file can grow
    ''' between the two steps.
    ''' </summary>
    Friend Shared Function Read(root As String, connectionId As String, viewName As String) As VdmMcpNativeViewDocument
        Dim path = VdmMcpQueryViewStore.ResolvePath(root, viewName, True)
        If Not IO.File.Exists(path) Then Throw New McpException("View was not found in VDM's MCP Views folder.")
        If New IO.FileInfo(path).Length > 16777216L Then Throw New McpException("Native view exceeds the supported 16 MiB file size.")
        Dim bytes = IO.File.ReadAllBytes(path)
        If bytes.Length > 16777216 Then Throw New McpException("Native view exceeds the supported 16 MiB file size.")
        Return ReadSnapshot(bytes, path, connectionId)
    End Function
    Friend Shared Function ReadSnapshot(bytes As Byte(), path As String, connectionId As String) As VdmMcpNativeViewDocument
        ' A null array is rejected with the same size message.
        If bytes Is Nothing OrElse bytes.Length > 16777216 Then Throw New McpException("Native view exceeds the supported 16 MiB file size.")
        Dim lines As New List(Of String)
        ' BOM detection is on, with UTF-8 as the fallback; ReadLine splits on CR, LF or CRLF, and
        ' a trailing newline adds no empty final line.
        Using reader As New IO.StreamReader(New IO.MemoryStream(bytes), Text.Encoding.UTF8, True)
            While Not reader.EndOfStream
                lines.Add(reader.ReadLine())
            End While
        End Using
        Dim document As VdmMcpNativeViewDocument
        document = New VdmMcpNativeViewDocument With {.Bytes = bytes, .Lines = lines.ToArray(), .SavedPath = path,
            .Revision = Net48.ToHexString(Net48.HashData(bytes))
        }
        ' Extension gives the first guess; a VoVJob record later forces IsVoV on even without
        ' .vdmv, which then fails the extension check below.
        document.IsVoV = IO.Path.GetExtension(path).Equals(".vdmv", StringComparison.OrdinalIgnoreCase)
        Dim sections As New HashSet(Of String)(StringComparer.Ordinal)
        Dim profiles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {connectionId}
        Dim expectedEndTag As String = Nothing, value As String = Nothing, separator = ";;", queryMarker As Boolean = False
        For Each line As String In lines
            ' Lines inside a Start/End block are skipped until the matching end tag, matched
            ' without regard to case because of Option Compare Text.
            If expectedEndTag IsNot Nothing Then
                If line = expectedEndTag Then expectedEndTag = Nothing
            ElseIf Not line.StartsWith("!!", StringComparison.Ordinal) Then
                ' Only blank lines are allowed between records outside a block.
                If Not String.IsNullOrWhiteSpace(line) Then Throw New McpException("Invalid native view record outside a saved section.")
            Else
                ' A record looks like "!!McpConnection!!prod", which splits into {"",
                ' "McpConnection", "prod"}; "!!Version" gives two fields and is rejected.
                Dim fields = line.Split({"!!"}, StringSplitOptions.None)
                If fields.Length < 3 Then Throw New McpException("Invalid native view record.")
                ' The section is recorded before the Start test, so block names such as
                ' StartVoVView also land in sections and later stop QueryOnly.
                Dim section = fields(1) : sections.Add(section)
                If section.StartsWith("Start", StringComparison.Ordinal) AndAlso fields(2).Length = 0 Then
                    ' "!!StartVoVView!!" gives an empty third field and expects "!!EndVoVView!!";
                    ' Substring(5) drops "Start".
                    expectedEndTag = "!!End" & section.Substring(5) & "!!" : Continue For
                End If
                If section = "VoVJob" Then document.IsVoV = True
                Select Case section
                    Case "McpConnection"
                        If Not String.Equals(fields(2), connectionId, StringComparison.OrdinalIgnoreCase) Then _
                            Throw New McpException("The native view belongs to a different connection profile.")
                    Case "McpQueryView" : queryMarker = True
                    Case "AdvancedDetails"
                        ' Only one top-level AdvancedDetails record is allowed; copies inside
                        ' blocks are never seen here.
                        If value IsNot Nothing Then Throw New McpException("Duplicate native query record.")
                        ' "<br/>" encodes line breaks inside the single-line record.
                        value = fields(2).Replace("<br/>", Environment.NewLine)
                    Case "MultiQuerySplitter" : separator = fields(2)
                    Case "ReportField", "MDSLinkedField"
                        ' A profile is taken only when the record has exactly 8 fields, from index
                        ' 7.
                        If fields.Length = 8 AndAlso Not String.IsNullOrWhiteSpace(fields(7)) Then profiles.Add(fields(7))
                    Case "ReportTable"
                        ' ReportTable records carry their profile at index 9 and only count with
                        ' 13 or 10 fields.
                        If (fields.Length = 13 OrElse fields.Length = 10) AndAlso Not String.IsNullOrWhiteSpace(fields(9)) Then profiles.Add(fields(9))
                    Case "VoVConnection"
                        ' The profile is the last "||"-separated piece, so "a||b||Sales" adds
                        ' "Sales".
                        Dim label = fields(2).Split({"||"}, StringSplitOptions.None).Last()
                        If Not String.IsNullOrWhiteSpace(label) Then profiles.Add(label)
                End Select
            End If
        Next
        If expectedEndTag IsNot Nothing Then Throw New McpException("A native view section is incomplete: " & expectedEndTag)
        ' A Version record outside any block is required for the file to count as a native view.
        If Not sections.Contains("Version") Then Throw New McpException("The file is not a native VDM view.")
        If document.IsVoV Then
            If Not IO.Path.GetExtension(path).Equals(".vdmv", StringComparison.OrdinalIgnoreCase) Then _
                Throw New McpException("A native View-of-Views requires the .vdmv extension.")
            Dim mds = False
            ' Starts the recursive walk at depth 0, where at least one VoVJob is required.
            ValidateEmbeddedVoV(lines.ToArray(), connectionId, profiles, 0, mds)
            document.HasMdsQuery = mds
        End If
        If value IsNot Nothing Then
            If AdvancedQueryMdsMarker.ContainsMdsSegment(value, separator) Then document.HasMdsQuery = True
            ' An empty separator treats the whole query text as a single part.
            For Each part In If(String.IsNullOrEmpty(separator), {value}, value.Split({separator}, StringSplitOptions.None))
                ' The directive must open the part, so "{ConPro: Sales} SELECT 1" adds "Sales" but
                ' a directive placed after SQL text is ignored.
                Dim profile = Regex.Match(part, "^\s*\{\s*(?:ConnectionProfile|ConPro|Connection)\s*:(?<profile>[^{}]*)\}\s*", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
                If profile.Success Then profiles.Add(profile.Groups("profile").Value.Trim())
            Next
        End If
        Dim operationalSections As New HashSet(Of String)(StringComparer.Ordinal) From {"Version", "McpQueryView", "McpConnection", "McpQueries",
            "McpParameters", "MultiQuerySplitter", "MultiQueryNameSplitter", "TableCount", "UseAdvancedQuery", "AdvancedDetails", "Parameter"
        }
        ' Query-only needs the McpQueryView marker and every section, block names included, in the
        ' operational list above.
        document.QueryOnly = queryMarker AndAlso sections.All(Function(key) operationalSections.Contains(key))
        If document.QueryOnly Then document.QueryDocument = VdmMcpQueryViewStore.ReadDocumentLines(connectionId, lines.ToArray())
        document.ConnectionIds = profiles.ToArray()
        document.Sections = sections.OrderBy(Function(key) key, StringComparer.Ordinal).ToArray()
        Return document
    End Function
    ''' <summary>
    ''' Scans a VoV's records, capturing the lines of each StartVoVView block as a child snapshot
    ''' and validating it one level deeper; profiles and hasMds accumulate across all levels, and
    ''' depths 0 through 8 are accepted.
    ''' </summary>
    Private Shared Sub ValidateEmbeddedVoV(lines As String(), connectionId As String, profiles As HashSet(Of String), depth As Integer, ByRef hasMds As Boolean)
        If depth > 8 Then Throw New McpException("Nested View-of-Views exceeds the supported depth.")
        Dim jobCount = 0, viewCount = 0, expectedEndTag As String = Nothing, snapshot As List(Of String) = Nothing
        For Each line In lines
            If expectedEndTag IsNot Nothing Then
                ' A StartVoVView line inside a child snapshot block is refused rather than
                ' flattened.
                If snapshot IsNot Nothing AndAlso line = "!!StartVoVView!!" Then
                    Throw New McpException("Nested VoV children are not supported by the MCP snapshot loader; the original file was not changed.")
                End If
                If line = expectedEndTag Then
                    If snapshot IsNot Nothing Then
                        ' The end tag closes the child, so its collected lines are checked before
                        ' scanning continues.
                        ValidateEmbeddedVoV(snapshot.ToArray(), connectionId, profiles, depth + 1, hasMds)
                        snapshot = Nothing
                    End If
                    expectedEndTag = Nothing
                Else
                    snapshot?.Add(line)
                End If
                Continue For
            End If
            ' Unlike ReadSnapshot, non-record lines are skipped here instead of rejected.
            Dim fields = line.Split({"!!"}, StringSplitOptions.None)
            If fields.Length < 3 Then Continue For
            If fields(1).StartsWith("Start", StringComparison.Ordinal) AndAlso fields(2) = "" Then
                expectedEndTag = "!!End" & fields(1).Substring(5) & "!!"
                If fields(1) = "StartVoVView" Then
                    viewCount += 1
                    snapshot = New List(Of String)
                End If
                Continue For
            End If
            Select Case fields(1)
                Case "VoVJob" : jobCount += 1
                Case "VoVConnection"
                    Dim profile = fields(2).Split({"||"}, StringSplitOptions.None).Last()
                    If Not String.IsNullOrWhiteSpace(profile) Then profiles.Add(profile)
                Case "McpConnection"
                    If Not String.IsNullOrWhiteSpace(fields(2)) Then profiles.Add(fields(2))
                Case "ReportTable", "ReportField", "MDSLinkedField"
                    Dim profileIndex = If(fields(1) = "ReportTable", 9, 7)
                    If (fields.Length = If(profileIndex = 9, 13, 8) OrElse (profileIndex = 9 AndAlso fields.Length = 10)) AndAlso Not String.IsNullOrWhiteSpace(fields(profileIndex)) Then profiles.Add(fields(profileIndex))
                Case "AdvancedDetails"
                    ' Directives are searched anywhere in the text and the separator is fixed at
                    ' ";;", unlike the anchored per-part match at top level.
                    Dim advanced = fields(2).Replace("<br/>", Chr(10))
                    If AdvancedQueryMdsMarker.ContainsMdsSegment(advanced, ";;") Then hasMds = True
                    For Each match As Match In Regex.Matches(advanced, "\{\s*(?:ConnectionProfile|ConPro|Connection)\s*:(?<profile>[^{}]*)\}", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
                        profiles.Add(match.Groups("profile").Value.Trim())
                    Next
            End Select
        Next
        ' Every VoVJob must pair with an embedded StartVoVView block, with at most 100 jobs; two
        ' jobs and one embedded view fails, as does a top-level file with no jobs, while child
        ' levels may have none.
        If expectedEndTag IsNot Nothing OrElse jobCount <> viewCount OrElse jobCount > 100 OrElse (depth = 0 AndAlso jobCount = 0) Then Throw New McpException("VoV report design requires a complete embedded snapshot for every child view; external linked views are not followed. Save the complete VoV in VDM first.")
    End Sub
    ''' <summary>
    ''' Rehashes the current file and throws if it is missing, larger than 16 MiB, or differs from
    ''' the Revision taken at open.
    ''' </summary>
    Friend Sub VerifySource()
        If Not IO.File.Exists(SavedPath) OrElse New IO.FileInfo(SavedPath).Length > 16777216L OrElse
                Not String.Equals(Net48.ToHexString(Net48.HashData(IO.File.ReadAllBytes(SavedPath))), Revision, StringComparison.Ordinal) Then Throw New McpException("The saved view changed after open_view. Reopen it in MCP before displaying it; the desktop was not changed.")
    End Sub
    ''' <summary>
    ''' Keeps only top-level operational records, skipping block contents and markers, so a query
    ''' can be read even when QueryOnly is false.
    ''' </summary>
    Friend Function ReadDesignQuery(connectionId As String) As VdmMcpViewDocument
        Dim queryLines As New List(Of String)
        Dim operationalSections As New HashSet(Of String)(StringComparer.Ordinal) From {"Version", "McpQueryView", "McpConnection", "McpQueries",
            "McpParameters", "MultiQuerySplitter", "MultiQueryNameSplitter", "TableCount", "UseAdvancedQuery", "AdvancedDetails", "Parameter"
        }
        Dim expectedEndTag As String = Nothing
        For Each line In Lines
            If expectedEndTag IsNot Nothing Then
                If line = expectedEndTag Then expectedEndTag = Nothing
            Else
                Dim fields = line.Split({"!!"}, StringSplitOptions.None) : If fields.Length < 3 Then Continue For
                If fields(1).StartsWith("Start", StringComparison.Ordinal) AndAlso fields(2) = "" Then
                    expectedEndTag = "!!End" & fields(1).Substring(5) & "!!"
                ElseIf operationalSections.Contains(fields(1)) Then
                    queryLines.Add(line)
                End If
            End If
        Next
        Return VdmMcpQueryViewStore.ReadDocumentLines(connectionId, queryLines.ToArray())
    End Function
    Friend Function SaveCopy(root As String, connectionId As String, viewName As String, token As CancellationToken) As Object
        Dim path = VdmMcpQueryViewStore.ResolvePath(root, viewName, IsVoV)
        If IsVoV AndAlso Not IO.Path.GetExtension(path).Equals(".vdmv", StringComparison.OrdinalIgnoreCase) Then _
            Throw New McpException("Save this View-of-Views with a .vdmv filename.")
        IO.Directory.CreateDirectory(root)
        ' The temporary file sits in root itself, with a leading dot and a random name, so a
        ' partial write never appears under the requested name.
        Dim temp = IO.Path.Combine(root, "." & Guid.NewGuid().ToString("N") & ".tmp")
        Try
            ' The source bytes were copied at open time. Cancellation may discard the copy but may never publish a partial file.
            IO.File.WriteAllBytes(temp, Bytes) : token.ThrowIfCancellationRequested()
            Try
                Net48.Move(temp, path, False)
            Catch ex As IO.IOException When IO.File.Exists(path)
                Throw New McpException("A view with that name already exists. Choose a new name; existing files are never overwritten.")
            End Try
        Finally
            ' Runs after a successful move too, when the temporary file no longer exists.
            If IO.File.Exists(temp) Then IO.File.Delete(temp)
        End Try
        ' Reports the saved copy with the open-time Revision and sections; sql_executed is always
        ' False.
        Return New With {.view_name = IO.Path.GetFileName(path), .file_path = path, .connection_id = connectionId,
            .native_document_preserved = True, .native_revision = Revision, .sections = Sections, .sql_executed = False}
    End Function
End Class
''' <summary>
''' Carries the arguments of one library request; Offset defaults to 0 and Limit to 50.
''' </summary>
Friend NotInheritable Class VdmMcpLibraryRequest
    Friend Property Category As String
    Friend Property Name As String
    Friend Property NewCategory As String
    Friend Property ExpectedRevision As String
    Friend Property Parameter As VdmMcpViewParameter
    ''' <summary>
    ''' Nullable so an absent JSON value can be told apart from one that was supplied.
    ''' </summary>
    Friend Property NativeParameter As Text.Json.JsonElement?
    Friend Property Changes As Text.Json.JsonElement?
    Friend Property Recursive As Boolean
    Friend Property Offset As Integer
    Friend Property Limit As Integer = 50
End Class
