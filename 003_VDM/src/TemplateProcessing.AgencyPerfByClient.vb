' Turns a fixed-width agency performance report into a typed DataTable with one row per client
' block, plus a schema table that pairs each of the first 60 column names with a SQL type. The
' whole file is read at once. The month end and database come from its second line, the agency
' totals from the three lines after the last "AGENCY TOTALS" line, and the client data from pages
' cut every 56 lines. From its sixth line on, each page is split into blocks of four lines whose
' first three carry the Current, YTD and TTD figures, and each block becomes one row that also
' carries the shared month end, database and agency totals. Parsing stops at the first exception,
' which is logged and recorded in GlobalVars.DataFileToTableError, and the rows built up to that
' point are still returned. Option Compare Text on this line makes the string equality tests below
' ignore case.
Option Compare Text

Imports System.IO

Partial Module TemplateProcessing

    ''' <summary>
    ''' Parses a fixed-width agency performance by client report into one row per client. The
    ''' returned list holds the rows at index 0 and a column name and SQL type schema at index 1.
    ''' </summary>
    Private Function OBDAVIO_AgencyPerfByClient_Short(ByVal m_MaxColLength As List(Of Integer),
                ByVal m_IncludeHeaders As Boolean,
                ByVal m_Location As String,
                ByVal m_Delimited As Boolean,
                ByVal m_Delimiter As String,
                ByVal m_StructuredTable As DataTable,
                ByVal m_AddFileName As Boolean,
                ByVal m_addImportDate As Boolean) As List(Of DataTable)

        'Parse and return the file
        Dim m_ReturnDataTables As New List(Of DataTable)
        ' Created before the Try so the code after End Try always has a table to return; if
        ' ReadAllLines throws, the caller gets an empty table with no columns.
        Dim m_ImportedTable As New DataTable
        Dim m_LineNumber As Integer = 0

        ' Any exception inside jumps to the Catch, such as a Substring on a line too short for its
        ' field or a value a typed column cannot take. Rows already added stay in m_ImportedTable
        ' and are returned.
        Try
            ' Because the parameter is ByVal, this new list replaces only the local copy, and the
            ' caller's list is left as it was.
            m_MaxColLength = New List(Of Integer)
            m_ImportedTable = New DataTable

            'first, read in the whole file
            Dim m_File As String() = System.IO.File.ReadAllLines(m_Location)

            ' m_StructuredTable is ByVal, so the new schema table reaches the caller only through
            ' the returned list.
            m_StructuredTable = New DataTable
            ' Columns added by name alone are String columns, so the schema holds both the names
            ' and the SQL type text as strings.
            m_StructuredTable.Columns.Add("Column Name")
            m_StructuredTable.Columns.Add("Datatype")
            ' AddRowToTable's result is assigned back each time. The 60 rows added here match the
            ' first 60 columns of m_ImportedTable in name and order: six Varchar text columns,
            ' then 54 numeric ones.
            m_StructuredTable = AddRowToTable(m_StructuredTable, "MonthEnd", "Varchar(20)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "DB", "Varchar(150)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "ClientID", "Varchar(15)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "ClientName", "Varchar(20)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "L_ASGN", "Varchar(20)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "BUS_CL", "Varchar(20)")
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

            ' The Item indexes used below rely on this column order. The schema rows above list
            ' the same names in the same order, so adding or moving a column means changing all
            ' three places.
            m_ImportedTable.Columns.Add("MonthEnd")
            m_ImportedTable.Columns.Add("DB")
            m_ImportedTable.Columns.Add("ClientID")
            m_ImportedTable.Columns.Add("ClientName")
            m_ImportedTable.Columns.Add("L_ASGN")
            m_ImportedTable.Columns.Add("BUS_CL")
            ' Each SQL type above pairs with a .NET type here: Varchar with String (the default
            ' for the first six columns), Int with Integer, and Decimal(18, 2) with Decimal. The
            ' agency values below are held as strings, and the DataRow converts a string to its
            ' column's type when it is set.
            m_ImportedTable.Columns.Add("CurrentAssignedCount", GetType(Integer))
            m_ImportedTable.Columns.Add("YTDAssignedCount", GetType(Integer))
            m_ImportedTable.Columns.Add("TTDAssignedCount", GetType(Integer))
            m_ImportedTable.Columns.Add("CurrentAssignedAmount", GetType(Decimal))
            m_ImportedTable.Columns.Add("YTDAssignedAmount", GetType(Decimal))
            m_ImportedTable.Columns.Add("TTDAssignedAmount", GetType(Decimal))
            m_ImportedTable.Columns.Add("CurrentAssignedPCT", GetType(Decimal))
            m_ImportedTable.Columns.Add("YTDAssignedPCT", GetType(Decimal))
            m_ImportedTable.Columns.Add("TTDAssignedPCT", GetType(Decimal))
            m_ImportedTable.Columns.Add("CurrentCollectedCount", GetType(Integer))
            m_ImportedTable.Columns.Add("YTDCollectedCount", GetType(Integer))
            m_ImportedTable.Columns.Add("TTDCollectedCount", GetType(Integer))
            m_ImportedTable.Columns.Add("CurrentCollectedAmount", GetType(Decimal))
            m_ImportedTable.Columns.Add("YTDCollectedAmount", GetType(Decimal))
            m_ImportedTable.Columns.Add("TTDCollectedAmount", GetType(Decimal))
            m_ImportedTable.Columns.Add("CurrentCollectedPCT", GetType(Decimal))
            m_ImportedTable.Columns.Add("YTDCollectedPCT", GetType(Decimal))
            m_ImportedTable.Columns.Add("TTDCollectedPCT", GetType(Decimal))
            m_ImportedTable.Columns.Add("CurrentCommissionsAmount", GetType(Decimal))
            m_ImportedTable.Columns.Add("YTDCommissionsAmount", GetType(Decimal))
            m_ImportedTable.Columns.Add("TTDCommissionsAmount", GetType(Decimal))
            m_ImportedTable.Columns.Add("CurrentCommissionsPCT", GetType(Decimal))
            m_ImportedTable.Columns.Add("YTDCommissionsPCT", GetType(Decimal))
            m_ImportedTable.Columns.Add("TTDCommissionsPCT", GetType(Decimal))
            m_ImportedTable.Columns.Add("CurrentAverageAssignedCount", GetType(Integer))
            m_ImportedTable.Columns.Add("YTDAverageAssignedCount", GetType(Integer))
            m_ImportedTable.Columns.Add("TTDAverageAssignedCount", GetType(Integer))
            m_ImportedTable.Columns.Add("CurrentAverageCommission", GetType(Decimal))
            m_ImportedTable.Columns.Add("YTDAverageCommission", GetType(Decimal))
            m_ImportedTable.Columns.Add("TTDAverageCommission", GetType(Decimal))
            m_ImportedTable.Columns.Add("CurrentAverageYield", GetType(Decimal))
            m_ImportedTable.Columns.Add("YTDAverageYield", GetType(Decimal))
            m_ImportedTable.Columns.Add("TTDAverageYield", GetType(Decimal))
            m_ImportedTable.Columns.Add("CurrentCancelledCount", GetType(Integer))
            m_ImportedTable.Columns.Add("YTDCancelledCount", GetType(Integer))
            m_ImportedTable.Columns.Add("TTDCancelledCount", GetType(Integer))
            m_ImportedTable.Columns.Add("CurrentCancelledAmount", GetType(Decimal))
            m_ImportedTable.Columns.Add("YTDCancelledAmount", GetType(Decimal))
            m_ImportedTable.Columns.Add("TTDCancelledAmount", GetType(Decimal))
            m_ImportedTable.Columns.Add("CurrentOpenCount", GetType(Integer))
            m_ImportedTable.Columns.Add("YTDOpenCount", GetType(Integer))
            m_ImportedTable.Columns.Add("TTDOpenCount", GetType(Integer))
            m_ImportedTable.Columns.Add("CurrentOpenAmount", GetType(Decimal))
            m_ImportedTable.Columns.Add("YTDOpenAmount", GetType(Decimal))
            m_ImportedTable.Columns.Add("TTDOpenAmount", GetType(Decimal))
            m_ImportedTable.Columns.Add("TotalCurrentAvgAssign", GetType(Decimal))
            m_ImportedTable.Columns.Add("TotalYTDAvgAssign", GetType(Decimal))
            m_ImportedTable.Columns.Add("TotalTTDAvgAssign", GetType(Decimal))
            m_ImportedTable.Columns.Add("TotalCurrentAvgComm", GetType(Decimal))
            m_ImportedTable.Columns.Add("TotalYTDAvgComm", GetType(Decimal))
            m_ImportedTable.Columns.Add("TotalTTDAvgComm", GetType(Decimal))
            m_ImportedTable.Columns.Add("TotalCurrentAvgYield", GetType(Decimal))
            m_ImportedTable.Columns.Add("TotalYTDAvgYield", GetType(Decimal))
            m_ImportedTable.Columns.Add("TotalTTDAvgYield", GetType(Decimal))

            ' When both flags are set, DBFFileName is column 60 and DBFImportDate is 61; otherwise
            ' whichever one is added is 60. The schema gets no rows for either.
            If m_AddFileName Then
                ' Typed as String; it receives m_Location for every row.
                m_ImportedTable.Columns.Add("DBFFileName", GetType(String))
            End If

            If m_addImportDate Then
                ' Typed as Date, so it keeps the full DateTime.Now value set for each row below.
                m_ImportedTable.Columns.Add("DBFImportDate", GetType(Date))
            End If

            ' The second line carries the month end in characters 10 to 21 and the database in 22
            ' to 57, so it must be at least 58 characters long. Neither value is trimmed, so any
            ' padding is kept.
            Dim m_MonthEnd As String = m_File(1).Substring(10, 12)
            Dim m_DB As String = m_File(1).Substring(22, 36)
            ' Each entry is one page, held as its own list of lines in file order.
            Dim m_FileByPages As New List(Of List(Of String))
            Dim m_LineCounter As Integer = 0
            Dim m_PageLines As New List(Of String)
            Dim m_GrandTotalLine As Integer = 0
            ' The report is cut into fixed pages of 56 lines, with no check for real page breaks.
            ' A 130-line file gives pages of 56, 56 and 18 lines. When the length is an exact
            ' multiple of 56, the first branch closes the last page, so no empty page is added.
            For i = 0 To m_File.Length - 1
                ' Every line goes into the current page before the boundary test, so no line is
                ' lost between pages.
                m_PageLines.Add(m_File(i))
                ' i is zero-based, so i = 55 is the 56th line. (55 + 1) Mod 56 = 0 closes page
                ' one, and i = 111 closes page two.
                If (i + 1) Mod 56 = 0 And i > 0 Then
                    m_FileByPages.Add(m_PageLines)
                    m_PageLines = New List(Of String)
                ElseIf i = m_File.Length - 1 Then
                    m_FileByPages.Add(m_PageLines)
                    m_PageLines = New List(Of String)
                End If
                ' Option Compare Text makes this match case-insensitive. If the text appears more
                ' than once, the last one wins.
                If m_File(i).Trim = "AGENCY TOTALS" Then
                    ' The index is kept rather than the text, because the totals loop starts
                    ' counting from this line.
                    m_GrandTotalLine = i
                End If
            Next

            ' Counts lines from the totals heading: 0 is the heading itself, and 1 to 3 are the
            ' Current, YTD and TTD totals lines.
            Dim m_TotalLine As Integer = 0

            ' These nine strings start empty. Any whose totals line is missing, because the file
            ' ends early, stay empty.
            Dim m_Agency_CurrentAssignedCount As String = ""
            Dim m_Agency_YTDAssignedCount As String = ""
            Dim m_Agency_TTDAssignedCount As String = ""
            Dim m_Agency_CurrentAssignedAmount As String = ""
            Dim m_Agency_YTDAssignedAmount As String = ""
            Dim m_Agency_TTDAssignedAmount As String = ""
            Dim m_Agency_CurrentAssignedPCT As String = ""
            Dim m_Agency_YTDAssignedPCT As String = ""
            Dim m_Agency_TTDAssignedPCT As String = ""

            ' The loop runs to the end of the file, but only the first three lines after the
            ' heading match a Case; later lines fall through the Select without effect.
            For i = m_GrandTotalLine To m_File.Length - 1
                Select Case m_TotalLine
                    Case 0
                    ' Each totals line needs at least 100 characters, since the last field read is
                    ' characters 94 to 99.
                    Case 1
                        ' Trim drops the padding of the fixed-width field before it is passed to
                        ' ReturnNullNumeric.
                        m_Agency_CurrentAssignedCount = ReturnNullNumeric(m_File(i).Substring(80, 8).Trim)
                        m_Agency_CurrentAssignedAmount = ReturnNullNumeric(m_File(i).Substring(88, 6).Trim)
                        m_Agency_CurrentAssignedPCT = ReturnNullNumeric(m_File(i).Substring(94, 6).Trim)
                    Case 2
                        m_Agency_YTDAssignedCount = ReturnNullNumeric(m_File(i).Substring(80, 8).Trim)
                        m_Agency_YTDAssignedAmount = ReturnNullNumeric(m_File(i).Substring(88, 6).Trim)
                        m_Agency_YTDAssignedPCT = ReturnNullNumeric(m_File(i).Substring(94, 6).Trim)
                    Case 3
                        m_Agency_TTDAssignedCount = ReturnNullNumeric(m_File(i).Substring(80, 8).Trim)
                        m_Agency_TTDAssignedAmount = ReturnNullNumeric(m_File(i).Substring(88, 6).Trim)
                        m_Agency_TTDAssignedPCT = ReturnNullNumeric(m_File(i).Substring(94, 6).Trim)
                End Select
                m_TotalLine = m_TotalLine + 1
            Next

            ' Pages are handled in file order, so rows are added in the order their blocks appear
            ' in the file.
            For Each m_Page As List(Of String) In m_FileByPages
                'first, get the structure of each tables to add
                Dim m_TablesOnPage As New List(Of List(Of String))
                ' Counts the lines in the block being built; a block closes once it holds four
                ' lines.
                Dim m_tableLinecounter As Integer = 0
                Dim m_ThisTable As New List(Of String)
                ' Starting at 5 skips the first five lines (indexes 0 to 4) of every page, so
                ' nothing in them becomes a client row. On page one, this includes the line the
                ' month end and database came from.
                For j = 5 To m_Page.Count - 1
                    ' The test runs before the next line is added. A full block is therefore
                    ' pushed only when a fifth line arrives or, for the last block, by the check
                    ' after the loop.
                    If m_tableLinecounter = 4 Then
                        m_tableLinecounter = 0
                        ' The finished block is stored and a fresh list is started, so no two
                        ' blocks share a line.
                        m_TablesOnPage.Add(m_ThisTable)
                        m_ThisTable = New List(Of String)
                    End If
                    ' Exit For leaves only the line loop, so blocks already collected on this page
                    ' are still imported.
                    If m_Page(j).Trim = "AGENCY TOTALS" Then
                        Exit For
                    End If
                    ' Lines are stored untrimmed, so the fixed character positions used below
                    ' still line up.
                    m_ThisTable.Add(m_Page(j))
                    m_tableLinecounter = m_tableLinecounter + 1
                Next
                If m_tableLinecounter >= 3 Then
                    m_TablesOnPage.Add(m_ThisTable)
                End If

                ' Each block yields exactly one row; a page with no blocks adds nothing.
                For Each m_SingleTable In m_TablesOnPage
                    ' Fields of a new row start as DBNull, so any column not set below is stored
                    ' as DBNull.
                    Dim m_ImportRow As DataRow = m_ImportedTable.NewRow
                    ' The month end and database are repeated unchanged on every row.
                    m_ImportRow.Item(0) = m_MonthEnd
                    m_ImportRow.Item(1) = m_DB
                    ' These agency values come from columns 80, 88 and 94 of the totals lines.
                    ' Client lines use the same columns for the average assigned count, commission
                    ' and yield, and the values land in the Total*Avg* columns. Every row gets the
                    ' same copy.
                    m_ImportRow.Item(51) = m_Agency_CurrentAssignedCount
                    m_ImportRow.Item(52) = m_Agency_YTDAssignedCount
                    m_ImportRow.Item(53) = m_Agency_TTDAssignedCount
                    m_ImportRow.Item(54) = m_Agency_CurrentAssignedAmount
                    m_ImportRow.Item(55) = m_Agency_YTDAssignedAmount
                    m_ImportRow.Item(56) = m_Agency_TTDAssignedAmount
                    m_ImportRow.Item(57) = m_Agency_CurrentAssignedPCT
                    m_ImportRow.Item(58) = m_Agency_YTDAssignedPCT
                    m_ImportRow.Item(59) = m_Agency_TTDAssignedPCT

                    ' Blocks have three or four lines. Index 3, the fourth line, matches no Case
                    ' and is ignored, so only the first three lines are read.
                    For i = 0 To m_SingleTable.Count - 1
                        Select Case i
                            Case 0
                                ' Client ID is characters 0 to 10 and client name is characters 11
                                ' to 28.
                                m_ImportRow.Item(2) = m_SingleTable(i).Substring(0, 11).Trim
                                ' Trim removes the padding, so names shorter than 18 characters
                                ' are stored without trailing spaces.
                                m_ImportRow.Item(3) = m_SingleTable(i).Substring(11, 18).Trim
                                ' The fields on this line tile it without gaps from character 0 to
                                ' 130. The line must therefore be at least 131 characters long, or
                                ' Substring throws and the import stops.
                                m_ImportRow.Item(6) = ReturnNullNumeric(m_SingleTable(i).Substring(29, 6).Trim)
                                m_ImportRow.Item(9) = ReturnNullNumeric(m_SingleTable(i).Substring(35, 9).Trim)
                                m_ImportRow.Item(12) = ReturnNullNumeric(m_SingleTable(i).Substring(44, 4).Trim)
                                m_ImportRow.Item(15) = ReturnNullNumeric(m_SingleTable(i).Substring(48, 6).Trim)
                                m_ImportRow.Item(18) = ReturnNullNumeric(m_SingleTable(i).Substring(54, 9).Trim)
                                m_ImportRow.Item(21) = ReturnNullNumeric(m_SingleTable(i).Substring(63, 4).Trim)
                                m_ImportRow.Item(24) = ReturnNullNumeric(m_SingleTable(i).Substring(67, 9).Trim)
                                m_ImportRow.Item(27) = ReturnNullNumeric(m_SingleTable(i).Substring(76, 4).Trim)
                                m_ImportRow.Item(30) = ReturnNullNumeric(m_SingleTable(i).Substring(80, 8).Trim)
                                m_ImportRow.Item(33) = ReturnNullNumeric(m_SingleTable(i).Substring(88, 6).Trim)
                                m_ImportRow.Item(36) = ReturnNullNumeric(m_SingleTable(i).Substring(94, 6).Trim)
                                m_ImportRow.Item(39) = ReturnNullNumeric(m_SingleTable(i).Substring(100, 6).Trim)
                                m_ImportRow.Item(42) = ReturnNullNumeric(m_SingleTable(i).Substring(106, 9).Trim)
                                m_ImportRow.Item(45) = ReturnNullNumeric(m_SingleTable(i).Substring(115, 7).Trim)
                                m_ImportRow.Item(48) = ReturnNullNumeric(m_SingleTable(i).Substring(122, 9).Trim)
                            Case 1
                                ' L_ASGN comes from characters 6 to 19 of the YTD line, and BUS_CL
                                ' from the same characters of the TTD line.
                                m_ImportRow.Item(4) = m_SingleTable(i).Substring(6, 14).Trim
                                m_ImportRow.Item(7) = ReturnNullNumeric(m_SingleTable(i).Substring(29, 6).Trim)
                                m_ImportRow.Item(10) = ReturnNullNumeric(m_SingleTable(i).Substring(35, 9).Trim)
                                m_ImportRow.Item(13) = ReturnNullNumeric(m_SingleTable(i).Substring(44, 4).Trim)
                                m_ImportRow.Item(16) = ReturnNullNumeric(m_SingleTable(i).Substring(48, 6).Trim)
                                m_ImportRow.Item(19) = ReturnNullNumeric(m_SingleTable(i).Substring(54, 9).Trim)
                                m_ImportRow.Item(22) = ReturnNullNumeric(m_SingleTable(i).Substring(63, 4).Trim)
                                m_ImportRow.Item(25) = ReturnNullNumeric(m_SingleTable(i).Substring(67, 9).Trim)
                                m_ImportRow.Item(28) = ReturnNullNumeric(m_SingleTable(i).Substring(76, 4).Trim)
                                m_ImportRow.Item(31) = ReturnNullNumeric(m_SingleTable(i).Substring(80, 8).Trim)
                                m_ImportRow.Item(34) = ReturnNullNumeric(m_SingleTable(i).Substring(88, 6).Trim)
                                m_ImportRow.Item(37) = ReturnNullNumeric(m_SingleTable(i).Substring(94, 6).Trim)
                                m_ImportRow.Item(40) = ReturnNullNumeric(m_SingleTable(i).Substring(100, 6).Trim)
                                m_ImportRow.Item(43) = ReturnNullNumeric(m_SingleTable(i).Substring(106, 9).Trim)
                                m_ImportRow.Item(46) = ReturnNullNumeric(m_SingleTable(i).Substring(115, 7).Trim)
                                m_ImportRow.Item(49) = ReturnNullNumeric(m_SingleTable(i).Substring(122, 9).Trim)
                            Case 2
                                m_ImportRow.Item(5) = m_SingleTable(i).Substring(6, 14).Trim
                                m_ImportRow.Item(8) = ReturnNullNumeric(m_SingleTable(i).Substring(29, 6).Trim)
                                m_ImportRow.Item(11) = ReturnNullNumeric(m_SingleTable(i).Substring(35, 9).Trim)
                                m_ImportRow.Item(14) = ReturnNullNumeric(m_SingleTable(i).Substring(44, 4).Trim)
                                m_ImportRow.Item(17) = ReturnNullNumeric(m_SingleTable(i).Substring(48, 6).Trim)
                                m_ImportRow.Item(20) = ReturnNullNumeric(m_SingleTable(i).Substring(54, 9).Trim)
                                m_ImportRow.Item(23) = ReturnNullNumeric(m_SingleTable(i).Substring(63, 4).Trim)
                                m_ImportRow.Item(26) = ReturnNullNumeric(m_SingleTable(i).Substring(67, 9).Trim)
                                m_ImportRow.Item(29) = ReturnNullNumeric(m_SingleTable(i).Substring(76, 4).Trim)
                                m_ImportRow.Item(32) = ReturnNullNumeric(m_SingleTable(i).Substring(80, 8).Trim)
                                m_ImportRow.Item(35) = ReturnNullNumeric(m_SingleTable(i).Substring(88, 6).Trim)
                                m_ImportRow.Item(38) = ReturnNullNumeric(m_SingleTable(i).Substring(94, 6).Trim)
                                m_ImportRow.Item(41) = ReturnNullNumeric(m_SingleTable(i).Substring(100, 6).Trim)
                                m_ImportRow.Item(44) = ReturnNullNumeric(m_SingleTable(i).Substring(106, 9).Trim)
                                m_ImportRow.Item(47) = ReturnNullNumeric(m_SingleTable(i).Substring(115, 7).Trim)
                                m_ImportRow.Item(50) = ReturnNullNumeric(m_SingleTable(i).Substring(122, 9).Trim)
                        End Select
                    Next

                    ' The column index is found by name because it is 60 or 61, depending on which
                    ' flags are set.
                    If m_AddFileName Then
                        ' The DBFFileName column always exists here, as the same flag added it
                        ' above, so the loop always finds it and this starting 0 is always
                        ' replaced.
                        Dim m_TargetColumn As Integer = 0
                        For i = 0 To m_ImportedTable.Columns.Count - 1
                            If m_ImportedTable.Columns(i).ColumnName = "DBFFileName" Then
                                m_TargetColumn = i
                                Exit For
                            End If
                        Next
                        ' m_Location is stored as passed, path included.
                        m_ImportRow.Item(m_TargetColumn) = m_Location
                    End If

                    If m_addImportDate Then
                        ' As above, DBFImportDate was added under the same flag, so the search
                        ' always succeeds.
                        Dim m_TargetColumn As Integer = 0
                        For i = 0 To m_ImportedTable.Columns.Count - 1
                            If m_ImportedTable.Columns(i).ColumnName = "DBFImportDate" Then
                                m_TargetColumn = i
                                Exit For
                            End If
                        Next
                        ' DateTime.Now is read for each row, so rows from one file can carry
                        ' slightly different local times.
                        m_ImportRow.Item(m_TargetColumn) = DateTime.Now
                    End If

                    ' The row joins the table only after all its fields are set. If any Substring
                    ' or conversion in this block throws, this row is lost while earlier rows
                    ' remain.
                    m_ImportedTable.Rows.Add(m_ImportRow)

                Next
            Next

        Catch ex As Exception
            ' Errors are not rethrown; the caller learns of a failure only through
            ' DataFileToTableError and the log.
            GlobalVars.DataFileToTableError = "Error importing file: " & m_Location & ".  Import failed on line: " & m_LineNumber & ". " & ex.Message
            ' The same message text also goes to the log, under the source name ImportFileToTable
            ' with code 50110.
            GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Error importing file: " & m_Location & ".  Import failed on line: " & m_LineNumber & ". " & ex.Message, False, "ImportFileToTable", "Error", 50110, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try

        'Finally, return it
        m_ReturnDataTables.Add(m_ImportedTable)
        ' If reading the file fails, this is still the table the caller passed in, since it is
        ' replaced only after the read.
        m_ReturnDataTables.Add(m_StructuredTable)
        ' The list always holds two tables whether or not the Catch ran, so callers can index 0
        ' and 1 without checking its length.
        Return m_ReturnDataTables
    End Function

End Module
