' Parses fixed-layout text reports into DataTables and classifies FACS statement pages. Each
' import function reads the whole file, splits it into pages (on form-feed lines or on lines
' starting with PAGE) and fills a data table from fixed character positions. It returns that table
' followed by a second table that pairs each column name with its SQL type. A failure is caught,
' written to DataFileToTableError and the log, and the tables built so far are still returned.
' FACSStatementPage sets its Type from its banner or its contents, and FACSStatementClient tallies
' its pages by that Type. Option Compare Text makes = and Select Case comparisons ignore case, but
' String.Contains and StartsWith stay case-sensitive.
Option Compare Text

Partial Module TemplateProcessing

    ''' <summary>
    ''' Turns an empty string into DBNull.Value so it can be stored as a database null, and returns
    ''' any other text unchanged. VB string comparison treats Nothing as equal to "", so a Nothing
    ''' argument also yields DBNull.Value.
    ''' </summary>
    Private Function ReturnNothing(Value As String) As Object

        If Value = "" Then
            Return DBNull.Value
        Else
            Return Value
        End If

    End Function
    ''' <summary>
    ''' Reads a report whose pages are separated by form-feed lines, breaks each page into blocks at
    ''' empty lines, and walks each block from its first line that does not start with a dash.
    ''' Returns a two-item list: the data table (AgencyName plus the optional DBFFileName and
    ''' DBFImportDate columns), then the column/type table.
    ''' </summary>
    Private Function FACS_DebtorCash(m_MaxColLength As List(Of Integer), m_IncludeHeaders As Boolean, m_Location As String, m_Delimited As Boolean, m_Delimiter As String, m_StructuredTable As DataTable, m_AddFileName As Boolean, m_addImportDate As Boolean) As List(Of DataTable)
        Dim m_NewFileTables As New List(Of DataTable)
        Dim m_NewDataTable As New DataTable
        Dim m_count As Integer = 0
        Try
            ' The parameter is passed ByVal, so this new list stays local and the caller's list is
            ' not replaced.
            m_MaxColLength = New List(Of Integer)
            m_NewDataTable = New DataTable
            ' ReadAllLines loads the whole file at once. A missing or unreadable file throws here,
            ' and the Catch then returns an empty data table along with the structured table the
            ' caller passed in.
            Dim m_Reader() As String = IO.File.ReadAllLines(m_Location)
            Dim m_CountiesTableList As New List(Of List(Of String))
            Dim m_PageLines As New List(Of String)
            For x = 1 To m_Reader.Length - 1
                If m_Reader(x).Contains(vbFormFeed) And x > 1 Then
                    m_CountiesTableList.Add(m_PageLines)
                    m_PageLines = New List(Of String)
                Else
                    m_PageLines.Add(m_Reader(x))
                End If
            Next
            ' Adds the last page, because no trailing form feed closes it. A file with fewer than
            ' two lines gives a single empty page.
            m_CountiesTableList.Add(m_PageLines)
            ' The structured table is rebuilt here. If an exception occurs before this point, the
            ' table the caller passed in is the one returned.
            m_StructuredTable = New DataTable
            m_StructuredTable.Columns.Add("Column Name")
            m_StructuredTable.Columns.Add("Datatype")

            ' Each row of the structured table pairs a data-table column name with its SQL type.
            ' Only AgencyName is described; the optional file-name and import-date columns get no
            ' row.
            m_StructuredTable = AddRowToTable(m_StructuredTable, "AgencyName", "Varchar(100)")
            m_NewDataTable.Columns.Add("AgencyName")

            ' Optional columns are appended after the fixed ones, so the positions of the fixed
            ' columns never shift.
            If m_AddFileName Then
                m_NewDataTable.Columns.Add("DBFFileName", GetType(String))
            End If
            If m_addImportDate Then
                m_NewDataTable.Columns.Add("DBFImportDate", GetType(Date))
            End If
            For x = 0 To m_CountiesTableList.Count - 1
                Dim m_page As List(Of String) = m_CountiesTableList.Item(x)
                Dim m_blocks As New List(Of List(Of String))
                Dim m_block As New List(Of String)
                ' The first five lines of each page are skipped as header. Only an exactly empty
                ' line ends a block; a line of spaces does not. Consecutive empty lines therefore
                ' produce empty blocks, which are skipped below, and a page of five or fewer lines
                ' yields one empty block.
                For y = 5 To m_page.Count - 1
                    If m_page.Item(y) = "" Then
                        m_blocks.Add(m_block)
                        m_block = New List(Of String)
                    Else
                        m_block.Add(m_page.Item(y))
                    End If
                Next
                m_blocks.Add(m_block)
                For Each block In m_blocks
                    Dim m_attorney As Integer = 0
                    Dim m_lastattorney As Integer = 0
                    ' Finds the first line that does not start with a dash, passing over separator
                    ' rules. If every line starts with a dash, m_attorney stays 0 and the first
                    ' line is used.
                    For i = 0 To block.Count - 1
                        If Not block.Item(i).StartsWith("-") Then
                            m_attorney = i
                            m_lastattorney = i
                            Exit For
                        End If
                    Next
                    ' Skips empty blocks and blocks whose leading line contains Totals: (a
                    ' case-sensitive test). OrElse matters: for an empty block, Item(m_attorney)
                    ' would throw.
                    If block.Count = 0 OrElse block.Item(m_attorney).Contains("Totals:") Then
                        Continue For
                    End If
                    Dim m_NewRow As DataRow = m_NewDataTable.NewRow

                    For i = m_attorney To m_attorney + 1
                        If i = m_attorney + 1 AndAlso i < block.Count Then
                            If block.Item(i).Contains("Split payment") Then
                                m_lastattorney += 1
                            End If
                        End If
                        m_lastattorney += 1
                    Next
                    ' Checks each remaining line of the block against the labels by prefix, from
                    ' m_lastattorney to the end. The two Adjustment labels are told apart only by
                    ' their full wording.
                    For i = m_lastattorney To block.Count - 1
                        If block.Item(i).StartsWith("Client") Then
                        ElseIf block.Item(i).StartsWith("Agency") Then
                        ElseIf block.Item(i).StartsWith("Other Income") Then
                        ElseIf block.Item(i).StartsWith("Due Aty-Gross") Then
                        ElseIf block.Item(i).StartsWith("Adjustment increasing debtor balance") Then
                        ElseIf block.Item(i).StartsWith("Adjustment decreasing debtor balance") Then
                        End If
                    Next
                Next
            Next
        Catch ex As Exception
            ' Any exception puts the message into DataFileToTableError and logs it as an Error
            ' with event 50110. The exception is not rethrown, so execution goes on to return
            ' whatever tables exist.
            DataFileToTableError = "Error importing file: " & m_Location & ".  Import failed on line: " & m_count & ". " & ex.Message
            WriteLog(ProcessID, "", "Error importing file: " & m_Location & ".  Import failed on line: " & m_count & ". " & ex.Message, False, "ImportFileToTable", "Error", 50110, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try
        ' Fixed order: index 0 holds the data table and index 1 holds the column/type table.
        m_NewFileTables.Add(m_NewDataTable)
        m_NewFileTables.Add(m_StructuredTable)

        Return m_NewFileTables
    End Function

    ''' <summary>
    ''' Parses a stair-step analysis report into one row per age line plus one totals row per page.
    ''' Each page supplies the client (from its first line) and the DB text and month-ending date
    ''' (from its second line). Rows start at the page's eighth line and are cut from fixed
    ''' character positions. Returns the data table and the column/type table, in that order.
    ''' </summary>
    Private Function OBDAVIO_StairStepAnalysis_Short(m_MaxColLength As List(Of Integer), m_IncludeHeaders As Boolean, m_Location As String, m_Delimited As Boolean, m_Delimiter As String, m_StructuredTable As DataTable, m_AddFileName As Boolean, m_addImportDate As Boolean) As List(Of DataTable)
        Dim m_NewFileTables As New List(Of DataTable)
        Dim m_NewDataTable As New DataTable
        Dim m_count As Integer = 0
        Try
            m_MaxColLength = New List(Of Integer)
            m_NewDataTable = New DataTable
            Dim m_Reader() As String = IO.File.ReadAllLines(m_Location)
            Dim m_CountiesTableList As New List(Of List(Of String))
            Dim m_PageLines As New List(Of String)
            ' Skips the file's first line. A line starting with PAGE (case-sensitive) begins a new
            ' page and, unlike the form-feed split, is kept as that page's first line. Item(0) of
            ' every later page is therefore its PAGE line.
            For x = 1 To m_Reader.Length - 1
                If m_Reader(x).StartsWith("PAGE") And x > 1 Then
                    m_CountiesTableList.Add(m_PageLines)
                    m_PageLines = New List(Of String)
                End If
                m_PageLines.Add(m_Reader(x))
            Next
            ' Closes the last page. The first page begins with the file's second line rather than
            ' with a PAGE line.
            m_CountiesTableList.Add(m_PageLines)
            m_StructuredTable = New DataTable
            m_StructuredTable.Columns.Add("Column Name")
            m_StructuredTable.Columns.Add("Datatype")

            ' Rows are added in the same order as the data-table columns below, so row n here
            ' describes column n. The 23 entries cover columns 0 to 22.
            m_StructuredTable = AddRowToTable(m_StructuredTable, "ClientNum", "Varchar(25)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "ClientName", "Varchar(100)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "DB", "Varchar(100)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "MonthEnding", "DateTime")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "MonthYear", "DateTime")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "AssignedCount", "Int")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "AssignedAmtPlaced", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "AssignedAdjust", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "AssignedNetPlaced", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "AssignedAvg", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "Month1", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "Month2", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "Month3", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "Month4", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "Month5", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "Month6", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "Month7", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "Month8", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "Month9", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "Month10", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "Month11", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "Month12", "Decimal(18, 2)")
            m_StructuredTable = AddRowToTable(m_StructuredTable, "MonthOver12", "Decimal(18, 2)")

            ' Columns added without a type hold strings; the structured table records the intended
            ' SQL types. The positional indexes 0 to 22 used below depend on this order.
            m_NewDataTable.Columns.Add("ClientNum")
            m_NewDataTable.Columns.Add("ClientName")
            m_NewDataTable.Columns.Add("DB")
            m_NewDataTable.Columns.Add("MonthEnding")
            m_NewDataTable.Columns.Add("MonthYear")
            m_NewDataTable.Columns.Add("AssignedCount")
            m_NewDataTable.Columns.Add("AssignedAmtPlaced")
            m_NewDataTable.Columns.Add("AssignedAdjust")
            m_NewDataTable.Columns.Add("AssignedNetPlaced")
            m_NewDataTable.Columns.Add("AssignedAvg")
            m_NewDataTable.Columns.Add("Month1")
            m_NewDataTable.Columns.Add("Month2")
            m_NewDataTable.Columns.Add("Month3")
            m_NewDataTable.Columns.Add("Month4")
            m_NewDataTable.Columns.Add("Month5")
            m_NewDataTable.Columns.Add("Month6")
            m_NewDataTable.Columns.Add("Month7")
            m_NewDataTable.Columns.Add("Month8")
            m_NewDataTable.Columns.Add("Month9")
            m_NewDataTable.Columns.Add("Month10")
            m_NewDataTable.Columns.Add("Month11")
            m_NewDataTable.Columns.Add("Month12")
            m_NewDataTable.Columns.Add("MonthOver12")

            If m_AddFileName Then
                m_NewDataTable.Columns.Add("DBFFileName", GetType(String))
            End If
            If m_addImportDate Then
                m_NewDataTable.Columns.Add("DBFImportDate", GetType(Date))
            End If
            ' Every page, including the first, is read as one client block whose first two lines
            ' are headers.
            For Each block In m_CountiesTableList
                ' The client is the text between the first and second colon of the page's first
                ' line. A line with no colon makes m_parts(1) throw, which ends the whole import
                ' through the Catch.
                Dim m_parts As String() = Split(block.Item(0), ":")
                Dim ClientNum As String = ""
                Dim ClientName As String = ""
                ' Under Option Compare Text this match ignores case. The agency-wide totals page
                ' has no client number, so the label itself becomes ClientNum.
                If m_parts(1).Trim = "AGENCY TOTALS" Then
                    ClientNum = m_parts(1).Trim
                    ClientName = ""
                Else
                    ' Splits at the first dash. Example: " 1234 - ACME CO" trims to "1234 - ACME
                    ' CO" with the dash at index 5, giving ClientNum "1234". ClientName becomes
                    ' "ACME CO" after every "- " is removed. With no dash, IndexOf returns -1 and
                    ' Substring throws.
                    ClientNum = m_parts(1).Trim.Substring(0, m_parts(1).Trim.IndexOf("-")).Trim
                    ClientName = m_parts(1).Trim.Substring(m_parts(1).Trim.IndexOf("-"), m_parts(1).Trim.Length - m_parts(1).Trim.IndexOf("-")).Replace("- ", "")
                End If
                ' The second line must be at least 132 characters long. Characters 122 to 131 hold
                ' a date as MM-DD-YY, which is rebuilt as MM/DD/20YY by assuming the 2000s.
                Dim MonthEnding_Parts As String() = Split(block.Item(1).Substring(122, 10).Trim, "-")
                Dim MonthEnding As String = MonthEnding_Parts(0) & "/" & MonthEnding_Parts(1) & "/20" & MonthEnding_Parts(2)
                ' The first 109 characters of the same line, trimmed, become DB on every row of
                ' this page.
                Dim DB As String = block.Item(1).Substring(0, 109).Trim

                ' Data begins at index 7; earlier lines are page heading. Each non-blank line is
                ' one age row. The first blank or all-space line means the next line is the totals
                ' row, after which the page is finished.
                For y = 7 To block.Count - 1
                    If block.Item(y).Trim = "" Then
                        ' Moves the loop variable to the line after the blank. If the blank is the
                        ' page's last line, Item(y) throws and the import stops in the Catch.
                        y = y + 1
                        Dim m_NewRow As DataRow = m_NewDataTable.NewRow
                        ' The totals row carries only the page identity and Month1 to MonthOver12.
                        ' MonthYear and the Assigned columns (indexes 4 to 9) stay null.
                        m_NewRow.Item(0) = ClientNum
                        m_NewRow.Item(1) = ClientName
                        m_NewRow.Item(2) = DB
                        m_NewRow.Item(3) = MonthEnding
                        ' The twelve month buckets and MonthOver12 are consecutive 6-character
                        ' fields from character 54 to 131. Field k (counting from 0) starts at 54
                        ' + 6k, so index 22 reads characters 126 to 131. Each value goes through
                        ' ReturnNullNumeric and then has its commas removed.
                        m_NewRow.Item(10) = ReturnNullNumeric(block.Item(y).Substring(54, 6).Trim).Replace(",", "")
                        m_NewRow.Item(11) = ReturnNullNumeric(block.Item(y).Substring(60, 6).Trim).Replace(",", "")
                        m_NewRow.Item(12) = ReturnNullNumeric(block.Item(y).Substring(66, 6).Trim).Replace(",", "")
                        m_NewRow.Item(13) = ReturnNullNumeric(block.Item(y).Substring(72, 6).Trim).Replace(",", "")
                        m_NewRow.Item(14) = ReturnNullNumeric(block.Item(y).Substring(78, 6).Trim).Replace(",", "")
                        m_NewRow.Item(15) = ReturnNullNumeric(block.Item(y).Substring(84, 6).Trim).Replace(",", "")
                        m_NewRow.Item(16) = ReturnNullNumeric(block.Item(y).Substring(90, 6).Trim).Replace(",", "")
                        m_NewRow.Item(17) = ReturnNullNumeric(block.Item(y).Substring(96, 6).Trim).Replace(",", "")
                        m_NewRow.Item(18) = ReturnNullNumeric(block.Item(y).Substring(102, 6).Trim).Replace(",", "")
                        m_NewRow.Item(19) = ReturnNullNumeric(block.Item(y).Substring(108, 6).Trim).Replace(",", "")
                        m_NewRow.Item(20) = ReturnNullNumeric(block.Item(y).Substring(114, 6).Trim).Replace(",", "")
                        m_NewRow.Item(21) = ReturnNullNumeric(block.Item(y).Substring(120, 6).Trim).Replace(",", "")
                        m_NewRow.Item(22) = ReturnNullNumeric(block.Item(y).Substring(126, 6).Trim).Replace(",", "")
                        m_NewDataTable.Rows.Add(m_NewRow)
                        ' Stops reading this page, so any lines after the totals row are ignored.
                        Exit For
                    Else
                        ' The first five characters hold the age month as MM-YY, which becomes
                        ' MM/01/20YY, the first day of that month.
                        Dim m_AgeParts As String() = Split(block.Item(y).Substring(0, 5).Trim, "-")
                        Dim m_NewRow As DataRow = m_NewDataTable.NewRow
                        m_NewRow.Item(0) = ClientNum
                        m_NewRow.Item(1) = ClientName
                        m_NewRow.Item(2) = DB
                        m_NewRow.Item(3) = MonthEnding
                        m_NewRow.Item(4) = m_AgeParts(0) & "/01/20" & m_AgeParts(1)
                        ' The Assigned fields have different widths: count 5–12 (8), amount placed
                        ' 13–23 (11), adjustment 24–32 (9), net placed 33–43 (11) and average
                        ' 44–53 (10), ending where Month1 begins. A line shorter than 132
                        ' characters throws on a later Substring. That ends the import, but rows
                        ' already added stay in the table.
                        m_NewRow.Item(5) = ReturnNullNumeric(block.Item(y).Substring(5, 8).Trim).Replace(",", "")
                        m_NewRow.Item(6) = ReturnNullNumeric(block.Item(y).Substring(13, 11).Trim).Replace(",", "")
                        m_NewRow.Item(7) = ReturnNullNumeric(block.Item(y).Substring(24, 9).Trim).Replace(",", "")
                        m_NewRow.Item(8) = ReturnNullNumeric(block.Item(y).Substring(33, 11).Trim).Replace(",", "")
                        m_NewRow.Item(9) = ReturnNullNumeric(block.Item(y).Substring(44, 10).Trim).Replace(",", "")
                        m_NewRow.Item(10) = ReturnNullNumeric(block.Item(y).Substring(54, 6).Trim).Replace(",", "")
                        m_NewRow.Item(11) = ReturnNullNumeric(block.Item(y).Substring(60, 6).Trim).Replace(",", "")
                        m_NewRow.Item(12) = ReturnNullNumeric(block.Item(y).Substring(66, 6).Trim).Replace(",", "")
                        m_NewRow.Item(13) = ReturnNullNumeric(block.Item(y).Substring(72, 6).Trim).Replace(",", "")
                        m_NewRow.Item(14) = ReturnNullNumeric(block.Item(y).Substring(78, 6).Trim).Replace(",", "")
                        m_NewRow.Item(15) = ReturnNullNumeric(block.Item(y).Substring(84, 6).Trim).Replace(",", "")
                        m_NewRow.Item(16) = ReturnNullNumeric(block.Item(y).Substring(90, 6).Trim).Replace(",", "")
                        m_NewRow.Item(17) = ReturnNullNumeric(block.Item(y).Substring(96, 6).Trim).Replace(",", "")
                        m_NewRow.Item(18) = ReturnNullNumeric(block.Item(y).Substring(102, 6).Trim).Replace(",", "")
                        m_NewRow.Item(19) = ReturnNullNumeric(block.Item(y).Substring(108, 6).Trim).Replace(",", "")
                        m_NewRow.Item(20) = ReturnNullNumeric(block.Item(y).Substring(114, 6).Trim).Replace(",", "")
                        m_NewRow.Item(21) = ReturnNullNumeric(block.Item(y).Substring(120, 6).Trim).Replace(",", "")
                        m_NewRow.Item(22) = ReturnNullNumeric(block.Item(y).Substring(126, 6).Trim).Replace(",", "")
                        m_NewDataTable.Rows.Add(m_NewRow)
                    End If

                Next
            Next
        Catch ex As Exception
            ' Handled the same way as the debtor-cash import: the error is recorded and logged,
            ' and rows added before the failing line remain in the returned table.
            DataFileToTableError = "Error importing file: " & m_Location & ".  Import failed on line: " & m_count & ". " & ex.Message
            WriteLog(ProcessID, "", "Error importing file: " & m_Location & ".  Import failed on line: " & m_count & ". " & ex.Message, False, "ImportFileToTable", "Error", 50110, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try
        ' Index 0 holds the data table and index 1 holds the column/type table.
        m_NewFileTables.Add(m_NewDataTable)
        m_NewFileTables.Add(m_StructuredTable)

        Return m_NewFileTables
    End Function

    ''' <summary>
    ''' Tracks, for four amount columns, the smallest and largest positions seen across calls. It
    ''' rejects any set of positions that would make neighbouring column ranges touch or overlap.
    ''' Include reads only the first four entries of each array.
    ''' </summary>
    Private Class FACSBAmountLayout
        ''' <summary>
        ''' ReadOnly fixes only the array references; Include changes their elements in place.
        ''' </summary>
        Public ReadOnly Minimum() As Integer
        Public ReadOnly Maximum() As Integer

        Public Sub New(positions() As Integer)
            ' Both bounds start as separate copies, so a later change to the caller's array or to
            ' one bound does not affect the other. The constructor does not check ordering; only
            ' Include does.
            Minimum = CType(positions.Clone(), Integer())
            Maximum = CType(positions.Clone(), Integer())
        End Sub

        ''' <summary>
        ''' Widens each column's range to cover the new positions, then requires each column's
        ''' maximum to be strictly below the next column's minimum. Example: starting from
        ''' {10,20,30,40}, including {12,18,30,45} gives minimum {10,18,30,40} and maximum
        ''' {12,20,30,45}, which passes. Including a first position of 25 would raise maximum(0) to
        ''' 25, which is not below minimum(1) of 20, so it throws.
        ''' </summary>
        Public Sub Include(positions() As Integer)
            For column = 0 To 3
                Minimum(column) = Math.Min(Minimum(column), positions(column))
                Maximum(column) = Math.Max(Maximum(column), positions(column))
            Next
            ' Ranges are widened before this check, so after a throw the layout keeps the widened
            ' bounds.
            For column = 0 To 2
                If Maximum(column) >= Minimum(column + 1) Then
                    Throw New FormatException("Overlapping FACS B summary amount columns.")
                End If
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Uses the same range tracking and overlap rule as FACSBAmountLayout; only the exception
    ''' message differs.
    ''' </summary>
    Private Class FACSCAmountLayout
        Public ReadOnly Minimum() As Integer
        Public ReadOnly Maximum() As Integer

        Public Sub New(positions() As Integer)
            Minimum = CType(positions.Clone(), Integer())
            Maximum = CType(positions.Clone(), Integer())
        End Sub

        ''' <summary>
        ''' An array with fewer than four entries throws IndexOutOfRangeException after the columns
        ''' it does have are updated, before any overlap check runs.
        ''' </summary>
        Public Sub Include(positions() As Integer)
            For column = 0 To 3
                Minimum(column) = Math.Min(Minimum(column), positions(column))
                Maximum(column) = Math.Max(Maximum(column), positions(column))
            Next
            For column = 0 To 2
                If Maximum(column) >= Minimum(column + 1) Then
                    Throw New FormatException("Overlapping FACS C summary amount columns.")
                End If
            Next
        End Sub
    End Class

