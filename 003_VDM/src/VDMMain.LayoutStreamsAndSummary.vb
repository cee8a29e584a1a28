' Refreshes the main form after a search and restores saved layouts onto its detail grid, summary
' grid, pivot and chart. SetAsterisks runs once results are in: it marks each navigation caption
' with an asterisk when that page holds data, re-enables the search controls, stops both timers
' and sets the RestoreGridLayout flags that ApplyDetailMemStream checks later. The Apply*MemStream
' methods rewind each ViewInfo stream to position 0 before a DevExpress control reads it.
' StartSummary groups or fills the summary data and then uses Invoke to run the bind step on the
' form's thread. Option Compare Text makes the string comparisons here, including view-name
' matching and empty-string tests, case-insensitive.
Option Compare Text

Imports DevExpress.Utils
Imports DevExpress.XtraGrid.Views.Grid

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

#Region "Form Events"


    ''' <summary>
    ''' Each caption check sits in its own Try with an empty Catch, so one failing check (for
    ''' example a null View or table) leaves that caption as it was and the remaining checks still
    ''' run.
    ''' </summary>
    Private Sub SetAsterisks()
        'change form text
        Try
            'Add astrics to Detail caption if data in detail grid
            If GlobalVars.AppConnections.BindingTableFiltered.Rows.Count > 0 Then
                NbiDetails.Caption = "Details *"
            Else
                ' With no filtered detail rows, a multi-query run counts as having details if any
                ' of its tables has a row. Example: tables with 0, 0 and 4 rows give "Details"
                ' twice, then "Details *" and the loop exits. If the DataSet has no tables at all,
                ' the caption is left untouched.
                If GlobalVars.RunInfo.MultiQuery Then
                    If GlobalVars.RunInfo.MultiQueryDS.Tables.Count > 0 Then
                        Dim Table As DataTable
                        For Each Table In GlobalVars.RunInfo.MultiQueryDS.Tables
                            NbiDetails.Caption = "Details"
                            If Table.Rows.Count > 0 Then
                                NbiDetails.Caption = "Details *"
                                Exit For
                            End If
                        Next
                    End If
                Else
                    NbiDetails.Caption = "Details"
                End If
            End If
        Catch ex As Exception

        End Try
        Try
            'Add astrics to Summary caption if data in summary grid
            If GlobalVars.dtSummaryFiltered.Rows.Count > 0 Then
                NbiSummary.Caption = "Summary *"
            Else
                NbiSummary.Caption = "Summary"
            End If
        Catch ex As Exception

        End Try
        Try
            ' The pivot is marked only when it has more than one row. A single row leaves the
            ' caption plain.
            If pvtDetails.Cells.RowCount > 1 Then
                NbiPivot.Caption = "Pivot *"
            Else
                NbiPivot.Caption = "Pivot"
            End If
        Catch ex As Exception

        End Try
        Try
            'Add astrics to Chart caption if chart has series
            If ChartControl1.Series.Count > 0 Then
                NbiCharting.Caption = "Charting *"
            Else
                NbiCharting.Caption = "Charting"
            End If
        Catch ex As Exception

        End Try
        Try
            If GlobalVars.RunInfo.View.FinishedReport.Count > 0 Then
                NavBarItemFinishedReporting.Text = "Finished Reports *"
                NbiFinishedReportingDesigner.Caption = "Finished Reports Designer *"
                NbiFinishedReportingViewer.Caption = "Finished Reports Viewer *"
            Else
                NavBarItemFinishedReporting.Text = "Finished Reports"
                NbiFinishedReportingDesigner.Caption = "Finished Reports Designer"
                NbiFinishedReportingViewer.Caption = "Finished Reports Viewer"
            End If
        Catch ex As Exception

        End Try
        Try
            If GlobalVars.RunInfo.View.Visualize.Count > 0 Then
                NavBarItemVisualize.Text = "Visualize *"
                nbiVisualizeDesigner.Caption = "Visualize Designer *"
                nbiVisualizeViewer.Caption = "Visualize Viewer *"
            Else
                NavBarItemVisualize.Text = "Visualize"
                nbiVisualizeDesigner.Caption = "Visualize Designer"
                nbiVisualizeViewer.Caption = "Visualize Viewer"
            End If
        Catch ex As Exception

        End Try
        Try
            If TxtNotes.Text <> "" Then
                NbiNotes.Caption = "Notes *"
            End If
        Catch ex As Exception

        End Try
        Try
            If chkUseAdvancedQuery.Checked = True Then
                NavPageAdvQuery.Caption = "Advanced Query *"
            End If
        Catch ex As Exception

        End Try
        Try
            If GlobalVars.DvgTotalsView.RowCount > 0 Then
                NavPageTotals.Caption = "Totals *"
            End If
        Catch ex As Exception

        End Try

        ' Caption marking is done, so the run-finished work starts here. Each of the following
        ' steps runs outside any Try.
        UpdateSaveWithDataButtonState()

        ' When the finished-reports page is showing, its progress bar is hidden and its data
        ' reloaded so it reflects the new results.
        If FinishedReporting.Visible Then
            FinishedReporting.ProgressBarEditItem1.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
            FinishedReporting.RefreshFinishedReportData()
        End If

        btnSearch.Enabled = True
        btnViewSqlQuery.Enabled = True
        ResetToolStripMenuItem.Enabled = True
        iOpen.Enabled = True
        RecentToolStripMenuItem.Enabled = True

        ' Stopping tmrVDM and tmrSearch and hiding the progress bar ends the in-progress display.
        ' The abort button is set back to Always.
        tmrVDM.Enabled = False
        ProgressBar1.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
        btnAbortSearch.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
        ' These flags tell the next layout restore (ApplyDetailMemStream checks RestoreGridLayout)
        ' to apply the saved grid layouts again.
        GlobalVars.RestoreGridLayout = True
        GlobalVars.RestoreSummaryGridLayout = True

        tmrSearch.Stop()


    End Sub


    ''' <summary>
    ''' Loads a saved chart layout from the view and makes sure the chart has data to draw.
    ''' </summary>
    Private Sub ApplyChartMemStream(ByVal View As ViewInfo)
        Try
            If Not View.ChartInfo Is Nothing Then
                Try
                    ' LoadFromStream reads from the current position. A stream that was written
                    ' earlier sits at its end, so it must be rewound first.
                    View.ChartInfo.Position = 0
                    ChartControl1.LoadFromStream(View.ChartInfo)
                    ' Runs only when the loaded layout carries no data source. A DataSet is then
                    ' built from copies of the current grid data, with tables named "Details" and
                    ' "Summary" for the series to bind to.
                    If ChartControl1.DataSource Is Nothing Then
                        Dim dsChart As DataSet = New DataSet
                        Dim dtGridData As New DataTable
                        Dim dtSummaryData As New DataTable
                        Try
                            Dim table As DataTable = New DataTable
                            ' The detail grid may be bound to a DataView or a DataTable. ToTable
                            ' flattens a view with its current filter and sort. Any other source
                            ' type, or Nothing, throws here. The error is logged as 601 and the
                            ' chart gets only the summary table.
                            If TypeOf dvgReportResults.DataSource Is DataView Then
                                table = CType(dvgReportResults.DataSource, DataView).ToTable()
                            Else
                                table = CType(dvgReportResults.DataSource, DataTable)
                            End If
                            dtGridData = table.Copy
                            dtGridData.TableName = "Details"
                            dsChart.Tables.Add(dtGridData.Copy)
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error applying chart datasource. " & ex.Message, False, "ApplyChartandGaugeMemStreams", "Error", 601, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                        End Try
                        ' The summary table is added only when the summary grid is bound. It
                        ' follows the same DataView/DataTable handling as the details.
                        If IsNothing(dvgSummary.DataSource) = False Then
                            Dim table As DataTable = New DataTable
                            If TypeOf dvgSummary.DataSource Is DataView Then
                                table = CType(dvgSummary.DataSource, DataView).ToTable()
                            Else
                                table = CType(dvgSummary.DataSource, DataTable)
                            End If
                            dtSummaryData = table.Copy
                            dtSummaryData.TableName = "Summary"
                            dsChart.Tables.Add(dtSummaryData.Copy)
                        End If
                        ChartControl1.DataSource = dsChart
                    End If
                    ' Runs whether or not a DataSet was built above, so charts that kept their own
                    ' data source also pass through the same rebinding and refresh.
                    SetRealDatasourceForChart(False)
                    ChartControl1.RefreshData()
                    ChartControl1.Refresh()
                    GetChartSeries()
                Catch ex As Exception
                    ' The series list follows what did load; the outer Catch logs the error.
                    GetChartSeries()
                    ' Rethrowing hands the error to the outer Catch, which records it as a view
                    ' error and logs it as 602.
                    Throw
                End Try
            End If
        Catch ex As Exception
            GlobalVars.AddViewError(ex.Message, "ApplyChartandGaugeMemStreams", "Chart Properties")
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error applying gauge, chart properties. " & ex.Message, False, "ApplyChartandGaugeMemStreams", "Error", 602, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the series picker from scratch, listing names in the chart's own series order. An
    ''' empty chart leaves the list empty.
    ''' </summary>
    Private Sub GetChartSeries()
        cmbSeries.Items.Clear()
        For i As Integer = 0 To ChartControl1.Series.Count - 1
            cmbSeries.Items.Add(ChartControl1.Series(i).Name)
        Next


    End Sub

    ''' <summary>
    ''' Maps 1 to 26 onto "A" to "Z" through ReturnLetter. Any number above 26 falls back to "A".
    ''' Zero or a negative number reaches ReturnLetter's Case Else and returns "Error".
    ''' </summary>
    Private Function GetLetter(ByVal Number As Integer) As String
        Dim Letter As String
        Dim DefaultLetter As String = "A"
        If Number <= 26 Then
            Letter = CStr(ReturnLetter(Number))
        Else
            Letter = DefaultLetter
        End If
        Return Letter
    End Function

    ''' <summary>
    ''' Returns Object, so GetLetter converts the result with CStr.
    ''' </summary>
    Private Function ReturnLetter(ByVal Number As Integer) As Object
        Dim Letter As Object
        Select Case Number
            Case 1
                Letter = "A"
            Case 2
                Letter = "B"
            Case 3
                Letter = "C"
            Case 4
                Letter = "D"
            Case 5
                Letter = "E"
            Case 6
                Letter = "F"
            Case 7
                Letter = "G"
            Case 8
                Letter = "H"
            Case 9
                Letter = "I"
            Case 10
                Letter = "J"
            Case 11
                Letter = "K"
            Case 12
                Letter = "L"
            Case 13
                Letter = "M"
            Case 14
                Letter = "N"
            Case 15
                Letter = "O"
            Case 16
                Letter = "P"
            Case 17
                Letter = "Q"
            Case 18
                Letter = "R"
            Case 19
                Letter = "S"
            Case 20
                Letter = "T"
            Case 21
                Letter = "U"
            Case 22
                Letter = "V"
            Case 23
                Letter = "W"
            Case 24
                Letter = "X"
            Case 25
                Letter = "Y"
            Case 26
                Letter = "Z"
            Case Else
                Letter = "Error"
        End Select
        Return Letter
    End Function

    ''' <summary>
    ''' Produces the summary data in one of three ways: grouping when the connection query contains
    ''' VDMMASTERDESK, client-side grouping when the view asks for it, or a summary query. Every
    ''' path then binds through SummaryThreadBind.
    ''' </summary>
    Private Sub StartSummary()

        Try

            Dim con As ConnectionSchema
            con = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection)
            ' InStr returns 0 when the text is absent. CompareMethod.Text makes the match ignore
            ' case.
            If InStr(con.Query, "VDMMASTERDESK", CompareMethod.Text) <> 0 Then

                ' On this path grouping happens only when there is a summary search string and at
                ' least one grouped field. Otherwise bsSummary keeps its previous source.
                If GlobalVars.SearchStringSummary <> "" And GlobalVars.VDMCSGroupedFieldsName.Count > 0 Then

                    VDMDataGrouping = ClientSideGrouping.GroupBy()

                    bsSummary.DataSource = VDMDataGrouping
                End If

            Else

                If GlobalVars.RunInfo.View.CSGrouping = True Then
                    ' The expression filter, when present, runs in place of the sort step. Either
                    ' one prepares DVDetails before GroupBy reads it.
                    If GlobalVars.HasExpressionFilter = True Then
                        FilterExpressions()
                    Else
                        If GlobalVars.RunInfo.View.CSSorting = True Then
                            GlobalVars.DVDetails.Sort = GlobalVars.ClientSideSortStatement
                        End If
                    End If

                    VDMDataGrouping = ClientSideGrouping.GroupBy()

                    bsSummary.DataSource = VDMDataGrouping

                Else

                    ' An empty large-list array means one summary query fills dtSummary. Otherwise
                    ' each string in the array is run through FillSummary in turn.
                    If GlobalVars.VDMLargeListSearchSummaryStringArray.Count = 0 Then

                        FillSummaryTable(con, "(Summary)", GlobalVars.dtSummary, GlobalVars.RunInfo.View.RedactQuery)
                        bsSummary.DataSource = GlobalVars.dtSummary


                    Else
                        For i As Integer = 0 To GlobalVars.VDMLargeListSearchSummaryStringArray.Count - 1

                            con.FillSummary(CStr(GlobalVars.VDMLargeListSearchSummaryStringArray(i)), con, False)


                            bs.DataSource = GlobalVars.dtSummary

                        Next

                    End If
                End If
            End If


            ' Invoke runs the bind delegate on the form's UI thread and waits for it to finish.
            Me.Invoke(SummaryThreadBind)

        Catch ex As Exception
            GlobalVars.AddViewError(ex.Message, "StartSummary", "Error Grouping")
            ' With a web API session, a grouping failure sets CloseVDM and exits the application.
            ' An interactive session instead ends the detail run through DetailProcessingFinish.
            If GlobalVars.WebAPISessionID <> "" Then
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error grouping data: " & ex.Message, False, "StartSummary", "Error", 700, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                GlobalVars.CloseVDM = True
                System.Windows.Forms.Application.Exit()
            Else
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error grouping data: " & ex.Message, False, "StartSummary", "Error", 700, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                Me.Invoke(DetailProcessingFinish)
            End If

        End Try

    End Sub


    ''' <summary>
    ''' Final bind step for the summary. It hands over to EndDetailProcess.
    ''' </summary>
    Private Sub FinishBindSummary()

        EndDetailProcess()

    End Sub

    ''' <summary>
    ''' Restores the saved detail-grid layout and its alternate grid views. It acts only when the
    ''' view holds a detail stream.
    ''' </summary>
    Sub ApplyDetailMemStream(ByVal Report As ViewInfo)
        If IsNothing(Report.DVGDetails) = False Then
            ' Capacity tests whether the stream has an allocated buffer. RestoreGridLayout is set
            ' by SetAsterisks, so a layout is applied only after a run has finished. When either
            ' test fails, the Else branch regenerates the main view's columns from its data.
            If Report.DVGDetails.Capacity > 0 And GlobalVars.RestoreGridLayout = True Then

                Report.DVGDetails.Position = 0
                GridView1.RestoreLayoutFromStream(Report.DVGDetails, DevExpress.Utils.OptionsLayoutBase.FullLayout)

                GlobalVars.DvgReportResultsColumnView = GridView1
                ' A restored layout with no columns would show an empty grid, so the columns are
                ' then built from the bound data.
                If GlobalVars.DvgReportResultsColumnView.Columns.Count = 0 Then
                    GridView1.PopulateColumns()
                End If
                ' Each pass removes the column at the index held in the first list entry, then
                ' drops that entry. The count is read once at the start, so the list ends empty.
                ' Example: [5, 2] removes column 5, then column 2 of the already shortened
                ' collection.
                For i As Integer = 0 To GlobalVars.SummaryFormulasToBeRemoved.Count - 1

                    GlobalVars.DvgReportResultsColumnView.Columns.RemoveAt(CInt(GlobalVars.SummaryFormulasToBeRemoved(0)))
                    GlobalVars.SummaryFormulasToBeRemoved.RemoveAt(0)
                Next
                ' Keeps the group-footer checkbox in step with the footer mode the layout just
                ' restored.
                If GridView1.OptionsView.GroupFooterShowMode = DevExpress.XtraGrid.Views.Grid.GroupFooterShowMode.VisibleAlways Then
                    chkEnableGroupFooterDetails.Checked = True
                Else
                    chkEnableGroupFooterDetails.Checked = False
                End If


                'added determination for alt grids
                If dvgReportResults.ViewCollection.Count = 0 Then
                    dvgReportResults.ViewCollection.Add(GridView1)
                    For i As Integer = 0 To Report.AlternateDetails.Count - 1
                        Dim dvgAltGrid As New GridView
                        Report.AlternateDetails(i).MemStream.Position = 0
                        ' Each alternate layout is restored into a new GridView. The view name it
                        ' carries is written back to the view's AlternateDetails entry, so the two
                        ' stay matched by name.
                        dvgAltGrid.RestoreLayoutFromStream(Report.AlternateDetails(i).MemStream, DevExpress.Utils.OptionsLayoutBase.FullLayout)
                        Report.AlternateDetails(i).Name = dvgAltGrid.Name
                        Dim blnFoundInCollection As Boolean = False
                        ' A name already present in the collection (compared case-insensitively)
                        ' is not added again.
                        For z As Integer = 0 To dvgReportResults.ViewCollection.Count - 1
                            If dvgReportResults.ViewCollection(z).Name = dvgAltGrid.Name Then
                                blnFoundInCollection = True
                                Exit For
                            End If
                        Next
                        If blnFoundInCollection = False Then
                            dvgReportResults.ViewCollection.Add(dvgAltGrid)
                        End If
                    Next
                    ' Makes the view whose name matches the grid selector's current value the main
                    ' view. With no match, MainView stays as it was.
                    If Not BarEditItemCmbGrid.EditValue Is Nothing Then
                        For i As Integer = 0 To dvgReportResults.ViewCollection.Count - 1
                            If dvgReportResults.ViewCollection(i).Name = BarEditItemCmbGrid.EditValue.ToString Then
                                dvgReportResults.MainView = dvgReportResults.ViewCollection(i)
                                Exit For
                            End If
                        Next

                    End If
                End If
            Else
                dvgReportResults.MainView.PopulateColumns()
            End If


            Try
                'added 8-16-20 to make data multiselectable in detail grid.
                GlobalVars.DvgReportResultsColumnView.OptionsSelection.MultiSelect = True 'Added 08182019
                GridView1.OptionsSelection.MultiSelect = True
                GridView1.OptionsSelection.MultiSelectMode = GridMultiSelectMode.CellSelect
            Catch ex As Exception

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Gives each detail column an icon for its data type: integer types use 3; Decimal, Double and
    ''' Single use 26; String and Char use 1; DateTime uses 2; Boolean uses 7; TimeSpan uses 6. Any
    ''' other type is left without an icon.
    ''' </summary>
    Sub ApplyDetailDataTypeImages(ByVal Table As DataTable)

        Try
            If IsNothing(Table) = False Then

                Dim GV As GridView = CType(dvgReportResults.MainView, GridView)
                For i As Integer = 0 To Table.Columns.Count - 1


                    ' Table and grid columns are paired by position, and table columns beyond the
                    ' grid's count are skipped. Example: a 5-column table with 3 grid columns sets
                    ' icons on columns 0 to 2 only.
                    If i <= GV.Columns.Count - 1 Then
                        Dim dt As Type
                        dt = Table.Columns(i).DataType
                        If dt Is GetType(Decimal) Then
                            GV.Columns(i).ImageIndex = 26
                            GV.Columns(i).ImageAlignment = StringAlignment.Far
                        ElseIf dt Is GetType(Int16) Then
                            GV.Columns(i).ImageIndex = 3
                            GV.Columns(i).ImageAlignment = StringAlignment.Far
                        ElseIf dt Is GetType(Int32) Then
                            GV.Columns(i).ImageIndex = 3
                            GV.Columns(i).ImageAlignment = StringAlignment.Far
                        ElseIf dt Is GetType(Byte) Then
                            GV.Columns(i).ImageIndex = 3
                            GV.Columns(i).ImageAlignment = StringAlignment.Far
                        ElseIf dt Is GetType(Int64) Then
                            GV.Columns(i).ImageIndex = 3
                            GV.Columns(i).ImageAlignment = StringAlignment.Far
                        ElseIf dt Is GetType(Double) Then
                            GV.Columns(i).ImageIndex = 26
                            GV.Columns(i).ImageAlignment = StringAlignment.Far
                        ElseIf dt Is GetType(System.Single) Then
                            GV.Columns(i).ImageIndex = 26
                            GV.Columns(i).ImageAlignment = StringAlignment.Far
                        ElseIf dt Is GetType(String) Then
                            GV.Columns(i).ImageIndex = 1
                            GV.Columns(i).ImageAlignment = StringAlignment.Far
                        ElseIf dt Is GetType(Char) Then
                            GV.Columns(i).ImageIndex = 1
                            GV.Columns(i).ImageAlignment = StringAlignment.Far
                        ElseIf dt Is GetType(DateTime) Then
                            GV.Columns(i).ImageIndex = 2
                            GV.Columns(i).ImageAlignment = StringAlignment.Far
                        ElseIf dt Is GetType(Boolean) Then
                            GV.Columns(i).ImageIndex = 7
                            GV.Columns(i).ImageAlignment = StringAlignment.Far
                        ElseIf dt Is GetType(TimeSpan) Then
                            GV.Columns(i).ImageIndex = 6
                            GV.Columns(i).ImageAlignment = StringAlignment.Far
                        End If
                    End If
                Next


            End If

        Catch ex As Exception
            ' A failure here is logged as a warning (801), not an error, and the grid keeps
            ' whatever icons it already had.
            GlobalVars.AddViewError(ex.Message, "ApplyDetailDataTypeImages", "")
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Failed applying detail grid datatypes. " & ex.Message, False, "ApplyDetailDataTypeImages", "Warning", 801, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Same position-based icon mapping as the detail grid, applied to the summary grid. Byte and
    ''' TimeSpan columns get no icon here. A Nothing table throws, and the failure is logged as
    ''' warning 802.
    ''' </summary>
    Sub ApplySummaryDataTypeImages(ByVal Table As DataTable)

        Try

            Dim SGVA As GridView = CType(dvgSummary.MainView, GridView)
            For i As Integer = 0 To Table.Columns.Count - 1
                If i <= SGVA.Columns.Count - 1 Then
                    Dim dt As Type
                    dt = Table.Columns(i).DataType
                    If dt Is GetType(Decimal) Then
                        SGVA.Columns(i).ImageIndex = 26
                        SGVA.Columns(i).ImageAlignment = StringAlignment.Far
                    ElseIf dt Is GetType(Int16) Then
                        SGVA.Columns(i).ImageIndex = 3
                        SGVA.Columns(i).ImageAlignment = StringAlignment.Far
                    ElseIf dt Is GetType(Int32) Then
                        SGVA.Columns(i).ImageIndex = 3
                        SGVA.Columns(i).ImageAlignment = StringAlignment.Far
                    ElseIf dt Is GetType(Int64) Then
                        SGVA.Columns(i).ImageIndex = 3
                        SGVA.Columns(i).ImageAlignment = StringAlignment.Far
                    ElseIf dt Is GetType(Double) Then
                        SGVA.Columns(i).ImageIndex = 26
                        SGVA.Columns(i).ImageAlignment = StringAlignment.Far
                    ElseIf dt Is GetType(Single) Then
                        SGVA.Columns(i).ImageIndex = 26
                        SGVA.Columns(i).ImageAlignment = StringAlignment.Far
                    ElseIf dt Is GetType(String) Then
                        SGVA.Columns(i).ImageIndex = 1
                        SGVA.Columns(i).ImageAlignment = StringAlignment.Far
                    ElseIf dt Is GetType(Char) Then
                        SGVA.Columns(i).ImageIndex = 1
                        SGVA.Columns(i).ImageAlignment = StringAlignment.Far
                    ElseIf dt Is GetType(DateTime) Then
                        SGVA.Columns(i).ImageIndex = 2
                        SGVA.Columns(i).ImageAlignment = StringAlignment.Far
                    ElseIf dt Is GetType(Boolean) Then
                        SGVA.Columns(i).ImageIndex = 7
                        SGVA.Columns(i).ImageAlignment = StringAlignment.Far
                    End If
                End If
            Next
        Catch ex As Exception
            GlobalVars.AddViewError(ex.Message, "ApplySummaryDataTypeImages", "")
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Failed applying summary grid datatypes. " & ex.Message, False, "ApplySummaryDataTypeImages", "Warning", 802, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Restores the saved pivot layout. It acts only when the stream is present and has a buffer,
    ''' rewinding it first so the restore reads from the start.
    ''' </summary>
    Sub ApplyPivotMemStream(ByVal Report As ViewInfo)

        If Not (Report.PivotInfo Is Nothing) Then
            If Report.PivotInfo.Capacity > 0 Then
                Report.PivotInfo.Position = 0
                pvtDetails.RestoreLayoutFromStream(Report.PivotInfo, OptionsLayoutBase.FullLayout)
            End If

        End If


    End Sub

#End Region

End Class
