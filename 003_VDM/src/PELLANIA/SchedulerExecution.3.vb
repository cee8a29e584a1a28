' Builds dated output file names and runs a scheduled view export, which can also write a web
' export package. CreateFileName resolves reserved words in a date expression and parses the
' result as a date. It then puts the formatted date before and/or after the name. Export runs a
' fixed chain of Replace* steps, then may call WebExportFile, which reads the shared JobFile and
' JobDetails fields. ReplaceReserved, DateReplace and CleanDate rewrite filter text. Option
' Compare Text makes every = and <> string comparison and Select Case here case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Text.RegularExpressions

Namespace PELLANIA
Partial Public Class SchedulerExecution
    ''' <summary>
    ''' Path.GetFileNameWithoutExtension of this value is the base of every web export file name.
    ''' </summary>
    Private JobFile As String
    ''' <summary>
    ''' Its ExportLocation is the root folder under which WebExportFile creates the Web subfolder.
    ''' </summary>
    Private JobDetails As ASDetails

    Public Function CreateFileName(Name As String, Location As String, DateBefore As Boolean, DateAfter As Boolean, Format As String, Ext As String, dateString As String)
        ' Returns "" when Location is Nothing, or when a date stamp is requested but Format is
        ' Nothing. A Format of "" is allowed and later falls back to yyyyMMdd-HHmm.
        If Location Is Nothing Or ((DateBefore = True Or DateAfter = True) AndAlso Format Is Nothing) Then Return ""
        Dim ConstructedLocation As String = Location

        If DateBefore = True Then

            Try

                ' An empty dateString stamps the current time. Otherwise the expression is
                ' resolved and parsed.
                If dateString <> "" Then

                    Dim KO As New PELLANIAForms.ReservedView

                    ' For each reserved-word pattern, the While loop repeats until Regex.Match
                    ' returns Match.Empty. Each pass substitutes one occurrence through
                    ' NewParameterValue.
                    For index As Integer = 0 To KO.ReservedWords.Count - 1
                        Dim m As Match = Regex.Match(dateString, KO.ReservedWords(index), RegexOptions.IgnoreCase)
                        While m IsNot Match.Empty
                            Dim m2 As Match = Regex.Match(dateString, KO.ReservedWords(index), RegexOptions.IgnoreCase)
                            If m2.Success Then
                                dateString = ProcessDataAccess.NewParameterValue(KO.ReservedWords(index), m2.Value, New ViewParameter, dateString, True)
                            End If
                            m = Regex.Match(dateString, KO.ReservedWords(index), RegexOptions.IgnoreCase)
                        End While
                    Next

                    ' Quotes are stripped and the current time of day is appended, so the parsed
                    ' value keeps today's time. CDate uses the current culture. A parse failure
                    ' jumps to the empty Catch, and Name is left without a prefix.
                    Dim tempDateString As Date = CDate(dateString.Replace("'", "") & " " & DateTime.Now.TimeOfDay.ToString)
                    If Format = "" Then
                        Format = "yyyyMMdd-HHmm"
                    End If

                    ' The formatted date is prepended, e.g. Name "Sales" becomes the stamp
                    ' followed by "Sales".
                    Name = tempDateString.ToString(Format) & Name
                Else
                    Name = DateTime.Now.ToString(If(Format = "", "yyyyMMdd-HHmm", Format)) & Name
                End If
            Catch ex As Exception

            End Try

        End If
        ' This block runs independently of DateBefore, so both flags give a stamp on each side. A
        ' Format defaulted in the first block stays defaulted here.
        If DateAfter = True Then
            Try

                If dateString <> "" Then

                    Dim KO As New PELLANIAForms.ReservedView

                    For index As Integer = 0 To KO.ReservedWords.Count - 1
                        Dim m As Match = Regex.Match(dateString, KO.ReservedWords(index), RegexOptions.IgnoreCase)
                        While m IsNot Match.Empty
                            Dim m2 As Match = Regex.Match(dateString, KO.ReservedWords(index), RegexOptions.IgnoreCase)
                            If m2.Success Then
                                dateString = ProcessDataAccess.NewParameterValue(KO.ReservedWords(index), m2.Value, New ViewParameter, dateString, True)
                            End If
                            m = Regex.Match(dateString, KO.ReservedWords(index), RegexOptions.IgnoreCase)
                        End While
                    Next

                    Dim tempDateString As Date = CDate(dateString.Replace("'", "") & " " & DateTime.Now.TimeOfDay.ToString)
                    If Format = "" Then
                        Format = "yyyyMMdd-HHmm"
                    End If

                    Name += tempDateString.ToString(Format)
                Else

                    Name += DateTime.Now.ToString(If(Format = "", "yyyyMMdd-HHmm", Format))
                End If
            Catch ex As Exception

            End Try

        End If
        ' Adds a backslash only when Location lacks one. Example: "C:\Out" and "Sales" give
        ' "C:\Out\Sales".
        If Location.EndsWith("\") Then
            ConstructedLocation += Name
        Else
            ConstructedLocation += "\" & Name
        End If

        ' Ext is appended verbatim, so callers must include the dot.
        Return ConstructedLocation & Ext
    End Function

    Private Sub WebExportFile()
        Try
            Dim FileString As String = ""
            Dim datone As DateTime = DateTime.Now
            ' The suffix is yyyyMMdd-HHmm followed by seconds. Two web exports of the same job
            ' within one second write to the same file names.
            FileString += datone.ToString("yyyyMMdd-HHmm") & "" & datone.ToString("ss")

            ' Prefers the filtered table and falls back to the full binding table when the
            ' filtered one has no rows. Copies are used because a DataTable can belong to only one
            ' DataSet and is renamed here.
            Dim ExportDataTable As DataTable = PELLANIAForms.ActiveSQLDataAccess.BindingTableFiltered.Copy
            If ExportDataTable.Rows.Count = 0 Then
                ExportDataTable = PELLANIAForms.ActiveSQLDataAccess.BindingTable.Copy
            End If
            ExportDataTable.TableName = "Data"
            Dim ReportDataTable As DataTable = PELLANIAForms.ReportTable.Copy
            ReportDataTable.TableName = "ViewTable"

            Dim Table As New DataSet
            Table.DataSetName = "Exports"
            Table.Tables.Add(ExportDataTable)
            Table.Tables.Add(ReportDataTable)
            If Not Directory.Exists(JobDetails.ExportLocation & "\Web") Then
                Dim di As DirectoryInfo = Directory.CreateDirectory(JobDetails.ExportLocation & "\Web")
            End If
            ' WriteSchema stores the column types alongside the rows, so a reader can rebuild
            ' typed tables.
            Table.WriteXml(JobDetails.ExportLocation & "\Web\" & Path.GetFileNameWithoutExtension(JobFile) & FileString & ".XML", XmlWriteMode.WriteSchema)

            ' Each Visualize entry becomes one line of the .map file. The file is reloaded as
            ' dashboard XML at 124, so those lines must together form valid dashboard XML.
            Dim myout As New StreamWriter(JobDetails.ExportLocation & "\Web\" & Path.GetFileNameWithoutExtension(JobFile) & FileString & ".map")

            For i As Integer = 0 To PELLANIAForms.FilterEditorEX.View.Visualize.Count - 1
                myout.WriteLine(PELLANIAForms.FilterEditorEX.View.Visualize(i))

            Next
            myout.Close()

            Dim PELLANIA As New DevExpress.DashboardCommon.Dashboard

            PELLANIA.LoadFromXml(JobDetails.ExportLocation & "\Web\" & Path.GetFileNameWithoutExtension(JobFile) & FileString & ".map")

            ' Walks backwards so that RemoveAt does not shift parameters that are still to be
            ' checked. Exit For stops the inner loop because index i no longer exists after a
            ' removal.
            For i As Integer = PELLANIA.Parameters.Count - 1 To 0 Step -1
                For X As Integer = 0 To PELLANIAForms.FilterEditorEX.View.Parameters.Count - 1
                    ' Normalises the view parameter name, e.g. "@Start Date" becomes "StartDate".
                    ' The same steps are repeated at 142, so removed names and re-added names line
                    ' up.
                    Dim ParName As String = PELLANIAForms.FilterEditorEX.View.Parameters(X).Name.Replace("@", "")
                    ParName = ParName.Replace(" ", "")
                    ParName = ParName.Replace("parameter:", "")
                    ParName = ParName.Replace("parameter.", "")

                    If PELLANIA.Parameters(i).Name = ParName Then
                        PELLANIA.Parameters.RemoveAt(i)
                        Exit For
                    End If
                Next
            Next
            ' Re-adds every view parameter with its current value, so the saved dashboard carries
            ' the values used for this run.
            For i As Integer = 0 To PELLANIAForms.FilterEditorEX.View.Parameters.Count - 1
                Dim TempPar As ViewParameter = PELLANIAForms.FilterEditorEX.View.Parameters(i)
                Dim DevPar As New DevExpress.DashboardCommon.DashboardParameter
                Dim ParName As String = TempPar.Name.Replace("@", "")
                ParName = ParName.Replace(" ", "")
                ParName = ParName.Replace("parameter:", "")
                ParName = ParName.Replace("parameter.", "")
                DevPar.Name = ParName
                ' A DataType not listed here still adds a parameter, but with no type or value
                ' set.
                Select Case TempPar.DataType
                    Case "DevExpress.DataAccess.UI.Expressions.FunctionCriteriaOperator"
                        DevPar.Type = GetType(System.String)
                        ' Quotes and "()" are stripped, so function-style values are stored as
                        ' plain text.
                        DevPar.Value = TempPar.Value.Replace("'", "")
                        DevPar.Value = DevPar.Value.Replace("()", "")
                    Case "System.String"
                        DevPar.Type = GetType(System.String)
                        DevPar.Value = TempPar.Value.Replace("'", "")
                        DevPar.Value = DevPar.Value.Replace("()", "")
                    Case "System.DateTime"
                        DevPar.Type = GetType(System.DateTime)
                        Try
                            ' When conversion fails, the error is logged with code 3315, and the
                            ' parameter is still added without a value.
                            Dim Ertu As Date = CDate(TempPar.Value.Replace("'", ""))
                            DevPar.Value = Ertu
                        Catch ex As Exception
                            LogEvent(MainConnectionString, JobFile, "Datatype Conversion Error: " & ex.Message, False, "", "Error", 3315, ActiveSQLDataAccess.ReturnConnection(ActiveSQLDataAccess.SelectedConnection))
                        End Try
                    Case "System.Decimal"
                        DevPar.Type = GetType(Decimal)
                        ' Decimal and Int32 values are assigned as text with the quotes removed.
                        DevPar.Value = TempPar.Value.Replace("'", "")
                    Case "System.Int32"
                        DevPar.Type = GetType(Int32)
                        DevPar.Value = TempPar.Value.Replace("'", "")
                End Select
                PELLANIA.Parameters.Add(DevPar)
            Next

            ' Overwrites the .map file written at 114. Any exception in this method is swallowed,
            ' so earlier files may remain.
            PELLANIA.SaveToXml(JobDetails.ExportLocation & "\Web\" & Path.GetFileNameWithoutExtension(JobFile) & FileString & ".map")

        Catch ex As Exception

        End Try

    End Sub

    Public Sub Export()
        ' Each Replace* step runs in this fixed order before the optional web export.
        ReplaceDateWithString()
        ReplaceReportParameter()
        ReplaceViewParameter()
        ReplaceVariables()
        ReplaceBindingParameter()
        ReplaceSubReportParameter()
        ReplaceSubReportBindingParameter()

        If FilterEditorEX.WebExport = True Then
            ' Web export runs only when the WebExport flag is set and ExportDetails(2) equals
            ' "eb9excel", compared case-insensitively. The completion event with code 6090 is
            ' logged either way.
            If ExportDetails(2) = "eb9excel" Then
                WebExportFile()
            End If
        End If
        LogEvent(MainConnectionString, FilterEditorEX.SchedulerJob.Job.JobName, "View Export Complete", False, "", "Information", 6090, ActiveSQLDataAccess.ReturnConnection(ActiveSQLDataAccess.SelectedConnection))

    End Sub
    ''' <summary>
    ''' Every match of each ReservedExecutionFiles pattern is replaced by EncryptString of the
    ''' pattern itself, not of the matched text. String.Replace swaps all copies of the matched text
    ''' at once. The result then goes through DateReplace.
    ''' </summary>
    Private Function ReplaceReserved(st As String) As String
        Dim PELLANIAReservedWord As New ReservedExecutionFiles
        For index As Integer = 0 To PELLANIAReservedWord.ReservedWords.Count - 1
            Dim m As Match = Regex.Match(st, PELLANIAReservedWord.ReservedWords(index), RegexOptions.IgnoreCase)
            While m IsNot Match.Empty
                Dim m2 As Match = Regex.Match(st, PELLANIAReservedWord.ReservedWords(index), RegexOptions.IgnoreCase)
                If m2.Success Then
                    st = st.Replace(m2.Value, EncryptString(PELLANIAReservedWord.ReservedWords(index)))
                End If
                m = Regex.Match(st, PELLANIAReservedWord.ReservedWords(index), RegexOptions.IgnoreCase)
            End While
        Next
        st = DateReplace(st)
        Return st
    End Function
    ''' <summary>
    ''' First resolves ReservedView words the same way CreateFileName does. It then turns each
    ''' cdate('year-month-day', format) call into the parsed date, formatted with the second
    ''' argument and wrapped in #...#.
    ''' </summary>
    Private Function DateReplace(Filter As String) As String
        Try
            Dim KO As New PELLANIAForms.ReservedView

            For index As Integer = 0 To KO.ReservedWords.Count - 1
                Dim m As Match = Regex.Match(Filter, KO.ReservedWords(index), RegexOptions.IgnoreCase)
                While m IsNot Match.Empty
                    Dim m2 As Match = Regex.Match(Filter, KO.ReservedWords(index), RegexOptions.IgnoreCase)
                    If m2.Success Then
                        Filter = ProcessDataAccess.NewParameterValue(KO.ReservedWords(index), m2.Value, New ViewParameter, Filter, True)

                    End If
                    m = Regex.Match(Filter, KO.ReservedWords(index), RegexOptions.IgnoreCase)
                End While
            Next
            Dim PatternN As String = "cdate\('((?:\d{4})-(?:0?[1-9]|1[012])-(?:0?[1-9]|[12][0-9]|3[01]))', ([^)]*)\)"
            Dim matchesN As MatchCollection = Regex.Matches(Filter, PatternN)
            For Each match As Match In matchesN
                Dim ConvertedDate As DateTime
                ' If TryParse fails, ConvertedDate keeps the default DateTime value, and that
                ' default value is what gets formatted.
                Dim d As Boolean = DateTime.TryParse(match.Groups(1).Value.Replace("'", ""), ConvertedDate)
                Dim lookin As String = "cdate('" & match.Groups(1).Value & "', " & match.Groups(2).Value & ")"
                Dim replaceditem As String = String.Format("#{0}#", ConvertedDate.ToString(match.Groups(2).Value))
                ' Only exact copies of the matched call are replaced, and the #...# text is passed
                ' through CleanDate first. Any exception returns Filter as far as it was
                ' processed.
                Filter = Filter.Replace(lookin, CleanDate(replaceditem))
            Next
        Catch ex As Exception

        End Try
        Return Filter
    End Function
    Private Function CleanDate(Filter As String) As String
        ' Removes year-month-day text, parentheses, asterisks and the <<Date:MM/DD/YYYY>> token.
        ' Regex.Replace removes every match.
        Dim Patternn As String = "((\d{4})-(0?[1-9]|1[012])-(0?[1-9]|[12][0-9]|3[01]))|[()*]|(<<Date:MM/DD/YYYY>>)"

        Filter = Regex.Replace(Filter, Patternn, "")
        Return Filter
    End Function

End Class
End Namespace
