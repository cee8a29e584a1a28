' Finishes a search run and exports its results. DetailProc takes the detail and summary data
' already loaded into GlobalVars and does several things: it applies summary filtering and
' formulas, records timing and hit counts, and binds the pivot, summary grid and chart preview. It
' also restores the connection that was active before a saved-data search and decides which page
' to show. ExecuteDataWarehouse copies the filtered detail table and the filtered summary table
' into SQL Server tables. StartSearchTime must be set before DetailProc runs, because elapsed time
' is measured from it. Option Compare Text makes the string comparisons here case-insensitive,
' including the column-name, map-type and connection-type tests.
Option Compare Text

Imports DevExpress.Utils
Imports DevExpress.XtraPivotGrid
Imports Microsoft.Data.SqlClient

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Used only when the view has CSGrouping. It is filtered, then copied into both
    ''' dtSummaryFiltered and dtSummary, so those two tables end up as separate copies.
    ''' </summary>
    Private VDMDataGrouping As DataTable
    Private StartSearchTime As DateTime '  How Long the search took
    ''' <summary>
    ''' In a summary-only view this is measured twice: once before pivot binding for the usage
    ''' total, and again after BindSummary for the status caption.
    ''' </summary>
    Private TotalSearchTime As TimeSpan
    ''' <summary>
    ''' Set near the end of DetailProc, after the pivot fields have been retrieved and formatted.
    ''' </summary>
    Public PivotFieldCount As Integer

    ''' <summary>
    ''' Runs after the data is loaded. The order matters. Summary filtering and formulas run before
    ''' SummaryBindingTable is pointed at dtSummaryFiltered and bound. Hidden detail columns are
    ''' captured first so they can be re-hidden at the end. HasSavedData is copied into a local
    ''' first, because the global is cleared during connection cleanup but still decides the tab
    ''' shown afterwards. Errors in the status, pivot and summary-count blocks are caught, so the
    ''' remaining steps still run.
    ''' </summary>
    Private Sub DetailProc()
        'Preserve hasdata flag so search actions (Summary / Detail refresh) don't drop it 
        'when the user clicks a column header. It is cleared after the flow When the search is by saved data.
        Dim blnHasSavedData As Boolean = GlobalVars.HasSavedData

        ' ***********  convert JavaScript and Expressions into .net
        FinishFormatingDetail()

        ' Filled only by the detail branch or the summary-only branch, and used only in the log
        ' text.
        Dim DetailTimeMessage As String = ""
        'Apply Filtering
        If GlobalVars.VDMCSGroupedFieldsName.Count > 0 Then
            ' ProcessSummaryFilter is given VDMDataGrouping. Only when dtDVSummary has rows do
            ' copies of VDMDataGrouping replace the bound table and dtSummary. Otherwise the
            ' summary grid keeps its previous data source.
            If GlobalVars.RunInfo.View.CSGrouping Then
                SummaryFilter.ProcessSummaryFilter(VDMDataGrouping)
                If GlobalVars.dtDVSummary.Rows.Count > 0 Then
                    GlobalVars.dtSummaryFiltered = VDMDataGrouping.Copy
                    Me.dvgSummary.DataSource = GlobalVars.dtSummaryFiltered
                    GlobalVars.dtSummary = VDMDataGrouping.Copy
                End If
            Else
                ' Without CSGrouping, the filter works on dtSummary, and the grid is rebound to
                ' whatever dtSummaryFiltered holds once dtDVSummary has rows.
                SummaryFilter.ProcessSummaryFilter(GlobalVars.dtSummary)
                If GlobalVars.dtDVSummary.Rows.Count > 0 Then
                    Me.dvgSummary.DataSource = GlobalVars.dtSummaryFiltered
                End If
            End If

        End If
        'Turn off hidden columns
        Dim HiddenColumns As New List(Of String)
        ' Records which detail columns are hidden right now, so this visibility can be re-applied
        ' after formatting and binding when an expression filter is active.
        For intColCount As Integer = 0 To GlobalVars.DvgReportResultsColumnView.Columns.Count - 1
            If Not GlobalVars.DvgReportResultsColumnView.Columns(intColCount).Visible Then
                HiddenColumns.Add(GlobalVars.DvgReportResultsColumnView.Columns(intColCount).Name)
            End If
        Next
        'detail search message
        Try
            ' Elapsed time is taken here, before pivot and summary binding. The search timer is
            ' stopped at the same point.
            TotalSearchTime = Date.Now - StartSearchTime
            tmrSearch.Stop()
            If GlobalVars.RunInfo.View.SummaryOnlyView = False Then
                ' Snapshots the current DataView rows into dtDVDetails and stores the hit count on
                ' RunInfo.
                GlobalVars.dtDVDetails = GlobalVars.DVDetails.ToTable()
                GlobalVars.RunInfo.DetailCount = GlobalVars.DVDetails.Count
                ' Example: 125.4 seconds shows as "Total Hits: 500 (125 Seconds/2.09 Minutes)".
                ' The summary-only message further down formats its minutes the same way.
                tssRowCount.Caption = "Total Hits: " & GlobalVars.DVDetails.Count & " (" & TotalSearchTime.TotalSeconds.ToString("N0") & " Seconds/" & TotalSearchTime.TotalMinutes.ToString("N2") & " Minutes)"
                DetailTimeMessage = "Total Hits: " & GlobalVars.DVDetails.Count & " (" & TotalSearchTime.TotalSeconds.ToString("N0") & " Seconds/" & TotalSearchTime.TotalMinutes.ToString("N2") & " Minutes)"
                ' Logged with status "Success" and code 51. The summary-only path below logs
                ' "Info" with code 50.
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "View Completed with " & DetailTimeMessage, 0, "EndDetailProcess", "Success", 51, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
            End If
            ' Adds the minutes, rounded through the "N2" string and back. For example, 125.4
            ' seconds gives TotalMinutes 2.09, so 2.09 is added. This runs for summary-only views
            ' too. Any failure in this block sets VDMError to 1 but does not stop the method.
            GlobalVars.Usage.TotalSearchTime += CDbl(TotalSearchTime.TotalMinutes.ToString("N2"))

        Catch ex As Exception
            GlobalVars.AddViewError(ex.Message, "BindingData", "Error Setting Status Bar")
            GlobalVars.VDMError = 1
        End Try
        ' Formulas and expression columns go into dtSummaryFiltered before it becomes
        ' SummaryBindingTable and is bound further down.
        ClientSideFormulas.ProcessVDMFormulas("Summary", GlobalVars.dtSummaryFiltered)
        InsertExpressions("Summary", dvgSummary.MainView, GlobalVars.dtSummaryFiltered)
        'insert expression columns into summary 

        'Hide unselected columns
        HideViewColumns(GlobalVars.RunInfo.View)
        'bind details
        Try
            ' Both branches of SummaryOnlyView bind and format the pivot the same way.
            ' SummaryPivotTable picks SummaryBindingTable; otherwise the filtered binding table is
            ' used.
            If GlobalVars.RunInfo.View.SummaryOnlyView = False Then
                'See if we use All Data of Summary data for Pivot Table
                If GlobalVars.RunInfo.View.SummaryPivotTable Then
                    Me.pvtDetails.DataSource = SummaryBindingTable
                    pvtDetails.RetrieveFields()
                Else
                    Me.pvtDetails.DataSource = GlobalVars.AppConnections.BindingTableFiltered
                    pvtDetails.RetrieveFields()
                End If
                'set final formating
                FinishFormatingPivot(GlobalVars.RunInfo.View)
                'set the field formating
                For Each pvtField As PivotGridField In pvtDetails.Fields
                    ' DateTime fields get the short date pattern "d", so pivot values show the
                    ' date without the time. Fields with no DataType are left alone.
                    If pvtField.DataType IsNot Nothing AndAlso pvtField.DataType.FullName = "System.DateTime" Then
                        pvtField.ValueFormat.FormatType = FormatType.DateTime
                        pvtField.ValueFormat.FormatString = "d"
                    End If
                Next
            Else
                If GlobalVars.RunInfo.View.SummaryPivotTable Then
                    Me.pvtDetails.DataSource = SummaryBindingTable
                    pvtDetails.RetrieveFields()
                Else
                    Me.pvtDetails.DataSource = GlobalVars.AppConnections.BindingTableFiltered
                    pvtDetails.RetrieveFields()
                End If

                FinishFormatingPivot(GlobalVars.RunInfo.View)
                For Each pvtField As PivotGridField In pvtDetails.Fields
                    If pvtField.DataType IsNot Nothing AndAlso pvtField.DataType.FullName = "System.DateTime" Then
                        pvtField.ValueFormat.FormatType = FormatType.DateTime
                        pvtField.ValueFormat.FormatString = "d"
                    End If
                Next
            End If
        Catch ex As Exception
            ' Pivot errors are only added to the view error list; unlike the status block,
            ' VDMError is not set.
            GlobalVars.AddViewError(ex.Message, "BindingData", "Setting Pivot Fields")
        End Try
        ' Keeps the toggle button caption in step with the pivot's current filter-header state.
        If pvtDetails.OptionsView.ShowFilterHeaders = False Then
            Me.btnHidePivotFilter.Caption = "Unhide Filter Bar"
        Else
            Me.btnHidePivotFilter.Caption = "Hide Filter Bar"
        End If
        ' This only ever checks the box. If the mode is something else, the checkbox keeps its
        ' existing state.
        If pvtDetails.OptionsData.DataFieldUnboundExpressionMode = DataFieldUnboundExpressionMode.UseSummaryValues Then
            chkUseSummaryTotals.Checked = True
        End If
        GlobalVars.DataSearchedBindSummary = True
        ' SummaryBindingTable now refers to the same table as dtSummaryFiltered, not a copy, so
        ' BindSummary and later readers see one shared table.
        SummaryBindingTable = GlobalVars.dtSummaryFiltered
        BindSummary()
        'Search Complete Set Total Time

        Try
            ' In summary-only views the hit count is the number of summary rows. The time is
            ' re-measured here, so it includes binding and is longer than the figure added to the
            ' usage total.
            If GlobalVars.RunInfo.View.SummaryOnlyView Then
                'Display Number of Detail Rows
                TotalSearchTime = Date.Now - StartSearchTime
                tssRowCount.Caption = "Total Hits: " & SummaryBindingTable.Rows.Count & " (" & TotalSearchTime.TotalSeconds.ToString("N0") & " Seconds/" & TotalSearchTime.TotalMinutes.ToString("N2") & " Minutes)"
                DetailTimeMessage = "Total Hits: " & SummaryBindingTable.Rows.Count & " (" & TotalSearchTime.TotalSeconds.ToString("N0") & " Seconds/" & TotalSearchTime.TotalMinutes.ToString("N2") & " Minutes)"
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "View Completed with " & DetailTimeMessage, 0, "", "Info", 50, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
            End If
            ' Any exception in this block is ignored. For example, if SummaryBindingTable is
            ' Nothing, SummaryCount and the caption keep their earlier values.
            GlobalVars.RunInfo.SummaryCount = SummaryBindingTable.Rows.Count
        Catch ex As Exception

        End Try
        ' Exactly one path runs: a normal view formats the grids, and a view of views builds its
        ' dataset instead.
        If Not GlobalVars.RunInfo.IsVoV Then
            ' apply column formating and merge unbound columns DVG Types
            FormatDataGridViews.FormatDVGFields(GlobalVars.RunInfo.View)
        Else
            ProcessViewOfViews.BuildVoVsDataSet()
        End If
        'make the chart vMemStream from bin files
        ApplyChartMemStream(GlobalVars.RunInfo.View)
        'Visualize screen update 
        If FinishedReporting.UpdateData Then
            ' Clears the flag only if it is set; nothing else depends on its old value here.
            FinishedReporting.UpdateData = False
        End If
        'get the hidden columns
        If GlobalVars.HasExpressionFilter Then
            'turn off hidden column
            For j As Integer = 0 To HiddenColumns.Count - 1
                For i As Integer = 0 To GlobalVars.DvgReportResultsColumnView.Columns.Count - 1
                    If HiddenColumns(j) = GlobalVars.DvgReportResultsColumnView.Columns(i).Name Then
                        GlobalVars.DvgReportResultsColumnView.Columns(i).Visible = False
                        Exit For
                    End If
                Next
            Next
        End If
        ' Turning the timer off and on restarts its interval, so the idle countdown starts again
        ' after each search when connections are not kept open.
        If GlobalVars.VDMSettings.PersistentConnection = False Then
            Me.TmrIdleTimeout.Enabled = False
            Me.TmrIdleTimeout.Enabled = True
        End If
        PivotFieldCount = pvtDetails.Fields.Count
        ' "US" needs StateLocation and Value; "State" also needs CityLocation. For example,
        ' MapType "State" with an empty CityLocation leaves RefreshVDMMap untouched, and so does
        ' any other map type.
        Select Case GlobalVars.VDMMapProperty.MapType
            Case "US"
                If GlobalVars.VDMMapProperty.StateLocation <> "" And GlobalVars.VDMMapProperty.Value <> "" Then
                    GlobalVars.RefreshVDMMap = True
                End If
            Case "State"
                If GlobalVars.VDMMapProperty.StateLocation <> "" And GlobalVars.VDMMapProperty.CityLocation <> "" And GlobalVars.VDMMapProperty.Value <> "" Then
                    GlobalVars.RefreshVDMMap = True
                End If
        End Select
        'SavedData connect cleanup
        If GlobalVars.HasSavedData Then
            ' The global flag is cleared, but blnHasSavedData still holds the value from the
            ' start, which later picks the details tab.
            GlobalVars.HasSavedData = False
            ' The temporary "SavedData" connection is dropped before the original connection is
            ' restored.
            GlobalVars.AppConnections.Connections.Remove(GlobalVars.AppConnections.ReturnConnection("SavedData"))
            Dim cs As ConnectionSchema = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.OriginalConnection)
            ' OriginalConnection is restored in three cases: it is not listed and DeepSee is not
            ' engaged; it is listed and DeepSee is not engaged; or DeepSee is engaged and its type
            ' is one of the two InterSystems types. In every other case the selection stays as it
            ' is.
            If cs Is Nothing Then
                If Not GlobalVars.AppConnections.DeepSeeEngaged Then
                    GlobalVars.AppConnections.SelectedConnection = GlobalVars.AppConnections.OriginalConnection
                    GlobalVars.AppConnections.SetConnection(GlobalVars.AppConnections.OriginalConnection)
                End If
            Else
                If GlobalVars.AppConnections.DeepSeeEngaged Then
                    If cs.DConnection.Type = "InterSystems DeepSee" Or cs.DConnection.Type = "InterSystems IRIS BI" Then
                        GlobalVars.AppConnections.SelectedConnection = GlobalVars.AppConnections.OriginalConnection
                        GlobalVars.AppConnections.SetConnection(GlobalVars.AppConnections.OriginalConnection)
                    End If
                Else
                    'put the selected connection back
                    GlobalVars.AppConnections.SelectedConnection = GlobalVars.AppConnections.OriginalConnection
                    GlobalVars.AppConnections.SetConnection(GlobalVars.AppConnections.OriginalConnection)
                End If
            End If
            ' Replaces the saved detail data with an empty table, so the next search does not
            ' reuse it.
            GlobalVars.RunInfo.View.SavedDetailData = New DataTable
        End If
        '62.45 - Summary and details results to grid spreadsheet
        ApplyDetailDataTypeImages(Me.dvgReportResults.DataSource)
        ApplySummaryDataTypeImages(GlobalVars.dtSummaryFiltered)
        TryPromotePendingReportBuilderSuccessfulQueryAfterExecution()

        'Update the status to indicate a search has been completed for a view save 
        GlobalVars.ViewSearched = True
        BindViewErrors()
        ProcessTotalsUpdate()
        SetAsterisks()
        ' The Visualize ribbon category and page are shown only when the view defines at least one
        ' visualization.
        If GlobalVars.RunInfo.View.Visualize.Count > 0 Then
            VisualizeCategory.Visible = True
            RbnPageVisualize.Visible = True
        Else
            VisualizeCategory.Visible = False
            RbnPageVisualize.Visible = False
        End If
        ' cs2 can be Nothing if the selected connection is no longer listed. The default-control
        ' branch and the command field import test for that.
        Dim cs2 As ConnectionSchema = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection)
        ' The flag is consumed once. Precedence is: saved data shows the details tab; then a
        ' summary-only view shows the summary page; otherwise the default control is applied, but
        ' only for a non-VoV view with a listed connection that is not an InterSystems type.
        If GlobalVars.SetTabToDetails Then
            GlobalVars.SetTabToDetails = False
            If blnHasSavedData Then
                ShowDetailsTabForLoadedData()
            ElseIf GlobalVars.RunInfo.View.SummaryOnlyView Then
                Me.NavigationFrameMain.SelectedPage = NavPageSummary
            Else
                If Not GlobalVars.RunInfo.IsVoV AndAlso cs2 IsNot Nothing AndAlso Not (cs2.DConnection.Type = "InterSystems DeepSee" Or cs2.DConnection.Type = "InterSystems IRIS BI") Then
                    ApplyDefaultControl(GlobalVars.RunInfo.View)
                End If
            End If
        End If
        ' For an MDX cube view, the preview pivot is built from the detail grid's data, given row,
        ' column and data groups, and used as the chart source. Totals are switched off so the
        ' chart plots only group values, and the caption asterisk marks the charting page.
        If GlobalVars.RunInfo.View.MDXCube <> "" Then
            'setup the pivot grid
            PivotCubePreview.DataSource = Me.dvgReportResults.DataSource
            PivotCubePreview.RetrieveFields()
            GetRowGroupForPivot(PivotCubePreview)
            GetColumnGroupForPivot(PivotCubePreview)
            PivotCubePreview.Groups.Add(GetDataGroupForPivot(PivotCubePreview))
            ChartControl1.DataSource = PivotCubePreview
            ChartControl1.PivotGridDataSourceOptions.RetrieveDataByColumns = True
            ChartControl1.PivotGridDataSourceOptions.SelectionOnly = False
            PivotCubePreview.OptionsView.ShowColumnTotals = False
            PivotCubePreview.OptionsView.ShowRowTotals = False
            nbiCharting.Caption = "Charting *"
        End If

        If GlobalVars.VDMSettings.BestFitAllOnSearch Then
            GridView1.BestFitColumns()
            GridView2.BestFitColumns()
        End If
        ' The search is marked finished here, before the command field import, transpose and
        ' visualization steps that follow.
        GlobalVars.AppConnections.SearchInProgress = False
        ' For each result column of the selected connection, a CommandValue is added with the
        ' column name and a data type mapped through the image index for its .NET type. The name
        ' is also added to the list. The flag is then cleared, so the import runs once per
        ' request, and the form is reset.
        If GlobalVars.ImportCommandFields AndAlso cs2 IsNot Nothing Then
            For i As Integer = 0 To cs2.Result.Columns.Count - 1
                GlobalVars.CmdTable.Values.Add(New CommandValue With {.Name = cs2.Result.Columns(i).ColumnName, .Description = "", .FieldName = "", .FieldEndCharacter = "", .DataType = ReturnTypeFromIndex(SmartFilteringProcessing.ReturnImageFromDatatype(cs2.Result.Columns(i).DataType.Name))})
                GlobalVars.CmdTable.LstValues.Items.Add(cs2.Result.Columns(i).ColumnName)
            Next
            GlobalVars.ImportCommandFields = False
            ResetFormAll("report_form_reset")
        End If
        PrepBadges()
        ' vdm-1618 - Transposition of the detail data
        If GlobalVars.RunInfo.View.TransposeDetail Then
            ' The transposed copy is built from the filtered binding table and stored alongside
            ' it; the filtered table itself is not changed here.
            GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Transposing details", 0, "", "Info", 11007, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
            GlobalVars.AppConnections.BindingTableFilteredTransposed = Transpose.TransposeDatatable(GlobalVars.AppConnections.BindingTableFiltered, False)
        End If
        ' open the Inline Form from the defined visualization
        If GlobalVars.VisualizeInitiatedSearch Then
            ' Clearing the flag before StartUpdateData means a search started by a visualization
            ' triggers exactly one update.
            GlobalVars.VisualizeInitiatedSearch = False
            VisualizeViewer.StartUpdateData()
        End If
    End Sub

    ''' <summary>
    ''' Runs two independent exports: details from the filtered binding table, and summary from
    ''' dtSummaryFiltered as it stands when this is called. Each one copies the table, adds
    ''' ImportDateTime and ReportFileName columns, strips the expression prefix from column names,
    ''' then creates or clears the target table and bulk-copies the rows. Both exports share one
    ''' Try, so a failure in the detail export also skips the summary export.
    ''' </summary>
    Private Sub ExecuteDataWarehouse()
        Try
            If GlobalVars.RunInfo.View.DataWarehouseDetails Then
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Export Details to Data warehouse enabled, start processing.", 0, "", "Info", 31340, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                If GlobalVars.RunInfo.View.DataWarehouseDetailsConnection <> "" Then
                    Using objSQLCon As SqlConnection = GlobalVars.AppConnections.SetDWConnection(GlobalVars.RunInfo.View.DataWarehouseDetailsConnection)
                    If GlobalVars.RunInfo.View.DataWarehouseDetailsTable <> "" Then
                        objSQLCon.Open()
                        Dim dtDWDetails As DataTable = GlobalVars.AppConnections.BindingTableFiltered.Copy()
                        'add import DateTime column
                        Dim colImportDateTime As New System.Data.DataColumn("ImportDateTime", GetType(DateTime))
                        ' When a column is added to a table that already has rows, the existing
                        ' rows take its DefaultValue, so every exported row gets the same
                        ' timestamp, taken once.
                        colImportDateTime.DefaultValue = DateTime.Now
                        'add report file name column
                        Dim colReportFileName As New System.Data.DataColumn("ReportFileName", GetType(String))
                        ' For example, a view named "Sales.vdm" gives "Sales".
                        colReportFileName.DefaultValue = System.IO.Path.GetFileNameWithoutExtension(GlobalVars.RunInfo.View.ViewName)
                        dtDWDetails.Columns.Add(colImportDateTime)
                        dtDWDetails.Columns.Add(colReportFileName)
                        'fix column names of expression columns as they import reversed from binary
                        For Each dc As DataColumn In dtDWDetails.Columns
                            ' For example, "@VDMEX.Margin" becomes "Margin". If the stripped name
                            ' matches a column that already exists, the rename throws and the
                            ' export ends in the Catch.
                            dc.ColumnName = dc.ColumnName.Replace("@VDMEX.", "")
                        Next
                        'check if the table exists, if not create it else empty the table
                        Dim dtTableCheck As DataTable = objSQLCon.GetSchema("Tables", New String(2) {Nothing, Nothing, GlobalVars.RunInfo.View.DataWarehouseDetailsTable})
                        If dtTableCheck.Rows.Count = 0 Then
                            'table does not exist create it using the clone of the datatable to be written
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, $"No Existing table {GlobalVars.RunInfo.View.DataWarehouseDetailsTable}, creating table for details data warehouse.", 0, "", "Info", 31341, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                            ' Clone copies only the schema, so the new table is created with the
                            ' copied table's columns, including the two added ones, and no rows.
                            GlobalVars.CreateMDBSQLTableNonTemp(dtDWDetails.Clone, objSQLCon, GlobalVars.RunInfo.View.DataWarehouseDetailsTable)
                        Else 'table exists 
                            'clear the table if not append
                            If GlobalVars.RunInfo.View.DataWarehouseDetailsAppend = False Then
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, $"Append Details is disabled, Clearing existing table", 0, "", "Info", 31342, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                                GlobalVars.ClearSQLTable(objSQLCon, GlobalVars.RunInfo.View.DataWarehouseDetailsTable)
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, $"Cleared table {GlobalVars.RunInfo.View.DataWarehouseDetailsTable}, creating table for details data warehouse.", 0, "", "Info", 31347, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                                ' After clearing, the table is created again from the current
                                ' columns.
                                GlobalVars.CreateMDBSQLTableNonTemp(dtDWDetails.Clone, objSQLCon, GlobalVars.RunInfo.View.DataWarehouseDetailsTable)
                            End If
                        End If
                        'write the data to the datawarehouse server and table
                        Using sqlBulkCopy As New SqlBulkCopy(objSQLCon)
                        ' A timeout of 0 lets the bulk copy run with no time limit.
                        sqlBulkCopy.BulkCopyTimeout = 0
                        sqlBulkCopy.DestinationTableName = GlobalVars.RunInfo.View.DataWarehouseDetailsTable
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, $"Writing data warehouse details to server:{objSQLCon.Database} table:{GlobalVars.RunInfo.View.DataWarehouseDetailsTable}", 0, "", "Info", 31343, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        sqlBulkCopy.WriteToServer(dtDWDetails)
                        End Using
                        objSQLCon.Close()
                        objSQLCon.Dispose()
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, $"Detail data exported to server:{objSQLCon.Database} table:{GlobalVars.RunInfo.View.DataWarehouseDetailsTable} records:{dtDWDetails.Rows.Count}", 0, "", "Info", 31356, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                    Else
                        ' With an empty table name, the connection from SetDWConnection is never
                        ' opened, and only a warning is logged.
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, $"Data warehouse Details table name({GlobalVars.RunInfo.View.DataWarehouseDetailsTable}) empty cancelling export.", 0, "", "Warning", 31345, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                    End If
                    End Using
                Else
                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, $"Data warehouse Details connection empty cancelling export.", 0, "", "Warning", 31344, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                End If

            End If
            ' Runs whether or not the detail export was enabled, and follows the same steps
            ' against the summary settings.
            If GlobalVars.RunInfo.View.DataWarehouseSummary Then
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Export Summary to Data warehouse enabled, start processing.", 0, "", "Info", 31348, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                If GlobalVars.RunInfo.View.DataWarehouseSummaryConnection <> "" Then
                    Using objSQLCon As SqlConnection = GlobalVars.AppConnections.SetDWConnection(GlobalVars.RunInfo.View.DataWarehouseSummaryConnection)
                    If GlobalVars.RunInfo.View.DataWarehouseSummaryTable <> "" Then
                        objSQLCon.Open()
                        ' Exports the summary table as it stands at call time, including any
                        ' columns added to it during DetailProc.
                        Dim dtDWSummary As DataTable = GlobalVars.dtSummaryFiltered.Copy()
                        'add import DateTime column
                        Dim colImportDateTime As New System.Data.DataColumn("ImportDateTime", GetType(DateTime))
                        colImportDateTime.DefaultValue = DateTime.Now
                        'add report file name column
                        Dim colReportFileName As New System.Data.DataColumn("ReportFileName", GetType(String))
                        colReportFileName.DefaultValue = System.IO.Path.GetFileNameWithoutExtension(GlobalVars.RunInfo.View.ViewName)
                        dtDWSummary.Columns.Add(colImportDateTime)
                        dtDWSummary.Columns.Add(colReportFileName)
                        'Prep for rename columns of expression columns as they import reversed from binary
                        For Each dc As DataColumn In dtDWSummary.Columns
                            dc.ColumnName = dc.ColumnName.Replace("@VDMEX.", "")
                        Next
                        'check if the table exists, if not create it else empty the table
                        Dim dtTableCheck As DataTable = objSQLCon.GetSchema("Tables", New String(2) {Nothing, Nothing, GlobalVars.RunInfo.View.DataWarehouseSummaryTable})
                        If dtTableCheck.Rows.Count = 0 Then
                            'table does not exist create it using the clone of the datatable to be written
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, $"No Existing table {GlobalVars.RunInfo.View.DataWarehouseSummaryTable}, creating table for summary data warehouse.", 0, "", "Info", 31349, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                            GlobalVars.CreateMDBSQLTableNonTemp(dtDWSummary.Clone, objSQLCon, GlobalVars.RunInfo.View.DataWarehouseSummaryTable)
                        Else 'table exists 
                            'clear the table if not append
                            If GlobalVars.RunInfo.View.DataWarehouseSummaryAppend = False Then
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, $"Append Summary is disabled, Clearing existing table", 0, "", "Info", 31342, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                                GlobalVars.ClearSQLTable(objSQLCon, GlobalVars.RunInfo.View.DataWarehouseSummaryTable)
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, $"Cleared table {GlobalVars.RunInfo.View.DataWarehouseSummaryTable}, creating table for summary data warehouse.", 0, "", "Info", 31350, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                                GlobalVars.CreateMDBSQLTableNonTemp(dtDWSummary.Clone, objSQLCon, GlobalVars.RunInfo.View.DataWarehouseSummaryTable)
                            End If
                        End If
                        'write the data to the datawarehouse server and table
                        Using sqlBulkCopy As New SqlBulkCopy(objSQLCon)
                        sqlBulkCopy.DestinationTableName = GlobalVars.RunInfo.View.DataWarehouseSummaryTable
                        sqlBulkCopy.BulkCopyTimeout = 0
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, $"Writing data warehouse summary to server:{objSQLCon.Database} table:{GlobalVars.RunInfo.View.DataWarehouseSummaryTable}", 0, "", "Info", 31351, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        sqlBulkCopy.WriteToServer(dtDWSummary)
                        End Using
                        objSQLCon.Close()
                        objSQLCon.Dispose()
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, $"Summary data exported to server:{objSQLCon.Database} table:{GlobalVars.RunInfo.View.DataWarehouseSummaryTable} records:{dtDWSummary.Rows.Count}", 0, "", "Info", 31357, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                    Else
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, $"Data warehouse summary table name({GlobalVars.RunInfo.View.DataWarehouseSummaryTable}) empty cancelling export.", 0, "", "Warning", 31352, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                    End If
                    End Using
                Else
                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, $"Data warehouse Summary connection empty cancelling export.", 0, "", "Warning", 31353, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                End If

            End If

        Catch ex As Exception
            ' Any failure in either export ends here as a Warning with code 31354 and is not
            ' rethrown, so the caller carries on.
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, $"Error Exporting to data warehouse: {ex.Message}", 0, "", "Warning", 31354, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
        End Try

    End Sub


End Class