#Region "FACS Statements"

    ''' <summary>
    ''' FACS statement lines for a single page and the type
    ''' of statement on that page.
    ''' </summary>
    Public Class FACSStatementPage
        ''' <summary>
        ''' Flag for a page whose statement type is missing.
        ''' </summary>
        Public Property MissingType As Boolean

        ''' <summary>
        ''' Determines and sets "Type" based on the banner text on
        ''' line 18 of the page, or else on the page contents.
        ''' </summary>
        Public Sub SetType()
            ' A page shorter than 18 lines keeps its current Type, and PreviousPage is not
            ' updated.
            If Lines.Count <= 17 Then
                Exit Sub
            End If
            ' Index 17 is the banner line. Surrounding spaces are trimmed, and both ToUpper and
            ' the Text compare make the match ignore case.
            Select Case Lines.Item(17).Trim.ToUpper
                Case "DIRECT PAYMENT STATEMENT"
                    Type = "Direct Payment Statement"
                Case "NSF ON DIRECT PAYMENT STATEMENT"
                    Type = "NSF on Direct Payment Statement"
                Case "NSF STATEMENT"
                    Type = "NSF Statement"
                Case "COR STATEMENT"
                    Type = "COR Statement"
                Case "COR ON DIRECT PAYMENT STATEMENT"
                    Type = "COR on Direct Payment Statement"
                Case "COURT COST STATEMENT"
                    Type = "Court Cost Statement"
                Case "COURT COST RECOVERED STATEMENT"
                    Type = "Court Cost Recovered Statement"
                Case "LEGAL PAYMENT STATEMENT"
                    Type = "Legal Payment Statement"

                Case "REGULAR SUMMARY STATEMENT"
                    Type = "Regular Summary Statement"
                Case "NSF SUMMARY STATEMENT"
                    Type = "NSF Summary Statement"
                Case "COR SUMMARY STATEMENT"
                    Type = "COR Summary Statement"
                Case "COR ON DIRECT PAYMENT SUMMARY STATEMENT"
                    Type = "COR on Direct Payment Summary Statement"
                Case "COURT COST SUMMARY STATEMENT"
                    Type = "Court Cost Summary Statement"
                Case "COURT COST RECOVERED SUMMARY STATEMENT"
                    Type = "Court Cost Recovered Summary Statement"
                Case "LEGAL PAYMENT SUMMARY STATEMENT"
                    Type = "Legal Payment Summary Statement"

                Case "DIRECT PAYMENT SUMMARY STATEMENT"
                    Type = "Direct Payment Summary Statement"
                Case "SUMMARY STATEMENT"
                    Type = "Summary Statement"
                Case Else
                    ' Not yet known.  Examine page contents.
                    For Each m_line In Lines
                        ' With no recognised banner, a page that contains either summary marker (a
                        ' case-sensitive test) becomes a Summary Statement.
                        If m_line.Contains("SUMMARY TOTALS CURRENT PERIOD") _
                        Or m_line.Contains("TOTAL FROM PRIOR STATEMENTS") Then
                            Type = "Summary Statement"
                            Exit For
                        End If
                    Next
                    ' A Type that is still Nothing also equals "" here, so a fresh page becomes
                    ' Standard. A Type already set by an earlier call is kept.
                    If Type = "" Then
                        Type = "Standard"
                    End If
            End Select
            ' Stores the resolved type in PreviousPage after every classification that reaches
            ' this point.
            PreviousPage = Type
        End Sub
        ''' <summary>Lines forming the page of the report.</summary>
        Public Property Lines As List(Of String)
        ''' <summary>Statement type.</summary>
        Public Property Type As String
        ''' <summary>Default constructor.</summary>
        Public Sub New()
            ' Starts with an empty list, so SetType exits early on a page with no lines instead of
            ' failing.
            Lines = New List(Of String)
        End Sub
    End Class
    ''' <summary>Pages of one client's FACS statement and the
    ''' counts of its page types.</summary>
    Partial Public Class FACSStatementClient
        Private m_Pages As List(Of FACSStatementPage)
        Private m_Client As String
        ''' <summary>
        ''' Per-type page counters. SetCounts increments most of them, and Resetcounts zeroes all of
        ''' them.
        ''' </summary>
        Private m_CourtStatement As Integer
        Private m_Regular As Integer
        Private m_DirectStatement As Integer
        Private m_NSFonDirectPaymentStatement As Integer
        Private m_NSFStatement As Integer
        Private m_DirectSummaryStatement As Integer
        Private m_CurrentPage As Integer
        Private m_Standard As Integer
        Private m_Legal As Integer
        Private m_SummaryStatement As Integer
        Private m_LegalPaymentSummaryStatement As Integer
        Private m_CourtCostRecoveredSummaryStatement As Integer
        Private m_CourtCostSummaryStatement As Integer
        Private m_COROnDirectPaymentSummaryStatement As Integer
        Private m_CORSummaryStatement As Integer
        Private m_NSFSummaryStatement As Integer
        Private m_LegalPaymentStatement As Integer
        Private m_CourtCostRecoveredStatement As Integer
        Private m_CourtCostStatement As Integer
        Private m_COROnDirectPaymentStatement As Integer
        Private m_CORStatement As Integer

        Public Sub New()
            ' The empty list lets SetCounts run on a new client, adding nothing.
            m_Pages = New List(Of FACSStatementPage)
        End Sub

        ''' <summary>
        ''' Zeroes every counter, including CurrentPage. Call it before SetCounts when recounting,
        ''' because SetCounts only adds.
        ''' </summary>
        Public Sub Resetcounts()
            m_CourtStatement = 0
            m_Regular = 0
            m_DirectStatement = 0
            m_NSFonDirectPaymentStatement = 0
            m_NSFStatement = 0
            m_DirectSummaryStatement = 0
            m_CurrentPage = 0
            m_Standard = 0
            m_Legal = 0
            m_SummaryStatement = 0
            m_LegalPaymentSummaryStatement = 0
            m_CourtCostRecoveredSummaryStatement = 0
            m_CourtCostSummaryStatement = 0
            m_COROnDirectPaymentSummaryStatement = 0
            m_CORSummaryStatement = 0
            m_NSFSummaryStatement = 0
            m_LegalPaymentStatement = 0
            m_CourtCostRecoveredStatement = 0
            m_CourtCostStatement = 0
            m_COROnDirectPaymentStatement = 0
            m_CORStatement = 0
        End Sub
        ''' <summary>
        ''' Adds one to a counter for each page according to its Type, matching without regard to
        ''' case. Any Type not listed, including Standard and a Type never set, counts as Standard.
        ''' CourtStatement, Legal and CurrentPage are left unchanged.
        ''' </summary>
        Public Sub SetCounts()
            ' If Pages has been set to Nothing, this For Each throws.
            For Each m_page In m_Pages
                Select Case m_page.Type
                    Case "Direct Payment Statement"
                        m_DirectStatement += 1
                    Case "Regular Summary Statement"
                        m_Regular += 1
                    Case "Direct Payment Summary Statement"
                        m_DirectSummaryStatement += 1
                    Case "Summary Statement"
                        m_SummaryStatement += 1
                    Case "NSF on Direct Payment Statement"
                        m_NSFonDirectPaymentStatement += 1
                    Case "NSF Statement"
                        m_NSFStatement += 1
                    Case "COR Statement"
                        m_CORStatement += 1
                    Case "COR on Direct Payment Statement"
                        m_COROnDirectPaymentStatement += 1
                    Case "Court Cost Statement"
                        m_CourtCostStatement += 1
                    Case "Court Cost Recovered Statement"
                        m_CourtCostRecoveredStatement += 1
                    Case "Legal Payment Statement"
                        m_LegalPaymentStatement += 1
                    Case "NSF Summary Statement"
                        m_NSFSummaryStatement += 1
                    Case "COR Summary Statement"
                        m_CORSummaryStatement += 1
                    Case "COR on Direct Payment Summary Statement"
                        m_COROnDirectPaymentSummaryStatement += 1
                    Case "Court Cost Summary Statement"
                        m_CourtCostSummaryStatement += 1
                    Case "Court Cost Recovered Summary Statement"
                        m_CourtCostRecoveredSummaryStatement += 1
                    Case "Legal Payment Summary Statement"
                        m_LegalPaymentSummaryStatement += 1
                    Case Else
                        m_Standard += 1
                End Select
            Next
        End Sub

        ''' <summary>The pages from the document.</summary>
        Public Property Pages As List(Of FACSStatementPage)
            Get
                Return m_Pages
            End Get
            Set(value As List(Of FACSStatementPage))
                ' Replaces the whole list. The counters are not recalculated until SetCounts runs.
                m_Pages = value
            End Set
        End Property
        ''' <summary>Client ID.</summary>
        Public Property Client As String
            Get
                Return m_Client
            End Get
            Set(value As String)
                m_Client = value
            End Set
        End Property

        Public Property CourtStatement As Integer
            Get
                Return m_CourtStatement
            End Get
            Set(value As Integer)
                m_CourtStatement = value
            End Set
        End Property
        ''' <summary>
        ''' Number of pages typed Regular Summary Statement, counted by SetCounts.
        ''' </summary>
        Public Property Regular As Integer
            Get
                Return m_Regular
            End Get
            Set(value As Integer)
                m_Regular = value
            End Set
        End Property
        Public Property DirectStatement As Integer
            Get
                Return m_DirectStatement
            End Get
            Set(value As Integer)
                m_DirectStatement = value
            End Set
        End Property
        Public Property NSFonDirectPaymentStatement As Integer
            Get
                Return m_NSFonDirectPaymentStatement
            End Get
            Set(value As Integer)
                m_NSFonDirectPaymentStatement = value
            End Set
        End Property
        Public Property NSFStatement As Integer
            Get
                Return m_NSFStatement
            End Get
            Set(value As Integer)
                m_NSFStatement = value
            End Set
        End Property
        Public Property DirectSummaryStatement As Integer
            Get
                Return m_DirectSummaryStatement
            End Get
            Set(value As Integer)
                m_DirectSummaryStatement = value
            End Set
        End Property
        ''' <summary>
        ''' SetCounts never changes this value; Resetcounts sets it to 0.
        ''' </summary>
        Public Property CurrentPage As Integer
            Get
                Return m_CurrentPage
            End Get
            Set(value As Integer)
                m_CurrentPage = value
            End Set
        End Property
        ''' <summary>
        ''' Counts pages whose Type matched none of the named statement types.
        ''' </summary>
        Public Property Standard As Integer
            Get
                Return m_Standard
            End Get
            Set(value As Integer)
                m_Standard = value
            End Set
        End Property
        Public Property Legal As Integer
            Get
                Return m_Legal
            End Get
            Set(value As Integer)
                m_Legal = value
            End Set
        End Property

    End Class

#End Region

End Module
