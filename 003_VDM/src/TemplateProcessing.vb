' Turns fixed-width statement print files, in two near-identical layouts, into pages of text lines
' and then into typed values on DataRow columns. BuildFACSBPages and BuildFACSCPages split raw
' lines into FACSStatementPage objects at printer escape lines, at form feeds and at a 66-line
' limit. FinishFACSBPage and FinishFACSCPage keep only pages with content and set each page's
' type. FindFACSBAmountColumns or FindFACSCAmountColumns learn the positions of the four summary
' amount columns from Summary Statement pages, and SetFACSBAmounts or SetFACSCAmounts then place
' each amount by where its decimal point sits, using fixed thresholds when no layout was found.
' Every printed number passes through FACSBNumber or FACSCNumber, which return a current-culture
' string that callers parse back with CurrentCulture; the C variant also reads amounts without a
' decimal point as cents. Option Compare Text makes = and <> on strings here case-insensitive,
' including the page-type test and the client comparison.
Option Compare Text

Imports System.Globalization
Imports System.Text.RegularExpressions

Partial Module TemplateProcessing
#Region "FACS B"

    ''' <summary>
    ''' Upper bound on lines per page; a page that reaches it is closed before the next line is
    ''' added, even without a form feed.
    ''' </summary>
    Private Const FACSBPageLength As Integer = 66
    Private PreviousPage As String = ""

    ''' <summary>
    ''' Accepts only a coded note line: at least 47 characters, nine leading spaces, a two-digit
    ''' code in zero-based columns 45–47, and nothing but blanks after column 48. The first 45
    ''' characters must hold a description containing a letter, followed by an amount with exactly
    ''' two decimals and an optional trailing minus. Returns Nothing instead of a failed Match, so
    ''' callers test with Is Nothing.
    ''' </summary>
    Private Function ReadFACSBCodedNote(line As String) As Match
        If line Is Nothing OrElse line.Length < 47 OrElse Not line.StartsWith(New String(" "c, 9), StringComparison.Ordinal) Then Return Nothing
        If Not Regex.IsMatch(line.Substring(45, Math.Min(3, line.Length - 45)).Trim, "\A[0-9]{2}\z", RegexOptions.CultureInvariant) Then Return Nothing
        If line.Length > 48 AndAlso Not String.IsNullOrWhiteSpace(line.Substring(48)) Then Return Nothing
        Dim note = Regex.Match(line.Substring(0, 45), "\A\s+(?<description>.*?[A-Za-z].*?)\s+(?<amount>[-+]?\d[\d,]*\.\d{2}-?)\s*\z", RegexOptions.CultureInvariant)
        Return If(note.Success, note, Nothing)
    End Function

    ''' <summary>
    ''' Slot 1 writes the unsuffixed TransactionNote columns and slot n writes the columns with n
    ''' appended. For example, slot 3 fills TransactionNote3, TransactionNote3Description,
    ''' TransactionNote3Balance and TransactionNote3Code. Returns False and leaves the row untouched
    ''' when the line is not a coded note.
    ''' </summary>
    Private Function TrySetFACSBCodedNote(row As DataRow, slot As Integer, line As String) As Boolean
        Dim note = ReadFACSBCodedNote(line)
        If note Is Nothing Then Return False
        Dim suffix = If(slot = 1, "", slot.ToString(CultureInfo.InvariantCulture))
        row("TransactionNote" & suffix) = line.Trim
        row("TransactionNote" & suffix & "Description") = note.Groups("description").Value.Trim
        row("TransactionNote" & suffix & "Balance") = Decimal.Parse(FACSBNumber(note.Groups("amount").Value), CultureInfo.CurrentCulture)
        row("TransactionNote" & suffix & "Code") = line.Substring(45, Math.Min(3, line.Length - 45)).Trim
        Return True
    End Function

    Private Function IsFACSBAdjustmentLine(line As String) As Boolean
        ' Matches only the label, so a caller can recognise the line before ReadFACSBAdjustment
        ' insists on an amount.
        Return Regex.IsMatch(line, "\A\s*TOTAL\s+(?:CREDIT|DEBIT)\s+ADJUSTMENTS(?:\s|\z)", RegexOptions.CultureInvariant Or RegexOptions.IgnoreCase)
    End Function

    Private Sub ReadFACSBAdjustment(line As String, ByRef adjustmentType As String, ByRef amount As Decimal)
        ' Requires non-blank text after the label, so FACSBNumber's blank-as-zero rule never
        ' applies here. The type is rebuilt in upper case, so "Total debit adjustments" and "TOTAL
        ' DEBIT ADJUSTMENTS" give the same key.
        Dim match = Regex.Match(line, "\A\s*TOTAL\s+(CREDIT|DEBIT)\s+ADJUSTMENTS\s+(\S.*?)\s*\z", RegexOptions.CultureInvariant Or RegexOptions.IgnoreCase)
        If Not match.Success Then Throw New FormatException("Missing FACS B adjustment amount.")
        adjustmentType = "TOTAL " & match.Groups(1).Value.ToUpperInvariant & " ADJUSTMENTS"
        amount = Decimal.Parse(FACSBNumber(match.Groups(2).Value), CultureInfo.CurrentCulture)
    End Sub

    Private Function ReadFACSBClient(page As FACSStatementPage) As String
        For row = 4 To 5
            If page.Lines.Count > row AndAlso page.Lines(row).Length >= 80 Then
                Dim client = page.Lines(row).Substring(80).Trim
                If client.Length > 0 Then Return client
            End If
        Next
        Return ""
    End Function

    Private Function BuildFACSBPages(lines() As String) As List(Of FACSStatementPage)
        Dim pages As New List(Of FACSStatementPage)
        Dim page As New FACSStatementPage
        ' Skips only a first line that is empty; later empty lines are kept.
        For index = If(lines.Length > 0 AndAlso lines(0).Length = 0, 1, 0) To lines.Length - 1
            Dim line = lines(index)
            ' An escape-prefixed line starts a new page. Its leading PCL commands (ESC E or a
            ' parameterised ESC sequence ending in a capital letter or @) are stripped. A line
            ' that held only commands is dropped, and a line with any ESC left after stripping is
            ' rejected.
            If line.StartsWith(ChrW(27)) Then
                If page.Lines.Count > 0 Then FinishFACSBPage(pages, page)
                line = Regex.Replace(line, "\A(?:\x1B(?:E|[!-/][a-z]?[0-9.+-]*[A-Z@]))+", "")
                If line.Length = 0 Then Continue For
                If line.Contains(ChrW(27)) Then Throw New FormatException("Unsupported PCL command in FACS B input.")
            End If
            ' Each form feed closes the page, so "abc<FF>def" puts "abc" on the current page and
            ' "def" on a new one. Empty pieces are dropped when the line contained a form feed,
            ' but a plain empty line is kept as a blank page row.
            Dim pageParts = line.Split(ChrW(12))
            For partIndex = 0 To pageParts.Length - 1
                If partIndex > 0 Then FinishFACSBPage(pages, page)
                If pageParts.Length <= 1 OrElse pageParts(partIndex).Length <> 0 Then
                    ' The check runs before adding, so a page never holds more than
                    ' FACSBPageLength lines.
                    If page.Lines.Count = FACSBPageLength Then FinishFACSBPage(pages, page)
                    page.Lines.Add(pageParts(partIndex))
                End If
            Next
        Next
        ' Flushes the last page; FinishFACSBPage drops it if it is too short or blank.
        FinishFACSBPage(pages, page)
        Return pages
    End Function

    ''' <summary>
    ''' Keeps a page only if it has more than two lines and at least one non-blank line, typing it
    ''' with SetType before adding it. The caller's variable is replaced by a fresh page through
    ''' ByRef in every case, so the lines of a dropped page are discarded.
    ''' </summary>
    Private Sub FinishFACSBPage(pages As List(Of FACSStatementPage), ByRef page As FACSStatementPage)
        If page.Lines.Count > 2 AndAlso page.Lines.Any(Function(line) Not String.IsNullOrWhiteSpace(line)) Then
            page.SetType()
            pages.Add(page)
        End If
        page = New FACSStatementPage
    End Sub

    ''' <summary>
    ''' Normalises a printed amount for a CurrentCulture parse by the caller. A trailing minus
    ''' becomes a leading one, thousands separators and parentheses are accepted under invariant
    ''' rules, and blank text counts as zero. Example: " 1,234.56- " becomes "-1234.56" and
    ''' "(12.50)" becomes -12.50. Both are then written with the current culture's decimal separator
    ''' and no group separators, so the caller's parse reads them back.
    ''' </summary>
    Private Function FACSBNumber(value As String) As String
        Dim number = value.Trim
        If number.Length = 0 Then Return "0"
        If number.EndsWith("-", StringComparison.Ordinal) Then number = "-" & number.Substring(0, number.Length - 1).TrimEnd
        Dim amount As Decimal
        Const NumberStyles = System.Globalization.NumberStyles.AllowDecimalPoint Or
                             System.Globalization.NumberStyles.AllowThousands Or
                             System.Globalization.NumberStyles.AllowLeadingSign Or
                             System.Globalization.NumberStyles.AllowParentheses
        If Not Decimal.TryParse(number, NumberStyles, CultureInfo.InvariantCulture, amount) Then
            Throw New FormatException("Invalid FACS B numeric field.")
        End If
        Return amount.ToString(CultureInfo.CurrentCulture)
    End Function

    Private Function FACSBAmountMatches(line As String) As List(Of Match)
        ' An amount needs exactly two decimals and may carry a leading sign or a trailing minus.
        ' It must not touch a word character, dot or comma on its left, or a digit or dot on its
        ' right. Matches starting before column 40 are ignored as description text.
        Return Regex.Matches(line, "(?<![\w.,])[-+]?\d[\d,]*\.\d{2}-?(?![\d.])").
            Cast(Of Match)().
            Where(Function(amount) amount.Index >= 40).
            ToList
    End Function

    Private Function FindFACSBAmountColumns(pages As List(Of FACSStatementPage)) As FACSBAmountLayout
        Dim layout As FACSBAmountLayout = Nothing
        For Each page In pages
            If page.Type <> "Summary Statement" Then Continue For
            For line = 17 To Math.Min(51, page.Lines.Count - 1)
                Dim amounts = FACSBAmountMatches(page.Lines(line))
                If amounts.Count <> 4 Then Continue For
                Dim positions = amounts.Select(Function(amount) amount.Index + amount.Value.IndexOf("."c)).ToArray
                If layout Is Nothing Then
                    layout = New FACSBAmountLayout(positions)
                Else
                    layout.Include(positions)
                End If
            Next
        Next
        Return layout
    End Function

    ''' <summary>
    ''' Places each amount on the line into one of four consecutive row columns starting at
    ''' firstColumn, chosen by the column of its decimal point.
    ''' </summary>
    Private Sub SetFACSBAmounts(row As DataRow, firstColumn As Integer, line As String, columns As FACSBAmountLayout)
        Dim usedColumns As New HashSet(Of Integer)
        For Each amount In FACSBAmountMatches(line)
            Dim decimalPosition = amount.Index + amount.Value.IndexOf("."c)
            Dim index As Integer
            If columns IsNot Nothing Then
                index = -1
                ' With a learned layout, the first column whose Minimum–Maximum range contains the
                ' decimal point wins.
                For candidate = 0 To 3
                    If decimalPosition >= columns.Minimum(candidate) AndAlso decimalPosition <= columns.Maximum(candidate) Then
                        index = candidate
                        Exit For
                    End If
                Next
            Else
                ' Fallback boundaries by decimal-point column: up to 62 is column 0, 63–72 is
                ' column 1, 73–81 is column 2 and 82–90 is column 3. For example, a point at 68
                ' lands in column 1, and one at 95 is unmapped.
                index = If(decimalPosition <= 62, 0, If(decimalPosition <= 72, 1, If(decimalPosition <= 81, 2, If(decimalPosition <= 90, 3, -1))))
            End If
            ' An unmapped amount, or a second amount in the same column, aborts the line instead
            ' of overwriting a value; columns that receive no amount keep whatever the row already
            ' held.
            If index < 0 OrElse Not usedColumns.Add(index) Then
                Throw New FormatException("Cannot unambiguously map FACS B summary amount columns.")
            End If
            row(firstColumn + index) = Decimal.Parse(FACSBNumber(amount.Value), CultureInfo.CurrentCulture)
        Next
    End Sub

    ''' <summary>
    ''' Returns the trimmed text from start up to the first amount at column 40 or later, or up to
    ''' the line end when there is none. Returns empty when that amount begins at or before start.
    ''' </summary>
    Private Function FACSBDescription(line As String, start As Integer) As String
        Dim amounts = FACSBAmountMatches(line)
        Dim amountStart = If(amounts.Count > 0, amounts(0).Index, line.Length)
        If amountStart <= start Then Return ""
        Return line.Substring(start, amountStart - start).Trim
    End Function


#End Region

#Region "FACS C"

    Private Const FACSCPageLength As Integer = 66

    ''' <summary>
    ''' Attaches a short wrapped text line to the last transaction written. The line must be under
    ''' 52 characters and must not start with a six-digit number. The last row must belong to the
    ''' same client, page and sort number and already have a TransactionDate. The text goes into the
    ''' first empty of five note columns, and a sixth continuation throws.
    ''' </summary>
    Private Sub AppendFACSCContinuation(table As DataTable, line As String, client As String, page As Integer, sortNumber As Integer)
        If line.Length >= 52 OrElse Regex.IsMatch(line, "\A\s*\d{6}(?:\s|\z)") OrElse table.Rows.Count = 0 Then
            Throw New FormatException("Unsupported FACS C continuation layout.")
        End If
        Dim row = table.Rows(table.Rows.Count - 1)
        If Convert.ToString(row("YourNum")) <> client OrElse
                row.IsNull("TransactionDate") OrElse
                Convert.ToInt32(row("Page")) <> page OrElse
                Convert.ToInt32(row("SortNumber")) <> sortNumber Then
            Throw New FormatException("FACS C continuation has no current transaction.")
        End If
        For Each column In {"TransactionNote", "TransactionNote2", "TransactionNote3", "TransactionNote4", "TransactionNote5"}
            If row.IsNull(column) OrElse String.IsNullOrWhiteSpace(Convert.ToString(row(column))) Then
                row(column) = line.Trim
                Return
            End If
        Next
        Throw New FormatException("Too many FACS C continuation rows.")
    End Sub

    ''' <summary>
    ''' Walks the exception's frames from the throw point outward and reports the first one whose
    ''' method belongs to this module, as text to append to a message. The line number is 0 when no
    ''' symbol file is available, and the result is empty when no frame matches.
    ''' </summary>
    Private Function FACSCFailureLocation(ex As Exception) As String
        For Each frame In New Diagnostics.StackTrace(ex, True).GetFrames
            Dim method = frame.GetMethod
            If method IsNot Nothing AndAlso method.DeclaringType Is GetType(TemplateProcessing) Then Return "; method=" & method.Name & "; source line=" & frame.GetFileLineNumber
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Same checks as ReadFACSBCodedNote, except that the two decimals are optional. For example,
    ''' "1234-" is accepted, and FACSCNumber later reads it as -12.34.
    ''' </summary>
    Private Function ReadFACSCCodedNote(line As String) As Match
        If line Is Nothing OrElse line.Length < 47 OrElse Not line.StartsWith(New String(" "c, 9), StringComparison.Ordinal) Then Return Nothing
        If Not Regex.IsMatch(line.Substring(45, Math.Min(3, line.Length - 45)).Trim, "\A[0-9]{2}\z", RegexOptions.CultureInvariant) Then Return Nothing
        If line.Length > 48 AndAlso Not String.IsNullOrWhiteSpace(line.Substring(48)) Then Return Nothing
        Dim note = Regex.Match(line.Substring(0, 45), "\A\s+(?<description>.*?[A-Za-z].*?)\s+(?<amount>[-+]?\d[\d,]*(?:\.\d{2})?-?)\s*\z", RegexOptions.CultureInvariant)
        Return If(note.Success, note, Nothing)
    End Function

    Private Function TrySetFACSCCodedNote(row As DataRow, slot As Integer, line As String) As Boolean
        Dim note = ReadFACSCCodedNote(line)
        If note Is Nothing Then Return False
        Dim suffix = If(slot = 1, "", slot.ToString(CultureInfo.InvariantCulture))
        row("TransactionNote" & suffix) = line.Trim
        row("TransactionNote" & suffix & "Description") = note.Groups("description").Value.Trim
        row("TransactionNote" & suffix & "Balance") = Decimal.Parse(FACSCNumber(note.Groups("amount").Value), CultureInfo.CurrentCulture)
        row("TransactionNote" & suffix & "Code") = line.Substring(45, Math.Min(3, line.Length - 45)).Trim
        Return True
    End Function

    Private Function IsFACSCAdjustmentLine(line As String) As Boolean
        Return Regex.IsMatch(line, "\A\s*TOTAL\s+(?:CREDIT|DEBIT)\s+ADJUSTMENTS(?:\s|\z)", RegexOptions.CultureInvariant Or RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Same as ReadFACSBAdjustment, but the amount goes through FACSCNumber, so a value without a
    ''' dot is read as cents.
    ''' </summary>
    Private Sub ReadFACSCAdjustment(line As String, ByRef adjustmentType As String, ByRef amount As Decimal)
        Dim match = Regex.Match(line, "\A\s*TOTAL\s+(CREDIT|DEBIT)\s+ADJUSTMENTS\s+(\S.*?)\s*\z", RegexOptions.CultureInvariant Or RegexOptions.IgnoreCase)
        If Not match.Success Then Throw New FormatException("Missing FACS C adjustment amount.")
        adjustmentType = "TOTAL " & match.Groups(1).Value.ToUpperInvariant & " ADJUSTMENTS"
        amount = Decimal.Parse(FACSCNumber(match.Groups(2).Value), CultureInfo.CurrentCulture)
    End Sub

    Private Function ReadFACSCClient(page As FACSStatementPage) As String
        For row = 4 To 5
            If page.Lines.Count > row AndAlso page.Lines(row).Length >= 80 Then
                Dim client = page.Lines(row).Substring(80).Trim
                If client.Length > 0 Then Return client
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Same page splitting as BuildFACSBPages, using FinishFACSCPage and FACSCPageLength.
    ''' </summary>
    Private Function BuildFACSCPages(lines() As String) As List(Of FACSStatementPage)
        Dim pages As New List(Of FACSStatementPage)
        Dim page As New FACSStatementPage
        For index = If(lines.Length > 0 AndAlso lines(0).Length = 0, 1, 0) To lines.Length - 1
            Dim line = lines(index)
            If line.StartsWith(ChrW(27)) Then
                If page.Lines.Count > 0 Then FinishFACSCPage(pages, page)
                line = Regex.Replace(line, "\A(?:\x1B(?:E|[!-/][a-z]?[0-9.+-]*[A-Z@]))+", "")
                If line.Length = 0 Then Continue For
                If line.Contains(ChrW(27)) Then Throw New FormatException("Unsupported PCL command in FACS C input.")
            End If
            Dim pageParts = line.Split(ChrW(12))
            For partIndex = 0 To pageParts.Length - 1
                If partIndex > 0 Then FinishFACSCPage(pages, page)
                If pageParts.Length <= 1 OrElse pageParts(partIndex).Length <> 0 Then
                    If page.Lines.Count = FACSCPageLength Then FinishFACSCPage(pages, page)
                    page.Lines.Add(pageParts(partIndex))
                End If
            Next
        Next
        FinishFACSCPage(pages, page)
        Return pages
    End Function

    Private Sub FinishFACSCPage(pages As List(Of FACSStatementPage), ByRef page As FACSStatementPage)
        If page.Lines.Count > 2 AndAlso page.Lines.Any(Function(line) Not String.IsNullOrWhiteSpace(line)) Then
            page.SetType()
            pages.Add(page)
        End If
        page = New FACSStatementPage
    End Sub

    ''' <summary>
    ''' Like FACSBNumber, except that a value without a decimal point has implied cents: "12,345-"
    ''' parses as -12345 and is divided by 100 to give -123.45. The dot test runs on the normalised
    ''' text, so "(500)" gives -5.
    ''' </summary>
    Private Function FACSCNumber(value As String) As String
        Dim number = value.Trim
        If number.Length = 0 Then Return "0"
        If number.EndsWith("-", StringComparison.Ordinal) Then number = "-" & number.Substring(0, number.Length - 1).TrimEnd
        Dim amount As Decimal
        Const NumberStyles = System.Globalization.NumberStyles.AllowDecimalPoint Or
                             System.Globalization.NumberStyles.AllowThousands Or
                             System.Globalization.NumberStyles.AllowLeadingSign Or
                             System.Globalization.NumberStyles.AllowParentheses
        If Not Decimal.TryParse(number, NumberStyles, CultureInfo.InvariantCulture, amount) Then
            Throw New FormatException("Invalid FACS C numeric field.")
        End If
        If Not number.Contains("."c) Then amount /= 100
        Return amount.ToString(CultureInfo.CurrentCulture)
    End Function

    Private Function FACSCAmountMatches(line As String) As List(Of Match)
        ' Amounts here may lack decimals and must not be followed by any word character or dot.
        ' Numbers without a dot count only from column 49, while dotted ones count from column 40,
        ' so a bare number in columns 40–48 stays part of the text.
        Return Regex.Matches(line, "(?<![\w.,])[-+]?\d[\d,]*(?:\.\d{2})?-?(?![\w.])").
            Cast(Of Match)().
            Where(Function(amount) amount.Index >= 49 OrElse (amount.Index >= 40 AndAlso amount.Value.Contains("."c))).
            ToList
    End Function

    ''' <summary>
    ''' Returns a dotted amount's dot column. For a dotless amount it returns the column of the
    ''' first of its last two digits, ignoring a trailing minus: "12345-" at index 60 gives 60 + 6 −
    ''' 1 − 2 = 63, the position of the "4".
    ''' </summary>
    Private Function FACSCDecimalPosition(amount As Match) As Integer
        Dim decimalIndex = amount.Value.IndexOf("."c)
        If decimalIndex >= 0 Then Return amount.Index + decimalIndex
        Return amount.Index + amount.Length - If(amount.Value.EndsWith("-", StringComparison.Ordinal), 1, 0) - 2
    End Function

    ''' <summary>
    ''' Same as FindFACSBAmountColumns, but positions come from FACSCDecimalPosition, so dotless
    ''' amounts also count toward the four.
    ''' </summary>
    Private Function FindFACSCAmountColumns(pages As List(Of FACSStatementPage)) As FACSCAmountLayout
        Dim layout As FACSCAmountLayout = Nothing
        For Each page In pages
            If page.Type <> "Summary Statement" Then Continue For
            For line = 17 To Math.Min(51, page.Lines.Count - 1)
                Dim amounts = FACSCAmountMatches(page.Lines(line))
                If amounts.Count <> 4 Then Continue For
                Dim positions = amounts.Select(Function(amount) FACSCDecimalPosition(amount)).ToArray
                If layout Is Nothing Then
                    layout = New FACSCAmountLayout(positions)
                Else
                    layout.Include(positions)
                End If
            Next
        Next
        Return layout
    End Function

    ''' <summary>
    ''' Same column mapping and fallback thresholds as SetFACSBAmounts, using implied decimal
    ''' positions for dotless amounts.
    ''' </summary>
    Private Sub SetFACSCAmounts(row As DataRow, firstColumn As Integer, line As String, columns As FACSCAmountLayout)
        Dim usedColumns As New HashSet(Of Integer)
        For Each amount In FACSCAmountMatches(line)
            Dim decimalPosition = FACSCDecimalPosition(amount)
            Dim index As Integer
            If columns IsNot Nothing Then
                index = -1
                For candidate = 0 To 3
                    If decimalPosition >= columns.Minimum(candidate) AndAlso decimalPosition <= columns.Maximum(candidate) Then
                        index = candidate
                        Exit For
                    End If
                Next
            Else
                index = If(decimalPosition <= 62, 0, If(decimalPosition <= 72, 1, If(decimalPosition <= 81, 2, If(decimalPosition <= 90, 3, -1))))
            End If
            If index < 0 OrElse Not usedColumns.Add(index) Then
                Throw New FormatException("Cannot unambiguously map FACS C summary amount columns.")
            End If
            row(firstColumn + index) = Decimal.Parse(FACSCNumber(amount.Value), CultureInfo.CurrentCulture)
        Next
    End Sub

    ''' <summary>
    ''' Same as FACSBDescription under the C amount rules, so a dotless number before column 49
    ''' stays in the description.
    ''' </summary>
    Private Function FACSCDescription(line As String, start As Integer) As String
        Dim amounts = FACSCAmountMatches(line)
        Dim amountStart = If(amounts.Count > 0, amounts(0).Index, line.Length)
        If amountStart <= start Then Return ""
        Return line.Substring(start, amountStart - start).Trim
    End Function

#End Region

End Module
