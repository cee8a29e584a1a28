' Pulls marker-delimited blocks out of a saved native view document, parses them as size-limited
' XML with DTDs prohibited, and rejects layouts or data that need anything outside detached
' inspection. Layout checks the Finished Report block and returns its original text as UTF-8
' bytes, which HasScripts parses again. ReadAdvancedQuery rebuilds queries and parameters from the
' outer lines. ReadSavedData loads the saved dataset, keeps the tables that match Mode's data
' mode, and copies rows within row and byte budgets. Option Compare Text makes every = and <> on
' strings case-insensitive, while StartsWith with Ordinal and array Contains stay exact.
Option Compare Text

Imports DevExpress.XtraReports.UI
Imports ModelContextProtocol
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports System.Xml

Friend NotInheritable Class VdmMcpSavedReportLayout

    ''' <summary>
    ''' Walks the lines as a small state machine. A start line such as "!!StartFinishedReport!!"
    ''' splits on "!!" into "", "StartFinishedReport", "", so start becomes "!!EndFinishedReport!!".
    ''' Lines up to that end marker are copied only when the block name matches. The result is
    ''' Nothing when no matching block exists, and an empty string when the block exists but has no
    ''' lines.
    ''' </summary>
    Friend Shared Function Block(ByVal document As VdmMcpNativeViewDocument,
                                 ByVal name As String) As String
        Dim items As New List(Of String), start As String = Nothing,
            copy As Boolean = False, selected As Boolean = False
        For Each line In document.Lines
            ' While inside any block, no line is tested as a start marker, so a StartName line
            ' nested in another block is treated as content, not as a block.
            If start IsNot Nothing Then
                If line = start Then
                    start = Nothing
                    copy = False
                ElseIf copy Then
                    items.Add(line)
                End If
            Else
                Dim parts = line.Split({"!!"}, StringSplitOptions.None)
                If parts.Length >= 3 AndAlso parts(1).StartsWith("Start", StringComparison.Ordinal) AndAlso
                   parts(2) = "" Then
                    ' Substring(5) drops the five letters of "Start", so the end marker reuses the
                    ' block's own name.
                    start = "!!End" & parts(1).Substring(5) & "!!"
                    copy = parts(1) = "Start" & name
                    If copy Then
                        ' A second matching block throws rather than letting the first or last one
                        ' win silently.
                        If selected Then Throw New McpException("Duplicate saved " & name &
                                                                " blocks cannot be inspected unambiguously.")
                        selected = True
                    End If
                End If
            End If
        Next

        Return If(selected, String.Join(vbLf, items), Nothing)
    End Function

    Friend Shared Function ReadXml(ByVal text As String,
                                   ByVal maximum As Integer) As XDocument
        ' The limit is counted in UTF-8 bytes here and in characters by the reader below. A
        ' Nothing from Block also ends here as the missing-XML error.
        If String.IsNullOrWhiteSpace(text) OrElse
           Encoding.UTF8.GetByteCount(text) > maximum Then _
            Throw New McpException("The saved XML is missing or exceeds the inspection size limit.")
        ' Prohibiting DTDs and using no resolver means entity declarations and external references
        ' are never expanded or fetched.
        Using reader = XmlReader.Create(New StringReader(text),
            New XmlReaderSettings() With {.DtdProcessing = DtdProcessing.Prohibit,
                                          .XmlResolver = Nothing,
                                          .MaxCharactersInDocument = maximum})
            Return XDocument.Load(reader)
        End Using
    End Function

    Friend Shared Function Mode(ByVal document As VdmMcpNativeViewDocument) As String
        ' Only the marker lines returned by OuterLines are searched, so a data-mode line inside a
        ' block does not count.
        Dim markers = VdmMcpFinishedReportSource.OuterLines(document.Lines) _
            .Where(Function(line) line.StartsWith("!!FinishedReportDataTable!!",
                                                  StringComparison.Ordinal)) _
            .ToArray()
        If markers.Length > 1 Then _
            Throw New McpException("The saved report has duplicate data-mode records.")

        ' With no marker the mode defaults to Details; "!!FinishedReportDataTable!!Summary" yields
        ' "Summary".
        Dim value = If(markers.Length = 0, "Details",
                       markers(0).Substring("!!FinishedReportDataTable!!".Length))
        ' This Contains is ordinal, so "summary" is rejected even though later = comparisons on
        ' the mode ignore case.
        If Not {"Details", "Summary", "Multi"}.Contains(value) Then _
            Throw New McpException("This saved Finished Report data mode is unsupported for detached inspection.")
        Return value
    End Function

    Friend Shared Function Layout(ByVal document As VdmMcpNativeViewDocument) As Byte()
        ' A missing block gives Nothing, which ReadXml rejects; 2 MiB is the byte limit for the
        ' layout.
        Dim text = Block(document, "FinishedReport"),
            report = ReadXml(text, 2 * 1024 * 1024)
        If report.Root.Name.LocalName <> "XtraReportsLayoutSerializer" Then _
            Throw New McpException("Detached inspection requires a native XML Finished Report layout, not legacy code serialization.")

        ' Any non-blank attribute ending in Password on PasswordSecurityOptions stops inspection,
        ' whatever its prefix.
        If report.Descendants("PasswordSecurityOptions").Attributes(). _
           Any(Function(attribute) attribute.Name.LocalName.EndsWith("Password", StringComparison.OrdinalIgnoreCase) AndAlso
                                  attribute.Value <> "") Then _
            Throw New McpException("Password-protected PDF exports require local inspection. Do not supply passwords through MCP or chat; the source was not changed.")
        ' A ControlType such as "DevExpress.XtraReports.UI.XRSubreport, DevExpress..." is cut at
        ' the first comma and then at the last dot, leaving "XRSubreport".
        If document.Sections.Contains("StartSubReport") OrElse
           report.Descendants().Attributes("ControlType").Any(
               Function(attribute) attribute.Value.Split({","c}, StringSplitOptions.None)(0) _
                   .Split({"."c}, StringSplitOptions.None).Last() = "XRSubreport") Then _
            Throw New McpException("Saved subreports need native subreport binding support before detached inspection; their layouts were not dropped or changed.")
        ' Checks every attribute on the root and its descendants, so one bad reference anywhere
        ' rejects the whole layout.
        For Each attribute In report.Root.DescendantsAndSelf().Attributes()
            If {"Type", "ControlType"}.Contains(attribute.Name.LocalName) Then
                If attribute.Value.Contains("DataAccess.", StringComparison.Ordinal) OrElse
                   attribute.Value.Contains("SqlDataSource", StringComparison.Ordinal) OrElse
                   attribute.Value.Contains("ObjectDataSource", StringComparison.Ordinal) Then _
                    Throw New McpException("External serialized data sources cannot be loaded during inspection. Use the view's approved query results or native saved dataset.")
                If attribute.Name.LocalName = "ControlType" Then
                    Dim name = attribute.Value.Split({","c}, StringSplitOptions.None)(0)
                    ' Short control names are read as members of the DevExpress.XtraReports.UI
                    ' namespace.
                    If Not name.Contains("."c) Then name = "DevExpress.XtraReports.UI." & name
                    ' The lookup uses only the XtraReport assembly, so a type from any other
                    ' assembly is rejected even if it derives from XRControl.
                    Dim kind = GetType(XtraReport).Assembly.GetType(name, False)
                    If kind Is Nothing OrElse
                       Not GetType(XRControl).IsAssignableFrom(kind) Then _
                        Throw New McpException("Custom report/control CLR types are unavailable for detached inspection.")
                End If
            End If
            If {"ReportSourceUrl", "ImageUrl", "ConnectionString"}.Contains(attribute.Name.LocalName) AndAlso
               attribute.Value <> "" Then _
                Throw New McpException("External report/image/connection references are unavailable for detached inspection; source was not changed.")
        Next

        ' The bytes come from the original block text, not from re-serialized XML, so formatting
        ' is kept unchanged.
        Return Encoding.UTF8.GetBytes(text)
    End Function

    Friend Shared Function HasScripts(ByVal layout() As Byte) As Boolean
        Dim saved = ReadXml(Encoding.UTF8.GetString(layout), 2 * 1024 * 1024)
        ' True if any non-blank ScriptsSource attribute exists anywhere, or if any Scripts element
        ' carries a non-blank attribute.
        Return saved.Root.DescendantsAndSelf().Attributes().Any(
                   Function(attribute) attribute.Name.LocalName = "ScriptsSource" AndAlso
                                      Not String.IsNullOrWhiteSpace(attribute.Value)) OrElse
               saved.Descendants("Scripts").Attributes().Any(
                   Function(attribute) Not String.IsNullOrWhiteSpace(attribute.Value))
    End Function

    Friend Shared Function ReadAdvancedQuery(ByVal document As VdmMcpNativeViewDocument,
                                             ByVal connectionId As String) _
            As VdmMcpViewDocument
        Dim lines = VdmMcpFinishedReportSource.OuterLines(document.Lines)
        ' Any value other than "True" (in any case) means the view was built by the query builder
        ' and cannot be rebuilt here.
        If VdmMcpSchedulerDocument.Value(lines, "UseAdvancedQuery") <> "True" Then _
            Throw New McpException("This native query-builder view needs saved data for detached inspection. Save with data in VDM, then explicitly use_saved_data=true; MCP does not reconstruct its SQL or summary calculations.")
        For Each marker In {("MultiQuerySplitter", ";;"),
                            ("MultiQueryNameSplitter", "MQN_As")}
            Dim value = VdmMcpSchedulerDocument.Value(lines, marker.Item1)
            ' An empty delimiter, or one equal to the default pair value, is accepted; anything
            ' else throws.
            If value <> "" AndAlso value <> marker.Item2 Then _
                Throw New McpException("Custom native query delimiters need saved data for detached inspection.")
        Next

        Dim parameters As New List(Of VdmMcpViewParameter)
        For Each line In lines.Where(Function(item) item.StartsWith("!!Parameter!!",
                                                                   StringComparison.Ordinal))
            ' The prefix is removed before splitting, so fields(3) is the fourth "!!"-separated
            ' field and holds the default value; a line with fewer fields throws an index error.
            Dim fields = line.Substring("!!Parameter!!".Length).Split({"!!"}, StringSplitOptions.None),
                parameter = VdmMcpSchedulerSource.Definition(fields, False)
            If fields(3) <> "" Then parameter.DefaultValue = fields(3)
            parameters.Add(parameter)
        Next

        ' Stored query text encodes line breaks as "<br/>", which become line feeds before
        ' parsing.
        Dim advanced = VdmMcpSchedulerDocument.Value(lines, "AdvancedDetails").Replace("<br/>", vbLf)
        Return New VdmMcpViewDocument With {
            .Queries = VdmMcpViewQuery.Parse(connectionId, advanced, Nothing, False),
            .Parameters = VdmMcpParameterService.ValidateDefinitions(parameters)
        }
    End Function

    Friend Shared Function ReadSavedData(
        ByVal document As VdmMcpNativeViewDocument,
        ByVal maxRows As Integer,
        ByVal token As Threading.CancellationToken) _
        As (DataSet, Object)
        ' SavedDataSet takes precedence; DetailData is read only when that block is absent.
        Dim text = Block(document, "SavedDataSet")
        If text Is Nothing Then text = Block(document, "DetailData")

        Dim source = ReadXml(text, 16 * 1024 * 1024),
            msdata As XNamespace = "urn:schemas-microsoft-com:xml-msdata"
        ' The allowed types are listed by both full and assembly-qualified name, because
        ' msdata:DataType may hold either form.
        Dim allowed() As Type = {GetType(String), GetType(Boolean), GetType(Byte),
                                 GetType(SByte), GetType(Short), GetType(UShort),
                                 GetType(Integer), GetType(UInteger), GetType(Long),
                                 GetType(ULong), GetType(Single), GetType(Double),
                                 GetType(Decimal), GetType(Date), GetType(Guid),
                                 GetType(Byte())},
            names = New HashSet(Of String)(allowed.SelectMany(Function(kind) {kind.FullName,
                                                                  kind.AssemblyQualifiedName}),
                                           StringComparer.Ordinal)
        ' Expression attributes define computed columns, so any of them rejects the data before
        ' ReadXml evaluates anything.
        If source.Descendants().Attributes(msdata + "DataType").Any(
               Function(attribute) Not names.Contains(attribute.Value)) OrElse
           source.Descendants().Attributes(msdata + "Expression").Any() Then _
            Throw New McpException("Saved inspection data requires scalar types without custom CLR types or schema expressions.")

        ' EnforceConstraints is off, so keys or relations in the saved schema are not checked
        ' while loading.
        Using dataset As New DataSet() With {.EnforceConstraints = False}
            Using reader = source.CreateReader()
                dataset.ReadXml(reader, XmlReadMode.ReadSchema)
            End Using
            ' Multi keeps every table; otherwise only tables named like the mode
            ' (case-insensitive) are kept, and more than 100 is rejected.
            Dim mode = VdmMcpSavedReportLayout.Mode(document), expected =
                dataset.Tables.Cast(Of DataTable)().Where(
                    Function(table) mode = "Multi" OrElse table.TableName = mode).ToArray()
            If expected.Length = 0 OrElse expected.Length > 100 Then _
                Throw New McpException("The native saved dataset does not contain the report's required named table(s). No tables were renamed or invented.")

            Dim safe As New DataSet("VDMData") With {.EnforceConstraints = False},
                summaries As New List(Of Object), truncated As Boolean = False
            For Each table In expected
                token.ThrowIfCancellationRequested()
                If table.Columns.Count = 0 OrElse table.Columns.Count > 128 OrElse
                   table.Columns.Cast(Of DataColumn)().Any(
                       Function(column) Not allowed.Contains(column.DataType)) Then _
                    Throw New McpException("Saved inspection tables require 1–128 supported scalar columns.")
                ' Clone copies the schema without rows; clearing constraints lets ImportRow add
                ' rows that break saved keys.
                Dim copy = table.Clone(), sampleBytes = 128 * 1024
                copy.Constraints.Clear()
                For Each row As DataRow In table.Rows
                    token.ThrowIfCancellationRequested()
                    If copy.Rows.Count >= maxRows Then Exit For

                    ' Each row that is reached is checked before the budget, and an oversized cell
                    ' throws instead of being clipped.
                    For Each cell As Object In row.ItemArray
                        If (TypeOf cell Is String AndAlso CStr(cell).Length > 4096) OrElse
                           (TypeOf cell Is Byte() AndAlso CType(cell, Byte()).Length > 2048) Then _
                            Throw New McpException("A saved preview cell exceeds the scalar size limit; values were not clipped.")
                    Next
                    ' Each table has a 131072-byte budget measured as JSON with DBNull as null.
                    ' With 1000-byte rows, 131 rows leave 72 bytes and the 132nd gives -928, so
                    ' 131 rows are copied.
                    sampleBytes -= JsonSerializer.SerializeToUtf8Bytes(
                        row.ItemArray.Select(Function(value) If(value Is DBNull.Value, Nothing, value))).Length
                    If sampleBytes < 0 Then Exit For
                    copy.ImportRow(row)
                Next
                safe.Tables.Add(copy)
                ' A table counts as truncated whenever fewer rows were copied than were saved,
                ' whether maxRows or the byte budget stopped it.
                Dim rowsTruncated = copy.Rows.Count < table.Rows.Count
                truncated = truncated OrElse rowsTruncated
                summaries.Add(New With {.table_name = copy.TableName,
                                        .row_count = copy.Rows.Count,
                                        .saved_row_count = table.Rows.Count,
                                        .results_truncated = rowsTruncated})
            Next

            ' The loaded dataset is disposed by Using, but the returned "VDMData" set holds only
            ' the cloned tables and is left to the caller.
            Return (safe, New With {.sql_executed = False, .data_origin = "saved_native_snapshot",
                                    .results_truncated = truncated, .tables = summaries})
        End Using
    End Function
End Class
