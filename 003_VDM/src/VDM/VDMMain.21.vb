' Completes a search by turning its results into the summary grid, the pivot grid, status text and
' log entries. It then restores hidden detail columns, the connection and the navigation page.
' Nearly all inputs and outputs are form-level fields such as GlobalResultSalesWithFormula,
' SummaryBindingTable and StartTime, so the order of steps matters. The pivot is bound before
' SummaryBindingTable is reassigned, and BindSummary runs only after that reassignment. Option
' Compare Text makes every string equality here case-insensitive, including the column-name
' matches and the MapType Select Case.
Option Compare Text
Imports VB = Microsoft.VisualBasic
Imports DevExpress.XtraPivotGrid
Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Runs the post-search steps in a fixed order. A failure in the timing/logging block or in the
    ''' pivot block is logged and skipped, and the method then carries on.
    ''' </summary>
    Private Sub UpdateSummaryData()
        PrepareSummaryGrid()
        Dim SearchStats As String = ""
        ' Grouping runs only when at least one grouping is defined. In CS mode,
        ' GroupedSummaryTable is grouped and two separate copies are taken: one for the grid and
        ' one as the new base. Otherwise GlobalSummaryBase is grouped and the grid is rebound to
        ' the existing GlobalResultSalesWithFormula. In both modes the grid is rebound only when
        ' GlobalResultSummary has rows.
        If SummaryGroupings.Count > 0 Then
            If GlobalLoadedReportDefinition.View.CSGrouping Then
                SummaryGrouping.ApplyGrouping(GroupedSummaryTable)
                If GlobalResultSummary.Rows.Count > 0 Then
                    GlobalResultSalesWithFormula = GroupedSummaryTable.Copy()
                    dvgSummary.DataSource = GlobalResultSalesWithFormula
                    GlobalSummaryBase = GroupedSummaryTable.Copy()
                End If
            Else
                SummaryGrouping.ApplyGrouping(GlobalSummaryBase)
                If GlobalResultSummary.Rows.Count > 0 Then
                    dvgSummary.DataSource = GlobalResultSalesWithFormula
                End If
            End If
        End If
        ' Records the names of detail columns that are hidden before rebinding. If the results are
        ' sorted, the loop near the end of the method hides them again.
        Dim SkipColumns As New List(Of String)
        For i As Integer = 0 To DvgReportResultsColumnView.Columns.Count - 1
            If Not DvgReportResultsColumnView.Columns.Item(i).Visible Then
                SkipColumns.Add(DvgReportResultsColumnView.Columns.Item(i).Name)
            End If
        Next

        Try
            ' Elapsed time is measured from StartTime, which must already be set when the search
            ' starts. The search timer stops here, so its ticks end before the statistics are
            ' written.
            LoadTimer = System.DateTime.Now - StartTime
            tmrSearch.Stop()
            ' Detail statistics are logged only when a detail view exists. Summary-only views log
            ' their own row count further down, after BindSummary.
            If Not GlobalLoadedReportDefinition.View.SummaryOnlyView Then
                GlobalResultSalesDuplicates = GlobalResultSales.ToTable()
                GlobalLoadedReportDefinition.DetailCount = GlobalResultSales.Count
                tssRowCount.Caption = NewLangTranslation.ReturnVDMLabel(358670) & GlobalResultSales.Count & NewLangTranslation.ReturnVDMLabel(103780) & LoadTimer.TotalSeconds.ToString(NewLangTranslation.ReturnVDMLabel(38377)) & NewLangTranslation.ReturnVDMLabel(358695) & LoadTimer.TotalMinutes.ToString(NewLangTranslation.ReturnVDMLabel(101373)) & NewLangTranslation.ReturnVDMLabel(358714)
                SearchStats = NewLangTranslation.ReturnVDMLabel(358670) & GlobalResultSales.Count & NewLangTranslation.ReturnVDMLabel(103780) & LoadTimer.TotalSeconds.ToString(NewLangTranslation.ReturnVDMLabel(38377)) & NewLangTranslation.ReturnVDMLabel(358695) & LoadTimer.TotalMinutes.ToString(NewLangTranslation.ReturnVDMLabel(101373)) & NewLangTranslation.ReturnVDMLabel(358714)
                WriteLog(AppLogPreference, GlobalLoadedReportDefinition.View.ViewName, NewLangTranslation.ReturnVDMLabel(358733) & SearchStats, False, NewLangTranslation.ReturnVDMLabel(358599), NewLangTranslation.ReturnVDMLabel(104827), 51, VDMRibbon.ReturnConnection(VDMRibbon.SelectedConnection))
            End If
            VDMTotalUsage.TotalSearchTime += LoadTimer.TotalMinutes.ToString(NewLangTranslation.ReturnVDMLabel(101373))
        Catch ex As Exception
            LogException(ex.Message, NewLangTranslation.ReturnVDMLabel(358774), NewLangTranslation.ReturnVDMLabel(358797))
            ' SearchErrorCode is set to 1 only when timing or logging throws, and the binding
            ' steps still run afterwards.
            SearchErrorCode = 1
        End Try
        ' These calls bind whichever table GlobalResultSalesWithFormula holds at this point. After
        ' CS grouping, that is the fresh copy taken above.
        GlobalFastTable.BindGrid(NewLangTranslation.ReturnVDMLabel(14735), GlobalResultSalesWithFormula)
        InsertExpressions(NewLangTranslation.ReturnVDMLabel(14735), dvgSummary.MainView, GlobalResultSalesWithFormula)
        ConfigureDisplayMember(GlobalLoadedReportDefinition.View)
        Try

            ' Both branches choose the pivot source the same way: SummaryBindingTable when
            ' SummaryPivotTable is set, otherwise the filtered detail table. SummaryBindingTable
            ' still holds its previous value here, because it is reassigned only after this block.
            If Not GlobalLoadedReportDefinition.View.SummaryOnlyView Then
                If GlobalLoadedReportDefinition.View.SummaryPivotTable Then
                    pvtDetails.DataSource = SummaryBindingTable
                    pvtDetails.RetrieveFields()
                Else
                    pvtDetails.DataSource = VDMRibbon.BindingTableFiltered
                    pvtDetails.RetrieveFields()
                End If
                ConfigurePivotDisplayMember(GlobalLoadedReportDefinition.View)
                For Each Field As PivotGridField In pvtDetails.Fields
                    ' Fields with no DataType are skipped before FullName is read. Fields whose
                    ' type name matches the label get a DateTime value format.
                    If Field.DataType IsNot Nothing Then
                        If Field.DataType.FullName = NewLangTranslation.ReturnVDMLabel(84051) Then

                            Field.ValueFormat.FormatType = DevExpress.Utils.FormatType.DateTime
                            Field.ValueFormat.FormatString = NewLangTranslation.ReturnVDMLabel(156667)
                        End If
                    End If
                Next

            Else
                If GlobalLoadedReportDefinition.View.SummaryPivotTable Then
                    pvtDetails.DataSource = SummaryBindingTable
                    pvtDetails.RetrieveFields()
                Else
                    pvtDetails.DataSource = VDMRibbon.BindingTableFiltered
                    pvtDetails.RetrieveFields()
                End If
                ConfigurePivotDisplayMember(GlobalLoadedReportDefinition.View)

                For Each Field As PivotGridField In pvtDetails.Fields
                    If Field.DataType IsNot Nothing AndAlso Field.DataType.FullName = NewLangTranslation.ReturnVDMLabel(84051) Then
                        Field.ValueFormat.FormatType = DevExpress.Utils.FormatType.DateTime
                        Field.ValueFormat.FormatString = NewLangTranslation.ReturnVDMLabel(156667)
                    End If
                Next
            End If
        Catch ex As Exception
            LogException(ex.Message, NewLangTranslation.ReturnVDMLabel(358774), NewLangTranslation.ReturnVDMLabel(358846))
        End Try

        ' The caption shows the action that is opposite to the current state of the filter
        ' headers.
        If Not pvtDetails.OptionsView.ShowFilterHeaders Then
            btnHidePivotFilter.Caption = NewLangTranslation.ReturnVDMLabel(358887)
        Else
            btnHidePivotFilter.Caption = NewLangTranslation.ReturnVDMLabel(285928)
        End If
        ' This only checks the box when UseSummaryValues is active. It never unchecks it.
        If pvtDetails.OptionsData.DataFieldUnboundExpressionMode = DataFieldUnboundExpressionMode.UseSummaryValues Then
            chkUseSummaryTotals.Checked = True
        End If
        ' SummaryBindingTable becomes a reference to the same DataTable as
        ' GlobalResultSalesWithFormula, so BindSummary and later code see one shared table.
        UpdateSummaryPivot = True
        SummaryBindingTable = GlobalResultSalesWithFormula
        BindSummary()
        Try
            ' For summary-only views the row count in the status text comes from the summary
            ' table, and the timer is re-measured to include the binding time. Any exception in
            ' this block is ignored, which leaves SummaryCount at its earlier value.
            If GlobalLoadedReportDefinition.View.SummaryOnlyView Then
                LoadTimer = System.DateTime.Now - StartTime
                tssRowCount.Caption = NewLangTranslation.ReturnVDMLabel(358670) & SummaryBindingTable.Rows.Count & NewLangTranslation.ReturnVDMLabel(103780) & LoadTimer.TotalSeconds.ToString(NewLangTranslation.ReturnVDMLabel(38377)) & NewLangTranslation.ReturnVDMLabel(358695) & LoadTimer.TotalMinutes.ToString(NewLangTranslation.ReturnVDMLabel(101373)) & NewLangTranslation.ReturnVDMLabel(358714)
                SearchStats = NewLangTranslation.ReturnVDMLabel(358670) & SummaryBindingTable.Rows.Count & NewLangTranslation.ReturnVDMLabel(103780) & LoadTimer.TotalSeconds.ToString(NewLangTranslation.ReturnVDMLabel(38377)) & NewLangTranslation.ReturnVDMLabel(358695) & LoadTimer.TotalMinutes.ToString(NewLangTranslation.ReturnVDMLabel(101373)) & NewLangTranslation.ReturnVDMLabel(358714)
                WriteLog(AppLogPreference, GlobalLoadedReportDefinition.View.ViewName, NewLangTranslation.ReturnVDMLabel(358733) & SearchStats, False, "", NewLangTranslation.ReturnVDMLabel(12980), 50, VDMRibbon.ReturnConnection(VDMRibbon.SelectedConnection))
            End If

            GlobalLoadedReportDefinition.SummaryCount = SummaryBindingTable.Rows.Count
        Catch ex As Exception

        End Try


        ' Non-VoV views have their session template destroyed. VoV views instead notify
        ' ResultControl that the search has completed.
        If Not GlobalLoadedReportDefinition.IsVoV Then
            SessionTemplates.DestroyTemplate(GlobalLoadedReportDefinition.View)
        Else
            ResultControl.SearchCompleted()
        End If
        UpdateSearchMetrics(GlobalLoadedReportDefinition.View)
        If My.Forms.FinishedReporting.UpdateData Then
            My.Forms.FinishedReporting.UpdateData = False
        End If

        ' Re-hides each recorded column by name, stopping at the first match. Because of Option
        ' Compare Text, a recorded "colA" also matches a column named "COLA".
        If ResultsSorted Then
            For t As Integer = 0 To SkipColumns.Count - 1
                For a As Integer = 0 To DvgReportResultsColumnView.Columns.Count - 1
                    If SkipColumns(t) = DvgReportResultsColumnView.Columns.Item(a).Name Then
                        DvgReportResultsColumnView.Columns.Item(a).Visible = False
                        Exit For
                    End If
                Next
            Next
        End If

        If Not GlobalPreferences.PersistentConnection Then
            ' Switching Enabled off and then on restarts the idle-timeout count from zero. This is
            ' done only for non-persistent connections.
            TmrIdleTimeout.Enabled = False
            TmrIdleTimeout.Enabled = True
        End If


        PivotFieldCount = pvtDetails.Fields.Count

        ' A map column is requested only when the required locations are non-empty. The first map
        ' type needs state and value; the second needs state, city and value. Any other map type
        ' leaves NewMapGridColumn unchanged.
        Select Case GlobalReportMap.MapType
            Case NewLangTranslation.ReturnVDMLabel(29408)
                If GlobalReportMap.StateLocation <> "" And GlobalReportMap.Value <> "" Then
                    NewMapGridColumn = True
                End If
            Case NewLangTranslation.ReturnVDMLabel(29413)
                If GlobalReportMap.StateLocation <> "" And GlobalReportMap.CityLocation <> "" And GlobalReportMap.Value <> "" Then
                    NewMapGridColumn = True
                End If
        End Select

        ' Undoes a temporary recall connection. The temporary connection is removed by name, then
        ' the original is reselected. While DeepSee is engaged, the original is reselected only
        ' when its type matches one of the two labels. The saved detail data is then replaced with
        ' an empty table.
        If NeedToRecall Then
            NeedToRecall = False
            VDMRibbon.Connections.Remove(VDMRibbon.ReturnConnection(NewLangTranslation.ReturnVDMLabel(358922)))
            Dim DeepSeeCon As ConnectionSchema = VDMRibbon.ReturnConnection(VDMRibbon.OriginalConnection)
            If DeepSeeCon IsNot Nothing Then
                If Not VDMRibbon.DeepSeeEngaged Then
                    VDMRibbon.SelectedConnection = VDMRibbon.OriginalConnection
                    VDMRibbon.SetConnection(VDMRibbon.OriginalConnection)
                Else
                    If DeepSeeCon.DConnection.Type = NewLangTranslation.ReturnVDMLabel(103347) Or DeepSeeCon.DConnection.Type = NewLangTranslation.ReturnVDMLabel(103388) Then
                        VDMRibbon.SelectedConnection = VDMRibbon.OriginalConnection
                        VDMRibbon.SetConnection(VDMRibbon.OriginalConnection)
                    End If
                End If
            Else
                If Not VDMRibbon.DeepSeeEngaged Then
                    VDMRibbon.SelectedConnection = VDMRibbon.OriginalConnection
                    VDMRibbon.SetConnection(VDMRibbon.OriginalConnection)
                End If
            End If
            GlobalLoadedReportDefinition.View.SavedDetailData = New DataTable()
        End If

        'Apply Data Types
        ApplyDetailDataTypeImages(dvgReportResults.DataSource)
        ' Data-type images are applied to the detail grid's current source and to the summary
        ' table.
        ApplySummaryDataTypeImages(GlobalResultSalesWithFormula)
        GridChanged = True
        BindViewErrors()
        CalculationFormulas()
        'Apply In Grid Visualization
        If GlobalLoadedReportDefinition.View.Visualize.Count > 0 Then
            ' The visualize category and ribbon page are shown only when the view has at least one
            ' visualization, and hidden otherwise.
            VisualizeCategory.Visible = True
            RbnPageVisualize.Visible = True
        Else
            VisualizeCategory.Visible = False
            RbnPageVisualize.Visible = False
        End If

        ' The selected connection is looked up once and reused by the navigation step and the
        ' command capture below. It may be Nothing, and both uses check for that.
        Dim myCon As ConnectionSchema = VDMRibbon.ReturnConnection(VDMRibbon.SelectedConnection)

        'Apply Navigation
        If NeedToApplyNavigation Then
            ' Navigation is applied once per request. Summary-only views jump to the summary page.
            ' Other views call ApplyNavigation only when they are non-VoV and their connection
            ' type is neither of the two labelled types.
            NeedToApplyNavigation = False


            If GlobalLoadedReportDefinition.View.SummaryOnlyView Then
                NavigationFrameMain.SelectedPage = NavPageSummary
            Else
                If Not GlobalLoadedReportDefinition.IsVoV Then
                    If myCon IsNot Nothing Then

                        If myCon.DConnection.Type = NewLangTranslation.ReturnVDMLabel(103347) Or myCon.DConnection.Type = NewLangTranslation.ReturnVDMLabel(103388) Then

                        Else
                            ApplyNavigation(GlobalLoadedReportDefinition.View)
                        End If
                    End If
                End If
            End If

        End If

        'If this is a MDX Cube load the MDX 
        If GlobalLoadedReportDefinition.View.MDXCube <> "" Then

            ' The cube preview pivot reads the detail grid's source, and the chart reads from that
            ' pivot by columns over all cells. Row and column totals are turned off.
            PivotCubePreview.DataSource = dvgReportResults.DataSource
            PivotCubePreview.RetrieveFields()
            ConfigureCubeDisplayMember(PivotCubePreview)
            CheckSearchDateTime(PivotCubePreview)
            PivotCubePreview.Groups.Add(ApplyPivotMDXGroup(PivotCubePreview))
            ChartControl1.DataSource = PivotCubePreview
            ChartControl1.PivotGridDataSourceOptions.RetrieveDataByColumns = True
            ChartControl1.PivotGridDataSourceOptions.SelectionOnly = False
            PivotCubePreview.OptionsView.ShowColumnTotals = False
            PivotCubePreview.OptionsView.ShowRowTotals = False
            nbiCharting.Caption = NewLangTranslation.ReturnVDMLabel(358941)
        End If


        'Bestfit Detail and Summary
        If GlobalPreferences.BestFitAllOnSearch Then
            GridView1.BestFitColumns()
            GridView2.BestFitColumns()
        End If

        ' The search is marked finished here, but the transpose and visualize steps below still
        ' run after this flag is cleared.
        VDMRibbon.SearchInProgress = False


        ' A one-shot capture: each column of the connection's result becomes a CommandValue, with
        ' a type mapped from the column's .NET type name, and a matching list entry. ValueSelected
        ' then runs once the list is filled.
        If GrabCommands AndAlso myCon IsNot Nothing Then
            For i As Integer = 0 To myCon.Result.Columns.Count - 1

                VisualizeConfig.Values.Add(New CommandValue With {.Name = myCon.Result.Columns(i).ColumnName, .Description = "", .FieldName = "", .FieldEndCharacter = "", .DataType = ReturnCommandDataType(DataTypeMapper.ReturnTypeName(myCon.Result.Columns(i).DataType.Name))})
                VisualizeConfig.LstValues.Items.Add(myCon.Result.Columns(i).ColumnName)

            Next
            GrabCommands = False
            ValueSelected()
        End If

        IsSummaryTransposed()


        ' The transposed detail table is rebuilt from the current filtered table, so it reflects
        ' this search's filtering.
        If GlobalLoadedReportDefinition.View.TransposeDetail Then
            WriteLog(AppLogPreference, "", NewLangTranslation.ReturnVDMLabel(358962), False, "", NewLangTranslation.ReturnVDMLabel(12980), 11007, VDMRibbon.ReturnConnection(VDMRibbon.SelectedConnection))
            VDMRibbon.BindingTableFilteredTransposed = ReturnTransposedBindingTable(VDMRibbon.BindingTableFiltered, False)
        End If

        ' The visualize viewer refreshes only once per request, because the flag is cleared before
        ' the update starts.
        If UpdateVisualizeAfterSearch Then
            UpdateVisualizeAfterSearch = False
            My.Forms.VisualizeViewer.StartUpdateData()
        End If


    End Sub
End Class
End Namespace
