' Picks a report-template parser by name, runs it over one file, a list of files or every file in
' a folder, and returns the parsed DataTables. ProcessTemplates chooses the parser from FileName
' and the input mode from m_FileSelection. In the multi-file modes the first parse supplies both
' result tables, and each later parse adds only its first table, merged into the first result
' table. GetReportList names the templates offered for each report family, and those names match
' the dispatch labels. The private helpers below infer a value's type, normalise numeric text and
' add name/type rows. Option Compare Text makes the Select Case and = string comparisons in this
' file case-insensitive.
Option Compare Text

Imports System.IO

Partial Module TemplateProcessing

    ''' <summary>
    ''' Returns every zero-based position of c in s, in ascending order, for example "a,b,,c" with
    ''' ',' gives 1, 3, 4. It returns an empty list when c is absent or s is empty.
    ''' String.IndexOf(Char) is ordinal, so this search stays case-sensitive even under Option
    ''' Compare Text.
    ''' </summary>
    Function IndexesOf(ByVal s As String, ByVal c As Char) As List(Of Integer)
        Dim result = New List(Of Integer)()
        Dim i As Integer = s.IndexOf(c)
        While (i >= 0)
            result.Add(i)
            ' Searching from i + 1 always moves forward, so adjacent matches are each found once.
            ' When i is the last index, i + 1 equals the length, which IndexOf accepts and answers
            ' with -1, ending the loop.
            i = s.IndexOf(c, i + 1)
        End While
        Return result
    End Function

    ''' <summary>
    ''' FileName picks the parser and m_FileSelection picks the input mode: "Single" uses
    ''' m_Location, "Multi" uses m_Locations and "Directory" uses m_Directory. Every other argument
    ''' goes to the chosen parser unchanged, so column lengths, header, delimiter, structure and
    ''' file-name/import-date options apply alike to each file parsed.
    ''' </summary>
    Function ProcessTemplates(ByVal FileName As String, ByVal m_MaxColLength As List(Of Integer), ByVal m_IncludeHeaders As Boolean, ByVal m_FileSelection As String, ByVal m_Location As String, ByVal m_Locations() As String, ByVal m_Directory As String _
                              , ByVal m_Delimited As Boolean, ByVal m_Delimiter As String, ByVal m_StructuredTable As DataTable, ByVal m_AddFileName As Boolean, ByVal m_addImportDate As Boolean) As List(Of DataTable)

        ' This list is returned as is when FileName or m_FileSelection matches no case, so callers
        ' get zero tables and must check Count before indexing.
        Dim Tables As New List(Of DataTable)
        ' Option Compare Text makes these Select Case matches case-insensitive, so
        ' "obdavio_clientstatement" selects the same template.
        Select Case FileName
            ' All nine template branches below share one pattern, and only the parser called
            ' differs. Keep them identical when adding a template, or the merge rules will differ
            ' by report.
            Case "OBDAVIO_AgencyPerfByClient_Short"
                ' The mode text is matched case-insensitively too, so "single" and "SINGLE" both
                ' select the single-file path.
                Select Case m_FileSelection
                    Case "Single"
                        ' Single mode returns the parser's own list without changes, so its table
                        ' count is whatever that parser produces and is not trimmed to two.
                        Tables = OBDAVIO_AgencyPerfByClient_Short(m_MaxColLength, m_IncludeHeaders, m_Location, m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)

                    Case "Multi"
                        ' These empty tables are placeholders that the first loop pass replaces.
                        ' If m_Locations has no entries the loop never runs and the result is two
                        ' empty DataTables. m_Locations must not be Nothing, since .Length is read
                        ' before the loop.
                        Dim Table1 As New DataTable
                        Dim Table2 As New DataTable

                        For LoopCount = 0 To m_Locations.Length - 1
                            If LoopCount = 0 Then
                                ' The first location supplies both tables. The parser must return
                                ' at least two tables here, or Tables(1) throws
                                ' ArgumentOutOfRangeException.
                                Tables = OBDAVIO_AgencyPerfByClient_Short(m_MaxColLength, m_IncludeHeaders, m_Locations(LoopCount), m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)
                                Table1 = Tables(0)
                                Table2 = Tables(1)
                            Else
                                ' Later locations add only their first table, and their second
                                ' table is discarded. DataTable.Merge appends rows and adds
                                ' missing columns by default, but if Table1 has a primary key,
                                ' rows with matching keys update existing rows instead. For
                                ' example, with no key, locations yielding 10, 5 and 7 rows give
                                ' Table1 22 rows, while Table2 keeps only the first location's
                                ' rows.
                                Table1.Merge(OBDAVIO_AgencyPerfByClient_Short(m_MaxColLength, m_IncludeHeaders, m_Locations(LoopCount), m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)(0))
                            End If
                        Next
                        ' A new list is built so the result holds exactly Table1 and Table2. Any
                        ' extra tables from the first parse are dropped.
                        Tables = New List(Of DataTable)
                        Tables.Add(Table1)
                        Tables.Add(Table2)
                    Case "Directory"
                        ' DirectoryInfo.GetFiles() with no pattern returns every file at the top
                        ' level only, with any extension and no subfolders, and its order is not
                        ' guaranteed. The row order of the merged Table1 and the file chosen for
                        ' Table2 can therefore vary. A missing folder throws
                        ' DirectoryNotFoundException.
                        Dim Dir As New DirectoryInfo(m_Directory)
                        Dim files() As FileInfo = Dir.GetFiles()
                        Dim Table1 As New DataTable
                        Dim Table2 As New DataTable
                        ' Counter does the same job LoopCount does in Multi mode: it marks the
                        ' first file, which supplies both tables. An empty folder leaves it at 0
                        ' and gives two empty tables.
                        Dim Counter As Integer = 0
                        For Each nextFile In files
                            If Counter = 0 Then
                                ' Each file is passed by full path, so parsing does not depend on
                                ' the current directory.
                                Tables = OBDAVIO_AgencyPerfByClient_Short(m_MaxColLength, m_IncludeHeaders, nextFile.FullName, m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)
                                Table1 = Tables(0)
                                Table2 = Tables(1)
                            Else
                                Table1.Merge(OBDAVIO_AgencyPerfByClient_Short(m_MaxColLength, m_IncludeHeaders, nextFile.FullName, m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)(0))
                            End If
                            ' The counter must advance after the first file, or every file would
                            ' overwrite Tables and only the last would be kept.
                            Counter += 1
                        Next
                        ' As in Multi mode, the result is trimmed to the merged first table plus
                        ' the first file's second table.
                        Tables = New List(Of DataTable)
                        Tables.Add(Table1)
                        Tables.Add(Table2)
                End Select
            ' Same three modes and merge rules as above, using the salesman-short parser.
            Case "OBDAVIO_AgencyPerfBySalesman_Short"
                Select Case m_FileSelection
                    Case "Single"
                        Tables = OBDAVIO_AgencyPerfBySalesman_Short(m_MaxColLength, m_IncludeHeaders, m_Location, m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)

                    Case "Multi"
                        Dim Table1 As New DataTable
                        Dim Table2 As New DataTable

                        For LoopCount = 0 To m_Locations.Length - 1
                            If LoopCount = 0 Then
                                Tables = OBDAVIO_AgencyPerfBySalesman_Short(m_MaxColLength, m_IncludeHeaders, m_Locations(LoopCount), m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)
                                Table1 = Tables(0)
                                Table2 = Tables(1)
                            Else
                                Table1.Merge(OBDAVIO_AgencyPerfBySalesman_Short(m_MaxColLength, m_IncludeHeaders, m_Locations(LoopCount), m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)(0))
                            End If
                        Next
                        Tables = New List(Of DataTable)
                        Tables.Add(Table1)
                        Tables.Add(Table2)
                    Case "Directory"
                        Dim Dir As New DirectoryInfo(m_Directory)
                        Dim files() As FileInfo = Dir.GetFiles()
                        Dim Table1 As New DataTable
                        Dim Table2 As New DataTable
                        Dim Counter As Integer = 0
                        For Each nextFile In files
                            If Counter = 0 Then
                                Tables = OBDAVIO_AgencyPerfBySalesman_Short(m_MaxColLength, m_IncludeHeaders, nextFile.FullName, m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)
                                Table1 = Tables(0)
                                Table2 = Tables(1)
                            Else
                                Table1.Merge(OBDAVIO_AgencyPerfBySalesman_Short(m_MaxColLength, m_IncludeHeaders, nextFile.FullName, m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)(0))
                            End If
                            Counter += 1
                        Next
                        Tables = New List(Of DataTable)
                        Tables.Add(Table1)
                        Tables.Add(Table2)
                End Select
           ' Same three modes and merge rules, using the BC-short parser.
           Case "OBDAVIO_AgencyPerfByBC_Short"
                Select Case m_FileSelection
                    Case "Single"
                        Tables = OBDAVIO_AgencyPerfByBC_Short(m_MaxColLength, m_IncludeHeaders, m_Location, m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)

                    Case "Multi"
                        Dim Table1 As New DataTable
                        Dim Table2 As New DataTable

                        For LoopCount = 0 To m_Locations.Length - 1
                            If LoopCount = 0 Then
                                Tables = OBDAVIO_AgencyPerfByBC_Short(m_MaxColLength, m_IncludeHeaders, m_Locations(LoopCount), m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)
                                Table1 = Tables(0)
                                Table2 = Tables(1)
                            Else
                                Table1.Merge(OBDAVIO_AgencyPerfByBC_Short(m_MaxColLength, m_IncludeHeaders, m_Locations(LoopCount), m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)(0))
                            End If
                        Next
                        Tables = New List(Of DataTable)
                        Tables.Add(Table1)
                        Tables.Add(Table2)
                    Case "Directory"
                        Dim Dir As New DirectoryInfo(m_Directory)
                        Dim files() As FileInfo = Dir.GetFiles()
                        Dim Table1 As New DataTable
                        Dim Table2 As New DataTable
                        Dim Counter As Integer = 0
                        For Each nextFile In files
                            If Counter = 0 Then
                                Tables = OBDAVIO_AgencyPerfByBC_Short(m_MaxColLength, m_IncludeHeaders, nextFile.FullName, m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)
                                Table1 = Tables(0)
                                Table2 = Tables(1)
                            Else
                                Table1.Merge(OBDAVIO_AgencyPerfByBC_Short(m_MaxColLength, m_IncludeHeaders, nextFile.FullName, m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)(0))
                            End If
                            Counter += 1
                        Next
                        Tables = New List(Of DataTable)
                        Tables.Add(Table1)
                        Tables.Add(Table2)
                End Select
            ' Same handling, using the client-statement parser for this family. Case-insensitive
            ' matching also lets lower-case names reach this branch.
            Case "OBDAVIO_ClientStatement"
                Select Case m_FileSelection
                    Case "Single"
                        Tables = OBDAVIO_ClientStatement(m_MaxColLength, m_IncludeHeaders, m_Location, m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)

                    Case "Multi"
                        Dim Table1 As New DataTable
                        Dim Table2 As New DataTable

                        For LoopCount = 0 To m_Locations.Length - 1
                            If LoopCount = 0 Then
                                Tables = OBDAVIO_ClientStatement(m_MaxColLength, m_IncludeHeaders, m_Locations(LoopCount), m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)
                                Table1 = Tables(0)
                                Table2 = Tables(1)
                            Else
                                Table1.Merge(OBDAVIO_ClientStatement(m_MaxColLength, m_IncludeHeaders, m_Locations(LoopCount), m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)(0))
                            End If
                        Next
                        Tables = New List(Of DataTable)
                        Tables.Add(Table1)
                        Tables.Add(Table2)
                    Case "Directory"
                        Dim Dir As New DirectoryInfo(m_Directory)
                        Dim files() As FileInfo = Dir.GetFiles()
                        Dim Table1 As New DataTable
                        Dim Table2 As New DataTable
                        Dim Counter As Integer = 0
                        For Each nextFile In files
                            If Counter = 0 Then
                                Tables = OBDAVIO_ClientStatement(m_MaxColLength, m_IncludeHeaders, nextFile.FullName, m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)
                                Table1 = Tables(0)
                                Table2 = Tables(1)
                            Else
                                Table1.Merge(OBDAVIO_ClientStatement(m_MaxColLength, m_IncludeHeaders, nextFile.FullName, m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)(0))
                            End If
                            Counter += 1
                        Next
                        Tables = New List(Of DataTable)
                        Tables.Add(Table1)
                        Tables.Add(Table2)
                End Select

            ' Same handling, using the stair-step-analysis parser.
            Case "OBDAVIO_StairStepAnalysis_Short"
                Select Case m_FileSelection
                    Case "Single"
                        Tables = OBDAVIO_StairStepAnalysis_Short(m_MaxColLength, m_IncludeHeaders, m_Location, m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)

                    Case "Multi"
                        Dim Table1 As New DataTable
                        Dim Table2 As New DataTable

                        For LoopCount = 0 To m_Locations.Length - 1
                            If LoopCount = 0 Then
                                Tables = OBDAVIO_StairStepAnalysis_Short(m_MaxColLength, m_IncludeHeaders, m_Locations(LoopCount), m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)
                                Table1 = Tables(0)
                                Table2 = Tables(1)
                            Else
                                Table1.Merge(OBDAVIO_StairStepAnalysis_Short(m_MaxColLength, m_IncludeHeaders, m_Locations(LoopCount), m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)(0))
                            End If
                        Next
                        Tables = New List(Of DataTable)
                        Tables.Add(Table1)
                        Tables.Add(Table2)
                    Case "Directory"
                        Dim Dir As New DirectoryInfo(m_Directory)
                        Dim files() As FileInfo = Dir.GetFiles()
                        Dim Table1 As New DataTable
                        Dim Table2 As New DataTable
                        Dim Counter As Integer = 0
                        For Each nextFile In files
                            If Counter = 0 Then
                                Tables = OBDAVIO_StairStepAnalysis_Short(m_MaxColLength, m_IncludeHeaders, nextFile.FullName, m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)
                                Table1 = Tables(0)
                                Table2 = Tables(1)
                            Else
                                Table1.Merge(OBDAVIO_StairStepAnalysis_Short(m_MaxColLength, m_IncludeHeaders, nextFile.FullName, m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)(0))
                            End If
                            Counter += 1
                        Next
                        Tables = New List(Of DataTable)
                        Tables.Add(Table1)
                        Tables.Add(Table2)
                End Select

            ' Same handling for the first of the three FACS client-statement variants.
            Case "FACS_ClientStatement"
                Select Case m_FileSelection
                    Case "Single"
                        Tables = FACS_ClientStatement(m_MaxColLength, m_IncludeHeaders, m_Location, m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)

                    Case "Multi"
                        Dim Table1 As New DataTable
                        Dim Table2 As New DataTable

                        For LoopCount = 0 To m_Locations.Length - 1
                            If LoopCount = 0 Then
                                Tables = FACS_ClientStatement(m_MaxColLength, m_IncludeHeaders, m_Locations(LoopCount), m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)
                                Table1 = Tables(0)
                                Table2 = Tables(1)
                            Else
                                Table1.Merge(FACS_ClientStatement(m_MaxColLength, m_IncludeHeaders, m_Locations(LoopCount), m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)(0))
                            End If
                        Next
                        Tables = New List(Of DataTable)
                        Tables.Add(Table1)
                        Tables.Add(Table2)
                    Case "Directory"
                        Dim Dir As New DirectoryInfo(m_Directory)
                        Dim files() As FileInfo = Dir.GetFiles()
                        Dim Table1 As New DataTable
                        Dim Table2 As New DataTable
                        Dim Counter As Integer = 0
                        For Each nextFile In files
                            If Counter = 0 Then
                                Tables = FACS_ClientStatement(m_MaxColLength, m_IncludeHeaders, nextFile.FullName, m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)
                                Table1 = Tables(0)
                                Table2 = Tables(1)
                            Else
                                Table1.Merge(FACS_ClientStatement(m_MaxColLength, m_IncludeHeaders, nextFile.FullName, m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)(0))
                            End If
                            Counter += 1
                        Next
                        Tables = New List(Of DataTable)
                        Tables.Add(Table1)
                        Tables.Add(Table2)
                End Select

            ' Same handling for the _B variant. Its label must differ from the plain name exactly,
            ' since Select Case stops at the first matching label.
            Case "FACS_ClientStatement_B"
                Select Case m_FileSelection
                    Case "Single"
                        Tables = FACS_ClientStatement_B(m_MaxColLength, m_IncludeHeaders, m_Location, m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)

                    Case "Multi"
                        Dim Table1 As New DataTable
                        Dim Table2 As New DataTable

                        For LoopCount = 0 To m_Locations.Length - 1
                            If LoopCount = 0 Then
                                Tables = FACS_ClientStatement_B(m_MaxColLength, m_IncludeHeaders, m_Locations(LoopCount), m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)
                                Table1 = Tables(0)
                                Table2 = Tables(1)
                            Else
                                Table1.Merge(FACS_ClientStatement_B(m_MaxColLength, m_IncludeHeaders, m_Locations(LoopCount), m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)(0))
                            End If
                        Next
                        Tables = New List(Of DataTable)
                        Tables.Add(Table1)
                        Tables.Add(Table2)
                    Case "Directory"
                        Dim Dir As New DirectoryInfo(m_Directory)
                        Dim files() As FileInfo = Dir.GetFiles()
                        Dim Table1 As New DataTable
                        Dim Table2 As New DataTable
                        Dim Counter As Integer = 0
                        For Each nextFile In files
                            If Counter = 0 Then
                                Tables = FACS_ClientStatement_B(m_MaxColLength, m_IncludeHeaders, nextFile.FullName, m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)
                                Table1 = Tables(0)
                                Table2 = Tables(1)
                            Else
                                Table1.Merge(FACS_ClientStatement_B(m_MaxColLength, m_IncludeHeaders, nextFile.FullName, m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)(0))
                            End If
                            Counter += 1
                        Next
                        Tables = New List(Of DataTable)
                        Tables.Add(Table1)
                        Tables.Add(Table2)
                End Select

            ' Same handling for the _C variant.
            Case "FACS_ClientStatement_C"
                Select Case m_FileSelection
                    Case "Single"
                        Tables = FACS_ClientStatement_C(m_MaxColLength, m_IncludeHeaders, m_Location, m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)

                    Case "Multi"
                        Dim Table1 As New DataTable
                        Dim Table2 As New DataTable

                        For LoopCount = 0 To m_Locations.Length - 1
                            If LoopCount = 0 Then
                                Tables = FACS_ClientStatement_C(m_MaxColLength, m_IncludeHeaders, m_Locations(LoopCount), m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)
                                Table1 = Tables(0)
                                Table2 = Tables(1)
                            Else
                                Table1.Merge(FACS_ClientStatement_C(m_MaxColLength, m_IncludeHeaders, m_Locations(LoopCount), m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)(0))
                            End If
                        Next
                        Tables = New List(Of DataTable)
                        Tables.Add(Table1)
                        Tables.Add(Table2)
                    Case "Directory"
                        Dim Dir As New DirectoryInfo(m_Directory)
                        Dim files() As FileInfo = Dir.GetFiles()
                        Dim Table1 As New DataTable
                        Dim Table2 As New DataTable
                        Dim Counter As Integer = 0
                        For Each nextFile In files
                            If Counter = 0 Then
                                Tables = FACS_ClientStatement_C(m_MaxColLength, m_IncludeHeaders, nextFile.FullName, m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)
                                Table1 = Tables(0)
                                Table2 = Tables(1)
                            Else
                                Table1.Merge(FACS_ClientStatement_C(m_MaxColLength, m_IncludeHeaders, nextFile.FullName, m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)(0))
                            End If
                            Counter += 1
                        Next
                        Tables = New List(Of DataTable)
                        Tables.Add(Table1)
                        Tables.Add(Table2)
                End Select

            ' Same handling, using the debtor-cash parser. GetReportList does not list this name,
            ' so only callers that pass it directly reach this branch.
            Case "FACS_DebtorCash"
                Select Case m_FileSelection
                    Case "Single"
                        Tables = FACS_DebtorCash(m_MaxColLength, m_IncludeHeaders, m_Location, m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)

                    Case "Multi"
                        Dim Table1 As New DataTable
                        Dim Table2 As New DataTable

                        For LoopCount = 0 To m_Locations.Length - 1
                            If LoopCount = 0 Then
                                Tables = FACS_DebtorCash(m_MaxColLength, m_IncludeHeaders, m_Locations(LoopCount), m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)
                                Table1 = Tables(0)
                                Table2 = Tables(1)
                            Else
                                Table1.Merge(FACS_DebtorCash(m_MaxColLength, m_IncludeHeaders, m_Locations(LoopCount), m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)(0))
                            End If
                        Next
                        Tables = New List(Of DataTable)
                        Tables.Add(Table1)
                        Tables.Add(Table2)
                    Case "Directory"
                        Dim Dir As New DirectoryInfo(m_Directory)
                        Dim files() As FileInfo = Dir.GetFiles()
                        Dim Table1 As New DataTable
                        Dim Table2 As New DataTable
                        Dim Counter As Integer = 0
                        For Each nextFile In files
                            If Counter = 0 Then
                                Tables = FACS_DebtorCash(m_MaxColLength, m_IncludeHeaders, nextFile.FullName, m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)
                                Table1 = Tables(0)
                                Table2 = Tables(1)
                            Else
                                Table1.Merge(FACS_DebtorCash(m_MaxColLength, m_IncludeHeaders, nextFile.FullName, m_Delimited, m_Delimiter, m_StructuredTable, m_AddFileName, m_addImportDate)(0))
                            End If
                            Counter += 1
                        Next
                        Tables = New List(Of DataTable)
                        Tables.Add(Table1)
                        Tables.Add(Table2)
                End Select
        End Select
        ' Single mode may return any number of tables from the parser, and Multi and Directory
        ' modes return exactly two.
        Return Tables
    End Function

    ''' <summary>
    ''' Returns the template names for a report family, each spelled exactly like a ProcessTemplates
    ''' case label, so any entry can be passed straight back as FileName. Family matching ignores
    ''' case, and an unknown family returns an empty list.
    ''' </summary>
    Function GetReportList(ByVal ReportType As String) As List(Of String)
        Dim Reports As New List(Of String)
        Select Case ReportType
            Case "OBDAVIO"
                Reports.Add("OBDAVIO_AgencyPerfByBC_Short")
                Reports.Add("OBDAVIO_AgencyPerfByClient_Short")
                Reports.Add("OBDAVIO_AgencyPerfBySalesman_Short")
                Reports.Add("OBDAVIO_ClientStatement")
                Reports.Add("OBDAVIO_StairStepAnalysis_Short")
            Case "FACS"
                Reports.Add("FACS_ClientStatement")
                Reports.Add("FACS_ClientStatement_B")
                Reports.Add("FACS_ClientStatement_C")
            ' CUSTOM adds no names, so it returns the same empty list as an unknown family.
            Case "CUSTOM"
        End Select
        Return Reports
    End Function

    ''' <summary>
    ''' Returns a fixed text constant, and nothing in this code reads or compares it.
    ''' </summary>
    Function GetTemplateVersion() As String
        Return "9.0.0.3"
    End Function

    ''' <summary>
    ''' Sorts a text value into "Decimal", "Date" or "String", trying them in that order, so a value
    ''' that parses as both a number and a date is reported as "Decimal". For example "12.5" gives
    ''' "Decimal" and "abc" gives "String". Both TryParse calls use the current culture, so
    ''' separators such as "1,234" are judged by the machine's settings. Empty or Nothing input
    ''' fails both checks and yields "String".
    ''' </summary>
    Private Function ReturnDatatype(ByVal Value As String) As String
        Dim ReturnType As String
        ' Any exception from parsing is caught and ignored, so the method never throws and falls
        ' through to "String".
        Try
            Dim dec As Decimal
            If Decimal.TryParse(Value, dec) Then
                ReturnType = "Decimal"
                Return ReturnType
            End If
            Dim ThisDate As Date
            If Date.TryParse(Value, ThisDate) Then
                ReturnType = "Date"
                Return ReturnType
            End If
        Catch ex As Exception

        End Try
        ReturnType = "String"
        Return ReturnType
    End Function

    ''' <summary>
    ''' Prepares numeric text for conversion. A blank value becomes "0", and under VB string
    ''' comparison Value = "" is also True for Nothing. Any minus sign is moved to the front, so a
    ''' trailing sign as in "123.45-" becomes "-123.45". Whitespace-only text is not treated as
    ''' blank and comes back unchanged.
    ''' </summary>
    Private Function ReturnNullNumeric(ByVal Value As String) As String
        If Value = "" Then
            Return "0"
        Else
            If Value.Contains("-") Then
                ' Every "-" is removed and one is put back at the front, so "1-2-" becomes "-12".
                ' A value with several dashes always ends up with a single leading minus.
                Value = "-" & Value.Replace("-", "")
            End If
            Return Value
        End If
    End Function

    ''' <summary>
    ''' Adds one row with Name in column 0 and Datatype in column 1, and returns the same table it
    ''' was given, so the call can be chained. Table must have at least two columns that accept
    ''' strings, or the row assignments throw.
    ''' </summary>
    Private Function AddRowToTable(ByVal Table As DataTable, ByVal Name As String, ByVal Datatype As String) As DataTable
        Dim row As DataRow = Table.NewRow()
        row(0) = Name
        row(1) = Datatype
        Table.Rows.Add(row)
        Return Table
    End Function
End Module
