' Reads and writes a delimited text view format in which one-line records look like !!Name!!value,
' and multi-line sections run from a !!StartName!! line to the matching !!EndName!! line. ReadVoV
' turns the XML saved dataset section of a parent view into a detached, size-limited DataSet for
' report preview. It uses OuterLines to read top-level records without section bodies. Save copies
' a parent view's lines, drops its previous finished report section, data table record and
' settings record, and appends fresh ones to a temporary file. It moves that file into place only
' if no file of that name exists.
Option Compare Text
Option Strict On

Imports System.IO
Imports System.Text.Json
Imports System.Xml
Imports System.Xml.Linq
Imports ModelContextProtocol
Imports Newtonsoft.Json.Linq

Friend NotInheritable Class VdmMcpFinishedReportSource

    ''' <summary>
    ''' Keeps only top-level lines, so a section's start line, body and end line are all dropped.
    ''' Sections do not nest: after a start line, everything up to the first matching end line is
    ''' skipped, including other start lines. Option Compare Text makes the end-line match ignore
    ''' case, while the Start prefix check is ordinal. An unterminated section swallows the rest of
    ''' the input.
    ''' </summary>
    Friend Shared Function OuterLines(lines() As String) As List(Of String)
        Dim result As New List(Of String)
        Dim terminator As String = Nothing
        For Each line In lines
            If terminator IsNot Nothing Then
                If line = terminator Then terminator = Nothing
            Else
                Dim header = line.Split({"!!"}, StringSplitOptions.None)
                ' For !!StartSavedDataSet!! the split gives "", "StartSavedDataSet" and "", so
                ' Substring(5) yields SavedDataSet and the expected end line is
                ' !!EndSavedDataSet!!. A line with text after the second !! is a record, not a
                ' section.
                If header.Length >= 3 AndAlso header(1).StartsWith("Start", StringComparison.Ordinal) AndAlso header(2) = "" Then
                    terminator = "!!End" & header(1).Substring(5) & "!!"
                Else
                    result.Add(line)
                End If
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns the chosen report tables plus an anonymous coverage object with per-table row counts
    ''' and truncation flags. Every rejection throws McpException rather than returning partial
    ''' data.
    ''' </summary>
    Friend Shared Function ReadVoV(document As VdmMcpNativeViewDocument, maxRows As Integer, token As Threading.CancellationToken) As (DataSet As DataSet, Coverage As Object)
        If maxRows < 1 OrElse maxRows > 1000 Then Throw New McpException("max_rows must be between 1 and 1000 per report table.")
        document.VerifySource()
        Dim outer = OuterLines(document.Lines)
        ' VoVOption and ReportTable are looked up among top-level lines only, so text inside
        ' section bodies such as the saved dataset cannot affect these checks.
        Dim mode = VdmMcpSchedulerDocument.Value(outer, "VoVOption")
        If Not {"BuildDataSet", "SingleSummary"}.Contains(mode) Then Throw New McpException("This VoV does not expose a supported native dataset mode.")
        If outer.Any(Function(line) line.StartsWith("!!ReportTable!!", StringComparison.Ordinal)) Then Throw New McpException("A VoV with additional joined/query-builder report tables has different designer and scheduler data scopes. Use a native multi-query source for this report; the VoV was not changed.")
        Dim snapshotLines As New List(Of String)
        Dim terminator As String = Nothing, capture = False, foundSnapshot = False
        ' Second pass over all lines, using the same start/end rule as OuterLines, collecting only
        ' the body of the StartSavedDataSet section without its delimiters. A second saved dataset
        ' section is rejected rather than picking one.
        For Each line In document.Lines
            If terminator IsNot Nothing Then
                If line = terminator Then
                    terminator = Nothing : capture = False
                ElseIf capture Then
                    snapshotLines.Add(line)
                End If
            Else
                Dim header = line.Split({"!!"}, StringSplitOptions.None)
                If header.Length >= 3 AndAlso header(1).StartsWith("Start", StringComparison.Ordinal) AndAlso header(2) = "" Then
                    terminator = "!!End" & header(1).Substring(5) & "!!" : capture = header(1) = "StartSavedDataSet"
                    If capture Then
                        If foundSnapshot Then Throw New McpException("The VoV contains duplicate saved datasets.")
                        foundSnapshot = True
                    End If
                End If
            End If
        Next
        If Not foundSnapshot Then
            Throw New McpException("VoV report design needs its saved dataset. Run the VoV and save it with data in VDM, then reopen it in MCP and explicitly use_saved_data=true. MCP does not run the desktop VoV pipeline or follow linked child files.")
        End If
        ' DTD processing is prohibited and external resolution disabled; the character cap equals
        ' the 16 MiB whole-view limit applied in Save.
        Dim settings As New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Prohibit, .XmlResolver = Nothing, .MaxCharactersInDocument = 16777216}
        Dim schema As XDocument
        Using reader = XmlReader.Create(New StringReader(String.Join(vbLf, snapshotLines)), settings)
            schema = XDocument.Load(reader)
        End Using
        Dim msdata As XNamespace = "urn:schemas-microsoft-com:xml-msdata"
        ' The schema is inspected as XML before ReadXml sees it: any msdata:DataType must name one
        ' of these types by full or assembly-qualified name, and any msdata:Expression attribute
        ' is refused.
        Dim allowedTypes = {GetType(String), GetType(Boolean), GetType(Byte), GetType(SByte), GetType(Short), GetType(UShort), GetType(Integer), GetType(UInteger), GetType(Long), GetType(ULong), GetType(Single), GetType(Double), GetType(Decimal), GetType(DateTime), GetType(Guid), GetType(Byte())}
        Dim allowedTypeNames = New HashSet(Of String)(allowedTypes.SelectMany(Function(kind) {kind.FullName, kind.AssemblyQualifiedName}), StringComparer.Ordinal)
        If schema.Descendants.Attributes(msdata + "DataType").Any(Function(attribute) Not allowedTypeNames.Contains(attribute.Value)) OrElse schema.Descendants.Attributes(msdata + "Expression").Any() Then
            Throw New McpException("The saved VoV dataset contains custom CLR types or computed schema expressions; detached report data requires plain scalar columns.")
        End If
        Using loaded As New DataSet()
            ' Constraints are off so saved rows that break keys or relations still load; the
            ' per-table copies drop constraints as well.
            loaded.EnforceConstraints = False
            Using reader = schema.CreateReader() : loaded.ReadXml(reader, XmlReadMode.ReadSchema) : End Using
            ' In union-all or SingleSummary mode only the Details and Summary tables are reported;
            ' otherwise those two are excluded. For tables Details, Summary and Orders, union mode
            ' yields Details and Summary, and the other mode yields only Orders. The "True" test
            ' ignores case under Option Compare Text.
            Dim unionAll = VdmMcpSchedulerDocument.Value(outer, "VoVUnionAll") = "True" OrElse mode = "SingleSummary"
            Dim reportTables = loaded.Tables.Cast(Of DataTable)().Where(Function(table) If(unionAll, {"Details", "Summary"}.Contains(table.TableName), Not {"Details", "Summary"}.Contains(table.TableName))).ToArray()
            If reportTables.Length = 0 OrElse reportTables.Length > 100 Then Throw New McpException("The saved VoV has no compatible report tables, or exceeds 100 tables. Save its current results with data in VDM first.")
            Dim result As New DataSet("VDMData") With {.Namespace = "VDMData", .EnforceConstraints = False}, clipped = False, coverage As New List(Of Object)
            For Each table In reportTables
                token.ThrowIfCancellationRequested()
                If table.Columns.Count = 0 OrElse table.Columns.Count > 128 Then Throw New McpException("Each report table requires 1–128 scalar columns.")
                For Each column As DataColumn In table.Columns
                    Dim kind = column.DataType
                    ' Checks the loaded column types, which also covers columns that carried no
                    ' msdata:DataType attribute.
                    If Not (kind.IsPrimitive OrElse kind Is GetType(String) OrElse kind Is GetType(Decimal) OrElse kind Is GetType(DateTime) OrElse kind Is GetType(Guid) OrElse kind Is GetType(Byte())) Then Throw New McpException("The saved VoV includes an unsupported report column type.")
                Next
                ' Clone copies the schema only; clearing constraints and the namespace lets the
                ' copy join the VDMData set without keys that point at tables left behind.
                Dim copy = table.Clone() : copy.Constraints.Clear() : copy.Namespace = ""
                ' Each table has its own 128 KiB budget, measured as the UTF-8 JSON size of its
                ' rows. With maxRows 50 and rows of about 3000 bytes, 43 rows fit (129000 bytes)
                ' and the 44th drives the budget below zero, so 43 are kept; with 1000-byte rows
                ' the 50-row limit stops first.
                Dim byteBudget = 131072
                For Each row As DataRow In table.Rows
                    token.ThrowIfCancellationRequested()
                    If copy.Rows.Count >= maxRows Then Exit For
                    Dim values = row.ItemArray
                    For Each value In values
                        ' Strings are measured in characters and byte arrays in bytes. One
                        ' oversized cell in any row reached aborts the whole read, even if earlier
                        ' rows were accepted.
                        If (TypeOf value Is String AndAlso DirectCast(value, String).Length > 4096) OrElse (TypeOf value Is Byte() AndAlso DirectCast(value, Byte()).Length > 2048) Then Throw New McpException("A saved VoV preview cell exceeds the scalar size limit; clipped values cannot become report data.")
                    Next
                    ' DBNull is serialized as JSON null. The row that overruns the budget is
                    ' measured but not added.
                    byteBudget -= JsonSerializer.SerializeToUtf8Bytes(values.Select(Function(value) If(value Is DBNull.Value, Nothing, value))).Length
                    If byteBudget < 0 Then Exit For
                    copy.Rows.Add(values)
                Next
                ' A table counts as truncated when either the row limit or the byte budget stopped
                ' it early; the overall flag is set if any table was.
                Dim wasClipped = copy.Rows.Count < table.Rows.Count : clipped = clipped OrElse wasClipped : result.Tables.Add(copy)
                coverage.Add(New With {.table_name = copy.TableName, .row_count = copy.Rows.Count, .saved_row_count = table.Rows.Count, .results_truncated = wasClipped})
            Next
            ' Only the loaded snapshot is disposed by the Using block; the returned DataSet
            ' belongs to the caller.
            Return (result, New With {.sql_executed = False, .results_truncated = clipped, .data_origin = "saved_vov_snapshot", .tables = coverage, .note = "Preview uses the captured saved VoV results, not live database results. Original child definitions and original saved data are preserved; new preview rows and supplied execution values are not saved."})
        End Using
    End Function

