' Turns the bytes of an uploaded xlsx workbook into a list of AI message contents: one
' introductory text block, then, for each selected worksheet, a JSON description of its cells,
' styles and print settings, followed by a caption and a PNG approximation for each chosen range.
' WorkbookContents drives the whole path. It opens the package with ZipArchive and reads the
' workbook, relationship, style, theme and shared-string parts. It builds the style list once
' through ReadStyles, then parses each sheet's cells, picks the ranges and calls RenderRange,
' which draws with those styles and DisplayValue. Option Compare Text makes every = and <> between
' strings in this file ignore case, including sheet and file name matching and checks such as "1"
' or "center". A malformed address or range, or a missing required part, raises
' InvalidOperationException and abandons the whole result.
Option Compare Text

Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Text.Json
Imports Microsoft.Extensions.AI

Friend NotInheritable Class FinishedReportDesignerReferenceService

    ''' <summary>
    ''' Every element name in the workbook, sheet, style and shared-string parts is qualified with
    ''' this namespace, so a lookup by bare name would find nothing; theme lookups in RgbColor use
    ''' LocalName instead.
    ''' </summary>
    Private Shared ReadOnly Ns As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
    ''' <summary>
    ''' Qualifies the id attribute on each sheet element, which links the sheet to its part path in
    ''' workbook.xml.rels.
    ''' </summary>
    Private Shared ReadOnly Rel As XNamespace = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"

    ''' <summary>
    ''' Requested ranges are validated before any content is built, so one bad request fails the
    ''' whole call. With no requests, every sheet is described and given a default range; with
    ''' requests, only the named sheets appear and only their ranges are rendered. The output order
    ''' is fixed: intro text, then per sheet a JSON block, then a caption and PNG for each range.
    ''' </summary>
    Friend Shared Function WorkbookContents(fileName As String, bytes As Byte(), Optional requested As IEnumerable(Of FinishedReportDesignerReferenceRange) = Nothing) As List(Of AIContent)
        Dim contents As New List(Of AIContent)()
        Using stream As New MemoryStream(bytes, writable:=False)
            Using archive As New ZipArchive(stream, ZipArchiveMode.[Read])
                ' workbook.xml and its relationships are required and ReadXml throws without them;
                ' styles, theme (only theme1.xml) and shared strings may be Nothing, and later
                ' code handles that.
                Dim workbook = ReadXml(archive, "xl/workbook.xml")
                Dim workbookRels = ReadXml(archive, "xl/_rels/workbook.xml.rels")
                Dim styleXml = ReadXml(archive, "xl/styles.xml", False)
                Dim themeXml = ReadXml(archive, "xl/theme/theme1.xml", False)
                Dim sharedStringXml = ReadXml(archive, "xl/sharedStrings.xml", False)
                ' Every t descendant of an item outside phonetic runs is joined, so rich-text runs become one string.
                Dim sharedStrings = If(sharedStringXml IsNot Nothing, sharedStringXml.Descendants(Ns + "si").Select(Function(item) String.Concat(item.Descendants(Ns + "t").Where(Function(text) text.Parent.Name <> Ns + "rPh").Select(Function(text) text.Value))).ToArray(), Array.Empty(Of String)())
                Dim workbookStyles = ReadStyles(styleXml, themeXml)
                ' Workbook order of sheet elements sets the order of the sheet blocks in the
                ' output.
                Dim sheets = workbook.Descendants(Ns + "sheet").ToList()
                Dim requestedRanges = If(requested, Enumerable.Empty(Of FinishedReportDesignerReferenceRange)()).ToList()

                For Each range In requestedRanges
                    ' A request must name this same file and an existing sheet, both compared
                    ' ignoring case under Option Compare Text. A Nothing entry throws here too,
                    ' which matters because later filters dereference every entry.
                    If range Is Nothing OrElse range.fileName <> fileName OrElse Not sheets.Any(Function(sheet) CStr(sheet.Attribute("name")) = range.sheetName) Then
                        Throw New InvalidOperationException("The requested reference worksheet is unavailable. Use an exact sheet name from the workbook metadata.")
                    End If
                Next

                ' definedNames and the theme go in as raw XML strings, not parsed values.
                contents.Add(New TextContent("# Uploaded Workbook Reference: " & fileName & vbCrLf &
                    "Use this workbook as presentation guidance. Bind report fields only to the current query schema. Formula text and cached workbook values are reference evidence; formulas are not recalculated." & vbCrLf &
                    "Workbook print names: " & If(workbook.Root.Element(Ns + "definedNames")?.ToString(), "(none)") & vbCrLf &
                    "Worksheets: " & JsonSerializer.Serialize(sheets.Select(Function(sheet) CStr(sheet.Attribute("name"))), CType(Nothing, JsonSerializerOptions)) & vbCrLf &
                    "Cell and row metadata covers only includedRanges. Column overviews identify the first nonempty cell in each used column, not verified headers. The original workbook remains available: request any other exact ranges through responseKind context and requestedReferenceRanges." & vbCrLf &
                    "Workbook theme: " & If(themeXml?.Root?.ToString(), "(default theme)")))

                For Each sheet In sheets
                    Dim sheetName = CStr(sheet.Attribute("name"))
                    ' Sheets without a matching request are skipped only when at least one request
                    ' exists.
                    If requestedRanges.Count > 0 AndAlso Not requestedRanges.Any(Function(range) range.sheetName = sheetName) Then Continue For
                    Dim relId = CStr(sheet.Attribute(Rel + "id"))
                    Dim relation = workbookRels.Root.Elements().FirstOrDefault(Function(item) CStr(item.Attribute("Id")) = relId)
                    ' External targets are refused because the sheet part must be read from this
                    ' archive.
                    If relation Is Nothing OrElse CStr(relation.Attribute("TargetMode")) = "External" Then Throw New InvalidOperationException("The workbook sheet relationship is unavailable.")
                    Dim target = CStr(relation.Attribute("Target")).Replace("\", "/")
                    ' Targets are relative to the xl folder unless they start with a slash. The
                    ' dummy base URI only resolves the path: "worksheets/sheet1.xml" becomes
                    ' "/xl/worksheets/sheet1.xml", and trimming the slash gives the zip entry
                    ' name; "/xl/worksheets/sheet2.xml" is just trimmed.
                    Dim sheetPath = If(target.StartsWith("/", StringComparison.Ordinal), target.TrimStart("/"c), New Uri(New Uri("https://workbook.local/xl/"), target).AbsolutePath.TrimStart("/"c))
                    Dim worksheet = ReadXml(archive, sheetPath)
                    Dim cells = New List(Of CellReference)()
                    For Each cell As XElement In worksheet.Descendants(Ns + "c")
                        Dim cellAddress = CStr(cell.Attribute("r"))
                        ' A cell without a usable r attribute makes ParseAddress throw, which
                        ' aborts the whole call.
                        Dim position = ParseAddress(cellAddress)
                        Dim rawValue = If(cell.Element(Ns + "v")?.Value, "")
                        Dim cellType = CStr(cell.Attribute("t"))
                        Dim value = rawValue
                        Dim sharedIndex As Integer
                        If cellType = "s" Then
                            ' A shared-string index that does not parse or is out of range leaves
                            ' the raw index text as the value.
                            If Integer.TryParse(rawValue, sharedIndex) AndAlso sharedIndex >= 0 AndAlso sharedIndex < sharedStrings.Length Then value = sharedStrings(sharedIndex)
                        ElseIf cellType = "inlineStr" Then
                            ' Inline strings join every t descendant, phonetic runs included,
                            ' unlike the shared-string path.
                            value = String.Concat(cell.Descendants(Ns + "t").Select(Function(text) text.Value))
                        ElseIf cellType = "b" Then
                            ' Booleans are stored as 0 or 1; anything other than "1" shows as
                            ' False.
                            value = If(rawValue = "1", "True", "False")
                        End If
                        ' numeric is true only when t is absent or "n", so strings, booleans,
                        ' errors and formula strings are never number-formatted or right-aligned
                        ' by "general" alignment. dateOffset is 1462, the day gap between the two
                        ' workbook date systems, when date1904 is "1" or "true" (ordinal, so
                        ' "TRUE" does not count).
                        cells.Add(New CellReference() With {.address = cellAddress, .row = position.Row, .column = position.Column, .value = value, .formula = If(cell.Element(Ns + "f")?.Value, ""), .style = IntegerValue(cell.Attribute("s"), 0), .numeric = cellType Is Nothing OrElse cellType = "n", .dateOffset = If(New String() {"1", "true"}.Contains(CStr(workbook.Root.Element(Ns + "workbookPr")?.Attribute("date1904")), StringComparer.Ordinal), 1462, 0)})
                    Next

                    ' Merge refs stay as strings; RenderRange parses them again for each range.
                    Dim merges = worksheet.Descendants(Ns + "mergeCell").Select(Function(item) CStr(item.Attribute("ref"))).ToArray()
                    Dim sheetRequests = requestedRanges.Where(Function(item) item.sheetName = sheetName)
                    ' Duplicate requests collapse ignoring case, so "a1:b2" and "A1:B2" render
                    ' once.
                    Dim candidateRanges = sheetRequests.Select(Function(item) item.range).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
                    If candidateRanges.Count = 0 AndAlso cells.Count > 0 Then
                        ' The default window starts at the top-left used cell and spans at most 40
                        ' rows and 16 columns, cut back to the last used row and column: cells
                        ' from B3 to Z200 give "B3:Q42". An empty sheet with no request gets no
                        ' range, no cells and no image.
                        candidateRanges.Add(Address(cells.Min(Function(item) item.row), cells.Min(Function(item) item.column)) & ":" & Address(Math.Min(cells.Min(Function(item) item.row) + 39, cells.Max(Function(item) item.row)), Math.Min(cells.Min(Function(item) item.column) + 15, cells.Max(Function(item) item.column))))
                    End If
                    ' ParseRange throws on a malformed requested range here, before this sheet's
                    ' JSON is added.
                    Dim ranges = candidateRanges.Select(AddressOf ParseRange).ToList()
                    Dim displayCells = cells.Where(Function(item) ranges.Any(Function(area) item.row >= area.Item1.Row AndAlso item.row <= area.Item2.Row AndAlso item.column >= area.Item1.Column AndAlso item.column <= area.Item2.Column)).ToList()
                    ' The overview covers all cells of the sheet, not just the ranges, so it can
                    ' point at headers outside the rendered area. Its count includes every c
                    ' element in the column, styled empty ones too; first is the topmost cell with
                    ' a value or formula.
                    Dim columnOverview = cells.GroupBy(Function(item) item.column).[Select](Function(column)
                                                                                               Dim first = column.OrderBy(Function(cell) cell.row).FirstOrDefault(Function(cell) Not String.IsNullOrEmpty(cell.value) OrElse Not String.IsNullOrEmpty(cell.formula))
                                                                                               Return New With {.column = column.Key, .nonemptyCellCount = column.Count(), .firstNonemptyCell = first}
                                                                                           End Function).ToList()
                    ' Only style ids referenced by included cells and overview cells are
                    ' described, deduplicated and sorted, which keeps the JSON small.
                    Dim styleIds = displayCells.Select(Function(cell) cell.style).Concat(columnOverview.Where(Function(column) column.firstNonemptyCell IsNot Nothing).[Select](Function(column) column.firstNonemptyCell.style)).Distinct().OrderBy(Function(id) id).ToList()
                    ' nonemptyCellCount is the count of all parsed c elements. Row metadata is
                    ' filtered by row span only, ignoring columns; a row lacking r reads as 0 and
                    ' is dropped.
                    contents.Add(New TextContent(JsonSerializer.Serialize(New With {.uploadedFile = fileName, .sheetName = sheetName, .state = CStr(sheet.Attribute("state")), .dimension = CStr(worksheet.Root.Element(Ns + "dimension")?.Attribute("ref")), .nonemptyCellCount = cells.Count, .includedRanges = candidateRanges,
                        .columnOverview = columnOverview,
                        .cells = displayCells,
                        .cellStyles = styleIds.Select(Function(id) DescribeStyle(styleXml, id)).ToArray(),
                        .mergedRanges = merges, .cols = If(worksheet.Root.Element(Ns + "cols")?.ToString(), ""),
                        .rows = worksheet.Descendants(Ns + "row").Where(Function(item) ranges.Any(Function(area) IntegerValue(item.Attribute("r"), 0) >= area.Item1.Row AndAlso IntegerValue(item.Attribute("r"), 0) <= area.Item2.Row)).[Select](Function(item) New With {.r = CStr(item.Attribute("r")), .ht = CStr(item.Attribute("ht")), .hidden = CStr(item.Attribute("hidden")), .outlineLevel = CStr(item.Attribute("outlineLevel"))}).ToArray(),
                        .sheetFormat = If(worksheet.Root.Element(Ns + "sheetFormatPr")?.ToString(), ""), .pageMargins = If(worksheet.Root.Element(Ns + "pageMargins")?.ToString(), ""),
                        .pageSetup = If(worksheet.Root.Element(Ns + "pageSetup")?.ToString(), ""), .printOptions = If(worksheet.Root.Element(Ns + "printOptions")?.ToString(), ""), .headerFooter = If(worksheet.Root.Element(Ns + "headerFooter")?.ToString(), ""),
                        .conditionalFormattingSummary = worksheet.Root.Elements(Ns + "conditionalFormatting").[Select](Function(item) item.ToString()).ToArray(),
                        .approximation = "Range images approximate stored cell styling, theme colors, merges, widths, heights, and common number/date formats. They do not render embedded charts/images, conditional formatting, unusual custom formats, or recalculate formulas. Cell metadata and exact referenced style definitions cover includedRanges and column overview cells only. Print metadata describes the worksheet. Request additional ranges before making claims about other cells."}, FinishedReportDesignerBridgitRegistry.JsonOptions)))
                    ' Each range is parsed and rendered independently, and its caption comes just
                    ' before its PNG so the image is labelled.
                    For Each range In candidateRanges
                        Dim png = RenderRange(worksheet, cells, merges, workbookStyles, range)
                        contents.Add(New TextContent($"Workbook '{fileName}', sheet '{sheetName}', rendered range '{range}'. Request other ranges explicitly if the requested content lies outside this image."))
                        contents.Add(New DataContent(New ReadOnlyMemory(Of Byte)(png), "image/png"))
                    Next
                Next
            End Using
        End Using
        Return contents
    End Function

    ''' <summary>
    ''' Returns the raw XML of the cellXfs entry at position id and of the font, fill, border and
    ''' parent style it points to. When id is past the end, xf is Nothing and the ids default to 0,
    ''' so the first font, fill and border still appear. numberFormatXml is searched only among
    ''' custom numFmts, so built-in ids yield Nothing. With no styles part every field is Nothing.
    ''' </summary>
    Private Shared Function DescribeStyle(document As XDocument, id As Integer) As Object
        Dim xf = document?.Root?.Element(Ns + "cellXfs")?.Elements()?.ElementAtOrDefault(id)
        Return New With {.id = id,
                         .xfXml = xf?.ToString(),
                         .fontXml = document?.Root?.Element(Ns + "fonts")?.Elements()?.ElementAtOrDefault(IntegerValue(xf?.Attribute("fontId"), 0))?.ToString(),
                         .fillXml = document?.Root?.Element(Ns + "fills")?.Elements()?.ElementAtOrDefault(IntegerValue(xf?.Attribute("fillId"), 0))?.ToString(),
                         .borderXml = document?.Root?.Element(Ns + "borders")?.Elements()?.ElementAtOrDefault(IntegerValue(xf?.Attribute("borderId"), 0))?.ToString(),
                         .styleCellXfXml = document?.Root?.Element(Ns + "cellStyleXfs")?.Elements()?.ElementAtOrDefault(IntegerValue(xf?.Attribute("xfId"), 0))?.ToString(),
                         .numberFormatXml = document?.Root?.Element(Ns + "numFmts")?.Elements()?.FirstOrDefault(Function(item) IntegerValue(item.Attribute("numFmtId"), 0) = IntegerValue(xf?.Attribute("numFmtId"), 0))?.ToString()}
    End Function

    ''' <summary>
    ''' Accepts "A1:B20", "$A$1:$B$20" or a single "C5", which becomes a one-cell area. Three or
    ''' more parts, an empty string, or an end above or left of the start, as in "B2:A1", throw. The
    ''' result drives cell filtering and array sizing in RenderRange.
    ''' </summary>
    Private Shared Function ParseRange(range As String) As ((Row As Integer, Column As Integer), (Row As Integer, Column As Integer))
        Dim bounds = If(range, "").Replace("$", "").Split(":"c)
        If bounds.Length < 1 OrElse bounds.Length > 2 Then Throw New InvalidOperationException("Use a contiguous A1:B20 workbook range.")
        Dim first = ParseAddress(bounds(0))
        Dim last = ParseAddress(bounds(bounds.Length - 1))
        If last.Row < first.Row OrElse last.Column < first.Column Then Throw New InvalidOperationException("The reference range end must follow its start.")
        Return (first, last)
    End Function

    ''' <summary>
    ''' Returns Nothing only for an absent optional entry. The entry stream is closed after Load, so
    ''' the document keeps no open archive stream.
    ''' </summary>
    Private Shared Function ReadXml(archive As ZipArchive, path As String, Optional required As Boolean = True) As XDocument
        Dim entry = archive.GetEntry(path)
        If entry Is Nothing Then
            If required Then Throw New InvalidOperationException($"The workbook is missing '{path}'.")
            Return Nothing
        End If
        Using stream = entry.Open()
            Return XDocument.Load(stream)
        End Using
    End Function

    ''' <summary>
    ''' The list is indexed in cellXfs order, matching each cell's s attribute, and RenderRange
    ''' clamps indexes into it. Without styles.xml, or with no cellXfs entries, a single default
    ''' style stands in. Theme colours are resolved here once per workbook.
    ''' </summary>
    Private Shared Function ReadStyles(document As XDocument, theme As XDocument) As List(Of WorkbookStyle)
        Dim result = New List(Of WorkbookStyle)()
        If document Is Nothing Then Return New List(Of WorkbookStyle)() From {New WorkbookStyle()}
        Dim fonts = If(document.Root.Element(Ns + "fonts")?.Elements()?.ToArray(), Array.Empty(Of XElement)())
        Dim fills = If(document.Root.Element(Ns + "fills")?.Elements()?.ToArray(), Array.Empty(Of XElement)())
        Dim borders = If(document.Root.Element(Ns + "borders")?.Elements()?.ToArray(), Array.Empty(Of XElement)())
        ' Built-in format ids have no formatCode in the file, so common ones are seeded as
        ' .NET-style patterns, and custom numFmts below overwrite by id. An id not listed leaves
        ' NumberFormat at "General".
        Dim formats = New Dictionary(Of Integer, String) From {{0, "General"}, {1, "0"}, {2, "0.00"}, {3, "#,##0"}, {4, "#,##0.00"}, {9, "0%"}, {10, "0.00%"}, {11, "0.00E+00"}, {14, "M/d/yy"}, {15, "d-MMM-yy"}, {16, "d-MMM"}, {17, "MMM-yy"}, {18, "h:mm tt"}, {19, "h:mm:ss tt"}, {20, "HH:mm"}, {21, "HH:mm:ss"}, {22, "M/d/yy HH:mm"}, {49, "@"}}
        For Each item In If(document.Root.Element(Ns + "numFmts")?.Elements(), Enumerable.Empty(Of XElement)())
            formats(IntegerValue(item.Attribute("numFmtId"), 0)) = CStr(item.Attribute("formatCode"))
        Next
        For Each xf In If(document.Root.Element(Ns + "cellXfs")?.Elements(), Enumerable.Empty(Of XElement)())
            Dim style = New WorkbookStyle()
            Dim format As String = Nothing
            If formats.TryGetValue(IntegerValue(xf.Attribute("numFmtId"), 0), format) Then style.NumberFormat = format
            Dim fontId = IntegerValue(xf.Attribute("fontId"), 0)
            ' A fontId past the font list keeps the Calibri 11 defaults.
            If fontId < fonts.Length Then
                Dim fontElement = fonts(fontId)
                style.FontName = If(CStr(fontElement.Element(Ns + "name")?.Attribute("val")), "Calibri")
                ' A missing or non-numeric sz counts as 11, and the size is passed through
                ' Net48.Clamp with bounds 1 and 72.
                style.FontSize = Net48.Clamp(CSng(NumberValue(fontElement.Element(Ns + "sz")?.Attribute("val"), 11)), 1.0F, 72.0F)
                If fontElement.Element(Ns + "b") IsNot Nothing Then style.FontStyle = style.FontStyle Or Drawing.FontStyle.Bold
                If fontElement.Element(Ns + "i") IsNot Nothing Then style.FontStyle = style.FontStyle Or Drawing.FontStyle.Italic
                If fontElement.Element(Ns + "u") IsNot Nothing Then style.FontStyle = style.FontStyle Or Drawing.FontStyle.Underline
                style.ForeColor = RgbColor(fontElement.Element(Ns + "color"), Drawing.Color.Black, theme)
            End If
            Dim fillId = IntegerValue(xf.Attribute("fillId"), 0)
            ' Only the pattern fill's fgColor is read; a missing colour falls back to white.
            If fillId < fills.Length Then style.BackColor = RgbColor(fills(fillId).Element(Ns + "patternFill")?.Element(Ns + "fgColor"), Drawing.Color.White, theme)
            Dim borderId = IntegerValue(xf.Attribute("borderId"), 0)
            ' A border counts as present when any side element carries a style attribute;
            ' RenderRange then draws one gray box, not separate sides.
            If borderId < borders.Length Then style.Border = borders(borderId).Elements().Any(Function(item) item.Attribute("style") IsNot Nothing)
            Dim align = xf.Element(Ns + "alignment")
            style.Horizontal = If(CStr(align?.Attribute("horizontal")), "general")
            style.Vertical = If(CStr(align?.Attribute("vertical")), "bottom")
            ' Only "1" turns wrapping on.
            style.Wrap = CStr(align?.Attribute("wrapText")) = "1"
            result.Add(style)
        Next
        If result.Count = 0 Then result.Add(New WorkbookStyle())
        Return result
    End Function

    Private Shared Function RenderRange(document As XDocument, cells As List(Of CellReference), merges As String(), styles As List(Of WorkbookStyle), range As String) As Byte()
        Dim area = ParseRange(range)
        Dim columns(area.Item2.Column - area.Item1.Column) As Single
        Dim rows(area.Item2.Row - area.Item1.Row) As Single
        Dim defaultWidth = NumberValue(document.Root.Element(Ns + "sheetFormatPr")?.Attribute("defaultColWidth"), 8.43)
        Dim defaultHeight = NumberValue(document.Root.Element(Ns + "sheetFormatPr")?.Attribute("defaultRowHeight"), 15)
        ' Width in characters times 7 plus 5, bounded to 12 to 600: the default 8.43 gives about
        ' 64 px. A hidden column gets 0, and its cells are skipped.
        For column = area.Item1.Column To area.Item2.Column
            ' The first col element whose inclusive min..max span covers this column wins.
            Dim definition = document.Descendants(Ns + "col").FirstOrDefault(Function(item) IntegerValue(item.Attribute("min"), 0) <= column AndAlso IntegerValue(item.Attribute("max"), 0) >= column)
            columns(column - area.Item1.Column) = If(CStr(definition?.Attribute("hidden")) = "1", 0.0F, CType(Net48.Clamp(NumberValue(definition?.Attribute("width"), defaultWidth) * 7 + 5, 12.0, 600.0), Single))
        Next
        ' Height in points times 96/72, bounded to 12 to 300: 15 pt gives 20 px. A hidden row gets
        ' 0.
        For row = area.Item1.Row To area.Item2.Row
            Dim definition = document.Descendants(Ns + "row").FirstOrDefault(Function(item) IntegerValue(item.Attribute("r"), 0) = row)
            rows(row - area.Item1.Row) = If(CStr(definition?.Attribute("hidden")) = "1", 0.0F, CType(Net48.Clamp(NumberValue(definition?.Attribute("ht"), defaultHeight) * 96 / 72, 12.0, 300.0), Single))
        Next
        Dim imageWidth As Single = Math.Max(1.0F, columns.Sum())
        Dim imageHeight As Single = Math.Max(1.0F, rows.Sum())
        ' The image only shrinks, to fit 2000 by 3000 px: 100 default columns, about 6401 px,
        ' scale by about 0.31.
        Dim scale As Single = Math.Min(1.0F, Math.Min(2000.0F / imageWidth, 3000.0F / imageHeight))
        ' The bitmap is the scaled size rounded up, at least 1 by 1; drawing then uses unscaled
        ' coordinates through ScaleTransform. Cells absent from the sheet XML stay white.
        Using picture As New Bitmap(Math.Max(1, CInt(Math.Ceiling(imageWidth * scale))), Math.Max(1, CInt(Math.Ceiling(imageHeight * scale))))
            Using canvas = Graphics.FromImage(picture)
                canvas.Clear(Drawing.Color.White)
                canvas.ScaleTransform(scale, scale)
                canvas.TextRenderingHint = TextRenderingHint.AntiAliasGridFit
                Dim mergedAreas = merges.Select(Function(value)
                                                    Dim bounds = value.Split(":"c)
                                                    Return (ParseAddress(bounds(0)), ParseAddress(bounds(bounds.Length - 1)))
                                                End Function).ToArray()
                For Each cell As CellReference In cells.Where(Function(item) item.row >= area.Item1.Row AndAlso item.row <= area.Item2.Row AndAlso item.column >= area.Item1.Column AndAlso item.column <= area.Item2.Column)
                    If columns(cell.column - area.Item1.Column) = 0 OrElse rows(cell.row - area.Item1.Row) = 0 Then Continue For
                    Dim merge = mergedAreas.FirstOrDefault(Function(item) cell.row >= item.Item1.Row AndAlso cell.row <= item.Item2.Row AndAlso cell.column >= item.Item1.Column AndAlso cell.column <= item.Item2.Column)
                    Dim bottom = cell.row
                    Dim right = cell.column
                    ' A default tuple has row 0, which ParseAddress never returns, so Item1.Row >
                    ' 0 means the cell lies in a merge. Only the merge's top-left cell is drawn,
                    ' stretched to the merge end but cut at the area edge. The other merged cells
                    ' are skipped, so a merge whose top-left lies outside the area leaves its
                    ' visible part blank.
                    If merge.Item1.Row > 0 Then
                        If cell.row <> merge.Item1.Row OrElse cell.column <> merge.Item1.Column Then Continue For
                        bottom = Math.Min(area.Item2.Row, merge.Item2.Row)
                        right = Math.Min(area.Item2.Column, merge.Item2.Column)
                    End If
                    ' X and Y are the summed sizes of earlier columns and rows; width and height
                    ' sum the spanned ones, so hidden columns inside a merge add 0.
                    Dim bounds = New RectangleF(columns.Take(cell.column - area.Item1.Column).Sum(), rows.Take(cell.row - area.Item1.Row).Sum(), columns.Skip(cell.column - area.Item1.Column).Take(right - cell.column + 1).Sum(), rows.Skip(cell.row - area.Item1.Row).Take(bottom - cell.row + 1).Sum())
                    ' The style index goes through Net48.Clamp with bounds 0 and the last index
                    ' before it is used.
                    Dim style = styles(Net48.Clamp(cell.style, 0, styles.Count - 1))
                    Using background As New SolidBrush(style.BackColor), foreground As New SolidBrush(style.ForeColor), textFont As New Font(style.FontName, style.FontSize, style.FontStyle), format As New StringFormat()
                        canvas.FillRectangle(background, bounds)
                        ' "general" alignment right-aligns numeric cells and left-aligns the rest;
                        ' left, fill, justify and any other value draw near. Vertical alignment
                        ' other than center or top draws at the bottom.
                        format.Alignment = If(style.Horizontal = "center", StringAlignment.Center, If(style.Horizontal = "right", StringAlignment.Far, If(style.Horizontal = "general" AndAlso cell.numeric, StringAlignment.Far, StringAlignment.Near)))
                        format.LineAlignment = If(style.Vertical = "center", StringAlignment.Center, If(style.Vertical = "top", StringAlignment.Near, StringAlignment.Far))
                        If Not style.Wrap Then format.FormatFlags = format.FormatFlags Or StringFormatFlags.NoWrap
                        Dim text = DisplayValue(cell, style)
                        Dim inner = bounds
                        ' Text is inset 2 px horizontally and 1 px vertically, while fill and
                        ' border use the full bounds.
                        inner.Inflate(-2.0F, -1.0F)
                        canvas.DrawString(text, textFont, foreground, inner, format)
                        If style.Border Then canvas.DrawRectangle(Drawing.Pens.Gray, bounds.X, bounds.Y, bounds.Width, bounds.Height)
                    End Using
                Next
                ' The PNG bytes are copied out before the bitmap is disposed.
                Using stream As New MemoryStream()
                    picture.Save(stream, ImageFormat.Png)
                    Return stream.ToArray()
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Non-numeric cells, General or text (@) formats, and unparseable or non-finite values return
    ''' the stored string, as do formats with brackets, _ or *, and any conversion that throws.
    ''' </summary>
    Private Shared Function DisplayValue(cell As CellReference, style As WorkbookStyle) As String
        Dim numeric As Double
        If Not cell.numeric OrElse style.NumberFormat = "General" OrElse style.NumberFormat = "@" OrElse Not Double.TryParse(cell.value, NumberStyles.Float, CultureInfo.InvariantCulture, numeric) OrElse Not Net48.IsFinite(numeric) Then Return cell.value
        Try
            Dim ecmaFormat = style.NumberFormat
            ' The letters d, y, H or h outside quoted text mark a date or time format. Bracketed codes such as elapsed
            ' time or colours are left to the raw-value check below.
            Dim unquoted = String.Concat(ecmaFormat.Split(""""c).Where(Function(part, index) index Mod 2 = 0))
            If unquoted.IndexOfAny({"d"c, "y"c, "H"c, "h"c}) >= 0 AndAlso Not ecmaFormat.Contains("[", StringComparison.Ordinal) Then
                ' In a date format, m before the first space means month and becomes .NET M, while
                ' after the space it stays m for minutes: "d-mmm-yy h:mm" becomes "d-MMM-yy h:mm",
                ' then "d-MMM-yy H:mm" below.
                If unquoted.Contains("y", StringComparison.Ordinal) OrElse unquoted.Contains("d", StringComparison.Ordinal) Then
                    Dim separator = ecmaFormat.IndexOf(" "c)
                    ecmaFormat = (If(separator < 0, ecmaFormat, ecmaFormat.Substring(0, separator))).Replace("m"c, "M"c) & If(separator < 0, "", ecmaFormat.Substring(separator))
                End If
                ' Excel reads h as a 24-hour clock unless an AM/PM marker is present; .NET needs H
                ' for that clock and tt for the marker.
                If ecmaFormat.Contains("AM/PM", StringComparison.OrdinalIgnoreCase) Then
                    ' "h:mm AM/PM" becomes "h:mm tt", so serial 0.75 renders "6:00 PM".
                    ecmaFormat = Text.RegularExpressions.Regex.Replace(ecmaFormat, "AM/PM", "tt", Text.RegularExpressions.RegexOptions.IgnoreCase)
                ElseIf Not ecmaFormat.Contains("tt", StringComparison.Ordinal) Then
                    ecmaFormat = ecmaFormat.Replace("h"c, "H"c)
                End If
                ' Adding dateOffset moves 1904-system serials onto the scale FromOADate uses;
                ' out-of-range serials throw and land in the catch.
                Return DateTime.FromOADate(numeric + cell.dateOffset).ToString(ecmaFormat, CultureInfo.InvariantCulture)
            End If
            If ecmaFormat.Contains("[", StringComparison.Ordinal) OrElse ecmaFormat.Contains("_", StringComparison.Ordinal) OrElse ecmaFormat.Contains("*", StringComparison.Ordinal) Then Return cell.value
            ' Remaining formats run as .NET custom numeric patterns in the invariant culture:
            ' 1234.5 with "#,##0.00" gives "1,234.50".
            Return numeric.ToString(ecmaFormat, CultureInfo.InvariantCulture)
        Catch
            Return cell.value
        End Try
    End Function

    ''' <summary>
    ''' Resolution order is explicit rgb, then theme index, then indexed palette, else the fallback,
    ''' and tint applies to whichever colour was found. rgb is ARGB, so only its last six hex digits
    ''' count: "FF1F4E79" gives 1F4E79.
    ''' </summary>
    Private Shared Function RgbColor(element As XElement, fallback As Drawing.Color, Optional theme As XDocument = Nothing) As Drawing.Color
        Dim rgb = CStr(element?.Attribute("rgb"))
        If String.IsNullOrWhiteSpace(rgb) Then
            Dim themeId = IntegerValue(element?.Attribute("theme"), -1)
            ' Scheme colours are found by local name, so their order inside the theme XML does not
            ' matter.
            Dim themeNames = New String() {"lt1", "dk1", "lt2", "dk2", "accent1", "accent2", "accent3", "accent4", "accent5", "accent6", "hlink", "folHlink"}
            If themeId >= 0 AndAlso themeId < themeNames.Length AndAlso theme IsNot Nothing Then
                Dim schemeColor = theme.Descendants().FirstOrDefault(Function(item) item.Name.LocalName = "clrScheme")?.Elements().FirstOrDefault(Function(item) item.Name.LocalName = themeNames(themeId))?.Elements().FirstOrDefault()
                ' System colours carry lastClr; srgbClr entries carry val.
                rgb = If(CStr(schemeColor?.Attribute("lastClr")), CStr(schemeColor?.Attribute("val")))
            Else
                Dim indexedColor = IntegerValue(element?.Attribute("indexed"), -1)
                Dim palette = New String() {"000000", "FFFFFF", "FF0000", "00FF00", "0000FF", "FFFF00", "FF00FF", "00FFFF"}
                ' Indexes 0 to 15 map onto eight basic colours, with 8 repeating 0; higher indexes
                ' keep rgb empty and fall back. This branch also runs when a theme index exists
                ' but no theme part was read.
                If indexedColor >= 0 AndAlso indexedColor < 16 Then rgb = palette(indexedColor Mod 8)
            End If
        End If
        If String.IsNullOrWhiteSpace(rgb) Then Return fallback
        Try
            Dim baseColor = ColorTranslator.FromHtml("#" & rgb.Substring(Math.Max(0, rgb.Length - 6)))
            Dim tint = Net48.Clamp(NumberValue(element?.Attribute("tint"), 0), -1.0, 1.0)
            Dim adjust = Function(value As Integer)
                             ' Negative tint darkens toward black, positive lightens toward white:
                             ' channel 200 with tint -0.25 becomes 150; channel 31 with tint 0.4
                             ' gives 31*0.6+102 = 120.6, which CInt rounds to 121.
                             Return CInt(Net48.Clamp(If(tint < 0, value * (1 + tint), value * (1 - tint) + 255 * tint), 0.0, 255.0))
                         End Function
            Return Drawing.Color.FromArgb(adjust(baseColor.R), adjust(baseColor.G), adjust(baseColor.B))
        Catch
            ' Non-hex rgb text makes FromHtml throw and lands here.
            Return fallback
        End Try
    End Function

    ''' <summary>
    ''' Missing, non-integer or negative values all give the fallback, so callers only need to check
    ''' the upper end of an index.
    ''' </summary>
    Private Shared Function IntegerValue(attribute As XAttribute, fallback As Integer) As Integer
        Dim value As Integer
        Return If(Integer.TryParse(CStr(attribute), NumberStyles.Integer, CultureInfo.InvariantCulture, value) AndAlso value >= 0, value, fallback)
    End Function

    ''' <summary>
    ''' NaN and infinities also give the fallback, so derived sizes stay finite.
    ''' </summary>
    Private Shared Function NumberValue(attribute As XAttribute, fallback As Double) As Double
        Dim value As Double
        Return If(Double.TryParse(CStr(attribute), NumberStyles.Float, CultureInfo.InvariantCulture, value) AndAlso Net48.IsFinite(value), value, fallback)
    End Function

    ''' <summary>
    ''' Letters are read as bijective base 26 (A=1, Z=26, AA=27), capped at 16384, and the rest must
    ''' be a row from 1 to 1048576. "$b$3" gives (3, 2). A missing letter part or row, or trailing
    ''' text such as "A1x", throws.
    ''' </summary>
    Private Shared Function ParseAddress(value As String) As (Row As Integer, Column As Integer)
        Dim normalized = If(value, "").Replace("$", "").ToUpperInvariant()
        Dim column = 0
        Dim index = 0
        While index < normalized.Length AndAlso normalized(index) >= "A"c AndAlso normalized(index) <= "Z"c
            column = column * 26 + (AscW(normalized(index)) - AscW("A"c) + 1)
            index += 1
            If column > 16384 Then Throw New InvalidOperationException("Invalid workbook column address.")
        End While
        Dim row As Integer
        If column = 0 OrElse Not Integer.TryParse(normalized.Substring(index), row) OrElse row < 1 OrElse row > 1048576 Then Throw New InvalidOperationException("Invalid workbook cell address.")
        Return (row, column)
    End Function

    ''' <summary>
    ''' Inverse of ParseAddress: subtracting 1 before each mod makes Z and AA come out right, so
    ''' column 28 gives "AB". Column 0 yields only the row digits.
    ''' </summary>
    Private Shared Function Address(row As Integer, column As Integer) As String
        Dim value = ""
        While column > 0
            column -= 1
            value = ChrW(AscW("A"c) + column Mod 26) & value
            column \= 26
        End While
        Return value & row.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' One parsed c element; serialized as-is into the cells and columnOverview JSON, and read by
    ''' RenderRange and DisplayValue.
    ''' </summary>
    Private Class CellReference
        Public Property address As String
        Public Property row As Integer
        Public Property column As Integer
        Public Property value As String
        Public Property formula As String
        Public Property style As Integer
        Public Property numeric As Boolean
        ''' <summary>
        ''' Either 0 or 1462, added to the serial before date formatting.
        ''' </summary>
        Public Property dateOffset As Integer
    End Class

    ''' <summary>
    ''' Resolved drawing attributes for one cellXfs entry; the defaults are what ReadStyles leaves
    ''' when a part or attribute is missing.
    ''' </summary>
    Private Class WorkbookStyle
        Public Property FontName As String = "Calibri"
        Public Property FontSize As Single = 11
        Public Property FontStyle As Drawing.FontStyle = Drawing.FontStyle.Regular
        Public Property ForeColor As Drawing.Color = Drawing.Color.Black
        Public Property BackColor As Drawing.Color = Drawing.Color.White
        ''' <summary>
        ''' Raw alignment attribute text; RenderRange acts only on center, right and general
        ''' horizontally and on center and top vertically.
        ''' </summary>
        Public Property Horizontal As String = "general"
        Public Property Vertical As String = "bottom"
        Public Property Wrap As Boolean
        Public Property Border As Boolean
        Public Property NumberFormat As String = "General"
    End Class

End Class
