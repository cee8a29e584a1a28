' Computes a SUM, COUNT or AVG over the report results grid and records it as a row in the shared
' dtSumDetail table that backs the totals grid. ProcessVDMTotals first caches both grids' main
' views in GlobalVars, then calculates into the module-level Total. It then either adds the first
' row, also restoring and perhaps selecting the totals navigation page and creating the table's
' columns, or, when rows already exist, adds a row only if none has the same column name and
' operator. Option Compare Text makes every string comparison here case-insensitive, including the
' Select Case tests and the duplicate check. Failures are swallowed by empty Catch blocks, so a
' failed request leaves the totals unchanged.
Option Compare Text

Imports DevExpress.Utils

Module VDMTotals
    ''' <summary>
    ''' This module only adds rows, which persist across calls. Its three columns (Column, Operator,
    ''' Total) are created without a type on the first total, so they default to String and numeric
    ''' totals are stored as their text.
    ''' </summary>
    Public dtSumDetail As DataTable = New DataTable("SumDetail")
    ''' <summary>
    ''' Holds the running sum, row count or average for the current request. Each branch resets it
    ''' to 0 before use, so no value carries over between calls.
    ''' </summary>
    Private Total As Decimal

    ''' <summary>
    ''' TotalType picks the operation. RequestSource "Manual" works on the results grid's focused
    ''' column and selects the totals page, while "Search" looks up the column whose FieldName
    ''' equals SelectedColumnName. In Manual mode SelectedColumnName is only the label written to
    ''' the row. Any other TotalType adds no row.
    ''' </summary>
    Public Sub ProcessVDMTotals(ByVal TotalType As String, SelectedColumnName As String, RequestSource As String)
        Try

            ' Refreshed on every call so the cached views follow the current main views of the
            ' results and totals grids.
            GlobalVars.DvgReportResultsColumnView = VDMMain.dvgReportResults.MainView
            GlobalVars.DvgTotalsView = VDMMain.dvgSumDetail.MainView

            Select Case TotalType
                Case "SUM"   'Total of all selected values in selected column

                    Dim ColumnFound As Boolean = False
                    Total = 0

                    Try

                        Select Case RequestSource
                            Case "Manual"

                                ' Columns(FocusedColumn.AbsoluteIndex) is the focused column
                                ' itself. With no focused column the access throws, and the Catch
                                ' of this branch ends the request with no row added.
                                For rowhandle As Integer = 0 To GlobalVars.DvgReportResultsColumnView.DataRowCount - 1
                                    ' Cells holding Nothing or DBNull are skipped, so blank cells
                                    ' neither break nor change the sum.
                                    If GlobalVars.DvgReportResultsColumnView.GetRowCellValue(rowhandle, GlobalVars.DvgReportResultsColumnView.Columns(GlobalVars.DvgReportResultsColumnView.FocusedColumn.AbsoluteIndex)) Is Nothing = False AndAlso
                                        GlobalVars.DvgReportResultsColumnView.GetRowCellValue(rowhandle, GlobalVars.DvgReportResultsColumnView.Columns(GlobalVars.DvgReportResultsColumnView.FocusedColumn.AbsoluteIndex)) Is DBNull.Value = False Then

                                        ' The late-bound cell value is converted to Decimal for
                                        ' the addition, e.g. cells 12.5, DBNull, 7.5 give 20. A
                                        ' non-numeric cell throws, and the request is dropped with
                                        ' no row.
                                        Total = Total + GlobalVars.DvgReportResultsColumnView.GetRowCellValue(rowhandle, GlobalVars.DvgReportResultsColumnView.Columns(GlobalVars.DvgReportResultsColumnView.FocusedColumn.AbsoluteIndex))

                                    End If
                                Next

                            Case "Search"
                                'COLUMN SEARCH
                                'Locate the column name that user wishes to summarize
                                For columncounter As Integer = 0 To GlobalVars.DvgReportResultsColumnView.Columns.Count - 1
                                    ' The match is case-insensitive under Option Compare Text. If
                                    ' no column matches, Total stays 0 and a zero total is still
                                    ' recorded.
                                    If GlobalVars.DvgReportResultsColumnView.Columns(columncounter).FieldName.ToString = SelectedColumnName Then

                                        'Column name has been found so get the total
                                        For rowhandle As Integer = 0 To GlobalVars.DvgReportResultsColumnView.DataRowCount - 1
                                            If GlobalVars.DvgReportResultsColumnView.GetRowCellValue(rowhandle, GlobalVars.DvgReportResultsColumnView.Columns(columncounter)) Is Nothing = False AndAlso
                                        GlobalVars.DvgReportResultsColumnView.GetRowCellValue(rowhandle, GlobalVars.DvgReportResultsColumnView.Columns(columncounter)) Is DBNull.Value = False Then

                                                Total = Total + GlobalVars.DvgReportResultsColumnView.GetRowCellValue(rowhandle, GlobalVars.DvgReportResultsColumnView.Columns(columncounter))

                                            End If
                                        Next

                                        ' Only the first column with this FieldName is summed.
                                        Exit For
                                    End If
                                Next

                        End Select

                        Try
                            ' Setting the flag here means SUM always takes the currency branch
                            ' below, so the stored value is Total.ToString("C") in the current
                            ' culture, e.g. 20 becomes "$20.00" under en-US. The flag also stays
                            ' set for later AVG requests.
                            GlobalVars.FormatAsCurrency = True
                        Catch ex As Exception

                        End Try


                        ' An empty totals grid marks the first total, and its row is added without
                        ' any duplicate scan. When the grid already has rows, the Else branch only
                        ' checks whether this total exists.
                        If GlobalVars.DvgTotalsView.DataRowCount = 0 Then

                            'Check to make sure the VDMMain.NavPageTotals is displayed in the NavMainFrame two before running the totals since
                            'If the user opens a report from the file menu or from searching the tabs get messed up.

                            If VDMMain.NavigationFrameMain.Pages.IndexOf(VDMMain.NavPageTotals) = -1 Then
                                ' Puts the totals page back at position 6 of the navigation frame
                                ' when it has been removed, so the grid being filled can be
                                ' reached.
                                VDMMain.NavigationFrameMain.Pages.Insert(6, VDMMain.NavPageTotals)

                            End If

                            'If the request for totals came from the user using the manual menu system then switch the selected page to the
                            'totals page before inserting totals into the grid
                            If RequestSource = "Manual" Then
                                VDMMain.NavigationFrameMain.SelectedPage = VDMMain.NavPageTotals
                            End If

                            'Initialize totals datatable
                            If dtSumDetail.Columns.Count <= 0 Then
                                ' Created only once; later calls reuse these columns.
                                dtSumDetail.Columns.Add("Column")
                                dtSumDetail.Columns.Add("Operator")
                                dtSumDetail.Columns.Add("Total")

                            End If

                            ' Column 0 holds the label, 1 the operator and 2 the value.
                            Dim dtSumDetailRow As DataRow
                            dtSumDetailRow = dtSumDetail.NewRow

                            With dtSumDetailRow
                                .Item(0) = SelectedColumnName
                                .Item(1) = "SUM"

                                If GlobalVars.FormatAsCurrency = True Then
                                    .Item(2) = Total.ToString("C")

                                Else
                                    .Item(2) = Total

                                End If


                            End With

                            dtSumDetail.Rows.Add(dtSumDetailRow)
                            dtSumDetail.AcceptChanges()

                            ' Rebinding the same table refreshes the totals grid with the new row.
                            VDMMain.dvgSumDetail.DataSource = dtSumDetail

                            ' Marks the request as handled so the add block below is skipped.
                            ColumnFound = True

                        Else
                            'Check to see if total exists
                            For Each dr As DataRow In dtSumDetail.Rows
                                ' A matching column name and operator means this total was already
                                ' recorded. The stored value is kept and the newly computed Total
                                ' is discarded, so repeating a request neither updates nor
                                ' duplicates a row. And evaluates both late-bound comparisons.
                                If (dr(0) = SelectedColumnName) And (dr(1) = "SUM") Then
                                    ColumnFound = True
                                End If
                            Next

                        End If

                        ' ColumnFound is False here only when rows existed and none matched. This
                        ' block builds the same row as the first-total path.
                        If ColumnFound = False Then
                            Dim dtSumDetailRow As DataRow
                            dtSumDetailRow = dtSumDetail.NewRow

                            With dtSumDetailRow
                                .Item(0) = SelectedColumnName
                                .Item(1) = "SUM"

                                If GlobalVars.FormatAsCurrency = True Then
                                    .Item(2) = Total.ToString("C")
                                Else
                                    .Item(2) = Total

                                End If


                            End With

                            dtSumDetail.Rows.Add(dtSumDetailRow)
                            dtSumDetail.AcceptChanges()

                            ' Rebinding shows the added row; the alignment below right-aligns the
                            ' value column.
                            VDMMain.dvgSumDetail.DataSource = dtSumDetail

                            'Format total
                            GlobalVars.DvgTotalsView.Columns(2).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far

                        End If

                        ' Reached only when no exception occurred in this branch.
                        VDMMain.tssSummary.Caption = "Totals Available"

                    Catch ex As Exception

                    End Try

                Case "COUNT" 'Number of rows in the results

                    Dim ColumnFound As Boolean = False
                    Total = 0

                    Try

                        ' Counts the data rows of the results view regardless of column, e.g. 42
                        ' rows gives 42 whatever SelectedColumnName is. The name only labels the
                        ' row.
                        Total = GlobalVars.DvgReportResultsColumnView.DataRowCount

                        If GlobalVars.DvgTotalsView.DataRowCount = 0 Then

                            'Check to make sure the VDMMain.NavPageTotals is displayed in the NavMainFrame two before running the totals since
                            'If the user opens a report from the file menu or from searching the tabs get messed up.

                            If VDMMain.NavigationFrameMain.Pages.IndexOf(VDMMain.NavPageTotals) = -1 Then
                                ' Same page restore as in the SUM path.
                                VDMMain.NavigationFrameMain.Pages.Insert(6, VDMMain.NavPageTotals)

                            End If

                            'If the request for totals came from the user using the manual menu system then switch the selected page to the
                            'totals page before inserting totals into the grid
                            If RequestSource = "Manual" Then
                                VDMMain.NavigationFrameMain.SelectedPage = VDMMain.NavPageTotals
                            End If

                            'Initialize totals datatable
                            If dtSumDetail.Columns.Count <= 0 Then
                                dtSumDetail.Columns.Add("Column")
                                dtSumDetail.Columns.Add("Operator")
                                dtSumDetail.Columns.Add("Total")

                            End If

                            Dim dtSumDetailRow As DataRow
                            dtSumDetailRow = dtSumDetail.NewRow
                            dtSumDetailRow(0) = SelectedColumnName
                            dtSumDetailRow(1) = "COUNT"
                            ' The count is stored unformatted and ignores FormatAsCurrency.
                            dtSumDetailRow(2) = Total

                            dtSumDetail.Rows.Add(dtSumDetailRow)
                            dtSumDetail.AcceptChanges()

                            VDMMain.dvgSumDetail.DataSource = dtSumDetail

                            ColumnFound = True

                        Else
                            'Check to see if total exists
                            For Each dr As DataRow In dtSumDetail.Rows
                                ' Same duplicate rule as SUM, keyed on the COUNT operator.
                                If (dr(0) = SelectedColumnName) And (dr(1) = "COUNT") Then
                                    ColumnFound = True
                                End If
                            Next

                        End If

                        If ColumnFound = False Then
                            Dim dtSumDetailRow As DataRow
                            dtSumDetailRow = dtSumDetail.NewRow

                            dtSumDetailRow(0) = SelectedColumnName
                            dtSumDetailRow(1) = "COUNT"
                            dtSumDetailRow(2) = Total

                            dtSumDetail.Rows.Add(dtSumDetailRow)
                            dtSumDetail.AcceptChanges()

                            VDMMain.dvgSumDetail.DataSource = dtSumDetail

                            'Format total
                            GlobalVars.DvgTotalsView.Columns(2).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far

                        End If

                        VDMMain.tssSummary.Caption = "Totals Available"

                    Catch ex As Exception

                    End Try

                Case "AVG"  'Average of all non-null values in selected column

                    Dim ColumnFound As Boolean = False
                    Total = 0
                    ' Counts only the non-null values added to Total; this count is the divisor
                    ' for the average.
                    Dim ValueCount As Integer = 0

                    Try

                        Select Case RequestSource
                            Case "Manual"

                                For rowhandle As Integer = 0 To GlobalVars.DvgReportResultsColumnView.DataRowCount - 1
                                    If GlobalVars.DvgReportResultsColumnView.GetRowCellValue(rowhandle, GlobalVars.DvgReportResultsColumnView.Columns(GlobalVars.DvgReportResultsColumnView.FocusedColumn.AbsoluteIndex)) Is Nothing = False AndAlso
                                        GlobalVars.DvgReportResultsColumnView.GetRowCellValue(rowhandle, GlobalVars.DvgReportResultsColumnView.Columns(GlobalVars.DvgReportResultsColumnView.FocusedColumn.AbsoluteIndex)) Is DBNull.Value = False Then

                                        Total = Total + GlobalVars.DvgReportResultsColumnView.GetRowCellValue(rowhandle, GlobalVars.DvgReportResultsColumnView.Columns(GlobalVars.DvgReportResultsColumnView.FocusedColumn.AbsoluteIndex))
                                        ' Incremented only for cells that were actually added, so
                                        ' blanks lower neither the sum nor the divisor.
                                        ValueCount += 1

                                    End If
                                Next

                                ' The divisor is the count of non-null values, so 30 over 3 values gives 10.
                                ' With none, Decimal division by zero throws and the catch
                                ' drops the request.
                                Total = (Total / ValueCount)

                            Case "Search"

                                ' The column is located by FieldName, as for SUM.
                                For columncounter As Integer = 0 To GlobalVars.DvgReportResultsColumnView.Columns.Count - 1
                                    ' Unlike SUM there is no Exit For, so every column with this
                                    ' FieldName feeds one shared sum and count.
                                    If GlobalVars.DvgReportResultsColumnView.Columns(columncounter).FieldName.ToString = SelectedColumnName Then

                                        For rowhandle As Integer = 0 To GlobalVars.DvgReportResultsColumnView.DataRowCount - 1
                                            If GlobalVars.DvgReportResultsColumnView.GetRowCellValue(rowhandle, GlobalVars.DvgReportResultsColumnView.Columns(columncounter)) Is Nothing = False AndAlso
                                    GlobalVars.DvgReportResultsColumnView.GetRowCellValue(rowhandle, GlobalVars.DvgReportResultsColumnView.Columns(columncounter)) Is DBNull.Value = False Then

                                                Total = Total + GlobalVars.DvgReportResultsColumnView.GetRowCellValue(rowhandle, GlobalVars.DvgReportResultsColumnView.Columns(columncounter))
                                                ValueCount += 1

                                            End If
                                        Next

                                    End If

                                Next

                                ' E.g. values 10, DBNull, 20 give 30 over 2, which is 15. When no
                                ' column matches, ValueCount is 0 and the division throws, so the
                                ' Catch drops the request.
                                Total = (Total / ValueCount)

                        End Select


                        If GlobalVars.DvgTotalsView.DataRowCount = 0 Then
                            'Check to make sure the VDMMain.NavPageTotals is displayed in the NavMainFrame two before running the totals since
                            'If the user opens a report from the file menu or from seraching the tabs get messed up.

                            If VDMMain.NavigationFrameMain.Pages.IndexOf(VDMMain.NavPageTotals) = -1 Then
                                VDMMain.NavigationFrameMain.Pages.Insert(6, VDMMain.NavPageTotals)

                            End If

                            'If the request for totals came from the user using the manual menu system then switch the selected page to the
                            'totals page before inserting totals into the grid
                            If RequestSource = "Manual" Then
                                VDMMain.NavigationFrameMain.SelectedPage = VDMMain.NavPageTotals
                            End If

                            'Initialize totals datatable
                            If dtSumDetail.Columns.Count <= 0 Then
                                dtSumDetail.Columns.Add("Column")
                                dtSumDetail.Columns.Add("Operator")
                                dtSumDetail.Columns.Add("Total")

                            End If

                            Dim dtSumDetailRow As DataRow
                            dtSumDetailRow = dtSumDetail.NewRow

                            With dtSumDetailRow
                                .Item(0) = SelectedColumnName
                                .Item(1) = "AVG"

                                ' AVG does not set the flag itself. It uses whatever value
                                ' FormatAsCurrency already holds, e.g. True after any SUM request.
                                If GlobalVars.FormatAsCurrency = True Then
                                    .Item(2) = Total.ToString("C")
                                Else
                                    .Item(2) = Total

                                End If

                            End With

                            dtSumDetail.Rows.Add(dtSumDetailRow)
                            dtSumDetail.AcceptChanges()

                            VDMMain.dvgSumDetail.DataSource = dtSumDetail
                            ColumnFound = True

                        Else
                            'Check to see if total exists
                            For Each dr As DataRow In dtSumDetail.Rows
                                ' Same duplicate rule as SUM, keyed on the AVG operator.
                                If (dr(0) = SelectedColumnName) And (dr(1) = "AVG") Then
                                    ColumnFound = True
                                End If
                            Next

                        End If

                        ' Unlike the SUM and COUNT paths, this block sets no alignment; the
                        ' statement after End Select applies it.
                        If ColumnFound = False Then
                            Dim dtSumDetailRow As DataRow
                            dtSumDetailRow = dtSumDetail.NewRow

                            With dtSumDetailRow
                                .Item(0) = SelectedColumnName
                                .Item(1) = "AVG"

                                If GlobalVars.FormatAsCurrency = True Then
                                    .Item(2) = Total.ToString("C")
                                Else
                                    .Item(2) = Total

                                End If

                            End With

                            dtSumDetail.Rows.Add(dtSumDetailRow)
                            dtSumDetail.AcceptChanges()

                            VDMMain.dvgSumDetail.DataSource = dtSumDetail

                        End If

                        ' Reached only when the average and the row were built without an
                        ' exception.
                        VDMMain.tssSummary.Caption = "Totals Available"

                    Catch ex As Exception

                    End Try

            End Select

            'Format total
            GlobalVars.DvgTotalsView.Columns(2).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far


        Catch ex As Exception

        End Try
    End Sub

End Module
