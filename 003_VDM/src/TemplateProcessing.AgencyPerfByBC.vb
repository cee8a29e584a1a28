' Parses a paginated fixed-width agency performance report into one DataTable row per business
' class, and returns that table together with a second table listing each column's name and SQL
' type. The file is read whole and cut into 56-line pages. After its six header lines, each page
' is sliced into four-line blocks whose first three lines hold current, YTD and TTD figures at
' fixed character offsets. A separate pass starts at the last AGENCY TOTALS line and reads the
' three lines after it; their values are copied into every business-class row, as are the
' month-end and DB values taken once from the file's second line. Option Compare Text makes the
' "AGENCY TOTALS" string tests case-insensitive.
Option Compare Text
Option Explicit On
Option Infer On

Partial Module TemplateProcessing

    ''' <summary>
    ''' Returns a two-item list: index 0 holds the imported data and index 1 the schema table.
    ''' m_MaxColLength and m_StructuredTable are passed by value and replaced with new objects
    ''' inside, so the caller's own variables still point at their original objects and only the
    ''' returned list carries the results. m_Location is both the path that is read and the value
    ''' written to the optional file-name column.
    ''' </summary>
    Private Function OBDAVIO_AgencyPerfByBC_Short(m_MaxColLength As List(Of Integer),
                                          m_IncludeHeaders As Boolean,
                                          m_Location As String,
                                          m_Delimited As Boolean,
                                          m_Delimiter As String,
                                          ByVal m_StructuredTable As DataTable,
                                          m_AddFileName As Boolean,
                                          m_addImportDate As Boolean) As List(Of DataTable)

        ' Created before the Try so that both tables can still be returned after a caught
        ' exception.
        Dim l_returnList As New List(Of DataTable)
        Dim l_ImportDT As New DataTable
        ' Used only to build the error message in the Catch block.
        Dim m_LineCounter As Integer = 0

        Try


            'Load DB
            m_MaxColLength = New List(Of Integer)
            l_ImportDT = New DataTable
            ' ReadAllLines drops line terminators, so every offset below counts from the first
            ' character of a line. If this call throws, the Catch runs before the schema is
            ' rebuilt, and the second returned item is the table the caller passed in.
            Dim FileLines() As String = System.IO.File.ReadAllLines(m_Location)

            ' Schema table with one row per import column, a Column Name plus a SQL type string.
            ' Its rows are in exactly the same order as the l_ImportDT columns added below, 58
            ' rows for 58 columns, and AddRowToTable's return value is kept each time.
            m_StructuredTable = New DataTable
            m_StructuredTable.Columns.Add("Column Name")
            m_StructuredTable.Columns.Add("Datatype")

            m_StructuredTable = AddRowToTable(m_StructuredTable, "MonthEnd", "Varchar(20)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "DB", "Varchar(150)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "BusinessClass", "Varchar(15)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "CurrentAssignedCount", "Int")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "YTDAssignedCount", "Int")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "TTDAssignedCount", "Int")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "CurrentAssignedAmount", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "YTDAssignedAmount", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "TTDAssignedAmount", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "CurrentAssignedPCT", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "YTDAssignedPCT", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "TTDAssignedPCT", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "CurrentCollectedCount", "Int")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "YTDCollectedCount", "Int")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "TTDCollectedCount", "Int")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "CurrentCollectedAmount", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "YTDCollectedAmount", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "TTDCollectedAmount", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "CurrentCollectedPCT", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "YTDCollectedPCT", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "TTDCollectedPCT", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "CurrentCommissionsAmount", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "YTDCommissionsAmount", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "TTDCommissionsAmount", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "CurrentCommissionsPCT", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "YTDCommissionsPCT", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "TTDCommissionsPCT", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "CurrentAverageAssignedCount", "Int")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "YTDAverageAssignedCount", "Int")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "TTDAverageAssignedCount", "Int")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "CurrentAverageCommission", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "YTDAverageCommission", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "TTDAverageCommission", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "CurrentAverageYield", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "YTDAverageYield", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "TTDAverageYield", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "CurrentCancelledCount", "Int")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "YTDCancelledCount", "Int")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "TTDCancelledCount", "Int")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "CurrentCancelledAmount", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "YTDCancelledAmount", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "TTDCancelledAmount", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "CurrentOpenCount", "Int")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "YTDOpenCount", "Int")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "TTDOpenCount", "Int")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "CurrentOpenAmount", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "YTDOpenAmount", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "TTDOpenAmount", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "TotalCurrentAvgAssign", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "TotalYTDAvgAssign", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "TotalTTDAvgAssign", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "TotalCurrentAvgComm", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "TotalYTDAvgComm", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "TotalTTDAvgComm", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "TotalCurrentAvgYield", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "TotalYTDAvgYield", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "TotalTTDAvgYield", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "BCName", "Varchar(50)")


            ' Column positions matter because the parsing code writes by index: 0 is MonthEnd, 1
            ' DB, 2 BusinessClass, 3 to 47 the fifteen Current/YTD/TTD triples, 48 to 56 the Total
            ' columns and 57 BCName. Inserting or reordering a column here shifts every index used
            ' below. Columns added without a type hold strings.
            l_ImportDT.Columns.Add("MonthEnd")
            l_ImportDT.Columns.Add("DB")
            l_ImportDT.Columns.Add("BusinessClass")
            l_ImportDT.Columns.Add("CurrentAssignedCount", GetType(Integer))
            l_ImportDT.Columns.Add("YTDAssignedCount", GetType(Integer))
            l_ImportDT.Columns.Add("TTDAssignedCount", GetType(Integer))
            l_ImportDT.Columns.Add("CurrentAssignedAmount", GetType(Decimal))
            l_ImportDT.Columns.Add("YTDAssignedAmount", GetType(Decimal))
            l_ImportDT.Columns.Add("TTDAssignedAmount", GetType(Decimal))
            l_ImportDT.Columns.Add("CurrentAssignedPCT", GetType(Decimal))
            l_ImportDT.Columns.Add("YTDAssignedPCT", GetType(Decimal))
            l_ImportDT.Columns.Add("TTDAssignedPCT", GetType(Decimal))
            l_ImportDT.Columns.Add("CurrentCollectedCount", GetType(Integer))
            l_ImportDT.Columns.Add("YTDCollectedCount", GetType(Integer))
            l_ImportDT.Columns.Add("TTDCollectedCount", GetType(Integer))
            l_ImportDT.Columns.Add("CurrentCollectedAmount", GetType(Decimal))
            l_ImportDT.Columns.Add("YTDCollectedAmount", GetType(Decimal))
            l_ImportDT.Columns.Add("TTDCollectedAmount", GetType(Decimal))
            l_ImportDT.Columns.Add("CurrentCollectedPCT", GetType(Decimal))
            l_ImportDT.Columns.Add("YTDCollectedPCT", GetType(Decimal))
            l_ImportDT.Columns.Add("TTDCollectedPCT", GetType(Decimal))
            l_ImportDT.Columns.Add("CurrentCommissionsAmount", GetType(Decimal))
            l_ImportDT.Columns.Add("YTDCommissionsAmount", GetType(Decimal))
            l_ImportDT.Columns.Add("TTDCommissionsAmount", GetType(Decimal))
            l_ImportDT.Columns.Add("CurrentCommissionsPCT", GetType(Decimal))
            l_ImportDT.Columns.Add("YTDCommissionsPCT", GetType(Decimal))
            l_ImportDT.Columns.Add("TTDCommissionsPCT", GetType(Decimal))
            l_ImportDT.Columns.Add("CurrentAverageAssignedCount", GetType(Integer))
            l_ImportDT.Columns.Add("YTDAverageAssignedCount", GetType(Integer))
            l_ImportDT.Columns.Add("TTDAverageAssignedCount", GetType(Integer))
            l_ImportDT.Columns.Add("CurrentAverageCommission", GetType(Decimal))
            l_ImportDT.Columns.Add("YTDAverageCommission", GetType(Decimal))
            l_ImportDT.Columns.Add("TTDAverageCommission", GetType(Decimal))
            l_ImportDT.Columns.Add("CurrentAverageYield", GetType(Decimal))
            l_ImportDT.Columns.Add("YTDAverageYield", GetType(Decimal))
            l_ImportDT.Columns.Add("TTDAverageYield", GetType(Decimal))
            l_ImportDT.Columns.Add("CurrentCancelledCount", GetType(Integer))
            l_ImportDT.Columns.Add("YTDCancelledCount", GetType(Integer))
            l_ImportDT.Columns.Add("TTDCancelledCount", GetType(Integer))
            l_ImportDT.Columns.Add("CurrentCancelledAmount", GetType(Decimal))
            l_ImportDT.Columns.Add("YTDCancelledAmount", GetType(Decimal))
            l_ImportDT.Columns.Add("TTDCancelledAmount", GetType(Decimal))
            l_ImportDT.Columns.Add("CurrentOpenCount", GetType(Integer))
            l_ImportDT.Columns.Add("YTDOpenCount", GetType(Integer))
            l_ImportDT.Columns.Add("TTDOpenCount", GetType(Integer))
            l_ImportDT.Columns.Add("CurrentOpenAmount", GetType(Decimal))
            l_ImportDT.Columns.Add("YTDOpenAmount", GetType(Decimal))
            l_ImportDT.Columns.Add("TTDOpenAmount", GetType(Decimal))
            l_ImportDT.Columns.Add("TotalCurrentAvgAssign", GetType(Decimal))
            l_ImportDT.Columns.Add("TotalYTDAvgAssign", GetType(Decimal))
            l_ImportDT.Columns.Add("TotalTTDAvgAssign", GetType(Decimal))
            l_ImportDT.Columns.Add("TotalCurrentAvgComm", GetType(Decimal))
            l_ImportDT.Columns.Add("TotalYTDAvgComm", GetType(Decimal))
            l_ImportDT.Columns.Add("TotalTTDAvgComm", GetType(Decimal))
            l_ImportDT.Columns.Add("TotalCurrentAvgYield", GetType(Decimal))
            l_ImportDT.Columns.Add("TotalYTDAvgYield", GetType(Decimal))
            l_ImportDT.Columns.Add("TotalTTDAvgYield", GetType(Decimal))
            l_ImportDT.Columns.Add("BCName")

            ' The optional columns go after BCName, at index 58 and, when both flags are on, 59.
            ' They get no row in the schema table.
            If m_AddFileName = True Then
                l_ImportDT.Columns.Add("DBFFileName", GetType(String))
            End If
            If m_addImportDate = True Then
                l_ImportDT.Columns.Add("DBFImportDate", GetType(Date))
            End If

            'Get fields for first section of columns
            Dim monthend As String = FileLines(1).Substring(10, 12)
            ' Both header fields come only from the second line (index 1): characters 10 to 21 for
            ' the month end and 22 to 57 for the DB value, neither trimmed. A file with fewer than
            ' two lines, or a second line shorter than 58 characters, throws here.
            Dim subgroup As String = FileLines(1).Substring(22, 36)

            '' Break Groups from each other
            Dim l_groupsList As New List(Of List(Of String))
            ' Index of the last line whose trimmed text equals "AGENCY TOTALS". It stays 0 when no
            ' such line exists, and then the totals pass reads from the top of the file.
            Dim l_groupStartLoc As Integer = 0
            Dim l_GroupLineList As New List(Of String)

            'Getting the location of agency total line
            For i = 0 To FileLines.Length - 1
                ' Every line, including headers and the totals block, goes into a page. A page
                ' closes when (i+1) is a multiple of 56, and the final partial page closes at the
                ' last line, so a 130-line file gives pages of 56, 56 and 18 lines. When the
                ' length is an exact multiple of 56, the first branch handles the last line, so no
                ' empty page is added.
                l_GroupLineList.Add(FileLines(i))

                'Break into a group every 56 lines
                If (i + 1) Mod 56 = 0 And i > 0 Then
                    l_groupsList.Add(l_GroupLineList)
                    l_GroupLineList = New List(Of String)
                ElseIf i = FileLines.Length - 1 Then
                    l_groupsList.Add(l_GroupLineList)
                    l_GroupLineList = New List(Of String)
                End If
                ' Later matches overwrite earlier ones, so only the last totals heading in the
                ' file is used.
                If FileLines(i).Trim = "AGENCY TOTALS" Then
                    l_groupStartLoc = i
                End If
            Next

            ' Position relative to the totals heading: 0 is the heading itself, and 1 to 3 are the
            ' current, YTD and TTD lines.
            Dim m_RowCount As Integer = 0

            'Define the agency totals variables
            Dim m_CurrentAssignedCount As String = ""
            ' Kept as strings here; they are converted when assigned into the typed row columns.
            Dim m_YTDAssignedCount As String = ""
            Dim m_TTDAssignedCount As String = ""
            Dim m_CurrentCollectedCount As String = ""
            Dim m_YTDCollectedCount As String = ""
            Dim m_TTDCollectedCount As String = ""
            Dim m_CurrentCanceledCount As String = ""
            Dim m_YTDCanceledCount As String = ""
            Dim m_TTDCanceledCount As String = ""

            'Reads the totals lines
            For x = l_groupStartLoc To FileLines.Length - 1

                ' Each totals line is sliced at 76 to 83, 84 to 89 and 90 to 95, the same offsets
                ' that fill columns 27 to 35 of each business-class row. The loop still runs to
                ' the end of the file but does nothing after position 3. A totals line shorter
                ' than 96 characters makes Substring throw.
                Select Case m_RowCount
                    Case 0
                    Case 1
                        m_CurrentAssignedCount = ReturnNullNumeric(FileLines(x).Substring(76, 8).Trim)
                        m_CurrentCollectedCount = ReturnNullNumeric(FileLines(x).Substring(84, 6).Trim)
                        m_CurrentCanceledCount = ReturnNullNumeric(FileLines(x).Substring(90, 6).Trim)
                    Case 2
                        m_YTDAssignedCount = ReturnNullNumeric(FileLines(x).Substring(76, 8).Trim)
                        m_YTDCollectedCount = ReturnNullNumeric(FileLines(x).Substring(84, 6).Trim)
                        m_YTDCanceledCount = ReturnNullNumeric(FileLines(x).Substring(90, 6).Trim)
                    Case 3
                        m_TTDAssignedCount = ReturnNullNumeric(FileLines(x).Substring(76, 8).Trim)
                        m_TTDCollectedCount = ReturnNullNumeric(FileLines(x).Substring(84, 6).Trim)
                        m_TTDCanceledCount = ReturnNullNumeric(FileLines(x).Substring(90, 6).Trim)
                    Case Else
                End Select
                m_RowCount = m_RowCount + 1

            Next

            ' Pages are processed in file order, so output rows follow the order of the report.
            For Each group In l_groupsList

                '' This splits the file into chunks of 4 lines(BC level.  Step by 4.  Aggregate level the step would be 1
                Dim l_FileSplit As New List(Of List(Of String))
                Dim m_LineCount As Integer = 0
                Dim l_stepList As New List(Of String)

                'loops through all of the business classes and their columns
                For y = 6 To group.Count - 1

                    '' If Step = lines needed for that row then add chunk to be split and clear the list
                    If m_LineCount = 4 Then
                        ' A full block is pushed when the fifth line arrives, not when the fourth
                        ' is added. That is why the last full block of a page needs the separate
                        ' check after the loop.
                        m_LineCount = 0
                        l_FileSplit.Add(l_stepList)
                        l_stepList = New List(Of String)
                    End If

                    ' Stops the page at the totals heading so totals lines never become a
                    ' business-class block. Pages before it are still parsed normally.
                    If group(y).Trim = "AGENCY TOTALS" Then
                        Exit For
                    Else
                        l_stepList.Add(group(y))
                        m_LineCount = m_LineCount + 1
                    End If



                Next

                ' Only a complete four-line block is kept, and leftovers are dropped. For example,
                ' a 56-line page has 50 lines after its header, giving 12 blocks (48 lines) plus 2
                ' trailing lines that produce no row. If the loop exits on the totals heading
                ' right after a full block, that block was already pushed at the top of the loop
                ' and the count here is 0.
                If m_LineCount = 4 Then
                    l_FileSplit.Add(l_stepList)
                End If

                ' make a new row for every business class

                For Each m_NewLine As List(Of String) In l_FileSplit

                    'Add row to dt
                    Dim m_NewRow As DataRow = l_ImportDT.NewRow

                    'Add non-iterative columns
                    m_NewRow.Item(0) = monthend
                    ' The header values and the agency totals are identical on every row from the
                    ' same file.
                    m_NewRow.Item(1) = subgroup

                    ' Indices 48 to 56 take the nine totals values in this order: offsets 76, 84
                    ' and 90 of the current line, then of the YTD line, then of the TTD line.
                    m_NewRow.Item(48) = m_CurrentAssignedCount
                    m_NewRow.Item(49) = m_YTDAssignedCount
                    m_NewRow.Item(50) = m_TTDAssignedCount
                    m_NewRow.Item(51) = m_CurrentCollectedCount
                    m_NewRow.Item(52) = m_YTDCollectedCount
                    m_NewRow.Item(53) = m_TTDCollectedCount
                    m_NewRow.Item(54) = m_CurrentCanceledCount
                    m_NewRow.Item(55) = m_YTDCanceledCount
                    m_NewRow.Item(56) = m_TTDCanceledCount

                    '' Loop through the actual file/row and grab data
                    For m_LineCount2 = 0 To m_NewLine.Count - 1
                        Select Case m_LineCount2
                            Case 0
                                ' Only the first block line carries the business class code
                                ' (characters 0 to 7) and its name (characters 8 to 24, stored in
                                ' column 57).
                                m_NewRow.Item(2) = m_NewLine(m_LineCount2).Substring(0, 8).Trim
                                m_NewRow.Item(57) = m_NewLine(m_LineCount2).Substring(8, 17).Trim

                                ' Every used block line must be at least 127 characters long,
                                ' since the last field spans 118 to 126. A shorter line makes
                                ' Substring throw ArgumentOutOfRangeException, which ends the
                                ' whole import. Assigning text to an Integer or Decimal column
                                ' converts it, and text that does not convert also raises an
                                ' exception handled by the Catch.
                                m_NewRow.Item(3) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(25, 6).Trim)
                                m_NewRow.Item(6) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(31, 9).Trim)
                                m_NewRow.Item(9) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(40, 4).Trim)
                                m_NewRow.Item(12) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(44, 6).Trim)
                                m_NewRow.Item(15) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(50, 9).Trim)
                                m_NewRow.Item(18) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(59, 4).Trim)
                                m_NewRow.Item(21) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(63, 9).Trim)
                                m_NewRow.Item(24) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(72, 4).Trim)
                                m_NewRow.Item(27) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(76, 8).Trim)
                                m_NewRow.Item(30) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(84, 6).Trim)
                                m_NewRow.Item(33) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(90, 6).Trim)
                                m_NewRow.Item(36) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(96, 6).Trim)
                                m_NewRow.Item(39) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(102, 9).Trim)
                                m_NewRow.Item(42) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(111, 7).Trim)
                                m_NewRow.Item(45) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(118, 9).Trim)
                            Case 1
                                ' Same offsets as the current line, each value landing one column
                                ' to the right of its Current counterpart.
                                m_NewRow.Item(4) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(25, 6).Trim)
                                m_NewRow.Item(7) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(31, 9).Trim)
                                m_NewRow.Item(10) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(40, 4).Trim)
                                m_NewRow.Item(13) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(44, 6).Trim)
                                m_NewRow.Item(16) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(50, 9).Trim)
                                m_NewRow.Item(19) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(59, 4).Trim)
                                m_NewRow.Item(22) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(63, 9).Trim)
                                m_NewRow.Item(25) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(72, 4).Trim)
                                m_NewRow.Item(28) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(76, 8).Trim)
                                m_NewRow.Item(31) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(84, 6).Trim)
                                m_NewRow.Item(34) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(90, 6).Trim)
                                m_NewRow.Item(37) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(96, 6).Trim)
                                m_NewRow.Item(40) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(102, 9).Trim)
                                m_NewRow.Item(43) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(111, 7).Trim)
                                m_NewRow.Item(46) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(118, 9).Trim)
                            Case 2
                                ' Same offsets again, two columns to the right of the Current
                                ' values, which completes each triple.
                                m_NewRow.Item(5) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(25, 6).Trim)
                                m_NewRow.Item(8) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(31, 9).Trim)
                                m_NewRow.Item(11) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(40, 4).Trim)
                                m_NewRow.Item(14) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(44, 6).Trim)
                                m_NewRow.Item(17) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(50, 9).Trim)
                                m_NewRow.Item(20) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(59, 4).Trim)
                                m_NewRow.Item(23) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(63, 9).Trim)
                                m_NewRow.Item(26) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(72, 4).Trim)
                                m_NewRow.Item(29) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(76, 8).Trim)
                                m_NewRow.Item(32) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(84, 6).Trim)
                                m_NewRow.Item(35) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(90, 6).Trim)
                                m_NewRow.Item(38) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(96, 6).Trim)
                                m_NewRow.Item(41) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(102, 9).Trim)
                                m_NewRow.Item(44) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(111, 7).Trim)
                                m_NewRow.Item(47) = ReturnNullNumeric(m_NewLine(m_LineCount2).Substring(118, 9).Trim)
                            Case Else
                                ' Continue For only moves on to the next block line. The row is
                                ' still completed and added.
                                Continue For
                        End Select
                    Next
                    ' after the row has been filled in, add the file name and import date
                    If m_AddFileName = True Then
                        ' Finds the file-name column by name on every row. Because that column is
                        ' added exactly when m_AddFileName is set, the search finds it whenever
                        ' this branch runs.
                        Dim l_FnCounter As Integer = 0
                        With l_ImportDT
                            For l_C = 0 To .Columns.Count - 1
                                If .Columns(l_C).ColumnName = "DBFFileName" Then
                                    l_FnCounter = l_C
                                    Exit For
                                End If
                            Next
                        End With
                        ' Stores the full path as given by the caller, not just the file name.
                        m_NewRow.Item(l_FnCounter) = m_Location
                    End If
                    ' Same lookup for the date column, which sits at index 58 or 59 depending on
                    ' m_AddFileName.
                    If m_addImportDate = True Then
                        Dim l_CDCounter As Integer = 0
                        With l_ImportDT
                            For l_C = 0 To .Columns.Count - 1
                                If .Columns(l_C).ColumnName = "DBFImportDate" Then
                                    l_CDCounter = l_C
                                    Exit For
                                End If
                            Next
                        End With
                        ' Each row reads DateTime.Now separately, so rows from one file may carry
                        ' slightly different import times.
                        m_NewRow.Item(l_CDCounter) = DateTime.Now
                    End If

                    'add row to dt
                    l_ImportDT.Rows.Add(m_NewRow)
                Next
            Next

        Catch ex As Exception
            ' The message is stored in GlobalVars.DataFileToTableError and also logged under code
            ' 50110 through the selected connection. Rows added before the failure stay in the
            ' table.
            GlobalVars.DataFileToTableError = "Error importing file: " & m_Location & ".  Import failed on line: " & CStr(m_LineCounter) & ". " & ex.Message
            WriteLog(GlobalVars.ProcessID, "", "Error importing file: " & m_Location & ".  Import failed on line: " & CStr(m_LineCounter) & ". " & ex.Message, False, "ImportFileToTable", "Error", 50110, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try

        ' Built the same way after success or failure. GlobalVars.DataFileToTableError is the only
        ' signal that tells a partial table from a complete one.
        l_returnList.Add(l_ImportDT)
        l_returnList.Add(m_StructuredTable)
        Return l_returnList

    End Function

End Module
