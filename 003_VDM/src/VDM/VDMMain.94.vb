' Handles the summary and grouping tree lists and re-filters result rows already fetched into the
' main ribbon form. The two CustomDrawNodeCell handlers show a prompt in empty cells, and the
' summary button edit adds, deletes and moves nodes in TLSummary. Both filter handlers follow the
' same path: hide the error link, lock search controls and start the progress timer, build group
' and summary strings, substitute view parameters into WindowPartSearch, then filter and sort a
' copy of BindingTable and bind it to the grid and pivot. WindowPartSearch and SortString are
' shared form state that AddViewParametersAdvancedSearch rewrites in place before they become the
' DataView filter and sort. Option Compare Text makes every = comparison of strings here
' case-insensitive.
Option Compare Text

Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Menu
Imports DevExpress.XtraTreeList.Nodes

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Only the displayed text changes: an empty And/Or cell is drawn with the SelectAnalysis
    ''' prompt, while the node's stored value stays empty.
    ''' </summary>
    Private Sub cmboAndOr_CustomDrawNodeCell(sender As Object, e As CustomDrawNodeCellEventArgs) Handles TLGrouping.CustomDrawNodeCell
        If e.Column.Caption = Local.AndOr Then
            If e.CellText = "" Then
                e.CellText = Local.SelectAnalysis
            End If
        End If

    End Sub

    ''' <summary>
    ''' The pressed button's Kind picks add, delete, move up or move down, each acting on
    ''' TLSummary.FocusedNode. Any exception, including one from having no focused node, ends in a
    ''' message box instead of propagating.
    ''' </summary>
    Private Sub btnAddRemoveSummary_ButtonClick(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles BtnAddRemoveSummary.ButtonClick

        Try
            Dim btnEdit As ButtonEdit = sender

            Dim button As DevExpress.XtraEditors.Controls.EditorButton = e.Button
            Select Case button.Kind


                Case DevExpress.XtraEditors.Controls.ButtonPredefines.Plus

                    With TLSummary

                        .BeginUpdate()
                        Try

                        Dim ParentNode As Nodes.TreeListNode
                        ParentNode = Nothing
                        ' A top-level focused node leaves ParentNode as Nothing, so AppendNode
                        ' adds the new node at root level; otherwise it becomes a sibling under
                        ' the same parent.
                        If TLSummary.FocusedNode.ParentNode Is Nothing Then
                        Else
                            ParentNode = TLSummary.FocusedNode.ParentNode
                        End If

                        ' The new row has an empty first column and the SelectAction prompt in the
                        ' second, for the user to fill in.
                        Dim thisNode As Nodes.TreeListNode = TLSummary.AppendNode(New Object() {"", Local.SelectAction}, ParentNode)

                        ' AppendNode places the node last among its siblings; this moves it
                        ' directly after the focused node. Example: a focused node at index 2
                        ' gives the new node index 3.
                        TLSummary.SetNodeIndex(thisNode, TLSummary.GetNodeIndex(TLSummary.FocusedNode) + 1)

                        Finally
                            .EndUpdate()
                        End Try

                    End With


                    ' DirtyControl runs before TLSummaryDirty is cleared, so the flag ends False
                    ' after each edit.
                    DirtyControl()
                    TLSummaryDirty = False


                Case DevExpress.XtraEditors.Controls.ButtonPredefines.Delete

                    With TLSummary
                        .BeginUpdate()
                        TLSummary.DeleteNode(TLSummary.FocusedNode)
                        .EndUpdate()
                    End With
                    ' When the last node is removed, btnGetDetail_ButtonClick(False) also runs, in
                    ' addition to DirtyControl.
                    If TLSummary.Nodes.Count = 0 Then
                        DirtyControl()
                        btnGetDetail_ButtonClick(False)
                    Else
                    End If
                    DirtyControl()
                    TLSummaryDirty = False

                Case DevExpress.XtraEditors.Controls.ButtonPredefines.Up ' Move Up

                    With TLSummary
                        .BeginUpdate()
                        Try
                        ' Only a child node moves: MoveNode re-parents it under its grandparent,
                        ' one level up in the hierarchy.
                        If TLSummary.FocusedNode.ParentNode IsNot Nothing Then
                            TLSummary.MoveNode(TLSummary.FocusedNode, TLSummary.FocusedNode.ParentNode.ParentNode)
                        End If

                        Finally
                            .EndUpdate()
                        End Try
                    End With
                    TLSummaryDirty = False

                Case DevExpress.XtraEditors.Controls.ButtonPredefines.Down ' Move down

                    With TLSummary
                        .BeginUpdate()
                        Try

                        ' The destination is the sibling just before the focused node, so MoveNode
                        ' makes the focused node a child of that sibling, one level deeper.
                        Dim NextNode As Nodes.TreeListNode = TLSummary.FocusedNode.PrevNode
                        TLSummary.MoveNode(TLSummary.FocusedNode, NextNode)
                        Finally
                            .EndUpdate()
                        End Try
                    End With
                    TLSummaryDirty = False


            End Select

        Catch ex As Exception
            XtraMessageBox.Show(Local.Error + ex.Message)
        End Try




    End Sub

    ''' <summary>
    ''' Same prompt rule as the grouping tree: an empty Summary-column cell is drawn with
    ''' SelectAnalysis text without changing the stored value.
    ''' </summary>
    Private Sub TLSummary_CustomDrawNodeCell(sender As Object, e As CustomDrawNodeCellEventArgs) Handles TLSummary.CustomDrawNodeCell
        If e.Column.Caption = Local.Summary Then
            If e.CellText = "" Then
                e.CellText = Local.SelectAnalysis
            End If
        End If
    End Sub


    ''' <summary>
    ''' Called directly at the start of both filter handlers rather than wired to an event; it hides
    ''' the error link, runs ViewErrors and resets the link to regular black text. Any exception
    ''' here is discarded, so the filter run still proceeds.
    ''' </summary>
    Private Sub NbiViewErrors_LinkClicked()

        Try
            NbiViewErrors.Visible = False
            ViewErrors()
            NbiViewErrors.Appearance.Font = New Font(NbiViewErrors.Appearance.Font, FontStyle.Regular)
            NbiViewErrors.Appearance.ForeColor = Color.Black
        Catch ex As Exception

        End Try

    End Sub



    ''' <summary>
    ''' Re-applies grouping, summary and filter to rows already in BindingTable without a new query;
    ''' with no rows it offers to start a new search instead.
    ''' </summary>
    Private Sub btnApplyFilterGroup_Click(sender As Object, e As EventArgs) Handles btnApplyFilterGroup.Click
        Try

            NbiViewErrors_LinkClicked()

            Dim ViewInfo As ViewInfo = VDMView.ReturnView()

            ' An empty result set skips all filtering and goes to the yes/no prompt in the Else
            ' branch.
            If StatisticsDetail.BindingTable.Rows.Count > 0 Then

                ' After a successful run these controls stay disabled and tmrVDM keeps running;
                ' only the Catch block below turns them back.
                btnSearch.Enabled = False
                btnViewSqlQuery.Enabled = False
                iOpen.Enabled = False
                RecentToolStripMenuItem.Enabled = False

                btnAbortSearch.Visibility = True

                ProgressBar1.EditValue = 0
                ProgressBar1.Visibility = BarItemVisibility.Always
                tmrVDM.Enabled = True

                ResetToolStripMenuItem.Enabled = False
                If My.Forms.FinishedReporting.Visible Then
                    ' The Case True branch always runs, so the FinishedReporting progress bar is
                    ' reset whenever that form is visible.
                    Select Case True
                        Case True
                            My.Forms.FinishedReporting.ProgressBarEditItem1.EditValue = 0
                            My.Forms.FinishedReporting.ProgressBarEditItem1.Visibility = BarItemVisibility.Always
                    End Select
                End If

                ' SetLists receives the currently selected connection before the group and summary
                ' statements are built.
                SetLists(StatisticsDetail.ReturnConnection(StatisticsDetail.SelectedConnection), True)

                GroupString = CreateGroupStatement()
                SummaryString = CreateSummaryStatement()

                ' Must run before the DataView is created, since it writes parameter values into
                ' WindowPartSearch, which becomes the RowFilter below.
                AddViewParametersAdvancedSearch()

                ' Filtering works on a copy, so BindingTable keeps the full unfiltered rows for
                ' later re-filtering.
                StatisticsDetail.BindingTableFiltered = StatisticsDetail.BindingTable.Copy

                Try
                    ' For a CACHE connection, single quotes are stripped from the filter and sort
                    ' text. If the connection lookup throws, both strings are left as they are.
                    If StatisticsDetail.ReturnConnection(StatisticsDetail.SelectedConnection).DConnection.Type = "CACHE" Then
                        WindowPartSearch = WindowPartSearch.Replace("'", "")
                        SortString = SortString.Replace("'", "")
                    End If

                Catch ex As Exception
                    'Do nothing or Cache has changed
                End Try

                Try
                    ' With AdvancedFilteringOption the filter comes straight from txtDataSetFilter
                    ' and WindowPartSearch is not used; both paths sort by SortString.
                    If ViewInfo.AdvancedFilteringOption Then
                        DvDatamember = New DataView(StatisticsDetail.BindingTableFiltered) With {.RowFilter = txtDataSetFilter.Text, .Sort = SortString}
                    Else
                        DvDatamember = New DataView(StatisticsDetail.BindingTableFiltered) With {.RowFilter = WindowPartSearch, .Sort = SortString}
                    End If

                    ' ToTable keeps only rows passing the filter, in sorted order. If RowFilter or
                    ' Sort is invalid, the exception is logged and BindingTableFiltered stays the
                    ' unfiltered copy.
                    StatisticsDetail.BindingTableFiltered = DvDatamember.ToTable

                Catch ex As Exception
                    ' A message equal to Local.ConvertFormatChange is logged as a failed
                    ' condition; any other message is logged for review.
                    If ex.Message = Local.ConvertFormatChange Then
                        LogEvent(ex.Message, Local.LogFileCondition, Local.LogConditionFailed)
                    Else
                        LogEvent(ex.Message, Local.LogFileCondition, Local.LogConditionReview)
                    End If
                End Try


                DvgReportResultsColumnView = dvgReportResults.MainView

                ' The grid is bound to the filtered table, not to the DataView.
                dvgReportResults.DataSource = StatisticsDetail.BindingTableFiltered

                IncrementUsage()

                ' Both branches pick the pivot source the same way: StatisticsSummary when
                ' SummaryPivotTable is set, otherwise the filtered detail table; ConfigureGridView
                ' then runs with the current view.
                If ViewInfo.SummaryOnlyView = False Then

                    If ViewInfo.SummaryPivotTable Then
                        pvtDetails.DataSource = StatisticsSummary
                    Else
                        pvtDetails.DataSource = StatisticsDetail.BindingTableFiltered

                    End If

                    ConfigureGridView(ViewInfo)

                Else
                    If ViewInfo.SummaryPivotTable Then
                        pvtDetails.DataSource = StatisticsSummary
                    Else
                        pvtDetails.DataSource = StatisticsDetail.BindingTableFiltered
                    End If

                    ConfigureGridView(ViewInfo)

                End If


            Else

                ' A Yes response to the empty-set dialog starts a new search through
                ' VDMInitiateSearch; any other response leaves the form unchanged.
                Dim x As New VDMYesNoMessageBox
                x.LabelControl1.Text = Local.EmptyReturnSet
                x.YesNoType = Local.EmptySet
                x.ShowDialog()
                Dim resp As String = x.Response

                If resp = Local.Yes Then
                    VDMInitiateSearch()
                End If

            End If


        Catch ex As Exception
            'Change to rest everything because of Stop or Continue
            LogEvent(CurrentUser, VDMView.View.ViewName, Local.Error + ex.Message, False, "", Local.LogFileError, 3153, StatisticsDetail.ReturnConnection(StatisticsDetail.SelectedConnection))

            ' Restores the controls locked at the start, hides progress and stops both timers so
            ' the user can search again; detail parameters are also reconfigured from the current
            ' view.
            btnSearch.Enabled = True
            btnViewSqlQuery.Enabled = True
            iOpen.Enabled = True
            RecentToolStripMenuItem.Enabled = True

            btnAbortSearch.Visibility = False

            ResetToolStripMenuItem.Enabled = True
            tmrVDM.Enabled = False
            ProgressBar1.Visibility = BarItemVisibility.Never

            VDMView.ConfigureDEtailparameters(VDMView.View)
            tmrSearch.Stop()

        End Try
    End Sub


    ''' <summary>
    ''' Substitutes values into WindowPartSearch for each view parameter whose name contains
    ''' Local.DetailParam; other parameters are skipped. String.Contains and String.Replace are
    ''' ordinal, so unlike the = tests in this file they are case-sensitive.
    ''' </summary>
    Private Sub AddViewParametersAdvancedSearch()

        Dim ViewInfo As ViewInfo = VDMView.ReturnView

        For iLoop = 0 To ViewInfo.Parameters.Count - 1

            Dim ViewParams As New ViewParameter
            ViewParams = ViewInfo.Parameters(iLoop)
            If ViewParams.Name.Contains(Local.DetailParam) Then
                If ViewParams.AllowSuppressSQL Then
                    ' A value equal to SuppressValue removes the placeholder entirely, dropping
                    ' that condition from the filter text.
                    If ViewParams.Value = ViewParams.SuppressValue Then
                        WindowPartSearch = WindowPartSearch.Replace(ViewParams.Name, "")
                    Else
                        ' The placeholder is first expanded to the parameter's SQLStatement, then
                        ' every copy of the name, including one inside that statement, becomes
                        ' Value. Example: name N, SQLStatement "Amt > N" and Value 5 turn "AND N"
                        ' into "AND Amt > N" and then "AND Amt > 5".
                        WindowPartSearch = WindowPartSearch.Replace(ViewParams.Name, ViewParams.SQLStatement)
                        WindowPartSearch = WindowPartSearch.Replace(ViewParams.Name, ViewParams.Value)
                    End If
                Else
                    ' Without suppression the name is replaced directly by Value. Results are
                    ' written back into WindowPartSearch, so a substituted placeholder is no
                    ' longer present for later calls.
                    WindowPartSearch = WindowPartSearch.Replace(ViewParams.Name, ViewParams.Value)
                End If
            End If
        Next



    End Sub


    ''' <summary>
    ''' Menu version of the filter run, following the same steps as btnApplyFilterGroup_Click except
    ''' that it also saves txtSQLAdvancedDetails.Text into AdvancedSearchString and does not strip
    ''' quotes for CACHE connections.
    ''' </summary>
    Private Sub BtnUpdateFilterGroupMenu_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnUpdateFilterGroupMenu.ItemClick

        Try
            NbiViewErrors_LinkClicked()

            Dim ViewInfo As ViewInfo = VDMView.ReturnView
            If StatisticsDetail.BindingTable.Rows.Count > 0 Then
                Select Case True

                    ' Always taken; it groups the control locking and progress-bar reset.
                    Case True

                        btnSearch.Enabled = False
                        btnViewSqlQuery.Enabled = False
                        iOpen.Enabled = False
                        RecentToolStripMenuItem.Enabled = False

                        btnAbortSearch.Visibility = True

                        AdvancedSearchString = txtSQLAdvancedDetails.Text

                        ProgressBar1.EditValue = 0
                        ProgressBar1.Visibility = BarItemVisibility.Always
                        tmrVDM.Enabled = True

                        ResetToolStripMenuItem.Enabled = False
                        If My.Forms.FinishedReporting.Visible Then
                            My.Forms.FinishedReporting.ProgressBarEditItem1.EditValue = 0
                            My.Forms.FinishedReporting.ProgressBarEditItem1.Visibility = BarItemVisibility.Always
                        End If
                End Select

                SetLists(StatisticsDetail.ReturnConnection(StatisticsDetail.SelectedConnection), True)

                GroupString = CreateGroupStatement()
                SummaryString = CreateSummaryStatement()

                ' Parameter substitution has to come before WindowPartSearch is used as the
                ' RowFilter below.
                AddViewParametersAdvancedSearch()

                StatisticsDetail.BindingTableFiltered = StatisticsDetail.BindingTable.Copy

                Try
                    If ViewInfo.AdvancedFilteringOption Then
                        DvDatamember = New DataView(StatisticsDetail.BindingTableFiltered) With {.RowFilter = txtDataSetFilter.Text, .Sort = SortString}
                    Else
                        DvDatamember = New DataView(StatisticsDetail.BindingTableFiltered) With {.RowFilter = WindowPartSearch, .Sort = SortString}
                    End If

                    ' If filtering throws, the unfiltered copy from above remains what the grid
                    ' and pivot are bound to.
                    StatisticsDetail.BindingTableFiltered = DvDatamember.ToTable

                Catch ex As Exception
                    If ex.Message = Local.ConvertFormatChange Then
                        LogEvent(ex.Message, Local.LogFileCondition, Local.LogConditionFailed)
                    Else
                        LogEvent(ex.Message, Local.LogFileCondition, Local.LogConditionReview)
                    End If

                End Try

                DvgReportResultsColumnView = dvgReportResults.MainView

                dvgReportResults.DataSource = StatisticsDetail.BindingTableFiltered

                IncrementUsage()

                ' The pivot source depends only on SummaryPivotTable, whichever branch runs.
                If ViewInfo.SummaryOnlyView = False Then

                    If ViewInfo.SummaryPivotTable Then
                        pvtDetails.DataSource = StatisticsSummary
                    Else
                        pvtDetails.DataSource = StatisticsDetail.BindingTableFiltered
                    End If

                    ConfigureGridView(ViewInfo)

                Else
                    If ViewInfo.SummaryPivotTable Then
                        pvtDetails.DataSource = StatisticsSummary
                    Else
                        pvtDetails.DataSource = StatisticsDetail.BindingTableFiltered
                    End If


                    ConfigureGridView(ViewInfo)
                End If
            Else

                Dim x As New VDMYesNoMessageBox
                x.LabelControl1.Text = Local.EmptyReturnSet '"Empty return set, do you wish to modify the search?"
                x.YesNoType = Local.EmptySet
                x.ShowDialog()
                Dim resp As String = x.Response

                If resp = Local.Yes Then
                    VDMInitiateSearch()
                End If

            End If

            'Change to rest everything because of Stop or Continue
        Catch ex As Exception
            ' Same recovery as the button handler: log the error, unlock controls, hide progress,
            ' stop both timers and reconfigure detail parameters.
            LogEvent(CurrentUser, VDMView.View.ViewName, Local.Error + ex.Message, False, "", Local.LogFileError, 3154, StatisticsDetail.ReturnConnection(StatisticsDetail.SelectedConnection))
            btnSearch.Enabled = True
            btnViewSqlQuery.Enabled = True
            iOpen.Enabled = True
            RecentToolStripMenuItem.Enabled = True

            btnAbortSearch.Visibility = False
            ResetToolStripMenuItem.Enabled = True
            tmrVDM.Enabled = False
            ProgressBar1.Visibility = BarItemVisibility.Never
            VDMView.ConfigureDEtailparameters(VDMView.View)
            tmrSearch.Stop()

        End Try

    End Sub


End Class
End Namespace
