Option Compare Text
Imports DevExpress.Data.Async.Helpers
Imports System.IO
Imports System.Reflection.Emit
Imports System.Text.Json

Partial Module TemplateProcessing

  ''' <summary>
  ''' Returns the data table first and the structured table second. The incoming m_MaxColLength and
  ''' m_StructuredTable values are replaced inside the Try, so only a failure while reading the file
  ''' leaves the caller's m_StructuredTable in the result. Exceptions from the body are caught
  ''' below, so a bad file yields a partly filled table plus an error message in GlobalVars rather
  ''' than an exception.
  ''' </summary>
  Private Function OBDAVIO_ClientStatement(ByVal m_MaxColLength As List(Of Integer), ByVal m_IncludeHeaders As Boolean, ByVal m_Location As String, ByVal m_Delimited As Boolean, ByVal m_Delimiter As String, ByVal m_StructuredTable As DataTable, ByVal m_AddFileName As Boolean, ByVal m_addImportDate As Boolean) As List(Of DataTable)

    Dim lst_Dts As New List(Of DataTable)
    Dim m_Dt As New DataTable
    Dim m_impLine As Integer = 0

    Try
      m_MaxColLength = New List(Of Integer)
      m_Dt = New DataTable

      Dim m_Lines() As String
      m_Lines = System.IO.File.ReadAllLines(m_Location)


      ' Rows are added in the same order as the m_Dt columns below, so row n describes column n;
      ' the optional DBFFileName and DBFImportDate columns get no row here.
      m_StructuredTable = New DataTable
      m_StructuredTable.Columns.Add("Column Name")
      m_StructuredTable.Columns.Add("Datatype")

      m_StructuredTable = AddRowToTable(m_StructuredTable, "StatementFrom", "DateTime")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "Client", "Varchar(15)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "RemitType", "Varchar(50)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "TransactionDate", "DateTime")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "Name", "Varchar(150)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "CD", "Varchar(2)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "Status", "Varchar(3)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "AmountPaidUS", "Decimal(18, 2)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "AmountPaidYou", "Decimal(18, 2)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "AmountDueUS", "Decimal(18, 2)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "AmountDueYou", "Decimal(18, 2)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "ClientReferenceNumber", "Varchar(50)")

      m_StructuredTable = AddRowToTable(m_StructuredTable, "GrossCollections", "Decimal(18, 2)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "CheckEnclosed", "Decimal(18, 2)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "RemitCheck", "Decimal(18, 2)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "January", "Decimal(18, 2)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "February", "Decimal(18, 2)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "March", "Decimal(18, 2)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "April", "Decimal(18, 2)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "May", "Decimal(18, 2)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "June", "Decimal(18, 2)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "July", "Decimal(18, 2)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "August", "Decimal(18, 2)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "September", "Decimal(18, 2)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "October", "Decimal(18, 2)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "November", "Decimal(18, 2)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "December", "Decimal(18, 2)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "Prior", "Decimal(18, 2)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "Balance", "Decimal(18, 2)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "PrintComment", "Varchar(100)")

      m_StructuredTable = AddRowToTable(m_StructuredTable, "TotalPrincipalCollected", "Decimal(18, 2)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "TotalCollected", "Decimal(18, 2)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "TotalChecks", "Decimal(18, 2)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "TotalDueUs", "Decimal(18, 2)")

      m_StructuredTable = AddRowToTable(m_StructuredTable, "ClientName", "Varchar(100)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "ClientAddress", "Varchar(100)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "ClientCity", "Varchar(50)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "ClientState", "Varchar(2)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "ClientZip", "Varchar(10)")

      m_StructuredTable = AddRowToTable(m_StructuredTable, "DB", "Varchar(100)")

      m_StructuredTable = AddRowToTable(m_StructuredTable, "Salesman", "Varchar(50)")

      m_StructuredTable = AddRowToTable(m_StructuredTable, "AgencyAddress", "Varchar(100)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "AgencyCityStateZip", "Varchar(50)")
      m_StructuredTable = AddRowToTable(m_StructuredTable, "AgencyPhone", "Varchar(50)")

      m_StructuredTable = AddRowToTable(m_StructuredTable, "StatementTo", "DateTime")


      ' Later code writes many fields by ordinal (0 to 44), so these columns must keep this order;
      ' inserting or moving one shifts every positional write. Text assigned to the DateTime
      ' columns must convert to a date, or the assignment throws and ends the import.
      m_Dt.Columns.Add("StatementFrom", GetType(DateTime))
      m_Dt.Columns.Add("Client")
      m_Dt.Columns.Add("RemitType")
      m_Dt.Columns.Add("TransactionDate", GetType(DateTime))
      m_Dt.Columns.Add("Name", GetType(String))
      m_Dt.Columns.Add("CD", GetType(String))
      m_Dt.Columns.Add("Status", GetType(String))
      m_Dt.Columns.Add("AmountPaidUS", GetType(Decimal))
      m_Dt.Columns.Add("AmountPaidYou", GetType(Decimal))
      m_Dt.Columns.Add("AmountDueUS", GetType(Decimal))
      m_Dt.Columns.Add("AmountDueYou", GetType(Decimal))
      m_Dt.Columns.Add("ClientReferenceNumber", GetType(String))
      m_Dt.Columns.Add("GrossCollections", GetType(String))
      m_Dt.Columns.Add("CheckEnclosed", GetType(String))
      m_Dt.Columns.Add("RemitCheck", GetType(String))
      m_Dt.Columns.Add("January", GetType(Decimal))
      m_Dt.Columns.Add("February", GetType(Decimal))
      m_Dt.Columns.Add("March", GetType(Decimal))
      m_Dt.Columns.Add("April", GetType(Decimal))
      m_Dt.Columns.Add("May", GetType(Decimal))
      m_Dt.Columns.Add("June", GetType(Decimal))
      m_Dt.Columns.Add("July", GetType(Decimal))
      m_Dt.Columns.Add("August", GetType(Decimal))
      m_Dt.Columns.Add("September", GetType(Decimal))
      m_Dt.Columns.Add("October", GetType(Decimal))
      m_Dt.Columns.Add("November", GetType(Decimal))
      m_Dt.Columns.Add("December", GetType(Decimal))
      m_Dt.Columns.Add("Prior", GetType(Decimal))
      m_Dt.Columns.Add("Balance", GetType(Decimal))
      m_Dt.Columns.Add("PrintComment", GetType(String))

      m_Dt.Columns.Add("TotalPrincipalCollected", GetType(Decimal))
      m_Dt.Columns.Add("TotalCollected", GetType(Decimal))
      m_Dt.Columns.Add("TotalChecks", GetType(Decimal))
      m_Dt.Columns.Add("TotalDueUs", GetType(Decimal))

      m_Dt.Columns.Add("ClientName", GetType(String))
      m_Dt.Columns.Add("ClientAddress", GetType(String))
      m_Dt.Columns.Add("ClientCity", GetType(String))
      m_Dt.Columns.Add("ClientState", GetType(String))
      m_Dt.Columns.Add("ClientZip", GetType(String))

      m_Dt.Columns.Add("DB", GetType(String))

      m_Dt.Columns.Add("Salesman", GetType(String))

      m_Dt.Columns.Add("AgencyAddress", GetType(String))
      m_Dt.Columns.Add("AgencyCityStateZip", GetType(String))
      m_Dt.Columns.Add("AgencyPhone", GetType(String))

      m_Dt.Columns.Add("StatementTo", GetType(DateTime))

      ' Both optional columns come after StatementTo at ordinal 44, so DBFFileName is 45, and
      ' DBFImportDate is 45 or 46 depending on whether the file-name column was added.
      If m_AddFileName = True Then
        m_Dt.Columns.Add("DBFFileName", GetType(String))
      End If

      If m_addImportDate = True Then
        m_Dt.Columns.Add("DBFImportDate", GetType(DateTime))
      End If


      'Get The header lines only
      Dim StatementHeaders As New List(Of String)
      ' Walks backwards from the last line, stopping at index 50 at the latest, and keeps lines up
      ' to and including the first one that starts with the dashed rule. Example: in a 300-line
      ' file whose rule is at index 290, indices 299 down to 290 are kept. A file of 50 lines or
      ' fewer keeps nothing, and the later StatementHeaders(3) lookup then fails.
      For i = m_Lines.Length - 1 To 50 Step -1

        If m_Lines(i).StartsWith("  ---------------------------------------------------------------------------------------------") Then
          StatementHeaders.Add(m_Lines(i))
          Exit For
        Else
          StatementHeaders.Add(m_Lines(i))
        End If
      Next
      ' After reversing, index 0 is the dashed rule and the rest follow file order, so the fixed
      ' indices 3 and 6 used for each summary row count from that rule.
      StatementHeaders.Reverse()

      'Go through the file and find the footers and break them into line items

      Dim Statements As New List(Of List(Of String))
      Dim Footers As New List(Of List(Of String))

      Dim StatementPage As New List(Of String)
      Dim StatementFooter As New List(Of String)
      ' Each line goes into the current page before the marker test, so the marker line is both
      ' the last line of its statement and the first line of its footer.
      For y = 0 To m_Lines.Length - 1
        ' One-based line number reported by the error handler if this loop fails.
        m_impLine = y + 1

        StatementPage.Add(m_Lines(y))
        If m_Lines(y).Replace("-", "").Trim = "FINAL VOUCHER PAGE" Then 'IF we found the beginning of the footer section

          Statements.Add(StatementPage)
          StatementPage = New List(Of String)

          ' Takes the marker line and the nine after it; a marker within nine lines of the end
          ' sends m_Lines(f) out of range. Lines after the last marker never reach Statements.
          For f = y To y + 9
            StatementFooter.Add(m_Lines(f))
          Next

          Footers.Add(StatementFooter)
          StatementFooter = New List(Of String)
          ' Changing the For counter in VB moves the loop itself, so the nine footer lines are not
          ' added to the next statement page and the next iteration starts ten lines past the
          ' marker.
          y = y + 9
        End If

      Next
      ' Later steps work on the split statements, not on file lines, so their failures name no line.
      m_impLine = 0

      'Determine the "break" point for when the statement is continued on the next page
      Dim m_Break As String = m_Lines(1).Trim ' Should always be on line 2 of the statement pages
      Dim m_IsFirstPage As Boolean = True
      Dim m_statementCounter As Integer = 0
      For Each statement In Statements
        Dim m_SubStatementPage As New List(Of List(Of String))
        Dim m_Line As New List(Of String)

        Dim m_Statementfrom As String = ""
        Dim m_StatementTo As String = ""
        Dim m_TransactionDate As String = ""
        Dim m_Client As String = ""
        Dim m_CodAddress As String = ""
        Dim m_CodHeader As String = ""
        Dim m_ClientName As String = ""
        Dim m_ClientAddress As String = ""
        Dim m_ClientCity As String = ""
        Dim m_ClientState As String = ""
        Dim m_ClientZip As String = ""
        Dim m_FinancialClientName As String = ""
        Dim m_FinancialDBAName As String = ""
        Dim m_FinancialHeader As String = ""

        ' A line equal to the break line after trimming closes the current group and opens the
        ' next one, which begins with that break line.
        For q = 0 To statement.Count - 1

          ' The q > 1 test keeps a break line at the top of a statement (index 0, or index 1 in
          ' the file's first statement) from closing an empty first group.
          If statement(q).Trim = m_Break And q > 1 Then
            m_SubStatementPage.Add(m_Line)
            m_Line = New List(Of String)
          ElseIf q = statement.Count - 1 Then
            m_SubStatementPage.Add(m_Line)
            m_Line = New List(Of String)
          End If


          If statement(q).Replace("-", "").Trim = "FINAL VOUCHER PAGE" Then
            m_Line.Add(statement(q))
            m_SubStatementPage.Add(m_Line)
            Exit For
          Else
            m_Line.Add(statement(q))
          End If

        Next

        ' Stays True until the first detail line of the statement's first page group is taken, so
        ' the header parse and the summary row happen once per statement. If that group has an
        ' empty line at the start offset, the flag stays set and the next group is parsed as a
        ' header too.
        Dim m_IsNewSubStatement As Boolean = True
        For Each SubStatementPage In m_SubStatementPage
          Dim m_SubStatementLine As New List(Of List(Of String))
          Dim m_CodeLinesSection As New List(Of String)
          ' Detail lines begin at index 21 of a page group, or at 22 on the file's first page
          ' group.
          Dim m_StartingLine As Integer = 21
          If m_IsNewSubStatement = True Then

            Dim m_CodLine As List(Of String) = Nothing
            Dim m_DataRow As DataRow = Nothing

            If m_IsFirstPage = True Then

              m_FinancialClientName = SubStatementPage(1).Trim
              m_FinancialDBAName = SubStatementPage(2).Trim
              m_FinancialHeader = SubStatementPage(3).Trim

              m_CodHeader = SubStatementPage(4).Trim
              ' Every Substring needs the line to reach start plus length characters; a shorter
              ' line throws and the whole import stops at this statement.
              m_Client = SubStatementPage(11).Substring(80, 14).Trim

              Dim m_CodHeader_StatementFrom_TransactionDate() As String
              ' The 20 characters are split around "TO", matched case-insensitively, and each
              ' half's dash-separated parts a-b-c become a/b/20c. Example: "03-01-24 TO 03-31-24"
              ' gives StatementFrom 03/01/2024 and StatementTo 03/31/2024, apart from surrounding
              ' spaces.
              m_CodHeader_StatementFrom_TransactionDate = Split(SubStatementPage(12).Substring(74, 20), "TO", -1, CompareMethod.Text)

              Dim m_CodeHeader_StatementFrom() As String
              m_CodeHeader_StatementFrom = Split(m_CodHeader_StatementFrom_TransactionDate(0), "-", -1, CompareMethod.Text)
              m_Statementfrom = m_CodeHeader_StatementFrom(0) & "/" & m_CodeHeader_StatementFrom(1) & "/20" & m_CodeHeader_StatementFrom(2)
              Dim m_CodeHeader_TransactionDate() As String
              m_CodeHeader_TransactionDate = Split(m_CodHeader_StatementFrom_TransactionDate(1), "-", -1, CompareMethod.Text)
              m_StatementTo = m_CodeHeader_TransactionDate(0) & "/" & m_CodeHeader_TransactionDate(1) & "/20" & m_CodeHeader_TransactionDate(2)
              m_TransactionDate = SubStatementPage(13).Substring(69, 10).Trim


              ' Kept untrimmed, unlike the neighbouring fields, and written later into the
              ' RemitType column (ordinal 2).
              m_CodAddress = SubStatementPage(14).Substring(69, 25)

              m_ClientName = SubStatementPage(12).Substring(11, (58 - 11)).Trim
              m_ClientAddress = SubStatementPage(13).Substring(11, (58 - 11)).Trim

              Try
                Dim m_CodeArray() As String

                ' Text before the first comma becomes the city, and the part after it is split on
                ' single spaces into state and zip. A missing comma or space throws inside this
                ' Try and is silently caught; fields assigned before the failing index keep their
                ' values and the rest stay empty. Two spaces before the zip leave the zip empty.
                m_CodeArray = Split(SubStatementPage(14).Substring(11, (58 - 11)).Trim, ",", -1, CompareMethod.Text)
                m_ClientCity = m_CodeArray(0)

                Dim m_CodStateArray() As String
                m_CodStateArray = Split(m_CodeArray(1).Trim, " ", -1, CompareMethod.Text)
                m_ClientState = m_CodStateArray(0)
                m_ClientZip = m_CodStateArray(1)
              Catch ex As Exception
              End Try

            Else

              ' Same layout as the first-page branch, with every line index one lower.
              m_FinancialClientName = SubStatementPage(0).Trim
              m_FinancialDBAName = SubStatementPage(1).Trim
              m_FinancialHeader = SubStatementPage(2).Trim

              m_CodHeader = SubStatementPage(3).Trim
              m_Client = SubStatementPage(10).Substring(80, 14).Trim

              Dim m_CodeStatementfrom_TransactionDate() As String
              m_CodeStatementfrom_TransactionDate = Split(SubStatementPage(11).Substring(74, 20), "TO", -1, CompareMethod.Text)

              Dim m_CodeHeaderStatementFrom() As String
              m_CodeHeaderStatementFrom = Split(m_CodeStatementfrom_TransactionDate(0), "-", -1, CompareMethod.Text)
              m_Statementfrom = m_CodeHeaderStatementFrom(0) & "/" & m_CodeHeaderStatementFrom(1) & "/20" & m_CodeHeaderStatementFrom(2)

              Dim m_CodeHeaderTransactionDate() As String
              m_CodeHeaderTransactionDate = Split(m_CodeStatementfrom_TransactionDate(1), "-", -1, CompareMethod.Text)
              m_StatementTo = m_CodeHeaderTransactionDate(0) & "/" & m_CodeHeaderTransactionDate(1) & "/20" & m_CodeHeaderTransactionDate(2)
              m_TransactionDate = SubStatementPage(12).Substring(69, 10).Trim
              m_CodAddress = SubStatementPage(13).Substring(69, 25)

              m_ClientName = SubStatementPage(11).Substring(11, (58 - 11)).Trim
              m_ClientAddress = SubStatementPage(12).Substring(11, (58 - 11)).Trim

              Try
                Dim m_CodeArray() As String

                m_CodeArray = Split(SubStatementPage(13).Substring(11, (58 - 11)).Trim, ",", -1, CompareMethod.Text)
                m_ClientCity = m_CodeArray(0)

                Dim m_CodStateArray() As String
                m_CodStateArray = Split(m_CodeArray(1).Trim, " ", -1, CompareMethod.Text)
                m_ClientState = m_CodStateArray(0)
                m_ClientZip = m_CodStateArray(1)

              Catch ex As Exception
              End Try

            End If

            ' Footers and Statements were filled in the same pass, so the n-th summary row uses
            ' the n-th footer; the counter advances only when a summary row is written.
            m_CodLine = Footers(m_statementCounter)
            m_DataRow = m_Dt.NewRow

            ' Ordinal 1 (Client) receives m_TransactionDate and ordinal 2 (RemitType) receives
            ' m_CodAddress; the client and agency columns 34 to 43 stay empty on this summary row.
            m_DataRow.Item(0) = m_Statementfrom
            m_DataRow.Item(44) = m_StatementTo
            m_DataRow.Item(1) = m_TransactionDate
            m_DataRow.Item(2) = m_CodAddress
            m_DataRow.Item(4) = "FINAL VOUCHER"

            Dim m_fields As New List(Of Integer)
            For i = 0 To m_CodLine.Count - 1
              Select Case i
                Case 2
                  m_DataRow.Item(12) = ReturnNullNumeric((m_CodLine(i).Substring(38, (49 - 38)).Trim)) ''GROSS COLLECTIONS
                Case 4
                  m_DataRow.Item(13) = ReturnNullNumeric((m_CodLine(i).Substring(38, (49 - 38)).Trim)) ''CHECK ENCLOSED
                Case 6
                  m_DataRow.Item(14) = ReturnNullNumeric((m_CodLine(i).Substring(38, (49 - 38)).Trim)) ''REMIT CHECK
                Case 8
                  ' The four headings in characters 20–68 are looked up as column names, and the
                  ' lookup falls back to a case-insensitive match, so a heading "MARCH" resolves
                  ' to ordinal 17. A heading that names no column returns Nothing and .Ordinal
                  ' throws. The ascending loop makes case 8 run before case 9.
                  m_fields.Add(m_Dt.Columns(m_CodLine(i).Substring(20, (33 - 20)).Trim).Ordinal)
                  m_fields.Add(m_Dt.Columns(m_CodLine(i).Substring(33, (45 - 33)).Trim).Ordinal)
                  m_fields.Add(m_Dt.Columns(m_CodLine(i).Substring(45, (57 - 45)).Trim).Ordinal)
                  m_fields.Add(m_Dt.Columns(m_CodLine(i).Substring(57, (69 - 57)).Trim).Ordinal)

                Case 9
                  m_DataRow.Item(m_fields(0)) = ReturnNullNumeric((m_CodLine(i).Substring(20, (33 - 20)).Trim))
                  m_DataRow.Item(m_fields(1)) = ReturnNullNumeric((m_CodLine(i).Substring(33, (45 - 33)).Trim))
                  m_DataRow.Item(m_fields(2)) = ReturnNullNumeric((m_CodLine(i).Substring(45, (57 - 45)).Trim))
                  m_DataRow.Item(m_fields(3)) = ReturnNullNumeric((m_CodLine(i).Substring(57, (69 - 57)).Trim))
                  m_DataRow.Item(27) = ReturnNullNumeric((m_CodLine(i).Substring(69, (81 - 69)).Trim()))
                  m_DataRow.Item(28) = ReturnNullNumeric((m_CodLine(i).Substring(81, (93 - 81)).Trim()))
              End Select

            Next

            ' Every summary row in the file takes PrintComment and the totals from the same
            ' trailing block, not from its own statement.
            m_DataRow.Item(29) = StatementHeaders(3).Trim
            For x = 6 To StatementHeaders.Count - 1
              If StatementHeaders(x).Trim.StartsWith("TOTAL") = True Then
                ' For a line starting with TOTAL, characters 8–34 with spaces removed must name a
                ' column. For example, "TOTAL DUE US" becomes "TOTALDUEUS", which matches
                ' TotalDueUs case-insensitively. The amount comes from characters 35–45.
                m_DataRow.Item(m_Dt.Columns(StatementHeaders(x).Substring(8, (35 - 8)).Trim.Replace(" ", "")).Ordinal) = ReturnNullNumeric((StatementHeaders(x).Substring(35, (46 - 35)).Trim))
              End If
            Next
            m_Dt.Rows.Add(m_DataRow)

            m_statementCounter += 1
          End If

          ' Both statements after Then are conditional, so the extra offset applies to the file's
          ' first page group only, and m_IsFirstPage then stays False for every later statement.
          If m_IsFirstPage = True Then m_StartingLine = m_StartingLine + 1 : m_IsFirstPage = False
          ' Groups detail lines into sections until the first empty line; a section is closed just
          ' before any line longer than 50 characters, so each long line opens a section together
          ' with the shorter lines that follow it. A group needs an empty line somewhere from the
          ' start offset on, or the i + 1 lookahead runs past the end and fails.
          For i = m_StartingLine To SubStatementPage.Count - 1
            ' Only a truly empty string ends the group; a line of spaces counts as data. The
            ' pending section is added even when empty, which yields a row carrying only the
            ' statement-level fields.
            If SubStatementPage(i) = "" Then
              m_SubStatementLine.Add(m_CodeLinesSection)
              Exit For
            Else

              ' On a statement's first page group the first detail line becomes a section on its
              ' own.
              If i = m_StartingLine AndAlso m_IsNewSubStatement <> False Then
                m_IsNewSubStatement = False
                m_CodeLinesSection.Add(SubStatementPage(i))
                m_SubStatementLine.Add(m_CodeLinesSection)
                m_CodeLinesSection = New List(Of String)
              Else
                ' When the following line is longer than 50 characters, the current line is the
                ' last one of its section.
                If SubStatementPage(i + 1).Length > 50 Then 'if the length of the next item is very long then the item is a header of a section.
                  m_CodeLinesSection.Add(SubStatementPage(i))
                  m_SubStatementLine.Add(m_CodeLinesSection)
                  m_CodeLinesSection = New List(Of String)
                Else
                  m_CodeLinesSection.Add(SubStatementPage(i))
                End If

              End If


            End If


          Next

          For Each Line In m_SubStatementLine
            Dim m_DataRow As DataRow
            m_DataRow = m_Dt.NewRow

            m_DataRow.Item(0) = m_Statementfrom
            m_DataRow.Item(44) = m_StatementTo
            m_DataRow.Item(1) = m_TransactionDate
            m_DataRow.Item(2) = m_CodAddress
            m_DataRow.Item(34) = m_ClientName
            m_DataRow.Item(35) = m_ClientAddress
            m_DataRow.Item(36) = m_ClientCity
            m_DataRow.Item(37) = m_ClientState
            m_DataRow.Item(38) = m_ClientZip
            ' Ordinals 39, 41, 42 and 43 (DB, AgencyAddress, AgencyCityStateZip, AgencyPhone) take
            ' the first four trimmed header lines of the page group, and 40 (Salesman) takes
            ' m_Client.
            m_DataRow.Item(39) = m_FinancialClientName
            m_DataRow.Item(40) = m_Client
            m_DataRow.Item(41) = m_FinancialDBAName
            m_DataRow.Item(42) = m_FinancialHeader
            m_DataRow.Item(43) = m_CodHeader

            For i = 0 To Line.Count - 1
              Select Case i
                Case 0
                  ' A "PRIOR BALANCE OWING" line fills none of ordinals 3 to 10 (Contains is
                  ' case-sensitive), but the row is still added.
                  If Line(i).Contains("PRIOR BALANCE OWING") = True Then

                  Else
                    Dim m_DueDate As String()
                    ' Indexing the third dash-separated part throws when characters 2–11 hold
                    ' fewer than two dashes, which stops the import.
                    m_DueDate = Split(Line(i).Substring(2, 10).Trim, "-", -1, CompareMethod.Text)
                    Dim m_DueDateString As String = ""
                    m_DueDateString = m_DueDate(0) & "/" & m_DueDate(1) & "/20" & m_DueDate(2)

                    ' The first line of a section must be at least 95 characters long; ordinal 3
                    ' stores the raw date slice, and the four amounts come from characters 49–58,
                    ' 61–70, 73–82 and 85–94.
                    m_DataRow.Item(3) = Line(i).Substring(2, 10).Trim
                    m_DataRow.Item(4) = Line(i).Substring(12, 28).Trim
                    m_DataRow.Item(5) = Line(i).Substring(40, 2).Trim
                    m_DataRow.Item(6) = Line(i).Substring(44, 3).Trim
                    m_DataRow.Item(7) = ReturnNullNumeric((Line(i).Substring(49, 59 - 49).Trim))
                    m_DataRow.Item(8) = ReturnNullNumeric((Line(i).Substring(61, 71 - 61).Trim))
                    m_DataRow.Item(9) = ReturnNullNumeric((Line(i).Substring(73, 83 - 73).Trim))
                    m_DataRow.Item(10) = ReturnNullNumeric((Line(i).Substring(85, 95 - 85).Trim))
                  End If


                Case 1
                  ' Only the second line of a section is used, as the reference number; any
                  ' further lines are ignored.
                  m_DataRow.Item(11) = Line(i).Trim
              End Select
            Next

            ' The file-name column is found by name for each row; its ordinal is 45 whenever it
            ' exists.
            If m_AddFileName = True Then
              Dim m_FileNameCol As Integer = 0
              For cnt = 0 To m_Dt.Columns.Count - 1
                If m_Dt.Columns(cnt).ColumnName = "DBFFileName" Then
                  m_FileNameCol = cnt
                  Exit For
                End If
              Next

              m_DataRow.Item(m_FileNameCol) = m_Location
            End If

            If m_addImportDate = True Then
              Dim m_ImportDateCol As Integer = 0
              For cnt = 0 To m_Dt.Columns.Count - 1
                If m_Dt.Columns(cnt).ColumnName = "DBFImportDate" Then
                  m_ImportDateCol = cnt
                  Exit For
                End If
              Next

              ' Date.Now is read per row, so rows of one import can carry slightly different
              ' timestamps.
              m_DataRow.Item(m_ImportDateCol) = Date.Now
            End If


            m_Dt.Rows.Add(m_DataRow)

          Next

        Next

      Next


    Catch ex As Exception

      ' Rows added before the failure stay in m_Dt and are still returned below; callers learn of
      ' the failure only through DataFileToTableError and the log.
      GlobalVars.DataFileToTableError = "Error importing file: " & m_Location & ".  Import failed on line: " & m_impLine & ". " & ex.Message
      GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Error importing file: " & m_Location & ".  Import failed on line: " & m_impLine & ". " & ex.Message, False, "ImportFileToTable", "Error", 50110, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
    End Try

    ' Callers rely on this order: data table at index 0, column descriptions at index 1.
    lst_Dts.Add(m_Dt)
    lst_Dts.Add(m_StructuredTable)
    Return lst_Dts

  End Function
  ''' <summary>
  ''' Returns the highest index from 12 down to 7 whose line, after dropping its final character and
  ''' trimming, is non-blank; returns 0 when all six lines are blank.
  ''' </summary>
  Private Function GetCityStateZipLocation(ByVal StatementPage As FACSStatementPage) As Integer
    Dim m_Result As Integer
    ' Lines needs at least 13 entries, or Item(12) throws.
    For i = 12 To 7 Step -1
      If i = 12 Then
        'Line 13 must be blank for the statement file to import properly
        If (If(StatementPage.Lines.Item(i).Trim.Length >= 1, StatementPage.Lines.Item(i).Substring(0, StatementPage.Lines.Item(i).Length - 1).Trim(), "") = "") Then
          Continue For
        Else
          m_Result = i
          Exit For
        End If

      Else
        If (If(StatementPage.Lines.Item(i).Trim.Length >= 1, StatementPage.Lines.Item(i).Substring(0, StatementPage.Lines.Item(i).Length - 1).Trim(), "") <> "") Then
          m_Result = i
          Exit For
        End If

      End If
    Next


    ' 0 never matches a scanned index, so it marks that all six lines were blank.
    Return m_Result
  End Function


End Module
