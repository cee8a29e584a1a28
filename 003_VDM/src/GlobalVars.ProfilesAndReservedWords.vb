' Gathers module helpers that list saved profile, layout and database files by name, read a
' database's favorite tables, reduce field references to table names, and expand {@WORD[format]}
' placeholders in text into dates or date ranges. It also holds small holder classes for grid
' grouping, sort order, summaries and parameter operators, which carry no logic of their own.
' CheckEmailItemForFormat finds each placeholder and hands it to ProcessStringWithReservedWord,
' which picks a branch by the reserved word and builds its dates with the private first-day and
' last-day helpers for week, month and year. The listing and favorites functions all take their
' folder paths from VDMSettings. Option Compare Text makes = comparisons and Select Case on
' strings in this file ignore case, but String methods such as Contains, Replace, StartsWith and
' EndsWith are not affected by it.
Option Compare Text

Imports System.IO
Imports System.Net.Mail
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports DevExpress.Office
Imports DevExpress.XtraGrid
Imports DevExpress.XtraRichEdit.Model
Imports DevExpress.XtraReports.Parameters
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraReports.UserDesigner

Partial Module GlobalVars

#Region "Helper Functions"

    'Module helper functions

#Region "Artiva Table Replacement"

    ''' <summary>
    ''' Reduces a field reference to a table name. "dbo.Accounts||Name" gives "Accounts", the last
    ''' dotted part before "||". With the "User." prefix, every "User." is removed first and no dot
    ''' splitting is done, so "User.Accounts||Name" gives "Accounts". Without "||" the field comes
    ''' back as is, less any "User.".
    ''' </summary>
    Private Function GetArtivaTable(Field As String) As String
        ' Contains and Replace are case-sensitive whatever Option Compare says, so a lowercase
        ' "user." prefix takes the dotted branch below instead. A Nothing Field raises here, as
        ' nothing in this function catches errors.
        If Field.Contains("User.") Then
            Field = Field.Replace("User.", "")
            Dim SplitUserTable() As String
            SplitUserTable = Split(Field, "||")
            Dim tCount2 As Integer = SplitUserTable.Count
            If tCount2 > 1 Then
                ' Only the text before the first "||" is kept, and any dots in it stay, so
                ' "User.dbo.X||Y" gives "dbo.X" rather than "X".
                GetArtivaTable = SplitUserTable(0)
            Else
                GetArtivaTable = Field
            End If
        Else
            Dim SplitTable() As String
            SplitTable = Split(Field, "||")
            Dim tCount As Integer = SplitTable.Count
            If tCount > 1 Then
                Dim MaintableArray() As String
                MaintableArray = Split(SplitTable(0), ".")
                Dim MaintableCount As Integer = MaintableArray.Count
                ' The last dotted piece is taken, so "a.b.Accounts||Name" gives "Accounts"; with
                ' no dot the split yields one piece and "Accounts||Name" also gives "Accounts".
                GetArtivaTable = MaintableArray(MaintableCount - 1)
            Else
                GetArtivaTable = Field
            End If
        End If
    End Function

#End Region


