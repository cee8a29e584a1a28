' Exports a built report to PDF or XLSX in memory, reopens the output and returns anonymous
' evidence objects describing it. For XLSX, Inspect compares digests of two exports and reads the
' package into WorksheetRow objects. DetailWorksheets then splits each sheet into header,
' other-band and detail rows, using native table texts and the line counts from NonDetailPatterns.
' DirectRowEvidence and RowOrganizationEvidence check those detail rows against the bound
' DataTable, and return unverified results rather than throwing when the layout is unsupported.
' Under Option Compare Text, string = and <> in this file ignore case, while collections use
' explicit ordinal comparers.
Option Compare Text

Imports System.ComponentModel
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports DevExpress.Data.Filtering
Imports DevExpress.XtraPdfViewer
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.UI
Imports FinishedReportDesignerNativeBuilder

Friend NotInheritable Class FinishedReportDesignerExportReview

    ''' <summary>
    ''' Each entry is a two-part path. The first part names a property of ExportOptions and the
    ''' second names a property of that holder object. The set uses ordinal comparison, so callers
    ''' must match case exactly. SetOptions rejects any name outside this set, and DescribeOptions
    ''' reports metadata for exactly these names.
    ''' </summary>
    Friend Shared ReadOnly AllowedOptions As New HashSet(Of String)(StringComparer.Ordinal) From {
        "Xlsx.TextExportMode", "Xlsx.ExportMode", "Xlsx.SheetName", "Xlsx.ShowGridLines",
        "Xlsx.FitToPrintedPageWidth", "Xlsx.FitToPrintedPageHeight", "Xlsx.RawDataMode",
        "Pdf.Compressed"
    }

    ''' <summary>
    ''' Returns Nothing unless exactly one XRTable sits directly in a DetailBand and that table has
    ''' one row; both evidence builders treat Nothing as unsupported. Otherwise every sheet gets a
    ''' DetailWorksheet. When no exported row matches a native header pattern, that sheet is marked
    ''' incomplete and left with no Columns and no Rows.
    ''' </summary>
    Private Shared Function DetailWorksheets(
            report As XtraReport,
            rows As List(Of WorksheetRow),
            token As Threading.CancellationToken) As List(Of DetailWorksheet)
        Dim detailTables = AllControls(report).OfType(Of XRTable)().Where(
            Function(table) TypeOf table.Parent Is DetailBand).ToArray()
        If detailTables.Length <> 1 OrElse detailTables(0).Rows.Count <> 1 Then Return Nothing
        Dim detailTable = detailTables(0)
        ' A header pattern is any row of a non-detail table that has the same cell count as the
        ' detail row and no empty cell text. For example, with a three-cell detail row, a heading
        ' row "Name","Qty","Price" qualifies, but a two-cell title row or a row with one blank
        ' cell does not.
        Dim detailPatterns = (From other In AllControls(report).OfType(Of XRTable)()
                Where other IsNot detailTable AndAlso Not TypeOf other.Parent Is DetailBand
                From xrRow In other.Rows.Cast(Of XRTableRow)()
                Where xrRow.Cells.Count = detailTable.Rows(0).Cells.Count
                Let cellTexts = xrRow.Cells.Cast(Of XRTableCell)().Select(Function(cell) cell.Text).ToArray()
                Where cellTexts.All(Function(v) Not String.IsNullOrEmpty(v))
                Select cellTexts).ToArray()
        ' This budget is shared across all sheets and consumed in row order. Each count is how
        ' many rendered non-detail lines produced that value pattern, so identical data rows
        ' beyond that count stay classified as detail.
        Dim remainingNonDetailPatterns = NonDetailPatterns(report, token)
        Dim result As New List(Of DetailWorksheet)()
        ' GroupBy keeps sheets in order of first appearance and keeps rows in workbook order
        ' within each group. The header search and the consumption of the shared pattern budget
        ' both depend on that order.
        For Each sheet In rows.GroupBy(Function(row) row.Sheet)
            Dim detailSheet As New DetailWorksheet With {
                .Name = sheet.Key
            }
            result.Add(detailSheet)
            ' The header is the first row whose populated values, read left to right, equal one
            ' native pattern exactly under ordinal comparison. PopulatedValues drops empty cells,
            ' so a header with blank spacer columns between labels still matches.
            Dim header = sheet.FirstOrDefault(
                Function(row) detailPatterns.Any(Function(headerTexts) headerTexts.SequenceEqual(PopulatedValues(row).Select(Function(cell) cell.Value.Value), StringComparer.Ordinal)))
            If header Is Nothing Then
                detailSheet.Complete = False
                detailSheet.Coverage = "No exported row identifies the native detail-column header; detail-row classification is unsupported."
                Continue For
            End If
            ' Columns holds the Excel column numbers of the header's populated cells. Position i
            ' in this array becomes the worksheet column read for detail-cell i, so the header's
            ' placement defines the whole column mapping used later.
            detailSheet.Columns = PopulatedValues(header).Select(Function(cell) cell.Key).ToArray()
            Dim headerValues = PopulatedValues(header).Select(Function(cell) cell.Value.Value).ToArray()
            For Each row In sheet
                token.ThrowIfCancellationRequested()
                Dim values = PopulatedValues(row)
                If values.Length = 0 Then Continue For
                ' A row counts as a repeated header only if both its texts and its column
                ' positions match the first header. The same texts in shifted columns fall through
                ' to the non-detail pattern check instead.
                If values.Select(Function(cell) cell.Value.Value).SequenceEqual(headerValues, StringComparer.Ordinal) AndAlso
                   values.Select(Function(cell) cell.Key).SequenceEqual(detailSheet.Columns) Then
                    detailSheet.HeaderRows += 1
                    detailSheet.ExcludedRows.Add(row)
                    Continue For
                End If
                ' The key must be built by the same WorksheetPattern used in NonDetailPatterns,
                ' otherwise numbers formatted differently on the two sides would never match.
                Dim pattern = WorksheetPattern(values.Select(Function(cell) cell.Value))
                Dim remaining As Integer
                ' For example, if footers rendered the line "Total","42" twice, the first two
                ' worksheet rows with that pattern are excluded as other-band rows, and a third
                ' identical row is kept as a detail row.
                If remainingNonDetailPatterns.TryGetValue(pattern, remaining) AndAlso remaining > 0 Then
                    remainingNonDetailPatterns(pattern) = remaining - 1
                    detailSheet.OtherBandRows += 1
                    detailSheet.ExcludedRows.Add(row)
                Else
                    detailSheet.Rows.Add(row)
                End If
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Cells is a SortedDictionary, so the result is in ascending column order; cells with empty
    ''' text are dropped. A row with no populated cells yields an empty array, which
    ''' DetailWorksheets skips entirely.
    ''' </summary>
    Private Shared Function PopulatedValues(row As WorksheetRow) As KeyValuePair(Of Integer, WorksheetValue)()
        Dim cells = row.Cells
        Return cells.Where(Function(cell) cell.Value.Value.Length > 0).ToArray()
    End Function

    ''' <summary>
    ''' Holds one worksheet &lt;row&gt;. Sheet is the workbook display name and Number is the raw r
    ''' attribute. Cells is keyed by 1-based column number (A = 1), so enumerating it follows
    ''' left-to-right order.
    ''' </summary>
    Private Class WorksheetRow
        Friend Sheet As String
        Friend Number As String
        Friend ReadOnly Cells As New SortedDictionary(Of Integer, WorksheetValue)()
    End Class

    ''' <summary>
    ''' Value is the resolved text, with shared-string indexes already replaced. Kind is the raw t
    ''' attribute, or "n" when the cell has none.
    ''' </summary>
    Private Class WorksheetValue
        Friend Value As String
        Friend Kind As String
    End Class

    ''' <summary>
    ''' Builds a JSON array of tagged strings. An "n" cell that parses as a finite double is
    ''' rewritten in round-trip form, so "1.50" and "1.5" both become "n:1.5". "b" cells keep their
    ''' text, and every other kind becomes "s:", including unparsable "n" cells and error cells.
    ''' </summary>
    Private Shared Function WorksheetPattern(values As IEnumerable(Of WorksheetValue)) As String
        Return JsonSerializer.Serialize(values.Select(Function(cell)
                                                          Dim parsed As Double
                                                          If cell.Kind = "n" AndAlso Double.TryParse(cell.Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, parsed) AndAlso Net48.IsFinite(parsed) Then Return "n:" & parsed.ToString("R", Globalization.CultureInfo.InvariantCulture)
                                                          Return If(cell.Kind = "b", "b:", "s:") & cell.Value
                                                      End Function).ToArray())
    End Function

    ''' <summary>
    ''' Walks every rendered page and keeps leaf VisualBricks with text whose owning control is
    ''' outside the DetailBand. For each, it computes the text and kind the XLSX cell would carry
    ''' under the report's TextExportMode. Bricks sharing one Top coordinate form a line, ordered by
    ''' Left, and each line's pattern is counted, so a page header repeated on five pages counts
    ''' five times.
    ''' </summary>
    Private Shared Function NonDetailPatterns(report As XtraReport, token As Threading.CancellationToken) As Dictionary(Of String, Integer)
        Dim result As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        For Each reportPage As Page In report.Pages
            token.ThrowIfCancellationRequested()
            Dim values As New List(Of Tuple(Of Single, Single, WorksheetValue))()
            Dim brickIterator As New DevExpress.XtraPrinting.Native.NestedBrickIterator(reportPage)
            Do While brickIterator.MoveNext()
                Dim currentBrick = TryCast(brickIterator.CurrentBrick, VisualBrick)
                Dim owner = TryCast(currentBrick?.BrickOwner, XRControl)
                ' Bricks that contain child bricks are containers and are skipped, so each piece
                ' of text is counted once. Bricks with no owning XRControl, detail-band bricks and
                ' empty text are skipped as well.
                If owner Is Nothing OrElse TypeOf owner.Band Is DetailBand OrElse
                   currentBrick.Bricks.Count > 0 OrElse String.IsNullOrEmpty(currentBrick.Text) Then Continue Do
                Dim native = currentBrick.TextValue
                ' Boolean values get kind "b". TypeCodes from SByte through Decimal (all integral
                ' types, Single, Double and Decimal) get kind "n". Dates, strings and everything
                ' else get kind "s".
                Dim kind = If(TypeOf native Is Boolean, "b", If(native IsNot Nothing AndAlso Type.GetTypeCode(native.GetType()) >= TypeCode.SByte AndAlso Type.GetTypeCode(native.GetType()) <= TypeCode.Decimal, "n", "s"))
                ' In Value mode with a native value present, booleans become "1" or "0" and other
                ' values are converted with the invariant culture. Otherwise the displayed brick
                ' text is used, and the next line forces the kind to "s".
                Dim exportedText = If(report.ExportOptions.Xlsx.TextExportMode = TextExportMode.Value AndAlso native IsNot Nothing, If(TypeOf native Is Boolean, If(CBool(native), "1", "0"), Convert.ToString(native, Globalization.CultureInfo.InvariantCulture)), currentBrick.Text)
                If report.ExportOptions.Xlsx.TextExportMode <> TextExportMode.Value Then kind = "s"
                Dim pageInfoBrick = TryCast(currentBrick, PageInfoTextBrickBase)
                ' In single-file mode, a total-page-count brick starting at page 1 has its text
                ' recomputed as page 1 of 1 with kind "s", so its pattern is computed for the
                ' single-sheet workbook rather than per rendered page.
                If report.ExportOptions.Xlsx.ExportMode = XlsxExportMode.SingleFile AndAlso pageInfoBrick IsNot Nothing AndAlso pageInfoBrick.PageInfo = PageInfo.NumberOfTotal AndAlso pageInfoBrick.StartPageNumber = 1 Then
                    exportedText = PageInfoExtensions.GetText(pageInfoBrick.PageInfo, pageInfoBrick.Format, 1, 1, CType(pageInfoBrick, TextBrick).TextValue)
                    kind = "s"
                End If
                values.Add(Tuple.Create(brickIterator.CurrentBrickRectangle.Top, brickIterator.CurrentBrickRectangle.Left, New WorksheetValue With {.Value = exportedText, .Kind = kind}))
            Loop
            ' Bricks join one line only when their Top values are exactly equal as Single values,
            ' so a one-unit vertical offset splits a line into two patterns.
            For Each horizontal In values.GroupBy(Function(value) value.Item1)
                Dim pattern = WorksheetPattern(horizontal.OrderBy(Function(value) value.Item2).
                Select(Function(value) value.Item3))
                result(pattern) = (If(result.ContainsKey(pattern), result(pattern), 0)) + 1
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns the texts at the given column numbers, with "" where the row has no cell. This keeps
    ''' every position aligned with the source-column list that NormalizedRow walks.
    ''' </summary>
    Private Shared Function ProjectedValues(row As WorksheetRow, columns As Integer()) As String()
        Return columns.Select(Function(column) If(row.Cells.ContainsKey(column), row.Cells(column).Value, "")).ToArray()
    End Function

    ''' <summary>
    ''' A missing cell reports kind "n", the same default ReadWorksheetRow gives untyped cells.
    ''' Because its projected text is "", NormalizedRow keeps it as empty text before any kind check
    ''' runs.
    ''' </summary>
    Private Shared Function ProjectedTypes(row As WorksheetRow, columns As Integer()) As String()
        Return columns.Select(Function(column) If(row.Cells.ContainsKey(column), row.Cells(column).Kind, "n")).ToArray()
    End Function

    ''' <summary>
    ''' Converts the letters of each cell reference into a base-26 column number and stops at the
    ''' first non-letter. For example, "AB12" gives A = 1, then 1 × 26 + 2 = 28. Numbers above 16384
    ''' (column XFD), addresses with no letters, and a second cell in the same column all throw.
    ''' </summary>
    Private Shared Function ReadWorksheetRow(sheet As String, row As XElement, ns As XNamespace, strings As List(Of String)) As WorksheetRow
        Dim result As New WorksheetRow With {
            .Sheet = sheet,
            .Number = CStr(row.Attribute("r"))
        }
        For Each item In row.Elements(ns + "c")
            Dim index As Integer = 0
            Dim column = If(CStr(item.Attribute("r")), "")
            For Each character In column.ToUpperInvariant()
                If character < "A"c OrElse character > "Z"c Then Exit For
                index = index * 26 + AscW(character) - AscW("A"c) + 1
                If index > 16384 Then Throw New InvalidOperationException("Invalid exported worksheet column.")
            Next
            If index = 0 OrElse result.Cells.ContainsKey(index) Then Throw New InvalidOperationException("Invalid or duplicate exported worksheet cell address.")
            result.Cells.Add(index, New WorksheetValue With {
                .Value = ResolvedCellValue(item, ns, strings),
                .Kind = If(CStr(item.Attribute("t")), "n")
            })
        Next
        Return result
    End Function

    ''' <summary>
    ''' Checks row counts per group tuple and sort order within groups, using only group and sort
    ''' fields that the detail row shows through a single direct field binding. Expected values come
    ''' from the bound table's DefaultView, and actual values come from parsing worksheet cells back
    ''' to the column's CLR type. Any unmet precondition returns an object with verified = False
    ''' instead of throwing.
    ''' </summary>
    Private Shared Function RowOrganizationEvidence(report As XtraReport, sheets As List(Of DetailWorksheet), date1904 As Boolean, token As Threading.CancellationToken) As Object
        Dim detailTables = AllControls(report).OfType(Of XRTable)().Where(
            Function(table) TypeOf table.Parent Is DetailBand).ToList()
        ' Requires a flat single-row detail table not nested under a DetailReportBand, and no
        ' report FilterString. Any other shape stops here with the coverage text.
        If detailTables.Count <> 1 OrElse detailTables(0).Rows.Count <> 1 OrElse TypeOf detailTables(0).Parent.Parent Is DetailReportBand OrElse Not String.IsNullOrWhiteSpace(report.FilterString) Then Return New With {.verified = False, .coverage = "Complete organization checks require one flat, single-row detail table, an identifiable matching header, and directly bound exported group/sort fields. Report/source filters and unsupported field types remain unverified. This check does not establish full source-row equivalence."}
        Dim detailTable = detailTables(0)
        If sheets Is Nothing OrElse sheets.Any(Function(sheet) Not sheet.Complete) Then Return New With {.verified = False, .status = "unsupported", .coverage = "Native detail rows could not be identified on every worksheet; organization is unverified."}
        Dim sourceTable = ResolveBoundTable(DataSourceFor(detailTable, report), DataMemberFor(detailTable, report))
        ' Requires a source table whose DefaultView has no RowFilter and shows current rows only.
        ' This keeps the view's row count comparable to the exported detail rows.
        If sourceTable Is Nothing OrElse Not String.IsNullOrWhiteSpace(sourceTable.DefaultView.RowFilter) OrElse sourceTable.DefaultView.RowStateFilter <> DataViewRowState.CurrentRows Then Return New With {.verified = False, .coverage = "Complete organization checks require one flat, single-row detail table, an identifiable matching header, and directly bound exported group/sort fields. Report/source filters and unsupported field types remain unverified. This check does not establish full source-row equivalence."}
        Dim detailCells As List(Of XRTableCell) = detailTable.Rows(0).Cells.Cast(Of XRTableCell)().ToList()
        ' Maps each source column name to the detail-cell index that displays it. A cell qualifies
        ' only with exactly one Text/BeforePrint binding that parses to a plain field reference
        ' and no running summary. For example, "[Region]" in cell 2 adds Region → 2, "[Qty] * 2"
        ' is skipped, and when two cells bind the same field the first one wins.
        Dim expressionColumns As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        For i = 0 To detailCells.Count - 1
            Dim bindings = detailCells(i).ExpressionBindings
            Dim textBindings = bindings.Where(Function(item) item.PropertyName = "Text" AndAlso item.EventName = "BeforePrint").ToList()
            If textBindings.Count <> 1 OrElse detailCells(i).Summary.Running <> SummaryRunning.None Then Continue For
            Dim propertyOperand = TryCast(CriteriaOperator.Parse(textBindings.Single().Expression), OperandProperty)
            If propertyOperand IsNot Nothing AndAlso sourceTable.Columns.Contains(propertyOperand.PropertyName) AndAlso Not expressionColumns.ContainsKey(propertyOperand.PropertyName) Then expressionColumns.Add(propertyOperand.PropertyName, i)
        Next
        ' Collects the distinct group field names from every GroupHeaderBand. Only fields also
        ' shown directly in the detail row can be read back, and the rest are reported as
        ' unexportedFields.
        Dim exportedGroupFields As List(Of String) = (From headerBand In AllBands(report).OfType(Of GroupHeaderBand)()
                                                      From groupingField In headerBand.GroupFields.Cast(Of GroupField)()
                                                      Select groupingField.FieldName).Distinct(StringComparer.Ordinal).ToList()
        Dim exportedFieldNames As List(Of String) = exportedGroupFields.Where(Function(name) expressionColumns.ContainsKey(name)).ToList()
        Dim nativeSortFields As List(Of GroupField) = (From sortField In DirectCast(detailTable.Parent, DetailBand).SortFields.Cast(Of GroupField)()
                                                       Where sortField.SortOrder <> XRColumnSortOrder.None).ToList()
        ' Sort checking is all-or-nothing: if any active sort field is not directly displayed, no
        ' sort key is read, because a comparison needs every key. All returns True on an empty
        ' list, so later checks also require nativeSortFields.Count > 0.
        Dim directSortFields As Boolean = nativeSortFields.All(Function(sortField) expressionColumns.ContainsKey(sortField.FieldName))
        Dim categoryNames As List(Of String) = exportedFieldNames.Concat(If(directSortFields, nativeSortFields.Select(Function(sortField) sortField.FieldName), Enumerable.Empty(Of String)())).Distinct(StringComparer.Ordinal).ToList()
        If categoryNames.Count = 0 Then Return New With {.verified = False, .coverage = "Complete organization checks require one flat, single-row detail table, an identifiable matching header, and directly bound exported group/sort fields. Report/source filters and unsupported field types remain unverified. This check does not establish full source-row equivalence."}
        ' These are the only types TryOrganizationValue can rebuild from a cell. A group or sort
        ' field of any other type, such as Char or an unsigned integer, leaves the result
        ' unverified.
        Dim orderedColumnTypes As Type() = {GetType(String), GetType(Boolean), GetType(Date), GetType(Byte), GetType(Short), GetType(Integer), GetType(Long), GetType(Single), GetType(Double), GetType(Decimal)}
        If categoryNames.Any(Function(name) Not orderedColumnTypes.Contains(sourceTable.Columns(name).DataType)) Then Return New With {.verified = False, .coverage = "Complete organization checks require one flat, single-row detail table, an identifiable matching header, and directly bound exported group/sort fields. Report/source filters and unsupported field types remain unverified. This check does not establish full source-row equivalence."}
        Dim expectedCounts As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        Dim expectedCategories As New Dictionary(Of String, Object())(StringComparer.Ordinal)
        ' Counts source rows per group tuple in DefaultView order. expectedCategories keeps each
        ' tuple's raw values for the report output. With no exported group fields the loop records
        ' nothing, and categories stay empty on both sides.
        For Each record As DataRowView In sourceTable.DefaultView
            token.ThrowIfCancellationRequested()
            If exportedFieldNames.Count = 0 Then Continue For
            Dim values = exportedFieldNames.Select(Function(name) If(record.Row.IsNull(name), Nothing, record(name))).ToArray()
            Dim category = OrganizationKey(values)
            expectedCategories(category) = values
            IncrementCategory(expectedCounts, category)
        Next
        Dim actualCounts As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        Dim categorySheets As New Dictionary(Of String, HashSet(Of String))(StringComparer.Ordinal)
        Dim actualSequence As New List(Of Object)()
        Dim sourceRows As Integer = 0
        Dim excludedRows As Integer = 0
        Dim adjacentViolations As Integer = 0
        Dim groupingVerified As Boolean = True
        For Each sheet In sheets
            token.ThrowIfCancellationRequested()
            Dim detailColumns = sheet.Columns
            ' Runs only when every detail cell is a direct binding. If an excluded header or
            ' other-band row has projected texts equal to some source record's invariant-culture
            ' text in every bound column, that excluded row might be a data row, so the whole
            ' check is reported as ambiguous.
            If expressionColumns.Count = detailCells.Count AndAlso sheet.ExcludedRows.Any(Function(excluded) sourceTable.DefaultView.Cast(Of DataRowView)().Any(Function(record) expressionColumns.All(Function(field) String.Equals(Convert.ToString(record(field.Key), Globalization.CultureInfo.InvariantCulture), ProjectedValues(excluded, detailColumns)(field.Value), StringComparison.Ordinal)))) Then Return New With {.verified = False, .status = "unsupported", .coverage = "An excluded native header/non-detail row also matches a source record; organization is ambiguous and unverified."}
            Dim sheetCounts As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
            ' previousNativeKey and previousNativeValues hold the last normalizable row's category
            ' and sort key for the adjacency comparison. An unnormalizable row clears them, so no
            ' comparison is made across it.
            Dim previousNativeKey As String = Nothing, previousNativeValues As Object() = Nothing, sheetSourceRows As Integer = 0, sheetExcluded As Integer = 0, sheetAdjacentViolations As Integer = 0, sheetComparisons As Integer = 0
            For Each row In sheet.Rows
                token.ThrowIfCancellationRequested()
                sheetSourceRows += 1
                Dim values As New Dictionary(Of String, Object)(StringComparer.Ordinal)
                ' A row with populated text outside the header columns cannot be mapped to detail
                ' cells, so it starts as not normalizable.
                Dim normalizable = Not row.Cells.Any(Function(cell) Not detailColumns.Contains(cell.Key) AndAlso cell.Value.Value.Length > 0)
                For Each fieldName In categoryNames
                    Dim value As Object = Nothing
                    Dim worksheetCell As WorksheetValue = Nothing
                    ' The worksheet column is found through the field's detail-cell index and then
                    ' the header column at that position. For example, Region in detail cell 2
                    ' with header columns {1, 3, 5} reads column 5 (E). A missing cell leaves
                    ' worksheetCell as Nothing, which TryOrganizationValue accepts as a null
                    ' value.
                    row.Cells.TryGetValue(detailColumns(expressionColumns(fieldName)), worksheetCell)
                    If Not TryOrganizationValue(worksheetCell, sourceTable.Columns(fieldName).DataType, date1904, value) Then normalizable = False
                    values(fieldName) = value
                Next
                If Not normalizable Then
                    sheetExcluded += 1
                    previousNativeValues = Nothing
                    Continue For
                End If
                ' When no group fields are exported, every row gets the key "[]". Sort comparisons
                ' then run across the whole sheet as one group.
                Dim categoryValues = exportedFieldNames.Select(Function(name) values(name)).ToArray()
                Dim sheetCategory = OrganizationKey(categoryValues)
                If exportedFieldNames.Count > 0 Then
                    expectedCategories(sheetCategory) = categoryValues
                    IncrementCategory(sheetCounts, sheetCategory)
                    IncrementCategory(actualCounts, sheetCategory)
                    If Not categorySheets.ContainsKey(sheetCategory) Then categorySheets(sheetCategory) = New HashSet(Of String)(StringComparer.Ordinal)
                    categorySheets(sheetCategory).Add(sheet.Name)
                End If
                If directSortFields AndAlso nativeSortFields.Count > 0 Then
                    Dim keyValues = nativeSortFields.Select(Function(sortField) values(sortField.FieldName)).ToArray()
                    ' Rows are compared only with the previous row of the same category, so order
                    ' is checked within each contiguous group, and a category change starts a new
                    ' run. For example, with a descending key, 10 followed by 12 compares as −1,
                    ' flips to 1, and counts as a violation.
                    If previousNativeValues IsNot Nothing AndAlso String.Equals(previousNativeKey, sheetCategory, StringComparison.Ordinal) Then
                        sheetComparisons += 1
                        If CompareOrganizationKeys(previousNativeValues, keyValues, nativeSortFields, sourceTable) > 0 Then sheetAdjacentViolations += 1
                    End If
                    previousNativeValues = keyValues
                    previousNativeKey = sheetCategory
                End If
            Next
            sourceRows += sheetSourceRows
            excludedRows += sheetExcluded
            adjacentViolations += sheetAdjacentViolations
            ' A worksheet is complete when it has no unnormalizable rows. singleCategory is true
            ' only when exactly one group tuple appears on the sheet and nothing was excluded.
            actualSequence.Add(New With {.worksheet = sheet.Name, .complete = sheetExcluded = 0, .dataRows = sheetSourceRows, .unnormalizedRows = sheetExcluded, .headerRows = sheet.HeaderRows, .otherBandRows = sheet.OtherBandRows, .categories = sheetCounts.Select(Function(pair) New With {.values = expectedCategories(pair.Key), .rows = pair.Value}).ToArray(), .singleCategory = exportedFieldNames.Count > 0 AndAlso sheetCounts.Count = 1 AndAlso sheetExcluded = 0, .sort = New With {.verified = directSortFields AndAlso nativeSortFields.Count > 0 AndAlso sheetExcluded = 0 AndAlso sheetAdjacentViolations = 0, .comparisons = sheetComparisons, .violations = sheetAdjacentViolations}})
        Next
        ' The two category multisets must match exactly: the same keys with the same counts. This
        ' works only because OrganizationKey renders source values and parsed worksheet values in
        ' the same canonical form.
        Dim categoryCountsMatch As Boolean = expectedCounts.Count = actualCounts.Count AndAlso expectedCounts.All(Function(pair) actualCounts.ContainsKey(pair.Key) AndAlso actualCounts(pair.Key) = pair.Value)
        ' The scanned row count includes unnormalizable rows and must equal DefaultView.Count.
        ' When group fields are exported, the category counts must match as well.
        groupingVerified = groupingVerified AndAlso sourceRows = sourceTable.DefaultView.Count AndAlso (If(exportedFieldNames.Count = 0, True, categoryCountsMatch))
        Dim rowCountsVerified As Boolean = groupingVerified AndAlso excludedRows = 0
        Dim grouping = New With {.checked = groupingVerified AndAlso exportedFieldNames.Count > 0 AndAlso excludedRows = 0, .fields = exportedFieldNames, .unexportedFields = exportedGroupFields.Except(exportedFieldNames, StringComparer.Ordinal).ToArray(), .categories = expectedCounts.Select(Function(pair) New With {.values = expectedCategories(pair.Key), .rows = pair.Value}).ToArray(), .verified = If(Not groupingVerified OrElse excludedRows <> 0 OrElse exportedFieldNames.Count <= 0, False, categoryCountsMatch)}
        Dim categoriesSeparated As Boolean
        ' Categories count as separated only when each group tuple appears on exactly one
        ' worksheet, the counts are verified and no row was excluded.
        If groupingVerified AndAlso excludedRows = 0 AndAlso categorySheets.Count > 0 Then
            categoriesSeparated = categorySheets.All(Function(pair) pair.Value.Count = 1)
        Else
            categoriesSeparated = False
        End If
        Dim sortingVerified As Boolean = groupingVerified AndAlso excludedRows = 0 AndAlso directSortFields AndAlso nativeSortFields.Count > 0 AndAlso adjacentViolations = 0
        Return New With {.rowCountsVerified = rowCountsVerified, .expectedDataRows = sourceTable.DefaultView.Count, .exportedDataRows = sourceRows, .grouping = grouping, .categoriesSeparatedByWorksheet = categoriesSeparated,
                .sorting = New With {.verified = sortingVerified, .fields = nativeSortFields.Select(Function(sortField) New With {.field = sortField.FieldName, .order = sortField.SortOrder.ToString()}).ToArray(), .violations = adjacentViolations, .culture = sourceTable.Locale.Name, .caseSensitive = sourceTable.CaseSensitive},
                .worksheets = actualSequence,
                .method = "Every populated exported detail row scanned using actual Excel column addresses and native table headers. Directly bound group-field tuples and counts are compared to every assigned source row; worksheet names are reported alongside actual category values for model review of the requested mapping. Native detail sort keys are compared within each contiguous observed group, using underlying dates/numbers and the source table's string culture/case settings. Calculated or nonexported keys are explicitly outside coverage. This is organization/count evidence, not full source-row equivalence or QuaneVo execution."}
    End Function

    ''' <summary>
    ''' Adds one to the key's count; a missing key starts at zero.
    ''' </summary>
    Private Shared Sub IncrementCategory(counts As Dictionary(Of String, Integer), key As String)
        counts(key) = (If(counts.ContainsKey(key), counts(key), 0)) + 1
    End Sub

    ''' <summary>
    ''' Builds a type-tagged canonical JSON key so equal values from different CLR types compare
    ''' equal. Double and Single use round-trip double text. Every other numeric type goes through
    ''' Decimal G29, so Integer 5 and Decimal 5.00 both become "n:5". Dates use ticks, booleans use
    ''' "b:True"/"b:False", and null becomes the bare string "null", which differs from "s:null".
    ''' </summary>
    Private Shared Function OrganizationKey(values As Object()) As String
        Return JsonSerializer.Serialize(values.Select(Function(value) If(value Is Nothing, "null", If(TypeOf value Is String, "s:" & CStr(value), If(TypeOf value Is DateTime, "d:" & CDate(value).Ticks.ToString(Globalization.CultureInfo.InvariantCulture), If(TypeOf value Is Boolean, "b:" & CBool(value).ToString(), If(TypeOf value Is Double OrElse TypeOf value Is Single, "n:" & Convert.ToDouble(value, Globalization.CultureInfo.InvariantCulture).ToString("R", Globalization.CultureInfo.InvariantCulture), "n:" & Convert.ToDecimal(value, Globalization.CultureInfo.InvariantCulture).ToString("G29", Globalization.CultureInfo.InvariantCulture))))))).ToArray())
    End Function

    ''' <summary>
    ''' Converts a worksheet cell into a value of the source column's type; False means the row
    ''' cannot be normalized. A missing cell or an empty "n" cell gives Nothing and True, and error
    ''' cells always fail. Each target type accepts only the cell kinds that can hold it.
    ''' </summary>
    Private Shared Function TryOrganizationValue(cell As WorksheetValue, kind As Type, date1904 As Boolean, ByRef value As Object) As Boolean
        value = Nothing
        If cell Is Nothing OrElse (cell.Value.Length = 0 AndAlso cell.Kind = "n") Then Return True
        If cell.Kind = "e" Then Return False
        If kind Is GetType(String) Then
            ' String columns accept only shared, formula-string or inline-string cells, so a
            ' number stored in a text column fails.
            If Not {"s", "str", "inlineStr"}.Contains(cell.Kind, StringComparer.Ordinal) Then Return False
            value = cell.Value
            Return True
        End If
        If kind Is GetType(Date) Then
            Dim serial As Double
            Dim textDate As Date
            ' A numeric cell is read as an OLE Automation date serial. The 1904 date system is
            ' shifted by 1462 days, so serial 0 in a 1904 workbook becomes 1462, which is 1
            ' January 1904. FromOADate throws ArgumentException for out-of-range serials, and that
            ' is turned into False.
            If cell.Kind = "n" AndAlso Double.TryParse(cell.Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, serial) AndAlso Net48.IsFinite(serial) Then
                Try
                    value = Date.FromOADate(serial + If(date1904, 1462, 0))
                    Return True
                Catch ex As ArgumentException
                    Return False
                End Try
            End If
            ' Cells of kind "d" hold date text, which is parsed with the invariant culture,
            ' keeping any offset or UTC marker through RoundtripKind.
            If cell.Kind = "d" AndAlso Date.TryParse(cell.Value, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind, textDate) Then
                value = textDate
                Return True
            End If
            Return False
        End If
        If kind Is GetType(Boolean) Then
            ' Only "b" cells with exactly "0" or "1" are accepted for Boolean columns.
            If cell.Kind <> "b" OrElse Not {"0", "1"}.Contains(cell.Value, StringComparer.Ordinal) Then Return False
            value = cell.Value = "1"
            Return True
        End If
        ' Every remaining type must come from an "n" cell. Double and Single columns get a finite
        ' Double. Integral and Decimal columns get a Decimal, so OrganizationKey renders both
        ' sides through the same Decimal path.
        If cell.Kind <> "n" Then Return False
        If kind Is GetType(Double) OrElse kind Is GetType(Single) Then
            Dim parsed As Double
            If Not Double.TryParse(cell.Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, parsed) OrElse Not Net48.IsFinite(parsed) Then Return False
            value = parsed
        Else
            Dim parsedDecimal As Decimal
            If Not Decimal.TryParse(cell.Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, parsedDecimal) Then Return False
            value = parsedDecimal
        End If
        Return True
    End Function

    ''' <summary>
    ''' Compares sort keys field by field, and the first non-zero difference decides. Nothing sorts
    ''' before any value. Strings use the source table's Locale, ignoring case unless CaseSensitive
    ''' is set. Other values use IComparable, which relies on both sides having the same CLR type
    ''' from TryOrganizationValue. Descending fields flip the sign, and the result is always −1, 0
    ''' or 1.
    ''' </summary>
    Private Shared Function CompareOrganizationKeys(left As Object(), right As Object(), fields As List(Of GroupField), source As DataTable) As Integer
        For index = 0 To fields.Count - 1
            Dim difference As Integer
            If left(index) Is Nothing OrElse right(index) Is Nothing Then
                difference = If(left(index) Is Nothing, If(right(index) Is Nothing, 0, -1), 1)
            ElseIf TypeOf left(index) Is String Then
                difference = source.Locale.CompareInfo.Compare(CStr(left(index)), CStr(right(index)), If(source.CaseSensitive, Globalization.CompareOptions.None, Globalization.CompareOptions.IgnoreCase))
            Else
                difference = CType(left(index), IComparable).CompareTo(right(index))
            End If
            If difference <> 0 Then Return If(fields(index).SortOrder = XRColumnSortOrder.Descending, -Math.Sign(difference), Math.Sign(difference))
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Exports with default PdfExportOptions, not the report's own PDF settings, then reopens the
    ''' bytes in a PdfViewer and returns all selectable text. A page count that differs from the
    ''' rendered report throws, so text is returned only for a document with matching page count.
    ''' Missing selection text returns "".
    ''' </summary>
    Friend Shared Function RenderedDocumentText(report As XtraReport) As String
        Using exported As New MemoryStream()
            report.PrintingSystem.ExportToPdf(exported, New PdfExportOptions())
            ' The export leaves the stream at its end, so it is rewound before the viewer reads
            ' it.
            exported.Position = 0
            Using viewer As New PdfViewer()
                viewer.LoadDocument(exported)
                If viewer.PageCount <> report.Pages.Count Then Throw New InvalidOperationException("Review text page count differs from the rendered document.")
                viewer.SelectAllText()
                Return If(viewer.GetSelectionContent().Text, "")
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Reads metadata from a temporary XtraReport's ExportOptions for each allowed name, in ordinal
    ''' order. A path that does not resolve yields writable = False and a null type instead of
    ''' throwing, and enumValues is empty for non-enum properties.
    ''' </summary>
    Friend Shared Function DescribeOptions() As Object()
        Using template As New XtraReport()
            Return AllowedOptions.OrderBy(Function(name) name, StringComparer.Ordinal).Select(Function(name) As Object
                                                                                                  Dim optionPath = name.Split("."c)
                                                                                                  Dim holder = TypeDescriptor.GetProperties(template.ExportOptions)(optionPath(0))?.GetValue(template.ExportOptions)
                                                                                                  Dim item = If(holder Is Nothing, Nothing, TypeDescriptor.GetProperties(holder)(optionPath(1)))
                                                                                                  Return New With {.name = name, .writable = item IsNot Nothing AndAlso Not item.IsReadOnly, .clrType = If(item Is Nothing, Nothing, item.PropertyType.Name), .enumValues = If(item IsNot Nothing AndAlso item.PropertyType.IsEnum, [Enum].GetNames(item.PropertyType), Array.Empty(Of String)())}
                                                                                              End Function).ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Applies name/value pairs to the report's ExportOptions through TypeDescriptor. Enum values
    ''' are parsed case-sensitively by member name, for example "Xlsx.ExportMode" = "SingleFile",
    ''' and other values use the property converter's invariant-string conversion. Items are applied
    ''' in order with no rollback, so an exception leaves earlier items already set.
    ''' </summary>
    Friend Shared Sub SetOptions(report As XtraReport, properties As IEnumerable(Of FinishedReportDesignerProperty))
        For Each item In properties
            If Not AllowedOptions.Contains(item.name) Then Throw New InvalidOperationException("Unsupported report export option.")
            Dim optionPath = item.name.Split("."c)
            Dim target = TypeDescriptor.GetProperties(report.ExportOptions)(optionPath(0))?.GetValue(report.ExportOptions)
            Dim name = TypeDescriptor.GetProperties(target)(optionPath(1))
            If target Is Nothing OrElse name Is Nothing OrElse name.IsReadOnly Then Throw New InvalidOperationException("The export option is unavailable in this native version.")
            Dim value = If(name.PropertyType.IsEnum, [Enum].Parse(name.PropertyType, item.value, False), name.Converter.ConvertFromInvariantString(item.value))
            name.SetValue(target, value)
        Next
    End Sub

    ''' <summary>
    ''' Produces one evidence object per distinct target name. A Nothing brief or a Nothing target
    ''' list gives an empty result, so brief is never dereferenced when it is Nothing inside the
    ''' loop. Any target other than "pdf" or "xlsx" throws.
    ''' </summary>
    Friend Shared Function Inspect(report As XtraReport, brief As FinishedReportDesignerBrief, cancellationToken As Threading.CancellationToken) As List(Of Object)
        Dim result As New List(Of Object)()
        For Each exportTarget In If(brief?.exportTargets, New List(Of String)()).Distinct(StringComparer.Ordinal)
            cancellationToken.ThrowIfCancellationRequested()
            Using exported As New MemoryStream()
                Select Case exportTarget
                    Case "pdf"
                        ' This path uses the report's own export settings. The text sample is
                        ' capped at 1200 characters, while TextLength reports the full extracted
                        ' length.
                        report.ExportToPdf(exported)
                        exported.Position = 0
                        Using viewer As New PdfViewer()
                            viewer.LoadDocument(exported)
                            If viewer.PageCount <> report.Pages.Count Then Throw New InvalidOperationException("The PDF export page count differs from the rendered report.")
                            viewer.SelectAllText()
                            Dim text As String = If(viewer.GetSelectionContent().Text, "")
                            result.Add(New With {.ExportTarget = "pdf", .Exported = True, .Bytes = exported.Length, .Pages = viewer.PageCount, .TextLength = text.Length,
                                        .TextSample = text.Substring(0, Math.Min(1200, text.Length)),
                                        .Evidence = "Actual PDF exported and reopened; page count and full-document text extraction checked. Clipping, visual hierarchy and repeated headings also require the geometry and representative-page review; extraction alone does not prove visual quality."})
                        End Using
                    Case "xlsx"
                        ' The same built document is exported twice without rebuilding. The
                        ' digests are always reported, but a difference throws only when the brief
                        ' requires stable repeated exports.
                        report.PrintingSystem.ExportToXlsx(exported, report.ExportOptions.Xlsx)
                        Dim firstDigest = WorkbookDigest(exported, cancellationToken), repeatedDigest As String
                        Using repeat As New MemoryStream()
                            report.PrintingSystem.ExportToXlsx(repeat, report.ExportOptions.Xlsx)
                            repeatedDigest = WorkbookDigest(repeat, cancellationToken)
                            If firstDigest <> repeatedDigest AndAlso brief.requireStableRepeatedExports Then Throw New InvalidOperationException("Repeated Excel export changed worksheet order, names, values, formulas, styles, or geometry in the same built document.")
                        End Using
                        ' WorkbookDigest leaves the stream position wherever reading ended, so it
                        ' is rewound. Both ZipArchive instances leave the stream open, which keeps
                        ' exported.Length readable for the result below.
                        exported.Position = 0
                        Using archive As New ZipArchive(exported, ZipArchiveMode.Read, True)
                            Dim workbook As XDocument
                            Using s As Stream = archive.GetEntry("xl/workbook.xml").Open() : workbook = XDocument.Load(s) : End Using
                            Dim relationships As XDocument
                            Using s As Stream = archive.GetEntry("xl/_rels/workbook.xml.rels").Open() : relationships = XDocument.Load(s) : End Using
                            Dim relationshipNamespace As XNamespace = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
                            ' Maps each relationship Id to its Target. Relative targets are
                            ' resolved under "xl/", and absolute ones lose their leading slash.
                            ' For example, "worksheets/sheet1.xml" becomes
                            ' "xl/worksheets/sheet1.xml" and "/xl/worksheets/sheet2.xml" becomes
                            ' "xl/worksheets/sheet2.xml". These keys must equal archive entry
                            ' names for the lookups below to succeed.
                            Dim relationshipTargets = relationships.Root.Elements().ToDictionary(Function(item) CStr(item.Attribute("Id")), Function(item) CStr(item.Attribute("Target")), StringComparer.Ordinal)
                            Dim sheetNames As New Dictionary(Of String, String)(StringComparer.Ordinal)
                            For Each sheet In workbook.Descendants(workbook.Root.Name.Namespace + "sheet")
                                Dim target = relationshipTargets(CStr(sheet.Attribute(relationshipNamespace + "id")))
                                sheetNames(If(target.StartsWith("/", StringComparison.Ordinal), target.TrimStart("/"c), "xl/" & target)) = CStr(sheet.Attribute("name"))
                            Next
                            Dim worksheetSummaries As New List(Of Object)()
                            Dim workbookRows As New List(Of WorksheetRow)()
                            Dim styleEvidence As Object = Nothing
                            ' Style evidence is only a sample of up to 40 custom number formats
                            ' and 60 cell formats; the full styles part is covered by the digest
                            ' comparison instead.
                            Dim stylesEntry = archive.GetEntry("xl/styles.xml")
                            If stylesEntry IsNot Nothing Then
                                Using s As Stream = stylesEntry.Open()
                                    Dim styles = XDocument.Load(s)
                                    Dim styleNamespace = styles.Root.Name.Namespace
                                    Dim formatNumbers = styles.Descendants(styleNamespace + "numFmt").Take(40).Select(Function(item) New With {.Id = CStr(item.Attribute("numFmtId")), .Code = CStr(item.Attribute("formatCode"))}).ToArray()
                                    Dim cellFormats = If(styles.Root.Element(styleNamespace + "cellXfs")?.Elements(styleNamespace + "xf"), Enumerable.Empty(Of XElement)()).Take(60).Select(Function(item, index) New With {.Index = index, .NumberFormatId = CStr(item.Attribute("numFmtId"))}).ToArray()
                                    styleEvidence = New With {.NumberFormats = formatNumbers, .CellFormats = cellFormats, .Coverage = "Up to 40 custom number formats and 60 cell styles; sample cells reference styleIndex. All styles participate in the local repeated-export comparison."}
                                End Using
                            End If
                            ' Each si item becomes the concatenation of all its t descendants, so
                            ' rich-text runs join into one string. List positions follow si order,
                            ' which is what shared-string indexes refer to.
                            Dim sharedStrings As New List(Of String)()
                            Dim sharedEntry = archive.GetEntry("xl/sharedStrings.xml")
                            If sharedEntry IsNot Nothing Then
                                Using s As Stream = sharedEntry.Open()
                                    Dim sharedDocument = XDocument.Load(s)
                                    Dim sharedNs As XNamespace = sharedDocument.Root.Name.Namespace
                                    sharedStrings.AddRange(sharedDocument.Root.Elements(sharedNs + "si").Select(Function(item) String.Concat(item.Descendants(sharedNs + "t").Select(Function(t) t.Value))))
                                End Using
                            End If
                            ' Worksheet parts are selected by path prefix and visited in archive
                            ' order. Each part's display name comes from sheetNames, and a part
                            ' missing from the workbook relationships throws on that lookup.
                            For Each entry In archive.Entries.Where(Function(item) item.FullName.StartsWith("xl/worksheets/sheet", StringComparison.Ordinal) AndAlso item.FullName.EndsWith(".xml", StringComparison.Ordinal))
                                cancellationToken.ThrowIfCancellationRequested()
                                Dim worksheetDocument As XDocument
                                Using s As Stream = entry.Open() : worksheetDocument = XDocument.Load(s) : End Using
                                Dim sheetNs As XNamespace = worksheetDocument.Root.Name.Namespace
                                Dim rowElements = worksheetDocument.Descendants(sheetNs + "row").ToList()
                                Dim cells = worksheetDocument.Descendants(sheetNs + "c").ToList()
                                ' Rows from every sheet are appended to one list. DetailWorksheets
                                ' later regroups them by sheet name.
                                For Each row In rowElements
                                    workbookRows.Add(ReadWorksheetRow(sheetNames(entry.FullName), row, sheetNs, sharedStrings))
                                Next
                                ' A numeric cell has no t or t = "n" and a cached v. Text cells
                                ' need v or inline is content. OtherCells is whatever none of
                                ' these counts claims, such as a formula cell with no cached
                                ' value.
                                Dim numericValues = cells.Where(Function(cell) (cell.Attribute("t") Is Nothing OrElse CStr(cell.Attribute("t")) = "n") AndAlso cell.Element(sheetNs + "v") IsNot Nothing).Count()
                                Dim textValues = cells.Where(Function(cell) {"s", "str", "inlineStr"}.Contains(CStr(cell.Attribute("t"))) AndAlso (cell.Element(sheetNs + "v") IsNot Nothing OrElse cell.Element(sheetNs + "is") IsNot Nothing)).Count()
                                Dim booleanValues = cells.Where(Function(cell) CStr(cell.Attribute("t")) = "b" AndAlso cell.Element(sheetNs + "v") IsNot Nothing).Count()
                                Dim dateValues = cells.Where(Function(cell) CStr(cell.Attribute("t")) = "d" AndAlso cell.Element(sheetNs + "v") IsNot Nothing).Count()
                                Dim errorValues = cells.Where(Function(cell) CStr(cell.Attribute("t")) = "e" AndAlso cell.Element(sheetNs + "v") IsNot Nothing).Count()
                                Dim emptyCells = cells.Where(Function(cell) cell.Element(sheetNs + "v") Is Nothing AndAlso cell.Element(sheetNs + "is") Is Nothing AndAlso cell.Element(sheetNs + "f") Is Nothing).Count()
                                Dim mergedRanges = worksheetDocument.Descendants(sheetNs + "mergeCell").Select(Function(item) CStr(item.Attribute("ref"))).ToArray()
                                ' Only explicit row heights strictly between 0 and 4 count as
                                ' short; Number returns 0 for a missing ht, so rows without one
                                ' are never listed. Narrow columns likewise need a width strictly
                                ' between 0 and 1.
                                Dim shortRows = rowElements.Where(Function(row) Number(row.Attribute("ht")) > 0 AndAlso Number(row.Attribute("ht")) < 4).Select(Function(row) CStr(row.Attribute("r"))).ToArray()
                                ' A row counts as empty when no cell has a v or is element, so
                                ' rows holding only formulas without cached values are listed too.
                                Dim emptyRows = rowElements.Where(Function(row) Not row.Elements(sheetNs + "c").Any(Function(cell) cell.Element(sheetNs + "v") IsNot Nothing OrElse cell.Element(sheetNs + "is") IsNot Nothing)).Select(Function(row) CStr(row.Attribute("r"))).ToArray()
                                Dim columns = worksheetDocument.Descendants(sheetNs + "col").ToList()
                                Dim narrow = columns.Where(Function(col) Number(col.Attribute("width")) > 0 AndAlso Number(col.Attribute("width")) < 1).Select(Function(col) New With {.Min = CStr(col.Attribute("min")), .Max = CStr(col.Attribute("max")), .Width = Number(col.Attribute("width"))}).ToArray()
                                worksheetSummaries.Add(New With {.Name = sheetNames(entry.FullName), .Path = entry.FullName, .Dimension = CStr(worksheetDocument.Root.Element(sheetNs + "dimension")?.Attribute("ref")),
                                    .PreviewRows = rowElements.Take(3).Select(Function(row) row.Elements(sheetNs + "c").Select(Function(cell) New With {.Address = CStr(cell.Attribute("r")), .Kind = CStr(cell.Attribute("t")), .Style = CStr(cell.Attribute("s")), .Value = CellValue(cell, sheetNs, sharedStrings)}).ToArray()).ToArray(),
                                    .Rows = rowElements.Count, .Cells = cells.Count, .NumericCells = numericValues, .TextCells = textValues, .BooleanCells = booleanValues, .DateCells = dateValues, .ErrorCells = errorValues, .EmptyCells = emptyCells,
                                    .OtherCells = cells.Count - numericValues - textValues - booleanValues - dateValues - errorValues - emptyCells,
                                    .FormulaCells = cells.Where(Function(cell) cell.Element(sheetNs + "f") IsNot Nothing).Count(),
                                    .TotalMergedRanges = mergedRanges.Length, .MergedRanges = mergedRanges.Take(100).ToArray(),
                                    .TotalShortRows = shortRows.Length, .ShortRows = shortRows.Take(100).ToArray(),
                                    .TotalEmptyRows = emptyRows.Length, .EmptyRows = emptyRows.Take(100).ToArray(),
                                    .TotalNarrowColumns = narrow.Length, .NarrowColumns = narrow.Take(100).ToArray()})
                            Next
                            If worksheetSummaries.Count = 0 Then Throw New InvalidOperationException("The XLSX export contains no worksheets.")
                            ' The number of worksheet parts must equal the number of sheets
                            ' declared in the workbook, and sheet names must be unique ignoring
                            ' case.
                            If worksheetSummaries.Count <> sheetNames.Count OrElse sheetNames.Values.Distinct(StringComparer.OrdinalIgnoreCase).Count() <> worksheetSummaries.Count Then Throw New InvalidOperationException("The XLSX export has inconsistent or duplicate worksheet names.")
                            ' detailSheets is Nothing for unsupported layouts; both evidence
                            ' builders below check for that before reading any sheet.
                            Dim detailSheets = DetailWorksheets(report, workbookRows, cancellationToken)
                            result.Add(New With {.ExportTarget = "xlsx", .Exported = True, .Bytes = exported.Length,
                              .Worksheets = worksheetSummaries, .ExportedWorksheetNames = sheetNames.Values.ToArray(), .ExportedWorksheets = worksheetSummaries.Count,
                              .Mode = report.ExportOptions.Xlsx.ExportMode.ToString(), .Pages = report.ExportOptions.Xlsx.PageRange, .TextMode = report.ExportOptions.Xlsx.TextExportMode.ToString(), .Styles = styleEvidence,
                              .RowGroups = DirectRowEvidence(report, detailSheets),
                              .RowOrganization = RowOrganizationEvidence(report, detailSheets, {"1", "true"}.Contains(CStr(workbook.Root.Element(workbook.Root.Name.Namespace + "workbookPr")?.Attribute("date1904")), StringComparer.Ordinal), cancellationToken),
                              .RepeatedExportStability = New With {.Stable = firstDigest = repeatedDigest, .Required = brief.requireStableRepeatedExports, .WorkbooksCompared = 2, .LocalComparison = True, .FirstSHA256 = firstDigest, .SecondSHA256 = repeatedDigest, .Evidence = "All worksheets, resolved cell values, formulas, styles, names/order and geometry compared locally across two exports without rebuilding. Repeat stability does not prove source-row equivalence or business grouping."},
                              .Evidence = "Actual WYSIWYG workbook reopened and worksheet names/counts, cell types, row/column dimensions and merges inspected. Compare the actual sheet names, order, count and content with the user's requested grouping/naming. Small or empty rows, narrow columns and merges are diagnostic candidates, not automatic failures. Numeric cell counts do not prove that every requested measure exported numerically."})
                        End Using
                    Case Else
                        Throw New InvalidOperationException("The design brief exportTargets must contain pdf or xlsx.")
                End Select
            End Using
        Next
        Return result
    End Function

    ''' <summary>
    ''' Preview values are truncated to 120 characters, with a marker appended.
    ''' </summary>
    Private Shared Function CellValue(cell As XElement, ns As XNamespace, sharedText As List(Of String)) As String
        Dim value As String = ResolvedCellValue(cell, ns, sharedText)
        Return If(value.Length <= 120, value, value.Substring(0, 120) & " [sample truncated]")
    End Function

    ''' <summary>
    ''' Prefers the v element's text and otherwise concatenates t descendants, which covers inline
    ''' strings; with neither it returns "". For t = "s", an in-range index is replaced by the
    ''' shared text, and an out-of-range index is left as the raw index text.
    ''' </summary>
    Private Shared Function ResolvedCellValue(cell As XElement, ns As XNamespace, sharedText As List(Of String)) As String
        Dim value As String = If(cell.Element(ns + "v")?.Value, String.Concat(cell.Descendants(ns + "t").Select(Function(item) item.Value)))
        Dim sharedIndex As Integer
        If CStr(cell.Attribute("t")) = "s" AndAlso Integer.TryParse(value, sharedIndex) AndAlso sharedIndex >= 0 AndAlso sharedIndex < sharedText.Count Then value = sharedText(sharedIndex)
        Return value
    End Function

    ''' <summary>
    ''' Compares every bound source row with the classified detail rows as a multiset of normalized
    ''' field tuples. This is stricter than RowOrganizationEvidence: every detail cell must be a
    ''' direct field binding, and no other table may carry bindings. It also checks sheet names
    ''' against a single group field when exactly one exists.
    ''' </summary>
    Private Shared Function DirectRowEvidence(report As XtraReport, sheets As List(Of DetailWorksheet)) As Object
        Dim detailTables = AllControls(report).OfType(Of XRTable)().Where(
            Function(item) TypeOf item.Parent Is DetailBand).ToList()
        If detailTables.Count <> 1 OrElse detailTables(0).Rows.Count <> 1 OrElse TypeOf detailTables(0).Parent.Parent Is DetailReportBand OrElse Not String.IsNullOrWhiteSpace(report.FilterString) Then Return New With {.Verified = False, .Coverage = "Local source comparison covers only one directly bound detail table with no report/source filter, script-modified values, or calculated expressions. Other shapes require their declared verification; repeat stability alone does not prove source completeness."}
        Dim detailTable = detailTables(0)
        If sheets Is Nothing OrElse sheets.Any(Function(sheet) Not sheet.Complete) Then Return New With {.Verified = False, .Status = "unsupported", .Coverage = "Native detail rows could not be identified on every worksheet; source completeness is unverified."}
        ' Any other table with expression or data bindings could produce values this comparison
        ' cannot predict, so the result is unverified.
        If AllControls(report).OfType(Of XRTable)().Any(Function(item) item IsNot detailTable AndAlso item.Rows.Cast(Of XRTableRow)().SelectMany(Function(row) row.Cells.Cast(Of XRTableCell)()).Any(Function(cell) cell.ExpressionBindings.Count > 0 OrElse cell.DataBindings.Count > 0)) Then Return New With {.Verified = False, .Coverage = "Local source comparison covers only one directly bound detail table with no report/source filter, script-modified values, or calculated expressions. Other shapes require their declared verification; repeat stability alone does not prove source completeness."}
        Dim sourceTable = ResolveBoundTable(DataSourceFor(detailTable, report), DataMemberFor(detailTable, report))
        If sourceTable Is Nothing OrElse Not String.IsNullOrWhiteSpace(sourceTable.DefaultView.RowFilter) Then Return New With {.Verified = False, .Coverage = "Local source comparison covers only one directly bound detail table with no report/source filter, script-modified values, or calculated expressions. Other shapes require their declared verification; repeat stability alone does not prove source completeness."}
        Dim columns As New List(Of DataColumn)()
        For Each cell As XRTableCell In detailTable.Rows(0).Cells
            Dim bindings = cell.ExpressionBindings.Cast(Of ExpressionBinding)().
                Where(Function(item) item.PropertyName = "Text" AndAlso item.EventName = "BeforePrint").ToArray()
            ' A single calculated or multi-binding detail cell makes the result unverified. The
            ' columns list follows detail-cell order, so index i lines up with sheet.Columns(i).
            Dim fieldOperand = TryCast(If(bindings.Length <> 1, Nothing, CriteriaOperator.Parse(bindings(0).Expression)), OperandProperty)
            If fieldOperand Is Nothing OrElse Not sourceTable.Columns.Contains(fieldOperand.PropertyName) Then Return New With {.Verified = False, .Coverage = "Local source comparison covers only one directly bound detail table with no report/source filter, script-modified values, or calculated expressions. Other shapes require their declared verification; repeat stability alone does not prove source completeness."}
            columns.Add(sourceTable.Columns(fieldOperand.PropertyName))
        Next
        ' Unlike the organization check, Date columns are not supported here.
        Dim supported = {GetType(String), GetType(Boolean), GetType(Byte), GetType(Short), GetType(Integer), GetType(Long),
                         GetType(Single), GetType(Double), GetType(Decimal)}
        If columns.Count = 0 OrElse columns.Any(Function(column) Not supported.Contains(column.DataType)) Then Return New With {.Verified = False, .Coverage = "Local source comparison covers only one directly bound detail table with no report/source filter, script-modified values, or calculated expressions. Other shapes require their declared verification; repeat stability alone does not prove source completeness."}
        ' Builds the expected multiset, skipping deleted rows. Nulls become "" and booleans become
        ' "1"/"0". Passing Nothing as types applies the source-side precision check. For example,
        ' a Long of 1234567890123456789 does not survive the 15-significant-digit round trip, so
        ' NormalizedRow returns Nothing and verification stops.
        Dim expected As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        For Each sourceRow As DataRow In sourceTable.Rows
            If sourceRow.RowState = DataRowState.Deleted Then Continue For
            Dim key = NormalizedRow(columns.Select(Function(column) If(sourceRow.IsNull(column), "", If(column.DataType Is GetType(Boolean), If(CBool(sourceRow(column)), "1", "0"), Convert.ToString(sourceRow(column), Globalization.CultureInfo.InvariantCulture)))).ToArray(), columns, Nothing)
            If key Is Nothing Then Return New With {.Verified = False, .Coverage = "A source numeric value exceeds the supported Excel precision/range. Full source fidelity remains unverified; no values were rounded or altered."}
            expected(key) = If(expected.ContainsKey(key), expected(key), 0) + 1
        Next
        Dim expectedRowCount = expected.Values.Sum()
        ' If an excluded header or other-band row normalizes to an expected source tuple, the
        ' classification may have dropped real data, so the result is reported as ambiguous.
        For Each sheet In sheets
            For Each row In sheet.ExcludedRows
                Dim values = ProjectedValues(row, sheet.Columns)
                Dim key = NormalizedRow(values, columns, ProjectedTypes(row, sheet.Columns))
                If key IsNot Nothing AndAlso expected.ContainsKey(key) Then Return New With {.Verified = False, .Status = "unsupported", .Coverage = "An excluded native header/non-detail row also matches a source record. The classification is ambiguous; source completeness remains unverified."}
            Next
        Next
        ' Serializes every row of every other table, deduplicated. Only rows with as many cells as
        ' bound columns are normalized, and a source tuple equal to a heading makes the result
        ' unverified.
        Dim headingRows As HashSet(Of String) = AllControls(report).OfType(Of XRTable)().Where(Function(item) item IsNot detailTable).
            SelectMany(Function(item) item.Rows.Cast(Of XRTableRow)()).
            Select(Function(row) JsonSerializer.Serialize(row.Cells.Cast(Of XRTableCell)().Select(Function(item) item.Text).ToArray())).ToHashSet(StringComparer.Ordinal)
        For Each headingText In headingRows
            Dim headingValues = JsonSerializer.Deserialize(Of String())(headingText)
            If headingValues.Length <> columns.Count Then Continue For
            Dim headingKey = NormalizedRow(headingValues, columns, Nothing)
            If headingKey IsNot Nothing AndAlso expected.ContainsKey(headingKey) Then Return New With {.Verified = False, .Coverage = "A source row equals the native heading text; the local comparison cannot distinguish it reliably. Source completeness remains unverified."}
        Next
        Dim mappedRows = 0, excludedTotal = 0
        Dim countByGroup As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        ' Group membership is checked only when exactly one group field exists across all group
        ' headers and it is a detail column. The sheet names must then equal the set of distinct
        ' group values, with null as "". For example, values {East, West} with sheets "East" and
        ' "West" pass, and an extra sheet "Summary" fails.
        Dim boundGroups = AllBands(report).OfType(Of GroupHeaderBand)().SelectMany(Function(band) band.GroupFields.Cast(Of GroupField)()).ToArray()
        Dim groupIndex = If(boundGroups.Length = 1, columns.FindIndex(Function(column) column.ColumnName = boundGroups(0).FieldName), -1)
        Dim assignedGroupValues As New HashSet(Of String)(StringComparer.Ordinal)
        If groupIndex >= 0 Then
            For Each sourceRow As DataRow In sourceTable.Rows
                If sourceRow.RowState <> DataRowState.Deleted Then assignedGroupValues.Add(If(sourceRow.IsNull(columns(groupIndex)), "", Convert.ToString(sourceRow(columns(groupIndex)), Globalization.CultureInfo.InvariantCulture)))
            Next
        End If
        Dim groupCoverageVerified As Boolean = groupIndex >= 0 AndAlso assignedGroupValues.SetEquals(sheets.Select(Function(sheet) sheet.Name))
        Dim mappedGroupViolations As Integer = 0
        For Each sheet In sheets
            For Each row In sheet.Rows
                Dim values = ProjectedValues(row, sheet.Columns)
                ' A row with populated text outside the header columns gets no key and is counted
                ' as excluded.
                Dim key = If(row.Cells.Any(Function(cell) Not sheet.Columns.Contains(cell.Key) AndAlso cell.Value.Value.Length > 0), Nothing, NormalizedRow(values, columns, ProjectedTypes(row, sheet.Columns)))
                ' Each match consumes one expected occurrence, so duplicates are respected. Two
                ' identical source rows need two identical exported rows, and a third identical
                ' exported row is counted as excluded.
                If key IsNot Nothing AndAlso expected.ContainsKey(key) AndAlso expected(key) > 0 Then
                    expected(key) -= 1
                    mappedRows += 1
                    countByGroup(sheet.Name) = If(countByGroup.ContainsKey(sheet.Name), countByGroup(sheet.Name), 0) + 1
                    If groupCoverageVerified Then
                        Dim groupColumns = New List(Of DataColumn) From {columns(groupIndex)}
                        ' The row's group value and the sheet name are normalized as the same
                        ' column type before comparing. For an integral group column, "7" on a
                        ' sheet named "7.0" therefore does not count as a violation.
                        If NormalizedRow({values(groupIndex)}, groupColumns, Nothing) <> NormalizedRow({sheet.Name}, groupColumns, Nothing) Then mappedGroupViolations += 1
                    End If
                Else
                    excludedTotal += 1
                End If
            Next
        Next
        ' Verified needs every expected row mapped, no unmapped detail rows and no group
        ' violations. Status repeats the same condition as text.
        Dim rowCountsVerified As Boolean = mappedRows = expectedRowCount AndAlso excludedTotal = 0 AndAlso mappedGroupViolations = 0
        Return New With {.Verified = rowCountsVerified, .ExpectedRows = expectedRowCount, .ExportedRows = mappedRows, .Difference = expectedRowCount - mappedRows, .Status = If(mappedRows = expectedRowCount AndAlso excludedTotal = 0 AndAlso mappedGroupViolations = 0, "verified", "mismatch"), .ExcludedRows = excludedTotal, .CountsByGroup = countByGroup, .Fields = columns.Select(Function(column) column.ColumnName).ToArray(), .HeaderRows = sheets.Sum(Function(item) item.HeaderRows), .OtherBandRows = sheets.Sum(Function(item) item.OtherBandRows), .GroupingVerified = groupCoverageVerified, .GroupViolations = mappedGroupViolations, .Evidence = "Every directly bound source-row field tuple compared locally as a multiset using actual worksheet column addresses, including duplicates and numeric cell types. Headers identified by native table text anywhere in the sheet. Other populated rows excluded only up to the matching non-detail row counts in the already-built native document. Fractional numeric fields use equivalent IEEE double representations; decimal/integral sources beyond Excel's 15 significant digits remain unverified. Integral identifiers are compared exactly. Literal single-group sheet names also receive row-membership checks. Ambiguous/unsupported layouts remain unverified; other naming/sorting rules and filters/calculations remain model-reviewed."}
    End Function

    ''' <summary>
    ''' Builds a canonical JSON key for one row. Source and heading rows pass types = Nothing, which
    ''' adds a 15-significant-digit round-trip check for integral and Decimal fields. Worksheet rows
    ''' pass cell kinds instead, and any non-empty numeric field must then come from an "n" cell.
    ''' Any failure returns Nothing, meaning the row cannot be compared.
    ''' </summary>
    Private Shared Function NormalizedRow(values As String(), fields As List(Of DataColumn), types As String()) As String
        Dim result As New List(Of String)()
        For index = 0 To fields.Count - 1
            Dim text = values(index) : Dim kind = fields(index).DataType
            If kind Is GetType(Boolean) Then
                Dim value As Boolean
                ' "True"/"False" parse to "1"/"0", and text that is not a boolean is kept
                ' unchanged. Source booleans already arrive as "1"/"0", so both sides meet in that
                ' form.
                result.Add(If(Boolean.TryParse(text, value), If(value, "1", "0"), text))
            ElseIf kind Is GetType(String) OrElse text.Length = 0 Then
                result.Add(text)
            Else
                If types IsNot Nothing AndAlso types(index) <> "n" Then Return Nothing
                Dim parsed As Double : If Not Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, parsed) OrElse Not Net48.IsFinite(parsed) Then Return Nothing
                ' Integral and Decimal fields must also parse as Decimal. Integral fields are
                ' keyed by Decimal G29 text, so "5", "5.0" and "5E0" all become "5". Decimal
                ' fields pass the same check but fall through to the double round-trip text below.
                If kind Is GetType(Decimal) OrElse kind IsNot GetType(Double) AndAlso kind IsNot GetType(Single) Then
                    Dim decimalValue As Decimal, roundTripValue As Decimal
                    If Not Decimal.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, decimalValue) OrElse (types Is Nothing AndAlso (Not Decimal.TryParse(parsed.ToString("G15", Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, roundTripValue) OrElse Decimal.Compare(decimalValue, roundTripValue) <> 0)) Then Return Nothing
                    If kind IsNot GetType(Decimal) Then
                        result.Add(decimalValue.ToString("G29", Globalization.CultureInfo.InvariantCulture)) : Continue For
                    End If
                End If
                ' On the source side, Single values are reparsed as Single before widening, so the
                ' key carries the single-precision value rather than a double parse of the same
                ' text.
                If kind Is GetType(Single) AndAlso types Is Nothing Then parsed = Single.Parse(text, Globalization.CultureInfo.InvariantCulture)
                result.Add(parsed.ToString("R", Globalization.CultureInfo.InvariantCulture))
            End If
        Next
        Return JsonSerializer.Serialize(result)
    End Function

    ''' <summary>
    ''' Rewinds the stream and hashes the workbook, its relationships, styles, worksheet and theme
    ''' XML parts in ordinal path order, each written as path, newline, XML, newline. Shared-string
    ''' cells are inlined with their text and raw si markup, so two exports that order shared
    ''' strings differently give the same digest. An invalid shared-string index throws. The digest
    ''' comes from Net48.HashData and is hex-encoded by Net48.ToHexString.
    ''' </summary>
    Friend Shared Function WorkbookDigest(workbookStream As Stream, cancellationToken As Threading.CancellationToken) As String
        workbookStream.Position = 0
        Using archive As New ZipArchive(workbookStream, ZipArchiveMode.Read, True)
            Dim material As New StringBuilder()
            Dim sharedText As New List(Of String)()
            Dim sharedXml As New List(Of String)()
            Dim sharedEntry = archive.GetEntry("xl/sharedStrings.xml")
            If sharedEntry IsNot Nothing Then
                Using s As Stream = sharedEntry.Open()
                    Dim sharedDocument = XDocument.Load(s)
                    Dim sharedNs As XNamespace = sharedDocument.Root.Name.Namespace
                    sharedText.AddRange(sharedDocument.Root.Elements(sharedNs + "si").Select(Function(item) String.Concat(item.Descendants(sharedNs + "t").Select(Function(t) t.Value))))
                    sharedXml.AddRange(sharedDocument.Root.Elements(sharedNs + "si").Select(Function(item) item.ToString(SaveOptions.DisableFormatting)))
                End Using
            End If
            For Each entry In archive.Entries.Where(Function(item) item.FullName = "xl/workbook.xml" OrElse item.FullName = "xl/_rels/workbook.xml.rels" OrElse item.FullName = "xl/styles.xml" OrElse ((item.FullName.StartsWith("xl/worksheets/", StringComparison.Ordinal) OrElse item.FullName.StartsWith("xl/theme/", StringComparison.Ordinal)) AndAlso item.FullName.EndsWith(".xml", StringComparison.Ordinal))).OrderBy(Function(item) item.FullName, StringComparer.Ordinal)
                cancellationToken.ThrowIfCancellationRequested()
                Using s As Stream = entry.Open()
                    Dim entryDocument = XDocument.Load(s)
                    Dim currentNs = entryDocument.Root.Name.Namespace
                    ' The calcPr element is removed before hashing, so calculation settings never
                    ' affect the digest.
                    If entry.FullName = "xl/workbook.xml" Then entryDocument.Descendants(currentNs + "calcPr").Remove()
                    For Each cell As XElement In entryDocument.Descendants(currentNs + "c").Where(Function(item) CStr(item.Attribute("t")) = "s")
                        Dim sharedIndex As Integer
                        If Not Integer.TryParse(cell.Element(currentNs + "v")?.Value, sharedIndex) OrElse sharedIndex < 0 OrElse sharedIndex >= sharedText.Count Then Throw New InvalidOperationException("The Excel export contains an invalid shared-string reference.")
                        ' Switching the type to "str" and storing the text makes the digest depend
                        ' on the string content instead of its index. The extra attribute keeps
                        ' formatting differences inside the si item visible to the hash.
                        cell.SetAttributeValue("t", "str")
                        cell.Element(currentNs + "v").Value = sharedText(sharedIndex)
                        cell.SetAttributeValue("sharedStringMarkup", sharedXml(sharedIndex))
                    Next
                    material.Append(entry.FullName).Append(vbLf).Append(entryDocument.ToString(SaveOptions.DisableFormatting)).Append(vbLf)
                End Using
            Next
            Return Net48.ToHexString(Net48.HashData(Encoding.UTF8.GetBytes(material.ToString())))
        End Using
    End Function

    ''' <summary>
    ''' Parses an attribute with the invariant culture. A missing or unparsable value returns 0,
    ''' which the "&gt; 0" filters in Inspect rely on to skip absent heights and widths.
    ''' </summary>
    Private Shared Function Number(xmlAttribute As XAttribute) As Double
        Dim result As Double
        Double.TryParse(CStr(xmlAttribute), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, result)
        Return result
    End Function

    ''' <summary>
    ''' Rows holds the detail rows and ExcludedRows holds header and other-band rows, both in
    ''' workbook order, so HeaderRows plus OtherBandRows equals ExcludedRows.Count. Complete becomes
    ''' False only when no header was found, and then Columns stays Nothing and both lists stay
    ''' empty.
    ''' </summary>
    Private NotInheritable Class DetailWorksheet
        Friend Name As String
        Friend Columns As Integer()
        Friend ReadOnly Rows As New List(Of WorksheetRow)()
        Friend ReadOnly ExcludedRows As New List(Of WorksheetRow)()
        Friend HeaderRows As Integer
        Friend OtherBandRows As Integer
        Friend Complete As Boolean = True
        Friend Coverage As String
    End Class
End Class
