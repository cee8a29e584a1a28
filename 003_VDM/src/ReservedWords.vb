' Resolves one reserved-word token per call in report filter text. NonRangeReservedWords takes a
' label that selects its branch and the token text as typed, works out a value, and replaces every
' exact-case occurrence of that token in the search string and, on most paths, in Parameter.Value.
' Date branches shift the call's date by days, weeks, months, quarters or years, then snap to a
' boundary through GetFirstDayOfMonth, GetLastDayOfMonth, GetFirstDayOfWeek and GetLastDayOfWeek,
' which only compute dates and share no state. Other branches read the process environment, the
' global connection settings or the current view. The delimiter and date format come from globals
' read at call time. Text holding several different tokens needs one call per token, each time
' passing in the string the previous call returned.
Option Compare Text

Imports DevExpress.XtraEditors
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json

''' <summary>
''' Resolves reserved words (relative dates, quarters, weeks, years, session, connection and report
''' details) in report filter text, plus the first- and last-day helpers used by the date branches.
''' </summary>
Module ReservedWords

#Region "DATE FILTER ADV QUERY FUNCTIONS 20140212"

    ''' <summary>
    ''' Replaces one reserved word in ReservedSearchString with its literal value and returns the
    ''' result. ReservedWordFilterValue picks the branch and must be spelt as one of the Case
    ''' labels. ReservedWordFilterValueAdvQuery is the token as it appears in the query, digits
    ''' included, and is the text being replaced. Unless DoNotSetValue is True, Parameter.Value gets
    ''' the same substitution. QueryConnection only decides the date delimiter.
    ''' </summary>
    Function NonRangeReservedWords(ReservedWordFilterValue As String, ReservedWordFilterValueAdvQuery As String, Parameter As ViewParameter, ReservedSearchString As String, Optional DoNotSetValue As Boolean = False, Optional QueryConnection As ConnectionSchema = Nothing) As String
        ' dtNow is shared by every branch, yet several branches reassign it, to a shifted month or
        ' to Date.Now with its time, before they compute their result. Only one Case runs per
        ' call, so those reassignments never reach another branch. Code added after the Select
        ' Case must not assume dtNow still holds today at midnight.
        Dim dtNow As Date
        ' Captured once so every "d" date written by this call uses the same culture.
        Dim strCulture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture
        ' esc starts as a single quote and changes at most once, before any branch runs, so every
        ' value written through esc in one call carries the same delimiter. The date, environment
        ' and connection branches all inherit that choice.
        Dim esc As String = "'"
        ' When QueryConnection is Nothing or has no DConnection, this global flag alone decides
        ' the delimiter. It is read once here, so changing the global while the call is running
        ' has no effect on this call's output.
        Dim isAccess As Boolean = GlobalVars.AppConnections.IsAccess
        ' A QueryConnection with a DConnection overrides the global AppConnections setting. The
        ' type is compared with "MS Access" without regard to case, so a query run against another
        ' connection gets that connection's delimiter.
        If QueryConnection IsNot Nothing AndAlso QueryConnection.DConnection IsNot Nothing Then
            ' String.Equals with OrdinalIgnoreCase is explicit, so this test does not rely on
            ' Option Compare Text. Any other type, including an empty one, sets isAccess to False
            ' even when the global connection is Access, so the query's own connection always wins
            ' once it is supplied.
            isAccess = String.Equals(QueryConnection.DConnection.Type, "MS Access", StringComparison.OrdinalIgnoreCase)
        End If
        ' Access date literals are delimited with #, for example #2024-03-15#; every other
        ' database gets a single-quoted string. The same delimiter is also put around the non-date
        ' connection and session values below.
        If isAccess = True Then esc = "#"
        ' Today at midnight, read once per call, so date tokens carry no time part and all use the
        ' same day even if the call spans midnight. Some branches below replace it with Date.Now,
        ' time included.
        dtNow = Date.Now.Date
        ' Option Compare Text makes these Case labels match regardless of case, so
        ' "@Today...MONTHSOUT" also matches upper-case input. They are compared as literal text,
        ' not as patterns: a bracketed digit label matches only when the caller passes that same
        ' pattern string in ReservedWordFilterValue. The actual token, with its real digits,
        ' arrives in ReservedWordFilterValueAdvQuery, and that is what each branch parses and
        ' replaces. A word with no Case falls through, and the search string comes back unchanged.
        Select Case ReservedWordFilterValue
            ' Only a caller that passes this exact label text reaches this branch. A token such as
            ' @LastDay2MonthsOut is handled because the label picked the branch, and the token
            ' itself is parsed below. Up to four digits fit the label, so counts up to 9999 months
            ' can be written.
            Case "@LASTDAY[0-9]?[0-9]?[0-9]?[0-9]?MONTHSOUT"
                Dim strReservedWordFilterValue As String = ""
                ' The digits between LASTDAY and MONTHSOUT are the month count;
                ' "@LASTDAY2MONTHSOUT" leaves "2". An empty count makes CDbl throw.
                strReservedWordFilterValue = ReservedWordFilterValueAdvQuery.ToUpper.Replace("@", "")
                ' Stripping the words, rather than reading fixed positions, means anything else
                ' left in the token, such as a space, stays in the count and reaches CDbl, which
                ' then decides whether the call throws.
                strReservedWordFilterValue = strReservedWordFilterValue.Replace("LASTDAY", "")
                ' The label and the token must agree. If the token said MONTHSAGO while this
                ' MONTHSOUT label was passed, the removal here would leave letters behind and CDbl
                ' would throw.
                strReservedWordFilterValue = strReservedWordFilterValue.Replace("MONTHSOUT", "")
                strReservedWordFilterValue = strReservedWordFilterValue
                ' Anchoring on day 1 matters: AddMonths from the first of a month never has to
                ' clamp the day. Adding months therefore always lands on the first of the target
                ' month, and the step back below is exactly one day.
                Dim firstDay As New DateTime(dtNow.Year, dtNow.Month, 1)
                ' Adding count + 1 months to the first of this month and stepping back a day gives
                ' the last day of the month count months ahead. From 2024-03-15 with 2: 2024-03-01
                ' plus 3 months is 2024-06-01, less one day is 2024-05-31. A count of 0 gives the
                ' last day of this month.
                dtNow = firstDay.AddMonths(CDbl(strReservedWordFilterValue) + 1)
                ' lastDay has no time of day because firstDay was built from year and month only.
                ' It is the only value this branch writes, and both output strings use it.
                Dim lastDay = dtNow.AddDays(-1)
                ' When DoNotSetValue is True only the returned search string changes and Parameter
                ' is left alone. Otherwise Parameter.Value gets the same replacement, minus the
                ' leading space. The same pairing repeats in every branch below except the quarter
                ' branches.
                If DoNotSetValue = True Then
                    ' NLSDates selects the ISO yyyy-MM-dd form, which does not depend on regional
                    ' settings. Otherwise the current culture's short date ("d") is written, so
                    ' the literal changes with the machine's culture.
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ' String.Replace compares ordinally, so only occurrences spelt with
                        ' exactly the casing of ReservedWordFilterValueAdvQuery are replaced, and
                        ' every such occurrence is. The search string gets a space before the
                        ' delimited date; Parameter.Value gets the delimited date without it.
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & lastDay.ToString("yyyy-MM-dd") & esc)
                    Else
                        ' The d format with strCulture gives, for example, 3/31/2024 under an
                        ' en-US culture and 31/03/2024 under en-GB, so the same report produces
                        ' different literals on machines with different regional settings.
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & lastDay.ToString("d", strCulture) & esc)
                    End If
                Else
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ' On the NLS path the search string and Parameter.Value are written from
                        ' the same lastDay and the same format string. The two can therefore
                        ' differ only by the leading space and by whatever other text each already
                        ' held.
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & lastDay.ToString("yyyy-MM-dd") & esc)
                        ' The token is replaced inside Parameter.Value, so any text around it in
                        ' the parameter survives. Parameter and its Value must not be Nothing
                        ' here, or the call throws.
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & lastDay.ToString("yyyy-MM-dd") & esc)
                    Else
                        ' Each Replace is independent. If the token is absent from one of the
                        ' strings, that string is left as it was and no error is raised, while the
                        ' other string is still changed.
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & lastDay.ToString("d", strCulture) & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & lastDay.ToString("d", strCulture) & esc)
                    End If
                End If
            ' Same label-then-token scheme as the MONTHSOUT branch. Only the suffix stripped from
            ' the token and the direction of the month shift worked out from the count differ.
            Case "@LASTDAY[0-9]?[0-9]?[0-9]?[0-9]?MONTHSAGO"
                Dim strReservedWordFilterValue As String = ""
                strReservedWordFilterValue = ReservedWordFilterValueAdvQuery.ToUpper.Replace("@", "")
                strReservedWordFilterValue = strReservedWordFilterValue.Replace("LASTDAY", "")
                ' Both words must be gone before CDbl reads the count, since any letter left
                ' behind makes the conversion throw. The @ was already removed on the line before,
                ' together with the upper-casing.
                strReservedWordFilterValue = strReservedWordFilterValue.Replace("MONTHSAGO", "")
                strReservedWordFilterValue = strReservedWordFilterValue
                Dim firstDay As New DateTime(dtNow.Year, dtNow.Month, 1)
                ' Moving back count - 1 months from the first of this month, then one day back,
                ' gives the last day of the month count months ago. From 2024-03-15 with 2: back 1
                ' month to 2024-02-01, less one day is 2024-01-31. A count of 1 gives 2024-02-29,
                ' and 0 gives the last day of this month.
                dtNow = firstDay.AddMonths(-(CDbl(strReservedWordFilterValue) - 1))
                ' A count of 3 from 2024-03-15 moves back 2 months to 2024-01-01, and one day less
                ' is 2023-12-31. The year boundary is crossed by the same arithmetic, with no
                ' special case.
                Dim lastDay = dtNow.AddDays(-1)
                ' On this path Parameter is never read, so its Value may be Nothing without
                ' causing an error here.
                If DoNotSetValue = True Then
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & lastDay.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & lastDay.ToString("d", strCulture) & esc)
                    End If
                Else
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & lastDay.ToString("yyyy-MM-dd") & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & lastDay.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & lastDay.ToString("d", strCulture) & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & lastDay.ToString("d", strCulture) & esc)
                    End If
                End If
            ' No digits belong to this word, so the label and the token are the same text apart
            ' from case. The token as typed is still what Replace looks for, so only occurrences
            ' with exactly that casing are replaced.
            Case "@FIRSTDAYTHISMONTH"
                ' Built from year and month only, so the day is always 1 and no time is carried.
                Dim firstDay As New DateTime(dtNow.Year, dtNow.Month, 1)
                If DoNotSetValue = True Then
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & firstDay.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & firstDay.ToString("d", strCulture) & esc)
                    End If
                Else
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & firstDay.ToString("yyyy-MM-dd") & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & firstDay.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & firstDay.ToString("d", strCulture) & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & firstDay.ToString("d", strCulture) & esc)
                    End If
                End If
            ' Gives the same date as @LASTDAY0MONTHSOUT, but is computed without parsing any
            ' count, so no input spelling can make it throw on conversion.
            Case "@LASTDAYTHISMONTH"
                Dim firstDay As DateTime
                firstDay = New DateTime(dtNow.Year, dtNow.Month, 1)
                ' The first of next month less one day works for 28-, 29-, 30- and 31-day months
                ' alike; in March 2024 it gives 2024-03-31.
                dtNow = firstDay.AddMonths(1)
                Dim lastDay = dtNow.AddDays(-1)
                If DoNotSetValue = True Then
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & lastDay.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & lastDay.ToString("d", strCulture) & esc)
                    End If
                Else
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & lastDay.ToString("yyyy-MM-dd") & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & lastDay.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & lastDay.ToString("d", strCulture) & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & lastDay.ToString("d", strCulture) & esc)
                    End If
                End If
            ' @DATE writes dtNow as it was set at the top, today at midnight. Only this Case runs,
            ' so no other branch has changed dtNow yet.
            Case "@DATE"
                ' With NLS dates off, this writes the current culture's short date for today, for
                ' example 3/15/2024 under en-US, between delimiters.
                If DoNotSetValue = True Then
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & dtNow.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & dtNow.ToString("d", strCulture) & esc)
                    End If
                Else
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & dtNow.ToString("yyyy-MM-dd") & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & dtNow.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & dtNow.ToString("d", strCulture) & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & dtNow.ToString("d", strCulture) & esc)
                    End If

                End If
            Case "@LASTDAYOFLASTMONTH"
                ' AddMonths clamps the day, so 2024-03-31 back one month is 2024-02-29, which is
                ' still in the wanted month; its last day is 2024-02-29. Stepping back first keeps
                ' month-end dates from skipping a month.
                Dim lastDay As Date = GetLastDayOfMonth(dtNow.AddMonths(-1))
                Dim lastDayStr As String = lastDay.ToString("yyyy-MM-dd")
                If DoNotSetValue = True Then
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & lastDay.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & lastDay.ToString("d", strCulture) & esc)
                    End If
                Else
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & lastDay.ToString("yyyy-MM-dd") & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & lastDay.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & lastDay.ToString("d", strCulture) & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & lastDay.ToString("d", strCulture) & esc)
                    End If
                End If
                'SystemTokens
            Case "@USERNAME"
                ' The name is read from Environment each time this branch runs. It reflects the
                ' user associated with the current thread at that moment, not a value stored with
                ' the report.
                If DoNotSetValue = True Then
                    ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & System.Environment.UserName & "' ")
                Else
                    ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & System.Environment.UserName & "' ")
                    ' Unlike the other tokens, Parameter.Value is set to the bare user name as a
                    ' whole rather than having the token replaced inside it, so any other text in
                    ' the parameter is lost.
                    Parameter.Value = System.Environment.UserName
                End If
            Case "@[0-9]?[0-9]?QUARTER[0-9]?[0-9]?[0-9]?[0-9]?YEARSAGO"
                Dim splitDateBykey() As String = Split(ReservedWordFilterValueAdvQuery.ToUpper, "DAY", -1, CompareMethod.Text)
                Dim strReservedWordFilterValue As String = ""
                strReservedWordFilterValue = splitDateBykey(1).Replace("MONTHSAGO", "")
                strReservedWordFilterValue = CDbl(strReservedWordFilterValue) * -1
                Dim qDate As Date
                dtNow = Date.Now
                qDate = dtNow.AddMonths(strReservedWordFilterValue)
                qDate = CDate(Year(qDate) & "-" & Month(qDate) & "-" & splitDateBykey(0).Replace("@", ""))
                If DoNotSetValue = True Then
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & qDate.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & qDate & esc)
                    End If
                Else
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & qDate.ToString("yyyy-MM-dd") & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & qDate.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & qDate & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & qDate & esc)
                    End If
                End If
            Case "@[0-9]?[0-9]?QUARTER[0-9]?[0-9]?[0-9]?[0-9]?YEARSOUT"
                Dim splitDateBykey() As String = Split(ReservedWordFilterValueAdvQuery.ToUpper, "DAY", -1, CompareMethod.Text)
                Dim strReservedWordFilterValue As String = ""
                strReservedWordFilterValue = splitDateBykey(1).Replace("MONTHSAGO", "")
                strReservedWordFilterValue = CDbl(strReservedWordFilterValue) * -1
                Dim qDate As Date
                dtNow = Date.Now
                qDate = dtNow.AddMonths(strReservedWordFilterValue)
                qDate = CDate(Year(qDate) & "-" & Month(qDate) & "-" & splitDateBykey(0).Replace("@", ""))
                If DoNotSetValue = True Then
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & qDate.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & qDate & esc)
                    End If
                Else
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & qDate.ToString("yyyy-MM-dd") & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & qDate.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & qDate & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & qDate & esc)
                    End If
                End If

            ' Matched only when the caller passes this label. The actual day and month numbers
            ' come from the token, for example @15DAY2MONTHSAGO. Up to two day digits and four
            ' month digits fit the label.
            Case "@[0-9]?[0-9]?DAY[0-9]?[0-9]?[0-9]?[0-9]?MONTHSAGO"
                ' Splitting on DAY separates the day of the month from the month count:
                ' "@15DAY2MONTHSAGO" gives "@15" and "2MONTHSAGO". The split is done on
                ' upper-cased text, so the token's own casing does not matter here.
                Dim splitDateBykey() As String = Split(ReservedWordFilterValueAdvQuery.ToUpper, "DAY", -1, CompareMethod.Text)
                Dim strReservedWordFilterValue As String = ""
                ' After the split, index 1 holds the month count followed by MONTHSAGO. The token
                ' must contain DAY, or index 1 does not exist and the array access throws.
                strReservedWordFilterValue = splitDateBykey(1).Replace("MONTHSAGO", "")
                ' The count is negated to move back. The Double result is stored back into the
                ' String and converted again when passed to AddMonths. A non-numeric count makes
                ' CDbl throw.
                strReservedWordFilterValue = CDbl(strReservedWordFilterValue) * -1
                Dim qDate As Date
                ' This takes the current time too, but the time is dropped when qDate is rebuilt
                ' from text two lines below.
                dtNow = Date.Now
                ' AddMonths may clamp the day here, for example 2024-03-31 back one month becomes
                ' 2024-02-29. Only the year and month are kept afterwards, so the clamp cannot
                ' move the result.
                qDate = dtNow.AddMonths(strReservedWordFilterValue)
                ' Keeps the shifted year and month and puts the requested day in their place. From
                ' 2024-03-15, "@15DAY2MONTHSAGO" shifts by -2 to 2024-01-15, and the text
                ' "2024-1-15" becomes 2024-01-15. A day the target month lacks, such as 31 with
                ' April, makes CDate throw.
                qDate = CDate(Year(qDate) & "-" & Month(qDate) & "-" & splitDateBykey(0).Replace("@", ""))
                If DoNotSetValue = True Then
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & qDate.ToString("yyyy-MM-dd") & esc)
                    Else
                        ' Concatenating a Date converts it with the current culture's short date.
                        ' qDate is at midnight, so no time is printed and the result matches the
                        ' "d" format used elsewhere.
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & qDate & esc)
                    End If
                Else
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & qDate.ToString("yyyy-MM-dd") & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & qDate.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & qDate & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & qDate & esc)
                    End If
                End If
            Case "@TODAY[0-9]?[0-9]?DAY[0-9]?[0-9]?[0-9]?[0-9]?MONTHSAGO"
                Dim strReservedWordFilterValue As String = ""
                strReservedWordFilterValue = ReservedWordFilterValue.ToUpper.Replace("@TODAY", "")
                strReservedWordFilterValue = strReservedWordFilterValue.Replace("MONTHSAGO", "")
                strReservedWordFilterValue = "-" & strReservedWordFilterValue
                If DoNotSetValue = True Then
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & dtNow.AddMonths(strReservedWordFilterValue).ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & dtNow.AddMonths(strReservedWordFilterValue).ToString("d", strCulture) & esc)
                    End If
                Else
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & dtNow.AddMonths(strReservedWordFilterValue).ToString("yyyy-MM-dd") & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & dtNow.AddMonths(strReservedWordFilterValue).ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & dtNow.AddMonths(strReservedWordFilterValue).ToString("d", strCulture) & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & dtNow.AddMonths(strReservedWordFilterValue).ToString("d", strCulture) & esc)
                    End If
                End If
            ' Forward counterpart of the MONTHSAGO day branch. The split on DAY works the same
            ' way, but the count is used as typed, and it is never negative because the label
            ' allows only digits.
            Case "@[0-9]?[0-9]?DAY[0-9]?[0-9]?[0-9]?[0-9]?MONTHSOUT"
                Dim splitDateBykey() As String = Split(ReservedWordFilterValueAdvQuery.ToUpper, "DAY", -1, CompareMethod.Text)
                Dim strReservedWordFilterValue As String = ""
                ' No sign is added, so the count moves forward. From 2024-03-15, "@1DAY3MONTHSOUT"
                ' shifts to 2024-06-15 and then puts day 1 in, giving 2024-06-01.
                strReservedWordFilterValue = splitDateBykey(1).Replace("MONTHSOUT", "")
                Dim qDate As Date
                dtNow = Date.Now
                ' AddMonths receives the count still as text and converts it. An empty count, as
                ' in @1DAYMONTHSOUT, cannot be converted and throws here, before any string is
                ' changed.
                qDate = dtNow.AddMonths(strReservedWordFilterValue)
                ' If the day part is empty, as in @DAY3MONTHSOUT, the text ends in a dash, such as
                ' 2024-6-, and CDate rejects it. Days 1 to 28 are valid in every month.
                qDate = CDate(Year(qDate) & "-" & Month(qDate) & "-" & splitDateBykey(0).Replace("@", ""))
                If DoNotSetValue = True Then
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & qDate.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & qDate & esc)
                    End If
                Else
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & qDate.ToString("yyyy-MM-dd") & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & qDate.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & qDate & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & qDate & esc)
                    End If
                End If

            Case "@Today[0-9]?[0-9]?DAY[0-9]?[0-9]?[0-9]?[0-9]?MONTHSOUT"
                Dim strReservedWordFilterValue As String = ""
                strReservedWordFilterValue = ReservedWordFilterValue.ToUpper.Replace("@TODAY", "")
                strReservedWordFilterValue = strReservedWordFilterValue.Replace("MONTHSOUT", "")
                strReservedWordFilterValue = strReservedWordFilterValue
                If DoNotSetValue = True Then
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & dtNow.AddMonths(strReservedWordFilterValue).ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & dtNow.AddMonths(strReservedWordFilterValue).ToString("d", strCulture) & esc)
                    End If
                Else
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & dtNow.AddMonths(strReservedWordFilterValue).ToString("yyyy-MM-dd") & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & dtNow.AddMonths(strReservedWordFilterValue).ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & dtNow.AddMonths(strReservedWordFilterValue).ToString("d", strCulture) & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & dtNow.AddMonths(strReservedWordFilterValue).ToString("d", strCulture) & esc)
                    End If
                End If
            ' Up to six digits fit the label. A count of 999999 days reaches back about 2738
            ' years, before year 1, and AddDays throws, so very large counts fail rather than
            ' wrap.
            Case "@[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?DAYSAGO"
                Dim strReservedWordFilterValue As String = ""
                ' "@7DAYSAGO" leaves "7", which the next lines turn into "-7". AddDays converts
                ' the text, so from 2024-03-15 the date is 2024-03-08. An empty count leaves just
                ' "-", which cannot be converted and throws.
                strReservedWordFilterValue = ReservedWordFilterValueAdvQuery.ToUpper.Replace("@", "")
                strReservedWordFilterValue = strReservedWordFilterValue.Replace("DAYSAGO", "")
                strReservedWordFilterValue = "-" & strReservedWordFilterValue
                ' dtNow still holds today at midnight on this branch. The shifted date therefore
                ' carries no time part, and the d format shows only the date.
                If DoNotSetValue = True Then
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & dtNow.AddDays(strReservedWordFilterValue).ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & dtNow.AddDays(strReservedWordFilterValue).ToString("d", strCulture) & esc)
                    End If
                Else
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & dtNow.AddDays(strReservedWordFilterValue).ToString("yyyy-MM-dd") & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & dtNow.AddDays(strReservedWordFilterValue).ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & dtNow.AddDays(strReservedWordFilterValue).ToString("d", strCulture) & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & dtNow.AddDays(strReservedWordFilterValue).ToString("d", strCulture) & esc)
                    End If
                End If
            ' Forward twin of DAYSAGO. An empty count leaves only +, which cannot be converted, so
            ' AddDays throws just as it does for an empty count in DAYSAGO.
            Case "@[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?DAYSOUT"
                Dim strReservedWordFilterValue As String = ""
                strReservedWordFilterValue = ReservedWordFilterValueAdvQuery.ToUpper.Replace("@", "")
                strReservedWordFilterValue = strReservedWordFilterValue.Replace("DAYSOUT", "")
                ' The "+" prefix converts like a plain number: "+10" moves 2024-03-15 to
                ' 2024-03-25.
                strReservedWordFilterValue = "+" & strReservedWordFilterValue
                If DoNotSetValue = True Then
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & dtNow.AddDays(strReservedWordFilterValue).ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & dtNow.AddDays(strReservedWordFilterValue).ToString("d", strCulture) & esc)
                    End If
                Else
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & dtNow.AddDays(strReservedWordFilterValue).ToString("yyyy-MM-dd") & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & dtNow.AddDays(strReservedWordFilterValue).ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & dtNow.AddDays(strReservedWordFilterValue).ToString("d", strCulture) & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & dtNow.AddDays(strReservedWordFilterValue).ToString("d", strCulture) & esc)
                    End If
                End If
            ' The computer name is read at call time, so a saved filter resolves to whichever
            ' machine runs the report, not the one on which the filter was written.
            Case "@WORKSTATION"
                If DoNotSetValue = True Then
                    ' Unlike the date tokens, no space is put before the value. Parameter.Value
                    ' gets the machine name without delimiters.
                    ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, esc & System.Environment.MachineName & esc)
                Else
                    ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, esc & System.Environment.MachineName & esc)
                    ' Parameter.Value gets the bare name while the search string gets it between
                    ' delimiters, so after the call the two no longer hold the same text for this
                    ' value.
                    Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, System.Environment.MachineName)
                End If
            Case "@DOMAIN"
                If DoNotSetValue = True Then
                    ' The domain is the user's logon domain from Environment, taken at call time.
                    ' Parameter.Value again receives it without delimiters.
                    ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, esc & System.Environment.UserDomainName & esc)
                Else
                    ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, esc & System.Environment.UserDomainName & esc)
                    Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, System.Environment.UserDomainName)
                End If
            ' Every object in the chain GlobalVars.AppConnections.Connection.DConnection must
            ' exist when this token is used, or the Select Case below throws before any
            ' replacement is made.
            Case "@CONNECTIONUSERNAME"
                Dim strConnectionUserName As String = ""
                ' This reads the global AppConnections connection even when QueryConnection was
                ' passed. Type names are compared without regard to case under Option Compare
                ' Text. Types not listed leave the name empty, so the token becomes an empty value
                ' between delimiters.
                Select Case GlobalVars.AppConnections.Connection.DConnection.Type
                    ' The five listed types all copy the same UserName field. The separate Cases
                    ' only decide which types count, so supporting another type means adding
                    ' another Case.
                    Case "MSSQL"
                        strConnectionUserName = GlobalVars.AppConnections.Connection.DConnection.UserName
                    Case "Oracle"
                        strConnectionUserName = GlobalVars.AppConnections.Connection.DConnection.UserName
                    Case "Cache"
                        strConnectionUserName = GlobalVars.AppConnections.Connection.DConnection.UserName
                    Case "OLEDB"
                        strConnectionUserName = GlobalVars.AppConnections.Connection.DConnection.UserName
                    Case "ODBC"
                        strConnectionUserName = GlobalVars.AppConnections.Connection.DConnection.UserName
                    Case Else

                End Select
                ' An empty user name still produces two delimiters side by side, so the query
                ' receives an empty literal instead of the token being left in place.
                If DoNotSetValue = True Then
                    ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, esc & strConnectionUserName & esc)
                Else
                    ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, esc & strConnectionUserName & esc)
                    Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, strConnectionUserName)
                End If
            ' Like the user-name token, this reads only the global connection, and the same chain
            ' of objects must be present whether or not QueryConnection was passed.
            Case "@DSN"
                Dim strConnectionDSN As String = ""
                ' Only OLEDB and ODBC connections give a DSN; every other type produces an empty
                ' value between delimiters.
                Select Case GlobalVars.AppConnections.Connection.DConnection.Type
                    Case "OLEDB"
                        strConnectionDSN = GlobalVars.AppConnections.Connection.DConnection.DSN
                    Case "ODBC"
                        strConnectionDSN = GlobalVars.AppConnections.Connection.DConnection.DSN
                    Case Else

                End Select
                ' With an MSSQL, Oracle or Cache connection the result is two delimiters with
                ' nothing between them, so the query receives an empty literal.
                If DoNotSetValue = True Then
                    ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, esc & strConnectionDSN & esc)
                Else
                    ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, esc & strConnectionDSN & esc)
                    ' Parameter.Value gets the bare DSN with no delimiters, in the same way as for
                    ' the other connection tokens.
                    Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, strConnectionDSN)
                End If
            Case "@SERVERNAME"
                Dim strConnectionServerName As String = ""
                ' All five listed types read the same Server field. Any other type, MS Access
                ' among them, gives an empty value.
                Select Case GlobalVars.AppConnections.Connection.DConnection.Type
                    Case "MSSQL"
                        strConnectionServerName = GlobalVars.AppConnections.Connection.DConnection.Server
                    Case "Oracle"
                        strConnectionServerName = GlobalVars.AppConnections.Connection.DConnection.Server
                    Case "Cache"
                        strConnectionServerName = GlobalVars.AppConnections.Connection.DConnection.Server
                    Case "OLEDB"
                        strConnectionServerName = GlobalVars.AppConnections.Connection.DConnection.Server
                    Case "ODBC"
                        strConnectionServerName = GlobalVars.AppConnections.Connection.DConnection.Server
                    Case Else
                End Select
                ' Both paths write the same delimited server name into the search string.
                ' Parameter.Value gets the name without delimiters, matching the other connection
                ' tokens.
                If DoNotSetValue = True Then
                    ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, esc & strConnectionServerName & esc)
                Else
                    ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, esc & strConnectionServerName & esc)
                    Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, strConnectionServerName)
                End If
            ' This token covers exactly the three types that @DSN leaves empty, and @DSN covers
            ' the two that this one leaves empty, so no single connection type fills both.
            Case "@DATABASE"
                Dim strConnectionDatabase As String = ""
                ' Only MSSQL, Oracle and Cache give a database name; OLEDB and ODBC connections
                ' produce an empty value.
                Select Case GlobalVars.AppConnections.Connection.DConnection.Type
                    Case "MSSQL"
                        strConnectionDatabase = GlobalVars.AppConnections.Connection.DConnection.Database
                    Case "Oracle"
                        strConnectionDatabase = GlobalVars.AppConnections.Connection.DConnection.Database
                    Case "Cache"
                        strConnectionDatabase = GlobalVars.AppConnections.Connection.DConnection.Database
                    Case Else
                End Select
                If DoNotSetValue = True Then
                    ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, esc & strConnectionDatabase & esc)
                Else
                    ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, esc & strConnectionDatabase & esc)
                    Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, strConnectionDatabase)
                End If

            Case "@WRUSERNAME"
                If DoNotSetValue = True Then
                    ' The WR tokens always use single quotes whatever the database, and
                    ' Parameter.Value receives the quoted value as well, unlike @WORKSTATION and
                    ' the connection tokens above.
                    ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, "'" & Replace(GlobalVars.WRUserName, "'", "''") & "'")
                Else
                    ' Replace doubles every single quote inside the value, so ab'c is written as
                    ' 'ab''c' and stays one quoted literal. An empty name gives two quotes with
                    ' nothing between them.
                    ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, "'" & Replace(GlobalVars.WRUserName, "'", "''") & "'")
                    Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, "'" & Replace(GlobalVars.WRUserName, "'", "''") & "'")
                End If
            ' Same quoting rule as @WRUSERNAME, applied to GlobalVars.WRRole. Both strings receive
            ' identical quoted text.
            Case "@WRROLE"
                If DoNotSetValue = True Then
                    ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, "'" & Replace(GlobalVars.WRRole, "'", "''") & "'")
                Else
                    ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, "'" & Replace(GlobalVars.WRRole, "'", "''") & "'")
                    Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, "'" & Replace(GlobalVars.WRRole, "'", "''") & "'")
                End If
            ' Same quoting and doubling as the other WR tokens, applied to GlobalVars.WREmail.
            ' Parameter.Value gets the quoted form too, so code that reads it afterwards sees the
            ' quotes as part of the value.
            Case "@WREMAIL"
                If DoNotSetValue = True Then
                    ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, "'" & Replace(GlobalVars.WREmail, "'", "''") & "'")
                Else
                    ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, "'" & Replace(GlobalVars.WREmail, "'", "''") & "'")
                    Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, "'" & Replace(GlobalVars.WREmail, "'", "''") & "'")
                End If
            ' SelectedConnection is looked up through ReturnConnection on every write, so with
            ' DoNotSetValue False the lookup runs twice. Each lookup must return a connection with
            ' a DConnection, or the branch throws.
            Case "@WRHOSTNAME"
                If DoNotSetValue = True Then
                    ' The host name is the Server of the connection returned for
                    ' AppConnections.SelectedConnection.
                    ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, "'" & GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.Server & "'")
                Else
                    ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, "'" & GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.Server & "'")
                    Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, "'" & GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.Server & "'")
                End If
            ' Both WR connection tokens read the connection for SelectedConnection rather than
            ' AppConnections.Connection, which @SERVERNAME and @DATABASE use. The two sets can
            ' report different values if those globals refer to different connections.
            Case "@WRCONNECTIONPROFILE"
                If DoNotSetValue = True Then
                    ' The profile written here is the Database field of the connection returned
                    ' for SelectedConnection.
                    ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, "'" & GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.Database & "'")
                Else
                    ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, "'" & GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.Database & "'")
                    Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, "'" & GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.Database & "'")
                End If
            ' vwNfo is fetched once and shared by both paths, so the search string and
            ' Parameter.Value always get the same report name.
            Case "@WRREPORTNAME"
                ' ReturnView must give a view here; its ViewName is read on every path below.
                Dim vwNfo As ViewInfo = GlobalVars.RunInfo.ReturnView
                If DoNotSetValue = True Then
                    ' GetFileName keeps only the last path segment of ViewName, so any folder part
                    ' is dropped from the literal.
                    ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, "'" & System.IO.Path.GetFileName(vwNfo.ViewName) & "'")
                Else
                    ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, "'" & System.IO.Path.GetFileName(vwNfo.ViewName) & "'")
                    ' Parameter.Value receives the quoted file name, so a ViewName of a\b\c puts
                    ' 'c', quotes included, in place of the token.
                    Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, "'" & System.IO.Path.GetFileName(vwNfo.ViewName) & "'")
                End If
            ' Up to six digits fit the label. From a date in 2024, a count of 2024 or more would
            ' put the year below 1, and AddYears throws.
            Case "@TODAY[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?YEARSAGO"
                Dim strReservedWordFilterValue As String = ""
                ' "@TODAY2YEARSAGO" leaves "2", prefixed "-2" on the next lines. From 2024-03-15
                ' AddYears gives 2022-03-15. AddYears clamps 2024-02-29 to 2022-02-28.
                strReservedWordFilterValue = ReservedWordFilterValueAdvQuery.ToUpper.Replace("@TODAY", "")
                strReservedWordFilterValue = strReservedWordFilterValue.Replace("YEARSAGO", "")
                strReservedWordFilterValue = "-" & strReservedWordFilterValue
                ' dtNow is still today at midnight on this path, so the shifted date has no time,
                ' and both output formats show only a date.
                If DoNotSetValue = True Then
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & dtNow.AddYears(strReservedWordFilterValue).ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & dtNow.AddYears(strReservedWordFilterValue).ToString("d", strCulture) & esc)
                    End If
                Else
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & dtNow.AddYears(strReservedWordFilterValue).ToString("yyyy-MM-dd") & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & dtNow.AddYears(strReservedWordFilterValue).ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & dtNow.AddYears(strReservedWordFilterValue).ToString("d", strCulture) & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & dtNow.AddYears(strReservedWordFilterValue).ToString("d", strCulture) & esc)
                    End If
                End If
            ' From a date in 2024, any count above 7975 would pass year 9999, and AddYears throws.
            ' Smaller counts are accepted.
            Case "@TODAY[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?YEARSOUT"
                Dim strReservedWordFilterValue As String = ""
                strReservedWordFilterValue = ReservedWordFilterValueAdvQuery.ToUpper.Replace("@TODAY", "")
                strReservedWordFilterValue = strReservedWordFilterValue.Replace("YEARSOUT", "")
                ' No sign, so the count moves forward: "@TODAY1YEARSOUT" from 2024-03-15 gives
                ' 2025-03-15.
                strReservedWordFilterValue = strReservedWordFilterValue
                If DoNotSetValue = True Then
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & dtNow.AddYears(strReservedWordFilterValue).ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & dtNow.AddYears(strReservedWordFilterValue).ToString("d", strCulture) & esc)
                    End If
                Else
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & dtNow.AddYears(strReservedWordFilterValue).ToString("yyyy-MM-dd") & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & dtNow.AddYears(strReservedWordFilterValue).ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & dtNow.AddYears(strReservedWordFilterValue).ToString("d", strCulture) & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & dtNow.AddYears(strReservedWordFilterValue).ToString("d", strCulture) & esc)
                    End If
                End If

            ' Quarter tokens pick a fixed calendar quarter of a shifted year. This start-date form
            ' writes the quarter's first day.
            Case "@[0-9]?[0-9]?QUARTER[0-9]?[0-9]?[0-9]?[0-9]?YEARSAGOSTARTDATE"
                ' Splitting on QUARTER puts the quarter number before and the year count after.
                ' "@2QUARTER1YEARSAGOSTARTDATE" gives "@2" and "1YEARSAGOSTARTDATE", meaning
                ' quarter 2 one year back; in 2024 that is 2023-04-01. A non-numeric year count
                ' makes CInt throw.
                Dim splitQuarterBykey() As String = Split(ReservedWordFilterValueAdvQuery.ToUpper, "QUARTER", -1, CompareMethod.Text)
                ' From a date in 2024, a year count of 2024 or more makes the AddYears call in
                ' each Case throw, since the year would fall below 1.
                Dim strCurrentYear As Integer = CInt(splitQuarterBykey(1).ToUpper.Replace("YEARSAGOSTARTDATE", ""))
                ' The quarter text is later compared as a number, so 01 matches Case 1 just as 1
                ' does, while 0 or 05 falls to Case Else.
                Dim strEquivalent As String = splitQuarterBykey(0).Replace("@", "")
                ' The quarter text is compared with the numeric Case values. Anything other than 1
                ' to 4 falls to Case Else.
                Select Case strEquivalent
                    Case 1
                        ' thisDate keeps only the year. AddYears may clamp 29 February to the
                        ' 28th, but that never changes which year is reached.
                        Dim thisDate As Integer = DatePart(DateInterval.Year, dtNow.AddYears(-strCurrentYear))
                        ' The quarter bounds are fixed month and day strings after the year, in
                        ' year-month-day order, so quarter 1 is always 1 January to 31 March
                        ' whatever the current month.
                        Dim sd As Date = CDate(thisDate & "-01-01")
                        Dim ed As Date = CDate(thisDate & "-03-31")
                        ' The quarter branches write both the search string and Parameter.Value
                        ' without looking at DoNotSetValue.
                        If GlobalVars.VDMSettings.NLSDates = True Then
                            ' On the NLS path quarter 1 of 2023 is written as 2023-01-01 in both
                            ' strings, with a leading space only in the search string.
                            ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & sd.ToString("yyyy-MM-dd") & esc)
                            Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & sd.ToString("yyyy-MM-dd") & esc)
                        Else
                            ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & sd.ToString("d", strCulture) & esc)
                            Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & sd.ToString("d", strCulture) & esc)
                        End If
                    ' Quarter 2 runs from 1 April to 30 June. @2QUARTER0YEARSAGOSTARTDATE in any
                    ' month of 2024 gives 2024-04-01.
                    Case 2
                        Dim thisDate As Integer = DatePart(DateInterval.Year, dtNow.AddYears(-strCurrentYear))
                        Dim sd As Date = CDate(thisDate & "-04-01")
                        Dim ed As Date = CDate(thisDate & "-06-30")
                        If GlobalVars.VDMSettings.NLSDates = True Then
                            ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & sd.ToString("yyyy-MM-dd") & esc)
                            Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & sd.ToString("yyyy-MM-dd") & esc)
                        Else
                            ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & sd.ToString("d", strCulture) & esc)
                            Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & sd.ToString("d", strCulture) & esc)
                        End If
                    ' Quarter 3 runs from 1 July to 30 September. @3QUARTER2YEARSAGOSTARTDATE in
                    ' 2024 gives 2022-07-01.
                    Case 3
                        Dim thisDate As Integer = DatePart(DateInterval.Year, dtNow.AddYears(-strCurrentYear))
                        Dim sd As Date = CDate(thisDate & "-07-01")
                        Dim ed As Date = CDate(thisDate & "-09-30")
                        If GlobalVars.VDMSettings.NLSDates = True Then
                            ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & sd.ToString("yyyy-MM-dd") & esc)
                            Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & sd.ToString("yyyy-MM-dd") & esc)
                        Else
                            ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & sd.ToString("d", strCulture) & esc)
                            Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & sd.ToString("d", strCulture) & esc)
                        End If
                    ' Quarter 4 runs from 1 October to 31 December. This start-date branch writes
                    ' 1 October of the shifted year.
                    Case 4
                        Dim thisDate As Integer = DatePart(DateInterval.Year, dtNow.AddYears(-strCurrentYear))
                        Dim sd As Date = CDate(thisDate & "-10-01")
                        Dim ed As Date = CDate(thisDate & "-12-31")
                        If GlobalVars.VDMSettings.NLSDates = True Then
                            ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & sd.ToString("yyyy-MM-dd") & esc)
                            Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & sd.ToString("yyyy-MM-dd") & esc)
                        Else
                            ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & sd.ToString("d", strCulture) & esc)
                            Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & sd.ToString("d", strCulture) & esc)
                        End If
                    Case Else
                        ' An unknown quarter number clears both the returned search string and
                        ' Parameter.Value. The caller gets an empty string back rather than the
                        ' text with the token left in.
                        ReservedSearchString = ""
                        Parameter.Value = ""
                End Select

            ' End-date twin of the branch above. It uses the same split, year count and quarter
            ' table, but writes the quarter's last day instead of its first.
            Case "@[0-9]?[0-9]?QUARTER[0-9]?[0-9]?[0-9]?[0-9]?YEARSAGOENDDATE"
                Dim splitQuarterBykey() As String = Split(ReservedWordFilterValueAdvQuery.ToUpper, "QUARTER", -1, CompareMethod.Text)
                ' The whole suffix YEARSAGOENDDATE is removed, so only the year digits remain for
                ' CInt. A token carrying the STARTDATE suffix would leave letters behind and make
                ' CInt throw.
                Dim strCurrentYear As Integer = CInt(splitQuarterBykey(1).ToUpper.Replace("YEARSAGOENDDATE", ""))
                Dim strEquivalent As String = splitQuarterBykey(0).Replace("@", "")
                Select Case strEquivalent
                    Case 1
                        Dim thisDate As Integer = DatePart(DateInterval.Year, dtNow.AddYears(-strCurrentYear))
                        Dim sd As Date = CDate(thisDate & "-01-01")
                        Dim ed As Date = CDate(thisDate & "-03-31")
                        If GlobalVars.VDMSettings.NLSDates = True Then
                            ' End-date variant of the branch above: "@4QUARTER0YEARSAGOENDDATE" in
                            ' 2024 gives 2024-12-31, and "@1QUARTER1YEARSAGOENDDATE" gives
                            ' 2023-03-31.
                            ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & ed.ToString("yyyy-MM-dd") & esc)
                            Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & ed.ToString("yyyy-MM-dd") & esc)
                        Else
                            ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & ed.ToString("d", strCulture) & esc)
                            Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & ed.ToString("d", strCulture) & esc)
                        End If
                    ' @2QUARTER0YEARSAGOENDDATE in 2024 gives 2024-06-30.
                    Case 2
                        Dim thisDate As Integer = DatePart(DateInterval.Year, dtNow.AddYears(-strCurrentYear))
                        Dim sd As Date = CDate(thisDate & "-04-01")
                        Dim ed As Date = CDate(thisDate & "-06-30")
                        If GlobalVars.VDMSettings.NLSDates = True Then
                            ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & ed.ToString("yyyy-MM-dd") & esc)
                            Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & ed.ToString("yyyy-MM-dd") & esc)
                        Else
                            ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & ed.ToString("d", strCulture) & esc)
                            Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & ed.ToString("d", strCulture) & esc)
                        End If
                    ' @3QUARTER3YEARSAGOENDDATE in 2024 gives 2021-09-30. 30 September is fixed
                    ' text, so no month-length calculation is needed.
                    Case 3
                        Dim thisDate As Integer = DatePart(DateInterval.Year, dtNow.AddYears(-strCurrentYear))
                        Dim sd As Date = CDate(thisDate & "-07-01")
                        Dim ed As Date = CDate(thisDate & "-09-30")
                        If GlobalVars.VDMSettings.NLSDates = True Then
                            ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & ed.ToString("yyyy-MM-dd") & esc)
                            Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & ed.ToString("yyyy-MM-dd") & esc)
                        Else
                            ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & ed.ToString("d", strCulture) & esc)
                            Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & ed.ToString("d", strCulture) & esc)
                        End If
                    ' Quarter 4 ends on 31 December of the shifted year, which is also that year's
                    ' last day.
                    Case 4
                        Dim thisDate As Integer = DatePart(DateInterval.Year, dtNow.AddYears(-strCurrentYear))
                        Dim sd As Date = CDate(thisDate & "-10-01")
                        Dim ed As Date = CDate(thisDate & "-12-31")
                        If GlobalVars.VDMSettings.NLSDates = True Then
                            ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & ed.ToString("yyyy-MM-dd") & esc)
                            Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & ed.ToString("yyyy-MM-dd") & esc)
                        Else
                            ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & ed.ToString("d", strCulture) & esc)
                            Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & ed.ToString("d", strCulture) & esc)
                        End If
                    ' As in the start-date form, an unrecognised quarter returns an empty search
                    ' string and also empties Parameter.Value.
                    Case Else
                        ReservedSearchString = ""
                        Parameter.Value = ""
                End Select

            ' Forward start-date form. The year count is added to the call date's year, so a count
            ' of 0 gives the current year, as the YEARSAGO form does with 0.
            Case "@[0-9]?[0-9]?QUARTER[0-9]?[0-9]?[0-9]?[0-9]?YEARSOUTSTARTDATE"
                Dim splitQuarterBykey() As String = Split(ReservedWordFilterValueAdvQuery.ToUpper, "QUARTER", -1, CompareMethod.Text)
                ' From a date in 2024, a year count above 7975 takes AddYears past year 9999,
                ' which throws.
                Dim strCurrentYear As Integer = CInt(splitQuarterBykey(1).ToUpper.Replace("YEARSOUTSTARTDATE", ""))
                Dim strEquivalent As String = splitQuarterBykey(0).Replace("@", "")
                Select Case strEquivalent
                    Case 1
                        ' Here the year count is added, not subtracted:
                        ' "@1QUARTER2YEARSOUTSTARTDATE" in 2024 gives 2026-01-01.
                        Dim thisDate As Integer = DatePart(DateInterval.Year, dtNow.AddYears(strCurrentYear))
                        Dim sd As Date = CDate(thisDate & "-01-01")
                        Dim ed As Date = CDate(thisDate & "-03-31")
                        If GlobalVars.VDMSettings.NLSDates = True Then
                            ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & sd.ToString("yyyy-MM-dd") & esc)
                            Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & sd.ToString("yyyy-MM-dd") & esc)
                        Else
                            ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & sd.ToString("d", strCulture) & esc)
                            Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & sd.ToString("d", strCulture) & esc)
                        End If
                    ' @2QUARTER1YEARSOUTSTARTDATE in 2024 gives 2025-04-01.
                    Case 2
                        Dim thisDate As Integer = DatePart(DateInterval.Year, dtNow.AddYears(strCurrentYear))
                        Dim sd As Date = CDate(thisDate & "-04-01")
                        Dim ed As Date = CDate(thisDate & "-06-30")
                        If GlobalVars.VDMSettings.NLSDates = True Then
                            ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & sd.ToString("yyyy-MM-dd") & esc)
                            Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & sd.ToString("yyyy-MM-dd") & esc)
                        Else
                            ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & sd.ToString("d", strCulture) & esc)
                            Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & sd.ToString("d", strCulture) & esc)
                        End If
                    ' @3QUARTER0YEARSOUTSTARTDATE gives 1 July of the current year.
                    Case 3
                        Dim thisDate As Integer = DatePart(DateInterval.Year, dtNow.AddYears(strCurrentYear))
                        Dim sd As Date = CDate(thisDate & "-07-01")
                        Dim ed As Date = CDate(thisDate & "-09-30")
                        If GlobalVars.VDMSettings.NLSDates = True Then
                            ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & sd.ToString("yyyy-MM-dd") & esc)
                            Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & sd.ToString("yyyy-MM-dd") & esc)
                        Else
                            ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & sd.ToString("d", strCulture) & esc)
                            Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & sd.ToString("d", strCulture) & esc)
                        End If
                    ' Quarter 4 starts on 1 October of the year reached.
                    Case 4
                        Dim thisDate As Integer = DatePart(DateInterval.Year, dtNow.AddYears(strCurrentYear))
                        Dim sd As Date = CDate(thisDate & "-10-01")
                        Dim ed As Date = CDate(thisDate & "-12-31")
                        If GlobalVars.VDMSettings.NLSDates = True Then
                            ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & sd.ToString("yyyy-MM-dd") & esc)
                            Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & sd.ToString("yyyy-MM-dd") & esc)
                        Else
                            ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & sd.ToString("d", strCulture) & esc)
                            Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & sd.ToString("d", strCulture) & esc)
                        End If
                    ' An unrecognised quarter clears both strings here as well, so the caller gets
                    ' an empty string back.
                    Case Else
                        ReservedSearchString = ""
                        Parameter.Value = ""
                End Select
            ' Forward end-date form. It parses the token in the same way as the start-date branch
            ' above and writes the last day of the quarter in the year reached.
            Case "@[0-9]?[0-9]?QUARTER[0-9]?[0-9]?[0-9]?[0-9]?YEARSOUTENDDATE"
                Dim splitQuarterBykey() As String = Split(ReservedWordFilterValueAdvQuery.ToUpper, "QUARTER", -1, CompareMethod.Text)
                Dim strCurrentYear As Integer = CInt(splitQuarterBykey(1).ToUpper.Replace("YEARSOUTENDDATE", ""))
                Dim strEquivalent As String = splitQuarterBykey(0).Replace("@", "")
                Select Case strEquivalent
                    Case 1
                        ' "@3QUARTER1YEARSOUTENDDATE" in 2024 gives 2025-09-30.
                        Dim thisDate As Integer = DatePart(DateInterval.Year, dtNow.AddYears(strCurrentYear))
                        Dim sd As Date = CDate(thisDate & "-01-01")
                        Dim ed As Date = CDate(thisDate & "-03-31")
                        If GlobalVars.VDMSettings.NLSDates = True Then
                            ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & ed.ToString("yyyy-MM-dd") & esc)
                            Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & ed.ToString("yyyy-MM-dd") & esc)
                        Else
                            ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & ed.ToString("d", strCulture) & esc)
                            Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & ed.ToString("d", strCulture) & esc)
                        End If
                    ' @2QUARTER0YEARSOUTENDDATE gives 2024-06-30 in 2024, the same as the YEARSAGO
                    ' end-date form with a count of 0.
                    Case 2
                        Dim thisDate As Integer = DatePart(DateInterval.Year, dtNow.AddYears(strCurrentYear))
                        Dim sd As Date = CDate(thisDate & "-04-01")
                        Dim ed As Date = CDate(thisDate & "-06-30")
                        If GlobalVars.VDMSettings.NLSDates = True Then
                            ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & ed.ToString("yyyy-MM-dd") & esc)
                            Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & ed.ToString("yyyy-MM-dd") & esc)
                        Else
                            ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & ed.ToString("d", strCulture) & esc)
                            Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & ed.ToString("d", strCulture) & esc)
                        End If
                    Case 3
                        Dim thisDate As Integer = DatePart(DateInterval.Year, dtNow.AddYears(strCurrentYear))
                        Dim sd As Date = CDate(thisDate & "-07-01")
                        Dim ed As Date = CDate(thisDate & "-09-30")
                        If GlobalVars.VDMSettings.NLSDates = True Then
                            ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & ed.ToString("yyyy-MM-dd") & esc)
                            Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & ed.ToString("yyyy-MM-dd") & esc)
                        Else
                            ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & ed.ToString("d", strCulture) & esc)
                            Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & ed.ToString("d", strCulture) & esc)
                        End If
                    ' @4QUARTER1YEARSOUTENDDATE in 2024 gives 2025-12-31.
                    Case 4
                        Dim thisDate As Integer = DatePart(DateInterval.Year, dtNow.AddYears(strCurrentYear))
                        Dim sd As Date = CDate(thisDate & "-10-01")
                        Dim ed As Date = CDate(thisDate & "-12-31")
                        If GlobalVars.VDMSettings.NLSDates = True Then
                            ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & ed.ToString("yyyy-MM-dd") & esc)
                            Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & ed.ToString("yyyy-MM-dd") & esc)
                        Else
                            ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & ed.ToString("d", strCulture) & esc)
                            Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & ed.ToString("d", strCulture) & esc)
                        End If
                    Case Else
                        ReservedSearchString = ""
                        Parameter.Value = ""
                End Select

            ' Whole-year tokens carry no quarter. This start-date form writes 1 January of the
            ' shifted year and ignores the current month and day.
            Case "@[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?YEARSAGOSTARTDATE"
                Dim strReservedWordFilterValue As String = ""
                strReservedWordFilterValue = ReservedWordFilterValueAdvQuery.ToUpper.Replace("@", "")
                strReservedWordFilterValue = strReservedWordFilterValue.Replace("YEARSAGOSTARTDATE", "")
                strReservedWordFilterValue = "-" & strReservedWordFilterValue
                ' DatePart gives the call date's calendar year as an Integer. That Integer is what
                ' lets + add the signed count numerically instead of joining the two as text.
                Dim intCurrentDate As Integer = DatePart(DateInterval.Year, dtNow)
                ' The year count is text such as "-3". Integer + String adds numerically, and +
                ' binds tighter than &, so 2024 + "-3" gives 2021 before "-01-01" is appended. The
                ' text "2021-01-01" then becomes 2021-01-01 and the end date 2021-12-31. Without
                ' the sign prefix the count would move forward, as in the YEARSOUT branches.
                Dim stDate As Date = CDate(intCurrentDate + strReservedWordFilterValue & "-01-01")
                Dim endDate As Date = CDate(intCurrentDate + strReservedWordFilterValue & "-12-31")
                If DoNotSetValue = True Then
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & stDate.ToString("yyyy-MM-dd") & esc)
                    Else
                        ' stDate comes out of CDate at midnight, so plain concatenation prints
                        ' only the culture's short date, for example 1/1/2021 under en-US.
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & stDate & esc)
                    End If
                Else
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & stDate.ToString("yyyy-MM-dd") & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & stDate.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & stDate & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & stDate & esc)
                    End If
                End If
            ' End-date counterpart. The count is signed in the same way, and 31 December of the
            ' shifted year is written.
            Case "@[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?YEARSAGOENDDATE"
                Dim strReservedWordFilterValue As String = ""
                strReservedWordFilterValue = ReservedWordFilterValueAdvQuery.ToUpper.Replace("@", "")
                strReservedWordFilterValue = strReservedWordFilterValue.Replace("YEARSAGOENDDATE", "")
                strReservedWordFilterValue = "-" & strReservedWordFilterValue
                Dim intCurrentDate As Integer = DatePart(DateInterval.Year, dtNow)
                ' Same arithmetic as the start-date branch; only endDate is written.
                ' "@1YEARSAGOENDDATE" in 2024 gives 2023-12-31.
                Dim stDate As Date = CDate(intCurrentDate + strReservedWordFilterValue & "-01-01")
                Dim endDate As Date = CDate(intCurrentDate + strReservedWordFilterValue & "-12-31")
                If DoNotSetValue = True Then
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & endDate.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & endDate & esc)
                    End If
                Else
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & endDate.ToString("yyyy-MM-dd") & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & endDate.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & endDate & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & endDate & esc)
                    End If
                End If
            ' Forward start-date form. No sign is prefixed, so the count adds years, and 1 January
            ' of the year reached is written.
            Case "@[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?YEARSOUTSTARTDATE"
                Dim strReservedWordFilterValue As String = ""
                strReservedWordFilterValue = ReservedWordFilterValueAdvQuery.ToUpper.Replace("@", "")
                strReservedWordFilterValue = strReservedWordFilterValue.Replace("YEARSOUTSTARTDATE", "")
                strReservedWordFilterValue = strReservedWordFilterValue
                Dim intCurrentDate As Integer = DatePart(DateInterval.Year, dtNow)
                ' No sign is added: 2024 + "2" is 2026, giving a start of 2026-01-01.
                Dim stDate As Date = CDate(intCurrentDate + strReservedWordFilterValue & "-01-01")
                Dim endDate As Date = CDate(intCurrentDate + strReservedWordFilterValue & "-12-31")
                If DoNotSetValue = True Then
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & stDate.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & stDate & esc)
                    End If
                Else
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & stDate.ToString("yyyy-MM-dd") & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & stDate.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & stDate & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & stDate & esc)
                    End If
                End If
            ' Forward end-date form, writing 31 December of the year reached. A count of 0 gives
            ' the end of the current year.
            Case "@[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?YEARSOUTENDDATE"
                Dim strReservedWordFilterValue As String = ""
                strReservedWordFilterValue = ReservedWordFilterValueAdvQuery.ToUpper.Replace("@", "")
                strReservedWordFilterValue = strReservedWordFilterValue.Replace("YEARSOUTENDDATE", "")
                strReservedWordFilterValue = strReservedWordFilterValue
                Dim intCurrentDate As Integer = DatePart(DateInterval.Year, dtNow)
                ' "@2YEARSOUTENDDATE" in 2024 gives 2026-12-31; only endDate is written.
                Dim stDate As Date = CDate(intCurrentDate + strReservedWordFilterValue & "-01-01")
                Dim endDate As Date = CDate(intCurrentDate + strReservedWordFilterValue & "-12-31")
                If DoNotSetValue = True Then
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & endDate.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & endDate & esc)
                    End If
                Else
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & endDate.ToString("yyyy-MM-dd") & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & endDate.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & endDate & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & endDate & esc)
                    End If
                End If
            ' Month tokens ending in STARTDATE or ENDDATE take the whole month that lies the given
            ' number of months away. This start-date form writes its first day.
            Case "@[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?MONTHSAGOSTARTDATE"
                Dim strReservedWordFilterValue As String = ""
                strReservedWordFilterValue = ReservedWordFilterValueAdvQuery.ToUpper.Replace("@", "")
                ' The count is left unsigned here. The unary minus on the next lines turns the
                ' text into a negative number of months.
                strReservedWordFilterValue = strReservedWordFilterValue.Replace("MONTHSAGOSTARTDATE", "")
                strReservedWordFilterValue = strReservedWordFilterValue
                Dim st As Date
                ' From 2024-03-15, "@2MONTHSAGOSTARTDATE" shifts to 2024-01-15 and takes the first
                ' day of that month, 2024-01-01. AddMonths clamps the day, so a month-end start
                ' date still lands in the intended month.
                st = GetFirstDayOfMonth(dtNow.AddMonths(-strReservedWordFilterValue))
                Dim en As Date = Date.Now
                ' en is taken from the same shifted date as st, so both fall in one month. For a
                ' count of 2 from 2024-03-15 it would be 2024-01-31.
                en = GetLastDayOfMonth(dtNow.AddMonths(-strReservedWordFilterValue))
                If DoNotSetValue = True Then
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & st.ToString("yyyy-MM-dd") & esc)
                    Else
                        ' GetFirstDayOfMonth keeps the time of its input, but dtNow is midnight
                        ' here, so st prints with no time in the culture's short date.
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & st & esc)
                    End If
                Else
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & st.ToString("yyyy-MM-dd") & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & st.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & st & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & st & esc)
                    End If
                End If
            ' End-date form. It parses the count and shifts the month as the start-date branch
            ' does, then writes the month's last day.
            Case "@[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?MONTHSAGOENDDATE"
                Dim strReservedWordFilterValue As String = ""
                strReservedWordFilterValue = ReservedWordFilterValueAdvQuery.ToUpper.Replace("@", "")
                strReservedWordFilterValue = strReservedWordFilterValue.Replace("MONTHSAGOENDDATE", "")
                strReservedWordFilterValue = strReservedWordFilterValue
                Dim st As Date = Date.Now
                ' Both ends are computed, but only en is written. "@2MONTHSAGOENDDATE" from
                ' 2024-03-15 gives 2024-01-31.
                st = GetFirstDayOfMonth(dtNow.AddMonths(-strReservedWordFilterValue))
                Dim en As Date
                ' GetLastDayOfMonth rebuilds the date from year and month, so en is midnight on
                ' the last day. A count of 0 gives the end of the current month.
                en = GetLastDayOfMonth(dtNow.AddMonths(-strReservedWordFilterValue))
                If DoNotSetValue = True Then
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & en.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & en & esc)
                    End If
                Else
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & en.ToString("yyyy-MM-dd") & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & en.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & en & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & en & esc)
                    End If
                End If
            ' Forward start-date form for months. The count is used as typed, so it moves ahead.
            Case "@[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?MONTHSOUTSTARTDATE"
                Dim strReservedWordFilterValue As String = ""
                strReservedWordFilterValue = ReservedWordFilterValueAdvQuery.ToUpper.Replace("@", "")
                strReservedWordFilterValue = strReservedWordFilterValue.Replace("MONTHSOUTSTARTDATE", "")
                strReservedWordFilterValue = strReservedWordFilterValue
                ' From 2024-01-31, @1MONTHSOUTSTARTDATE is clamped to 2024-02-29 by AddMonths and
                ' so still gives 2024-02-01, in the intended month.
                Dim st As Date
                ' The count is used unsigned, so it moves forward: "@1MONTHSOUTSTARTDATE" from
                ' 2024-03-15 gives 2024-04-01.
                st = GetFirstDayOfMonth(dtNow.AddMonths(strReservedWordFilterValue))
                Dim en As Date = Date.Now
                en = GetLastDayOfMonth(dtNow.AddMonths(strReservedWordFilterValue))
                If DoNotSetValue = True Then
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & st.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & st & esc)
                    End If
                Else
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & st.ToString("yyyy-MM-dd") & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & st.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & st & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & st & esc)
                    End If
                End If
            ' Forward end-date form for months. The count moves ahead, and the last day of the
            ' month reached is written. A count of 0 gives the end of the current month.
            Case "@[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?MONTHSOUTENDDATE"
                Dim strReservedWordFilterValue As String = ""
                strReservedWordFilterValue = ReservedWordFilterValueAdvQuery.ToUpper.Replace("@", "")
                strReservedWordFilterValue = strReservedWordFilterValue.Replace("MONTHSOUTENDDATE", "")
                strReservedWordFilterValue = strReservedWordFilterValue
                Dim st As Date = Date.Now
                st = GetFirstDayOfMonth(dtNow.AddMonths(strReservedWordFilterValue))
                Dim en As Date
                ' "@1MONTHSOUTENDDATE" from 2024-03-15 gives 2024-04-30.
                en = GetLastDayOfMonth(dtNow.AddMonths(strReservedWordFilterValue))
                If DoNotSetValue = True Then
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & en.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & en & esc)
                    End If
                Else
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & en.ToString("yyyy-MM-dd") & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & en.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & en & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & en & esc)
                    End If
                End If
            ' Week tokens take the Sunday-to-Saturday week that lies the given number of weeks
            ' away. This start-date form writes that week's Sunday.
            Case "@[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?WEEKSAGOSTARTDATE"
                Dim strReservedWordFilterValue As String = ""
                strReservedWordFilterValue = ReservedWordFilterValueAdvQuery.ToUpper.Replace("@", "")
                strReservedWordFilterValue = strReservedWordFilterValue.Replace("WEEKSAGOSTARTDATE", "")
                ' Very large counts fail: 200000 weeks back is about 3800 years, before year 1,
                ' and AddDays throws.
                strReservedWordFilterValue = "-" & strReservedWordFilterValue
                ' The signed count times 7 moves by whole weeks, then the week containing that day
                ' is taken, Sunday to Saturday. From Wednesday 2024-03-13, "@1WEEKSAGOSTARTDATE"
                ' goes to 2024-03-06 and gives Sunday 2024-03-03.
                Dim st As Date = GetFirstDayOfWeek(dtNow.AddDays(CDbl(strReservedWordFilterValue) * 7))
                Dim en As Date = GetLastDayOfWeek(dtNow.AddDays(CDbl(strReservedWordFilterValue) * 7))
                If DoNotSetValue = True Then
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & st.ToString("yyyy-MM-dd") & esc)
                    Else
                        ' st keeps dtNow's midnight because GetFirstDayOfWeek only subtracts whole
                        ' days, so no time is printed.
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & st & esc)
                    End If
                Else
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & st.ToString("yyyy-MM-dd") & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & st.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & st & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & st & esc)
                    End If
                End If
            ' End-date form for weeks. It applies the same signed shift and writes the Saturday of
            ' the week reached.
            Case "@[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?WEEKSAGOENDDATE"
                Dim strReservedWordFilterValue As String = ""
                strReservedWordFilterValue = ReservedWordFilterValueAdvQuery.ToUpper.Replace("@", "")
                strReservedWordFilterValue = strReservedWordFilterValue.Replace("WEEKSAGOENDDATE", "")
                ' A count of 0 gives -0, which converts to 0, so @0WEEKSAGOENDDATE gives the
                ' Saturday of the current week.
                strReservedWordFilterValue = "-" & strReservedWordFilterValue
                Dim st As Date = GetFirstDayOfWeek(dtNow.AddDays(CDbl(strReservedWordFilterValue) * 7))
                ' From Wednesday 2024-03-13, "@1WEEKSAGOENDDATE" goes to 2024-03-06 and gives
                ' Saturday 2024-03-09.
                Dim en As Date = GetLastDayOfWeek(dtNow.AddDays(CDbl(strReservedWordFilterValue) * 7))
                If DoNotSetValue = True Then
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & en.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & en & esc)
                    End If
                Else
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & en.ToString("yyyy-MM-dd") & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & en.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & en & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & en & esc)
                    End If
                End If
            ' Forward start-date form for weeks. A count of 0 gives the Sunday of the current
            ' week.
            Case "@[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?WEEKSOUTSTARTDATE"
                Dim strReservedWordFilterValue As String = ""
                strReservedWordFilterValue = ReservedWordFilterValueAdvQuery.ToUpper.Replace("@", "")
                strReservedWordFilterValue = strReservedWordFilterValue.Replace("WEEKSOUTSTARTDATE", "")
                strReservedWordFilterValue = strReservedWordFilterValue
                ' Text times 7 is computed numerically. "@2WEEKSOUTSTARTDATE" from 2024-03-13
                ' moves to 2024-03-27 and gives Sunday 2024-03-24.
                Dim st As Date = GetFirstDayOfWeek(dtNow.AddDays(strReservedWordFilterValue * 7))
                Dim en As Date = GetLastDayOfWeek(dtNow.AddDays(strReservedWordFilterValue * 7))
                If DoNotSetValue = True Then
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & st.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & st & esc)
                    End If
                Else
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & st.ToString("yyyy-MM-dd") & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & st.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & st & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & st & esc)
                    End If
                End If
            ' Forward end-date form for weeks, writing the Saturday of the week reached. A count
            ' of 0 gives this week's Saturday.
            Case "@[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?WEEKSOUTENDDATE"
                Dim strReservedWordFilterValue As String = ""
                strReservedWordFilterValue = ReservedWordFilterValueAdvQuery.ToUpper.Replace("@", "")
                strReservedWordFilterValue = strReservedWordFilterValue.Replace("WEEKSOUTENDDATE", "")
                strReservedWordFilterValue = strReservedWordFilterValue
                ' "@2WEEKSOUTENDDATE" from 2024-03-13 moves to 2024-03-27 and gives Saturday
                ' 2024-03-30.
                Dim st As Date = GetFirstDayOfWeek(dtNow.AddDays(strReservedWordFilterValue * 7))
                Dim en As Date = GetLastDayOfWeek(dtNow.AddDays(strReservedWordFilterValue * 7))
                If DoNotSetValue = True Then
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & en.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & en & esc)
                    End If
                Else
                    If GlobalVars.VDMSettings.NLSDates = True Then
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & en.ToString("yyyy-MM-dd") & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & en.ToString("yyyy-MM-dd") & esc)
                    Else
                        ReservedSearchString = ReservedSearchString.Replace(ReservedWordFilterValueAdvQuery, " " & esc & en & esc)
                        Parameter.Value = Parameter.Value.Replace(ReservedWordFilterValueAdvQuery, esc & en & esc)
                    End If
                End If
        End Select
        ' The search string comes back with every occurrence of the token replaced. Changes to
        ' Parameter are made on the object that was passed in.
        Return ReservedSearchString
    End Function

    ''' <summary>
    ''' Builds 1 January of dtDate's year from text. The string is turned into a Date using the
    ''' current culture, and "1/1/" reads the same whether the culture puts day or month first. Any
    ''' time of day is dropped.
    ''' </summary>
    Function GetFirstDayOfYear(ByVal dtDate As Date) As Date
        Dim dtReturn As Date
        dtReturn = dtDate
        ' Only the year of dtDate is kept. The month, day and time play no part in the result.
        Dim intYear As Integer = DatePart(DateInterval.Year, dtReturn)
        dtReturn = "1/1/" & CStr(intYear)
        GetFirstDayOfYear = dtReturn
    End Function

    ''' <summary>
    ''' Returns 31 December of dtDate's year, with no time of day.
    ''' </summary>
    Function GetLastDayOfYear(ByVal dtDate As Date) As Date
        Dim dtReturn As Date
        dtReturn = dtDate
        Dim intYear As Integer = DatePart(DateInterval.Year, dtReturn)
        ' A Date with month 12 and day 31 is valid for every year from 1 to 9999, so this line
        ' cannot fail for any input Date.
        dtReturn = New Date(intYear, 12, 31)
        GetLastDayOfYear = dtReturn
    End Function

    '   Purpose: Return the first date of the month that contains dtDate.
    '   Argument(s):
    '       1. dtDate as Date - The date to get the first day of the month for
    '   Returns: Date
    Function GetFirstDayOfMonth(ByVal dtDate As Date) As Date
        Dim dtReturn As Date
        ' dtReturn is a copy of the argument. Date is a value type passed ByVal, so the caller's
        ' value is never changed by the steps below.
        dtReturn = dtDate
        ' Subtracts Day - 1 days, so any time of day is kept: 2024-03-15 14:00 gives 2024-03-01
        ' 14:00. The first of a month gives itself back.
        dtReturn = dtReturn.AddDays(-(dtReturn.Day - 1))
        GetFirstDayOfMonth = dtReturn
    End Function

    '   Purpose: Return the first date of the week that contains dtDate.
    '   Argument(s):
    '       1. dtDate as Date - The date to get the first day of the week for
    '   Returns: Date
    Function GetFirstDayOfWeek(ByVal dtDate As Date) As Date
        Dim dtReturn As Date
        dtReturn = dtDate
        ' DatePart Weekday with its default first day counts Sunday as 1 through Saturday as 7, so
        ' weeks here run Sunday to Saturday whatever the culture. Wednesday 2024-03-13 is 4 and
        ' moves back 3 days to 2024-03-10. A Sunday gives itself back, with its time kept.
        Dim intWeekday As Integer = DatePart(DateInterval.Weekday, dtReturn)
        ' The step is 0 for Sunday and -6 for Saturday, so the result never leaves the input's
        ' week and never moves forward.
        dtReturn = dtReturn.AddDays(-intWeekday + 1)
        GetFirstDayOfWeek = dtReturn
    End Function

    '   Purpose: Return the last date of the month that contains dtDate.
    '   Argument(s):
    '       1. dtDate as Date - The date to get the last day of the month for
    '   Returns: Date
    Function GetLastDayOfMonth(ByVal dtDate As Date) As Date
        Dim dtReturn As Date
        Dim dtFirstOfMonth As Date
        ' Built from year and month only, so the result has no time part whatever dtDate carried.
        dtFirstOfMonth = New DateTime(dtDate.Year, dtDate.Month, 1)
        ' dtFirstOfMonth is day 1, so AddMonths(1) cannot clamp, and the next step always starts
        ' from the first of the following month.
        dtReturn = dtFirstOfMonth.AddMonths(1)
        ' The first of next month has Day 1, so this steps back exactly one day: February 2024
        ' goes 2024-02-01, then 2024-03-01, then 2024-02-29. December rolls into January of the
        ' next year and back to 31 December.
        dtReturn = dtReturn.AddDays(-dtReturn.Day)
        GetLastDayOfMonth = dtReturn
    End Function

    '   Purpose: Return the last date of the week that contains dtDate.
    '   Argument(s):
    '       1. dtDate as Date - The date to get the last day of the week for
    '   Returns: Date
    Function GetLastDayOfWeek(ByVal dtDate As Date) As Date
        Dim dtReturn As Date
        dtReturn = dtDate
        ' Uses the same weekday numbering as GetFirstDayOfWeek, so for any date the two functions
        ' bound the same seven-day week, Sunday to Saturday, and both keep the input's time of
        ' day.
        Dim intWeekday As Integer = DatePart(DateInterval.Weekday, dtReturn)
        ' Moves forward to Saturday: weekday 1 (Sunday) moves 6 days, 7 (Saturday) stays put, and
        ' Wednesday 2024-03-13 gives 2024-03-16. The time of day is kept.
        dtReturn = dtReturn.AddDays(7 - intWeekday)
        GetLastDayOfWeek = dtReturn
    End Function

#End Region 'DATE FILTER ADV QUERY FUNCTIONS 20140212
End Module