#Region "EMAIL, Connection, SCHEDULER PROFILE LISTINGS"
    ''' <summary>
    ''' Uses the name without its last extension, so "Ops.v2.xml" lists as "Ops.v2". The other
    ''' listings below keep only the text before the first dot, giving "Ops".
    ''' </summary>
    Function GetEmailProfiles() As ArrayList
        Dim Files As ArrayList = New ArrayList
        Try
            ' ProfilesDirectory is joined with no separator, so it has to end with one. Any error
            ' here, including a missing folder, is swallowed and an empty list is returned.
            Dim FileDirectory As New DirectoryInfo(VDMSettings.ProfilesDirectory & "Email")
            Dim filesInCurrentFolder As FileInfo() = FileDirectory.GetFiles()
            For Each Ffile As FileInfo In filesInCurrentFolder
                Files.Add(System.IO.Path.GetFileNameWithoutExtension(Ffile.Name))
            Next
        Catch ex As Exception

        End Try
        Return Files

    End Function


    ''' <summary>
    ''' Lists the Connections folder under ProfilesDirectory, with the same separator rule and the
    ''' same silent empty result on error as GetEmailProfiles.
    ''' </summary>
    Function GetConnectionProfiles() As ArrayList
        Dim Files As ArrayList = New ArrayList
        Try
            Dim FileDirectory As New DirectoryInfo(VDMSettings.ProfilesDirectory & "Connections")
            ' GetFiles returns files only, so subfolders never appear in the list.
            Dim filesInCurrentFolder As FileInfo() = FileDirectory.GetFiles()
            For Each Ffile As FileInfo In filesInCurrentFolder
                ' Only the text before the first dot is kept, so "Prod.xml" and "Prod.old.xml"
                ' both list as "Prod" and the list can then hold the same name twice; a name with
                ' no dot lists whole.
                Dim FileArray() As String = Split(Ffile.Name, ".", -1, vbTextCompare)
                Files.Add(FileArray(0))
            Next
        Catch ex As Exception

        End Try
        Return Files
    End Function

    ''' <summary>
    ''' Lists the Scheduler_Connections folder under ProfilesDirectory by the same first-dot rule,
    ''' returning an empty list on any error.
    ''' </summary>
    Function GetSchedulerProfiles() As ArrayList
        Dim Files As ArrayList = New ArrayList
        Try
            Dim FileDirectory As New DirectoryInfo(VDMSettings.ProfilesDirectory & "Scheduler_Connections")
            Dim filesInCurrentFolder As FileInfo() = FileDirectory.GetFiles()
            For Each Ffile As FileInfo In filesInCurrentFolder
                Dim FileArray() As String = Split(Ffile.Name, ".", -1, vbTextCompare)
                Files.Add(FileArray(0))
            Next
        Catch ex As Exception

        End Try
        Return Files
    End Function

    ''' <summary>
    ''' Lists layout files from InsightsLayoutDirectory itself, with no subfolder appended, and
    ''' returns an empty list on any error.
    ''' </summary>
    Function GetInsightLayouts() As ArrayList
        Dim Files As ArrayList = New ArrayList
        Try
            Dim FileDirectory As New DirectoryInfo(VDMSettings.InsightsLayoutDirectory)
            ' The pattern limits the listing to files ending in .vdmi; other files in the folder
            ' are ignored.
            Dim filesInCurrentFolder As FileInfo() = FileDirectory.GetFiles("*.vdmi")

            For Each Ffile As FileInfo In filesInCurrentFolder
                Dim FileArray() As String = Split(Ffile.Name, ".", -1, vbTextCompare)
                Files.Add(FileArray(0))
            Next
        Catch ex As Exception

        End Try
        Return Files
    End Function

#End Region

#Region "DB FILES CODE"

    ''' <summary>
    ''' Unlike the listings above there is no Try, so a missing folder or an unset VDMSettings
    ''' raises to the caller.
    ''' </summary>
    Function GetDBFiles() As ArrayList
        Dim Files As ArrayList = New ArrayList
        Dim FileDirectory As New DirectoryInfo(VDMSettings.ProfilesDirectory & "Database Files")
        Dim filesInCurrentFolder As FileInfo() = FileDirectory.GetFiles()
        For Each Ffile As FileInfo In filesInCurrentFolder
            ' Same first-dot rule as the other listings, so "Main.2.db" lists as "Main".
            Dim FileArray() As String = Split(Ffile.Name, ".", -1, vbTextCompare)
            Files.Add(FileArray(0))
        Next
        Return Files
    End Function

#End Region

