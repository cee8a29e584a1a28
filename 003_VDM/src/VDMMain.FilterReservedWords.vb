' Builds one WHERE-clause fragment for a filter value by finding an @ reserved word in it and
' replacing it with a date, a date range, or an environment or connection value.
' ProcessReservedWord first runs an If/ElseIf chain. Inside its final Else come the quarter
' blocks, which return as soon as they produce a result, and then a second If/ElseIf chain that
' ends in a plain fallback. Each date result is wrapped in a delimiter chosen from
' GlobalVars.AppConnections.IsAccess. It is formatted as ISO text or with the form's Culture,
' depending on GlobalVars.VDMSettings.NLSDates, and joined to Field with the text returned by
' ReturnOperator(Op). Text values, and counts that fail IsNumeric, are handed to ProcessValue
' together with Table and FieldName. Option Compare Text makes the String = tests against
' connection type names, and InStr, ignore case.
Option Compare Text

Imports System.IO

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Turns one filter value into SQL condition text for Field. Reserved words that start with @
    ''' become either a single date literal compared with the chosen operator, or an inclusive range
    ''' for a whole period in parentheses (Field &gt;= start AND Field &lt;= end). User, machine and
    ''' connection words become text values handed to ProcessValue. Branch order matters throughout,
    ''' because many keywords contain other keywords, so the more specific test has to come first.
    ''' </summary>
    Private Function ProcessReservedWord(ByVal Value As String, ByVal Field As String, ByVal Op As String, ByVal Table As String, ByVal FieldName As String) As String
        'If value contains a reserved word, evaluate it here
        Dim ReturnString As String
        ' This is the reference moment for most branches, so the start and end of one range come
        ' from the same instant. The @DATE branch and the @<day>DAY branches read Date.Now again
        ' instead.
        Dim dtimValue As Date = Date.Now
        ' Access date literals are enclosed in #. Other databases get the date as a quoted string.
        Dim delim As String = "'"
        ' The delimiter is chosen once and then used for both single literals and the two bounds
        ' of a range, so every date in one fragment has the same wrapping. Values passed to
        ' ProcessValue never get this delimiter, so any quoting of them is up to ProcessValue.
        If GlobalVars.AppConnections.IsAccess Then delim = "#"
        ' This test and the other InStr tests match the word anywhere in the value. Any text
        ' before or after the word is replaced by the computed value.
        If InStr(Value.ToUpper, "@DATE") Then
            ' NLSDates selects ISO yyyy-MM-dd text. Otherwise the short date pattern "d" of
            ' Culture is used, so the literal's layout follows that culture.
            If GlobalVars.VDMSettings.NLSDates Then
                Value = delim & Date.Now.ToString("yyyy-MM-dd") & delim
                ' The operator text from ReturnOperator(Op) sits between the field and the
                ' literal, with one space on each side. For a Field of OrderDate and an operator
                ' text of >=, on a non-Access connection with NLSDates on, the result reads
                ' OrderDate >= '<today in yyyy-MM-dd>'.
                ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
            Else
                ' The "d" pattern depends on Culture, so the same filter can produce day-first or
                ' month-first text under different culture settings. The comparison only works if
                ' the database reads that text the same way.
                Value = delim & Date.Now.ToString("d", Culture) & delim
                ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
            End If

        ElseIf InStr(Value.ToUpper, "@THISMONTH") Then
            ' this month
            Dim firstDayOfThisMonth As Date = ReservedWords.GetFirstDayOfMonth(dtimValue)
            ' GetLastDayOfMonth is called without the ReservedWords qualifier that the first-day
            ' helper uses. Both calls receive the same dtimValue, so both bounds are taken from
            ' the same month even in a call made at the end of a month.
            Dim LastDayOfThisMonth As Date = GetLastDayOfMonth(dtimValue)
            Dim strFirstDayOfThisMonth As String = firstDayOfThisMonth.ToString("yyyy-MM-dd")
            Dim strLastDayOfThisMonth As String = LastDayOfThisMonth.ToString("yyyy-MM-dd")
            If GlobalVars.VDMSettings.NLSDates Then
                ' The parentheses keep the AND pair together when this fragment is later joined to
                ' other conditions, so an OR next to it cannot split the range. Both bounds use >=
                ' and <=, so both end days are included.
                ReturnString = "(" & Field & " >= " & delim & strFirstDayOfThisMonth & delim & " AND " & Field & " <= " & delim & strLastDayOfThisMonth & delim & ")"
            Else
                ' Both bounds use the same Culture short date pattern, so they share one layout,
                ' even though that layout differs from the ISO text built above.
                ReturnString = "(" & Field & " >= " & delim & firstDayOfThisMonth.ToString("d", Culture) & delim & " AND " & Field & " <= " & delim & LastDayOfThisMonth.ToString("d", Culture) & delim & ")"
            End If

        ElseIf InStr(Value.ToUpper, "@LASTMONTH") Then
            ' last month
            Dim strFirstDayOfLastMonth As String
            ' The first day is found in the current month and then moved back one month, so it is
            ' always the 1st. The last day comes from shifting today back first.
            Dim firstDayOfLastMonth As Date = ReservedWords.GetFirstDayOfMonth(dtimValue).AddMonths(-1)
            ' Example: on day 31 of month 3, AddMonths(-1) clamps to the last valid day of month
            ' 2. That day is still in month 2, so the month end is taken from month 2 and does not
            ' spill into month 3.
            Dim LastDayOfLastMonth As Date = GetLastDayOfMonth(dtimValue.AddMonths(-1))
            Dim strLastDayOfLastMonth As String
            strFirstDayOfLastMonth = firstDayOfLastMonth.ToString("yyyy-MM-dd")
            strLastDayOfLastMonth = LastDayOfLastMonth.ToString("yyyy-MM-dd")
            If GlobalVars.VDMSettings.NLSDates Then
                ' Example: on any day of month 7 the range runs from the 1st to the 30th of month
                ' 6.
                ReturnString = "(" & Field & " >= " & delim & strFirstDayOfLastMonth & delim & " AND " & Field & " <= " & delim & strLastDayOfLastMonth & delim & ")"
            Else
                ReturnString = "(" & Field & " >= " & delim & firstDayOfLastMonth.ToString("d", Culture) & delim & " AND " & Field & " <= " & delim & LastDayOfLastMonth.ToString("d", Culture) & delim & ")"
            End If

        ElseIf InStr(Value.ToUpper, "@FIRSTDAYTHISMONTH") Then
            ' The first of the month is built from the year and month alone, which also drops the
            ' time of day. The literal is therefore the same whatever time the call runs.
            Dim firstDayOfThisMonth As Date = New Date(dtimValue.Year, dtimValue.Month, 1)
            If GlobalVars.VDMSettings.NLSDates Then
                Value = delim & firstDayOfThisMonth.ToString("yyyy-MM-dd") & delim
                ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
            Else
                Value = delim & firstDayOfThisMonth.ToString("d", Culture) & delim
                ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
            End If

        ElseIf InStr(Value.ToUpper, "@LASTDAYTHISMONTH") Then
            ' Starting from day 1 means the AddMonths below never has to clamp. From a late day
            ' such as the 31st, a forward month step could land in a shorter month, and the step
            ' back of one day would then miss the month end.
            Dim lastDayOfThisMonth As Date = New Date(dtimValue.Year, dtimValue.Month, 1)
            ' First of this month, forward one month, back one day. For a 30-day month this gives
            ' the 30th, without the code needing to know any month lengths.
            lastDayOfThisMonth = lastDayOfThisMonth.AddMonths(1).AddDays(-1)
            If GlobalVars.VDMSettings.NLSDates Then
                Value = delim & lastDayOfThisMonth.ToString("yyyy-MM-dd") & delim
                ' Example: in a 31-day month the literal is the 31st, and in month 2 of a leap
                ' year it is the 29th.
                ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
            Else
                Value = delim & lastDayOfThisMonth.ToString("d", Culture) & delim
                ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
            End If

        ElseIf Value.StartsWith("@") And InStr(Value.ToUpper, "LASTDAY") And InStr(Value.ToUpper, "MONTHSOUT") Then
            ' This branch handles @LASTDAY<n>MONTHSOUT. It has to stay ahead of the
            ' @<day>DAY<n>MONTHSOUT branch further down, because LASTDAY contains DAY and that
            ' branch would otherwise split the text there. @LASTDAYTHISMONTH never reaches this
            ' point, because it was caught above.
            Dim newmonths As String = ""
            ' Upper-casing first lets the Replace calls below match whatever case was typed, since
            ' String.Replace compares case-sensitively.
            newmonths = Value.ToUpper
            ' Replace removes every occurrence, so the count is whatever text remains once @,
            ' LASTDAY and MONTHSOUT are gone. For example, @LASTDAY3MONTHSOUT leaves 3.
            newmonths = newmonths.Replace("@", "")
            newmonths = newmonths.Replace("LASTDAY", "")
            newmonths = newmonths.Replace("MONTHSOUT", "")
            newmonths = newmonths
            Dim NewDate As Date = New Date(dtimValue.Year, dtimValue.Month, 1)
            ' IsNumeric also accepts a sign or a decimal. A negative count moves backwards here: n
            ' = 0 gives the last day of this month, and n = -1 gives the last day of last month.
            If IsNumeric(newmonths) Then
                ' This gives the last day of the month n months ahead: take the first of this
                ' month, add n + 1 months, then step back one day. With today in month 5 and n =
                ' 2, that is the first of month 8 minus one day, which is the last day of month 7.
                ' Starting from the 1st means AddMonths never has to clamp a late day. The "+ 1"
                ' is numeric addition, because the other operand is a number.
                NewDate = NewDate.AddMonths(newmonths + 1).AddDays(-1)
                If GlobalVars.VDMSettings.NLSDates Then
                    Value = delim & NewDate.ToString("yyyy-MM-dd") & delim
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                Else
                    Value = delim & NewDate.ToString("d", Culture) & delim
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                End If
            Else
                ' ProcessValue receives the original text with the @ and the words still in it. An
                ' unparsable count such as @LASTDAYXMONTHSOUT is therefore compared as a literal
                ' value, not as a date.
                ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
            End If

        ElseIf Value.StartsWith("@") And InStr(Value.ToUpper, "LASTDAY") And InStr(Value.ToUpper, "MONTHSAGO") Then
            ' This branch takes @LASTDAY<n>MONTHSAGO. Like its MONTHSOUT twin, it must come before
            ' the @<day>DAY<n>MONTHSAGO branch, which would otherwise split LASTDAY on DAY.
            Dim newmonths As String = ""
            newmonths = Value.ToUpper
            newmonths = newmonths.Replace("@", "")
            newmonths = newmonths.Replace("LASTDAY", "")
            newmonths = newmonths.Replace("MONTHSAGO", "")
            newmonths = newmonths
            Dim NewDate As Date = New Date(dtimValue.Year, dtimValue.Month, 1)
            ' Unlike the OUT form, a negative count here moves forward. n = -1 gives AddMonths(2)
            ' from the first of this month, so the result is the last day of next month.
            If IsNumeric(newmonths) Then
                ' This mirrors the MONTHSOUT form: take the first of this month, go back n - 1
                ' months, then go back one day. n = 1 gives the last day of last month, and n = 2
                ' the last day of the month before that. n = 0 gives the last day of this month.
                NewDate = NewDate.AddMonths(-(newmonths - 1)).AddDays(-1)
                If GlobalVars.VDMSettings.NLSDates Then
                    Value = delim & NewDate.ToString("yyyy-MM-dd") & delim
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                Else
                    Value = delim & NewDate.ToString("d", Culture) & delim
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                End If
            Else
                ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
            End If

        ElseIf Value.ToUpper.StartsWith("@TODAY") And InStr(Value.ToUpper, "MONTHSAGO") Then
            ' @TODAY<n>MONTHSAGO keeps today's day of month, unlike the LASTDAY forms. It must
            ' come before the @<day>DAY<n>MONTHSAGO branch, because @TODAY contains DAY and that
            ' branch would split @TODAY3MONTHSAGO into @TO and 3MONTHSAGO.
            Dim newmonths As String = ""
            newmonths = Value.ToUpper
            ' Removing @TODAY, not just @, leaves only the count. For @TODAY6MONTHSAGO that is 6,
            ' which the next step turns into -6.
            newmonths = newmonths.Replace("@TODAY", "")
            newmonths = newmonths.Replace("MONTHSAGO", "")
            ' The minus sign is put in front before the numeric test. The same text then both
            ' passes IsNumeric and moves backwards in AddMonths.
            newmonths = "-" & newmonths
            ' A numeric text is passed straight to AddMonths, which takes an Integer, so the
            ' string is converted implicitly at that call.
            If IsNumeric(newmonths) Then
                If GlobalVars.VDMSettings.NLSDates Then
                    ' AddMonths keeps the day of month but clamps it to the length of the target
                    ' month. From the 31st, going back three months can land on the 30th or on the
                    ' last day of a shorter month. Both date formats drop the time of day.
                    Value = delim & (dtimValue.AddMonths(newmonths)).ToString("yyyy-MM-dd") & delim
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                Else
                    Value = delim & (dtimValue.AddMonths(newmonths)).ToString("d", Culture) & delim
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                End If
            Else
                ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
            End If

        ElseIf Value.ToUpper.StartsWith("@TODAY") And InStr(Value.ToUpper, "MONTHSOUT") Then
            ' @TODAY<n>MONTHSOUT mirrors the AGO form. It too must come before the
            ' @<day>DAY<n>MONTHSOUT branch, which would otherwise split @TODAY at DAY.
            Dim newmonths As String = ""
            newmonths = Value.ToUpper
            newmonths = newmonths.Replace("@TODAY", "")
            newmonths = newmonths.Replace("MONTHSOUT", "")
            ' No sign is added for the OUT forms, so the count is used as given. A negative count
            ' therefore moves into the past.
            newmonths = newmonths
            If IsNumeric(newmonths) Then
                If GlobalVars.VDMSettings.NLSDates Then
                    ' Example: from day 30 of month 12, @TODAY2MONTHSOUT lands in month 2 of the
                    ' next year, clamped to that month's last day. The year carries over because
                    ' AddMonths works on the full date.
                    Value = delim & (dtimValue.AddMonths(newmonths)).ToString("yyyy-MM-dd") & delim
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                Else
                    Value = delim & (dtimValue.AddMonths(newmonths)).ToString("d", Culture) & delim
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                End If
            Else
                ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
            End If

        ElseIf InStr(Value.ToUpper, "@NEXTMONTH") Then
            Dim strFirstDayOfNextMonth As String
            ' This is the same pattern as @LASTMONTH with the shift reversed. The first day is
            ' moved forward after it is found, and today is moved forward before the month end is
            ' taken.
            Dim firstDayOfNextMonth As Date = ReservedWords.GetFirstDayOfMonth(dtimValue).AddMonths(1)
            ' Example: on day 31 of month 1, AddMonths(1) clamps to the last day of month 2. The
            ' month end is therefore taken from month 2, and the range covers all of month 2.
            Dim LastDayOfNextMonth As Date = GetLastDayOfMonth(dtimValue.AddMonths(1))
            Dim strLastDayOfNextMonth As String
            strFirstDayOfNextMonth = firstDayOfNextMonth.ToString("yyyy-MM-dd")
            strLastDayOfNextMonth = LastDayOfNextMonth.ToString("yyyy-MM-dd")
            If GlobalVars.VDMSettings.NLSDates Then
                ReturnString = "(" & Field & " >= " & delim & strFirstDayOfNextMonth & delim & " AND " & Field & " <= " & delim & strLastDayOfNextMonth & delim & ")"
            Else
                ReturnString = "(" & Field & " >= " & delim & firstDayOfNextMonth.ToString("d", Culture) & delim & " AND " & Field & " <= " & delim & LastDayOfNextMonth.ToString("d", Culture) & delim & ")"
            End If

        ElseIf InStr(Value.ToUpper, "@THISYEAR") Then
            ' This is the whole current calendar year as an inclusive range, with both bounds from
            ' the ReservedWords year helpers.
            Dim firstDayOfThisYear As Date = ReservedWords.GetFirstDayOfYear(dtimValue)
            ' Both year helpers receive the same dtimValue, so the two bounds belong to one year
            ' even in a call made at the turn of the year.
            Dim LastDayOfThisYear As Date = ReservedWords.GetLastDayOfYear(dtimValue)
            Dim strFirstDayOfThisYear As String = firstDayOfThisYear.ToString("yyyy-MM-dd")
            Dim strLastDayOfThisYear As String = LastDayOfThisYear.ToString("yyyy-MM-dd")
            If GlobalVars.VDMSettings.NLSDates Then
                ReturnString = "(" & Field & " >= " & delim & strFirstDayOfThisYear & delim & " AND " & Field & " <= " & delim & strLastDayOfThisYear & delim & ")"
            Else
                ReturnString = "(" & Field & " >= " & delim & firstDayOfThisYear.ToString("d", Culture) & delim & " AND " & Field & " <= " & delim & LastDayOfThisYear.ToString("d", Culture) & delim & ")"
            End If

        ElseIf Value.ToUpper.StartsWith("@") And Value.ToUpper.EndsWith("MONTHSAGO") And InStr(Value.ToUpper, "DAY") Then
            'day12monthsago
            Dim strDate As String
            ' This branch reads @<day>DAY<n>MONTHSAGO, for example @15DAY2MONTHSAGO for the 15th
            ' of the month two months back. The EndsWith test keeps out text with anything after
            ' MONTHSAGO, so suffixed forms go on to their own branches.
            Dim strNewDate As DateTime
            ' For that example the split on DAY gives @15 and 2MONTHSAGO. The branch requires DAY,
            ' so at least two pieces always exist. Text after a second DAY would go into a third
            ' piece, which is never read.
            Dim tempdate = Split(Value.ToUpper, "DAY")
            Dim x As String = tempdate(1).Replace("MONTHSAGO", "")
            ' Either piece failing the numeric test sends the untouched original text to
            ' ProcessValue. The Or here evaluates both tests, which only does string checks.
            If Not IsNumeric(x) Or Not IsNumeric(tempdate(0).Replace("@", "")) Then
                ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
            Else
                ' The count is read as a Double and then negated, so the shift goes back.
                ' AddMonths later takes the value as a whole number of months.
                Dim Amount As Double = x
                Amount = Amount * -1
                ' This reads Date.Now, not dtimValue. The count is negated here, not by putting a
                ' sign in front of the text.
                strNewDate = Date.Now.AddMonths(Amount)
                ' The year and month come from the shifted date, and the day comes from the value,
                ' joined as year-month-day text. A day the target month lacks, such as 31 in a
                ' 30-day month, makes IsDate fail. The value then falls back to ProcessValue
                ' instead of rolling into the next month.
                strDate = strNewDate.Year & "-" & strNewDate.Month & "-" & tempdate(0).Replace("@", "")
                ' Example: today in month 5, @15DAY2MONTHSAGO builds Y-3-15, which IsDate accepts,
                ' so the literal is the 15th of month 3. From month 1 the shifted date is already
                ' in month 11 of the previous year, so the year is right too. @31DAY1MONTHSAGO in
                ' month 5 builds a 31st of month 4 and falls back.
                If IsDate(strDate) Then
                    ' CDate parses the same text that IsDate accepted. The month is not
                    ' zero-padded, so month 3 appears as 3 rather than 03.
                    strNewDate = CDate(strDate)
                    If GlobalVars.VDMSettings.NLSDates Then
                        Value = delim & strNewDate.ToString("yyyy-MM-dd") & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                    Else
                        Value = delim & strNewDate.ToString("d", Culture) & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                    End If
                Else
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
                End If
            End If

        ElseIf Value.ToUpper.StartsWith("@") And Value.ToUpper.EndsWith("MONTHSOUT") And InStr(Value.ToUpper, "DAY") Then
            'day12monthsout
            Dim strDate As String
            ' This is the MONTHSOUT twin: @<day>DAY<n>MONTHSOUT, with the count added instead of
            ' subtracted. It keeps the same rule that the day must exist in the target month.
            Dim strNewDate As DateTime
            Dim tempdate = Split(Value.ToUpper, "DAY")
            Dim x As String = tempdate(1).Replace("MONTHSOUT", "")
            If Not IsNumeric(x) Or Not IsNumeric(tempdate(0).Replace("@", "")) Then
                ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
                ' This chain returns early. The other branches set ReturnString and fall through
                ' to the Return at the end.
                Return ReturnString
            Else
                ' The count is converted directly to Int32 and not negated. @10DAY3MONTHSOUT gives
                ' the 10th of the month three months ahead, and a negative count looks back
                ' instead.
                Dim Amount As Int32 = x
                strNewDate = Date.Now.AddMonths(Amount)
                ' Day 29 with a target of month 2 is accepted only when the shifted year is a leap
                ' year. Otherwise IsDate fails and the value goes to ProcessValue.
                strDate = strNewDate.Year & "-" & strNewDate.Month & "-" & tempdate(0).Replace("@", "")
                If IsDate(strDate) Then
                    strNewDate = CDate(strDate)
                Else
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
                    Return ReturnString
                End If
            End If
            ' Reached only when strNewDate was set from the parsed date, because both fallback
            ' paths above have already returned.
            If GlobalVars.VDMSettings.NLSDates Then
                Value = delim & strNewDate.ToString("yyyy-MM-dd") & delim
                ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
            Else
                Value = delim & strNewDate.ToString("d", Culture) & delim
                ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
            End If
        ElseIf Value.StartsWith("@") And InStr(Value.ToUpper, "DAYSAGO") Then
            ' @<n>DAYSAGO shifts today by the given number of days. Example: @7DAYSAGO leaves 7,
            ' which becomes -7, so the literal is the date one week before today.
            Dim newDays As String = ""
            newDays = Value.ToUpper
            newDays = newDays.Replace("@", "")
            newDays = newDays.Replace("DAYSAGO", "")
            newDays = "-" & newDays
            If IsNumeric(newDays) Then
                If GlobalVars.VDMSettings.NLSDates Then
                    ' AddDays takes a Double, so a fractional count such as 0.5 moves by half a
                    ' day. Only the date part is written, so whether the literal changes then
                    ' depends on the current time of day.
                    Value = delim & (dtimValue.AddDays(newDays)).ToString("yyyy-MM-dd") & delim
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                Else
                    Value = delim & (dtimValue.AddDays(newDays)).ToString("d", Culture) & delim
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                End If
            Else
                ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
            End If

        ElseIf Value.ToUpper.StartsWith("@TODAY") And InStr(Value.ToUpper, "YEARSAGO") Then
            ' @TODAY<n>YEARSAGO keeps today's month and day in an earlier year. Example: from day
            ' 29 of month 2 in a leap year, @TODAY1YEARSAGO lands on day 28, because AddYears
            ' clamps to the length of the target month.
            Dim newYears As String = ""
            newYears = Value.ToUpper
            newYears = newYears.Replace("@TODAY", "")
            newYears = newYears.Replace("YEARSAGO", "")
            newYears = "-" & newYears
            If IsNumeric(newYears) Then
                If GlobalVars.VDMSettings.NLSDates Then
                    Value = delim & (dtimValue.AddYears(newYears)).ToString("yyyy-MM-dd") & delim
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                Else
                    Value = delim & (dtimValue.AddYears(newYears)).ToString("d", Culture) & delim
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                End If
            Else
                ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
            End If

        ElseIf Value.ToUpper.StartsWith("@TODAY") And InStr(Value.ToUpper, "YEARSOUT") Then
            ' The OUT form adds the count as given. @TODAY2YEARSOUT is today's month and day two
            ' years ahead, clamped the same way on a leap day.
            Dim newYears As String = ""
            newYears = Value.ToUpper
            newYears = newYears.Replace("@TODAY", "")
            newYears = newYears.Replace("YEARSOUT", "")
            newYears = newYears
            If IsNumeric(newYears) Then
                If GlobalVars.VDMSettings.NLSDates Then
                    Value = delim & (dtimValue.AddYears(newYears)).ToString("yyyy-MM-dd") & delim
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                Else
                    Value = delim & (dtimValue.AddYears(newYears)).ToString("d", Culture) & delim
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                End If
            Else
                ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
            End If

        ElseIf Value.StartsWith("@") And InStr(Value.ToUpper, "WEEKSAGOSTARTDATE") Then
            ' Last week start date
            Dim newWeeks As String = ""
            ' @<n>WEEKSAGOSTARTDATE gives one literal, the first day of the week n weeks back. It
            ' must come before the plain WEEKSAGO branch, whose test also matches this text and
            ' would then fail IsNumeric on the leftover STARTDATE.
            newWeeks = Value.ToUpper
            newWeeks = newWeeks.Replace("@", "")
            newWeeks = newWeeks.Replace("WEEKSAGOSTARTDATE", "")
            newWeeks = "-" & newWeeks
            If IsNumeric(newWeeks) Then
                ' The date is shifted by n × 7 days, and the week helper then finds the week that
                ' holds that day. "-2" * 7 is evaluated as a number, giving -14 days.
                Dim firstDayOfLastWeek As Date = ReservedWords.GetFirstDayOfWeek(dtimValue.AddDays(newWeeks * 7))
                Dim LastDayOfLastWeek As Date = ReservedWords.GetLastDayOfWeek(dtimValue.AddDays(newWeeks * 7))
                If GlobalVars.VDMSettings.NLSDates Then
                    ' Only the week start is written, and it goes through ReturnOperator like any
                    ' single literal. The chosen operator therefore decides whether this date acts
                    ' as a lower bound, an upper bound or an exact match.
                    Value = delim & firstDayOfLastWeek.ToString("yyyy-MM-dd") & delim
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                Else
                    Value = delim & firstDayOfLastWeek.ToString("d", Culture) & delim
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                End If
            Else
                ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
            End If

        ElseIf Value.StartsWith("@") And InStr(Value.ToUpper, "WEEKSAGOENDDATE") Then
            ' The ENDDATE twin emits the week's last day. Both week bounds come from the
            ' ReservedWords helpers, so which weekday starts a week is decided there, not in this
            ' method.
            Dim newWeeks As String = ""
            newWeeks = Value.ToUpper
            newWeeks = newWeeks.Replace("@", "")
            newWeeks = newWeeks.Replace("WEEKSAGOENDDATE", "")
            newWeeks = "-" & newWeeks
            If IsNumeric(newWeeks) Then
                Dim firstDayOfLastWeek As Date = ReservedWords.GetFirstDayOfWeek(dtimValue.AddDays(newWeeks * 7))
                Dim LastDayOfLastWeek As Date = ReservedWords.GetLastDayOfWeek(dtimValue.AddDays(newWeeks * 7))
                If GlobalVars.VDMSettings.NLSDates Then
                    Value = delim & LastDayOfLastWeek.ToString("yyyy-MM-dd") & delim
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                Else
                    Value = delim & LastDayOfLastWeek.ToString("d", Culture) & delim
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                End If
            Else
                ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
            End If

        ElseIf Value.StartsWith("@") And InStr(Value.ToUpper, "WEEKSAGO") Then
            ' The STARTDATE and ENDDATE forms both contain WEEKSAGO, which is why they are tested
            ' first. By the time this branch runs, only the plain form and unparsable text such as
            ' @XWEEKSAGO remain.
            Dim newWeeks As String = ""
            newWeeks = Value.ToUpper
            newWeeks = newWeeks.Replace("@", "")
            newWeeks = newWeeks.Replace("WEEKSAGO", "")
            newWeeks = "-" & newWeeks
            If IsNumeric(newWeeks) Then
                ' last week
                Dim strFirstDayOfLastWeek As String
                ' This is the whole week n weeks back as an inclusive range, with both bounds
                ' taken from the ReservedWords week helpers applied to the same shifted day.
                Dim firstDayOfLastWeek As Date = ReservedWords.GetFirstDayOfWeek(dtimValue.AddDays(newWeeks * 7))
                Dim LastDayOfLastWeek As Date = ReservedWords.GetLastDayOfWeek(dtimValue.AddDays(newWeeks * 7))
                Dim strLastDayOfLastWeek As String
                strFirstDayOfLastWeek = firstDayOfLastWeek.ToString("yyyy-MM-dd")
                strLastDayOfLastWeek = LastDayOfLastWeek.ToString("yyyy-MM-dd")
                If GlobalVars.VDMSettings.NLSDates Then
                    ReturnString = "(" & Field & " >= " & delim & strFirstDayOfLastWeek & delim & " AND " & Field & " <= " & delim & strLastDayOfLastWeek & delim & ")"
                Else
                    ReturnString = "(" & Field & " >= " & delim & firstDayOfLastWeek.ToString("d", Culture) & delim & " AND " & Field & " <= " & delim & LastDayOfLastWeek.ToString("d", Culture) & delim & ")"
                End If
            Else
                ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
            End If

        ElseIf Value.StartsWith("@") And InStr(Value.ToUpper, "MONTHSAGOSTARTDATE") Then
            ' Last month start date
            Dim newMonths As String = ""
            ' This branch must run before the plain MONTHSAGO branch further down. That branch
            ' would treat the STARTDATE suffix as part of the count, get -2STARTDATE and fail
            ' IsNumeric.
            newMonths = Value.ToUpper
            newMonths = newMonths.Replace("@", "")
            newMonths = newMonths.Replace("MONTHSAGOSTARTDATE", "")
            newMonths = newMonths
            If IsNumeric(newMonths) Then
                ' No sign is put in front of the count here. It is negated where it is used, so
                ' @2MONTHSAGOSTARTDATE gives the first day of the month two months back.
                Dim firstDayOfLastMonth As Date = ReservedWords.GetFirstDayOfMonth(dtimValue).AddMonths(-newMonths)
                Dim LastDayOfLastMonth As Date = GetLastDayOfMonth(dtimValue).AddMonths(-newMonths)
                If GlobalVars.VDMSettings.NLSDates Then
                    ' The first of this month is moved, not today, so the result is always day 1
                    ' and AddMonths never needs to clamp.
                    Value = delim & firstDayOfLastMonth.ToString("yyyy-MM-dd") & delim
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                Else
                    Value = delim & firstDayOfLastMonth.ToString("d", Culture) & delim
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                End If
            Else
                ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
            End If

        ElseIf Value.StartsWith("@") And InStr(Value.ToUpper, "MONTHSAGOENDDATE") Then
            ' Last month end date
            Dim newMonths As String = ""
            ' ENDDATE also comes before the plain MONTHSAGO test, for the same suffix reason as
            ' STARTDATE.
            newMonths = Value.ToUpper
            newMonths = newMonths.Replace("@", "")
            newMonths = newMonths.Replace("MONTHSAGOENDDATE", "")
            newMonths = newMonths
            If IsNumeric(newMonths) Then
                Dim firstDayOfLastMonth As Date = ReservedWords.GetFirstDayOfMonth(dtimValue).AddMonths(-newMonths)
                ' Today is shifted first and the month end is taken afterwards, so the end always
                ' belongs to the target month. Moving an already computed month end with AddMonths
                ' would keep its day number, clamped to the target month. For example, a 30th
                ' moved into a 31-day month would stay the 30th.
                Dim LastDayOfLastMonth As Date = GetLastDayOfMonth(dtimValue.AddMonths(-newMonths))
                If GlobalVars.VDMSettings.NLSDates Then
                    ' Example: on day 31 of month 5, @1MONTHSAGOENDDATE shifts today to day 30 of
                    ' month 4 and then takes that month's end, so the literal is the 30th of month
                    ' 4.
                    Value = delim & LastDayOfLastMonth.ToString("yyyy-MM-dd") & delim
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                Else
                    Value = delim & LastDayOfLastMonth.ToString("d", Culture) & delim
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                End If
            Else
                ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
            End If

        ElseIf Value.StartsWith("@") And InStr(Value.ToUpper, "MONTHSAGO") Then
            ' This plain form is the last MONTHSAGO test in the first chain. @0MONTHSAGO becomes
            ' -0, which IsNumeric accepts, and gives the range of the current month.
            Dim strFirstDayOfLastMonth As String
            Dim newMonths As String = ""
            newMonths = Value.ToUpper
            newMonths = newMonths.Replace("@", "")
            newMonths = newMonths.Replace("MONTHSAGO", "")
            newMonths = "-" & newMonths
            If IsNumeric(newMonths) Then
                ' This is the range for the month n months back: from the first of this month
                ' moved back n months, to the month end of today moved back n months. Both ends
                ' are inclusive, and @1MONTHSAGO builds the same bounds as @LASTMONTH.
                Dim firstDayOfLastMonth As Date = ReservedWords.GetFirstDayOfMonth(dtimValue).AddMonths(newMonths)
                Dim LastDayOfLastMonth As Date = GetLastDayOfMonth(dtimValue.AddMonths(newMonths))
                strFirstDayOfLastMonth = firstDayOfLastMonth.ToString("yyyy-MM-dd")
                Dim strLastDayOfLastMonth As String = LastDayOfLastMonth.ToString("yyyy-MM-dd")
                If GlobalVars.VDMSettings.NLSDates Then
                    ReturnString = "(" & Field & " >= " & delim & strFirstDayOfLastMonth & delim & " AND " & Field & " <= " & delim & strLastDayOfLastMonth & delim & ")"
                Else
                    ReturnString = "(" & Field & " >= " & delim & firstDayOfLastMonth.ToString("d", Culture) & delim & " AND " & Field & " <= " & delim & LastDayOfLastMonth.ToString("d", Culture) & delim & ")"
                End If
            Else
                ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
            End If

        Else
            ' The format is @<q>QUARTER<n>YEARSAGOSTARTDATE. Splitting on QUARTER gives "@<q>" and
            ' "<n>YEARSAGOSTARTDATE". This block and the ENDDATE block must run before the plain
            ' YEARSAGO quarter block, which would also match the same text.
            If Value.ToUpper.StartsWith("@") And Value.ToUpper.Contains("QUARTER") And Value.ToUpper.Contains("YEARSAGOSTARTDATE") Then
                ' Splitting on QUARTER always yields at least two pieces, because the test above
                ' requires QUARTER. Text after a second QUARTER would go into a piece that is
                ' never read.
                Dim inputs() As String = Split(Value.ToUpper, "QUARTER")
                ' When the text between QUARTER and the suffix, or the quarter text, is not
                ' numeric, the value goes to ProcessValue like the other branches.
                If Not IsNumeric(inputs(1).Replace("YEARSAGOSTARTDATE", "")) Or Not IsNumeric(inputs(0).Replace("@", "")) Then
                    ' Returning here skips every later block. A malformed quarter word therefore
                    ' never reaches the non-quarter YEARSAGO tests further down.
                    Return Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
                End If
                ' The count is converted to Integer. IsNumeric also lets decimals through, and a
                ' value such as 1.5 is rounded to a whole number by this conversion.
                Dim intYEARSAGOSTARTDATE As Integer = inputs(1).ToUpper.Replace("YEARSAGOSTARTDATE", "")
                ' The quarter text stays a String here. Each If below compares it with a number,
                ' and only 1, 2, 3 and 4 produce a result.
                Dim strQuarterNum As String = inputs(0).Replace("@", "")

                ' The quarter text is compared with a number, which converts it to a number first,
                ' so it has to be numeric as well.
                If strQuarterNum = 1 Then
                    ' DatePart with DateInterval.Year returns the calendar year of the shifted
                    ' date, and the week arguments do not change it. Example: with the current
                    ' year Y, @2QUARTER1YEARSAGOSTARTDATE yields year Y - 1 and the date 1 April
                    ' of that year.
                    Dim intYearNum As Integer = DatePart(DateInterval.Year, dtimValue.AddYears(-intYEARSAGOSTARTDATE), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    ' The quarter bounds are built as year-month-day text and parsed with CDate.
                    ' The quarter is fixed by the number, not taken from today's date.
                    Dim dtimStartDate As Date = CDate(intYearNum & "-01-01")
                    Dim dtimEndDate As Date = CDate(intYearNum & "-03-31")
                    If GlobalVars.VDMSettings.NLSDates Then
                        ' The STARTDATE form writes one literal, the first day of the chosen
                        ' quarter, and returns at once, so none of the later quarter tests runs
                        ' for this value.
                        Value = delim & dtimStartDate.ToString("yyyy-MM-dd") & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                        Return ReturnString
                    Else
                        Value = delim & dtimStartDate.ToString("d", Culture) & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                        Return ReturnString
                    End If
                End If
                ' Each quarter test is a separate If, not an ElseIf. The Return inside each
                ' matching test is what stops the others. A quarter outside 1 to 4 matches none of
                ' them and falls out of this block.
                If strQuarterNum = 2 Then
                    Dim intYearNum As Integer = DatePart(DateInterval.Year, dtimValue.AddYears(-intYEARSAGOSTARTDATE), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    Dim dtimStartDate As Date = CDate(intYearNum & "-04-01")
                    Dim dtimEndDate As Date = CDate(intYearNum & "-06-30")
                    If GlobalVars.VDMSettings.NLSDates Then
                        Value = delim & dtimStartDate.ToString("yyyy-MM-dd") & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                        Return ReturnString
                    Else
                        Value = delim & dtimStartDate.ToString("d", Culture) & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                        Return ReturnString
                    End If
                End If
                If strQuarterNum = 3 Then
                    Dim intYearNum As Integer = DatePart(DateInterval.Year, dtimValue.AddYears(-intYEARSAGOSTARTDATE), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    Dim dtimStartDate As Date = CDate(intYearNum & "-07-01")
                    Dim dtimEndDate As Date = CDate(intYearNum & "-09-30")
                    If GlobalVars.VDMSettings.NLSDates Then
                        Value = delim & dtimStartDate.ToString("yyyy-MM-dd") & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                        Return ReturnString
                    Else
                        Value = delim & dtimStartDate.ToString("d", Culture) & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                        Return ReturnString
                    End If
                End If
                ' Quarter 4 runs from the 1st of month 10 to the 31st of month 12. In this
                ' STARTDATE block only the 1st of month 10 is written.
                If strQuarterNum = 4 Then
                    Dim intYearNum As Integer = DatePart(DateInterval.Year, dtimValue.AddYears(-intYEARSAGOSTARTDATE), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    Dim dtimStartDate As Date = CDate(intYearNum & "-10-01")
                    Dim dtimEndDate As Date = CDate(intYearNum & "-12-31")
                    If GlobalVars.VDMSettings.NLSDates Then
                        Value = delim & dtimStartDate.ToString("yyyy-MM-dd") & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                        Return ReturnString
                    Else
                        Value = delim & dtimStartDate.ToString("d", Culture) & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                        Return ReturnString
                    End If
                End If

            End If
            ' This block runs after the STARTDATE block and before the plain YEARSAGO block.
            ' YEARSAGOENDDATE also contains YEARSAGO, so it has to be caught first.
            If Value.ToUpper.StartsWith("@") And Value.ToUpper.Contains("QUARTER") And Value.ToUpper.Contains("YEARSAGOENDDATE") Then
                ' The ENDDATE blocks mirror the STARTDATE ones but write the last day of the
                ' quarter. Example: @3QUARTER0YEARSAGOENDDATE gives the 30th of month 9 of the
                ' current year.
                Dim inputs() As String = Split(Value.ToUpper, "QUARTER")
                If Not IsNumeric(inputs(1).Replace("YEARSAGOENDDATE", "")) Or Not IsNumeric(inputs(0).Replace("@", "")) Then
                    Return Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
                End If
                ' Holds the year count left after removing YEARSAGOENDDATE. As in the block above,
                ' it has to be numeric text.
                Dim intYEARSAGOSTARTDATE As Integer = inputs(1).ToUpper.Replace("YEARSAGOENDDATE", "")
                Dim strQuarterNum As String = inputs(0).Replace("@", "")

                If strQuarterNum = 1 Then
                    Dim intYearNum As Integer = DatePart(DateInterval.Year, dtimValue.AddYears(-intYEARSAGOSTARTDATE), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    Dim dtimStartDate As Date = CDate(intYearNum & "-01-01")
                    Dim dtimEndDate As Date = CDate(intYearNum & "-03-31")
                    If GlobalVars.VDMSettings.NLSDates Then
                        Value = delim & dtimEndDate.ToString("yyyy-MM-dd") & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                        Return ReturnString
                    Else
                        Value = delim & dtimEndDate.ToString("d", Culture) & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                        Return ReturnString
                    End If
                End If
                If strQuarterNum = 2 Then
                    Dim intYearNum As Integer = DatePart(DateInterval.Year, dtimValue.AddYears(-intYEARSAGOSTARTDATE), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    Dim dtimStartDate As Date = CDate(intYearNum & "-04-01")
                    Dim dtimEndDate As Date = CDate(intYearNum & "-06-30")
                    If GlobalVars.VDMSettings.NLSDates Then
                        Value = delim & dtimEndDate.ToString("yyyy-MM-dd") & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                        Return ReturnString
                    Else
                        Value = delim & dtimEndDate.ToString("d", Culture) & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                        Return ReturnString
                    End If
                End If
                If strQuarterNum = 3 Then
                    Dim intYearNum As Integer = DatePart(DateInterval.Year, dtimValue.AddYears(-intYEARSAGOSTARTDATE), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    Dim dtimStartDate As Date = CDate(intYearNum & "-07-01")
                    Dim dtimEndDate As Date = CDate(intYearNum & "-09-30")
                    If GlobalVars.VDMSettings.NLSDates Then
                        Value = delim & dtimEndDate.ToString("yyyy-MM-dd") & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                        Return ReturnString
                    Else
                        Value = delim & dtimEndDate.ToString("d", Culture) & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                        Return ReturnString
                    End If
                End If
                If strQuarterNum = 4 Then
                    Dim intYearNum As Integer = DatePart(DateInterval.Year, dtimValue.AddYears(-intYEARSAGOSTARTDATE), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    Dim dtimStartDate As Date = CDate(intYearNum & "-10-01")
                    Dim dtimEndDate As Date = CDate(intYearNum & "-12-31")
                    If GlobalVars.VDMSettings.NLSDates Then
                        Value = delim & dtimEndDate.ToString("yyyy-MM-dd") & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                        Return ReturnString
                    Else
                        Value = delim & dtimEndDate.ToString("d", Culture) & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                        Return ReturnString
                    End If
                End If
            End If


            ' The OUT forms add the year count instead of subtracting it. Their STARTDATE and
            ' ENDDATE blocks again have to be tested before the plain YEARSOUT quarter block.
            If Value.ToUpper.StartsWith("@") And Value.ToUpper.Contains("QUARTER") And Value.ToUpper.Contains("YEARSOUTSTARTDATE") Then
                ' The YEARSOUT quarter blocks add the count. Example: @1QUARTER2YEARSOUTSTARTDATE
                ' moves two years ahead and writes the 1st of month 1 of that year.
                Dim inputs() As String = Split(Value.ToUpper, "QUARTER")
                If Not IsNumeric(inputs(1).Replace("YEARSOUTSTARTDATE", "")) Or Not IsNumeric(inputs(0).Replace("@", "")) Then
                    Return Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
                End If
                ' The count is added as given, so a negative value in an OUT form moves into the
                ' past, just like the matching AGO form.
                Dim intYEARSOUTSTARTDATE As Integer = inputs(1).ToUpper.Replace("YEARSOUTSTARTDATE", "")
                Dim strQuarterNum As String = inputs(0).Replace("@", "")

                If strQuarterNum = 1 Then
                    Dim intYearNum As Integer = DatePart(DateInterval.Year, dtimValue.AddYears(intYEARSOUTSTARTDATE), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    Dim dtimStartDate As Date = CDate(intYearNum & "-01-01")
                    Dim dtimEndDate As Date = CDate(intYearNum & "-03-31")
                    If GlobalVars.VDMSettings.NLSDates Then
                        Value = delim & dtimStartDate.ToString("yyyy-MM-dd") & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                        Return ReturnString
                    Else
                        Value = delim & dtimStartDate.ToString("d", Culture) & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                        Return ReturnString
                    End If
                End If
                If strQuarterNum = 2 Then
                    Dim intYearNum As Integer = DatePart(DateInterval.Year, dtimValue.AddYears(intYEARSOUTSTARTDATE), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    Dim dtimStartDate As Date = CDate(intYearNum & "-04-01")
                    Dim dtimEndDate As Date = CDate(intYearNum & "-06-30")
                    If GlobalVars.VDMSettings.NLSDates Then
                        Value = delim & dtimStartDate.ToString("yyyy-MM-dd") & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                        Return ReturnString
                    Else
                        Value = delim & dtimStartDate.ToString("d", Culture) & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                        Return ReturnString
                    End If
                End If
                If strQuarterNum = 3 Then
                    Dim intYearNum As Integer = DatePart(DateInterval.Year, dtimValue.AddYears(intYEARSOUTSTARTDATE), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    Dim dtimStartDate As Date = CDate(intYearNum & "-07-01")
                    Dim dtimEndDate As Date = CDate(intYearNum & "-09-30")
                    If GlobalVars.VDMSettings.NLSDates Then
                        Value = delim & dtimStartDate.ToString("yyyy-MM-dd") & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                        Return ReturnString
                    Else
                        Value = delim & dtimStartDate.ToString("d", Culture) & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                        Return ReturnString
                    End If
                End If
                If strQuarterNum = 4 Then
                    Dim intYearNum As Integer = DatePart(DateInterval.Year, dtimValue.AddYears(intYEARSOUTSTARTDATE), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    Dim dtimStartDate As Date = CDate(intYearNum & "-10-01")
                    Dim dtimEndDate As Date = CDate(intYearNum & "-12-31")
                    If GlobalVars.VDMSettings.NLSDates Then
                        Value = delim & dtimStartDate.ToString("yyyy-MM-dd") & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                        Return ReturnString
                    Else
                        Value = delim & dtimStartDate.ToString("d", Culture) & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                        Return ReturnString
                    End If
                End If

            End If
            If Value.ToUpper.StartsWith("@") And Value.ToUpper.Contains("QUARTER") And Value.ToUpper.Contains("YEARSOUTENDDATE") Then
                ' Example: @4QUARTER1YEARSOUTENDDATE writes the 31st of month 12 of next year.
                Dim inputs() As String = Split(Value.ToUpper, "QUARTER")
                If Not IsNumeric(inputs(1).Replace("YEARSOUTENDDATE", "")) Or Not IsNumeric(inputs(0).Replace("@", "")) Then
                    Return Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
                End If
                Dim intYEARSOUTSTARTDATE As Integer = inputs(1).ToUpper.Replace("YEARSOUTENDDATE", "")
                Dim strQuarterNum As String = inputs(0).Replace("@", "")

                If strQuarterNum = 1 Then
                    Dim intYearNum As Integer = DatePart(DateInterval.Year, dtimValue.AddYears(intYEARSOUTSTARTDATE), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    Dim dtimStartDate As Date = CDate(intYearNum & "-01-01")
                    Dim dtimEndDate As Date = CDate(intYearNum & "-03-31")
                    If GlobalVars.VDMSettings.NLSDates Then
                        Value = delim & dtimEndDate.ToString("yyyy-MM-dd") & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                        Return ReturnString
                    Else
                        Value = delim & dtimEndDate.ToString("d", Culture) & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                        Return ReturnString
                    End If
                End If
                If strQuarterNum = 2 Then
                    Dim intYearNum As Integer = DatePart(DateInterval.Year, dtimValue.AddYears(intYEARSOUTSTARTDATE), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    Dim dtimStartDate As Date = CDate(intYearNum & "-04-01")
                    Dim dtimEndDate As Date = CDate(intYearNum & "-06-30")
                    If GlobalVars.VDMSettings.NLSDates Then
                        Value = delim & dtimEndDate.ToString("yyyy-MM-dd") & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                        Return ReturnString
                    Else
                        Value = delim & dtimEndDate.ToString("d", Culture) & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                        Return ReturnString
                    End If
                End If
                If strQuarterNum = 3 Then
                    Dim intYearNum As Integer = DatePart(DateInterval.Year, dtimValue.AddYears(intYEARSOUTSTARTDATE), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    Dim dtimStartDate As Date = CDate(intYearNum & "-07-01")
                    Dim dtimEndDate As Date = CDate(intYearNum & "-09-30")
                    If GlobalVars.VDMSettings.NLSDates Then
                        Value = delim & dtimEndDate.ToString("yyyy-MM-dd") & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                        Return ReturnString
                    Else
                        Value = delim & dtimEndDate.ToString("d", Culture) & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                        Return ReturnString
                    End If
                End If
                If strQuarterNum = 4 Then
                    Dim intYearNum As Integer = DatePart(DateInterval.Year, dtimValue.AddYears(intYEARSOUTSTARTDATE), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    Dim dtimStartDate As Date = CDate(intYearNum & "-10-01")
                    Dim dtimEndDate As Date = CDate(intYearNum & "-12-31")
                    If GlobalVars.VDMSettings.NLSDates Then
                        Value = delim & dtimEndDate.ToString("yyyy-MM-dd") & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                        Return ReturnString
                    Else
                        Value = delim & dtimEndDate.ToString("d", Culture) & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                        Return ReturnString
                    End If
                End If
            End If
            ' The plain quarter form gives an inclusive range over the whole quarter. Example:
            ' @4QUARTER0YEARSAGO is 1 October through 31 December of the current year.
            If Value.ToUpper.StartsWith("@") And Value.ToUpper.Contains("QUARTER") And Value.ToUpper.Contains("YEARSAGO") Then
                ' This block also catches STARTDATE and ENDDATE texts whose quarter was outside 1
                ' to 4, because they contain YEARSAGO too. Removing YEARSAGO then leaves text such
                ' as 1STARTDATE, which fails IsNumeric, so they return through ProcessValue.
                Dim inputs() As String = Split(Value.ToUpper, "QUARTER")
                If Not IsNumeric(inputs(1).Replace("YEARSAGO", "")) Or Not IsNumeric(inputs(0).Replace("@", "")) Then
                    Return Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
                End If
                Dim intYEARSAGO As Integer = inputs(1).ToUpper.Replace("YEARSAGO", "")
                Dim strQuarterNum As String = inputs(0).Replace("@", "")

                If strQuarterNum = 1 Then
                    Dim intYearNum As Integer = DatePart(DateInterval.Year, dtimValue.AddYears(-intYEARSAGO), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    Dim dtimStartDate As Date = CDate(intYearNum & "-01-01")
                    Dim dtimEndDate As Date = CDate(intYearNum & "-03-31")
                    If GlobalVars.VDMSettings.NLSDates Then
                        ' Example: with NLSDates on and a non-Access connection,
                        ' @1QUARTER0YEARSAGO reads (Field >= 'Y-01-01' AND Field <= 'Y-03-31'),
                        ' with Y the current year.
                        ReturnString = "(" & Field & " >= " & delim & dtimStartDate.ToString("yyyy-MM-dd") & delim & " AND " & Field & " <= " & delim & dtimEndDate.ToString("yyyy-MM-dd") & delim & ")"
                        Return ReturnString
                    Else
                        ReturnString = "(" & Field & " >= " & delim & dtimStartDate.ToString("d", Culture) & delim & " AND " & Field & " <= " & delim & dtimEndDate.ToString("d", Culture) & delim & ")"
                        Return ReturnString
                    End If
                End If
                If strQuarterNum = 2 Then
                    Dim intYearNum As Integer = DatePart(DateInterval.Year, dtimValue.AddYears(-intYEARSAGO), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    Dim dtimStartDate As Date = CDate(intYearNum & "-04-01")
                    Dim dtimEndDate As Date = CDate(intYearNum & "-06-30")
                    If GlobalVars.VDMSettings.NLSDates Then
                        ReturnString = "(" & Field & " >= " & delim & dtimStartDate.ToString("yyyy-MM-dd") & delim & " AND " & Field & " <= " & delim & dtimEndDate.ToString("yyyy-MM-dd") & delim & ")"
                        Return ReturnString
                    Else
                        ReturnString = "(" & Field & " >= " & delim & dtimStartDate.ToString("d", Culture) & delim & " AND " & Field & " <= " & delim & dtimEndDate.ToString("d", Culture) & delim & ")"
                        Return ReturnString
                    End If
                End If
                If strQuarterNum = 3 Then
                    Dim intYearNum As Integer = DatePart(DateInterval.Year, dtimValue.AddYears(-intYEARSAGO), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    Dim dtimStartDate As Date = CDate(intYearNum & "-07-01")
                    Dim dtimEndDate As Date = CDate(intYearNum & "-09-30")
                    If GlobalVars.VDMSettings.NLSDates Then
                        ReturnString = "(" & Field & " >= " & delim & dtimStartDate.ToString("yyyy-MM-dd") & delim & " AND " & Field & " <= " & delim & dtimEndDate.ToString("yyyy-MM-dd") & delim & ")"
                        Return ReturnString
                    Else
                        ReturnString = "(" & Field & " >= " & delim & dtimStartDate.ToString("d", Culture) & delim & " AND " & Field & " <= " & delim & dtimEndDate.ToString("d", Culture) & delim & ")"
                        Return ReturnString
                    End If
                End If
                If strQuarterNum = 4 Then
                    Dim intYearNum As Integer = DatePart(DateInterval.Year, dtimValue.AddYears(-intYEARSAGO), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    Dim dtimStartDate As Date = CDate(intYearNum & "-10-01")
                    Dim dtimEndDate As Date = CDate(intYearNum & "-12-31")
                    If GlobalVars.VDMSettings.NLSDates Then
                        ReturnString = "(" & Field & " >= " & delim & dtimStartDate.ToString("yyyy-MM-dd") & delim & " AND " & Field & " <= " & delim & dtimEndDate.ToString("yyyy-MM-dd") & delim & ")"
                        Return ReturnString
                    Else
                        ReturnString = "(" & Field & " >= " & delim & dtimStartDate.ToString("d", Culture) & delim & " AND " & Field & " <= " & delim & dtimEndDate.ToString("d", Culture) & delim & ")"
                        Return ReturnString
                    End If
                End If

            End If
            ' This is the plain forward quarter range. Example: @1QUARTER1YEARSOUT is 1 January
            ' through 31 March of next year.
            If Value.ToUpper.StartsWith("@") And Value.ToUpper.Contains("QUARTER") And Value.ToUpper.Contains("YEARSOUT") Then
                ' YEARSOUT STARTDATE and ENDDATE texts with a quarter outside 1 to 4 land here as
                ' well. Their suffix stays in the count, so they return through ProcessValue.
                Dim inputs() As String = Split(Value.ToUpper, "QUARTER")
                If Not IsNumeric(inputs(1).Replace("YEARSOUT", "")) Or Not IsNumeric(inputs(0).Replace("@", "")) Then
                    Return Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
                End If
                Dim intYEARSOUT As Integer = inputs(1).ToUpper.Replace("YEARSOUT", "")
                Dim strQuarterNum As String = inputs(0).Replace("@", "")

                If strQuarterNum = 1 Then
                    Dim intYearNum As Integer = DatePart(DateInterval.Year, dtimValue.AddYears(intYEARSOUT), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    Dim dtimStartDate As Date = CDate(intYearNum & "-01-01")
                    Dim dtimEndDate As Date = CDate(intYearNum & "-03-31")
                    If GlobalVars.VDMSettings.NLSDates Then
                        ReturnString = "(" & Field & " >= " & delim & dtimStartDate.ToString("yyyy-MM-dd") & delim & " AND " & Field & " <= " & delim & dtimEndDate.ToString("yyyy-MM-dd") & delim & ")"
                        Return ReturnString
                    Else
                        ReturnString = "(" & Field & " >= " & delim & dtimStartDate.ToString("d", Culture) & delim & " AND " & Field & " <= " & delim & dtimEndDate.ToString("d", Culture) & delim & ")"
                        Return ReturnString
                    End If
                End If
                If strQuarterNum = 2 Then
                    Dim intYearNum As Integer = DatePart(DateInterval.Year, dtimValue.AddYears(intYEARSOUT), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    Dim dtimStartDate As Date = CDate(intYearNum & "-04-01")
                    Dim dtimEndDate As Date = CDate(intYearNum & "-06-30")
                    If GlobalVars.VDMSettings.NLSDates Then
                        ReturnString = "(" & Field & " >= " & delim & dtimStartDate.ToString("yyyy-MM-dd") & delim & " AND " & Field & " <= " & delim & dtimEndDate.ToString("yyyy-MM-dd") & delim & ")"
                        Return ReturnString
                    Else
                        ReturnString = "(" & Field & " >= " & delim & dtimStartDate.ToString("d", Culture) & delim & " AND " & Field & " <= " & delim & dtimEndDate.ToString("d", Culture) & delim & ")"
                        Return ReturnString
                    End If
                End If
                If strQuarterNum = 3 Then
                    Dim intYearNum As Integer = DatePart(DateInterval.Year, dtimValue.AddYears(intYEARSOUT), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    Dim dtimStartDate As Date = CDate(intYearNum & "-07-01")
                    Dim dtimEndDate As Date = CDate(intYearNum & "-09-30")
                    If GlobalVars.VDMSettings.NLSDates Then
                        ReturnString = "(" & Field & " >= " & delim & dtimStartDate.ToString("yyyy-MM-dd") & delim & " AND " & Field & " <= " & delim & dtimEndDate.ToString("yyyy-MM-dd") & delim & ")"
                        Return ReturnString
                    Else
                        ReturnString = "(" & Field & " >= " & delim & dtimStartDate.ToString("d", Culture) & delim & " AND " & Field & " <= " & delim & dtimEndDate.ToString("d", Culture) & delim & ")"
                        Return ReturnString
                    End If
                End If
                ' A plain quarter word whose quarter is outside 1 to 4 passes both numeric tests
                ' but matches no quarter. It then goes on to the non-quarter tests, where for
                ' example @5QUARTER1YEARSOUT leaves 5QUARTER1 as the count and falls back to
                ' ProcessValue.
                If strQuarterNum = 4 Then
                    Dim intYearNum As Integer = DatePart(DateInterval.Year, dtimValue.AddYears(intYEARSOUT), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    Dim dtimStartDate As Date = CDate(intYearNum & "-10-01")
                    Dim dtimEndDate As Date = CDate(intYearNum & "-12-31")
                    If GlobalVars.VDMSettings.NLSDates Then
                        ReturnString = "(" & Field & " >= " & delim & dtimStartDate.ToString("yyyy-MM-dd") & delim & " AND " & Field & " <= " & delim & dtimEndDate.ToString("yyyy-MM-dd") & delim & ")"
                        Return ReturnString
                    Else
                        ReturnString = "(" & Field & " >= " & delim & dtimStartDate.ToString("d", Culture) & delim & " AND " & Field & " <= " & delim & dtimEndDate.ToString("d", Culture) & delim & ")"
                        Return ReturnString
                    End If
                End If

            End If

            ' These are the non-quarter year forms, reached only when no quarter block returned.
            ' YEARSAGOSTARTDATE and YEARSAGOENDDATE come before YEARSAGO for the same substring
            ' reason.
            If Value.StartsWith("@") And InStr(Value.ToUpper, "YEARSAGOSTARTDATE") Then
                ' The sign is put in front of the count as text. @3YEARSAGOSTARTDATE yields -3,
                ' which CDbl turns into a number before it is added to the year.
                Dim newYears As String = ""
                newYears = Value.ToUpper
                newYears = newYears.Replace("@", "")
                newYears = newYears.Replace("YEARSAGOSTARTDATE", "")
                newYears = "-" & newYears
                If IsNumeric(newYears) Then
                    'Last Years 
                    Dim intYearNum As Integer = DatePart(DateInterval.Year, dtimValue, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    ' The target year is found by arithmetic, adding the signed count to the
                    ' current year, and is then joined with the month and day text. With the
                    ' current year Y, @3YEARSAGOSTARTDATE parses as 1 January of Y - 3.
                    Dim dtimStartDate As Date = CDate(intYearNum + CDbl(newYears) & "-01-01")
                    ' The + is evaluated before the &, so the year is computed as a number first
                    ' and only then joined with -12-31. With the current year Y and a count of -3,
                    ' the text is the number Y - 3 followed by -12-31.
                    Dim dtimEndDate As Date = CDate(intYearNum + CDbl(newYears) & "-12-31")
                    If GlobalVars.VDMSettings.NLSDates Then
                        Value = delim & dtimStartDate.ToString("yyyy-MM-dd") & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                    Else
                        Value = delim & dtimStartDate.ToString("d", Culture) & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                    End If
                Else
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
                End If
            ElseIf Value.StartsWith("@") And InStr(Value.ToUpper, "YEARSAGOENDDATE") Then
                ' ENDDATE writes the 31st of month 12 of the same target year that STARTDATE would
                ' start from.
                Dim newYears As String = ""
                newYears = Value.ToUpper
                newYears = newYears.Replace("@", "")
                newYears = newYears.Replace("YEARSAGOENDDATE", "")
                newYears = "-" & newYears
                If IsNumeric(newYears) Then
                    'Last Years 
                    Dim intYearNum As Integer = DatePart(DateInterval.Year, dtimValue, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    Dim dtimStartDate As Date = CDate(intYearNum + CDbl(newYears) & "-01-01")
                    Dim dtimEndDate As Date = CDate(intYearNum + CDbl(newYears) & "-12-31")
                    If GlobalVars.VDMSettings.NLSDates Then
                        Value = delim & dtimEndDate.ToString("yyyy-MM-dd") & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                    Else
                        Value = delim & dtimEndDate.ToString("d", Culture) & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                    End If
                Else
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
                End If
            ElseIf Value.StartsWith("@") And InStr(Value.ToUpper, "YEARSAGO") Then
                ' By this point both suffixed year forms have been handled, so only @<n>YEARSAGO
                ' and unparsable text remain. @0YEARSAGO gives -0 and so the current year's range.
                Dim newYears As String = ""
                newYears = Value.ToUpper
                newYears = newYears.Replace("@", "")
                newYears = newYears.Replace("YEARSAGO", "")
                newYears = "-" & newYears
                If IsNumeric(newYears) Then
                    'Last Years 
                    Dim intYearNum As Integer = DatePart(DateInterval.Year, dtimValue, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    ' This is the whole calendar year as an inclusive range. @1YEARSAGO gives 1
                    ' January through 31 December of last year.
                    Dim dtimStartDate As Date = CDate(intYearNum + CDbl(newYears) & "-01-01")
                    Dim dtimEndDate As Date = CDate(intYearNum + CDbl(newYears) & "-12-31")
                    Dim strStartDate As String = dtimStartDate.ToString("yyyy-MM-dd")
                    Dim strEndDate As String = dtimEndDate.ToString("yyyy-MM-dd")
                    If GlobalVars.VDMSettings.NLSDates Then
                        ReturnString = "(" & Field & " >= " & delim & strStartDate & delim & " AND " & Field & " <= " & delim & strEndDate & delim & ")"
                    Else
                        ReturnString = "(" & Field & " >= " & delim & dtimStartDate.ToString("d", Culture) & delim & " AND " & Field & " <= " & delim & dtimEndDate.ToString("d", Culture) & delim & ")"
                    End If
                Else
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
                End If
            ElseIf Value.StartsWith("@") And InStr(Value.ToUpper, "DAYSOUT") Then
                ' A plus sign goes in front of the count so the text reads as a signed forward
                ' shift. @3DAYSOUT becomes +3, and the literal is three days after today.
                Dim newDays As String = ""
                newDays = Value.ToUpper
                newDays = newDays.Replace("@", "")
                newDays = newDays.Replace("DAYSOUT", "")
                newDays = "+" & newDays
                If IsNumeric(newDays) Then
                    If GlobalVars.VDMSettings.NLSDates Then
                        Value = delim & (dtimValue.AddDays(newDays)).ToString("yyyy-MM-dd") & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                    Else
                        Value = delim & (dtimValue.AddDays(newDays)).ToString("d", Culture) & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                    End If
                Else
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
                End If

            ElseIf Value.StartsWith("@") And InStr(Value.ToUpper, "WEEKSOUTSTARTDATE") Then
                ' @<n>WEEKSOUTSTARTDATE and its ENDDATE form must be tested before the plain
                ' WEEKSOUT branch, which would fail IsNumeric on their leftover suffix.
                Dim newWeeks As String = ""
                newWeeks = Value.ToUpper
                newWeeks = newWeeks.Replace("@", "")
                newWeeks = newWeeks.Replace("WEEKSOUTSTARTDATE", "")
                newWeeks = newWeeks
                If IsNumeric(newWeeks) Then
                    ' The week is shifted forward by n × 7 days from today, and the start of the
                    ' week holding that day is emitted.
                    Dim firstDayOfLastWeek As Date = ReservedWords.GetFirstDayOfWeek(dtimValue.AddDays(newWeeks * 7))
                    Dim LastDayOfLastWeek As Date = ReservedWords.GetLastDayOfWeek(dtimValue.AddDays(newWeeks * 7))
                    If GlobalVars.VDMSettings.NLSDates Then
                        Value = delim & firstDayOfLastWeek.ToString("yyyy-MM-dd") & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                    Else
                        Value = delim & firstDayOfLastWeek.ToString("d", Culture) & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                    End If
                Else
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
                End If

            ElseIf Value.StartsWith("@") And InStr(Value.ToUpper, "WEEKSOUTENDDATE") Then
                ' Only the week's last day is written, for the week that contains today plus n × 7
                ' days.
                Dim newWeeks As String = ""
                newWeeks = Value.ToUpper
                newWeeks = newWeeks.Replace("@", "")
                newWeeks = newWeeks.Replace("WEEKSOUTENDDATE", "")
                newWeeks = newWeeks
                If IsNumeric(newWeeks) Then
                    Dim firstDayOfLastWeek As Date = ReservedWords.GetFirstDayOfWeek(dtimValue.AddDays(newWeeks * 7))
                    Dim LastDayOfLastWeek As Date = ReservedWords.GetLastDayOfWeek(dtimValue.AddDays(newWeeks * 7))
                    If GlobalVars.VDMSettings.NLSDates Then
                        Value = delim & LastDayOfLastWeek.ToString("yyyy-MM-dd") & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                    Else
                        Value = delim & LastDayOfLastWeek.ToString("d", Culture) & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                    End If
                Else
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
                End If

            ElseIf Value.StartsWith("@") And InStr(Value.ToUpper, "WEEKSOUT") Then
                ' The plain WEEKSOUT form is the inclusive range of the whole week n weeks ahead.
                ' @1WEEKSOUT covers the week containing the day seven days from now, both end days
                ' included.
                Dim newWeeks As String = ""
                newWeeks = Value.ToUpper
                newWeeks = newWeeks.Replace("@", "")
                newWeeks = newWeeks.Replace("WEEKSOUT", "")
                newWeeks = newWeeks
                If IsNumeric(newWeeks) Then
                    Dim strFirstDayOfLastWeek As String
                    Dim firstDayOfLastWeek As Date = ReservedWords.GetFirstDayOfWeek(dtimValue.AddDays(newWeeks * 7))
                    Dim LastDayOfLastWeek As Date = ReservedWords.GetLastDayOfWeek(dtimValue.AddDays(newWeeks * 7))
                    Dim strLastDayOfLastWeek As String
                    strFirstDayOfLastWeek = firstDayOfLastWeek.ToString("yyyy-MM-dd")
                    strLastDayOfLastWeek = LastDayOfLastWeek.ToString("yyyy-MM-dd")
                    If GlobalVars.VDMSettings.NLSDates Then
                        ReturnString = "(" & Field & " >= " & delim & strFirstDayOfLastWeek & delim & " AND " & Field & " <= " & delim & strLastDayOfLastWeek & delim & ")"
                    Else
                        ReturnString = "(" & Field & " >= " & delim & firstDayOfLastWeek.ToString("d", Culture) & delim & " AND " & Field & " <= " & delim & LastDayOfLastWeek.ToString("d", Culture) & delim & ")"
                    End If
                Else
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
                End If

            ElseIf Value.StartsWith("@") And InStr(Value.ToUpper, "MONTHSOUTSTARTDATE") Then
                ' Like its AGO twin, the STARTDATE form moves the first of this month, so the
                ' result is always day 1 of the month n months ahead.
                Dim newMonths As String = ""
                newMonths = Value.ToUpper
                newMonths = newMonths.Replace("@", "")
                newMonths = newMonths.Replace("MONTHSOUTSTARTDATE", "")
                newMonths = newMonths
                If IsNumeric(newMonths) Then
                    Dim firstDayOfLastMonth As Date = ReservedWords.GetFirstDayOfMonth(dtimValue).AddMonths(newMonths)
                    Dim LastDayOfLastMonth As Date = GetLastDayOfMonth(dtimValue).AddMonths(newMonths)
                    If GlobalVars.VDMSettings.NLSDates Then
                        Value = delim & firstDayOfLastMonth.ToString("yyyy-MM-dd") & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                    Else
                        Value = delim & firstDayOfLastMonth.ToString("d", Culture) & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                    End If
                Else
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
                End If

            ElseIf Value.StartsWith("@") And InStr(Value.ToUpper, "MONTHSOUTENDDATE") Then
                ' ENDDATE comes before the plain MONTHSOUT test for the same suffix reason as
                ' STARTDATE.
                Dim newMonths As String = ""
                newMonths = Value.ToUpper
                newMonths = newMonths.Replace("@", "")
                newMonths = newMonths.Replace("MONTHSOUTENDDATE", "")
                newMonths = newMonths
                If IsNumeric(newMonths) Then
                    Dim firstDayOfLastMonth As Date = ReservedWords.GetFirstDayOfMonth(dtimValue).AddMonths(newMonths)
                    ' As in the AGO end date, today is shifted before the month end is taken, so
                    ' the result falls in the month n months ahead.
                    Dim LastDayOfLastMonth As Date = GetLastDayOfMonth(dtimValue.AddMonths(newMonths))
                    If GlobalVars.VDMSettings.NLSDates Then
                        ' Example: on day 31 of month 1, @1MONTHSOUTENDDATE clamps today to the
                        ' end of month 2 and writes that month's last day.
                        Value = delim & LastDayOfLastMonth.ToString("yyyy-MM-dd") & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                    Else
                        Value = delim & LastDayOfLastMonth.ToString("d", Culture) & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                    End If
                Else
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
                End If

            ElseIf Value.StartsWith("@") And InStr(Value.ToUpper, "MONTHSOUT") Then
                ' This point is reached only after the whole first chain missed. That is why
                ' @TODAY and @<day>DAY forms with MONTHSOUT never arrive here, and why
                ' @LASTDAY<n>MONTHSOUT was already handled.
                Dim strFirstDayOfLastMonth As String
                Dim newMonths As String = ""
                newMonths = Value.ToUpper
                newMonths = newMonths.Replace("@", "")
                newMonths = newMonths.Replace("MONTHSOUT", "")
                newMonths = newMonths
                If IsNumeric(newMonths) Then
                    ' This is the whole month n months ahead as an inclusive range. @1MONTHSOUT
                    ' builds the same bounds as @NEXTMONTH.
                    Dim firstDayOfLastMonth As Date = ReservedWords.GetFirstDayOfMonth(dtimValue).AddMonths(newMonths)
                    Dim LastDayOfLastMonth As Date = GetLastDayOfMonth(dtimValue.AddMonths(newMonths))
                    strFirstDayOfLastMonth = firstDayOfLastMonth.ToString("yyyy-MM-dd")
                    Dim strLastDayOfLastMonth As String = LastDayOfLastMonth.ToString("yyyy-MM-dd")
                    If GlobalVars.VDMSettings.NLSDates Then
                        ReturnString = "(" & Field & " >= " & delim & strFirstDayOfLastMonth & delim & " AND " & Field & " <= " & delim & strLastDayOfLastMonth & delim & ")"
                    Else
                        ReturnString = "(" & Field & " >= " & delim & firstDayOfLastMonth.ToString("d", Culture) & delim & " AND " & Field & " <= " & delim & LastDayOfLastMonth.ToString("d", Culture) & delim & ")"
                    End If
                Else
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
                End If


            ElseIf Value.StartsWith("@") And InStr(Value.ToUpper, "YEARSOUTSTARTDATE") Then
                ' The year OUT forms keep the STARTDATE, ENDDATE, plain order of the AGO forms. No
                ' sign is added, so @2YEARSOUTSTARTDATE gives the 1st of month 1, two years ahead.
                Dim newYears As String = ""
                newYears = Value.ToUpper
                newYears = newYears.Replace("@", "")
                newYears = newYears.Replace("YEARSOUTSTARTDATE", "")
                newYears = newYears
                If IsNumeric(newYears) Then
                    Dim intYearNum As Integer = DatePart(DateInterval.Year, dtimValue, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    Dim dtimStartDate As Date = CDate(intYearNum + CDbl(newYears) & "-01-01")
                    Dim dtimEndDate As Date = CDate(intYearNum + CDbl(newYears) & "-12-31")
                    If GlobalVars.VDMSettings.NLSDates Then
                        Value = delim & dtimStartDate.ToString("yyyy-MM-dd") & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                    Else
                        Value = delim & dtimStartDate.ToString("d", Culture) & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                    End If
                Else
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
                End If
            ElseIf Value.StartsWith("@") And InStr(Value.ToUpper, "YEARSOUTENDDATE") Then
                ' ENDDATE writes the 31st of month 12 of the target year.
                Dim newYears As String = ""
                newYears = Value.ToUpper
                newYears = newYears.Replace("@", "")
                newYears = newYears.Replace("YEARSOUTENDDATE", "")
                newYears = newYears
                If IsNumeric(newYears) Then
                    Dim intYearNum As Integer = DatePart(DateInterval.Year, dtimValue, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    Dim dtimStartDate As Date = CDate(intYearNum + CDbl(newYears) & "-01-01")
                    Dim dtimEndDate As Date = CDate(intYearNum + CDbl(newYears) & "-12-31")
                    If GlobalVars.VDMSettings.NLSDates Then
                        Value = delim & dtimEndDate.ToString("yyyy-MM-dd") & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                    Else
                        Value = delim & dtimEndDate.ToString("d", Culture) & delim
                        ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                    End If
                Else
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
                End If

            ElseIf Value.StartsWith("@") And InStr(Value.ToUpper, "YEARSOUT") Then
                Dim newYears As String = ""
                newYears = Value.ToUpper
                newYears = newYears.Replace("@", "")
                newYears = newYears.Replace("YEARSOUT", "")
                newYears = newYears
                If IsNumeric(newYears) Then
                    Dim intYearNum As Integer = DatePart(DateInterval.Year, dtimValue, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    ' Adding the count to the current year gives the target year. With the current
                    ' year Y, @2YEARSOUT covers 1 January through 31 December of Y + 2.
                    Dim dtimStartDate As Date = CDate(intYearNum + CDbl(newYears) & "-01-01")
                    Dim dtimEndDate As Date = CDate(intYearNum + CDbl(newYears) & "-12-31")
                    Dim strStartDate As String = dtimStartDate.ToString("yyyy-MM-dd")
                    Dim strEndDate As String = dtimEndDate.ToString("yyyy-MM-dd")
                    If GlobalVars.VDMSettings.NLSDates Then
                        ReturnString = "(" & Field & " >= " & delim & strStartDate & delim & " AND " & Field & " <= " & delim & strEndDate & delim & ")"
                    Else
                        ReturnString = "(" & Field & " >= " & delim & dtimStartDate.ToString("d", Culture) & delim & " AND " & Field & " <= " & delim & dtimEndDate.ToString("d", Culture) & delim & ")"
                    End If
                Else
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
                End If
            ElseIf InStr(Value.ToUpper, "@LASTDAYOFLASTMONTH") Then
                ' This word contains LASTDAY but neither MONTHSOUT nor MONTHSAGO, and its @ is not
                ' directly followed by LASTMONTH, so no earlier test catches it. Example: on day
                ' 31 of month 3 the shift lands at the end of month 2, and the literal is the last
                ' day of month 2.
                Dim dtimLastDayOfLastMonth As Date = GetLastDayOfMonth(dtimValue.AddMonths(-1))
                Dim strLastDayOfLastMonth As String
                strLastDayOfLastMonth = dtimLastDayOfLastMonth.ToString("yyyy-MM-dd")
                If GlobalVars.VDMSettings.NLSDates Then
                    Value = delim & dtimLastDayOfLastMonth.ToString("yyyy-MM-dd") & delim
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                Else
                    Value = delim & dtimLastDayOfLastMonth.ToString("d", Culture) & delim
                    ReturnString = Field & " " & ReturnOperator(Op) & " " & Value
                End If
            ElseIf InStr(Value.ToUpper, "@USERNAME") Then
                ' Environment values are plain text, so they go through ProcessValue as a text
                ' value instead of being wrapped in the date delimiter.
                Value = Environment.UserName
                ' Value is replaced before ProcessValue runs, so the reserved word and any text
                ' around it are gone, and only the account name is compared.
                ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
            ElseIf InStr(Value.ToUpper, "@WORKSTATION") Then
                ' The machine name reported by the local environment becomes the comparison text.
                Value = Environment.MachineName
                ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)
            ElseIf InStr(Value.ToUpper, "@DOMAIN") Then
                Value = Environment.UserDomainName
                ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)

            ElseIf InStr(Value.ToUpper, "@CONNECTIONUSERNAME") Then
                ' Connection types other than the five listed leave Value as the reserved word
                ' itself, which is then passed to ProcessValue as the comparison text. Under
                ' Option Compare Text the type comparisons ignore case.
                Dim strType As String = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.Type
                If strType = "SQL Client" Then
                    Value = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.UserName
                ElseIf strType = "Cache" Then
                    Value = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.UserName
                ElseIf strType = "OLEDB" Then
                    Value = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.UserName
                ElseIf strType = "MS Access" Then
                    Value = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.UserName
                ElseIf strType = "ODBC" Then
                    Value = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.UserName
                End If
                ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)

            ElseIf InStr(Value.ToUpper, "@DSN") Then
                ' Only OLEDB and ODBC connections supply a DSN. For any other type, the reserved
                ' word text is what gets compared.
                Dim strType As String = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.Type
                If strType = "OLEDB" Then
                    Value = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.DSN
                ElseIf strType = "ODBC" Then
                    Value = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.DSN
                End If
                ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)

            ElseIf InStr(Value.ToUpper, "@SERVERNAME") Then
                ' The Server of the selected connection is used only for the four listed types. MS
                ' Access and any other type keep the reserved word text.
                Dim strType As String = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.Type
                If strType = "SQL Client" Then
                    Value = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.Server
                ElseIf strType = "Cache" Then
                    Value = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.Server
                ElseIf strType = "OLEDB" Then
                    Value = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.Server
                ElseIf strType = "ODBC" Then
                    Value = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.Server
                End If
                ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)

            ElseIf InStr(Value.ToUpper, "@WRUSERNAME") Then
                ' GlobalVars.WRUserName is passed straight to ProcessValue and Value keeps the
                ' reserved word. @WREMAIL and @WRROLE below do the same with their own globals.
                ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(GlobalVars.WRUserName, Op, Table, FieldName, True)

            ElseIf InStr(Value.ToUpper, "@WREMAIL") Then
                ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(GlobalVars.WREmail, Op, Table, FieldName, True)

            ElseIf InStr(Value.ToUpper, "@WRROLE") Then
                ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(GlobalVars.WRRole, Op, Table, FieldName, True)

            ElseIf InStr(Value.ToUpper, "@WRHOSTNAME") Then
                ' Unlike @SERVERNAME, there is no connection type check here: Server is read from
                ' the selected connection whatever its type.
                Value = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.Server
                ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)

            ElseIf InStr(Value.ToUpper, "@WRCONNECTIONPROFILE") Then
                ' Database is read for every connection type, whereas @DATABASE below reads it
                ' only for SQL Client and Cache.
                Value = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.Database
                ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)

            ElseIf InStr(Value.ToUpper, "@WRREPORTNAME") Then
                ' Only the file name part of the view name is compared, so any folder path in
                ' ViewName is dropped.
                Value = Path.GetFileName(GlobalVars.RunInfo.ReturnView.ViewName)
                ' Example: a ViewName of folder\name.ext gives name.ext. The extension is kept.
                ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)

            ElseIf InStr(Value.ToUpper, "@DATABASE") Then
                ' Only SQL Client and Cache connections supply the database name. Other types keep
                ' the reserved word text as the value.
                Dim strType As String = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.Type
                If strType = "SQL Client" Then
                    Value = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.Database
                ElseIf strType = "Cache" Then
                    Value = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.Database
                End If
                ReturnString = Field & " " & ReturnOperator(Op) & " " & ProcessValue(Value, Op, Table, FieldName, True)

            Else
                ' No reserved word matched, so the value itself is returned without Field or an
                ' operator. The result is then not a condition but the bare value.
                ReturnString = Value
            End If
        End If
        ' Every path assigns ReturnString before this line. Each branch of the first chain sets it
        ' or returns, and the second chain ends in an Else, so the quarter blocks that do not
        ' return still leave it set.
        Return ReturnString
    End Function

End Class
