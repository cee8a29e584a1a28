' Turns an uploaded CSV or XLSX byte payload into a ReportBuilderUploadedFileExtract, which holds
' a text rendering of each row and a list of candidate output aliases taken from column B of rows
' after row 1. TryExtract picks the path: XLSX when the extension is .xlsx or the bytes open as a
' zip containing xl/workbook.xml, and CSV when the extension is .csv or the media type is
' text/csv. The XLSX path reads the shared string table once and passes it to ReadWorksheetRows
' and ReadCellValue for each sheet part. The CSV path decodes UTF-8 text and splits it first into
' records and then into fields, honouring quotes. Both paths render rows through RenderCells and
' filter aliases through IsLikelyOutputAlias.
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Text.RegularExpressions

Friend NotInheritable Class ReportBuilderUploadedFileExtractionService

    ''' <summary>
    ''' One worksheet row after cell references have been mapped to column positions.
    ''' </summary>
    Private NotInheritable Class UploadedWorksheetRow

        Friend Property RowNumber As Integer

        ''' <summary>
        ''' Positional: index 0 is column A, and ReadWorksheetRows fills any gaps with empty
        ''' strings.
        ''' </summary>
        Friend Property Cells As List(Of String) = New List(Of String)()

    End Class

    ''' <summary>
    ''' Private constructor, so the class can only be used through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns Nothing for null or empty bytes, for an unrecognized type, and when the chosen
    ''' extractor fails. The XLSX test runs first, so a zip workbook that carries a .csv name is
    ''' still parsed as XLSX.
    ''' </summary>
    Friend Shared Function TryExtract(fileName As String, mediaType As String, bytes() As Byte) As ReportBuilderUploadedFileExtract
        If bytes Is Nothing OrElse bytes.Length = 0 Then
            Return Nothing
        End If

        ' A null file name gives an empty extension, which leaves the decision to content sniffing
        ' or the media type.
        Dim extension As String = Path.GetExtension(If(fileName, "")).Trim().ToLowerInvariant()
        If String.Equals(extension, ".xlsx", StringComparison.OrdinalIgnoreCase) OrElse LooksLikeXlsx(bytes) Then
            Return ExtractXlsx(fileName, mediaType, bytes)
        End If

        If String.Equals(extension, ".csv", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals((If(mediaType, "")).Trim(), "text/csv", StringComparison.OrdinalIgnoreCase) Then
            Return ExtractDelimitedText(fileName, mediaType, bytes, ","c, "csv")
        End If

        Return Nothing
    End Function

    Private Shared Function ExtractDelimitedText(fileName As String, mediaType As String, bytes() As Byte, delimiter As Char, kind As String) As ReportBuilderUploadedFileExtract
        ' Line endings are normalized to LF, so a lone CR also ends a record and
        ' SplitDelimitedRecords only has to watch for LF.
        Dim rawText As String = Encoding.UTF8.GetString(bytes).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
        Dim lines As List(Of String) = SplitDelimitedRecords(rawText)
        ' Text with no non-empty records has nothing to extract.
        If lines.Count = 0 Then
            Return Nothing
        End If

        Dim aliases As New List(Of String)()
        Dim renderedRows As New List(Of String)()
        Dim rowNumber As Integer = 0
        For Each line As String In lines
            rowNumber += 1
            Dim cells As List(Of String) = SplitDelimitedLine(line, delimiter)
            If cells.Count = 0 Then
                Continue For
            End If

            If cells.Count >= 2 Then
                Dim candidateAlias As String = cells(1).Trim()
                ' Row 1 is treated as a header and never yields an alias; from row 2 on, the
                ' second field is the candidate. For example, the record "7,Net Cost,x" on row 2
                ' adds "Net Cost".
                If rowNumber > 1 AndAlso IsLikelyOutputAlias(candidateAlias) Then
                    aliases.Add(candidateAlias)
                End If
            End If

            ' For example, the record "a,,b" on row 3 renders as "Row 3: A=a; C=b", because blank
            ' cells are omitted but the letters stay positional.
            renderedRows.Add(String.Format("Row {0}: {1}", rowNumber, RenderCells(cells)))
        Next

        Return New ReportBuilderUploadedFileExtract() With {
            .FileName = (If(fileName, "")).Trim(),
            .MediaType = (If(mediaType, "")).Trim(),
            .FileKind = kind,
            .ExtractedAtUtc = DateTime.UtcNow,
            .Summary = String.Format("{0} extract with {1} rendered row(s).", kind.ToUpperInvariant(), lines.Count),
            .TabularText = String.Join(vbCrLf, renderedRows),
            .ExpectedOutputAliases = aliases.Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        }
    End Function

    Private Shared Function ExtractXlsx(fileName As String, mediaType As String, bytes() As Byte) As ReportBuilderUploadedFileExtract
        Try
            ' Read-only stream over the caller's array; the archive is disposed before the stream.
            Using stream As New MemoryStream(bytes, False)
                Using archive As New ZipArchive(stream, ZipArchiveMode.Read, False)
                    Dim sharedStrings As List(Of String) = ReadSharedStrings(archive)
                    ' Only parts named xl/worksheets/sheetN.xml count, with backslashes
                    ' normalized. Ordinal name order puts sheet10 before sheet2, and output labels
                    ' are these part names, not workbook tab names.
                    Dim sheetEntries As List(Of ZipArchiveEntry) = archive.Entries _
                        .Where(Function(entry) Regex.IsMatch(entry.FullName.Replace("\"c, "/"c), "^xl/worksheets/sheet\d+\.xml$", RegexOptions.IgnoreCase)) _
                        .OrderBy(Function(entry) entry.FullName, StringComparer.OrdinalIgnoreCase) _
                        .ToList()
                    ' A zip with no sheet parts is treated as not extractable.
                    If sheetEntries.Count = 0 Then
                        Return Nothing
                    End If

                    Dim aliases As New List(Of String)()
                    Dim renderedLines As New List(Of String)()
                    For Each sheetEntry As ZipArchiveEntry In sheetEntries
                        Dim sheetName As String = Path.GetFileNameWithoutExtension(sheetEntry.FullName)
                        Dim rows As List(Of UploadedWorksheetRow) = ReadWorksheetRows(sheetEntry, sharedStrings)
                        renderedLines.Add(String.Format("{0}: {1} rendered row(s)", sheetName, rows.Count))

                        For Each row As UploadedWorksheetRow In rows
                            If row.Cells.Count >= 2 Then
                                Dim candidateAlias As String = row.Cells(1).Trim()
                                ' Same header rule as CSV but using the sheet's own row number, so
                                ' if the first stored row is r=3 it can already yield an alias.
                                If row.RowNumber > 1 AndAlso IsLikelyOutputAlias(candidateAlias) Then
                                    aliases.Add(candidateAlias)
                                End If
                            End If

                            renderedLines.Add(String.Format("{0} row {1}: {2}", sheetName, row.RowNumber, RenderCells(row.Cells)))
                        Next
                    Next

                    Return New ReportBuilderUploadedFileExtract() With {
                        .FileName = (If(fileName, "")).Trim(),
                        .MediaType = (If(mediaType, "")).Trim(),
                        .FileKind = "xlsx",
                        .ExtractedAtUtc = DateTime.UtcNow,
                        .Summary = String.Format("XLSX extract with {0} sheet(s) rendered.", sheetEntries.Count),
                        .TabularText = String.Join(vbCrLf, renderedLines),
                        .ExpectedOutputAliases = aliases.Distinct(StringComparer.OrdinalIgnoreCase).ToList()
                    }
                End Using
            End Using
        Catch
            ' Any failure, such as a corrupt zip or malformed XML, is reported as Nothing, the
            ' same as an unsupported file.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A two-byte prefix check rejects most non-zip data cheaply; a zip then counts as XLSX only if
    ''' it contains xl/workbook.xml.
    ''' </summary>
    Private Shared Function LooksLikeXlsx(bytes() As Byte) As Boolean
        Try
            If bytes Is Nothing OrElse bytes.Length < 4 OrElse bytes(0) <> 80 OrElse bytes(1) <> 75 Then
                Return False
            End If

            Using stream As New MemoryStream(bytes, False)
                Using archive As New ZipArchive(stream, ZipArchiveMode.Read, False)
                    Return archive.Entries.Any(Function(entry) String.Equals(entry.FullName.Replace("\"c, "/"c), "xl/workbook.xml", StringComparison.OrdinalIgnoreCase))
                End Using
            End Using
        Catch
            ' Opening bytes that are not a valid zip throws, which is reported as not XLSX.
            Return False
        End Try
    End Function

    Private Shared Function ReadSharedStrings(archive As ZipArchive) As List(Of String)
        Dim values As New List(Of String)()
        ' The lookup is by exact path; when the table is missing, shared-string cells fall back to
        ' showing their raw index text.
        Dim entry As ZipArchiveEntry = archive.GetEntry("xl/sharedStrings.xml")
        If entry Is Nothing Then
            Return values
        End If

        Dim document As XDocument = LoadXml(entry)
        If document Is Nothing Then
            Return values
        End If

        ' Elements are matched in the root's own namespace rather than a fixed one.
        Dim ns As XNamespace = document.Root.Name.Namespace
        For Each item As XElement In document.Descendants(ns + "si")
            ' Rich-text runs are concatenated, while text inside rPh phonetic runs is excluded.
            Dim value As String = String.Concat(item.Descendants(ns + "t").Where(Function(node) node.Parent.Name <> ns + "rPh").Select(Function(node) node.Value))
            ' Added even when empty, so list positions stay aligned with the indices that cells
            ' refer to.
            values.Add(value)
        Next

        Return values
    End Function

    Private Shared Function ReadWorksheetRows(entry As ZipArchiveEntry, sharedStrings As List(Of String)) As List(Of UploadedWorksheetRow)
        Dim rows As New List(Of UploadedWorksheetRow)()
        Dim document As XDocument = LoadXml(entry)
        If document Is Nothing Then
            Return rows
        End If

        Dim ns As XNamespace = document.Root.Name.Namespace
        For Each rowElement As XElement In document.Descendants(ns + "row")
            Dim rowNumber As Integer = 0
            ' A missing or non-numeric r attribute leaves 0, which triggers the fallback numbering
            ' below.
            Integer.TryParse(If(rowElement.Attribute("r")?.Value, ""), rowNumber)

            ' Keyed by 1-based column index; a repeated reference overwrites the earlier value.
            Dim values As New SortedDictionary(Of Integer, String)()
            For Each cell As XElement In rowElement.Elements(ns + "c")
                Dim columnIndex As Integer = ColumnReferenceToIndex(If(cell.Attribute("r")?.Value, ""))
                If columnIndex <= 0 Then
                    Continue For
                End If

                values(columnIndex) = ReadCellValue(cell, ns, sharedStrings)
            Next

            ' Rows with no usable cell references are dropped, and they do not advance the
            ' fallback numbering.
            If values.Count = 0 Then
                Continue For
            End If

            ' Width is capped at 12 columns, and anything further right is discarded. For example,
            ' cells at B and E give width 5 and the list ["", b, "", "", e].
            Dim width As Integer = Math.Min(Math.Max(values.Keys.Max(), 1), 12)
            Dim cells As New List(Of String)()
            For index As Integer = 1 To width
                Dim value As String = ""
                values.TryGetValue(index, value)
                cells.Add((If(value, "")).Trim())
            Next

            rows.Add(New UploadedWorksheetRow() With {
                .RowNumber = If(rowNumber > 0, rowNumber, rows.Count + 1),
                .Cells = cells
            })
        Next

        Return rows
    End Function

    ''' <summary>
    ''' Parse errors are not caught here; they propagate to the catch in ExtractXlsx.
    ''' </summary>
    Private Shared Function LoadXml(entry As ZipArchiveEntry) As XDocument
        Using stream As Stream = entry.Open()
            Return XDocument.Load(stream)
        End Using
    End Function

    ''' <summary>
    ''' Type s resolves through the shared string table, inlineStr concatenates its t nodes, and
    ''' every other type returns the raw v text.
    ''' </summary>
    Private Shared Function ReadCellValue(cell As XElement, ns As XNamespace, sharedStrings As List(Of String)) As String
        Dim cellType As String = (If(cell.Attribute("t")?.Value, "")).Trim()
        Dim valueText As String = If(cell.Element(ns + "v")?.Value, "")

        If String.Equals(cellType, "s", StringComparison.OrdinalIgnoreCase) Then
            Dim sharedStringIndex As Integer = -1
            ' A non-numeric or out-of-range index falls through and returns the raw v text.
            If Integer.TryParse(valueText, sharedStringIndex) AndAlso sharedStringIndex >= 0 AndAlso sharedStringIndex < sharedStrings.Count Then
                Return sharedStrings(sharedStringIndex)
            End If
        End If

        If String.Equals(cellType, "inlineStr", StringComparison.OrdinalIgnoreCase) Then
            Return String.Concat(cell.Descendants(ns + "t").Select(Function(node) node.Value))
        End If

        Return valueText
    End Function

    ''' <summary>
    ''' Leading letters are read as base 26 with A=1, so "AB7" gives 1*26+2 = 28; a reference with
    ''' no letters gives 0.
    ''' </summary>
    Private Shared Function ColumnReferenceToIndex(reference As String) As Integer
        Dim letters As String = Regex.Match(If(reference, ""), "^[A-Za-z]+").Value.ToUpperInvariant()
        Dim index As Integer = 0
        For Each letter As Char In letters
            index = (index * 26) + (AscW(letter) - AscW("A"c) + 1)
        Next

        Return index
    End Function

    Private Shared Function RenderCells(cells As List(Of String)) As String
        Dim columnNames As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        Dim parts As New List(Of String)()
        Dim width As Integer = Math.Min(If(cells?.Count, 0), 8)
        For index As Integer = 0 To width - 1
            Dim cellValue As String = (If(cells(index), "")).Trim()
            If String.IsNullOrWhiteSpace(cellValue) Then
                Continue For
            End If

            parts.Add(String.Format("{0}={1}", columnNames(index), cellValue))
        Next

        Return String.Join("; ", parts)
    End Function

    ''' <summary>
    ''' Quote-aware split in which quote characters are dropped and a doubled quote inside a quoted
    ''' field becomes one. For example, a,"b,""c""" gives [a] and [b,"c"].
    ''' </summary>
    Private Shared Function SplitDelimitedLine(line As String, delimiter As Char) As List(Of String)
        Dim values As New List(Of String)()
        Dim current As New StringBuilder()
        Dim insideQuotes As Boolean = False
        Dim index As Integer = 0

        While index < (If(line, "")).Length
            Dim ch As Char = line(index)
            If ch = """"c Then
                If insideQuotes AndAlso index + 1 < line.Length AndAlso line(index + 1) = """"c Then
                    current.Append(""""c)
                    index += 2
                    Continue While
                End If

                ' A quote toggles quoting wherever it appears, including in the middle of a field.
                insideQuotes = Not insideQuotes
            ElseIf ch = delimiter AndAlso Not insideQuotes Then
                values.Add(current.ToString())
                current.Clear()
            Else
                current.Append(ch)
            End If

            index += 1
        End While

        ' The last field is always added, so a trailing delimiter produces a trailing empty field
        ' and an empty line still yields one value.
        values.Add(current.ToString())
        Return values
    End Function

    ''' <summary>
    ''' Splits on LF only outside quotes, so quoted fields may span lines; quotes are kept for
    ''' SplitDelimitedLine, and a doubled quote toggles twice and leaves the state unchanged.
    ''' </summary>
    Private Shared Function SplitDelimitedRecords(text As String) As List(Of String)
        Dim records As New List(Of String)()
        Dim current As New StringBuilder()
        Dim insideQuotes As Boolean = False
        For Each ch As Char In text
            If ch = """"c Then
                insideQuotes = Not insideQuotes
            ElseIf ch = ControlChars.Lf AndAlso Not insideQuotes Then
                ' Empty records, such as blank lines, are skipped.
                If current.Length > 0 Then records.Add(current.ToString())
                current.Clear()
                Continue For
            End If
            current.Append(ch)
        Next
        If current.Length > 0 Then records.Add(current.ToString())
        Return records
    End Function

    ''' <summary>
    ''' Rejects blanks and values that start with the whole words alias, field, column or
    ''' "experience health field". Accepts a letter followed by 1 to 80 letters, digits, underscores
    ''' or spaces, so "Net Cost 2" passes while "Field Name" and "2 Cost" fail.
    ''' </summary>
    Private Shared Function IsLikelyOutputAlias(value As String) As Boolean
        Dim candidate As String = (If(value, "")).Trim()
        If String.IsNullOrWhiteSpace(candidate) Then
            Return False
        End If

        If Regex.IsMatch(candidate, "^(?:experience\s*health\s*field|alias|field|column)\b", RegexOptions.IgnoreCase) Then
            Return False
        End If

        Return Regex.IsMatch(candidate, "^[A-Za-z][A-Za-z0-9_ ]{1,80}$")
    End Function

End Class