#Region "FAVORITES LOADING"

    ''' <summary>
    ''' Reads FavoriteTablesDirectory &amp; Database &amp; "_FAVORITES", one table per line with
    ''' blank lines included. A missing file gives an empty list, and the folder is created if
    ''' absent.
    ''' </summary>
    Function GetFavorites(Database As String) As ArrayList
        Dim TList As ArrayList = New ArrayList
        Try
            ' The folder is created before the file check, so a first call for any database leaves
            ' an empty folder behind even when no favorites exist.
            If Not (IO.Directory.Exists(VDMSettings.FavoriteTablesDirectory)) Then
                IO.Directory.CreateDirectory(VDMSettings.FavoriteTablesDirectory)
            End If
            ' The path is joined with no separator, so FavoriteTablesDirectory must end with one.
            ' A Nothing Database joins as empty text, giving a file named "_FAVORITES".
            If System.IO.File.Exists(VDMSettings.FavoriteTablesDirectory & Database & "_FAVORITES") = True Then
                Dim lines() As String = System.IO.File.ReadAllLines(VDMSettings.FavoriteTablesDirectory & Database & "_FAVORITES")
                For index As Integer = 0 To lines.Count - 1
                    ' Lines are copied in file order with no trimming or de-duplication.
                    TList.Add(lines(index))
                Next
            End If
        Catch ex As Exception
            ' ReadAllLines fails before anything is added, so on error the list is empty.
            WriteLog(ProcessID, "", "Error retrieving favorites. " & ex.Message, False, "GetFavorites", "Error", 6982, AppConnections.ReturnConnection(Database), Nothing)
        End Try
        Return TList
    End Function

#End Region


#Region "Finished Report Parameters"

    ''' <summary>
    ''' Loads the finished report layout named by View.FinishedReport and walks its parameters.
    ''' There is no Try here, so a load failure raises to the caller.
    ''' </summary>
    Sub GetFinishedReportParameters(View As ViewInfo)
        Dim CurrentReport As DevExpress.XtraReports.UI.XtraReport
        CurrentReport = ReportLayoutLoader.LoadReportXtraReport(View.FinishedReport)
        Dim V As Integer = 0
        ' With no parameters the loop body never runs.
        For V = 0 To CurrentReport.Parameters.Count - 1
            ' Under Option Compare Text this Description match ignores case.
            If Not CurrentReport.Parameters(V).Description = "View Level Parameter" Then
                Dim VP As New ViewParameter
                VP.Name = CurrentReport.Parameters(V).Name
                VP.Type = "FinishedReport"
            End If
        Next
    End Sub

#End Region

    Function CheckEmailItemForFormat(ItemValue As String)
        If ItemValue.Contains("}") = True Then
            Dim EmailCheck() As String
            EmailCheck = Split(ItemValue, "}")
            ' Splitting on "}" leaves each placeholder's text at the end of its piece. Pieces with
            ' no "{", such as the text after the last placeholder, are skipped.
            For x As Integer = 0 To EmailCheck.Count - 1
                If EmailCheck(x).Contains("{") = True Then
                    Dim EmailStringCell() As String
                    EmailStringCell = Split(EmailCheck(x), "{")
                    Dim ReplaceItem = "{" & EmailStringCell(1) & "}"
                    Dim EmailInnerCheck() As String
                    EmailInnerCheck = Split(EmailStringCell(1), "[")
                    Dim ReservedItem = EmailInnerCheck(0)
                    ' With no "[" part the format is empty, and the closing "]" is dropped by
                    ' Replace rather than by position.
                    Dim TFormat = If(EmailInnerCheck.Count > 1, EmailInnerCheck(1).Replace("]", ""), "")

                    ' Replace swaps every copy of the placeholder at once. A repeated placeholder
                    ' is therefore formatted once, and later copies find nothing left to replace.
                    ItemValue = ProcessStringWithReservedWord(ReservedItem, TFormat, ItemValue, ReplaceItem)
                End If
            Next
        End If

        ' A text with no "}" comes back unchanged.
        Return ItemValue
    End Function

    ''' <summary>
    ''' Declared without As, so it returns Object; each path ends by returning Value. Branches are
    ''' tested in order, and the order matters: the day-within-month words are tried before the
    ''' plain MONTHSAGO and MONTHSOUT words, and the YEARSAGO branch excludes QUARTER so that
    ''' quarter words reach their own branch further down.
    ''' </summary>
    Function ProcessStringWithReservedWord(ReservedWord As String, FormatString As String, Value As String, ReplaceValue As String)
        Try
            ' Now is read once, so both ends of a range come from the same instant.
            Dim Now = DateTime.Now
            ' Under Option Compare Text the = tests below ignore case anyway. ToUpper matters for
            ' the StartsWith, EndsWith and Replace calls, which do not follow that option.
            Dim Compare As String = ReservedWord.ToUpper
            If Compare = "@DATE" Then
                ' An empty FormatString, as when the placeholder had no [...] part, makes ToString
                ' use the general date and time pattern.
                Value = Value.Replace(ReplaceValue, Now.ToString(FormatString))
            ElseIf Compare = "@THISMONTH" Then
                ' For @THISMONTH with format "yyyy-MM-dd", a call on the 15th gives
                ' "<year>-<month>-01 to <year>-<month>-<last day>"; the time kept on the start
                ' date is hidden by that format.
                Dim DTStart As DateTime = GetFirstDayOfMonth(Now)
                Dim DTEnd As DateTime = GetLastDayOfMonth(Now)
                Dim StartString As String = DTStart.ToString(FormatString)
                Dim EndString As String = DTEnd.ToString(FormatString)
                Value = Value.Replace(ReplaceValue, StartString & " to " & EndString)
            ElseIf Compare = "@LASTMONTH" Then
                ' AddMonths(-1) on day 1 always lands on day 1 of the previous month. The end date
                ' uses only the year and month of Now.AddMonths(-1), so AddMonths clamping a 31st
                ' to a shorter month does not change it.
                Dim DTStart As DateTime = GetFirstDayOfMonth(Now).AddMonths(-1)
                Dim DTEnd As DateTime = GetLastDayOfMonth(Now.AddMonths(-1))
                Dim StartString As String = DTStart.ToString(FormatString)
                Dim EndString As String = DTEnd.ToString(FormatString)
                Value = Value.Replace(ReplaceValue, StartString & " to " & EndString)
            ElseIf Compare = "@NEXTMONTH" Then
                Dim DTStart As DateTime = GetFirstDayOfMonth(Now).AddMonths(1)
                Dim DTEnd As DateTime = GetLastDayOfMonth(Now.AddMonths(1))
                Dim StartString As String = DTStart.ToString(FormatString)
                Dim EndString As String = DTEnd.ToString(FormatString)
                Value = Value.Replace(ReplaceValue, StartString & " to " & EndString)
            ElseIf Compare = "@THISYEAR" Then
                Dim DTStart As DateTime = GetFirstDayOfYear(Now)
                Dim DTEnd As DateTime = GetLastDayOfYear(Now)
                Dim StartString As String = DTStart.ToString(FormatString)
                Dim EndString As String = DTEnd.ToString(FormatString)
                Value = Value.Replace(ReplaceValue, StartString & " to " & EndString)
            ElseIf ReservedWord.ToUpper.StartsWith("@") And ReservedWord.ToUpper.EndsWith("MONTHSAGO") And InStr(ReservedWord.ToUpper, "DAY") Then
                Dim TString() As String = Split(ReservedWord.ToUpper, "DAY")
                ' For "@5DAY2MONTHSAGO", the split on "DAY" gives "@5" and "2MONTHSAGO", so
                ' MonthCount is -2 and the day number is 5.
                Dim MonthCount As Integer = CDbl(TString(1).ToUpper.Replace("MONTHSAGO", "")) * -1
                Dim DateReturn As DateTime
                Dim NewDateTime As DateTime = DateTime.Now.AddMonths(MonthCount)
                ' The "year-month-day" text is converted to a DateTime at midnight, giving the 5th
                ' of the month two months back. A day that month lacks, such as 31 in a 30-day
                ' month, fails the conversion, so the error is logged and the placeholder stays.
                DateReturn = NewDateTime.Year & "-" & NewDateTime.Month & "-" & TString(0).Replace("@", "")
                Value = Value.Replace(ReplaceValue, DateReturn.ToString(FormatString))
            ElseIf ReservedWord.ToUpper.StartsWith("@") And ReservedWord.ToUpper.EndsWith("MONTHSOUT") And InStr(ReservedWord.ToUpper, "DAY") Then
                Dim TString() As String = Split(ReservedWord.ToUpper, "DAY")
                ' Same as the branch above but counting forward, so no minus sign is applied.
                Dim MonthCount As Integer = CInt(TString(1).ToUpper.Replace("MONTHSOUT", ""))
                Dim DateReturn As DateTime
                Dim NewDateTime As DateTime = DateTime.Now.AddMonths(MonthCount)
                DateReturn = NewDateTime.Year & "-" & NewDateTime.Month & "-" & TString(0).Replace("@", "")
                Value = Value.Replace(ReplaceValue, DateReturn.ToString(FormatString))
            ElseIf ReservedWord.ToUpper.StartsWith("@") And InStr(ReservedWord.ToUpper, "DAYSAGO") Then
                Dim TString As String = ""
                TString = ReservedWord.Replace("@", "")
                TString = TString.ToUpper.Replace("DAYSAGO", "")
                TString = "-" & TString
                ' "@7DAYSAGO" becomes "-7", so the result is exactly seven days before now, time
                ' of day included. CDbl accepts decimals, so "@1.5DAYSAGO" goes back 36 hours.
                Dim CalcDateTimeReturn = Now.AddDays(CDbl(TString))
                Value = Value.Replace(ReplaceValue, CalcDateTimeReturn.ToString(FormatString))
            ElseIf ReservedWord.ToUpper.StartsWith("@") And InStr(ReservedWord.ToUpper, "WEEKSAGO") Then
                Dim TString As String = ""
                TString = ReservedWord.Replace("@", "")
                TString = TString.ToUpper.Replace("WEEKSAGO", "")
                TString = "-" & TString
                ' "@2WEEKSAGO" moves back 14 days and then widens to the Sunday-to-Saturday week
                ' around that day.
                Dim DTStart As DateTime = GetFirstDayOfWeek(Now.AddDays(CDbl(TString) * 7))
                Dim DTEnd As DateTime = GetLastDayOfWeek(Now.AddDays(CDbl(TString) * 7))
                Dim StartString As String = DTStart.ToString(FormatString)
                Dim EndString As String = DTEnd.ToString(FormatString)
                Value = Value.Replace(ReplaceValue, StartString & " to " & EndString)
            ElseIf ReservedWord.ToUpper.StartsWith("@") And InStr(ReservedWord.ToUpper, "MONTHSAGO") Then
                Dim TString As String = ""
                TString = ReservedWord.Replace("@", "")
                TString = TString.ToUpper.Replace("MONTHSAGO", "")
                TString = "-" & TString
                ' "@3MONTHSAGO" becomes CInt("-3"), giving the first through last day of the month
                ' three months back.
                Dim DTStart As DateTime = GetFirstDayOfMonth(Now).AddMonths(CInt(TString))
                Dim DTEnd As DateTime = GetLastDayOfMonth(Now.AddMonths(CInt(TString)))
                Dim StartString As String = DTStart.ToString(FormatString)
                Dim EndString As String = DTEnd.ToString(FormatString)
                Value = Value.Replace(ReplaceValue, StartString & " to " & EndString)
            ElseIf ReservedWord.ToUpper.StartsWith("@") And InStr(ReservedWord.ToUpper, "YEARSAGO") And InStr(ReservedWord.ToUpper, "QUARTER") = 0 Then
                Dim TString As String = ""
                TString = ReservedWord.Replace("@", "")
                TString = TString.ToUpper.Replace("YEARSAGO", "")
                TString = "-" & TString
                Dim NewDate As Integer
                NewDate = DatePart(DateInterval.Year, Now)
                ' + binds before &, so the year number is computed first and then joined to
                ' "-01-01". For "@1YEARSAGO", this gives 1 January through 31 December of last
                ' year, both at midnight.
                Dim DTStart As DateTime = NewDate + CDbl(TString) & "-01-01"
                Dim DTEnd As DateTime = NewDate + CDbl(TString) & "-12-31"
                Dim StartString As String = DTStart.ToString(FormatString)
                Dim EndString As String = DTEnd.ToString(FormatString)
                Value = Value.Replace(ReplaceValue, StartString & " to " & EndString)
            ElseIf ReservedWord.ToUpper.StartsWith("@") And InStr(ReservedWord.ToUpper, "DAYSOUT") Then
                Dim TString As String = ""
                TString = ReservedWord.Replace("@", "")
                TString = TString.ToUpper.Replace("DAYSOUT", "")
                ' The leading "+" is accepted by CDbl, so "@5DAYSOUT" becomes 5 and moves five
                ' days ahead, time of day included.
                TString = "+" & TString
                Dim CalcDateTimeReturn = Now.AddDays(CDbl(TString))
                Value = Value.Replace(ReplaceValue, CalcDateTimeReturn.ToString(FormatString))
            ElseIf ReservedWord.ToUpper.StartsWith("@") And InStr(ReservedWord.ToUpper, "WEEKSOUT") Then
                Dim TString As String = ""
                TString = ReservedWord.Replace("@", "")
                TString = TString.ToUpper.Replace("WEEKSOUT", "")
                TString = TString
                ' With no sign added, "@1WEEKSOUT" moves 7 days ahead and widens to that
                ' Sunday-to-Saturday week.
                Dim DTStart As DateTime = GetFirstDayOfWeek(Now.AddDays(CDbl(TString) * 7))
                Dim DTEnd As DateTime = GetLastDayOfWeek(Now.AddDays(CDbl(TString) * 7))
                Dim StartString As String = DTStart.ToString(FormatString)
                Dim EndString As String = DTEnd.ToString(FormatString)
                Value = Value.Replace(ReplaceValue, StartString & " to " & EndString)
            ElseIf ReservedWord.ToUpper.StartsWith("@") And InStr(ReservedWord.ToUpper, "MONTHSOUT") Then
                Dim TString As String = ""
                TString = ReservedWord.Replace("@", "")
                TString = TString.ToUpper.Replace("MONTHSOUT", "")
                TString = TString
                ' "@2MONTHSOUT" gives the first through last day of the month two months ahead.
                Dim DTStart As DateTime = GetFirstDayOfMonth(Now).AddMonths(CInt(TString))
                Dim DTEnd As DateTime = GetLastDayOfMonth(Now.AddMonths(CInt(TString)))
                Dim StartString As String = DTStart.ToString(FormatString)
                Dim EndString As String = DTEnd.ToString(FormatString)
                Value = Value.Replace(ReplaceValue, StartString & " to " & EndString)
            ElseIf ReservedWord.ToUpper.StartsWith("@") And InStr(ReservedWord.ToUpper, "YEARSOUT") Then
                Dim TString As String = ""
                TString = ReservedWord.Replace("@", "")
                TString = TString.ToUpper.Replace("YEARSOUT", "")
                TString = TString
                Dim NewDate As Integer
                NewDate = DatePart(DateInterval.Year, Now)
                ' "@1YEARSOUT" gives 1 January through 31 December of next year.
                Dim DTStart As DateTime = NewDate + CDbl(TString) & "-01-01"
                Dim DTEnd As DateTime = NewDate + CDbl(TString) & "-12-31"
                Dim StartString As String = DTStart.ToString(FormatString)
                Dim EndString As String = DTEnd.ToString(FormatString)
                Value = Value.Replace(ReplaceValue, StartString & " to " & EndString)
            ElseIf InStr(ReservedWord.ToUpper, "@LASTDAYOFLASTMONTH") Then
                Dim DTEnd As DateTime = GetLastDayOfMonth(Now.AddMonths(-1))
                Dim EndString As String = DTEnd.ToString(FormatString)
                Value = Value.Replace(ReplaceValue, EndString)
            ElseIf ReservedWord.ToUpper.StartsWith("@") And InStr(ReservedWord.ToUpper, "QUARTER") And InStr(ReservedWord.ToUpper, "YEARSAGO") Then
                ' "@2QUARTER1YEARSAGO" splits into "@2" and "1YEARSAGO", so YearCount is 1 and the
                ' quarter is 2, giving 1 April through 30 June of last year. The quarter cases
                ' join the dates with & and never use FormatString, so a [...] format in the
                ' placeholder has no effect on them.
                Dim TString() As String = Split(ReservedWord.ToUpper, "QUARTER")
                Dim YearCount As Integer = CInt(TString(1).ToUpper.Replace("YEARSAGO", ""))
                ' The quarter text is compared with whole numbers through implicit conversion. A
                ' quarter outside 1 to 4 matches no case and leaves Value unchanged.
                Select Case TString(0).Replace("@", "")
                    Case 1
                        Dim NewDate As Integer
                        Dim YD As DateTime = Now.AddYears(-YearCount)
                        NewDate = DatePart(DateInterval.Year, YD)
                        Dim DTStart As DateTime = NewDate & "-01-01"
                        Dim DTEnd As DateTime = NewDate & "-03-31"
                        Value = Value.Replace(ReplaceValue, DTStart & " to " & DTEnd)
                    Case 2
                        Dim NewDate As Integer
                        Dim YD As DateTime = Now.AddYears(-YearCount)
                        NewDate = DatePart(DateInterval.Year, YD)
                        Dim DTStart As DateTime = NewDate & "-04-01"
                        Dim DTEnd As DateTime = NewDate & "-06-30"
                        Value = Value.Replace(ReplaceValue, DTStart & " to " & DTEnd)

                    Case 3
                        Dim NewDate As Integer
                        Dim YD As DateTime = Now.AddYears(-YearCount)
                        NewDate = DatePart(DateInterval.Year, YD)
                        Dim DTStart As DateTime = NewDate & "-07-01"
                        Dim DTEnd As DateTime = NewDate & "-09-30"
                        Value = Value.Replace(ReplaceValue, DTStart & " to " & DTEnd)

                    Case 4
                        Dim NewDate As Integer
                        Dim YD As DateTime = Now.AddYears(-YearCount)
                        NewDate = DatePart(DateInterval.Year, YD)
                        Dim DTStart As DateTime = NewDate & "-10-01"
                        Dim DTEnd As DateTime = NewDate & "-12-31"
                        Value = Value.Replace(ReplaceValue, DTStart & " to " & DTEnd)

                End Select
            ElseIf ReservedWord.ToUpper.StartsWith("@") And InStr(ReservedWord.ToUpper, "QUARTER") And InStr(ReservedWord.ToUpper, "YEARSOUT") Then

            ElseIf ReservedWord.ToUpper.StartsWith("@") And InStr(ReservedWord.ToUpper, "QUARTER") And InStr(ReservedWord.ToUpper, "YEARSAGOSTARTDATE") Then

            ElseIf ReservedWord.ToUpper.StartsWith("@") And InStr(ReservedWord.ToUpper, "QUARTER") And InStr(ReservedWord.ToUpper, "YEARSOUTENDDATE") Then

            End If
        Catch ex As Exception
            ' Any failure is logged and Value comes back with the failing placeholder still in it,
            ' because each branch replaces only as its last step.
            WriteLog(ProcessID, RunInfo.View.ViewName, "Reserved word error " & ex.Message, False, "", "Error", 3178, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try
        ' Value is returned unchanged when no branch matches the reserved word.
        Return Value
    End Function

    ''' <summary>
    ''' Returns midnight on 1 January of the date's year; the time of day is dropped.
    ''' </summary>
    Private Function GetFirstDayOfYear(ByVal dtDate As DateTime) As DateTime
        Dim dtFrom = dtDate
        Dim tYear As Integer = DatePart(DateInterval.Year, dtFrom)
        ' Day and month are both 1, so the day-month order used when the text is parsed does not
        ' affect the result.
        dtFrom = CDate("1/1/" & tYear)
        Return dtFrom
    End Function

    Private Function GetLastDayOfYear(ByVal dtDate As DateTime) As DateTime
        Dim dtFrom = dtDate
        Dim tYear As Integer = DatePart(DateInterval.Year, dtFrom)
        ' The time is dropped, so a @THISYEAR range ends at midnight on 31 December rather than at
        ' the end of that day.
        dtFrom = New Date(tYear, 12, 31)
        Return dtFrom
    End Function

    ''' <summary>
    ''' Keeps the input's time of day, so a month range starts at the current clock time on day 1,
    ''' while GetLastDayOfMonth returns midnight.
    ''' </summary>
    Private Function GetFirstDayOfMonth(ByVal dtDate As DateTime) As DateTime
        ' create a datetime variable set to the passed in date
        Dim dtFrom = dtDate
        ' remove all of the days in the month except the first day
        dtFrom = dtFrom.AddDays(-(dtFrom.Day - 1))
        ' return the first day of the month
        Return dtFrom
    End Function

    Private Function GetFirstDayOfWeek(ByVal dtDate As DateTime) As DateTime
        ' create a datetime variable set to the passed in date
        Dim dtFrom = dtDate
        ' DatePart counts weekdays from Sunday = 1 by default, so this steps back to Sunday and
        ' GetLastDayOfWeek steps forward to Saturday. Both keep the time of day.
        Dim WeekDayNo As Integer = DatePart(DateInterval.Weekday, dtFrom)
        ' For a Wednesday, WeekDayNo is 4 and the date moves back 3 days to Sunday; for a Sunday
        ' it is 1 and the date stays put.
        dtFrom = dtFrom.AddDays(-WeekDayNo + 1)
        Return dtFrom
    End Function

    ''' <summary>
    ''' Goes to the 1st, moves one month on, then steps back by that day's number, which is 1. For
    ''' February in a leap year, 1 March minus one day gives the 29th.
    ''' </summary>
    Private Function GetLastDayOfMonth(ByVal dtDate As DateTime) As DateTime
        ' create a datetime variable set to the first day of the passed in month
        Dim dtTo = New Date(dtDate.Year, dtDate.Month, 1)
        dtTo = dtTo.AddMonths(1)
        dtTo = dtTo.AddDays(-(dtTo.Day))
        ' now return the last day of the month
        Return dtTo
    End Function

    Private Function GetLastDayOfWeek(ByVal dtDate As DateTime) As DateTime
        Dim dtFrom = dtDate
        Dim WeekDayNo As Integer = DatePart(DateInterval.Weekday, dtFrom)
        ' For a Wednesday, 7 - 4 moves the date 3 days ahead to Saturday; for a Saturday it moves
        ' 0 days.
        dtFrom = dtFrom.AddDays(7 - WeekDayNo)
        Return dtFrom
    End Function
