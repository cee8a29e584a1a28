' Saves SQL query views as line-based "!!Key!!value" files in a views folder and loads them back.
' Save canonicalizes queries and parameters, rejects any text the line format cannot carry, writes
' a temp file and moves it into place under the resolved name. Loading runs ResolvePath, then
' ReadDocument, then ReadDocumentLines, which checks the connection profile and cross-checks the
' Base64 JSON metadata against the plain SQL and the parameter record lines written beside it.
' Option Compare Text makes every = and <> string comparison here case-insensitive, including
' version markers and the rendered-SQL check.
Option Compare Text

Imports System.Text
Imports System.Text.Json

Partial Friend NotInheritable Class VdmMcpQueryViewStore
    ''' <summary>
    ''' The marker Save writes; version 3 is the only one that may carry parameter lines, and
    ''' versions 1 and 2 are still readable.
    ''' </summary>
    Private Const CurrentVersion As String = "!!McpQueryView!!3"
    ''' <summary>
    ''' Starts each per-parameter native record line, numbered from 1; ParametersPrefix starts the
    ''' single Base64 JSON line holding all definitions.
    ''' </summary>
    Private Const ParameterPrefix As String = "!!Parameter!!"
    Private Const ParametersPrefix As String = "!!McpParameters!!"

    ''' <summary>
    ''' Rejects blank text, anything over 32768 characters and embedded NUL; valid input is returned
    ''' unchanged.
    ''' </summary>
    Friend Shared Function ValidateSql(sql As String) As String
        If String.IsNullOrWhiteSpace(sql) OrElse sql.Length > 32768 Then
            Throw New ModelContextProtocol.McpException("Supply a query between 1 and 32768 characters.")
        End If
        If sql.IndexOf(ChrW(0)) >= 0 Then Throw New ModelContextProtocol.McpException("Query contains an unsupported null character.")
        Return sql
    End Function

    ''' <summary>
    ''' Parsing then rendering yields the same canonical text Save would write for this connection.
    ''' </summary>
    Friend Shared Function QueryForConnection(connectionId As String, sql As String) As String
        Return VdmMcpViewQuery.Render(connectionId, VdmMcpViewQuery.Parse(connectionId, sql, Nothing))
    End Function

    ''' <summary>
    ''' Step order matters: queries are canonicalized and normalized before rendering, so the
    ''' written SQL and the JSON metadata describe the same text that ReadDocumentLines later
    ''' compares.
    ''' </summary>
    Friend Shared Function Save(root As String, connectionId As String, sql As String, viewName As String, version As String,
        Optional cancellationToken As System.Threading.CancellationToken = Nothing,
        Optional queries As List(Of VdmMcpViewQuery) = Nothing,
        Optional parameters As List(Of VdmMcpViewParameter) = Nothing) As Object
        cancellationToken.ThrowIfCancellationRequested()
        ' When queries are supplied the sql argument is not parsed; it is overwritten by the
        ' rendered text below in either case.
        queries = If(queries, VdmMcpViewQuery.Parse(connectionId, sql, Nothing))
        parameters = VdmMcpParameterService.ValidateDefinitions(parameters)
        queries = VdmMcpParameterService.Canonicalize(queries, parameters)
        For Each query As VdmMcpViewQuery In queries
            query.Sql = AdvancedQuerySqlNormalizer.NormalizeSavedSqlCharacters(query.Sql)
        Next
        sql = VdmMcpViewQuery.Render(connectionId, queries)
        ' Parameter references are matched to declared names ignoring case, so ?Region? is
        ' satisfied by a definition named region.
        Dim declared As New HashSet(Of String)(parameters.Select(Function(item) item.Name), StringComparer.OrdinalIgnoreCase)
        If queries.Any(Function(query) VdmMcpParameterService.References(query.Sql).Any(Function(name) Not declared.Contains(name))) Then
            Throw New ModelContextProtocol.McpException("Define all ?Name? parameters before saving the view.")
        End If
        ' Records are numbered by list position, and reading rebuilds them the same way, so
        ' parameter order is part of the saved data.
        Dim records As String() = parameters.Select(Function(item, index) item.NativeRecord(index + 1)).ToArray()
        ' The file is line-based and "!!" separates fields, so a record field holding <br/>, NUL,
        ' CR or LF, or a description or default containing "!!", could not be read back; appending
        ' "" turns a Nothing default into an empty string.
        If records.Any(Function(record) record.Substring(ParameterPrefix.Length).Split({"!!"}, StringSplitOptions.None).
            Any(Function(field) field.Contains("<br/>", StringComparison.Ordinal) OrElse field.IndexOfAny({ChrW(0), ChrW(13), ChrW(10)}) >= 0)) OrElse
            parameters.Any(Function(item) item.Description.Contains("!!", StringComparison.Ordinal) OrElse (item.DefaultValue & "").Contains("!!", StringComparison.Ordinal)) Then
            Throw New ModelContextProtocol.McpException("Parameter text cannot contain native !! or <br/> delimiters or line breaks when saving.")
        End If
        ' A literal "!!" or "<br/>" in the SQL would be read back as a delimiter or a line break,
        ' and "!!" in the connection id as a key boundary.
        If sql.Contains("!!", StringComparison.Ordinal) OrElse sql.Contains("<br/>", StringComparison.Ordinal) OrElse connectionId.Contains("!!", StringComparison.Ordinal) Then
            Throw New ModelContextProtocol.McpException("The native VDM file format cannot round-trip literal !! or <br/> in this query/profile. Open it as an unsaved query view instead.")
        End If
        ' The name is validated before the folder is created or anything is written.
        Dim path = ResolvePath(root, viewName)
        IO.Directory.CreateDirectory(root)
        ' CRLF is replaced first so "a\r\nb" becomes "a<br/>b" rather than two markers; lone CR
        ' and LF are handled afterwards.
        Dim advancedSql = sql.Replace(vbCrLf, "<br/>").Replace(vbCr, "<br/>").Replace(vbLf, "<br/>")
        ' Base64 keeps the JSON on one line whatever characters the queries contain.
        Dim queryMetadata = Convert.ToBase64String(Encoding.UTF8.GetBytes(JsonSerializer.Serialize(queries)))
        ' The !!Version!! value is written but ignored by the reader; parameter records follow
        ' AdvancedDetails, and the payload ends with a newline.
        Dim payload = String.Join(Environment.NewLine, New String() {
            $"!!Version!!{version}", "!!McpQueryView!!3", $"!!McpConnection!!{connectionId}", $"!!McpQueries!!{queryMetadata}",
            "!!MultiQuerySplitter!!;;", "!!MultiQueryNameSplitter!!MQN_As",
            $"!!McpParameters!!{Convert.ToBase64String(Encoding.UTF8.GetBytes(JsonSerializer.Serialize(parameters)))}",
            "!!TableCount!!0", "!!UseAdvancedQuery!!True", "!!AdvancedDetails!!" & advancedSql
        }.Concat(records)) & Environment.NewLine
        ' 262144 bytes is the same limit ReadDocument applies to file length, so a saved file is
        ' never too large to reopen.
        If Encoding.UTF8.GetByteCount(payload) > 262144 Then Throw New ModelContextProtocol.McpException("Encoded query view exceeds the supported 256 KiB file size. Shorten the SQL or names.")
        ' The temp file sits in the same folder with a dot-prefixed random name, so the move stays
        ' within one directory.
        Dim tempPath = IO.Path.Combine(root, "." & Guid.NewGuid().ToString("N") & ".tmp")
        Try
            IO.File.WriteAllText(tempPath, payload, New UTF8Encoding(False))
            cancellationToken.ThrowIfCancellationRequested()
            Try
                ' An IOException is reported as a duplicate name only when the destination file
                ' exists; any other I/O failure propagates as is.
                Net48.Move(tempPath, path, False)
            Catch ex As IO.IOException When IO.File.Exists(path)
                Throw New ModelContextProtocol.McpException("A view with that name already exists. Choose a new view_name; existing files are never overwritten.")
            End Try
        Finally
            ' Runs whether the write, the cancellation check or the move failed; after a
            ' successful move the temp path no longer exists.
            If IO.File.Exists(tempPath) Then IO.File.Delete(tempPath)
        End Try
        Return New With {
            .FileName = IO.Path.GetFileName(path),
            .Path = path,
            .ConnectionId = connectionId,
            .QueryCount = queries.Count,
            .MultiQuery = queries.Count > 1,
            .Queries = queries,
            .Parameters = parameters,
            .Overwritten = False
        }
    End Function

    ''' <summary>
    ''' Renders the stored queries back into one SQL string for the given connection.
    ''' </summary>
    Friend Shared Function Read(root As String, connectionId As String, viewName As String) As String
        Return VdmMcpViewQuery.Render(connectionId, ReadQueries(root, connectionId, viewName))
    End Function

    Friend Shared Function ReadQueries(root As String, connectionId As String, viewName As String) As List(Of VdmMcpViewQuery)
        Return ReadDocument(root, connectionId, viewName).Queries
    End Function

    ''' <summary>
    ''' The size check comes before ReadAllLines so an oversized file is never loaded into memory.
    ''' </summary>
    Friend Shared Function ReadDocument(root As String, connectionId As String, viewName As String) As VdmMcpViewDocument
        Dim path = ResolvePath(root, viewName)
        If Not IO.File.Exists(path) Then Throw New ModelContextProtocol.McpException("Query view was not found in VDM's MCP Views folder.")
        If New IO.FileInfo(path).Length > 262144 Then Throw New ModelContextProtocol.McpException("Query view exceeds the supported file size.")
        Dim lines = IO.File.ReadAllLines(path)
        Return ReadDocumentLines(connectionId, lines)
    End Function

    ''' <summary>
    ''' Each keyed line may appear once; a duplicate version, connection, SQL, query metadata or
    ''' parameter metadata line throws, while blank lines and the fixed lines Save writes are
    ''' skipped.
    ''' </summary>
    Friend Shared Function ReadDocumentLines(connectionId As String, lines As String()) As VdmMcpViewDocument
        Dim storedConnectionId As String = Nothing, advancedSql As String = Nothing, useAdvanced = False, hasVersion = False
        Dim queryMetadata As String = Nothing
        Dim version As String = Nothing
        Dim parameterMetadata As String = Nothing, parameterRecords As New List(Of String)
        For Each line In lines
            ' Because of Option Compare Text these markers match in any letter case.
            If line = "!!McpQueryView!!1" OrElse line = "!!McpQueryView!!2" OrElse line = CurrentVersion Then
                If hasVersion Then Throw New ModelContextProtocol.McpException("Invalid query view metadata.")
                hasVersion = True
                version = line
            ElseIf line = "!!UseAdvancedQuery!!True" Then
                useAdvanced = True
            ElseIf line.StartsWith("!!McpConnection!!", StringComparison.Ordinal) Then
                If storedConnectionId IsNot Nothing Then Throw New ModelContextProtocol.McpException("Invalid query view metadata.")
                storedConnectionId = line.Substring("!!McpConnection!!".Length)
            ElseIf line.StartsWith("!!AdvancedDetails!!", StringComparison.Ordinal) Then
                If advancedSql IsNot Nothing Then Throw New ModelContextProtocol.McpException("Invalid query view metadata.")
                ' <br/> expands to the platform newline; the comparison below normalizes line
                ' endings, so the platform choice does not matter.
                advancedSql = line.Substring("!!AdvancedDetails!!".Length).Replace("<br/>", Environment.NewLine)
            ElseIf line.StartsWith("!!McpQueries!!", StringComparison.Ordinal) Then
                If queryMetadata IsNot Nothing Then Throw New ModelContextProtocol.McpException("Invalid query view metadata.")
                queryMetadata = line.Substring("!!McpQueries!!".Length)
            ElseIf line.StartsWith(ParametersPrefix, StringComparison.Ordinal) Then
                If parameterMetadata IsNot Nothing Then Throw New ModelContextProtocol.McpException("Invalid parameter metadata.")
                parameterMetadata = line.Substring(ParametersPrefix.Length)
            ElseIf line.StartsWith(ParameterPrefix, StringComparison.Ordinal) Then
                parameterRecords.Add(line)
            ElseIf line <> "!!MultiQuerySplitter!!;;" AndAlso line <> "!!MultiQueryNameSplitter!!MQN_As" AndAlso line.Length > 0 AndAlso Not line.StartsWith("!!Version!!", StringComparison.Ordinal) AndAlso line <> "!!TableCount!!0" Then
                Throw New ModelContextProtocol.McpException("open_view supports query-only files created by save_view/save_query_view. Open other reports through VDM.")
            End If
        Next
        ' A missing connection line leaves storedConnectionId as Nothing, which never equals the
        ' requested id, so such files fail here too.
        If Not hasVersion OrElse Not useAdvanced OrElse advancedSql Is Nothing OrElse Not String.Equals(storedConnectionId, connectionId, StringComparison.OrdinalIgnoreCase) Then Throw New ModelContextProtocol.McpException("Query view is invalid or belongs to a different connection profile.")
        ' Parameter lines in a version 1 or 2 file mean the file was altered, so they are
        ' rejected.
        If version <> CurrentVersion AndAlso (parameterMetadata IsNot Nothing OrElse parameterRecords.Count > 0) Then Throw New ModelContextProtocol.McpException("Unexpected parameter records in this file version.")
        ' Version 1 has no JSON metadata; its queries are parsed straight from the plain SQL and
        ' no parameters are set.
        If version = "!!McpQueryView!!1" Then Return New VdmMcpViewDocument With {.Queries = VdmMcpViewQuery.Parse(connectionId, advancedSql, Nothing)}
        If queryMetadata Is Nothing Then Throw New ModelContextProtocol.McpException("Missing query view metadata.")
        Dim queries As List(Of VdmMcpViewQuery)
        Try
            ' Bad Base64 raises FormatException and bad JSON raises JsonException; both map to the
            ' same message.
            queries = JsonSerializer.Deserialize(Of List(Of VdmMcpViewQuery))(Encoding.UTF8.GetString(Convert.FromBase64String(queryMetadata)))
        Catch ex As FormatException
            Throw New ModelContextProtocol.McpException("Invalid query view metadata.")
        Catch ex As JsonException
            Throw New ModelContextProtocol.McpException("Invalid query view metadata.")
        End Try
        ' The metadata is accepted only if rendering it reproduces the plain SQL, ignoring
        ' line-ending style and, under Option Compare Text, letter case; stored "a\r\nb" and
        ' rendered "a\nb" both become "a\nb", while editing AdvancedDetails alone fails.
        If VdmMcpViewQuery.Render(connectionId, queries).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf) <> advancedSql.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf) Then Throw New ModelContextProtocol.McpException("Query text differs from its MCP metadata. Recreate the draft from the edited SQL.")
        Dim parameters As New List(Of VdmMcpViewParameter)()
        ' Version 2 files skip this block and return an empty parameter list.
        If version = CurrentVersion Then
            If parameterMetadata Is Nothing Then Throw New ModelContextProtocol.McpException("Missing parameter metadata.")
            Try
                parameters = VdmMcpParameterService.ValidateDefinitions(JsonSerializer.Deserialize(Of List(Of VdmMcpViewParameter))(Encoding.UTF8.GetString(Convert.FromBase64String(parameterMetadata))))
            Catch ex As FormatException
                Throw New ModelContextProtocol.McpException("Invalid parameter metadata.")
            Catch ex As JsonException
                Throw New ModelContextProtocol.McpException("Invalid parameter metadata.")
            End Try
            ' Rebuilding records from the decoded definitions and comparing them ordinally, in
            ' file order, catches any edited, reordered, missing or extra record line.
            If Not parameters.Select(Function(item, index) item.NativeRecord(index + 1)).SequenceEqual(parameterRecords, StringComparer.Ordinal) Then Throw New ModelContextProtocol.McpException("Native parameter records differ from MCP metadata. Recreate the draft from the edited SQL/definitions.")
        End If
        Return New VdmMcpViewDocument With {.Queries = queries, .Parameters = parameters}
    End Function

    Friend Shared Function ResolvePath(root As String, viewName As String) As String
        If String.IsNullOrWhiteSpace(root) Then Throw New ModelContextProtocol.McpException("Configure VDM's Views directory first.")
        ' The 120-character limit applies before the extension is added; names with surrounding
        ' spaces, a trailing dot, invalid characters or directory parts are refused, so the result
        ' cannot leave root.
        If String.IsNullOrWhiteSpace(viewName) OrElse viewName.Length > 120 OrElse viewName <> viewName.Trim() OrElse viewName.EndsWith(".", StringComparison.Ordinal) OrElse viewName.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 OrElse viewName = "." OrElse viewName = ".." OrElse IO.Path.GetFileName(viewName) <> viewName Then Throw New ModelContextProtocol.McpException("view_name must be a filename of at most 120 characters, without directories or invalid filename characters.")
        ' "Sales" becomes "Sales.vdm", while "Sales.VDM" is kept as is.
        Dim fileName = If(viewName.EndsWith(".vdm", StringComparison.OrdinalIgnoreCase), viewName, viewName & ".vdm")
        Return IO.Path.Combine(IO.Path.GetFullPath(root), fileName)
    End Function
End Class
