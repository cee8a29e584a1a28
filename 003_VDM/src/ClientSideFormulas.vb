' Turns report formulas into DataTable columns, filters the detail results, and loads formula
' definitions into the editor and lookup forms. Each formula is a line in a text file named after
' it, inside the formulas folder of the selected connection's database, holding !!-separated name,
' function, formula text, data type name and an optional level. ProcessVDMFormulas reads those
' files for the fields in FormulaReportFields and either sets a DataColumn expression or fills
' date results row by row, in a Detail, VoV or Summary pass; after a Summary pass it rebinds the
' summary grid. The two filter methods build a DataView RowFilter over AppConnections.BindingTable
' from the shared filter lists, reserved words and view parameters, and publish the rows through
' BindingTableFiltered, dtDVDetails and dtDVSummary. Apart from ProcessVDMReportFields, which
' rewrites one display string, the methods work through module-level and application-wide state
' rather than return values.
Option Compare Text

Imports System.IO
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors

''' <summary>
''' Because Option Compare Text is set, every = and &lt;&gt; between strings in this module ignores
''' case, so formula names, parameter names and level words match regardless of case; .NET methods
''' such as StartsWith, Contains and Replace still compare case-sensitively.
''' </summary>
Module ClientSideFormulas

    ''' <summary>
    ''' Takes the Formula from the UI and removes the @VDM prefix for display on a grid within the app
    ''' </summary>
    Public Function ProcessVDMReportFields(ByVal TempVal As String)

        Dim MatchFound As Boolean = False

        ' Any text containing @VDM in any case is treated as a field reference: the exact-case
        ' @VDMEX. prefix shortens to @EX and the whole text is wrapped in single quotes, so
        ' @VDMEX.Rate becomes '@EXRate' and @VDM.Margin becomes '@VDM.Margin'.
        If InStr(TempVal, "@VDM", CompareMethod.Text) <> 0 Then
            TempVal = TempVal.Replace("@VDMEX.", "@EX")
            TempVal = "'" & TempVal & "'"
            MatchFound = True

        End If
        ' Text carrying VDMFORMULAS. loses that qualifier, and a @Date token becomes today's date
        ' in single quotes; CStr of a midnight Date gives only the date part, in the current
        ' culture's short format. One value can go through both branches.
        If InStr(TempVal, "VDMFORMULAS.", CompareMethod.Text) <> 0 Then
            TempVal = Replace(TempVal, "VDMFORMULAS.", "")
            If InStr(TempVal, "@Date", CompareMethod.Text) <> 0 Then
                TempVal = Replace(TempVal, "@Date", "'" & CStr(Date.Now.Date) & "'")
            End If
            MatchFound = True
        End If
        If MatchFound = False Then
            TempVal = TempVal

        End If
        ' The function has no As clause, so the string comes back typed as Object; a value
        ' matching neither prefix is returned unchanged.
        Return TempVal
    End Function

    ''' <summary>
    ''' Gets Formula Logic from Formulas Directory and replaces Fieldnames with their respective Expression
    ''' </summary>
    ''' <param name="PassType">Detail or Summary Results</param>
    ''' <param name="Table">DataTable to Update</param>
    Public Sub ProcessVDMFormulas(ByVal PassType As String, ByVal Table As DataTable)
        ' Declared outside the Try so the catch handler can report the last formula text that was
        ' being built.
        Dim Expression As String = ""
        ' Ordinal of the formula column being filled; both passes set it, and the date row loops
        ' write their results to it.
        Dim UpdateIndex As Integer
        Dim SQLField As String = ""
        ' Table is held as Object so the column calls below are late-bound and can serve a
        ' DataTable or a DataSet alike, which relies on Option Strict being off.
        Dim TempVal As Object
        Dim CurrentFormula As Boolean = False
        ' Rebuilt on every call, so the ordinals recorded by the Summary pass describe only the
        ' most recent run.
        SummaryFormulasToBeRemoved = New ArrayList

        ' A VoV pass runs the Detail logic but appends each formula column after the existing ones
        ' instead of replacing the field's own column.
        If PassType = "VoV" Then
            PassType = "Detail"
            '  VoV++ moved formulas into VoV process
            CurrentFormula = True
        End If

        TempVal = Table
        ' Values for ?name? placeholders come from the VoV definition when one is running,
        ' otherwise from the plain view.
        Dim ViewInfo As ViewInfo
        If RunInfo.IsVoV = True Then
            ViewInfo = RunInfo.VoV
        Else
            ViewInfo = RunInfo.View
        End If

        ' One Try spans both passes, so the first failing formula ends the whole call: later
        ' fields stay unprocessed and the summary grid is not rebound.
        Try
            If PassType = "Detail" Then
                ' These parallel lists grow across every definition file read in this call and are
                ' never cleared, so entries from earlier fields remain; the name match further
                ' down picks the right entry.
                Dim FormulaFieldName As New ArrayList
                Dim FormulaExpression As New ArrayList
                Dim FormulaLevel As New ArrayList
                ' Holds the level of the last line read, so a file's final line decides whether
                ' its formula is handled in this pass.
                Dim VDMResultLevel As String = ""
                'Formulas are set on each selected field

                For i As Integer = 0 To FormulaReportFields.Count - 1
                    ' Only selected fields with the exact @VDM. prefix are formulas; the rest of
                    ' the name is the file name inside the formulas folder of the current
                    ' connection's database.
                    If FormulaReportFields(i).StartsWith("@VDM.") Then
                        Dim TempString As String = ""

                        ' Each line of the definition file is one formula; a missing file throws
                        ' and ends processing through the outer handler.
                        Dim strFormulaDefinitionInfo() As String = System.IO.File.ReadAllLines(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(AppConnections.SelectedConnection) & "\" & FormulaReportFields(i).ToString.Replace("@VDM.", ""))

                        ' added new method to convert between datatable and dataset (with 1 table)
                        '     so that we can use the DataTable OR DataSet concept

                        For L = 0 To strFormulaDefinitionInfo.Count - 1
                            ' A line is split on !! with empty pieces dropped, giving name,
                            ' function, formula text and data type name, with the level at index
                            ' 5; a line with fewer than four pieces fails here, and a blank field
                            ' shifts every later piece down by one.
                            Dim FormulaSplit() As String = strFormulaDefinitionInfo(L).Split(New String() {"!!"}, StringSplitOptions.RemoveEmptyEntries)

                            FormulaFieldName.Add(FormulaSplit(0))
                            ' The function and formula pieces are joined into one string, e.g.
                            ' COMPUTE and Price-Cost give COMPUTEPrice-Cost, so whatever the
                            ' function piece holds becomes the leading text the checks further
                            ' down test.
                            TempString = FormulaSplit(1) & FormulaSplit(2)

                            'subsitutute parameters if quesiton marks
                            If TempString.Contains("?") Then
                                ' Splitting on ? puts each placeholder name at an odd index:
                                ' A?P1?B?P2?C gives A,P1,B,P2,C, so z takes 0 and 2 and the
                                ' targets are ?P1? and ?P2?. Each is replaced by the value of the
                                ' first view parameter whose Name equals it, question marks
                                ' included; an unmatched placeholder stays as written.
                                Dim _param() As String = TempString.Split("?")
                                For z = 0 To _param.Count - 2 Step 2
                                    Dim trgtname As String = "?" & _param(z + 1) & "?"
                                    For x = 0 To ViewInfo.Parameters.Count - 1
                                        Dim VP As ViewParameter = ViewInfo.Parameters(x)
                                        If VP.Name = trgtname Then
                                            TempString = TempString.Replace(trgtname, VP.Value)
                                            Exit For
                                        End If
                                    Next

                                Next


                            End If
                            FormulaExpression.Add(TempString)
                            ' The fourth piece is the column's data type name and is later passed
                            ' to Type.GetType, so it must be a name that method resolves, such as
                            ' System.Decimal.
                            FormulaLevel.Add(FormulaSplit(3))
                            ' Four pieces means no level was written, so the formula is Detail.
                            ' With more, index 5 is read: a five-piece line throws there and the
                            ' catch falls back to Detail, and any word other than Detail or
                            ' Summary leaves the previous value in place.
                            If FormulaSplit.Count = 4 Then
                                VDMResultLevel = "Detail"
                            Else
                                Try
                                    If FormulaSplit(5) = "Detail" Then
                                        VDMResultLevel = "Detail"
                                    End If
                                    If FormulaSplit(5) = "Summary" Then
                                        VDMResultLevel = "Summary"
                                    End If
                                Catch ex As Exception
                                    VDMResultLevel = "Detail"
                                End Try
                            End If
                        Next

                        ' Summary-level formulas are skipped in this pass; the Summary branch
                        ' builds them.
                        If VDMResultLevel = "Detail" Then
                            Dim FormulaNameSelection As String = CType(FormulaReportFields(i), String)
                            For a = 0 To FormulaFieldName.Count - 1
                                ' The first piece of the definition line must equal the full
                                ' selected field, @VDM. prefix included, though case does not
                                ' matter in this comparison.
                                If Not FormulaNameSelection = FormulaFieldName(a).ToString Then Continue For
                                'Datefields to be replaced here


                                If InStr(FormulaNameSelection, "@Date", CompareMethod.Text) <> 0 Then

                                    FormulaNameSelection = Replace(FormulaNameSelection, "@Date", "'" & CStr(Date.Now.Date) & "'")
                                End If
                                ' The new column takes the field's position, or the next free one
                                ' in a VoV pass, and the date loops write to that ordinal.
                                UpdateIndex = If(CurrentFormula, Table.Columns.Count, i)
                                ' The new column is named after the formula without its prefix, so
                                ' @VDM.Margin becomes a column called Margin.
                                SQLField = Replace(CStr(FormulaFieldName(a)), "@VDM.", "")
                                ' Removing the upper-case COMPUTE word leaves a plain DataColumn
                                ' expression, while DATEDIFF and DATEPART text is left for the
                                ' checks that follow.
                                Expression = FormulaExpression(a).ToString.Replace("COMPUTE", "")

                                ' In a VoV pass the typed column is appended after all existing
                                ' columns, which is the ordinal UpdateIndex captured before the
                                ' add.
                                If CurrentFormula = True Then
                                    If (TypeOf TempVal Is DataTable) Then
                                        'If its the default add new column if not add a new column and replace custom formula values with current column
                                        TempVal.Columns.Add(SQLField, Type.GetType(FormulaLevel(a))).SetOrdinal(TempVal.Columns.Count - 1)
                                    ElseIf (TypeOf TempVal Is DataSet) Then
                                        TempVal.Tables(0).Columns.Add(SQLField, Type.GetType(FormulaLevel(a))).SetOrdinal(TempVal.Tables(0).Columns.Count - 1)
                                    End If

                                Else
                                    ' Otherwise the field's own column at ordinal i is dropped and
                                    ' an empty typed column is put back at the same ordinal, which
                                    ' needs the table's columns to line up one for one with
                                    ' FormulaReportFields.
                                    If (TypeOf TempVal Is DataTable) Then
                                        TempVal.Columns.RemoveAt(i)
                                        TempVal.Columns.Add(SQLField, Type.GetType(FormulaLevel(a))).SetOrdinal(i)
                                    ElseIf (TypeOf TempVal Is DataSet) Then
                                        TempVal.Tables(0).Columns.RemoveAt(i)
                                        TempVal.Tables(0).Columns.Add(SQLField, Type.GetType(FormulaLevel(a))).SetOrdinal(i)
                                    End If

                                End If


                                ' DATEDIFF formulas are not set as column expressions; each row is
                                ' filled in code. The text takes the form
                                ' DATEDIFF(unit,start,end), where start or end may be @Date for
                                ' today.
                                If Expression.ToUpper.StartsWith("DATEDIFF") Then


                                    Dim vdmDateDatatype As String = ""
                                    Dim vdmStartDate As New Date
                                    Dim vdmEndDate As New Date
                                    Dim vdmStartDateField As String = ""
                                    Dim vdmEndDateField As String = ""
                                    ' Dropping nine characters removes DATEDIFF( and removing
                                    ' every ) leaves the argument list, so
                                    ' DATEDIFF(Day,OrderDate,@Date) becomes Day,OrderDate,@Date
                                    ' and splits into unit, start column and end column. The
                                    ' pieces are not trimmed, so a space after a comma becomes
                                    ' part of the column name looked up.
                                    Expression = Expression.Substring(9, Expression.Length - 9)
                                    Expression = Expression.Replace(")", "")
                                    Dim crits() As String = Expression.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
                                    vdmDateDatatype = crits(0)

                                    ' Rows are read from Table, the same object as TempVal, so the
                                    ' column just added is present at UpdateIndex.
                                    For Each TV As DataRow In Table.Rows
                                        'get start date
                                        If crits(1).ToUpper = "@DATE" Then
                                            vdmStartDate = Date.Now.Date
                                        Else
                                            vdmStartDateField = crits(1)
                                            If TV(vdmStartDateField) Is DBNull.Value Then
                                                ' A DBNull date becomes the minimum Date value,
                                                ' which the unit checks then treat as a missing
                                                ' date; New Date starts at that same value.
                                                vdmStartDate = #12:00:00 AM#
                                            Else
                                                vdmStartDate = CDate(TV(vdmStartDateField))
                                            End If

                                        End If
                                        'get end datae
                                        If crits(2).ToUpper = "@DATE" Then
                                            vdmEndDate = Date.Now.Date
                                        Else
                                            vdmEndDateField = crits(2)
                                            If TV(vdmEndDateField) Is DBNull.Value Then
                                                vdmEndDate = #12:00:00 AM#
                                            Else
                                                vdmEndDate = CDate(TV(vdmEndDateField))
                                            End If
                                        End If


                                        'dates set now calc datediff
                                        Select Case vdmDateDatatype.ToUpper
                                            ' A missing start or end gives DBNull; otherwise
                                            ' DateDiff returns end minus start, so the 1st to the
                                            ' 10th of one month gives 9 and an end before the
                                            ' start gives a negative count. A unit outside the
                                            ' four listed leaves the cell untouched.
                                            Case "DAY"
                                                'datediff
                                                If vdmStartDate = #12:00:00 AM# Or vdmEndDate = #12:00:00 AM# Then
                                                    TV(UpdateIndex) = DBNull.Value
                                                Else
                                                    TV(UpdateIndex) = DateDiff(DateInterval.Day, vdmStartDate, vdmEndDate)
                                                End If

                                            ' WeekOfYear counts calendar-week boundaries crossed
                                            ' rather than whole seven-day spans, so with the
                                            ' default Sunday week start a Saturday to the
                                            ' following Sunday counts as 1.
                                            Case "WEEK"
                                                If vdmStartDate = #12:00:00 AM# Or vdmEndDate = #12:00:00 AM# Then
                                                    TV(UpdateIndex) = DBNull.Value
                                                Else
                                                    TV(UpdateIndex) = DateDiff(DateInterval.WeekOfYear, vdmStartDate, vdmEndDate)
                                                End If
                                            ' Month counts month boundaries crossed, so the 31st
                                            ' of one month to the 1st of the next gives 1.
                                            Case "MONTH"
                                                If vdmStartDate = #12:00:00 AM# Or vdmEndDate = #12:00:00 AM# Then
                                                    TV(UpdateIndex) = DBNull.Value
                                                Else
                                                    TV(UpdateIndex) = DateDiff(DateInterval.Month, vdmStartDate, vdmEndDate)
                                                End If
                                            ' Year likewise counts year boundaries, so the last
                                            ' day of one year to the first day of the next gives
                                            ' 1.
                                            Case "YEAR"
                                                If vdmStartDate = #12:00:00 AM# Or vdmEndDate = #12:00:00 AM# Then
                                                    TV(UpdateIndex) = DBNull.Value
                                                Else
                                                    TV(UpdateIndex) = DateDiff(DateInterval.Year, vdmStartDate, vdmEndDate)
                                                End If
                                        End Select
                                    Next
                                ElseIf Expression.ToUpper.StartsWith("DATEPART") Then
                                    Dim vdmDateFunction As String = ""
                                    Dim vdmFieldDate As New Date
                                    Dim vdmFieldDateString As String = ""
                                    ' Dropping nine characters removes DATEPART( and the ) is
                                    ' stripped, so DATEPART(Month,OrderDate) gives the function
                                    ' Month and the date column OrderDate, again untrimmed.
                                    Expression = Expression.Substring(9, Expression.Length - 9)
                                    Expression = Expression.Replace(")", "")
                                    Dim crits() As String = Expression.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
                                    vdmDateFunction = crits(0)
                                    vdmFieldDateString = crits(1)

                                    For Each TV As DataRow In Table.Rows
                                        'get start date
                                        If TV(vdmFieldDateString) Is DBNull.Value Then
                                            vdmFieldDate = #12:00:00 AM#
                                        Else
                                            vdmFieldDate = CDate(TV(vdmFieldDateString))

                                        End If
                                        ' Rows whose date is missing are skipped, so their cell
                                        ' keeps the DBNull a freshly added column starts with.
                                        If Not vdmFieldDate = #12:00:00 AM# Then
                                            'dates set now calc datepart
                                            Select Case vdmDateFunction.ToUpper
                                                ' Each case stores one part of the date; a function
                                                ' name not listed leaves the cell untouched.
                                                Case "DAY"
                                                    'datepart
                                                    TV(UpdateIndex) = DatePart(DateInterval.Day, vdmFieldDate)
                                                Case "DAYOFYEAR"
                                                    TV(UpdateIndex) = DatePart(DateInterval.DayOfYear, vdmFieldDate)
                                                Case "MONTH"
                                                    TV(UpdateIndex) = DatePart(DateInterval.Month, vdmFieldDate)
                                                Case "QUARTER"
                                                    TV(UpdateIndex) = DatePart(DateInterval.Quarter, vdmFieldDate)
                                                ' Weekday uses the default Sunday week start, so
                                                ' Sunday gives 1 and Saturday gives 7.
                                                Case "WEEKDAY"
                                                    TV(UpdateIndex) = DatePart(DateInterval.Weekday, vdmFieldDate)
                                                ' WeekOfYear uses the default rule that the week
                                                ' containing 1 January is week 1.
                                                Case "WEEKOFYEAR"
                                                    TV(UpdateIndex) = DatePart(DateInterval.WeekOfYear, vdmFieldDate)
                                                Case "YEAR"
                                                    TV(UpdateIndex) = DatePart(DateInterval.Year, vdmFieldDate)
                                                ' The NEXT and PRIOR functions shift the date before
                                                ' taking the part, so NEXTDAY on the last day of a
                                                ' month gives 1 and NEXTMONTH in December gives 1.
                                                Case "NEXTDAY"
                                                    vdmFieldDate = vdmFieldDate.AddDays(1)
                                                    TV(UpdateIndex) = DatePart(DateInterval.Day, vdmFieldDate)
                                                Case "NEXTDAYOFYEAR"
                                                    vdmFieldDate = vdmFieldDate.AddDays(1)
                                                    TV(UpdateIndex) = DatePart(DateInterval.DayOfYear, vdmFieldDate)
                                                Case "NEXTMONTH"
                                                    vdmFieldDate = vdmFieldDate.AddMonths(1)
                                                    TV(UpdateIndex) = DatePart(DateInterval.Month, vdmFieldDate)
                                                Case "NEXTQUARTER"
                                                    ' The month's quarter maps to the following one with
                                                    ' wrap-around: months 10 to 12 (quarter 4) give 1,
                                                    ' months 1 to 3 give 2. The quarter number is stored
                                                    ' back in tmpMonth before it is written.
                                                    Dim tmpMonth As Integer = DatePart(DateInterval.Month, vdmFieldDate)
                                                    If (tmpMonth >= 1 And tmpMonth <= 3) Then
                                                        tmpMonth = 2
                                                    ElseIf (tmpMonth >= 4 And tmpMonth <= 6) Then
                                                        tmpMonth = 3
                                                    ElseIf (tmpMonth >= 7 And tmpMonth <= 9) Then
                                                        tmpMonth = 4
                                                    ElseIf (tmpMonth >= 10 And tmpMonth <= 12) Then
                                                        tmpMonth = 1
                                                    End If
                                                    TV(UpdateIndex) = tmpMonth
                                                Case "NEXTWEEKDAY"
                                                    vdmFieldDate = vdmFieldDate.AddDays(1)
                                                    TV(UpdateIndex) = DatePart(DateInterval.Weekday, vdmFieldDate)
                                                Case "NEXTWEEKOFYEAR"
                                                    ' Moving a full week ahead raises the week number by
                                                    ' one, except across a year end, where numbering
                                                    ' restarts.
                                                    vdmFieldDate = vdmFieldDate.AddDays(7)
                                                    TV(UpdateIndex) = DatePart(DateInterval.WeekOfYear, vdmFieldDate)
                                                Case "NEXTYEAR"
                                                    vdmFieldDate = vdmFieldDate.AddYears(1)
                                                    TV(UpdateIndex) = DatePart(DateInterval.Year, vdmFieldDate)
                                                Case "PRIORDAY"
                                                    vdmFieldDate = vdmFieldDate.AddDays(-1)
                                                    TV(UpdateIndex) = DatePart(DateInterval.Day, vdmFieldDate)
                                                Case "PRIORDAYOFYEAR"
                                                    vdmFieldDate = vdmFieldDate.AddDays(-1)
                                                    TV(UpdateIndex) = DatePart(DateInterval.DayOfYear, vdmFieldDate)
                                                Case "PRIORMONTH"
                                                    vdmFieldDate = vdmFieldDate.AddMonths(-1)
                                                    TV(UpdateIndex) = DatePart(DateInterval.Month, vdmFieldDate)
                                                Case "PRIORQUARTER"
                                                    ' The quarter wraps the other way here: months 1 to
                                                    ' 3 give 4, months 4 to 6 give 1.
                                                    Dim tmpMonth As Integer = DatePart(DateInterval.Month, vdmFieldDate)
                                                    If (tmpMonth >= 1 And tmpMonth <= 3) Then
                                                        tmpMonth = 4
                                                    ElseIf (tmpMonth >= 4 And tmpMonth <= 6) Then
                                                        tmpMonth = 1
                                                    ElseIf (tmpMonth >= 7 And tmpMonth <= 9) Then
                                                        tmpMonth = 2
                                                    ElseIf (tmpMonth >= 10 And tmpMonth <= 12) Then
                                                        tmpMonth = 3
                                                    End If
                                                    TV(UpdateIndex) = tmpMonth
                                                Case "PRIORWEEKDAY"
                                                    vdmFieldDate = vdmFieldDate.AddDays(-1)
                                                    TV(UpdateIndex) = DatePart(DateInterval.Weekday, vdmFieldDate)
                                                Case "PRIORWEEKOFYEAR"
                                                    ' Moving a full week back lowers the week number by
                                                    ' one, except across a year start.
                                                    vdmFieldDate = vdmFieldDate.AddDays(-7)
                                                    TV(UpdateIndex) = DatePart(DateInterval.WeekOfYear, vdmFieldDate)
                                                Case "PRIORYEAR"
                                                    vdmFieldDate = vdmFieldDate.AddYears(-1)
                                                    TV(UpdateIndex) = DatePart(DateInterval.Year, vdmFieldDate)
                                            End Select

                                        End If
                                    Next

                                    ' see if VoV
                                Else
                                    ' Any other formula becomes a DataColumn expression, so the
                                    ' DataTable computes it from each row's other columns; text
                                    ' the DataTable cannot parse throws on assignment and goes to
                                    ' the outer handler. In a VoV pass it goes on the column just
                                    ' appended.
                                    If CurrentFormula = True Then
                                        If (TypeOf TempVal Is DataTable) Then
                                            TempVal.Columns(TempVal.Columns.Count - 1).Expression = Expression
                                        ElseIf (TypeOf TempVal Is DataSet) Then
                                            TempVal.Tables(0).Columns(TempVal.Tables(0).Columns.Count - 1).Expression = Expression
                                        End If
                                    Else
                                        ' Outside a VoV pass, an exact-case @Date becomes today's
                                        ' date as a quoted literal: yyyy-MM-dd when NLSDates is
                                        ' on, otherwise the current culture's general text, which
                                        ' includes the midnight time.
                                        If Expression.Contains("@Date") Then
                                            If VDMSettings.NLSDates = True Then
                                                Expression = Expression.Replace("@Date", "'" & Date.Now.Date.ToString("yyyy-MM-dd") & "'")
                                            Else
                                                Expression = Expression.Replace("@Date", "'" & Date.Now.Date.ToString & "'")
                                            End If
                                        End If
                                        If (TypeOf TempVal Is DataTable) Then
                                            ' Here UpdateIndex is the field's own ordinal i, where
                                            ' the replacement column was placed.
                                            TempVal.Columns(UpdateIndex).Expression = Expression
                                        ElseIf (TypeOf TempVal Is DataSet) Then
                                            TempVal.Tables(0).Columns(UpdateIndex).Expression = Expression
                                        End If

                                    End If
                                End If

                            Next

                        End If
                    End If
                Next

            ElseIf PassType = "Summary" Then
                ' The same parallel lists as in the Detail pass, filled from each summary
                ' formula's definition file; they too accumulate across files.
                Dim SummaryFormulaFieldname As New ArrayList
                Dim SummaryFormulaExpression As New ArrayList
                Dim SummaryformulaLevel As New ArrayList
                Dim SummaryResultLevel As String = ""
                ' Counts the columns already removed, since each RemoveAt shifts later ordinals
                ' left by one.
                Dim UpdateShift As Integer = 0
                Try
                    For i As Integer = 0 To FormulaReportFields.Count - 1
                        For x As Integer = 0 To VDMCSSummaryFieldsName.Count - 1
                            Dim fieldcheck As String = VDMCSSummaryFieldsName(x).SelectedFunction.ToUpper & "(" & VDMCSSummaryFieldsName(x).Value & ")"
                            fieldcheck = fieldcheck.Replace("(", "")
                            fieldcheck = fieldcheck.Replace(")", "")


                            If FormulaReportFields(i) = fieldcheck Then
                                Try
                                    ' A matching field's column is removed from the shared
                                    ' BindingTable at its shifted ordinal, and that ordinal is
                                    ' recorded. If fields 2 and 5 both match, columns 2 and then 4
                                    ' are removed and 2 and 4 are stored; a failure is logged and
                                    ' the loops go on.
                                    AppConnections.BindingTable.Columns.RemoveAt(i - UpdateShift)
                                    SummaryFormulasToBeRemoved.Add(i - UpdateShift)
                                    UpdateShift += 1

                                    Exit For
                                Catch ex As Exception
                                    'add error
                                    AddViewError(ex.Message, "ProcessFormulas", "Error Removing Summary Formula")

                                End Try

                            End If

                        Next
                    Next
                Catch ex As Exception
                    ' A failure outside the per-column handler is logged, and the summary formulas
                    ' are still built.
                    AddViewError(ex.Message, "ProcessFormulas", "Error Removing Summary Formula")
                End Try

                ' Only summary fields with no aggregate function selected can be raw formula
                ' references.
                For i As Integer = 0 To VDMCSSummaryFieldsName.Count - 1
                    Dim CheckFormula As String = ""

                    ' A summary-only view stores the reference wrapped as ('@VDM.Margin'), so both
                    ' wrappers are stripped to leave Margin; other views store @VDM.Margin, and
                    ' only the prefix is removed.
                    If RunInfo.View.SummaryOnlyView Then
                        If VDMCSSummaryFieldsName(i).Value.ToString.Contains("@VDM.") And VDMCSSummaryFieldsName(i).SelectedFunction = "" Then

                            CheckFormula = VDMCSSummaryFieldsName(i).Value.ToString
                            CheckFormula = CheckFormula.Replace("('@VDM.", "")
                            CheckFormula = CheckFormula.Replace("')", "")
                        End If
                    Else
                        If VDMCSSummaryFieldsName(i).Value.ToString.StartsWith("@VDM.") And VDMCSSummaryFieldsName(i).SelectedFunction = "" Then
                            CheckFormula = VDMCSSummaryFieldsName(i).Value.Replace("@VDM.", "")

                        End If
                    End If

                    If Not CheckFormula = "" Then
                        ' Set whenever a summary formula file is read; nothing in this module
                        ' resets it.
                        MonthGroupingAndSummaryFormula = True
                        Dim strFormulaDefinitionInfo() As String = System.IO.File.ReadAllLines(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(AppConnections.SelectedConnection) & "\" & CheckFormula)
                        For j = 0 To strFormulaDefinitionInfo.Count - 1
                            Dim FormulaSplit() As String = strFormulaDefinitionInfo(j).Split(New String() {"!!"}, StringSplitOptions.RemoveEmptyEntries)

                            SummaryFormulaFieldname.Add(FormulaSplit(0))
                            Dim TempString As String = FormulaSplit(1) & FormulaSplit(2)
                            'subsitutute parameters if quesiton marks
                            If TempString.Contains("?") Then
                                ' Same ?name? substitution as in the Detail pass, using the same
                                ' view parameters.
                                Dim _param() As String = TempString.Split("?")
                                For z = 0 To _param.Count - 2 Step 2
                                    Dim trgtname As String = "?" & _param(z + 1) & "?"
                                    For x = 0 To ViewInfo.Parameters.Count - 1
                                        Dim VP As ViewParameter = ViewInfo.Parameters(x)
                                        If VP.Name = trgtname Then
                                            TempString = TempString.Replace(trgtname, VP.Value)
                                            Exit For
                                        End If
                                    Next

                                Next


                            End If


                            SummaryFormulaExpression.Add(TempString)
                            SummaryformulaLevel.Add(FormulaSplit(3))
                            ' Same level rule as in the Detail pass: four pieces or an unreadable
                            ' level means Detail, and only a file whose last line says Summary
                            ' goes on to build a column.
                            If FormulaSplit.Count = 4 Then
                                SummaryResultLevel = "Detail"
                            Else
                                Try
                                    If FormulaSplit(5) = "Detail" Then
                                        SummaryResultLevel = "Detail"
                                    End If
                                    If FormulaSplit(5) = "Summary" Then
                                        SummaryResultLevel = "Summary"
                                    End If
                                Catch ex As Exception
                                    SummaryResultLevel = "Detail"
                                End Try
                            End If
                        Next

                        ' The prefix is put back so the name can match the first piece of the
                        ' definition line.
                        Dim SummaryFormulaNameSelection As String = "@VDM." & CheckFormula
                        If SummaryResultLevel = "Summary" Then
                            For j = 0 To SummaryFormulaFieldname.Count - 1
                                If Not SummaryFormulaNameSelection = SummaryFormulaFieldname(j).ToString Then Continue For
                                'Datefields to be replaced here


                                If InStr(SummaryFormulaNameSelection, "@Date", CompareMethod.Text) <> 0 Then

                                    SummaryFormulaNameSelection = Replace(SummaryFormulaNameSelection, "@Date", "'" & CStr(Date.Now.Date) & "'")
                                End If

                                ' Summary columns go after the grouping columns: with two grouped
                                ' fields, summary field 1 lands at ordinal 3. Unlike the Detail
                                ' pass, the column name keeps its @VDM. prefix.
                                UpdateIndex = i + VDMCSGroupedFieldsName.Count
                                SQLField = CType(SummaryFormulaFieldname(j), String)
                                Expression = SummaryFormulaExpression(j).ToString.Replace("COMPUTE", "")

                                ' A new typed column is inserted at that ordinal; no existing
                                ' column is removed in this pass.
                                If (TypeOf TempVal Is DataTable) Then
                                    TempVal.Columns.Add(SQLField, Type.GetType(SummaryformulaLevel(j))).SetOrdinal(UpdateIndex)
                                ElseIf TypeOf TempVal Is DataSet Then
                                    TempVal.Tables(0).Columns.Add(SQLField, Type.GetType(SummaryformulaLevel(j))).SetOrdinal(UpdateIndex)
                                End If


                                ' DATEDIFF is parsed as in the Detail pass, but rows are read from
                                ' and written to the first table of dsMTMDVG, the table the
                                ' summary grid is bound to afterwards.
                                If Expression.ToUpper.StartsWith("DATEDIFF") Then
                                    Dim vdmDateDatatype As String = ""
                                    Dim vdmStartDate As New Date
                                    Dim vdmEndDate As New Date
                                    Dim vdmStartDateField As String = ""
                                    Dim vdmEndDateField As String = ""
                                    Expression = Expression.Substring(9, Expression.Length - 9)
                                    Expression = Expression.Replace(")", "")
                                    Dim crits() As String = Expression.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
                                    vdmDateDatatype = crits(0)

                                    For Each TV As DataRow In dsMTMDVG.Tables(0).Rows
                                        'get start date
                                        If crits(1).ToUpper = "@DATE" Then
                                            vdmStartDate = Date.Now.Date
                                        Else
                                            vdmStartDateField = crits(1)
                                            If TV(vdmStartDateField) Is DBNull.Value Then
                                                vdmStartDate = #12:00:00 AM#
                                            Else
                                                vdmStartDate = CDate(TV(vdmStartDateField))
                                            End If

                                        End If
                                        'get end datae
                                        If crits(2).ToUpper = "@DATE" Then
                                            vdmEndDate = Date.Now.Date
                                        Else
                                            vdmEndDateField = crits(2)
                                            If TV(vdmEndDateField) Is DBNull.Value Then
                                                vdmEndDate = #12:00:00 AM#
                                            Else
                                                vdmEndDate = CDate(TV(vdmEndDateField))
                                            End If
                                        End If


                                        'dates set now calc datediff
                                        Select Case vdmDateDatatype.ToUpper
                                            Case "DAY"
                                                'datediff
                                                If vdmStartDate = #12:00:00 AM# Or vdmEndDate = #12:00:00 AM# Then
                                                    TV(UpdateIndex) = DBNull.Value
                                                Else
                                                    TV(UpdateIndex) = DateDiff(DateInterval.Day, vdmStartDate, vdmEndDate)
                                                End If

                                            Case "WEEK"
                                                If vdmStartDate = #12:00:00 AM# Or vdmEndDate = #12:00:00 AM# Then
                                                    TV(UpdateIndex) = DBNull.Value
                                                Else
                                                    TV(UpdateIndex) = DateDiff(DateInterval.WeekOfYear, vdmStartDate, vdmEndDate)
                                                End If
                                            Case "MONTH"
                                                If vdmStartDate = #12:00:00 AM# Or vdmEndDate = #12:00:00 AM# Then
                                                    TV(UpdateIndex) = DBNull.Value
                                                Else
                                                    TV(UpdateIndex) = DateDiff(DateInterval.Month, vdmStartDate, vdmEndDate)
                                                End If
                                            Case "YEAR"
                                                If vdmStartDate = #12:00:00 AM# Or vdmEndDate = #12:00:00 AM# Then
                                                    TV(UpdateIndex) = DBNull.Value
                                                Else
                                                    TV(UpdateIndex) = DateDiff(DateInterval.Year, vdmStartDate, vdmEndDate)
                                                End If
                                        End Select
                                    Next


                                ElseIf Expression.ToUpper.StartsWith("DATEPARSE") Then
                                    Dim vdmDateFunction As String = ""
                                    Dim vdmFieldDate As New Date
                                    Dim vdmFieldDateString As String = ""
                                    ' This keyword is DATEPARSE, ten characters with its bracket,
                                    ' so DATEPARSE(Quarter,OrderDate) gives Quarter and OrderDate;
                                    ' the parts come from the Date's own Day, Month and Year
                                    ' properties, and rows come from Table.
                                    Expression = Expression.Substring(10, Expression.Length - 10)
                                    Expression = Expression.Replace(")", "")
                                    Dim crits() As String = Expression.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
                                    vdmDateFunction = crits(0)
                                    vdmFieldDateString = crits(1)
                                    For Each TV As DataRow In Table.Rows
                                        'get start date
                                        If TV(vdmFieldDateString) Is DBNull.Value Then
                                            vdmFieldDate = #12:00:00 AM#
                                        Else
                                            vdmFieldDate = CDate(TV(vdmFieldDateString))

                                        End If

                                        If Not vdmFieldDate = #12:00:00 AM# Then
                                            'dates set now calc datepart
                                            Select Case vdmDateFunction.ToUpper

                                                Case "DAY"
                                                    'datepart
                                                    TV(UpdateIndex) = vdmFieldDate.Day
                                                Case "MONTH"
                                                    TV(UpdateIndex) = vdmFieldDate.Month
                                                Case "QUARTER"
                                                    ' The quarter comes from the month: 1 to 3 gives 1,
                                                    ' 4 to 6 gives 2, 7 to 9 gives 3 and 10 to 12 gives
                                                    ' 4.
                                                    If (vdmFieldDate.Month >= 1 And vdmFieldDate.Month <= 3) Then
                                                        TV(UpdateIndex) = 1
                                                    ElseIf (vdmFieldDate.Month >= 4 And vdmFieldDate.Month <= 6) Then
                                                        TV(UpdateIndex) = 2
                                                    ElseIf (vdmFieldDate.Month >= 7 And vdmFieldDate.Month <= 9) Then
                                                        TV(UpdateIndex) = 3
                                                    ElseIf (vdmFieldDate.Month >= 10 And vdmFieldDate.Month <= 12) Then
                                                        TV(UpdateIndex) = 4
                                                    End If
                                                Case "YEAR"
                                                    TV(UpdateIndex) = vdmFieldDate.Year
                                                Case "NEXTDAY"
                                                    ' As in the Detail pass, the date is shifted before
                                                    ' the part is taken, so NEXTDAY on a month's last
                                                    ' day gives 1.
                                                    vdmFieldDate = vdmFieldDate.AddDays(1)
                                                    TV(UpdateIndex) = vdmFieldDate.Day
                                                Case "NEXTMONTH"
                                                    vdmFieldDate = vdmFieldDate.AddMonths(1)
                                                    TV(UpdateIndex) = vdmFieldDate.Month
                                                Case "NEXTQUARTER"
                                                    ' The following quarter wraps from 4 back to 1, so
                                                    ' months 10 to 12 give 1.
                                                    If (vdmFieldDate.Month >= 1 And vdmFieldDate.Month <= 3) Then
                                                        TV(UpdateIndex) = 2
                                                    ElseIf (vdmFieldDate.Month >= 4 And vdmFieldDate.Month <= 6) Then
                                                        TV(UpdateIndex) = 3
                                                    ElseIf (vdmFieldDate.Month >= 7 And vdmFieldDate.Month <= 9) Then
                                                        TV(UpdateIndex) = 4
                                                    ElseIf (vdmFieldDate.Month >= 10 And vdmFieldDate.Month <= 12) Then
                                                        TV(UpdateIndex) = 1
                                                    End If
                                                Case "NEXTYEAR"
                                                    vdmFieldDate = vdmFieldDate.AddYears(1)
                                                    TV(UpdateIndex) = vdmFieldDate.Year
                                                Case "PRIORDAY"
                                                    vdmFieldDate = vdmFieldDate.AddDays(-1)
                                                    TV(UpdateIndex) = vdmFieldDate.Day
                                                Case "PRIORMONTH"
                                                    vdmFieldDate = vdmFieldDate.AddMonths(-1)
                                                    TV(UpdateIndex) = vdmFieldDate.Month
                                                Case "PRIORQUARTER"
                                                    ' The previous quarter wraps from 1 back to 4, so
                                                    ' months 1 to 3 give 4.
                                                    If (vdmFieldDate.Month >= 1 And vdmFieldDate.Month <= 3) Then
                                                        TV(UpdateIndex) = 4
                                                    ElseIf (vdmFieldDate.Month >= 4 And vdmFieldDate.Month <= 6) Then
                                                        TV(UpdateIndex) = 1
                                                    ElseIf (vdmFieldDate.Month >= 7 And vdmFieldDate.Month <= 9) Then
                                                        TV(UpdateIndex) = 2
                                                    ElseIf (vdmFieldDate.Month >= 10 And vdmFieldDate.Month <= 12) Then
                                                        TV(UpdateIndex) = 3
                                                    End If
                                                Case "PRIORYEAR"
                                                    vdmFieldDate = vdmFieldDate.AddYears(-1)
                                                    TV(UpdateIndex) = vdmFieldDate.Year
                                            End Select
                                        End If
                                    Next


                                Else
                                    ' Other summary formulas become an expression on the inserted
                                    ' column; no @Date replacement is made for them.
                                    If (TypeOf TempVal Is DataTable) Then
                                        TempVal.Columns(UpdateIndex).Expression = Expression
                                    ElseIf (TypeOf TempVal Is DataSet) Then
                                        TempVal.Tables(0).Columns(UpdateIndex).Expression = Expression
                                    End If

                                End If

                            Next
                        End If
                    End If
                Next
            End If
            ' After a Summary pass the grid is rebound to dsMTMDVG's first table when that DataSet
            ' has any table, otherwise to dtSummaryFiltered if it holds rows. Clearing DataSource
            ' first and calling PopulateColumns makes the grid rebuild its columns, so formula
            ' columns added in this pass show up.
            If PassType = "Summary" And dsMTMDVG.Tables.Count > 0 Then
                ' dtSummaryFiltered, the grid and SummaryBindingTable all end up on this one table
                ' instance before BindSummary runs.
                dtSummaryFiltered = dsMTMDVG.Tables(0)
                VDMMain.dvgSummary.DataSource = Nothing
                VDMMain.dvgSummary.DataSource = dsMTMDVG.Tables(0)
                VDMMain.dvgSummary.MainView.PopulateColumns()
                VDMMain.SummaryBindingTable = dsMTMDVG.Tables(0)
                VDMMain.BindSummary()
            ElseIf PassType = "Summary" And dtSummaryFiltered.Rows.Count > 0 Then
                VDMMain.dvgSummary.DataSource = Nothing
                VDMMain.dvgSummary.DataSource = dtSummaryFiltered
                VDMMain.dvgSummary.MainView.PopulateColumns()
                VDMMain.SummaryBindingTable = dtSummaryFiltered
                VDMMain.BindSummary()
            End If

        Catch ex As Exception
            ' Errors go to the view errors and to the log as warning 3211; Expression holds the
            ' last formula text built, possibly already trimmed by the date parsing.
            AddViewError(ex.Message, "ProcessFormulas", "Error with Formula " & Expression)
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error with VDMFormula " & Expression & ". " & ex.Message, False, "", "Warning", 3211, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)


        End Try


    End Sub

    ''' <summary>
    ''' Processes the Filtering of @VDMEX Computed Fields within the Detailed Results
    ''' </summary>
    Public Sub FilterVDMExpressions()
        'This method runs when a user decides to filter the results on a VDM expression on the toolbar in Detail Mode
        'Ex.  VDM.RedCreditHighVolume = @VDMEX.CreditAmount)*ExchangeRate  >  1000 and @VDMEX.ExchangeRate5 = 1.32

        Dim ViewInfo As ViewInfo
        ' Parameter values for the filter come from the VoV definition when one is running.
        If RunInfo.IsVoV = True Then
            ViewInfo = RunInfo.VoV
        Else
            ViewInfo = RunInfo.View
        End If

        Try
            ' Both result tables start empty, so when building the filter fails, the filtered
            ' results are empty rather than the rows of the previous run.
            AppConnections.BindingTableFiltered = New DataTable
        Catch ex As Exception

        End Try
        Try
            dtSummaryFiltered = New DataTable
        Catch ex As Exception

        End Try

        Try

            Dim dvgTempFormula As String = ""
            ' The view reads the shared BindingTable directly; RowFilter only changes which rows
            ' it exposes, and ToTable copies those rows out.
            DVDetails = New DataView(AppConnections.BindingTable)
            'if @VDMEX exists then filter results
            Try
                If ExpressionFilters.Count > 0 Then

                    Dim formatstring As String = ""

                    For i As Integer = 0 To ExpressionFilters.Count - 1

                        ' Only entries starting with @VDMEX. are taken; they are appended to
                        ' DVFilterArrayList, which this method does not clear, so entries from
                        ' earlier calls stay in the list.
                        If CType(ExpressionFilters(i), String).StartsWith("@VDMEX.") Then
                            Dim s As String = ExpressionFilters(i)

                            DVFilterArrayList.Add(s)
                            formatstring = formatstring & " AND " & s

                        End If
                    Next
                    ' The filter text is rebuilt from the whole of DVFilterArrayList, not only
                    ' from the entries just added.
                    formatstring = ""
                    For i As Integer = 0 To DVFilterArrayList.Count - 1
                        Dim f As String = CStr(DVFilterArrayList(i))
                        ' The prefix is shortened first so that an @ left in a clause marks a
                        ' reserved word; such a clause is replaced by the whole
                        ' ReservedWordFilteringValue when that is set, and kept as written
                        ' otherwise.
                        f = f.Replace("@VDMEX.", "VDMEX.")
                        If InStr(f, "@", CompareMethod.Text) <> 0 Then
                            If Not ReservedWordFilteringValue = "" Then
                                formatstring = formatstring & " AND " & ReservedWordFilteringValue

                            Else
                                formatstring = formatstring & " AND " & f

                            End If
                        Else
                            formatstring = formatstring & " AND " & f

                        End If

                    Next
                    ' Strips the leading joiner: clauses A and B give ' AND A AND B', which
                    ' becomes A AND B.
                    If formatstring.StartsWith(" AND ") Then
                        formatstring = formatstring.Substring(5, formatstring.Length - 5)
                    End If

                    'LastDayOfLastMonth
                    Dim CurrentDate As Date = Date.Now().Date
                    ' @LastDayOfLastMonth becomes the last day of the previous calendar month as a
                    ' quoted yyyy-MM-dd literal from ReservedWords.GetLastDayOfMonth; run in
                    ' March, it gives the last day of February.
                    Dim prevMonth As Date = CurrentDate.AddMonths(-1)
                    Dim prevMonthStr = ReservedWords.GetLastDayOfMonth(prevMonth).ToString("yyyy-MM-dd")
                    If InStr(formatstring, "@LastDayOfLastMonth", CompareMethod.Text) <> 0 Then
                        formatstring = formatstring.Replace("@LastDayOfLastMonth", "'" & prevMonthStr & "'")
                    End If

                    ' Each view parameter's name is replaced by its value everywhere in the text,
                    ' case-sensitively and in parameter order.
                    For i As Integer = 0 To ViewInfo.Parameters.Count - 1
                        Dim VP As New ViewParameter
                        VP = ViewInfo.Parameters(i)
                        formatstring = formatstring.Replace(VP.Name, VP.Value)
                    Next
                    If formatstring.StartsWith(" AND ") Then
                        formatstring = formatstring.Substring(5, formatstring.Length - 5)
                    End If


                    ' The @VDMEX. prefix is restored before the text becomes the RowFilter, so the
                    ' column references carry it again.
                    formatstring = formatstring.Replace("VDMEX.", "@VDMEX.")

                    ' An invalid filter throws on assignment and is reported by the handler; on
                    ' success the filtered copy becomes BindingTableFiltered, and dtDVSummary gets
                    ' its own copy so that changing one leaves the other alone.
                    DVDetails.RowFilter = formatstring
                    dtDVDetails = DVDetails.ToTable
                    AppConnections.BindingTableFiltered = dtDVDetails
                    dtDVSummary = dtDVDetails.Copy

                Else

                    ' With no expression filters, every row of BindingTable is copied unfiltered.
                    dtDVDetails = DVDetails.ToTable
                    AppConnections.BindingTableFiltered = dtDVDetails
                    dtDVSummary = dtDVDetails.Copy

                End If

                ' The detail grid's main view is captured as a ColumnView, and the grid is bound
                ' to the unfiltered BindingTable; the filtered rows are exposed through
                ' BindingTableFiltered.
                DvgReportResultsColumnView = CType(VDMMain.dvgReportResults.MainView, ColumnView)

                VDMMain.dvgReportResults.DataSource = AppConnections.BindingTable


            Catch ex As Exception
                ' Filter errors are logged as warning 3213 and shown to the user; the outer
                ' handler swallows anything else.
                WriteLog(ProcessID, RunInfo.View.ViewName, "Error with Filtering Formula " & dvgTempFormula & ". " & ex.Message, False, "", "Warning", 3213, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)

                XtraMessageBox.Show("Error with Filtering Formula or Expression. " & dvgTempFormula & ". " & ex.Message, "Formula Error")
            End Try

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Processes the Filtering of @VDM Fields within the Detailed Results based on the values the user selects when filtering the detail results
    ''' </summary>
    '''<param name="IncludeSort">Sorting flag passed by the caller; currently unused</param>
    Public Sub FilterVDMFormulaValues(ByVal IncludeSort As Boolean)


        Dim ViewInfo As ViewInfo
        ' Parameter values for the filter come from the VoV definition when one is running.
        If RunInfo.IsVoV = True Then
            ViewInfo = RunInfo.VoV
        Else
            ViewInfo = RunInfo.View
        End If
        Try
            ' Both result tables start empty, so a failed filter leaves empty filtered results.
            AppConnections.BindingTableFiltered = New DataTable
        Catch ex As Exception

        End Try
        Try
            dtSummaryFiltered = New DataTable
        Catch ex As Exception

        End Try

        Try

            Dim dvgTempFormula As String = ""
            DVDetails = New DataView(AppConnections.BindingTable)
            'if @VDM exists then filter results
            Try
                ' Each filter starting with @VDM. loses that prefix, is appended to
                ' DVFilterArrayList and is joined into VDMTempForm with AND; unlike the expression
                ' filter, only entries from this call make up the text.
                If FormulaFilters.Count > 0 Then

                    Dim VDMTempForm As String = ""

                    For i As Integer = 0 To FormulaFilters.Count - 1

                        If CType(FormulaFilters(i), String).StartsWith("@VDM.") Then

                            Dim FilterValue As String = CType(FormulaFilters(i), String)
                            FilterValue = FilterValue.Replace("@VDM.", "")
                            DVFilterArrayList.Add(FilterValue)

                            VDMTempForm = VDMTempForm & " AND " & FilterValue

                        End If
                    Next

                    ' Strips the leading joiner, so ' AND A AND B' becomes A AND B.
                    If VDMTempForm.StartsWith(" AND ") Then
                        VDMTempForm = VDMTempForm.Substring(5, VDMTempForm.Length - 5)
                    End If

                    'LastDayOfLastMonth
                    Dim CurrentDate As Date = Date.Now().Date
                    Dim prevMonth As Date = CurrentDate.AddMonths(-1)
                    ' @LastDayOfLastMonth becomes the last day of the previous month as a quoted
                    ' yyyy-MM-dd literal, as in the expression filter.
                    Dim prevMonthStr = ReservedWords.GetLastDayOfMonth(prevMonth).ToString("yyyy-MM-dd")
                    If InStr(VDMTempForm, "@LastDayOfLastMonth", CompareMethod.Text) <> 0 Then
                        VDMTempForm = VDMTempForm.Replace("@LastDayOfLastMonth", "'" & prevMonthStr & "'")
                    End If

                    ' View parameter names are replaced by their values, case-sensitively and in
                    ' parameter order.
                    For i As Integer = 0 To ViewInfo.Parameters.Count - 1
                        Dim VP As New ViewParameter
                        VP = ViewInfo.Parameters(i)
                        VDMTempForm = VDMTempForm.Replace(VP.Name, VP.Value)
                    Next


                    ' If an @ remains after reserved-word and parameter substitution, the whole
                    ' filter is replaced by ReservedWordFilteringValue rather than a single
                    ' clause; otherwise the built text is used.
                    If InStr(VDMTempForm, "@", CompareMethod.Text) <> 0 Then
                        DVDetails.RowFilter = ReservedWordFilteringValue
                        dtDVDetails = DVDetails.ToTable
                        AppConnections.BindingTableFiltered = dtDVDetails
                        dtDVSummary = dtDVDetails.Copy
                    Else
                        DVDetails.RowFilter = VDMTempForm
                        dtDVDetails = DVDetails.ToTable
                        AppConnections.BindingTableFiltered = dtDVDetails
                        dtDVSummary = dtDVDetails.Copy
                    End If

                Else

                    ' With no formula filters, every row is copied unfiltered; this method leaves
                    ' the grid's binding as it is.
                    dtDVDetails = DVDetails.ToTable
                    AppConnections.BindingTableFiltered = dtDVDetails
                    dtDVSummary = dtDVDetails.Copy

                End If

            Catch ex As Exception
                ' Errors are added to the view errors, logged as warning 3215 and shown to the
                ' user.
                AddViewError(ex.Message, "ClientSideFormulas", "Error Filtering Formula")
                WriteLog(ProcessID, RunInfo.View.ViewName, "Error with Filtering Formula " & dvgTempFormula & ". " & ex.Message, False, "", "Warning", 3215, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)


                XtraMessageBox.Show("Error with Filtering Formula or Expression. " & dvgTempFormula & ". " & ex.Message, "Formula Error")
            End Try
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Gets the list of Formulas found within the default Formulas Directory for this connection 
    ''' </summary>
    ''' <param name="SelectedFormula">Name of Selected Formula in Formula Lookup Window</param>
    ''' <param name="LookupMethod">Which type of Formula Work.  Populate the Formula Form or list Formulas in the Formula Lookup</param>
    Public Sub GetFormulas(ByVal SelectedFormula As String, ByVal LookupMethod As String)
        ' LookupMethod chooses between filling the formula editor from one definition file and
        ' listing every file in the formulas folder.
        Select Case LookupMethod
            Case "PopulateFormulaForm"
                Try
                    ' The bare @VDM name opens the Formulas page without loading a definition.
                    If SelectedFormula = "@VDM" Then
                        VDMMain.NavigationFrameMain.SelectedPage = VDMMain.NavPageFormulas

                    Else

                        Dim TempSplit() As String
                        ' The prefix is removed so the name is the file name inside the connection
                        ' database's formulas folder.
                        SelectedFormula = SelectedFormula.Replace("@VDM.", "")



                        Dim strFormulaDefinitionInfo() As String = System.IO.File.ReadAllLines(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(AppConnections.SelectedConnection) & "\" & SelectedFormula)
                        ' Only a line whose name, without @VDM. and ignoring case, equals the
                        ' selected name fills the editor and shows the main form; with several
                        ' matching lines the last one wins.
                        For L = 0 To strFormulaDefinitionInfo.Count - 1
                            TempSplit = strFormulaDefinitionInfo(L).Split(New String() {"!!"}, StringSplitOptions.RemoveEmptyEntries)
                            If Not TempSplit(0).Replace("@VDM.", "") = SelectedFormula Then Continue For
                            VDMMain.txtFormulaName.Text = TempSplit(0).Replace("@VDM.", "")
                            ' The pieces map to editor fields in file order: function, formula
                            ' text, then data type name.
                            VDMMain.cmbFormulaFunction.EditValue = TempSplit(1)
                            VDMMain.txtFormula.Text = TempSplit(2)
                            VDMMain.cmbDataType.EditValue = TempSplit(3)

                            ' The level check follows the same rule as the processing passes, but
                            ' it only ever ticks a box; neither box is cleared here, so a box
                            ' ticked for an earlier formula stays ticked.
                            If TempSplit.Count = 4 Then
                                VDMMain.chkDetailFormula.Checked = True
                            Else
                                Try
                                    If TempSplit(5) = "Detail" Then
                                        VDMMain.chkDetailFormula.Checked = True
                                    End If
                                    If TempSplit(5) = "Summary" Then
                                        VDMMain.chkSummaryFormula.Checked = True
                                    End If
                                Catch ex As Exception
                                    VDMMain.chkDetailFormula.Checked = True
                                End Try

                            End If
                            VDMMain.Show()
                        Next
                    End If
                Catch ex As Exception
                    ' A blank name comes from a cancelled Open dialog and is no error.
                    If SelectedFormula <> "" Then XtraMessageBox.Show("Error with Formula. " & ex.Message, "Formula Error")
                End Try

            Case "FormulaLookup"
                'List Formulas to FormulaLookup form
                Try
                    Dim StrFiles() As String
                    ' Every file in the connection database's formulas folder counts as a formula;
                    ' the folder path is cut off so only the file name is listed. Items are
                    ' appended to whatever the list already holds, and a missing folder throws
                    ' into the error box.
                    StrFiles = System.IO.Directory.GetFiles(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(AppConnections.SelectedConnection) & "\")
                    For L = 0 To StrFiles.Count - 1
                        FormulaLookup.lstFormulas.Items.Add(StrFiles(L).Replace(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(AppConnections.SelectedConnection) & "\", ""))
                        ' The lookup form is shown inside the loop, so it opens only when at least
                        ' one file exists.
                        FormulaLookup.Show()

                    Next
                Catch ex As Exception
                    XtraMessageBox.Show("Error listing Formulas. " & ex.Message, "Formula Error")
                End Try
        End Select
    End Sub

End Module
