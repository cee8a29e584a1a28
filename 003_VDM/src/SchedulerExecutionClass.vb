' Builds export file paths, writes dashboard data and layout files for web visualization, runs the
' export steps in order, and expands reserved words in command text. CreateFileName joins a
' folder, a name stamped with a date before or after it, and an extension. Export calls each
' export routine and then, for web runs, ExportWebVisualize, which writes XML data and a layout
' file and rewrites the layout's parameters from the run's view. ProcessCommandText swaps
' execution reserved words for export file names or folders through ProcessExecutionReservedWord
' and ReturnFname, then resolves date words and {date[format]} tokens. Option Compare Text makes
' string comparisons with = and Select Case ignore case here.
Option Compare Text

Imports System.IO
Imports System.Text.RegularExpressions

Partial Public Class SchedulerExecution

#Region "Fields"



#End Region

#Region "Export"

    ''' <summary>
    ''' No return type is declared, so the result is an Object holding the path string, or an empty
    ''' string when the inputs are rejected.
    ''' </summary>
    Public Function CreateFileName(ByVal Name As String, ByVal Location As String, ByVal DateBefore As Boolean, ByVal DateAfter As Boolean, ByVal Format As String, ByVal Ext As String, ByVal dateString As String)
        ' A date stamp needs a format, so a requested date with a Nothing Format returns an empty
        ' string at once, as does a Nothing Location. Past this check Format is not Nothing in
        ' either date branch.
        If (Location Is Nothing) Or ((DateBefore = True Or DateAfter = True) AndAlso Format Is Nothing) Then
            Return ""
        End If

        Dim fname As String
        ' The path starts from the folder; Name is appended only after both date branches have
        ' changed it.
        fname = Location
        If DateBefore Then
            ' Any failure here, such as date text that cannot be converted, is swallowed and Name
            ' keeps no date prefix.
            Try
                If dateString <> "" Then
                    ' Each non-ranged reserved word is a regex pattern; every match in dateString
                    ' is handed to NonRangeReservedWords, which returns the whole string with that
                    ' word resolved into date text.
                    Dim r As New GlobalVars.NonRangedReservedWords
                    Dim dt As Date
                    For i As Integer = 0 To r.ReservedWords.Count - 1
                        ' The inner loop repeats the same word until it no longer matches, so
                        ' several uses of one word are all resolved before the next word is tried.
                        Do While Regex.Match(dateString, r.ReservedWords(i), RegexOptions.IgnoreCase) IsNot Match.Empty
                            Dim oMatch As Match = Regex.Match(dateString, r.ReservedWords(i), RegexOptions.IgnoreCase)


                            If oMatch.Success = True Then

                                dateString = ReservedWords.NonRangeReservedWords(r.ReservedWords(i), oMatch.Value, New ViewParameter, dateString, True, Nothing)
                            End If

                        Loop
                    Next '--reserve word loop
                    ' The resolved text, without quotes, plus the current time of day is converted
                    ' to a Date implicitly; text that does not form a date throws and lands in the
                    ' Catch.
                    dt = dateString.Replace("'", "") & " " & DateTime.Now.TimeOfDay.ToString
                    ' The same default applies without dateString, and Format stays as passed for
                    ' the date after. Example: Name "Sales" becomes eight digits of month, day and
                    ' year, then "_Sales".
                    Name = dt.ToString(If(Format = "", "MMddyyyy_", Format)) & Name
                Else
                    ' With no dateString the current date is used instead of a resolved one.
                    Name = Date.Now.ToString(If(Format = "", "MMddyyyy_", Format)) & Name
                End If
            Catch ex As Exception

            End Try

        End If
        ' Runs after the date-before branch, so when both flags are set the name gets a stamp on
        ' each side, both from the same Format when one is given.
        If DateAfter Then
            ' As above, any failure leaves Name without a date suffix.
            Try
                If dateString <> "" Then
                    Dim r As New GlobalVars.NonRangedReservedWords
                    Dim dt As Date
                    For i As Integer = 0 To r.ReservedWords.Count - 1
                        Do While Regex.Match(dateString, r.ReservedWords(i), RegexOptions.IgnoreCase) IsNot Match.Empty
                            Dim oMatch As Match = Regex.Match(dateString, r.ReservedWords(i), RegexOptions.IgnoreCase)


                            If oMatch.Success = True Then

                                dateString = ReservedWords.NonRangeReservedWords(r.ReservedWords(i), oMatch.Value, New ViewParameter, dateString, True, Nothing)
                            End If

                        Loop
                    Next '--reserve word loop
                    ' Same conversion as the date-before branch; the time of day is added to the
                    ' resolved date text before converting.
                    dt = dateString.Replace("'", "") & " " & DateTime.Now.TimeOfDay.ToString
                    If Format = "" Then
                        ' The default for a suffix puts the underscore first, the mirror of the
                        ' prefix default. Format is a ByVal parameter, so this change stays inside
                        ' this call.
                        Format = "_MMddyyyy"
                    End If
                    ' Example: Name "Sales" with an empty Format becomes "Sales_" followed by
                    ' eight digits of month, day and year.
                    Name = Name & dt.ToString(Format)
                Else
                    Name = Name & Date.Now.ToString(If(Format = "", "_MMddyyyy", Format))
                End If
            Catch ex As Exception

            End Try

        End If
        ' Adds a backslash only when the folder lacks one, so "C:\Out" and "C:\Out\" give the same
        ' path.
        If Location.EndsWith("\") Then
            fname = fname & Name
        Else
            fname = fname & "\" & Name
        End If
        ' Example: Location "C:\Out", Name "Sales_" plus the date digits, Ext ".xlsx" gives
        ' "C:\Out\Sales_" plus the digits plus ".xlsx"; Ext must carry its own dot.
        Return fname & Ext
    End Function

    ''' <summary>
    ''' The whole routine sits in a Try with an empty Catch, so a failure at any step stops it
    ''' silently and leaves any files already written.
    ''' </summary>
    Private Sub ExportWebVisualize()
        Try
            ' Built once so the data file and the layout file share one suffix, and the layout is
            ' reloaded and saved under the same path it was written to.
            Dim dateidentifier As String = "_" & Date.Now.ToString("MMddyyyy") & "_" & Date.Now.ToString("HHmmss")
            ' Copies are taken so renaming the tables and adding them to a new DataSet leaves the
            ' shared tables untouched; an empty filtered table falls back to the full binding
            ' table.
            Dim dt As DataTable = GlobalVars.AppConnections.BindingTableFiltered.Copy
            If dt.Rows.Count = 0 Then
                dt = GlobalVars.AppConnections.BindingTable.Copy
            End If
            ' The table names Details and Summary and the DataSet name VDMData become the element
            ' names in the written XML.
            dt.TableName = "Details"
            Dim dtSummary As DataTable = GlobalVars.dtSummaryFiltered.Copy
            dtSummary.TableName = "Summary"
            Dim dsVisualize As New DataSet
            dsVisualize.DataSetName = "VDMData"
            dsVisualize.Tables.Add(dt)
            dsVisualize.Tables.Add(dtSummary)

            ' The Visualize subfolder is created on first use under the Details export location.
            If Directory.Exists(Details.ExportLocation & "\Visualize") = False Then
                Directory.CreateDirectory(Details.ExportLocation & "\Visualize")
            End If

            ' WriteSchema stores the table schema with the rows so the XML can be read back with
            ' its column types.
            dsVisualize.WriteXml(Details.ExportLocation & "\Visualize\" & System.IO.Path.GetFileNameWithoutExtension(View) & dateidentifier & ".xml", XmlWriteMode.WriteSchema)
            ' Each string in the view's Visualize collection is written as one line, so together
            ' they form the layout XML that the dashboard loads next.
            Dim sw As New StreamWriter(Details.ExportLocation & "\Visualize\Layout_" & System.IO.Path.GetFileNameWithoutExtension(View) & dateidentifier & ".xml")
            For i As Integer = 0 To GlobalVars.RunInfo.View.Visualize.Count - 1
                sw.WriteLine(GlobalVars.RunInfo.View.Visualize(i))
            Next
            sw.Close()
            ' The layout file is loaded as a DevExpress dashboard so its parameters can be
            ' replaced, then saved back over the same file.
            Dim scheduledashboard As New DevExpress.DashboardCommon.Dashboard
            scheduledashboard.LoadFromXml(Details.ExportLocation & "\Visualize\Layout_" & System.IO.Path.GetFileNameWithoutExtension(View) & dateidentifier & ".xml")
            ' Walks backwards so RemoveAt does not shift the parameters not yet visited.
            For i As Integer = scheduledashboard.Parameters.Count - 1 To 0 Step -1
                For j As Integer = 0 To GlobalVars.RunInfo.View.Parameters.Count - 1
                    ' Names are cleaned the way the new parameters are named below. Example:
                    ' "?Start Date (From)" becomes "Start_Date_From".
                    Dim name As String = GlobalVars.RunInfo.View.Parameters(j).Name.Replace("?", "")
                    name = name.Replace(" ", "_")
                    name = name.Replace("(", "")
                    name = name.Replace(")", "")
                    ' The comparison ignores case under Option Compare Text; a match removes the
                    ' old parameter so the one added below replaces it.
                    If scheduledashboard.Parameters(i).Name = name Then
                        scheduledashboard.Parameters.RemoveAt(i)
                        Exit For
                    End If
                Next

            Next

            ' Adds one dashboard parameter for each view parameter, named with the same cleaning
            ' rules.
            For i As Integer = 0 To GlobalVars.RunInfo.View.Parameters.Count - 1
                Dim p As ViewParameter = GlobalVars.RunInfo.View.Parameters(i)
                Dim NewParameter As New DevExpress.DashboardCommon.DashboardParameter
                Dim paramname As String = p.Name.Replace("?", "")
                paramname = paramname.Replace(" ", "_")
                paramname = paramname.Replace("(", "")
                paramname = paramname.Replace(")", "")
                NewParameter.Name = paramname
                ' A DataType outside the listed cases adds the parameter with only its name set.
                Select Case p.DataType
                    ' "None" is treated like "String": quotes and percent signs are stripped from
                    ' the value.
                    Case "None"
                        NewParameter.Type = GetType(String)
                        NewParameter.Value = p.Value.Replace("'", "") ' removes single quotes from the value
                        NewParameter.Value = NewParameter.Value.Replace("%", "")
                    Case "String"
                        NewParameter.Type = GetType(String)
                        NewParameter.Value = p.Value.Replace("'", "") ' removes single quotes from the value
                        NewParameter.Value = NewParameter.Value.Replace("%", "")
                    ' A value that cannot be converted to a date is logged with code 3315 and the
                    ' parameter is still added, without a value.
                    Case "DateTime"
                        NewParameter.Type = GetType(Date)
                        Try
                            Dim valueDate As Date = p.Value.Replace("'", "") ' removes single quotes from the value
                            NewParameter.Value = valueDate
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, View, "Error setting parameter value. " & ex.Message, False, "", "Error", 3315, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                        End Try
                    ' Decimal and Integer keep the quote-stripped value as text in Value, with
                    ' Type naming the number type.
                    Case "Decimal"
                        NewParameter.Type = GetType(Decimal)
                        NewParameter.Value = p.Value.Replace("'", "") ' removes single quotes from the value
                    Case "Integer"
                        NewParameter.Type = GetType(Integer)
                        NewParameter.Value = p.Value.Replace("'", "") ' removes single quotes from the value
                End Select
                scheduledashboard.Parameters.Add(NewParameter)
            Next
            ' Saving over the layout file written above leaves the layout with the replaced
            ' parameters.
            scheduledashboard.SaveToXml(Details.ExportLocation & "\Visualize\Layout_" & System.IO.Path.GetFileNameWithoutExtension(View) & dateidentifier & ".xml")


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs every export step in this fixed order, then the optional web step, then logs completion
    ''' under the job name.
    ''' </summary>
    Public Sub Export()
        ExportCombined()

        ExportDetail()
        ExportSummary()
        ExportPivot()
        ExportChart()
        ExportFinishedReport()
        ExportInsights()

        ' AndAlso means the command-line argument at index 2 is only read for web exports; its
        ' comparison to "Visualize" ignores case.
        If GlobalVars.RunInfo.WebExport = True AndAlso GlobalVars.CommandLineArgs(2) = "Visualize" Then
            ExportWebVisualize()
        End If
        ' Code 6090 marks the end of the export in the log.
        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "Export finished", False, "", "Info", 6090, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
    End Sub

#End Region

    ''' <summary>
    ''' Execution reserved words are replaced first, then date words and tokens, so dates are also
    ''' resolved inside any text the first pass put in.
    ''' </summary>
    Private Function ProcessCommandText(Text As String) As String
        Dim rw As New ReservedExecutionFiles
        For i As Integer = 0 To rw.ReservedWords.Count - 1
            ' Each reserved word is a regex pattern that ignores case; the matched text is replaced,
            ' so the loop ends whatever the case of the word in Text.
            Do While Regex.Match(Text, rw.ReservedWords(i), RegexOptions.IgnoreCase) IsNot Match.Empty
                Dim oMatch As Match = Regex.Match(Text, rw.ReservedWords(i), RegexOptions.IgnoreCase)
                If oMatch.Success = True Then
                    ' The pattern itself, not the matched text, is passed on, so each pattern must
                    ' also be the dotted key that ProcessExecutionReservedWord splits; Replace
                    ' swaps every copy of the matched text at once.
                    Text = Text.Replace(oMatch.Value, ProcessExecutionReservedWord(rw.ReservedWords(i)))
                End If
            Loop
        Next '-reserve word loop

        Text = ProcessCommandTextDates(Text)

        Return Text
    End Function

    ''' <summary>
    ''' The empty Catch returns the text as far as it was processed when an error happened, since
    ''' text is reassigned after each step.
    ''' </summary>
    Private Function ProcessCommandTextDates(text As String) As String
        Try
            ' The same non-ranged date words as in CreateFileName, resolved by
            ' NonRangeReservedWords into date text.
            Dim r As New GlobalVars.NonRangedReservedWords

            For i As Integer = 0 To r.ReservedWords.Count - 1
                ' One match is resolved before the loop; the loop then handles any further matches
                ' of the same word.
                Dim oMatch As Match = Regex.Match(text, r.ReservedWords(i), RegexOptions.IgnoreCase)


                If oMatch.Success = True Then

                    text = ReservedWords.NonRangeReservedWords(r.ReservedWords(i), oMatch.Value, New ViewParameter, text, True)
                End If
                Do While Regex.Match(text, r.ReservedWords(i), RegexOptions.IgnoreCase) IsNot Match.Empty
                    oMatch = Regex.Match(text, r.ReservedWords(i), RegexOptions.IgnoreCase)


                    If oMatch.Success = True Then

                        text = ReservedWords.NonRangeReservedWords(r.ReservedWords(i), oMatch.Value, New ViewParameter, text, True)
                    End If

                Loop
            Next '--reserve word loop
            ' Matches tokens of the form {date[format]}; both groups are lazy, so the date runs to
            ' the first "[" and the format to the first "]}".
            Dim pattern As String = "\{(.+?)\[(.+?)\]\}"
            Dim oMatches As MatchCollection = Regex.Matches(text, pattern)

            For Each match As Match In oMatches

                Dim dt As Date
                ' If the date text does not parse, the token is left as it is.
                If Not Date.TryParse(match.Groups(1).Value.Replace("'", ""), dt) Then Continue For
                ' The token is rebuilt from its groups so Replace swaps every identical token in
                ' the text.
                Dim Find As String = "{" & match.Groups(1).Value & "[" & match.Groups(2).Value & "]}"
                ' Example: a token whose date parses and whose format is "MM/dd/yyyy" yields two
                ' digits, a slash, two digits, a slash and four digits, and InvalidChars then
                ' turns each slash into "_".
                Dim Replace As String = String.Format("{0}", dt.ToString(match.Groups(2).Value))
                text = text.Replace(Find, InvalidChars(Replace))
            Next
        Catch ex As Exception

        End Try

        Return text
    End Function

    ''' <summary>
    ''' Replaces each character not allowed in Windows file names with "_". Example: "a/b:c" becomes
    ''' "a_b_c".
    ''' </summary>
    Private Function InvalidChars(text As String) As String
        Dim Pattern As String = "[\\/:*?""<>|]"
        Return Regex.Replace(text, Pattern, "_")
    End Function
    ''' <summary>
    ''' Value is a dotted key of section, format and part, such as "Details.PDF.FileName". An
    ''' unknown section or format returns an empty string. Once a section is matched, fewer than
    ''' three parts make the index lookups throw.
    ''' </summary>
    Private Function ProcessExecutionReservedWord(Value As String) As String
        Dim NewValue As String = ""
        Dim de As String = Split(Value, ".")(0)

        ' Matching ignores case under Option Compare Text, so "details.pdf.filename" resolves the
        ' same way.
        Select Case de
            ' The combined export only has an XLSX file name to offer.
            Case "CombinedExport"
                Select Case Split(Value, ".")(1)
                    Case "XLSX"
                        Dim fname As String = CombinedExport.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)

                End Select

            ' Every format case here reads that format's FName and hands the third part of the key
            ' to ReturnFname.
            Case "Details"
                Select Case Split(Value, ".")(1)
                    Case "PDF"
                        Dim fname As String = Details.PDF.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "XLSX"
                        Dim fname As String = Details.XLSX.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "XLS"
                        Dim fname As String = Details.XLS.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "HTML"

                        Dim fname As String = Details.HTML.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "MHT"

                        Dim fname As String = Details.MHT.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "RTF"

                        Dim fname As String = Details.RTF.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "DOCX"

                        Dim fname As String = Details.DOCX.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "CSV"

                        Dim fname As String = Details.CSV.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "Text"

                        Dim fname As String = Details.Text.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "Image"

                        Dim fname As String = Details.Image.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)

                End Select
            ' Same format list as Details, reading the Summary file names.
            Case "Summary"
                Select Case Split(Value, ".")(1)
                    Case "PDF"
                        Dim fname As String = Summary.PDF.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "XLSX"
                        Dim fname As String = Summary.XLSX.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "XLS"
                        Dim fname As String = Summary.XLS.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "HTML"
                        Dim fname As String = Summary.HTML.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "MHT"
                        Dim fname As String = Summary.MHT.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "RTF"
                        Dim fname As String = Summary.RTF.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "DOCX"
                        Dim fname As String = Summary.DOCX.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "CSV"
                        Dim fname As String = Summary.CSV.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "Text"
                        Dim fname As String = Summary.Text.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "Image"
                        Dim fname As String = Summary.Image.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)

                End Select
            ' Same format list, reading the Pivot file names.
            Case "Pivot"
                Select Case Split(Value, ".")(1)
                    Case "PDF"
                        Dim fname As String = Pivot.PDF.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "XLSX"
                        Dim fname As String = Pivot.XLSX.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "XLS"
                        Dim fname As String = Pivot.XLS.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "HTML"
                        Dim fname As String = Pivot.HTML.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "MHT"
                        Dim fname As String = Pivot.MHT.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "RTF"
                        Dim fname As String = Pivot.RTF.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "DOCX"
                        Dim fname As String = Pivot.DOCX.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "CSV"
                        Dim fname As String = Pivot.CSV.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "Text"
                        Dim fname As String = Pivot.Text.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "Image"
                        Dim fname As String = Pivot.Image.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)

                End Select
            ' Same format list, reading the Chart file names.
            Case "Chart"
                Select Case Split(Value, ".")(1)
                    Case "PDF"
                        Dim fname As String = Chart.PDF.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "XLSX"
                        Dim fname As String = Chart.XLSX.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "XLS"
                        Dim fname As String = Chart.XLS.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "HTML"
                        Dim fname As String = Chart.HTML.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "MHT"
                        Dim fname As String = Chart.MHT.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "RTF"
                        Dim fname As String = Chart.RTF.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "DOCX"
                        Dim fname As String = Chart.DOCX.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "CSV"
                        Dim fname As String = Chart.CSV.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "Text"
                        Dim fname As String = Chart.Text.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "Image"
                        Dim fname As String = Chart.Image.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)

                End Select
            ' Same format list, reading the Gauge file names.
            Case "Gauge"
                Select Case Split(Value, ".")(1)
                    Case "PDF"
                        Dim fname As String = Gauge.PDF.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "XLSX"
                        Dim fname As String = Gauge.XLSX.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "XLS"
                        Dim fname As String = Gauge.XLS.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "HTML"
                        Dim fname As String = Gauge.HTML.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "MHT"
                        Dim fname As String = Gauge.MHT.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "RTF"
                        Dim fname As String = Gauge.RTF.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "DOCX"
                        Dim fname As String = Gauge.DOCX.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "CSV"
                        Dim fname As String = Gauge.CSV.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "Text"
                        Dim fname As String = Gauge.Text.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "Image"
                        Dim fname As String = Gauge.Image.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                End Select
            ' The short section name FR reads the FinishedReport file names.
            Case "FR"
                Select Case Split(Value, ".")(1)
                    Case "PDF"
                        Dim fname As String = FinishedReport.PDF.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)

                    Case "XLSX"
                        Dim fname As String = FinishedReport.XLSX.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)

                    Case "XLS"
                        Dim fname As String = FinishedReport.XLS.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)

                    Case "HTML"
                        Dim fname As String = FinishedReport.HTML.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)

                    Case "MHT"
                        Dim fname As String = FinishedReport.MHT.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)

                    Case "RTF"
                        Dim fname As String = FinishedReport.RTF.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)

                    Case "DOCX"
                        Dim fname As String = FinishedReport.DOCX.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)

                    Case "CSV"
                        Dim fname As String = FinishedReport.CSV.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)

                    Case "Text"
                        Dim fname As String = FinishedReport.Text.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)
                    Case "Image"
                        Dim fname As String = FinishedReport.Image.FName
                        NewValue = ReturnFname(Split(Value, ".")(2), fname)

                End Select
        End Select
        ' Empty when no section and format pair matched.
        Return NewValue
    End Function
    ''' <summary>
    ''' Picks which part of an export file name a reserved word stands for; an unknown part gives
    ''' the full name.
    ''' </summary>
    Private Function ReturnFname(Type As String, Fname As String) As String
        Select Case Type
            Case "FullName"
                Return Fname
            ' FilePath returns Details.ExportLocation, not a folder taken from Fname, whichever
            ' section the key named.
            Case "FilePath"
                Return Details.ExportLocation
            ' Example: "C:\Out\Sales.pdf" gives "Sales.pdf".
            Case "FileName"
                Return Path.GetFileName(Fname)
            Case Else
                Return Fname
        End Select
    End Function

End Class
