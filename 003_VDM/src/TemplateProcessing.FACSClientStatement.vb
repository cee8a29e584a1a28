' Reads a FACS client statement print file into a data table, using either the B or the C parsing
' helpers for every step. The three entry points differ only in the layout letter they pass to one
' shared reader. The reader splits the file into pages and walks each page's body rows, turning
' each row into an adjustment row, a coded note on the open transaction, a continuation line, or a
' new transaction row. Every row kind is built by one shared row helper, so client, page, sort
' order, statement type and the optional file columns are set the same way for all of them. The
' sort counter, the open transaction row and its note count reset at each page, so notes and
' continuations never carry across pages.
Option Compare Text

Partial Module TemplateProcessing

    ' FACS client statements: 66-line printer pages whose client number sits at column 80 of row
    ' 4 or 5 and whose body (rows 17 to 51) holds transactions, coded notes, adjustment totals and,
    ' on summary pages, four right-aligned amount columns. The B layout writes decimal amounts; the
    ' C layout may also write whole numbers with implied cents and continues a transaction's text
    ' on short lines. The original layout reads as B does.

    Private Function FACS_ClientStatement(m_MaxColLength As List(Of Integer), m_IncludeHeaders As Boolean, m_Location As String, m_Delimited As Boolean, m_Delimiter As String, m_StructuredTable As DataTable, m_AddFileName As Boolean, m_addImportDate As Boolean) As List(Of DataTable)
        ' Only the location and the two column flags are used; the structure table is built afresh
        ' by the reader, and the other parameters are ignored.
        Return ReadFACSStatement("B"c, m_Location, m_AddFileName, m_addImportDate)
    End Function

    Private Function FACS_ClientStatement_B(m_MaxColLength As List(Of Integer), m_IncludeHeaders As Boolean, m_Location As String, m_Delimited As Boolean, m_Delimiter As String, m_StructuredTable As DataTable, m_AddFileName As Boolean, m_addImportDate As Boolean) As List(Of DataTable)
        Return ReadFACSStatement("B"c, m_Location, m_AddFileName, m_addImportDate)
    End Function

    Private Function FACS_ClientStatement_C(m_MaxColLength As List(Of Integer), m_IncludeHeaders As Boolean, m_Location As String, m_Delimited As Boolean, m_Delimiter As String, m_StructuredTable As DataTable, m_AddFileName As Boolean, m_addImportDate As Boolean) As List(Of DataTable)
        Return ReadFACSStatement("C"c, m_Location, m_AddFileName, m_addImportDate)
    End Function

    ''' <summary>
    ''' One row per transaction, adjustment total or amount line, in page order. Returns the data
    ''' table first and the column name and datatype table second; a failure keeps the rows read so
    ''' far and is reported through DataFileToTableError and the log.
    ''' </summary>
    Private Function ReadFACSStatement(layout As Char, m_Location As String, m_AddFileName As Boolean, m_addImportDate As Boolean) As List(Of DataTable)
        ' Each tuple holds the column name, the .NET type for the data table and the SQL type for
        ' the structure table; list order fixes the column order of both tables.
        Dim columns As New List(Of Tuple(Of String, Type, String)) From {
            Tuple.Create("YourNum", GetType(String), "Varchar(20)"),
            Tuple.Create("Page", GetType(Integer), "Int"),
            Tuple.Create("SortNumber", GetType(Integer), "Int"),
            Tuple.Create("StatementType", GetType(String), "Varchar(50)"),
            Tuple.Create("AccountNumber", GetType(String), "Varchar(20)"),
            Tuple.Create("TransactionDate", GetType(DateTime), "DateTime"),
            Tuple.Create("Description", GetType(String), "Varchar(150)")}
        For amount = 1 To 4
            columns.Add(Tuple.Create("Amount" & amount, GetType(Decimal), "Decimal(18, 2)"))
        Next
        ' Five note slots of four columns each, 20 in all: the first slot has no suffix, so names
        ' run TransactionNote, TransactionNoteDescription and so on, then TransactionNote2 up to
        ' TransactionNote5Code.
        For slot = 1 To 5
            Dim suffix = If(slot = 1, "", slot.ToString())
            columns.Add(Tuple.Create("TransactionNote" & suffix, GetType(String), "Varchar(150)"))
            columns.Add(Tuple.Create("TransactionNote" & suffix & "Description", GetType(String), "Varchar(100)"))
            columns.Add(Tuple.Create("TransactionNote" & suffix & "Balance", GetType(Decimal), "Decimal(18, 2)"))
            columns.Add(Tuple.Create("TransactionNote" & suffix & "Code", GetType(String), "Varchar(3)"))
        Next
        columns.Add(Tuple.Create("AdjustmentType", GetType(String), "Varchar(50)"))
        columns.Add(Tuple.Create("AdjustmentAmount", GetType(Decimal), "Decimal(18, 2)"))

        Dim m_StructuredTable As New DataTable
        m_StructuredTable.Columns.Add("Column Name")
        m_StructuredTable.Columns.Add("Datatype")
        Dim m_NewDataTable As New DataTable
        For Each column In columns
            m_StructuredTable = AddRowToTable(m_StructuredTable, column.Item1, column.Item3)
            m_NewDataTable.Columns.Add(column.Item1, column.Item2)
        Next
        ' The optional columns go last and are not listed in the structure table.
        If m_AddFileName Then m_NewDataTable.Columns.Add("DBFFileName", GetType(String))
        If m_addImportDate Then m_NewDataTable.Columns.Add("DBFImportDate", GetType(Date))
        ' The amounts are added one after another, so Amount1 to Amount4 sit at ordinals
        ' firstAmount to firstAmount+3; with the seven columns before them, firstAmount is 7.
        Dim firstAmount = m_NewDataTable.Columns.IndexOf("Amount1")

        ' This holds the one-based line within the current page, not within the file, so the line
        ' number in an error message restarts on every page.
        Dim m_count As Integer = 0
        Try
            Dim lines = IO.File.ReadAllLines(m_Location)
            Dim pages = If(layout = "C"c, BuildFACSCPages(lines), BuildFACSBPages(lines))
            ' Only the finder for the chosen layout runs; the other variable stays Nothing and is
            ' never read.
            Dim amountLayoutB = If(layout = "C"c, Nothing, FindFACSBAmountColumns(pages))
            Dim amountLayoutC = If(layout = "C"c, FindFACSCAmountColumns(pages), Nothing)
            For pageIndex = 0 To pages.Count - 1
                Dim page = pages(pageIndex)
                Dim client = If(layout = "C"c, ReadFACSCClient(page), ReadFACSBClient(page))
                Dim sortNumber = 0
                Dim current As DataRow = Nothing
                Dim noteSlot = 0
                ' Rows 17 to 51 are zero-based page indexes. A shorter page stops at its last
                ' line, and a page of 17 or fewer lines yields no rows.
                For lineIndex = 17 To Math.Min(51, page.Lines.Count - 1)
                    m_count = lineIndex + 1
                    Dim line = page.Lines(lineIndex)
                    If String.IsNullOrWhiteSpace(line) Then Continue For
                    ' Adjustment lines are tested first, so a line that also carries amounts
                    ' becomes only an adjustment row.
                    If If(layout = "C"c, IsFACSCAdjustmentLine(line), IsFACSBAdjustmentLine(line)) Then
                        Dim adjustmentType As String = "", adjustment As Decimal
                        If layout = "C"c Then ReadFACSCAdjustment(line, adjustmentType, adjustment) Else ReadFACSBAdjustment(line, adjustmentType, adjustment)
                        sortNumber += 1
                        current = NewFACSRow(m_NewDataTable, client, pageIndex + 1, sortNumber, page.Type, m_Location, m_AddFileName, m_addImportDate)
                        current("AdjustmentType") = adjustmentType
                        current("AdjustmentAmount") = adjustment
                        ' Clearing the open row stops later notes and continuation text from
                        ' attaching to the transaction above the adjustment.
                        current = Nothing
                        Continue For
                    End If
                    ' Coded notes attach only to an open transaction and fill slots 1 to 5 in
                    ' order. A sixth note line fails the slot test and falls through to amount
                    ' parsing.
                    If current IsNot Nothing AndAlso noteSlot < 5 AndAlso If(layout = "C"c, TrySetFACSCCodedNote(current, noteSlot + 1, line), TrySetFACSBCodedNote(current, noteSlot + 1, line)) Then
                        noteSlot += 1
                        Continue For
                    End If
                    Dim amounts = If(layout = "C"c, FACSCAmountMatches(line), FACSBAmountMatches(line))
                    If amounts.Count = 0 Then
                        ' A short text line under a dated C transaction continues its text.
                        If layout = "C"c AndAlso current IsNot Nothing AndAlso Not current.IsNull("TransactionDate") AndAlso line.Length < 52 AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(line, "\A\s*\d{6}(?:\s|\z)") Then AppendFACSCContinuation(m_NewDataTable, line, client, pageIndex + 1, sortNumber)
                        Continue For
                    End If
                    sortNumber += 1
                    ' A new transaction row gets its own five note slots.
                    noteSlot = 0
                    current = NewFACSRow(m_NewDataTable, client, pageIndex + 1, sortNumber, page.Type, m_Location, m_AddFileName, m_addImportDate)
                    ' The account number is optional: six digits at the start of the line, ending
                    ' at whitespace or the end of the line. For "  123456 PAYMENT",
                    ' descriptionStart becomes 9: two spaces, six digits and the space that closes
                    ' the match.
                    Dim account = System.Text.RegularExpressions.Regex.Match(line, "\A\s*(\d{6})(?:\s|\z)")
                    Dim descriptionStart = 0
                    If account.Success Then
                        current("AccountNumber") = account.Groups(1).Value
                        descriptionStart = account.Length
                    End If
                    ' The date is looked for only after the account number and is read in US
                    ' month/day order. If the text matches but does not parse, TransactionDate
                    ' stays null and descriptionStart does not move.
                    Dim dated = System.Text.RegularExpressions.Regex.Match(line.Substring(descriptionStart), "\A\s*(\d{1,2}/\d{1,2}/\d{2,4})(?:\s|\z)")
                    Dim transactionDate As Date
                    If dated.Success AndAlso Date.TryParse(dated.Groups(1).Value, Globalization.CultureInfo.GetCultureInfo("en-US"), Globalization.DateTimeStyles.None, transactionDate) Then
                        current("TransactionDate") = transactionDate
                        descriptionStart += dated.Length
                    End If
                    current("Description") = If(layout = "C"c, FACSCDescription(line, descriptionStart), FACSBDescription(line, descriptionStart))
                    If layout = "C"c Then SetFACSCAmounts(current, firstAmount, line, amountLayoutC) Else SetFACSBAmounts(current, firstAmount, line, amountLayoutB)
                Next
            Next
        Catch ex As Exception
            ' Only the C layout adds extra location text to the failure message; for B it is
            ' empty.
            Dim location = If(layout = "C"c, FACSCFailureLocation(ex), "")
            ' m_count is the page line at the time of the failure, or 0 if the file or its pages
            ' failed before any body row was read.
            DataFileToTableError = "Error importing file: " & m_Location & ".  Import failed on line: " & m_count & ". " & ex.Message & location
            WriteLog(ProcessID, "", DataFileToTableError, False, "ImportFileToTable", "Error", 50110, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try
        Return New List(Of DataTable) From {m_NewDataTable, m_StructuredTable}
    End Function

    ''' <summary>
    ''' The row is added to the table before it is returned, so callers fill in the remaining fields
    ''' on a row that is already in the table.
    ''' </summary>
    Private Function NewFACSRow(table As DataTable, client As String, page As Integer, sortNumber As Integer, statementType As String, location As String, addFileName As Boolean, addImportDate As Boolean) As DataRow
        Dim row = table.NewRow()
        row("YourNum") = client
        row("Page") = page
        row("SortNumber") = sortNumber
        row("StatementType") = ReturnNothing(statementType)
        If addFileName Then row("DBFFileName") = location
        ' The import time is taken each time a row is made, not once per file.
        If addImportDate Then row("DBFImportDate") = Date.Now
        table.Rows.Add(row)
        Return row
    End Function

End Module
