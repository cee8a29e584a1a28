' Turns a fixed-width, paged salesman performance report read from a text file into one DataTable
' row per salesman, plus a second table that lists each column's name and SQL type. The whole file
' is split into pages of 56 lines. The first six lines of each page are skipped and the rest are
' read in blocks of four lines, whose first three lines give the current, YTD and TTD figures. A
' separate pass over the lines after the AGENCY TOTALS marker collects three agency-wide figures
' for each period, and these are copied into every row. The month-end and database labels come
' from the file's second line. Option Compare Text makes the string equality tests below
' case-insensitive.
Option Compare Text

Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Mail
Imports DevExpress.XtraEditors
Imports DevExpress.XtraPrinting.Native
Imports DevExpress.XtraReports.UI
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports BRATAREX.Data_Importer

Partial Module TemplateProcessing
#Region "OBDAVIO Reports"
    ''' <summary>
    ''' Returns a two-item list: index 0 is the data table and index 1 is the column schema.
    ''' m_MaxColLength and m_StructuredTable are passed ByVal, so replacing them inside does not
    ''' change the caller's variables. The caller gets the new schema only through the returned
    ''' list.
    ''' </summary>
    Private Function OBDAVIO_AgencyPerfBySalesman_Short(ByVal m_MaxColLength As List(Of Integer), ByVal m_IncludeHeaders As Boolean, ByVal m_Location As String, ByVal m_Delimited As Boolean,
                                              ByVal m_Delimiter As String, ByVal m_StructuredTable As DataTable, ByVal m_AddFileName As Boolean, ByVal m_addImportDate As Boolean) As List(Of DataTable)
        Dim returnlist As New List(Of DataTable)
        Dim row As DataRow
        Dim temptable As New DataTable
        ' Never changes from 0, so the error message built in the Catch always reports 0.
        Dim y As Integer = 0
        Dim bar() As String
        Dim strMonthEnd As String
        Dim strDatabase As String
        ' Holds the pages of the file, each a list of up to 56 raw lines.
        Dim loclist As List(Of List(Of String))
        ' Index of the AGENCY TOTALS marker line. It stays 0 when the file has no such line.
        Dim i As Integer
        ' Counts the lines gathered into the current four-line salesman block.
        Dim agencytotal As Integer

        Dim loclistrow As List(Of String)

        ' Position counter for the totals pass: 0 is the marker line, and 1, 2 and 3 are the
        ' current, YTD and TTD lines after it.
        Dim l1 As Integer
        ' These nine strings are filled once from the totals lines and then written unchanged into
        ' columns 48 to 56 of every row.
        Dim l1currentassigncount As String
        Dim l1ytdassigncount As String
        Dim l1ttdassigncount As String
        Dim l1currentcommissionamt As String
        Dim l1ytdcommissionamt As String
        Dim l1ttdcommissionamt As String
        Dim l1currentassignedamt As String
        Dim l1ytdassignedamt As String
        Dim l1ttdassignedamt As String

        Try
            m_MaxColLength = New List(Of Integer)
            temptable = New DataTable

            ' Reads the whole file into memory. A missing or unreadable file raises an exception,
            ' which the Catch below handles.
            bar = System.IO.File.ReadAllLines(m_Location)

            ' Rebuilds the schema from scratch. Its rows are added in the same order as
            ' temptable's columns, so schema row N describes data column N. Keep the two lists in
            ' step when adding or moving a column.
            m_StructuredTable = New DataTable
            m_StructuredTable.Columns.Add("Column Name")
            m_StructuredTable.Columns.Add("Datatype")

            ' The three text fields come first, followed by 18 groups of three columns, each group
            ' in the order Current, YTD, TTD.
            m_StructuredTable = AddRowToTable(m_StructuredTable, "MonthEnd", "Varchar(20)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "DB", "Varchar(150)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "Salesman", "Varchar(15)")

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

            ' The Total groups hold the agency-wide figures. They are the only numeric columns not
            ' read from a salesman's own block.
            m_StructuredTable = AddRowToTable(m_StructuredTable, "TotalCurrentAvgAssign", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "TotalYTDAvgAssign", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "TotalTTDAvgAssign", "Decimal(18, 2)")

            m_StructuredTable = AddRowToTable(m_StructuredTable, "TotalCurrentAvgComm", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "TotalYTDAvgComm", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "TotalTTDAvgComm", "Decimal(18, 2)")

            m_StructuredTable = AddRowToTable(m_StructuredTable, "TotalCurrentAvgYield", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "TotalYTDAvgYield", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "TotalTTDAvgYield", "Decimal(18, 2)")

            ' Column positions here are relied on by the numeric row(n) writes below: 0 to 2 are
            ' text, 3 to 47 hold the 15 per-salesman fields for three periods each, and 48 to 56
            ' hold the agency totals.
            temptable.Columns.Add("MonthEnd")
            temptable.Columns.Add("DB")
            temptable.Columns.Add("Salesman")

            temptable.Columns.Add("CurrentAssignedCount", GetType(Integer))
            temptable.Columns.Add("YTDAssignedCount", GetType(Integer))
            temptable.Columns.Add("TTDAssignedCount", GetType(Integer))

            temptable.Columns.Add("CurrentAssignedAmount", GetType(Decimal))
            temptable.Columns.Add("YTDAssignedAmount", GetType(Decimal))
            temptable.Columns.Add("TTDAssignedAmount", GetType(Decimal))

            temptable.Columns.Add("CurrentAssignedPCT", GetType(Decimal))
            temptable.Columns.Add("YTDAssignedPCT", GetType(Decimal))
            temptable.Columns.Add("TTDAssignedPCT", GetType(Decimal))

            temptable.Columns.Add("CurrentCollectedCount", GetType(Integer))
            temptable.Columns.Add("YTDCollectedCount", GetType(Integer))
            temptable.Columns.Add("TTDCollectedCount", GetType(Integer))

            temptable.Columns.Add("CurrentCollectedAmount", GetType(Decimal))
            temptable.Columns.Add("YTDCollectedAmount", GetType(Decimal))
            temptable.Columns.Add("TTDCollectedAmount", GetType(Decimal))

            temptable.Columns.Add("CurrentCollectedPCT", GetType(Decimal))
            temptable.Columns.Add("YTDCollectedPCT", GetType(Decimal))
            temptable.Columns.Add("TTDCollectedPCT", GetType(Decimal))

            temptable.Columns.Add("CurrentCommissionsAmount", GetType(Decimal))
            temptable.Columns.Add("YTDCommissionsAmount", GetType(Decimal))
            temptable.Columns.Add("TTDCommissionsAmount", GetType(Decimal))

            temptable.Columns.Add("CurrentCommissionsPCT", GetType(Decimal))
            temptable.Columns.Add("YTDCommissionsPCT", GetType(Decimal))
            temptable.Columns.Add("TTDCommissionsPCT", GetType(Decimal))

            temptable.Columns.Add("CurrentAverageAssignedCount", GetType(Integer))
            temptable.Columns.Add("YTDAverageAssignedCount", GetType(Integer))
            temptable.Columns.Add("TTDAverageAssignedCount", GetType(Integer))

            temptable.Columns.Add("CurrentAverageCommission", GetType(Decimal))
            temptable.Columns.Add("YTDAverageCommission", GetType(Decimal))
            temptable.Columns.Add("TTDAverageCommission", GetType(Decimal))

            temptable.Columns.Add("CurrentAverageYield", GetType(Decimal))
            temptable.Columns.Add("YTDAverageYield", GetType(Decimal))
            temptable.Columns.Add("TTDAverageYield", GetType(Decimal))

            temptable.Columns.Add("CurrentCancelledCount", GetType(Integer))
            temptable.Columns.Add("YTDCancelledCount", GetType(Integer))
            temptable.Columns.Add("TTDCancelledCount", GetType(Integer))

            temptable.Columns.Add("CurrentCancelledAmount", GetType(Decimal))
            temptable.Columns.Add("YTDCancelledAmount", GetType(Decimal))
            temptable.Columns.Add("TTDCancelledAmount", GetType(Decimal))

            temptable.Columns.Add("CurrentOpenCount", GetType(Integer))
            temptable.Columns.Add("YTDOpenCount", GetType(Integer))
            temptable.Columns.Add("TTDOpenCount", GetType(Integer))

            temptable.Columns.Add("CurrentOpenAmount", GetType(Decimal))
            temptable.Columns.Add("YTDOpenAmount", GetType(Decimal))
            temptable.Columns.Add("TTDOpenAmount", GetType(Decimal))

            temptable.Columns.Add("TotalCurrentAvgAssign", GetType(Decimal))
            temptable.Columns.Add("TotalYTDAvgAssign", GetType(Decimal))
            temptable.Columns.Add("TotalTTDAvgAssign", GetType(Decimal))

            temptable.Columns.Add("TotalCurrentAvgComm", GetType(Decimal))
            temptable.Columns.Add("TotalYTDAvgComm", GetType(Decimal))
            temptable.Columns.Add("TotalTTDAvgComm", GetType(Decimal))

            temptable.Columns.Add("TotalCurrentAvgYield", GetType(Decimal))
            temptable.Columns.Add("TotalYTDAvgYield", GetType(Decimal))
            temptable.Columns.Add("TotalTTDAvgYield", GetType(Decimal))

            ' Optional columns are appended after index 56. DBFFileName lands at 57, and
            ' DBFImportDate lands at 58 if the file-name column exists, otherwise at 57. The
            ' schema table gets no rows for them.
            If m_AddFileName Then
                temptable.Columns.Add("DBFFileName", GetType(String))
            End If
            If m_addImportDate Then
                temptable.Columns.Add("DBFImportDate", GetType(Date))
            End If

            ' Both labels are cut from fixed positions on the second line: characters 10 to 21 and
            ' 22 to 54. A file with fewer than two lines, or a second line shorter than 55
            ' characters, makes Substring throw and sends control to the Catch.
            strMonthEnd = bar(1).Substring(10, 12)
            strDatabase = bar(1).Substring(22, 33)

            ' Splits the file into pages of 56 lines and also finds the marker line in the same
            ' pass.
            loclist = New List(Of List(Of String))
            i = 0
            loclistrow = New List(Of String)
            For x = 0 To bar.Length - 1

                loclistrow.Add(bar(x))

                If ((x + 1) Mod 56 = 0) And (x > 0) Then
                    loclist.Add(loclistrow)
                    loclistrow = New List(Of String)
                Else
                    ' Stores the last, shorter page. When the file length is an exact multiple of
                    ' 56, the branch above has already stored it, so no empty or duplicate page is
                    ' added.
                    If x = bar.Length - 1 Then
                        loclist.Add(loclistrow)
                        loclistrow = New List(Of String)
                    End If
                End If

                ' The comparison ignores case under Option Compare Text. If the marker occurs more
                ' than once, i ends at the last occurrence.
                If bar(x).Trim = "AGENCY TOTALS" Then
                    i = x
                End If
            Next

            ' The totals strings start empty. They stay empty if the file ends before the three
            ' lines after the marker.
            l1 = 0
            l1currentassigncount = ""
            l1ytdassigncount = ""
            l1ttdassigncount = ""
            l1currentcommissionamt = ""
            l1ytdcommissionamt = ""
            l1ttdcommissionamt = ""
            l1currentassignedamt = ""
            l1ytdassignedamt = ""
            l1ttdassignedamt = ""
            For x = i To bar.Length - 1
                Select Case l1
                    ' The marker line itself carries no figures. Positions above 3 fall through
                    ' the Select and are ignored.
                    Case 0
                    Case 1
                        ' The three fields use the same offsets as the average-assigned-count,
                        ' average-commission and average-yield fields on a salesman line, so each
                        ' of these lines must be at least 96 characters long.
                        l1currentassigncount = ReturnNullNumeric(bar(x).Substring(76, 8).Trim)
                        l1currentcommissionamt = ReturnNullNumeric(bar(x).Substring(84, 6).Trim)
                        l1currentassignedamt = ReturnNullNumeric(bar(x).Substring(90, 6).Trim)
                    Case 2
                        l1ytdassigncount = ReturnNullNumeric(bar(x).Substring(76, 8).Trim)
                        l1ytdcommissionamt = ReturnNullNumeric(bar(x).Substring(84, 6).Trim)
                        l1ytdassignedamt = ReturnNullNumeric(bar(x).Substring(90, 6).Trim)
                    Case 3
                        l1ttdassigncount = ReturnNullNumeric(bar(x).Substring(76, 8).Trim)
                        l1ttdcommissionamt = ReturnNullNumeric(bar(x).Substring(84, 6).Trim)
                        l1ttdassignedamt = ReturnNullNumeric(bar(x).Substring(90, 6).Trim)
                End Select
                l1 += 1
            Next

            ' Each page is handled on its own. A salesman block that would cross a page boundary
            ' is split, and neither part is stored as a complete block.
            For Each tempvar2 In loclist
                Dim tlistfinal As New List(Of List(Of String))
                agencytotal = 0
                Dim tlist As New List(Of String)
                ' Starts at the seventh line of the page, because the first six are not data.
                For x = 6 To tempvar2.Count - 1

                    ' A block is stored when the line after its fourth is reached, or below when
                    ' the page ends on its fourth line. A block still being filled when the page
                    ' ends or the marker stops the loop is not stored.
                    If agencytotal = 4 Then
                        agencytotal = 0
                        tlistfinal.Add(tlist)
                        tlist = New List(Of String)
                    End If

                    If tempvar2(x).Trim = "AGENCY TOTALS" Then
                        Exit For
                    Else
                        tlist.Add(tempvar2(x))
                        agencytotal += 1
                    End If
                Next
                ' Stores a block that is exactly complete when the page ends. A partial block is
                ' dropped here. For example, 50 data lines give 12 blocks, and the last 2 lines
                ' are discarded.
                If agencytotal = 4 Then
                    tlistfinal.Add(tlist)
                End If

                ' Each stored block becomes one output row, so the row count equals the number of
                ' complete blocks across all pages.
                For Each tempvar In tlistfinal
                    row = temptable.NewRow
                    row(0) = strMonthEnd
                    row(1) = strDatabase

                    ' The same agency totals are repeated on every row, filling the last nine
                    ' fixed columns.
                    row(48) = l1currentassigncount
                    row(49) = l1ytdassigncount
                    row(50) = l1ttdassigncount

                    row(51) = l1currentcommissionamt
                    row(52) = l1ytdcommissionamt
                    row(53) = l1ttdcommissionamt

                    row(54) = l1currentassignedamt
                    row(55) = l1ytdassignedamt
                    row(56) = l1ttdassignedamt

                    ' Only the first three lines of a block are read. The fourth line is counted
                    ' toward the block but never parsed.
                    For x = 0 To tempvar.Count - 1
                        Select Case x
                            Case 0
                                ' The salesman's identifier is taken from the first 8 characters
                                ' of the block's first line, and the period is taken from which of
                                ' the three lines is being read. Every block line must be at least
                                ' 127 characters long, or the last Substring throws.
                                row(2) = tempvar(x).Substring(0, 8).Trim
                                ' The k-th field (k = 0 to 14) goes to column 3 + 3k for the
                                ' current period, plus 1 for YTD and plus 2 for TTD. For example,
                                ' the amount at offset 31 goes to columns 6, 7 and 8.
                                row(3) = ReturnNullNumeric(tempvar(x).Substring(25, 6).Trim)
                                row(6) = ReturnNullNumeric(tempvar(x).Substring(31, 9).Trim)
                                row(9) = ReturnNullNumeric(tempvar(x).Substring(40, 4).Trim)
                                row(12) = ReturnNullNumeric(tempvar(x).Substring(44, 6).Trim)
                                row(15) = ReturnNullNumeric(tempvar(x).Substring(50, 9).Trim)
                                row(18) = ReturnNullNumeric(tempvar(x).Substring(59, 4).Trim)
                                row(21) = ReturnNullNumeric(tempvar(x).Substring(63, 9).Trim)
                                row(24) = ReturnNullNumeric(tempvar(x).Substring(72, 4).Trim)
                                row(27) = ReturnNullNumeric(tempvar(x).Substring(76, 8).Trim)
                                row(30) = ReturnNullNumeric(tempvar(x).Substring(84, 6).Trim)
                                row(33) = ReturnNullNumeric(tempvar(x).Substring(90, 6).Trim)
                                row(36) = ReturnNullNumeric(tempvar(x).Substring(96, 6).Trim)
                                row(39) = ReturnNullNumeric(tempvar(x).Substring(102, 9).Trim)
                                row(42) = ReturnNullNumeric(tempvar(x).Substring(111, 7).Trim)
                                row(45) = ReturnNullNumeric(tempvar(x).Substring(118, 9).Trim)
                            ' The second line of the block uses the same offsets and fills each
                            ' group's YTD column.
                            Case 1
                                row(4) = ReturnNullNumeric(tempvar(x).Substring(25, 6).Trim)
                                row(7) = ReturnNullNumeric(tempvar(x).Substring(31, 9).Trim)
                                row(10) = ReturnNullNumeric(tempvar(x).Substring(40, 4).Trim)
                                row(13) = ReturnNullNumeric(tempvar(x).Substring(44, 6).Trim)
                                row(16) = ReturnNullNumeric(tempvar(x).Substring(50, 9).Trim)
                                row(19) = ReturnNullNumeric(tempvar(x).Substring(59, 4).Trim)
                                row(22) = ReturnNullNumeric(tempvar(x).Substring(63, 9).Trim)
                                row(25) = ReturnNullNumeric(tempvar(x).Substring(72, 4).Trim)
                                row(28) = ReturnNullNumeric(tempvar(x).Substring(76, 8).Trim)
                                row(31) = ReturnNullNumeric(tempvar(x).Substring(84, 6).Trim)
                                row(34) = ReturnNullNumeric(tempvar(x).Substring(90, 6).Trim)
                                row(37) = ReturnNullNumeric(tempvar(x).Substring(96, 6).Trim)
                                row(40) = ReturnNullNumeric(tempvar(x).Substring(102, 9).Trim)
                                row(43) = ReturnNullNumeric(tempvar(x).Substring(111, 7).Trim)
                                row(46) = ReturnNullNumeric(tempvar(x).Substring(118, 9).Trim)
                            ' The third line of the block uses the same offsets and fills each
                            ' group's TTD column.
                            Case 2
                                row(5) = ReturnNullNumeric(tempvar(x).Substring(25, 6).Trim)
                                row(8) = ReturnNullNumeric(tempvar(x).Substring(31, 9).Trim)
                                row(11) = ReturnNullNumeric(tempvar(x).Substring(40, 4).Trim)
                                row(14) = ReturnNullNumeric(tempvar(x).Substring(44, 6).Trim)
                                row(17) = ReturnNullNumeric(tempvar(x).Substring(50, 9).Trim)
                                row(20) = ReturnNullNumeric(tempvar(x).Substring(59, 4).Trim)
                                row(23) = ReturnNullNumeric(tempvar(x).Substring(63, 9).Trim)
                                row(26) = ReturnNullNumeric(tempvar(x).Substring(72, 4).Trim)
                                row(29) = ReturnNullNumeric(tempvar(x).Substring(76, 8).Trim)
                                row(32) = ReturnNullNumeric(tempvar(x).Substring(84, 6).Trim)
                                row(35) = ReturnNullNumeric(tempvar(x).Substring(90, 6).Trim)
                                row(38) = ReturnNullNumeric(tempvar(x).Substring(96, 6).Trim)
                                row(41) = ReturnNullNumeric(tempvar(x).Substring(102, 9).Trim)
                                row(44) = ReturnNullNumeric(tempvar(x).Substring(111, 7).Trim)
                                row(47) = ReturnNullNumeric(tempvar(x).Substring(118, 9).Trim)
                        End Select

                    Next
                    ' Finds the column by name instead of by a fixed index, because its position
                    ' depends on which optional columns were added.
                    If m_AddFileName = True Then
                        Dim m_FN As Integer = 0
                        For inc = 0 To temptable.Columns.Count - 1
                            If temptable.Columns(inc).ColumnName = "DBFFileName" Then
                                m_FN = inc
                                Exit For
                            End If
                        Next
                        row(m_FN) = m_Location
                    End If
                    If m_addImportDate = True Then
                        Dim m_FN As Integer = 0
                        For inc = 0 To temptable.Columns.Count - 1
                            If temptable.Columns(inc).ColumnName = "DBFImportDate" Then
                                m_FN = inc
                                Exit For
                            End If
                        Next
                        ' The time is taken separately for each row, so rows from one import can
                        ' carry slightly different times.
                        row(m_FN) = DateTime.Now
                    End If
                    temptable.Rows.Add(row)
                Next
            Next

        Catch ex As Exception
            ' The error text is kept for the caller and also logged. Rows added before the failure
            ' stay in temptable and are still returned.
            GlobalVars.DataFileToTableError = "Error importing file: " & m_Location & ".  Import failed on line: " & y & ". " & ex.Message
            GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Error importing file: " & m_Location & ".  Import failed on line: " & y & ". " & ex.Message, False, "ImportFileToTable", "Error", 50110, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try

        ' Runs whether or not the import failed. After an early failure, index 1 may hold the
        ' caller's original or a partly built schema instead of the full one.
        returnlist.Add(temptable)
        returnlist.Add(m_StructuredTable)
        Return returnlist
    End Function

#End Region
End Module
