' Opens a saved native view file from the MCP Views folder, checks that every line is a
' well-formed "!!" record, and records the connection profiles it refers to and a hash of its
' exact bytes. Read builds the document that VerifySource, ReadDesignQuery and SaveCopy then work
' from, so Read must run first. VerifySource hashes the file again to detect edits made after it
' was opened. ReadDesignQuery pulls out only the query-related records. SaveCopy writes the held
' bytes under a new name without replacing an existing file. With Option Compare Text, every "="
' string comparison here ignores case.
Option Compare Text

Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports ModelContextProtocol

Friend NotInheritable Class VdmMcpLibraryRequest
    Friend Property Category As String
    Friend Property Name As String
    Friend Property NewCategory As String
    Friend Property ExpectedRevision As String
    Friend Property Parameter As VdmMcpViewParameter
    Friend Property NativeParameter As JsonElement?
    Friend Property Changes As JsonElement?
    Friend Property Recursive As Boolean
    Friend Property Offset As Integer
    ''' <summary>
    ''' Paging defaults to the first 50 entries, because Offset starts at 0.
    ''' </summary>
    Friend Property Limit As Integer = 50
End Class

Friend NotInheritable Class VdmMcpNativeViewDocument
    Friend Property Bytes As Byte()
    Friend Property Lines As String()
    Friend Property SavedPath As String
    Friend Property ConnectionIds As String()
    Friend Property Sections As String()
    Friend Property Revision As String
    Friend Property QueryOnly As Boolean
    Friend Property QueryDocument As VdmMcpViewDocument

    Friend Shared Function Read(root As String, connectionId As String, viewName As String) As VdmMcpNativeViewDocument
        Dim filePath = VdmMcpQueryViewStore.ResolvePath(root, viewName)
        If Not File.Exists(filePath) Then Throw New McpException("View was not found in VDM's MCP Views folder.")
        ' Checking the size before reading avoids loading a huge file. The size is checked again
        ' after reading because the file can grow between the two calls.
        If New FileInfo(filePath).Length > 16 * 1024 * 1024 Then Throw New McpException("Native view exceeds the supported 16 MiB file size.")
        Dim fileBytes = File.ReadAllBytes(filePath)
        If fileBytes.Length > 16 * 1024 * 1024 Then Throw New McpException("Native view exceeds the supported 16 MiB file size.")
        Dim fileLines As New List(Of String)
        ' Byte-order-mark detection is on, so a leading BOM is removed and never reaches the first
        ' record.
        Using reader = New StreamReader(New MemoryStream(fileBytes), Encoding.UTF8, True)
            While Not reader.EndOfStream
                fileLines.Add(reader.ReadLine())
            End While
        End Using

        Dim document As New VdmMcpNativeViewDocument With {
            .Bytes = fileBytes,
            .Lines = fileLines.ToArray(),
            .SavedPath = filePath,
            .Revision = Net48.ToHexString(Net48.HashData(fileBytes))
        }
        Dim sectionKinds As New HashSet(Of String)(StringComparer.Ordinal)
        ' The requested profile is always included. The set ignores case, so two spellings of one
        ' name count once.
        Dim connections As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {connectionId}
        Dim sectionEnd As String = Nothing
        Dim queryRecord As String = Nothing
        Dim querySplitter = ";;"
        Dim hasMcpQuery = False
        For Each line In fileLines
            ' Inside an opened block, every line is skipped until its matching end marker appears,
            ' so block contents are never validated or collected.
            If sectionEnd IsNot Nothing Then
                If line = sectionEnd Then sectionEnd = Nothing
                Continue For
            End If
            If Not line.StartsWith("!!", StringComparison.Ordinal) Then
                ' Blank lines outside blocks are allowed. Any other text that does not start with
                ' "!!" rejects the whole file.
                If Not String.IsNullOrWhiteSpace(line) Then Throw New McpException("Invalid native view record outside a saved section.")
                Continue For
            End If
            Dim parts = line.Split("!!")
            ' A record has the form !!Kind!!field…, so parts(1) is the kind and parts(2) is the
            ' first field.
            If parts.Length < 3 Then Throw New McpException("Invalid native view record.")
            Dim kind = parts(1)
            sectionKinds.Add(kind)
            If kind.StartsWith("Start", StringComparison.Ordinal) AndAlso parts(2).Length = 0 Then
                ' A "Start" kind with an empty first field opens a block. Its end marker swaps the
                ' five-letter prefix, so StartReport expects the line !!EndReport!!.
                sectionEnd = "!!End" & kind.Substring(5) & "!!"
                If kind = "StartVoVView" Then Throw New McpException("Embedded View-of-Views opening is not supported by the MCP display bridge yet. The original file was not changed.")
            ElseIf kind = "VoVJob" Then
                Throw New McpException("Linked View-of-Views opening is not supported by the MCP display bridge yet. The original file was not changed.")
            ElseIf kind = "McpConnection" Then
                If Not String.Equals(parts(2), connectionId, StringComparison.OrdinalIgnoreCase) Then Throw New McpException("The native view belongs to a different connection profile.")
            ElseIf kind = "McpQueryView" Then
                hasMcpQuery = True
            ElseIf kind = "AdvancedDetails" Then
                If queryRecord IsNot Nothing Then Throw New McpException("Duplicate native query record.")
                ' Stored queries encode line breaks as <br/>. Only one such record is accepted per
                ' file.
                queryRecord = parts(2).Replace("<br/>", Environment.NewLine)
            ElseIf kind = "MultiQuerySplitter" Then
                querySplitter = parts(2)
            ElseIf kind = "ReportField" OrElse kind = "MDSLinkedField" Then
                ' Only the 8-field layout carries a connection name, at parts(7). Other lengths
                ' are ignored.
                If parts.Length = 8 AndAlso Not String.IsNullOrWhiteSpace(parts(7)) Then connections.Add(parts(7))
            ElseIf kind = "ReportTable" Then
                ' Both the 13-field and 10-field table layouts keep the connection at parts(9).
                If (parts.Length = 13 OrElse parts.Length = 10) AndAlso Not String.IsNullOrWhiteSpace(parts(9)) Then connections.Add(parts(9))
            ElseIf kind = "VoVConnection" Then
                If Not String.IsNullOrWhiteSpace(parts(2)) Then connections.Add(parts(2))
            End If
        Next
        If sectionEnd IsNot Nothing Then Throw New McpException("A native view section is incomplete: " & sectionEnd)
        If Not sectionKinds.Contains("Version") Then Throw New McpException("The file is not a native VDM view.")
        If queryRecord IsNot Nothing Then
            ' Splitting happens after the loop, so a MultiQuerySplitter record counts even if it
            ' appears after AdvancedDetails. An empty splitter treats the whole record as one
            ' query.
            Dim queries = If(String.IsNullOrEmpty(querySplitter), {queryRecord}, queryRecord.Split(querySplitter))
            For Each query In queries
                ' Matches a leading profile prefix. For example, "{ConPro: Sales} SELECT …" adds
                ' "Sales" to the connections.
                Dim profile = System.Text.RegularExpressions.Regex.Match(query, "^\s*\{\s*(?:ConnectionProfile|ConPro|Connection)\s*:(?<profile>[^{}]*)\}\s*", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.CultureInvariant)
                If profile.Success Then connections.Add(profile.Groups("profile").Value.Trim())
            Next
        End If
        Dim displaySupported = New HashSet(Of String)(StringComparer.Ordinal) From {"Version", "McpQueryView", "McpConnection", "McpQueries", "McpParameters", "MultiQuerySplitter", "MultiQueryNameSplitter", "TableCount", "UseAdvancedQuery", "AdvancedDetails", "Parameter"}
        ' Only files marked McpQueryView that contain nothing but these kinds can be handled as
        ' plain query views. Any Start block kind falls outside the set, which makes QueryOnly
        ' false.
        document.QueryOnly = hasMcpQuery AndAlso sectionKinds.All(Function(section) displaySupported.Contains(section))
        If document.QueryOnly Then document.QueryDocument = VdmMcpQueryViewStore.ReadDocumentLines(connectionId, fileLines.ToArray())
        document.ConnectionIds = connections.ToArray()
        ' Sorting by ordinal gives the same section order on every run.
        document.Sections = sectionKinds.OrderBy(Function(key) key, StringComparer.Ordinal).ToArray()
        Return document
    End Function

    Friend Sub VerifySource()
        ' Fails if the file is gone, is over the size limit, or no longer hashes to Revision. The
        ' size test comes before the full read.
        If Not File.Exists(SavedPath) OrElse New FileInfo(SavedPath).Length > 16 * 1024 * 1024 OrElse Not String.Equals(Net48.ToHexString(Net48.HashData(File.ReadAllBytes(SavedPath))), Revision, StringComparison.Ordinal) Then Throw New McpException("The saved view changed after open_view. Reopen it in MCP before displaying it; the desktop was not changed.")
    End Sub

    ''' <summary>
    ''' Unlike Read, this never rejects unknown lines. It keeps only query-kind records outside
    ''' Start/End blocks, so a query can be extracted even from a view with other content.
    ''' </summary>
    Friend Function ReadDesignQuery(connectionId As String) As VdmMcpViewDocument
        Dim queryRecords As New List(Of String)
        Dim querySections As New HashSet(Of String)(StringComparer.Ordinal) From {"Version", "McpQueryView", "McpConnection", "McpQueries", "McpParameters", "MultiQuerySplitter", "MultiQueryNameSplitter", "TableCount", "UseAdvancedQuery", "AdvancedDetails", "Parameter"}
        Dim sectionEnd As String = Nothing
        For Each line In Lines
            If sectionEnd IsNot Nothing Then
                If line = sectionEnd Then sectionEnd = Nothing
                Continue For
            End If
            Dim parts = line.Split("!!")
            If parts.Length >= 3 Then
                If parts(1).StartsWith("Start", StringComparison.Ordinal) AndAlso parts(2) = "" Then
                    sectionEnd = "!!End" & parts(1).Substring(5) & "!!"
                ElseIf querySections.Contains(parts(1)) Then
                    queryRecords.Add(line)
                End If
            End If
        Next
        Return VdmMcpQueryViewStore.ReadDocumentLines(connectionId, queryRecords.ToArray())
    End Function

    Friend Function SaveCopy(root As String, connectionId As String, viewName As String, token As System.Threading.CancellationToken) As Object
        Dim target = VdmMcpQueryViewStore.ResolvePath(root, viewName)
        Directory.CreateDirectory(root)
        ' The temporary file sits in the target folder, so the final move stays on the same
        ' volume.
        Dim temporaryPath = Path.Combine(root, "." & Guid.NewGuid().ToString("N") & ".tmp")
        Try
            File.WriteAllBytes(temporaryPath, Bytes)
            token.ThrowIfCancellationRequested()
            Try
                Net48.Move(temporaryPath, target, False)
            Catch moveError As IOException When File.Exists(target)
                Throw New McpException("A view with that name already exists. Choose a new name; existing files are never overwritten.")
            End Try
        Finally
            ' Runs after cancellation or a failed move. After a successful move the temporary path
            ' no longer exists, so nothing is deleted.
            If File.Exists(temporaryPath) Then File.Delete(temporaryPath)
        End Try
        ' Returns the new file name and full path, the connection, the unchanged revision and the
        ' section list, along with flag literals.
        Return (Path.GetFileName(target), target, connectionId, True, Revision, Sections, False)
    End Function
End Class
