' Updates the form after a search finishes and binds the chart and summary views to the loaded
' data. LoadingPostProcess marks each navigation item as holding results or being active. It also
' sets the save option and turns the search controls back on. LoadChartData restores a saved chart
' layout from the view's stream. If that layout has no data source, it binds the chart to copies
' of the details and summary grid tables, then fills the series combo through FillSeries.
' ThreadSummary builds the summary data through one of four paths, then passes binding to the UI
' thread with Me.Invoke. Option Compare Text makes every string comparison here case-insensitive,
' including the InStr search for "{qs}".
Option Compare Text

Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.Utils
Imports DevExpress.Utils.Controls
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraCharts
Imports DevExpress.XtraCharts.Native
Imports DevExpress.XtraNavBar
Imports DevExpress.Spreadsheet
Imports DevExpress.Utils.Extensions
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraScheduler.Native
Imports DevExpress.XtraWizard
Imports DevExpress.Data
Imports DevExpress.Utils.DirectXPaint

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region " Methods "

    Private Sub LoadingPostProcess()

        ' Each caption block has its own Try with an empty Catch. An exception in one block leaves
        ' that caption as it was, and the later blocks still run.
        Try
            'NavBarDetails
            If VDF.Core.FormsManager.Wizard.BindingTableFiltered.Rows.Count > 0 Then
                nbiDetails.Caption = My.Resources.Language.tabResults
            Else

                ' With multiple queries, the Details caption stays unless some table in
                ' MultiQueryDS has rows. If MultiQueryDS has no tables, the caption keeps whatever
                ' it held before.
                If VDF.Core.FormsManager.ActiveViewBase.MultiQuery Then

                    If VDF.Core.FormsManager.ActiveViewBase.MultiQueryDS.Tables.Count > 0 Then
                        ' The caption is reset to Details on each pass and switches to Results at
                        ' the first table with rows. For tables with 0, 5 and 0 rows, it shows
                        ' Details after the first table and Results at the second, where the loop
                        ' exits.
                        For Each dt As DataTable In VDF.Core.FormsManager.ActiveViewBase.MultiQueryDS.Tables
                            nbiDetails.Caption = My.Resources.Language.tabDetails
                            If dt.Rows.Count > 0 Then
                                nbiDetails.Caption = My.Resources.Language.tabResults
                                Exit For
                            End If
                        Next
                    End If
                Else
                    nbiDetails.Caption = My.Resources.Language.tabDetails
                End If

            End If
        Catch ex As Exception

        End Try

        Try
            'NavBarSummary
            If VDF.Core.FormsManager.Wizard.BindingTableSummary.Rows.Count > 0 Then
                nbiSummary.Caption = My.Resources.Language.tabSummaryResults
            Else
                nbiSummary.Caption = My.Resources.Language.tabSummary
            End If

        Catch ex As Exception

        End Try

        ' The pivot needs more than one cell row to count as having results; a single row keeps
        ' the plain Pivot caption.
        Try
            'NavBarPivot
            If pvtDetails.Cells.RowCount > 1 Then
                nbiPivot.Caption = My.Resources.Language.tabPivotResults
            Else
                nbiPivot.Caption = My.Resources.Language.tabPivot
            End If

        Catch ex As Exception

        End Try

        Try
            'NavBarCharting
            If ChartControl1.Series.Count > 0 Then
                nbiCharting.Caption = My.Resources.Language.tabChartingResults
            Else
                nbiCharting.Caption = My.Resources.Language.tabCharting
            End If
        Catch ex As Exception

        End Try

        'NavBarGroupReporting  Items

        Try

            'NavBarItemFinishedReporting
            If VDF.Core.FormsManager.ActiveViewBase.View.FinishedReport.Count > 0 Then
                ' Any finished report on the view puts the "Active" prefix on all three
                ' finished-reporting captions together, so they always agree.
                NavBarItemFinishedReporting.Text = My.Resources.Language.Active & " " & My.Resources.Language.FinishedReporting
                nbiFinishedReportingDesigner.Caption = My.Resources.Language.Active & " " & My.Resources.Language.Report
                nbiFinishedReportingViewer.Caption = My.Resources.Language.Active & " " & My.Resources.Language.tabFinishedReporting

            Else
                NavBarItemFinishedReporting.Text = My.Resources.Language.FinishedReporting
                nbiFinishedReportingDesigner.Caption = My.Resources.Language.Report
                nbiFinishedReportingViewer.Caption = My.Resources.Language.tabFinishedReporting

            End If

        Catch ex As Exception

        End Try


        'DesigntimeVisualization --------------------
        Try

            'NavBarItemVisualize
            If VDF.Core.FormsManager.ActiveViewBase.View.Visualize.Count > 0 Then
                NavBarItemVisualize.Text = My.Resources.Language.Active & " " & My.Resources.Language.Visualize
                nbiVisualizeDesigner.Caption = My.Resources.Language.Active & " " & My.Resources.Language.Dashboard
                nbiVisualizeViewer.Caption = My.Resources.Language.Active & " " & My.Resources.Language.tabDashboardViewer


            Else
                NavBarItemVisualize.Text = My.Resources.Language.Visualize
                nbiVisualizeDesigner.Caption = My.Resources.Language.Dashboard
                nbiVisualizeViewer.Caption = My.Resources.Language.tabDashboardViewer


            End If

        Catch ex As Exception

        End Try


        'NavBarNotes
        Try
            ' The notes, advanced-query and totals blocks only ever set the "Active" caption. This
            ' method never puts back the plain caption when the condition is false.
            If TxtNotes.Text <> "" Then
                nbiNotes.Caption = My.Resources.Language.Active & " " & My.Resources.Language.Notes
            End If
        Catch ex As Exception

        End Try


        'NavBarAdvancedQuery
        Try
            If chkUseAdvancedQuery.Checked = True Then
                NavPageAdvQuery.Caption = My.Resources.Language.Active & " " & My.Resources.Language.AdvancedQuery
            End If

        Catch ex As Exception

        End Try


        'NavBarPageTotals
        Try
            If DvgTotalsView.RowCount > 0 Then
                NavPageTotals.Caption = My.Resources.Language.Active & " " & My.Resources.Language.tabTotals
            End If

        Catch ex As Exception

        End Try

        ' This test is outside any Try, so an exception here ends the method before the controls
        ' below are turned back on. And evaluates all three operands. Saving with data needs rows
        ' in BindingTable on a view that is neither IsVoV nor MultiQuery.
        If VDF.Core.FormsManager.Wizard.BindingTable.Rows.Count > 0 And Not VDF.Core.FormsManager.ActiveViewBase.IsVoV And Not VDF.Core.FormsManager.ActiveViewBase.MultiQuery Then
            iSaveWithData.Enabled = True
        Else
            iSaveWithData.Enabled = False
        End If


        ' A finished report is refreshed only while it is visible; its progress bar is hidden
        ' first.
        If FinishedReporting.Visible = True Then
            FinishedReporting.ProgressBarEditItem1.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
            FinishedReporting.RefreshFinishedReportData()
        End If

        ' These steps put the form back into its idle state after a search. They turn the search,
        ' SQL, reset, open and recent-file commands back on, stop both timers, hide the progress
        ' bar and set the VDMCalled and ConvertToText flags on the active view.
        btnSearch.Enabled = True
        btnViewSqlQuery.Enabled = True
        ResetToolStripMenuItem.Enabled = True
        iOpen.Enabled = True
        RecentToolStripMenuItem.Enabled = True
        tmrVDM.Enabled = False
        ProgressBar1.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
        btnAbortSearch.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
        VDF.Core.FormsManager.ActiveViewBase.VDMCalled = True
        VDF.Core.FormsManager.ActiveViewBase.VDMForm.ConvertToText = True
        tmrSearch.Stop()
    End Sub

    ''' <summary>
    ''' Nothing happens when the view has no ChartInfo stream; the chart and the series combo keep
    ''' their current contents.
    ''' </summary>
    Private Sub LoadChartData(ByVal oViewInfo As VDF.Core.ViewInfo)

        Try
            If oViewInfo.ChartInfo Is Nothing = False Then

                Try

                    ' The stream may have been read or written before, so it is rewound so that
                    ' LoadFromStream reads the layout from the start.
                    oViewInfo.ChartInfo.Position = 0

                    ChartControl1.LoadFromStream(oViewInfo.ChartInfo)
                    ' The chart gets a data source only when the loaded layout has none. A layout
                    ' that carries its own data source keeps it.
                    If ChartControl1.DataSource Is Nothing Then
                        Dim BoundDataSet As DataSet = New DataSet
                        Dim BoundTable As DataTable = New DataTable
                        Dim BoundDetailsTable As DataTable = New DataTable

                        Try
                            Dim dt As DataTable = New DataTable

                            ' A grid source may be either a DataView or a DataTable. For a
                            ' DataView, the whole underlying Table is used, not just the rows the
                            ' view shows.
                            If TypeOf dvgReportResults.DataSource Is DataView Then
                                dt = dvgReportResults.DataSource.Table
                            Else
                                dt = CType(dvgReportResults.DataSource, DataTable)
                            End If

                            ' The tables are copied, so the chart never shares a DataTable with
                            ' the grids. They are named tabDetails and tabSummary, which are the
                            ' table names the chart's series can refer to.
                            BoundTable = dt.Copy()
                            BoundTable.TableName = My.Resources.Language.tabDetails

                            BoundDataSet.Tables.Add(BoundTable.Copy)

                        Catch ex As Exception
                            ' A failure copying the details table is reported with code 601, and
                            ' processing goes on. The summary table can still be added, and the
                            ' chart still gets bound.
                            VDF.Core.ErrorHandler.ProcessError(Application.StartupPath, VDF.Core.FormsManager.ActiveViewBase.View.ViewName, My.Resources.Language.ErrorMsg21 & ex.Message, False, My.Resources.Language.Error_, My.Resources.Language.Warning, 601, VDF.Core.FormsManager.Wizard.ReturnConnection(VDF.Core.FormsManager.Wizard.SelectedConnection))
                        End Try

                        ' With no summary grid source, the DataSet holds only the details table.
                        If dvgSummary.DataSource Is Nothing Then
                        Else
                            Dim dtSummary As DataTable = New DataTable

                            If TypeOf dvgSummary.DataSource Is DataView Then
                                dtSummary = dvgSummary.DataSource.Table
                            Else
                                dtSummary = CType(dvgSummary.DataSource, DataTable)
                            End If

                            BoundDetailsTable = dtSummary.Copy

                            BoundDetailsTable.TableName = My.Resources.Language.tabSummary

                            BoundDataSet.Tables.Add(BoundDetailsTable.Copy)

                        End If

                        ChartControl1.DataSource = BoundDataSet

                    End If

                    Me.FillXYSeries(False)

                    ChartControl1.RefreshData()
                    ChartControl1.Refresh()

                    ' FillSeries runs both on success and in the Catch, so the series combo always
                    ' lists whatever series the chart holds after the load attempt.
                    FillSeries()

                Catch ex As Exception
                    FillSeries()
                    VDF.Core.ErrorHandler.ProcessError(Application.StartupPath, VDF.Core.FormsManager.ActiveViewBase.View.ViewName, My.Resources.Language.ErrorMsg22 & ex.Message, False, My.Resources.Language.Error_, My.Resources.Language.Warning, 602, VDF.Core.FormsManager.Wizard.ReturnConnection(VDF.Core.FormsManager.Wizard.SelectedConnection))
                End Try

            End If

        Catch ex As Exception
            ' Errors outside the inner Try are passed to the event-log handler and then reported
            ' with code 602.
            VDF.Core.WinErrorHandler.LogExceptionToEventLogAndShutDown(ex.Message, My.Resources.Language.Error_, My.Resources.Language.Warning)
            VDF.Core.ErrorHandler.ProcessError(Application.StartupPath, VDF.Core.FormsManager.ActiveViewBase.View.ViewName, My.Resources.Language.ErrorMsg22 & ex.Message, False, My.Resources.Language.Error_, My.Resources.Language.Warning, 602, VDF.Core.FormsManager.Wizard.ReturnConnection(VDF.Core.FormsManager.Wizard.SelectedConnection))
        End Try
    End Sub

    Private Sub FillSeries()

        ' The combo is cleared and then filled in series order, so an index in cmbSeries matches
        ' the same index in ChartControl1.Series.
        cmbSeries.Items.Clear()

        For icout As Integer = 0 To ChartControl1.Series.Count - 1
            cmbSeries.Items.Add(ChartControl1.Series(icout).Name)
        Next

    End Sub

    'This function takes an integer and returns the corresponding Uppercase Letter for Excel [ Aka 1=A......25=Y, 26=Z ]
    Private Function ColChar(ByVal ColLet As Integer) As String
        ' Any value above 26 returns the High_Volume_Method resource text. Values up to 26,
        ' including zero and negatives, go to Letras.
        Dim RT As String = My.Resources.Language.High_Volume_Method
        Dim AI As Integer = 0

        If ColLet <= 26 Then
            Return Letras(ColLet)
        End If

        Return RT

    End Function


    Private Function Letras(ByVal Number As Integer)
        ' Case 1 returns the High_Volume_Method resource text, and 2 to 26 return the letters B to
        ' Z. For example, 3 gives "C" and 26 gives "Z".
        Select Case Number
            Case 1
                Return My.Resources.Language.High_Volume_Method
            Case 2
                Return "B"
            Case 3
                Return "C"
            Case 4
                Return "D"
            Case 5
                Return "E"
            Case 6
                Return "F"
            Case 7
                Return "G"
            Case 8
                Return "H"
            Case 9
                Return "I"
            Case 10
                Return "J"
            Case 11
                Return "K"
            Case 12
                Return "L"
            Case 13
                Return "M"
            Case 14
                Return "N"
            Case 15
                Return "O"
            Case 16
                Return "P"
            Case 17
                Return "Q"
            Case 18
                Return "R"
            Case 19
                Return "S"
            Case 20
                Return "T"
            Case 21
                Return "U"
            Case 22
                Return "V"
            Case 23
                Return "W"
            Case 24
                Return "X"
            Case 25
                Return "Y"
            Case 26
                Return "Z"
        End Select

        ' Any number outside 1 to 26, such as 0 or -4, falls through to the ValueText resource
        ' text.
        Return My.Resources.Language.ValueText

    End Function


    Private Sub ThreadSummary()

        Try

            ' The selected connection's query decides the path, and the paths are checked in
            ' order. A query with the "{qs}" marker wins over grouping, grouping wins over the
            ' plain summary, and per-column summaries come last.
            Dim db As ConnectionSchema = VDF.Core.FormsManager.Wizard.ReturnConnection(VDF.Core.FormsManager.Wizard.SelectedConnection)

            If InStr(db.Query, "{qs}") Then

                ' A query with the marker binds nothing unless CommaString is not empty and the
                ' view has at least one QS variable.
                If VDF.Core.StringsManager.CommaString <> "" And VDF.Core.FormsManager.ActiveViewBase.QSVariables.Count > 0 Then
                    BindingTableQS = DSO.DeserializeBinaryDtFromToString()

                    'QS Summary DataGrid BindingTableSummaryQS
                    grdSummary.DataSource = BindingTableQS
                End If

            ElseIf VDF.Core.FormsManager.ActiveViewBase.View.CSGrouping Then

                ' Grouped summaries either run SummaryData or, when sorting is on, apply
                ' OrderByStringSum as the sort of UnionView. In both cases the grid is then bound
                ' to the deserialized table.
                If VDF.Core.StringsManager.CmbGroupsString Then
                    SummaryData()
                Else
                    If VDF.Core.FormsManager.ActiveViewBase.View.CSSorting Then
                        VDF.Core.FormsManager.Wizard.UnionView.Sort = VDF.Core.StringsManager.OrderByStringSum
                    End If
                End If

                BindingTableQS = DSO.DeserializeBinaryDtFromToString()
                grdSummary.DataSource = BindingTableQS

            ElseIf VDF.Core.FormsManager.ActiveViewBase.HasSummaryColumns.Count = 0 Then
                ' A view with no summary columns fills BindingTableSummary in one call, using
                ' Columns2 and the view's RedactQuery.
                FillSummaryTable(db, VDF.Core.FormsManager.ActiveViewBase.Columns2, VDF.Core.FormsManager.Wizard.BindingTableSummary, VDF.Core.FormsManager.ActiveViewBase.View.RedactQuery)
                grdSummary.DataSource = VDF.Core.FormsManager.Wizard.BindingTableSummary
            Else

                ' Each summary column calls FillSummary against the same BindingTableSummary.
                ' grdSummaryColumns is rebound on every pass, so it ends up showing the table as
                ' it stands after the last column.
                For icout As Integer = 0 To VDF.Core.FormsManager.ActiveViewBase.HasSummaryColumns.Count - 1


                    db.FillSummary(VDF.Core.FormsManager.ActiveViewBase.HasSummaryColumns(icout), db, False)

                    grdSummaryColumns.DataSource = VDF.Core.FormsManager.Wizard.BindingTableSummary

                Next

            End If

            ' Me.Invoke runs SummaryThreadBind on the thread that owns the form's handle and waits
            ' until it returns.
            Me.Invoke(SummaryThreadBind)

        Catch ex As Exception
            VDF.Core.WinErrorHandler.LogExceptionToEventLogAndShutDown(ex.Message, My.Resources.Language.ErrorMsg18, My.Resources.Language.Warning)

            ' After an error, the CurrentViewText check decides what follows. With a current view,
            ' the error is reported with code 700, the ShutDown flag is set and the application
            ' exits. Otherwise the same error is reported and cmdThreadSummaryBind is invoked on
            ' the UI thread instead.
            If VDF.Core.StringsManager.CurrentViewText <> "" Then
                VDF.Core.ErrorHandler.ProcessError(Application.StartupPath, VDF.Core.FormsManager.ActiveViewBase.View.ViewName, My.Resources.Language.ErrorMsg39 & ex.Message, False, My.Resources.Language.ErrorMsg18, My.Resources.Language.Warning, 700, VDF.Core.FormsManager.Wizard.ReturnConnection(VDF.Core.FormsManager.Wizard.SelectedConnection))
                VDF.Core.VDFGlobals.ShutDown = True
                Application.Exit()
            Else
                VDF.Core.ErrorHandler.ProcessError(Application.StartupPath, VDF.Core.FormsManager.ActiveViewBase.View.ViewName, My.Resources.Language.ErrorMsg39 & ex.Message, False, My.Resources.Language.ErrorMsg18, My.Resources.Language.Warning, 700, VDF.Core.FormsManager.Wizard.ReturnConnection(VDF.Core.FormsManager.Wizard.SelectedConnection))
                Me.Invoke(cmdThreadSummaryBind)
            End If

        End Try
    End Sub


    ''' <summary>
    ''' Adds no logic of its own, so any change to how the summary is rebound belongs in
    ''' RebindSummary.
    ''' </summary>
    Private Sub ResetSummaryBinding()
        RebindSummary()
    End Sub

#End Region

End Class
End Namespace
