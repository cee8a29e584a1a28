' Runs one step of a view-of-views job queue each time it is called. While queued jobs remain, it
' loads the next job's view into the form, picks that view's connection and starts a search. Once
' the queue is empty, it builds the combined result in one of several ways: a single summary
' dataset, a union of the per-view tables, or an SQL join over temp tables. It then binds the
' result to the grid, pivot and chart, marks the navigation pages that hold content, logs the hit
' count and hands scheduled runs back to the scheduler. GetUpdatedCalendar reloads the scheduler's
' appointments from the shared calendar file. Option Compare Text makes every "=" and "<>" string
' test here case-insensitive, such as the VoVOption checks and the view-name match.
Option Compare Text

Imports System.IO
Imports DevExpress.XtraSplashScreen
Imports DevExpress.XtraScheduler

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost


#Region "VoV"

    ''' <summary>
    ''' Which half runs depends only on whether VoVQ still holds jobs. Both halves read and write
    ''' the shared GlobalVars state (RunInfo, AppConnections, dsVoV), so the form must already hold
    ''' the state the previous step left there.
    ''' </summary>
    Private Sub RunVoVJob()

        If GlobalVars.RunInfo.VoVQ.Jobs.Count > 0 Then
            GlobalVars.RunInfo.Type = "VoV"
            Call Me.ResetForm()
            ' The queue's next job becomes RunInfo.View, which is read both by the form population
            ' and by the connection lookup below.
            GlobalVars.RunInfo.View = Me.GetViewFromVoV(GlobalVars.RunInfo.VoVQ.NextJob)

            Call CustomView.PopulateFormFromView(GlobalVars.RunInfo.View, True)
            GlobalVars.CQVFileName = GlobalVars.RunInfo.View.ViewName
            ' Each ViewConnectionList entry is a "viewfile||connection" pair, and only the
            ' file-name part of the view is compared. For example, "sales.cqv||Warehouse" matches
            ' a view named C:\Views\Sales.cqv and selects Warehouse. The first match wins because
            ' of Exit For. With no match, the current connection stays selected.
            If GlobalVars.RunInfo.VoV.ViewConnectionList.Count > 0 Then
                For q As Integer = 0 To GlobalVars.RunInfo.VoV.ViewConnectionList.Count - 1
                    Dim ConnectionInfo() As String = Split(GlobalVars.RunInfo.VoV.ViewConnectionList(q), "||")
                    If ConnectionInfo(0) = Path.GetFileName(GlobalVars.RunInfo.View.ViewName) Then
                        ' A known connection is only selected. An unknown one is registered,
                        ' opened and then selected, in that order, so the open and select calls
                        ' find it in the list.
                        If GlobalVars.AppConnections.Exists(ConnectionInfo(1)) Then
                            GlobalVars.AppConnections.SetConnection(ConnectionInfo(1))
                            Exit For
                        Else
                            GlobalVars.AppConnections.AddConnection(ConnectionInfo(1))
                            GlobalVars.AppConnections.OpenConnection(ConnectionInfo(1))
                            GlobalVars.AppConnections.SetConnection(ConnectionInfo(1))
                            Exit For
                        End If
                    End If
                Next
            End If

            ' The search runs with the view and connection chosen above.
            Call Me.VDMInitiateSearch()


        Else
            ' Queue empty: from here the per-view results are combined, and RunInfo.View is
            ' cleared to an empty ViewInfo.
            GlobalVars.RunInfo.View = New ViewInfo
            Call ClearDvgs()

            lstReportFields.Items.Clear()
            rj = 0

            rbnCreate.Enabled = True
            fileRibbonPageGroup.Enabled = True
            ribbonPageExportNoPreview.Enabled = True

            fileRibbonPageGroup.Enabled = True
            rbnExecuteView.Enabled = True
            rbnCreate.Enabled = True
            rbnAutoScheduler.Enabled = True
            rbnMMOptions.Enabled = True
            rbnGroupingOptions.Enabled = True
            ribbonPageExportNoPreview.Enabled = True


            ' The flag is cleared first, so this reset happens once. With no registered
            ' connections, the current selection is left as it is.
            If GlobalVars.VoVConnectionChanged Then
                GlobalVars.VoVConnectionChanged = False
                If GlobalVars.AppConnections.Connections.Count > 0 Then
                    GlobalVars.AppConnections.SelectedConnection = GlobalVars.AppConnections.Connections.Item(0).ConnectionName
                    GlobalVars.AppConnections.SetConnection(GlobalVars.AppConnections.SelectedConnection)
                End If
            End If

            rj = 0

            'Do not process datasets if restoring

            Dim DatasetRestored As Boolean = RestoreSavedVoVDataSet()
            ' -1 means no union was done. The union branch sets it to the first table's own row
            ' count before merging, because Merge adds the other tables' rows into Tables(0)
            ' itself. With tables of 10 and 5 rows, Tables(0) ends with 15, yet the hit count must
            ' still show "10/5".
            Dim UnionFirstTableRows As Integer = -1


            ' In SingleSummary mode the per-view dataset is processed here, unless a saved dataset
            ' was restored.
            If GlobalVars.RunInfo.VoV.VoVOption = "SingleSummary" And DatasetRestored = False Then

                Dim hndl As IOverlaySplashScreenHandle = Nothing

                ' Service or task runs that are not web API or web export calls process with no
                ' overlay. Otherwise a progress panel is shown, and the Finally closes it even
                ' when processing throws.
                If (GlobalVars.RunInfo.ServiceProcess Or GlobalVars.RunInfo.TaskProcess) AndAlso Not GlobalVars.RunInfo.WebAPI AndAlso Not GlobalVars.RunInfo.WebExport Then

                    Call ProcessViewOfViews.ProcessVoVDataSet()

                Else

                    Try
                        hndl = ShowProgressPanel()
                        Call ProcessViewOfViews.ProcessVoVDataSet()

                    Finally
                        CloseProgressPanel(hndl)
                    End Try


                End If

            End If

            ' The window title and CQVFileName switch from the last queued view to the overall job
            ' name.
            GlobalVars.CQVFileName = GlobalVars.VoVJobName
            Me.Text = GetFormText(GlobalVars.CQVFileName)
            ' Group totals and formula report fields start empty and are rebuilt from the list
            ' filled below.
            GlobalVars.GroupTotalsInfo = New ArrayList
            GlobalVars.FormulaReportFields.Clear()
            ' Each VoV job adds one entry to both the field list and the views combo.
            ' SingleSummary uses just the file name. Other options append the summary type to the
            ' full view name, so a view C:\V\a.cqv with type Sum gives "C:\V\a.cqv_Sum".
            For i As Integer = 0 To GlobalVars.RunInfo.VoV.VoVJobs.Count - 1


                Dim NewListItem As New DevExpress.XtraEditors.Controls.ImageListBoxItem

                NewListItem.ImageOptions.ImageIndex = ParameterLibraryRenameMenuImageIndex

                If GlobalVars.RunInfo.VoV.VoVOption = "SingleSummary" Then

                    NewListItem.Value = Path.GetFileName(GlobalVars.RunInfo.VoV.VoVJobs.Item(i).ViewName)
                    lstReportFields.Items.Add(NewListItem)
                    CmbVoVViews.Properties.Items.Add(NewListItem.Value)
                Else
                    NewListItem.Value = GlobalVars.RunInfo.VoV.VoVJobs.Item(i).ViewName + "_" + GlobalVars.RunInfo.VoV.VoVJobs.Item(i).VoVSummaryType
                    lstReportFields.Items.Add(NewListItem)
                    CmbVoVViews.Properties.Items.Add(NewListItem.Value)
                End If

            Next

            ' Formula fields are listed only in SingleSummary mode. In other modes the loop adds
            ' nothing.
            For i As Integer = 0 To GlobalVars.RunInfo.VoV.FormulaFields.Count - 1
                If GlobalVars.RunInfo.VoV.VoVOption = "SingleSummary" Then
                    lstReportFields.Items.Add(GlobalVars.RunInfo.VoV.FormulaFields.Item(i))
                End If
            Next
            ' FormulaReportFields receives the text of every list entry, both view names and
            ' formula fields, in list order.
            For i As Integer = 0 To lstReportFields.Items.Count - 1
                'Add formula fields to reportlist
                Dim ListStr As String = lstReportFields.Items.Item(i).Value.ToString
                GlobalVars.FormulaReportFields.Add(ListStr)
            Next

            ' Client-side formulas run only on freshly processed data, not on a restored dataset.
            If DatasetRestored = False Then
                Call ClientSideFormulas.ProcessVDMFormulas("VoV", GlobalVars.AppConnections.BindingTableFiltered)
            End If

            Call ClearDvgs()


            ' This binding holds for SingleSummary. The other modes rebind the grid further down
            ' once their combined table exists.
            dvgReportResults.DataSource = GlobalVars.AppConnections.BindingTableFiltered

            ApplyVoVMemStream()

            ' The pivot reads the summary table when SummaryPivotTable is set, and the detail
            ' table otherwise. RetrieveFields rebuilds the pivot fields from that source before
            ' the saved layout and the date formatting below are applied to them.
            If GlobalVars.RunInfo.VoV.SummaryPivotTable = True Then
                pvtDetails.DataSource = SummaryBindingTable
                pvtDetails.RetrieveFields()
            Else
                pvtDetails.DataSource = GlobalVars.AppConnections.BindingTableFiltered
                pvtDetails.RetrieveFields()
            End If

            If GlobalVars.RunInfo.VoV.VoVOption = "SingleSummary" Then
                Call ApplyPivotMemStream(GlobalVars.RunInfo.VoV)
            End If

            ' DateTime pivot fields are shown as short dates ("d"). A failure here only skips the
            ' formatting.
            Try
                For Each PVField As DevExpress.XtraPivotGrid.PivotGridField In pvtDetails.Fields
                    If PVField.DataType.FullName = GetType(System.DateTime).FullName Then
                        PVField.ValueFormat.FormatType = DevExpress.Utils.FormatType.DateTime
                        PVField.ValueFormat.FormatString = "d"
                    End If
                Next
            Catch ex As Exception

            End Try

            Call ApplyChartMemStream(GlobalVars.RunInfo.VoV)




            ' The caption follows the filter-header visibility left by the restored pivot layout.
            If pvtDetails.OptionsView.ShowFilterHeaders = False Then
                btnHidePivotFilter.Caption = "Unhide Filter Bar"

            Else
                btnHidePivotFilter.Caption = "Hide Filter Bar"
            End If



            ' Column order, hiding and formatting are applied in this order, all driven by the VoV
            ' definition.
            Call ProcessViewOfViews.SetVoVColumnOrder()

            Call Me.HideViewColumns(GlobalVars.RunInfo.VoV)

            Call FormatDataGridViews.FormatDVGFields(GlobalVars.RunInfo.VoV)

            ' For a restored dataset, the second best-fit argument is true only when a summary
            ' table exists and has columns.
            If DatasetRestored Then
                ShowDetailsTabForLoadedData()
                ApplyBestFitAllOnTableSelection(True, GlobalVars.dtSummaryFiltered IsNot Nothing AndAlso GlobalVars.dtSummaryFiltered.Columns.Count > 0)
            End If


            ' Errors from group totals are swallowed, so the rest of the display still completes.
            If GlobalVars.RunInfo.VoV.GroupTotals = True Then
                Try

                    Call ProcessGroupTotals()
                Catch ex As Exception

                End Try


            End If

            ' The Visualize category and page are shown only when the VoV defines visualizations.
            If GlobalVars.RunInfo.VoV.Visualize.Count > 0 Then
                VisualizeCategory.Visible = True
                RbnPageVisualize.Visible = True
            Else
                VisualizeCategory.Visible = False
                RbnPageVisualize.Visible = False

            End If

            ' Tables are always taken from index 0, so the loop removes them one by one until the
            ' set is empty or the first one cannot be removed. Reset then clears the rest.
            If GlobalVars.RunInfo.VoV.VoVOption = "SingleSummary" Then
                While GlobalVars.dsVoV.Tables.Count > 0
                    Dim tbl As DataTable = GlobalVars.dsVoV.Tables.Item(0)
                    If GlobalVars.dsVoV.Tables.CanRemove(tbl) Then
                        GlobalVars.dsVoV.Tables.Remove(tbl)
                    Else
                        Exit While
                    End If
                End While

                GlobalVars.dsVoV.Reset()

                ' The default control is applied after the per-view tables are gone. The hit count
                ' below then uses the bound table for SingleSummary.
                ApplyDefaultControl(GlobalVars.RunInfo.VoV)
            Else

                ' A restored dataset is rebound as it stands, with no union, link or selection
                ' step.
                If DatasetRestored Then
                    dvgReportResults.DataSource = GlobalVars.AppConnections.BindingTableFiltered

                    ApplyDetailDataTypeImages(dvgReportResults.DataSource)

                ElseIf GlobalVars.RunInfo.VoV.VoVSettings.UnionAll = True Then

                    Dim MergedTable As DataTable

                    ' Without MergeColumns, each column is prefixed with its table name, so tables
                    ' A and B that both hold Amount give A_Amount and B_Amount. Merge with
                    ' MissingSchemaAction.Add then keeps them as separate columns, and rows from
                    ' one table leave the other table's columns empty. With MergeColumns,
                    ' same-named columns share a single column.
                    If GlobalVars.RunInfo.VoV.VoVSettings.MergeColumns = False Then
                        'Rename columns to prevent duplicates
                        For i As Integer = 0 To GlobalVars.dsVoV.Tables.Count - 1
                            For j As Integer = 0 To GlobalVars.dsVoV.Tables(i).Columns.Count - 1
                                GlobalVars.dsVoV.Tables(i).Columns(j).ColumnName = GlobalVars.dsVoV.Tables(i).TableName & "_" & GlobalVars.dsVoV.Tables(i).Columns(j).ColumnName
                            Next
                        Next
                    End If

                    ' MergedTable is Tables(0) itself, not a copy, so each Merge grows that table
                    ' in place, keeping changes (preserveChanges True) and adding missing columns.
                    MergedTable = GlobalVars.dsVoV.Tables(0)
                    UnionFirstTableRows = MergedTable.Rows.Count
                    For i As Integer = 1 To GlobalVars.dsVoV.Tables.Count - 1
                        MergedTable.Merge(GlobalVars.dsVoV.Tables(i), True, MissingSchemaAction.Add)

                    Next
                    ' The merged table becomes the details table, the binding table and the
                    ' filtered binding table, all the same object.
                    GlobalVars.dtDVDetails = MergedTable
                    GlobalVars.AppConnections.BindingTable = MergedTable
                    GlobalVars.AppConnections.BindingTableFiltered = MergedTable

                    dvgReportResults.DataSource = GlobalVars.AppConnections.BindingTableFiltered

                    ApplyDetailDataTypeImages(dvgReportResults.DataSource)

                ElseIf GlobalVars.RunInfo.VoV.ReportTables.Count > 0 Then

                    ' With report tables defined, the dataset is processed here, each per-view
                    ' table is copied to SQL Server, and the tables are joined there with the link
                    ' statement.
                    GlobalVars.AppConnections.SetMDSConnection()
                    Dim sql As String = ""

                    Try

                        Dim hndl As IOverlaySplashScreenHandle = Nothing

                        If (GlobalVars.RunInfo.ServiceProcess Or GlobalVars.RunInfo.TaskProcess) AndAlso Not GlobalVars.RunInfo.WebAPI AndAlso Not GlobalVars.RunInfo.WebExport Then

                            Call ProcessViewOfViews.ProcessVoVDataSet()

                        Else

                            Try
                                hndl = ShowProgressPanel()
                                Call ProcessViewOfViews.ProcessVoVDataSet()

                            Finally
                                CloseProgressPanel(hndl)
                            End Try


                        End If


                        ' The "#" destination is a session-local temp table on SQL Server.
                        ' Creation, bulk copy and the final SELECT must therefore all run on this
                        ' one open connection, and closing it drops the tables.
                        Using GlobalVars.AppConnections.MDSConnection
                            Dim command As Microsoft.Data.SqlClient.SqlCommand = GlobalVars.AppConnections.MDSConnection.CreateCommand()

                            GlobalVars.AppConnections.MDSConnection.Open()

                            ' The link statement is built before the loop and supplies everything
                            ' after FROM in the final query.
                            Dim LinkSQL As String = VDMLinking.CreateVoVLinkStatement()

                            For i As Integer = 0 To GlobalVars.dsVoV.Tables.Count - 1
                                Dim TableName As String
                                Try
                                    TableName = GlobalVars.dsVoV.Tables(i).TableName

                                    GlobalVars.CreateSQLTable(GlobalVars.dsVoV.Tables(i), GlobalVars.AppConnections.MDSConnection, TableName)

                                    Try

                                        Using bulkCopy As New Microsoft.Data.SqlClient.SqlBulkCopy(GlobalVars.AppConnections.MDSConnection)
                                        ' A timeout of 0 lets the bulk copy run with no time
                                        ' limit. The same value on the command below lets the join
                                        ' run with no limit.
                                        bulkCopy.BulkCopyTimeout = 0 ' seconds
                                        bulkCopy.DestinationTableName = "[#" + TableName + "]"

                                        ' A failure to create or fill one table is passed on to
                                        ' the outer handler, which logs it with code 4000 and
                                        ' falls back to
                                        ' SelectVoVDataSet.
                                        bulkCopy.WriteToServer(GlobalVars.dsVoV.Tables(i))
                                        End Using
                                    Catch ex As Exception
                                        ' The exception is rethrown unchanged.
                                        Throw
                                    End Try


                                Catch ex As Exception
                                    Throw
                                End Try
                            Next

                            sql = "SELECT * FROM " + LinkSQL

                            command = GlobalVars.AppConnections.MDSConnection.CreateCommand()

                            command.CommandText = sql
                            command.CommandTimeout = 0

                            Dim da As New Microsoft.Data.SqlClient.SqlDataAdapter
                            da.SelectCommand = command
                            ' The joined result is read into a new DataTable, which replaces the
                            ' previous details table.
                            GlobalVars.dtDVDetails = New DataTable
                            da.Fill(GlobalVars.dtDVDetails)
                            GlobalVars.AppConnections.MDSConnection.Close()

                        End Using


                        ' Only the filtered binding table is pointed at the join result.
                        ' BindingTable is not changed in this branch.
                        GlobalVars.AppConnections.BindingTableFiltered = GlobalVars.dtDVDetails
                        dvgReportResults.DataSource = GlobalVars.AppConnections.BindingTableFiltered
                    Catch ex As Exception
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.VoV.ViewName, "Error linking VoV tables: " & ex.Message, False, "ProcessVoVQueue", "Error", 4000, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        ' The connection is closed before the fallback selection runs.
                        GlobalVars.AppConnections.MDSConnection.Close()
                        SelectVoVDataSet()
                    End Try

                Else
                    ' With neither a union nor report tables, the combined data comes from
                    ' SelectVoVDataSet.
                    SelectVoVDataSet()


                End If

                ApplyDefaultControl(GlobalVars.RunInfo.VoV)

                ' Selecting the first list entry, normally the first view, sets the initial
                ' selection.
                lstReportFields.SelectedIndex = 0

            End If

            ' The advanced query text is cleared and its option turned off for a view-of-views
            ' result.
            Me.txtSQLAdvancedDetails.Text = ""
            Me.chkUseAdvancedQuery.Checked = False

            ' Each marker below sits in its own Try, so a null table or an empty control skips
            ' only that marker. Apart from Summary, the asterisks are only added and never removed
            ' here.
            Try
                If GlobalVars.AppConnections.BindingTableFiltered.Rows.Count > 0 Then
                    nbiDetails.Caption = "Detail *"
                End If
            Catch ex As Exception

            End Try

            Try
                If GlobalVars.dtSummaryFiltered.Rows.Count > 0 Then
                    nbiSummary.Caption = "Summary *"
                Else
                    nbiSummary.Caption = "Summary"
                End If
            Catch ex As Exception

            End Try

            Try
                ' The Pivot marker needs more than one pivot row.
                If pvtDetails.Cells.RowCount > 1 Then
                    nbiPivot.Caption = "Pivot *"
                End If
            Catch ex As Exception

            End Try

            Try
                If ChartControl1.Series.Count > 0 Then
                    nbiCharting.Caption = "Charting *"
                End If
            Catch ex As Exception

            End Try

            Try
                If GlobalVars.RunInfo.VoV.FinishedReport.Count > 0 Then
                    NavBarItemFinishedReporting.Text = "Finished Reports *"
                    nbiFinishedReportingDesigner.Caption = "Finished Reports Designer *"
                    nbiFinishedReportingViewer.Caption = "Finished Reports Viewer *"
                End If
            Catch ex As Exception

            End Try

            Try
                If GlobalVars.RunInfo.VoV.Visualize.Count > 0 Then
                    NavBarItemVisualize.Text = "Visualize *"
                    nbiVisualizeDesigner.Caption = "Visualize Designer *"
                    nbiVisualizeViewer.Caption = "Visualize Viewer *"

                End If
            Catch ex As Exception

            End Try

            Try
                If TxtNotes.Text <> "" Then
                    nbiNotes.Caption = "Notes *"
                End If
            Catch ex As Exception

            End Try

            Try
                If chkUseAdvancedQuery.Checked Then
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

            ' Detail type images are applied for SingleSummary and whenever the VoV has VDM source
            ' tables.
            If GlobalVars.RunInfo.VoV.VoVOption = "SingleSummary" Or GlobalVars.RunInfo.VoV.VDMSourceTables.Count > 0 Then
                Call ApplyDetailDataTypeImages(GlobalVars.AppConnections.BindingTableFiltered)
            End If

            PrepBadges()

            Try
                ' Elapsed time runs from StartSearchTime. At 95 seconds, the caption reads "95
                ' Seconds/1.58 Minutes" (N0 and N2 formatting).
                TotalSearchTime = DateTime.Now - StartSearchTime

                Dim RowString As String = ""

                If GlobalVars.RunInfo.VoV.VoVOption = "SingleSummary" Then
                    GlobalVars.RunInfo.DetailCount = GlobalVars.AppConnections.BindingTableFiltered.Rows.Count
                    tssRowCount.Caption = "Total Hits: " & GlobalVars.AppConnections.BindingTableFiltered.Rows.Count & " (" & TotalSearchTime.TotalSeconds.ToString("N0") & " Seconds/" & TotalSearchTime.TotalMinutes.ToString("N2") & " Minutes)"
                    RowString = "Total Hits: " & GlobalVars.AppConnections.BindingTableFiltered.Rows.Count & " (" & TotalSearchTime.TotalSeconds.ToString("N0") & " Seconds/" & TotalSearchTime.TotalMinutes.ToString("N2") & " Minutes)"
                Else
                    ' Other modes join the per-table row counts with "/", so tables of 120, 40 and
                    ' 7 rows give "120/40/7", and each count is added to DetailCount. For a union,
                    ' the first count is the pre-merge value from UnionFirstTableRows. With no
                    ' tables at all, the filtered table's row count is used instead.
                    Dim RowCount As String = ""
                    For i As Integer = 0 To GlobalVars.dsVoV.Tables.Count - 1
                        Dim TableRows As Integer = GlobalVars.dsVoV.Tables.Item(i).Rows.Count
                        If i = 0 AndAlso UnionFirstTableRows >= 0 Then TableRows = UnionFirstTableRows
                        If i = 0 Then
                            RowCount = TableRows
                        Else
                            RowCount &= "/" & TableRows
                        End If
                        GlobalVars.RunInfo.DetailCount += TableRows
                    Next
                    If RowCount <> "" Then
                        tssRowCount.Caption = "Total Hits: " & RowCount & " (" & TotalSearchTime.TotalSeconds.ToString("N0") & " Seconds/" & TotalSearchTime.TotalMinutes.ToString("N2") & " Minutes)"
                        RowString = "Total Hits: " & RowCount & " (" & TotalSearchTime.TotalSeconds.ToString("N0") & " Seconds/" & TotalSearchTime.TotalMinutes.ToString("N2") & " Minutes)"
                    Else
                        GlobalVars.RunInfo.DetailCount = GlobalVars.AppConnections.BindingTableFiltered.Rows.Count
                        tssRowCount.Caption = "Total Hits: " & GlobalVars.AppConnections.BindingTableFiltered.Rows.Count & " (" & TotalSearchTime.TotalSeconds.ToString("N0") & " Seconds/" & TotalSearchTime.TotalMinutes.ToString("N2") & " Minutes)"
                        RowString = "Total Hits: " & GlobalVars.AppConnections.BindingTableFiltered.Rows.Count & " (" & TotalSearchTime.TotalSeconds.ToString("N0") & " Seconds/" & TotalSearchTime.TotalMinutes.ToString("N2") & " Minutes)"
                    End If

                End If

                ' The completion entry is logged with code 51, the view name and the hit text
                ' built above.
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "View Completed with " & RowString, False, "EndDetailProcess", "Success", 51, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))

            Catch ex As Exception

            End Try

            ' For a restored dataset, the search UI is put back to its idle state: progress
            ' hidden, timers stopped and the save-with-data button updated.
            If DatasetRestored Then
                GlobalVars.AppConnections.SearchInProgress = False


                Me.ProgressBar1.EditValue = 0
                Me.ProgressBar1.Visibility = DevExpress.XtraBars.BarItemVisibility.Never


                btnAbortSearch.Visibility = DevExpress.XtraBars.BarItemVisibility.Always

                tmrVDM.Enabled = False
                tmrSearch.Stop()

                UpdateSaveWithDataButtonState()
            End If

            ' Scheduled, master and SS runs export the job and post-process it.
            If GlobalVars.RunInfo.Schedule = True Or GlobalVars.RunInfo.MasterJob = True Or GlobalVars.RunInfo.SS = True Then

                GlobalVars.RunInfo.SchedulerJob.Job.Export()

                Call SchedulerPostProcessing()

                If Not GlobalVars.RunInfo.SchedulerJob.Schedule Is Nothing Then
                    ' A schedule is counted in SchedulesRan only the first time it runs;
                    ' SchedulesThatRan records the schedules already counted.
                    If Not GlobalVars.RunInfo.SchedulesThatRan.Contains(GlobalVars.RunInfo.SchedulerJob.Schedule) Then
                        GlobalVars.Usage.SchedulesRan += 1
                        GlobalVars.RunInfo.SchedulesThatRan.Add(GlobalVars.RunInfo.SchedulerJob.Schedule)
                    End If
                End If

                ' A normal scheduled job goes back to the scheduler as type "Schedule". A master
                ' job clears the type and starts with a fresh dsVoV before ProcASJob is called.
                If GlobalVars.RunInfo.MasterJob = False Then
                    GlobalVars.RunInfo.Type = "Schedule"


                    ProcASJob(True)
                ElseIf GlobalVars.RunInfo.MasterJob = True Then
                    GlobalVars.RunInfo.Type = ""
                    GlobalVars.dsVoV = New DataSet
                    ProcASJob(True)

                Else
                    Call ResetForm()
                End If

            End If

        End If
    End Sub

    ''' <summary>
    ''' The calendar is reloaded only when the scheduler is file-based, not SQL-based. The read
    ''' stream is reopened, a new storage is built with the custom field mappings and loaded from
    ''' the file, and the scheduler is switched to it. With UpdateWrite, the write stream is
    ''' reopened as well.
    ''' </summary>
    Private Sub GetUpdatedCalendar(Optional UpdateWrite As Boolean = False)
        If GlobalVars.VDMSettings.SchedulerUseSQL = False Then
            Try
                ' Code 6081 is logged as Info before the read. Any failure in the block is logged
                ' with code 6080 and is not rethrown.
                GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Reading Calendar File", False, "", "Info", 6081, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))

                SchedulerVariables.SchedulerFile.Close()
                ' The path is plain concatenation, so CalendarLocation must end with a directory
                ' separator. FileShare.ReadWrite lets other processes keep the shared calendar
                ' open meanwhile. It is opened before the old storage is disposed, so a missing or
                ' locked calendar leaves the control on its storage.
                SchedulerVariables.SchedulerFile = New FileStream(GlobalVars.VDMSettings.CalendarLocation & "CALENDAR", FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                SchedulerDataStorage1.Dispose()
                SchedulerDataStorage1 = New SchedulerDataStorage()

                ' Each mapping links a custom appointment field to a storage data field, such as
                ' Jobs to DataFieldOne. The mappings are added before LoadFromXml so that the
                ' loaded appointments carry these fields.
                SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("Jobs", "DataFieldOne"))
                SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("Failed", "DataFieldTwo"))
                SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("LastRun", "DataFieldThree"))
                SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("FailedExecutions", "DataFieldFour"))
                SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("RunningFromService", "DataFieldFive"))
                SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("CompletedTimes", "DataFieldSix"))
                SchedulerDataStorage1.Appointments.CustomFieldMappings.Add(New AppointmentCustomFieldMapping("CompletedStartTimes", "DataFieldSeven"))


                ' Reading starts at the beginning of the file, so the whole XML calendar is
                ' parsed.
                SchedulerVariables.SchedulerFile.Position = 0

                SchedulerDataStorage1.Appointments.LoadFromXml(SchedulerVariables.SchedulerFile)
                ' Refresh repaints the control with the new storage, and RefreshData reloads its
                ' appointments.
                ASScheduler.DataStorage = SchedulerDataStorage1
                ASScheduler.Refresh()

                ASScheduler.RefreshData()

                If UpdateWrite Then
                    ' The write stream is closed and reopened with the same sharing mode, so later
                    ' writes go to the current file.
                    SchedulerVariables.SchedulerWriteFile.Close()

                    SchedulerVariables.SchedulerWriteFile = New FileStream(GlobalVars.VDMSettings.CalendarLocation & "CALENDAR", FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                End If
            Catch ex As Exception
                GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Error reading Calendar: " & ex.Message, False, "", "Error", 6080, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))

            End Try
        End If
    End Sub
#End Region



End Class
