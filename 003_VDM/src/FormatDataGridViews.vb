' Applies display formats, cell alignment and header captions to the columns of two DevExpress
' grids, the report results (details) grid and the summary grid, from text rules split on "!!".
' Field 1 of a rule is the category, field 2 the code or caption, and field 3 the grid field name.
' FormatDVGFields applies the global rules in GlobalVars.FieldFormats to both grids and then
' always calls FormatDVGFieldsViewSpecific, which applies the report's own FormattingViewSpecific
' rules the same way. Because the view-specific pass runs second, its rules overwrite global ones
' for the same column and property. The grid views are shared through
' GlobalVars.DvgReportResultsColumnView and GlobalVars.DvgSummaryView. Option Compare Text makes
' every string comparison in this module case-insensitive.
Option Compare Text

Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports System.IO

''' <summary>
''' The module keeps no state of its own; all shared state lives in GlobalVars and the VDMMain
''' grids. The grids must already have their columns when these methods run, because a view with no
''' columns makes every loop below do nothing.
''' </summary>
Module FormatDataGridViews

    ''' <summary>
    ''' Entry point for column formatting: applies the global rules to the details and summary
    ''' grids, then passes Report on unchanged to FormatDVGFieldsViewSpecific. No exception leaves
    ''' this method. Failures inside either grid loop are logged at Info level, and the other grid
    ''' is still tried. Failures outside those loops, such as creating the formats file, are
    ''' recorded with AddViewError and logged as a Warning.
    ''' </summary>
    Public Sub FormatDVGFields(ByVal Report As ViewInfo)

        ' This outer Try covers the file check and both grid passes. Its Catch is reached only by
        ' exceptions that escape the inner Try blocks, including a WriteLog call that fails inside
        ' one of their Catch blocks.
        Try

            ' Holds field 2 of the rule being tested, for example "NC2" or "D3", or the caption
            ' text for a ColumnName rule.
            Dim myString As String

            ' Nothing means no global rule list is loaded. This branch only makes sure the
            ' per-connection formats file exists and applies no formats, so the grids keep their
            ' current look until the view-specific pass. A list that exists but is empty skips
            ' both branches and applies nothing.
            If GlobalVars.FieldFormats Is Nothing Then
                ' The path is a plain concatenation, so DefaultFormatDirectory must end in a path
                ' separator. With "Formats\" and a selected connection "Main", the file checked is
                ' "Formats\Main_FORMATS". If the folder itself is missing, the writer below throws
                ' and the outer Catch records it as a formats-file error.
                If Not File.Exists(GlobalVars.VDMSettings.DefaultFormatDirectory & GlobalVars.AppConnections.SelectedConnection & "_FORMATS") Then
                    ' Opening and closing a StreamWriter creates a zero-length file. Nothing is
                    ' written to it, and this method leaves GlobalVars.FieldFormats as Nothing, so
                    ' no global rules apply on this call.
                    Dim oWrite As StreamWriter = New StreamWriter(GlobalVars.VDMSettings.DefaultFormatDirectory & GlobalVars.AppConnections.SelectedConnection & "_FORMATS")
                    ' Closing right away releases the file handle, so later code can open the new
                    ' file.
                    oWrite.Close()
                End If
            ElseIf GlobalVars.FieldFormats.Count <> 0 Then

                ' intCtr indexes the rule list. It is reset to 0 for each column, so every column
                ' is tested against every rule and the work grows as columns times rules.
                Dim intCtr As Integer
                Dim strDetails() As String
                intCtr = 0

                ' Each grid has its own Try, so an error while formatting the details grid does
                ' not stop the summary grid from being formatted with the same rules.
                Try

                    ' Captures the focused view of each grid into GlobalVars.
                    ' FormatDVGFieldsViewSpecific later reuses the details view stored here. In
                    ' this module the assignment happens only when the global list has entries, so
                    ' a missing or empty list leaves DvgReportResultsColumnView holding whatever
                    ' value it already had.
                    GlobalVars.DvgReportResultsColumnView = VDMMain.dvgReportResults.FocusedView
                    GlobalVars.DvgSummaryView = VDMMain.dvgSummary.FocusedView

                    ' Rules are applied in list order and a match does not end the scan, so when
                    ' two rules set the same property of one column, the later rule wins. For
                    ' example, every Numeric rule sets alignment to Far. An Align L rule after it
                    ' in the list moves the text back to Near, but an Align L rule before it is
                    ' overwritten.
                    For Each column As GridColumn In GlobalVars.DvgReportResultsColumnView.Columns
                        intCtr = 0
                        ' The list is not changed inside this loop, so each rule is visited
                        ' exactly once per column.
                        Do While intCtr < GlobalVars.FieldFormats.Count
                            ' Split on "!!" gives the rule's parts. A rule with fewer than four
                            ' parts makes strDetails(3) throw IndexOutOfRangeException. That jumps
                            ' to the Catch below and abandons the remaining columns of the details
                            ' grid, but the summary grid is still processed.
                            strDetails = Split(GlobalVars.FieldFormats(intCtr), "!!")
                            ' Under Option Compare Text, "amount" matches a column named "Amount",
                            ' and "currency" matches the category. A rule whose field name matches
                            ' no column never fires. VB And does not short-circuit, so both
                            ' comparisons are evaluated on every test.
                            If column.FieldName = strDetails(3) And strDetails(1) = "Currency" Then
                                myString = strDetails(2)
                                ' C0 and C2 are standard .NET currency formats that use the
                                ' current culture's symbol and separators. In en-US, 1234.56 shows
                                ' as "$1,235" under C0 and "$1,234.56" under C2. Any other
                                ' currency code leaves the column unchanged.
                                If myString = "C0" Then
                                    ' FormatType.Numeric tells the grid to treat the cell value as
                                    ' a number when applying FormatString. Far alignment
                                    ' right-aligns the cells so the digits line up.
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "C0"
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "C2" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "C2"
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                End If
                            ElseIf column.FieldName = strDetails(3) And strDetails(1) = "Numeric" Then
                                myString = strDetails(2)
                                ' N0 maps to the custom pattern "0", which rounds to a whole
                                ' number and shows no group separators, so 1234.56 shows as
                                ' "1235".
                                If myString = "N0" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "0"
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "NC" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    ' In "##,0" the comma turns on the culture's group separator,
                                    ' so 1234.56 shows as "1,235" in en-US. The leading "##" only
                                    ' allows digits, and the final "0" keeps a zero value showing
                                    ' as "0" rather than an empty cell.
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "##,0"
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "N2" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    ' "0.00" forces a digit before the point. So 0.5
                                    ' shows as "0.50" and 1234.5 shows as "1234.50".
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "0.00"
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "NC2" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    ' NC2 combines grouping with exactly two decimals. 1234.5
                                    ' shows as "1,234.50" in en-US, against "1234.50" under N2.
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "##,0.00"
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                End If
                            ElseIf column.FieldName = strDetails(3) And strDetails(1) = "Date" Then
                                myString = strDetails(2)
                                ' In these patterns "/" and ":" are replaced by the current
                                ' culture's date and time separators, and MM is a zero-padded
                                ' two-digit month. D1 gives month, day and four-digit year, and D2
                                ' gives the same with a two-digit year.
                                If myString = "D1" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "MM/dd/yyyy"
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "D2" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "MM/dd/yy"
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "D3" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    ' MMM writes the culture's abbreviated month name. D4 below
                                    ' uses MMMM for the full month name and shows only month and
                                    ' year, dropping the day.
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "MMM dd yyyy"
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "D4" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "MMMM yyyy"
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "D5" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    ' D5 and D6 have no separators and produce eight digits. D5
                                    ' puts the year first and D6 puts the month first.
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "yyyyMMdd"
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "D6" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "MMddyyyy"
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "D7" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    ' D7 adds a 12-hour time with seconds. hh runs from 01 to 12,
                                    ' and tt adds the culture's AM or PM designator.
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "MM/dd/yyyy hh:mm:ss tt"
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                End If
                            ElseIf column.FieldName = strDetails(3) And strDetails(1) = "Time" Then
                                myString = strDetails(2)
                                ' T1 uses HH, a 24-hour clock, so a time of 13:05 shows as
                                ' "13:05". T2 and T3 use hh with tt, so the same time shows as
                                ' "01:05 PM", and T3 adds seconds.
                                If myString = "T1" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "HH:mm"
                                ElseIf myString = "T2" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "hh:mm tt"
                                ElseIf myString = "T3" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "hh:mm:ss tt"
                                End If
                            ElseIf column.FieldName = strDetails(3) And strDetails(1) = "Percentage" Then
                                myString = strDetails(2)
                                ' P codes are standard .NET percent formats, which multiply the
                                ' value by 100. In en-US, 0.256 shows as "26%" under P0, "25.6%"
                                ' under P1 and "25.60%" under P2. A value already stored as 25.6
                                ' would show as "2,560.0%" under P1, so the column must hold
                                ' fractions.
                                If myString = "P0" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "P0"
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "P1" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "P1"
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "P2" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "P2"
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                End If
                            ElseIf column.FieldName = strDetails(3) And strDetails(1) = "Align" Then
                                myString = strDetails(2)
                                ' L maps to Near, M to Center and R to Far. In a left-to-right
                                ' layout, Near is the left edge.
                                If myString = "L" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Near
                                ElseIf myString = "M" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Center
                                ElseIf myString = "R" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                End If
                            ElseIf column.FieldName = strDetails(3) And strDetails(1) = "ColumnName" Then
                                ' This inner Try with an empty Catch lets a failed caption change
                                ' pass silently and the scan go on with the next rule. Exceptions
                                ' from the other categories instead reach the Catch below and end
                                ' the whole details pass.
                                Try
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).Caption = strDetails(2)
                                Catch ex As Exception
                                End Try
                            End If
                            ' Moves on to the next rule. The scan always runs to the end of the
                            ' list, even after a match, which is what lets later rules override
                            ' earlier ones.
                            intCtr += 1
                        Loop
                    Next

                Catch ex As Exception
                    ' A details-grid failure is logged at Info level only, and AddViewError is not
                    ' called for it. The summary Try below still runs with the same rule list.
                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error formatting details DVG." & ex.Message, False, "", "Info", , GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                End Try

                ' The summary view was captured from its FocusedView in the details Try. If that
                ' capture line threw, DvgSummaryView keeps its earlier value and this loop uses
                ' it.
                Try

                    ' The rule handling is the same as for the details grid. A rule naming a field
                    ' that exists in both grids formats both, and a field present in only one grid
                    ' is simply not found in the other.
                    For Each column As GridColumn In GlobalVars.DvgSummaryView.Columns
                        intCtr = 0
                        Do While intCtr < GlobalVars.FieldFormats.Count
                            strDetails = Split(GlobalVars.FieldFormats(intCtr), "!!")
                            ' The category and code table below matches the details loop exactly.
                            ' A format added or changed here must be made in all four copies in
                            ' this module, or the two grids and two passes will show the same
                            ' field differently.
                            If column.FieldName = strDetails(3) And strDetails(1) = "Currency" Then
                                myString = strDetails(2)
                                If myString = "C0" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "C0"
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "C2" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "C2"
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                End If
                            ElseIf column.FieldName = strDetails(3) And strDetails(1) = "Numeric" Then
                                myString = strDetails(2)
                                ' As in the details grid, N0 rounds to a whole number with no
                                ' grouping, so 0.4 shows as "0" and 1234.56 as "1235".
                                If myString = "N0" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "0"
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "NC" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "##,0"
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "N2" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "0.00"
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "NC2" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "##,0.00"
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                End If
                            ElseIf column.FieldName = strDetails(3) And strDetails(1) = "Date" Then
                                myString = strDetails(2)
                                ' The summary date patterns are identical to the details ones, so
                                ' a date column formatted in both grids looks the same in each.
                                If myString = "D1" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "MM/dd/yyyy"
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "D2" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "MM/dd/yy"
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "D3" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "MMM dd yyyy"
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "D4" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "MMMM yyyy"
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "D5" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "yyyyMMdd"
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "D6" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "MMddyyyy"
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "D7" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "MM/dd/yyyy hh:mm:ss tt"
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                End If
                            ElseIf column.FieldName = strDetails(3) And strDetails(1) = "Time" Then
                                myString = strDetails(2)
                                If myString = "T1" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "HH:mm"
                                ElseIf myString = "T2" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "hh:mm tt"
                                ElseIf myString = "T3" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "hh:mm:ss tt"
                                End If
                            ElseIf column.FieldName = strDetails(3) And strDetails(1) = "Percentage" Then
                                myString = strDetails(2)
                                If myString = "P0" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "P0"
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "P1" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "P1"
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "P2" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "P2"
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                End If
                            ElseIf column.FieldName = strDetails(3) And strDetails(1) = "Align" Then
                                myString = strDetails(2)
                                ' Alignment set here can be overwritten by any later format rule
                                ' for the same summary column, because every format category
                                ' except Time resets HAlignment to Far.
                                If myString = "L" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Near
                                ElseIf myString = "M" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Center
                                ElseIf myString = "R" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                End If
                            ElseIf column.FieldName = strDetails(3) And strDetails(1) = "ColumnName" Then
                                ' Caption failures in the summary grid are swallowed as well, so
                                ' one bad ColumnName rule cannot stop the summary scan.
                                Try
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).Caption = strDetails(2)
                                Catch ex As Exception
                                End Try
                            End If
                            ' As above, every rule is visited for every summary column, and later
                            ' rules override earlier ones.
                            intCtr += 1
                        Loop
                    Next

                Catch ex As Exception
                    ' Summary failures are likewise logged only at Info level. Control then leaves
                    ' the outer Try and goes on to the view-specific pass.
                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error formatting summary DVG." & ex.Message, False, "", "Info", , GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                End Try

            End If

        Catch ex As Exception
            ' Reached for errors outside the two grid loops, mainly creating the formats file, or
            ' for a logging call that fails inside one of the grid Catch blocks. The error is both
            ' recorded on the view through AddViewError and logged as a Warning.
            GlobalVars.AddViewError(ex.Message, "FormatDVGFields", "Error reading formats file")
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error reading formats file." & ex.Message, False, "", "Warning", , GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
        End Try

        ' This call sits after the Try, so view-specific rules are applied on every call, even
        ' when global formatting failed or was skipped. Running them last is what gives them
        ' precedence over global rules for the same column and property.
        FormatDVGFieldsViewSpecific(Report)

    End Sub

    ''' <summary>
    ''' Applies the report's own rules in Report.FormattingViewSpecific to the details view stored
    ''' by FormatDVGFields and to the summary grid's MainView. It uses the same rule layout and code
    ''' table as the global pass. Errors in either grid loop are recorded with AddViewError and
    ''' logged as a Warning. Anything else, such as a Nothing Report, is dropped by the empty outer
    ''' Catch.
    ''' </summary>
    Public Sub FormatDVGFieldsViewSpecific(ByVal Report As ViewInfo)

        Try

            ' AndAlso skips the count when no details view has been stored, so
            ' FormattingViewSpecific is not read at all then. The whole pass, including the
            ' summary grid, is skipped if either test fails. If Report or its list is Nothing, the
            ' exception lands in the empty outer Catch and nothing is formatted.
            If Not GlobalVars.DvgReportResultsColumnView Is Nothing AndAlso Report.FormattingViewSpecific.Count <> 0 Then

                Dim intCtr As Integer
                Dim strDetails() As String
                Dim myString As String
                intCtr = 0

                ' As in the global pass, each grid gets its own Try, so a details failure still
                ' lets the summary grid be formatted.
                Try

                    ' This loop does not re-read FocusedView. It formats the details view object
                    ' that FormatDVGFields stored in GlobalVars.
                    For Each column As GridColumn In GlobalVars.DvgReportResultsColumnView.Columns
                        intCtr = 0
                        Do While intCtr < Report.FormattingViewSpecific.Count
                            ' View-specific rules use the same layout as global ones. A rule with
                            ' fewer than four parts throws at strDetails(3) and ends this grid's
                            ' pass, which here is also reported through AddViewError.
                            strDetails = Split(Report.FormattingViewSpecific(intCtr), "!!")
                            ' Example of precedence: a global rule "x!!Numeric!!NC!!Qty" and a
                            ' view rule "x!!Numeric!!N2!!Qty" leave Qty showing "1234.50" for
                            ' 1234.5. The N2 rule wins because this pass sets FormatString last.
                            If column.FieldName = strDetails(3) And strDetails(1) = "Currency" Then
                                myString = strDetails(2)
                                If myString = "C0" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "C0"
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "C2" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "C2"
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                End If
                            ElseIf column.FieldName = strDetails(3) And strDetails(1) = "Numeric" Then
                                myString = strDetails(2)
                                ' The numeric mapping matches the global pass: N0 to "0", NC to
                                ' "##,0", N2 to "0.00" and NC2 to "##,0.00".
                                If myString = "N0" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "0"
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "NC" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "##,0"
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "N2" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "0.00"
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "NC2" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "##,0.00"
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                End If
                            ElseIf column.FieldName = strDetails(3) And strDetails(1) = "Date" Then
                                myString = strDetails(2)
                                If myString = "D1" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "MM/dd/yyyy"
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "D2" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "MM/dd/yy"
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "D3" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "MMM dd yyyy"
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "D4" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "MMMM yyyy"
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "D5" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "yyyyMMdd"
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "D6" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "MMddyyyy"
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "D7" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "MM/dd/yyyy hh:mm:ss tt"
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                End If
                            ElseIf column.FieldName = strDetails(3) And strDetails(1) = "Time" Then
                                myString = strDetails(2)
                                If myString = "T1" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "HH:mm"
                                ElseIf myString = "T2" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "hh:mm tt"
                                ElseIf myString = "T3" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "hh:mm:ss tt"
                                End If
                            ElseIf column.FieldName = strDetails(3) And strDetails(1) = "Percentage" Then
                                myString = strDetails(2)
                                If myString = "P0" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "P0"
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "P1" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "P1"
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "P2" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).DisplayFormat.FormatString = "P2"
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                End If
                            ElseIf column.FieldName = strDetails(3) And strDetails(1) = "Align" Then
                                myString = strDetails(2)
                                If myString = "L" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Near
                                ElseIf myString = "M" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Center
                                ElseIf myString = "R" Then
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                End If
                            ElseIf column.FieldName = strDetails(3) And strDetails(1) = "ColumnName" Then
                                Try
                                    GlobalVars.DvgReportResultsColumnView.Columns(column.FieldName).Caption = strDetails(2)
                                Catch ex As Exception
                                End Try

                            End If
                            ' Moves on to the next view-specific rule. All rules are visited for
                            ' each column, and later ones win.
                            intCtr += 1
                        Loop

                    Next
                Catch ex As Exception
                    ' Details failures here are reported with AddViewError and a Warning log, a
                    ' stronger record than the Info log the global pass writes. The summary Try
                    ' below still runs.
                    GlobalVars.AddViewError(ex.Message, "FormatDVGFieldsViewSpecific", "Error formatting Details")
                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error formatting Details DVG." & ex.Message, False, "", "Warning", , GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                End Try

                Try
                    ' The summary view is read from MainView here, while the global pass used
                    ' FocusedView. The result overwrites GlobalVars.DvgSummaryView, so after this
                    ' call the shared field holds the main view object.
                    GlobalVars.DvgSummaryView = VDMMain.dvgSummary.MainView

                    ' Same per-column, per-rule scan as for the details grid. Every summary column
                    ' is tested against every view-specific rule in list order.
                    For Each column As GridColumn In GlobalVars.DvgSummaryView.Columns
                        intCtr = 0
                        Do While intCtr < Report.FormattingViewSpecific.Count
                            strDetails = Split(Report.FormattingViewSpecific(intCtr), "!!")
                            ' Category and code handling matches the other three copies in this
                            ' module and must be kept in step with them.
                            If column.FieldName = strDetails(3) And strDetails(1) = "Currency" Then
                                myString = strDetails(2)
                                If myString = "C0" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "C0"
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "C2" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "C2"
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                End If
                            ElseIf column.FieldName = strDetails(3) And strDetails(1) = "Numeric" Then
                                myString = strDetails(2)
                                ' Numeric codes here give the summary grid the same patterns as
                                ' the details grid, so totals and detail rows line up in format.
                                If myString = "N0" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "0"
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "NC" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "##,0"
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "N2" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "0.00"
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "NC2" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "##,0.00"
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                End If
                            ElseIf column.FieldName = strDetails(3) And strDetails(1) = "Date" Then
                                myString = strDetails(2)
                                ' Date codes and their culture-dependent separators behave exactly
                                ' as in the details pass above.
                                If myString = "D1" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "MM/dd/yyyy"
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "D2" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "MM/dd/yy"
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "D3" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "MMM dd yyyy"
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "D4" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "MMMM yyyy"
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "D5" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "yyyyMMdd"
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "D6" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "MMddyyyy"
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "D7" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "MM/dd/yyyy hh:mm:ss tt"
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                End If
                            ElseIf column.FieldName = strDetails(3) And strDetails(1) = "Time" Then
                                myString = strDetails(2)
                                ' Time rules in the summary grid set only the format, never the
                                ' alignment.
                                If myString = "T1" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "HH:mm"
                                ElseIf myString = "T2" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "hh:mm tt"
                                ElseIf myString = "T3" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.DateTime
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "hh:mm:ss tt"
                                End If
                            ElseIf column.FieldName = strDetails(3) And strDetails(1) = "Percentage" Then
                                myString = strDetails(2)
                                If myString = "P0" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "P0"
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "P1" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "P1"
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                ElseIf myString = "P2" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatType = FormatType.Numeric
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).DisplayFormat.FormatString = "P2"
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                End If
                            ElseIf column.FieldName = strDetails(3) And strDetails(1) = "Align" Then
                                myString = strDetails(2)
                                ' An Align rule here can still be overwritten by a later
                                ' view-specific format rule for the same column, which resets
                                ' HAlignment to Far.
                                If myString = "L" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Near
                                ElseIf myString = "M" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Center
                                ElseIf myString = "R" Then
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                                End If
                            ElseIf column.FieldName = strDetails(3) And strDetails(1) = "ColumnName" Then
                                ' A failed summary caption change is ignored, and the next rule is
                                ' tested.
                                Try
                                    GlobalVars.DvgSummaryView.Columns(column.FieldName).Caption = strDetails(2)
                                Catch ex As Exception
                                End Try
                            End If
                            ' Advances through the whole view-specific list for each summary
                            ' column.
                            intCtr += 1
                        Loop

                    Next
                Catch ex As Exception
                    ' Summary failures are recorded the same way as details failures. After this
                    ' the method returns, and the caller gets no sign of the error beyond the view
                    ' error and the log entry.
                    GlobalVars.AddViewError(ex.Message, "FormatDVGFieldsViewSpecific", "Error formatting Summary")
                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error formatting Summary DVG." & ex.Message, False, "", "Warning", , GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                End Try

            End If

        Catch ex As Exception
        End Try

    End Sub


End Module