#End Region


#Region "Sorting/Grouping/Totals"

#Region "Sorting/Grouping Collection"

    ''' <summary>
    ''' A group column with its sort order, plus a list of further VDMGridGroup entries. Columns
    ''' starts as an empty list and is only Nothing if a caller assigns Nothing.
    ''' </summary>
    Public Class VDMGridGroupCollection
        Private m_Column As String
        ''' <summary>
        ''' Until it is assigned, SortOrder holds the enum's default zero value.
        ''' </summary>
        Private m_SortOrder As DevExpress.Data.ColumnSortOrder
        Private m_Columns As New List(Of VDMGridGroup)
        Public Property Columns As List(Of VDMGridGroup)
            Get
                Return Me.m_Columns
            End Get
            Set(value As List(Of VDMGridGroup))
                ' The setter stores the caller's list itself, not a copy, so later changes made
                ' through either reference show in both.
                Me.m_Columns = value
            End Set
        End Property
        Public Property SortOrder As DevExpress.Data.ColumnSortOrder
            Get
                Return Me.m_SortOrder
            End Get
            Set(value As DevExpress.Data.ColumnSortOrder)
                Me.m_SortOrder = value
            End Set
        End Property
        Public Property Column As String
            Get
                Return Me.m_Column
            End Get
            Set(value As String)
                Me.m_Column = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Holds one column name with its sort order, the same pair that VDMGridGroupCollection keeps
    ''' for its own column. Both start unset, with Column as Nothing.
    ''' </summary>
    Public Class VDMGridGroup
        Private m_Column As String
        Private m_SortOrder As DevExpress.Data.ColumnSortOrder
        Public Property SortOrder As DevExpress.Data.ColumnSortOrder
            Get
                Return Me.m_SortOrder
            End Get
            Set(value As DevExpress.Data.ColumnSortOrder)
                Me.m_SortOrder = value
            End Set
        End Property
        Public Property Column As String
            Get
                Return Me.m_Column
            End Get
            Set(value As String)
                Me.m_Column = value
            End Set
        End Property
    End Class
#End Region

    ''' <summary>
    ''' Pairs a Name with an operator string exposed as POperator, backed by the field m_Operator.
    ''' Both start as Nothing.
    ''' </summary>
    Public Class ParameterOperator
        Private m_Name As String

        Private m_Operator As String

        Public Property POperator() As String
            Get
                Return Me.m_Operator
            End Get
            Set(ByVal value As String)
                Me.m_Operator = value
            End Set
        End Property

        Public Property Name() As String
            Get
                Return Me.m_Name
            End Get
            Set(ByVal value As String)
                Me.m_Name = value
            End Set
        End Property
    End Class

#Region "Summary Totals"
    ''' <summary>
    ''' Holder for one column's summary setting; every property starts as Nothing.
    ''' </summary>
    Public Class VDMSummary
        Private m_Value As String

        Private m_SelectedFunction As String

        Private m_ReturnedName As String

        Private m_ColumnName As String

        ''' <summary>
        ''' ReturnedName, like the other properties, is plain text stored exactly as given, with no
        ''' check made on it.
        ''' </summary>
        Public Property ReturnedName() As String
            Get
                Return Me.m_ReturnedName
            End Get
            Set(ByVal value As String)
                Me.m_ReturnedName = value
            End Set
        End Property

        Public Property SelectedFunction() As String
            Get
                Return Me.m_SelectedFunction
            End Get
            Set(ByVal value As String)
                Me.m_SelectedFunction = value
            End Set
        End Property

        Public Property Value() As String
            Get
                Return Me.m_Value
            End Get
            Set(ByVal value As String)
                Me.m_Value = value
            End Set
        End Property

        Public Property ColumnName() As String
            Get
                Return Me.m_ColumnName
            End Get
            Set(ByVal value As String)
                Me.m_ColumnName = value
            End Set
        End Property
    End Class
#End Region
#End Region

#Region "Grouping"
    ''' <summary>
    ''' Holder for one grouping setting; every property starts as Nothing.
    ''' </summary>
    Public Class VDMGroup
        ''' <summary>
        ''' Same shape as VDMSummary, except that it has SelectedOption in place of SelectedFunction
        ''' and no ColumnName.
        ''' </summary>
        Private m_Value As String

        Private m_SelectedOption As String

        Private m_ReturnedName As String

        Public Property ReturnedName() As String
            Get
                Return Me.m_ReturnedName
            End Get
            Set(ByVal value As String)
                Me.m_ReturnedName = value
            End Set
        End Property

        Public Property SelectedOption() As String
            Get
                Return Me.m_SelectedOption
            End Get
            Set(ByVal value As String)
                Me.m_SelectedOption = value
            End Set
        End Property

        Public Property Value() As String
            Get
                Return Me.m_Value
            End Get
            Set(ByVal value As String)
                Me.m_Value = value
            End Set
        End Property
    End Class
#End Region

    Partial Public Class NonRangedReservedWords

    End Class
End Module
