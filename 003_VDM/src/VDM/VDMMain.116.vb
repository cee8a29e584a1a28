' Runs the last stage of a view-of-views run. While the VoV queue still holds jobs, it loads the
' next saved view, switches the data manager to that view's connection and starts its search. Once
' the queue is empty, it fills the form with the collected results: the job list, the detail grid
' and the pivot. It then either rebuilds the display tables for a Portfolio run or combines the
' per-job tables in VDMDataSet, by an in-memory merge or by a SQL Server bulk-copy round trip.
' Scheduled, master and SS runs then export and execute the view again; Option Compare Text makes
' the = and <> string tests here case-insensitive.
Option Compare Text
Option Strict Off
Option Explicit On

Imports DevExpress.Charts.Model
Imports DevExpress.LookAndFeel.Design
Imports DevExpress.Office
Imports DevExpress.Office.Utils
Imports DevExpress.Pdf
Imports DevExpress.Utils
Imports DevExpress.XtraBars.Alerter
Imports DevExpress.XtraCharts
Imports DevExpress.XtraCharts.Designer
Imports DevExpress.XtraEditors
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Layout
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraRichEdit.Layout
Imports DevExpress.XtraRichEdit.Utils
Imports DevExpress.XtraSpellChecker.Parser
Imports DevExpress.XtraSplashScreen
Imports Newtonsoft.Json.Linq
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.IO
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.ServiceProcess
Imports System.Xml.Schema
Imports System.Xml.Serialization
Imports VDM.UpgradePhase3

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private Sub Step16()
        ' Each pass through this branch takes one job with NextJob and hands control to
        ' VDMInitiateSearch. So Step16 is re-entered once per job until the queue is empty, and
        ' then the Else branch builds the combined result.
        If VDMForm.VoVQ.Jobs.Count > 0 Then
            VDMForm.Type = "Execute VoV"
            ResetForm()
            VDMForm.View = LoadSavedView(VDMForm.VoVQ.NextJob)
            View.Format_View_Detail_Grid(VDMForm.View, False)
            ' TempViewName tracks the job being run and is set back to OriginalViewName once the
            ' queue is drained.
            TempViewName = VDMForm.View.ViewName
            If VDMForm.VoV.ViewConnectionList.Count > 0 Then
                For i As Integer = 0 To VDMForm.VoV.ViewConnectionList.Count - 1
                    ' Each entry has the form view-file-name**connection-name. For example,
                    ' "Sales.vdm**ConnA" splits into s(0)="Sales.vdm" and s(1)="ConnA". An entry
                    ' with no "**" gives a one-element array, so s(1) would throw once its name
                    ' matches.
                    Dim s() As String = Split(VDMForm.VoV.ViewConnectionList.Item(i), "**")
                    ' Only the file name of the job's view is compared, so a view matches whatever
                    ' folder it was saved in. Because of Option Compare Text, "SALES.VDM" also
                    ' matches "Sales.vdm".
                    If s(0) = Path.GetFileName(VDMForm.View.ViewName) Then
                        If VDMDM.Exists(s(1)) Then
                            VDMDM.SetConnection(s(1))
                        Else
                            ' An unknown connection is added and opened before it is selected.
                            ' Exit For then stops at the first matching entry, so later duplicates
                            ' for the same view are ignored.
                            VDMDM.AddConnection(s(1))
                            VDMDM.OpenConnection(s(1))
                            VDMDM.SetConnection(s(1))
                        End If
                        Exit For
                    End If
                Next
            End If
            VDMInitiateSearch()
        Else
            ClearFindDetailResults()
            lstReportFields.Items.Clear()
            MCount = 0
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
            ' The flag is cleared before the reset so the first stored connection is restored only
            ' once per auto-execute. If no connections exist, the current selection is left as it
            ' is.
            If SetConnectionOnAutoExecute = True Then

                SetConnectionOnAutoExecute = False

                If VDMDM.Connections.Count > 0 Then
                    VDMDM.SelectedConnection = VDMDM.Connections.Item(0).ConnectionName
                    VDMDM.SetConnection(VDMDM.SelectedConnection)
                End If
            End If

            Me.MCount = 0
            If VDMForm.VoV.VoVOption = "Portfolio" Then

                    Dim sp As IOverlaySplashScreenHandle = Nothing
                    ' Service or task processes that are neither WebAPI nor WebExport run without
                    ' a splash overlay. All other runs show progress, and the Finally block closes
                    ' it even if Repopulate_List throws.
                    If (VDMForm.ServiceProcess Or VDMForm.TaskProcess) AndAlso Not VDMForm.WebAPI AndAlso Not VDMForm.WebExport Then
                        Repopulate_List()
                    Else
                        Try
                            sp = ShowProgress()
                            Repopulate_List()
                        Finally
                            CloseProgress(sp)
                        End Try
                    End If

            End If
            TempViewName = OriginalViewName
            Me.Text = GetFormText(TempViewName)
            FormulaCollectionAll = New ArrayList
            AllFields.Clear()

            For i = 0 To VDMForm.VoV.VoVJobs.Count - 1
                Dim TempItem As New DevExpress.XtraEditors.Controls.ImageListBoxItem
                TempItem.ImageOptions.ImageIndex = 42
                ' Portfolio runs list each job by its view file name only. Other runs list the
                ' full ViewName joined to the job's VoVSummaryType with a dot, so the same view
                ' with two summary types appears twice.
                If VDMForm.VoV.VoVOption = "Portfolio" Then
                    TempItem.Value = Path.GetFileName(VDMForm.VoV.VoVJobs.Item(i).ViewName)
                    lstReportFields.Items.Add(TempItem)
                    CmbVoVViews.Properties.Items.Add(TempItem.Value)
                Else
                    TempItem.Value = VDMForm.VoV.VoVJobs.Item(i).ViewName & "." & VDMForm.VoV.VoVJobs.Item(i).VoVSummaryType
                    Dim TempAdd As Integer = lstReportFields.Items.Add(TempItem)
                    Dim TempInt As Integer = CmbVoVViews.Properties.Items.Add(TempItem.Value)
                End If
            Next

            ' Formula fields are listed only for Portfolio runs. In other modes this loop runs but
            ' adds nothing.
            For i = 0 To VDMForm.VoV.FormulaFields.Count - 1
                If VDMForm.VoV.VoVOption = "Portfolio" Then
                    Dim TempAdd As Integer = lstReportFields.Items.Add(VDMForm.VoV.FormulaFields.Item(i))
                End If
            Next

            ' AllFields is rebuilt from the list box values, so it holds exactly the job names and
            ' formula fields added above, in the same order.
            For i = 0 To lstReportFields.Items.Count - 1
                Dim TempItem As String = lstReportFields.Items.Item(i).Value.ToString
                AllFields.Add(TempItem)
            Next

            WriteToDebugLogFile("Execute VoV", VDMDM.BindingTableFiltered)

            ClearFindDetailResults()
            dvgReportResults.DataSource = VDMDM.BindingTableFiltered
            CurrentFindDetailResultsViewState()

            ' The pivot is bound to the summary table or the filtered detail table. RetrieveFields
            ' then rebuilds its field set from whichever source was chosen.
            If VDMForm.VoV.SummaryPivotTable = True Then
                pvtDetails.DataSource = SummaryBindingTable
                pvtDetails.RetrieveFields()
            Else
                pvtDetails.DataSource = VDMDM.BindingTableFiltered
                pvtDetails.RetrieveFields()
            End If

            If VDMForm.VoV.VoVOption = "Portfolio" Then
                Me.ApplyPivotMemStream(VDMForm.VoV)
            End If

            Try
                ' Decimal columns get two-decimal numeric formatting, so 1234.5 displays as
                ' 1,234.50 in a culture that uses commas for thousands. The empty Catch lets
                ' loading continue if a field cannot be formatted.
                For Each thisField As PivotGridField In pvtDetails.Fields
                    If thisField.DataType.FullName = "System.Decimal" Then
                        thisField.ValueFormat.FormatType = FormatType.Numeric
                        thisField.ValueFormat.FormatString = "n2"
                    End If
                Next
            Catch ex As Exception
            End Try

            LoadFieldCalculations(VDMForm.VoV)
            ' The button caption offers the opposite of the current filter-header state, so hidden
            ' headers show "Show Filter".
            If pvtDetails.OptionsView.ShowFilterHeaders = False Then
                btnHidePivotFilter.Caption = "Show Filter"
            Else
                btnHidePivotFilter.Caption = "Hide Filter"
            End If

            CurrentPivotTableViewState()
            LoadPivots(VDMForm.VoV)
            Report.LoadInWorkReportDetails(VDMForm.VoV)
            ' A failure while loading totals is swallowed, so the rest of the form still loads.
            If VDMForm.VoV.GroupTotals = True Then
                Try
                    LoadVDMTotals()
                Catch ex As Exception
                End Try
            End If
            If VDMForm.VoV.Visualize.Count > 0 Then
                VisualizeCategory.Visible = True
                RbnPageVisualize.Visible = True
            Else
                VisualizeCategory.Visible = False
                RbnPageVisualize.Visible = False
            End If

            If VDMForm.VoV.VoVOption = "Portfolio" Then
                ' Tables are removed from the front one at a time. Exit Do stops the loop when a
                ' table cannot be removed, because otherwise Tables(0) would stay the same and the
                ' loop would never end.
                Do While VDMDataSet.Tables.Count > 0
                    Dim tbl As DataTable = VDMDataSet.Tables(0)
                    If VDMDataSet.Tables.CanRemove(tbl) Then
                        VDMDataSet.Tables.Remove(tbl)
                    Else
                        Exit Do
                    End If
                Loop

                VDMDataSet.Reset()
                DisplayTables(VDMForm.VoV)
            Else
                If VDMForm.VoV.VoVSettings.UnionAll Then
                    Dim mergedDataTableDetail As DataTable
                    ' Without MergeColumns, each column is renamed TableName.ColumnName: column ID
                    ' in table Orders becomes Orders.ID. Columns from different tables then never
                    ' share a name, so the merge below puts each table's values in its own
                    ' columns.
                    If (Not VDMForm.VoV.VoVSettings.MergeColumns) Then 'these change the columns names but i believe the data merges proper if this is false
                        For i As Integer = 0 To VDMDataSet.Tables.Count - 1

                            For k As Integer = 0 To VDMDataSet.Tables(i).Columns.Count - 1

                                VDMDataSet.Tables(i).Columns(k).ColumnName = VDMDataSet.Tables(i).TableName & "." & VDMDataSet.Tables(i).Columns(k).ColumnName

                            Next

                        Next
                    End If

                    ' No copy is made here, so the first table in VDMDataSet is itself the merge
                    ' target and grows in place. MissingSchemaAction.Add adds any column the
                    ' target lacks.
                    mergedDataTableDetail = VDMDataSet.Tables(0)

                    For i As Integer = 1 To VDMDataSet.Tables.Count - 1
                        mergedDataTableDetail.Merge(VDMDataSet.Tables(i), True, MissingSchemaAction.Add)
                    Next

                    mergedDataTable = mergedDataTableDetail
                    VDMDM.BindingTable = mergedDataTable
                    VDMDM.BindingTableFiltered = mergedDataTable
                    dvgReportResults.DataSource = VDMDM.BindingTableFiltered
                    ApplyDetailDataTypeImages(dvgReportResults.DataSource)
                ElseIf VDMForm.VoV.ReportTables.Count > 0 Then
                    'new way
                    VDMDM.SetMDSConnection()
                    Try
                        Dim sp As IOverlaySplashScreenHandle = Nothing
                        If (VDMForm.ServiceProcess Or VDMForm.TaskProcess) AndAlso Not VDMForm.WebAPI AndAlso Not VDMForm.WebExport Then
                            Repopulate_List()
                        Else
                            Try
                                sp = ShowProgress()
                                Repopulate_List()
                            Finally
                                CloseProgress(sp)
                            End Try
                        End If

                        ' The Using block disposes the MDS connection when the block ends. Later
                        ' use of VDMDM.MDSConnection depends on how SetMDSConnection supplies it.
                        Using VDMDM.MDSConnection
                            Dim sCommand As SqlClient.SqlCommand = VDMDM.MDSConnection.CreateCommand
                            VDMDM.MDSConnection.Open()
                            Dim tempSessionID As String = VDMPrep.GetSessionID()

                            ' Each result table is bulk-copied into a global temp table named
                            ' ##VDMVoV plus the table name. A failure on one table is swallowed,
                            ' so the remaining tables are still copied.
                            For i As Integer = 0 To VDMDataSet.Tables.Count - 1
                                Try
                                    Dim tabName As String = VDMDataSet.Tables(i).TableName
                                    Dim vdmID = AddVDMID(VDMDataSet.Tables(i), VDMDM.MDSConnection, tabName)
                                    Dim bulkCopy As New SqlClient.SqlBulkCopy(VDMDM.MDSConnection)
                                    ' A timeout of 0 lets the bulk copy run with no time limit.
                                    ' CommandTimeout 0 below does the same for the final query.
                                    bulkCopy.BulkCopyTimeout = 0
                                    bulkCopy.DestinationTableName = "[##VDMVoV" & tabName & "]"
                                    bulkCopy.WriteToServer(VDMDataSet.Tables(i))
                                Catch ex As Exception
                                End Try

                            Next
                            Dim command As String

                            ' The combined rows are read back from the global temp table named
                            ' after this session's ID. The grid is therefore bound to that
                            ' server-side result, not to the tables just copied.
                            command = "SELECT * FROM ##VDMDataSet" & tempSessionID

                            sCommand = VDMDM.MDSConnection.CreateCommand
                            sCommand.CommandText = command
                            sCommand.CommandTimeout = 0

                            Dim dataa As New SqlClient.SqlDataAdapter

                            dataa.SelectCommand = sCommand

                            mergedDataTable = New DataTable

                            dataa.Fill(mergedDataTable)
                            VDMDM.MDSConnection.Close()

                        End Using

                        VDMDM.BindingTableFiltered = mergedDataTable
                        dvgReportResults.DataSource = VDMDM.BindingTableFiltered
                    Catch ex As Exception
                        ' On any failure the user is alerted, the connection is closed and the
                        ' default detail table is loaded, so the grid still gets a source.
                        ShowMessageAlert(tmrAlert, VDMForm.VoV.ViewName, "The detail job failed. Error : " & ex.Message, False, "VDM Error", 2000, 4000, VDMDM.ReturnConnection(VDMDM.SelectedConnection))
                        VDMDM.MDSConnection.Close()
                        LoadDefaultDetailTable()
                    End Try
                Else
                    LoadDefaultDetailTable()
                End If

                DisplayTables(VDMForm.VoV)
                ' Selecting the first entry assumes the job list above is not empty.
                lstReportFields.SelectedIndex = 0
            End If

            txtSQLAdvancedDetails.Text = ""
            chkUseAdvancedQuery.Checked = False


            ' Each navigation caption below is changed only when its section has content;
            ' otherwise the existing caption stays. The Summary caption is the only one set in
            ' both cases.
            Try
                If VDMDM.BindingTableFiltered.Rows.Count > 0 Then
                    nbiDetails.Caption = "Detail"
                End If
            Catch ex As Exception
            End Try

            Try
                If VDMDT.Rows.Count > 0 Then
                    nbiSummary.Caption = "Summary Table"
                Else
                    nbiSummary.Caption = "Summary"
                End If
            Catch ex As Exception
            End Try


            Try
                If pvtDetails.Cells.RowCount > 1 Then

                    nbiPivot.Caption = "Pivot Table"

                End If
            Catch ex As Exception
            End Try

            Try
                If ChartControl1.Series.Count > 0 Then
                    nbiCharting.Caption = "Data Charting"
                End If
            Catch ex As Exception
            End Try

            Try
                If VDMForm.VoV.FinishedReport.Count > 0 Then
                    Me.NavBarItemFinishedReporting.Text = "Finished Reporting"
                    Me.nbiFinishedReportingDesigner.Caption = "Finished Reporting Designer"
                    Me.nbiFinishedReportingViewer.Caption = "Finished Reporting Viewer"
                End If
            Catch ex As Exception
            End Try

            Try
                If VDMForm.VoV.Visualize.Count > 0 Then
                    Me.NavBarItemVisualize.Text = "Visualize"
                    Me.nbiVisualizeDesigner.Caption = "Visualize Designer"
                    Me.nbiVisualizeViewer.Caption = "Visualize Viewer"
                End If
            Catch ex As Exception
            End Try

            Try
                ' Any note text marks the Notes item as "Notes (!)".
                If TxtNotes.Text <> "" Then
                    nbiNotes.Caption = "Notes (" & "!" & ")"
                End If
            Catch ex As Exception
            End Try

            Try
                If chkUseAdvancedQuery.Checked = True Then
                    NavPageAdvQuery.Caption = "A"
                End If
            Catch ex As Exception
            End Try


            Try
                If DvgTotalsView.RowCount > 0 Then
                    NavPageTotals.Caption = "T"
                End If
            Catch ex As Exception
            End Try

            ' Data-type images are applied to the filtered detail table for Portfolio runs, or
            ' when the VoV has source tables.
            If VDMForm.VoV.VoVOption = "Portfolio" Or VDMForm.VoV.VDMSourceTables.Count > 0 Then
                ApplyDetailDataTypeImages(VDMDM.BindingTableFiltered)
            End If


            LoadVisibleFields()

            Try
                Dim tempStr As String = ""

                ' Portfolio runs report the filtered row count with the elapsed seconds and
                ' minutes. Other runs list each table's row count joined by " - "; tables with 120
                ' and 45 rows give "120 - 45".
                If VDMForm.VoV.VoVOption = "Portfolio" Then
                    VDMForm.DetailCount = Me.VDMDM.BindingTableFiltered.Rows.Count
                    tempStr = "Row Count: " & VDMDM.BindingTableFiltered.Rows.Count & " - Processed in " & ElapsedTime.TotalSeconds.ToString("n2") & " Seconds" & " - " & ElapsedTime.TotalMinutes.ToString("n2") & " Minutes"
                Else
                    Dim TablesStr As String = ""
                    For i As Integer = 0 To VDMDataSet.Tables.Count - 1
                        If i = 0 Then
                            TablesStr = VDMDataSet.Tables(i).Rows.Count
                        Else
                            TablesStr = TablesStr & " - " & VDMDataSet.Tables(i).Rows.Count

                        End If
                        ' DetailCount is added to here rather than assigned, so the result
                        ' includes whatever value it held before this loop.
                        VDMForm.DetailCount += VDMDataSet.Tables(i).Rows.Count
                    Next
                    tempStr = TablesStr
                End If

                tssRowCount.Caption = tempStr

                ShowMessageAlert(tmrAlert, VDMForm.View.ViewName, "Detail Processed: " & tempStr, False, "Detail Loaded", 51, 51, VDMDM.ReturnConnection(VDMDM.SelectedConnection))

            Catch ex As Exception
            End Try

            If VDMForm.Schedule = True Or VDMForm.MasterJob = True Or VDMForm.SS Then
                VDMForm.SchedulerJob.Job.Export()
                LoadStartupLogFile()
                If Not VDMForm.SchedulerJob.Schedule Is Nothing Then
                    ' SchedulesThatRan ensures each schedule raises SchedulesRan only once,
                    ' however many times it completes.
                    If VDMForm.SchedulesThatRan.Contains(VDMForm.SchedulerJob.Schedule) = False Then
                        VDMUsage.SchedulesRan += 1
                        VDMForm.SchedulesThatRan.Add(VDMForm.SchedulerJob.Schedule)
                    End If
                End If

                ' A non-master scheduled run is re-executed with Type "Scheduled". A master job
                ' clears Type and starts from a fresh DataSet before re-executing.
                If VDMForm.MasterJob = False Then
                    VDMForm.Type = "Scheduled"
                    ExecuteView(True)
                ElseIf VDMForm.MasterJob = True Then
                    VDMForm.Type = ""
                    VDMDataSet = New DataSet
                    ExecuteView(True)
                Else
                    ResetForm()
                End If

            End If

        End If
    End Sub
End Class
End Namespace