End Class

Friend NotInheritable Class VdmMcpFinishedReportStore

    ''' <summary>
    ''' Builds the whole new view in a temporary folder under root and moves it to the destination
    ''' last, so a failure or cancellation before the move leaves the destination untouched. Without
    ''' a parent, a query view is first written from the supplied queries and parameters; with a
    ''' parent, the parent's lines are copied.
    ''' </summary>
    Friend Shared Function Save(root As String, version As String, viewName As String, connectionId As String, queries As List(Of VdmMcpViewQuery), parameters As List(Of VdmMcpViewParameter), layout() As Byte, brief As FinishedReportDesignerBrief, token As Threading.CancellationToken, Optional mode As String = "Details", Optional parent As VdmMcpNativeViewDocument = Nothing) As Object
        If Not {"Details", "Multi"}.Contains(mode) Then Throw New McpException("Unsupported Finished Report data mode.")
        Dim voV = parent IsNot Nothing AndAlso parent.IsVoV
        Dim destination = VdmMcpQueryViewStore.ResolvePath(root, viewName, voV)
        If voV AndAlso Not Path.GetExtension(destination).Equals(".vdmv", StringComparison.OrdinalIgnoreCase) Then
            Throw New McpException("Save this VoV Finished Report with a .vdmv filename to preserve its native loader and scheduler behavior.")
        End If
        Directory.CreateDirectory(root)
        ' The GUID gives each save its own folder; the file inside uses the destination's file
        ' name, which is also the name passed to VdmMcpQueryViewStore.Save.
        Dim temp = Path.Combine(Path.GetFullPath(root), ".report-" & Guid.NewGuid().ToString("N")), tempFile = Path.Combine(temp, Path.GetFileName(destination))
        Try
            Dim settings = New JObject()
            If parent Is Nothing Then
                VdmMcpQueryViewStore.Save(temp, connectionId, Nothing, Path.GetFileName(destination), version, token, queries, parameters)
            Else
                parent.VerifySource()
                Directory.CreateDirectory(temp)
                ' Other sections are copied verbatim, start and end lines included, while the
                ' whole FinishedReport section is dropped. Top-level FinishedReportDataTable and
                ' FRDesignerBridgitSettings records are removed because fresh ones are appended
                ' below; records inside section bodies are never inspected.
                Dim lines As New List(Of String), terminator As String = Nothing, outerReport = False, sawSettings = False
                For Each line In parent.Lines
                    If terminator IsNot Nothing Then
                        If Not outerReport Then lines.Add(line)
                        If line = terminator Then terminator = Nothing : outerReport = False
                    Else
                        Dim header = line.Split({"!!"}, StringSplitOptions.None)
                        If header.Length >= 3 AndAlso header(1).StartsWith("Start", StringComparison.Ordinal) AndAlso header(2) = "" Then terminator = "!!End" & header(1).Substring(5) & "!!" : outerReport = header(1) = "StartFinishedReport"
                        If header.Length >= 3 AndAlso header(1) = "FinishedReportDataTable" Then
                            'Replaced below with the captured first-level design.
                        ElseIf header.Length >= 3 AndAlso header(1) = "FRDesignerBridgitSettings" Then
                            ' A valid settings record has nothing after its value, so the split
                            ' gives exactly three parts; a second record would leave it unclear
                            ' which one to keep.
                            If sawSettings OrElse header.Length <> 3 Then Throw New McpException("The native report settings record is ambiguous; source was not changed.")
                            sawSettings = True
                            Try
                                ' Turning <br/> back into line breaks undoes the encoding applied
                                ' when the record is written below.
                                settings = JObject.Parse(header(2).Replace("<br/>", vbCrLf))
                            Catch ex As Newtonsoft.Json.JsonException
                                Throw New McpException("The native report settings cannot be preserved; source was not changed.")
                            End Try
                        ElseIf Not outerReport Then
                            lines.Add(line)
                        End If
                    End If
                Next
                ' Written without a byte order mark so the lines appended below continue a plain
                ' UTF-8 file.
                File.WriteAllLines(tempFile, lines, New Text.UTF8Encoding(False))
            End If
            ' A leading BOM in the layout is removed so it does not land mid-file. An end
            ' delimiter inside the layout would close the section early when the file is read
            ' back.
            Dim report = Text.Encoding.UTF8.GetString(layout).TrimStart(ChrW(&HFEFF))
            If report.Contains("!!EndFinishedReport!!", StringComparison.Ordinal) Then Throw New McpException("The report includes a reserved native file delimiter.")
            ' Append mode places the data table record, the settings record and the report section
            ' after whatever the query view store or the parent copy wrote.
            Using writer As New StreamWriter(tempFile, True, New Text.UTF8Encoding(False))
                writer.WriteLine("!!FinishedReportDataTable!!" & mode)
                ' The brief is stored as a JSON string value inside the settings object, so other
                ' settings parsed from the parent keep their values.
                settings.Item("FinishedReportDesignBrief") = JsonSerializer.Serialize(brief)
                Dim settingsText = settings.ToString(Newtonsoft.Json.Formatting.None)
                ' A literal !! would split the record into more than three parts and fail the
                ' length check on the next read; a literal <br/> would come back as a line break.
                If settingsText.Contains("!!", StringComparison.Ordinal) OrElse settingsText.Contains("<br/>", StringComparison.Ordinal) Then Throw New McpException("The native VDM settings format cannot round-trip literal !! or <br/> in the design brief.")
                writer.WriteLine("!!FRDesignerBridgitSettings!!" & settingsText.Replace(vbCrLf, "<br/>"))
                writer.WriteLine("!!StartFinishedReport!!")
                writer.WriteLine(report)
                writer.WriteLine("!!EndFinishedReport!!")
            End Using
            ' Checked after writing because the full size includes the copied parent lines.
            If layout.Length > 2097152 OrElse New FileInfo(tempFile).Length > 16777216 Then Throw New McpException("The report layout exceeds 2 MiB or the complete native view exceeds 16 MiB.")
            ' Cancellation and the parent check are repeated as the last steps before the move,
            ' after all writing is done.
            token.ThrowIfCancellationRequested() : parent?.VerifySource()
            Try
                ' An IOException while the destination exists is reported as a name clash; other
                ' IO failures propagate unchanged.
                Net48.Move(tempFile, destination, False)
            Catch ex As IOException When File.Exists(destination)
                Throw New McpException("A view with that name already exists. Choose a new view_name; existing files are never overwritten.")
            End Try
            ' existing_saved_data_preserved is true only when the parent's Sections include
            ' StartSavedDataSet, a section the copy loop carries over verbatim.
            Return New With {.view_name = Path.GetFileName(destination), .file_path = destination, .connection_id = connectionId, .contains_finished_report = True, .report_mode = mode, .other_native_sections_preserved = parent IsNot Nothing, .existing_saved_data_preserved = parent IsNot Nothing AndAlso parent.Sections.Contains("StartSavedDataSet"), .preview_rows_saved = False}
        Finally
            ' Runs on success too: after a successful move the temporary file is already gone and
            ' only the folder is removed, while on failure both are cleaned up.
            If File.Exists(tempFile) Then File.Delete(tempFile)
            If Directory.Exists(temp) Then Directory.Delete(temp)
        End Try
    End Function

End Class
