Option Compare Text
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Handles the Click event for the "Change Column Name" context menu item in the Summary grid.
    ''' Allows the user to input a new column name, updates the grid's column caption, and remembers the formatting if applicable.
    ''' Also writes an error log if an exception occurs during the process.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The event data.</param>
    ''' <remarks>
    ''' This method prompts the user for a new column name using a custom input dialog, sets the new caption for the selected column,
    ''' and remembers the formatting if the column is bound. Errors during renaming are logged with relevant metadata.
    ''' </remarks>

    Private Sub SummaryChangeColumnNameToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SummaryChangeColumnNameToolStripMenuItem.ItemClick
        Try
            Dim sInputString As String = ""
            Dim iBox As New VDMInputBox
            iBox.InputQuestion = "Please enter the new column name:"
            iBox.InputType = "Change Column Name"
            iBox.ShowDialog()
            sInputString = iBox.InputValue
            iBox.Dispose()
            If String.IsNullOrEmpty(sInputString) Then
                Exit Sub
            End If

            ' HideViewSummaryColumns reads this shared field and never sets it itself, so it
            ' depends on this assignment having run.
            GlobalVars.DvgSummaryView = CType(dvgSummary.MainView, DevExpress.XtraGrid.Views.Base.ColumnView)
            ' If no column has the field name SelectedColumnName, the assignment fails, the
            ' caption stays unchanged and the error is logged with 3071.
            GlobalVars.DvgSummaryView.Columns(SelectedColumnName).Caption = sInputString
            ' Only bound columns have their new caption remembered; a renamed unbound column keeps
            ' it only in the current grid.
            If GlobalVars.DvgSummaryView.Columns(SelectedColumnName).UnboundType = DevExpress.Data.UnboundColumnType.Bound Then
                RememberFormatting("ColumnName", sInputString)
            End If
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error changing column name. " & ex.Message, False, "SummaryChangeColumnName", "Warning", 3071, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Handles the Click event for the "Hide Column" context menu item in the report results grid.
    ''' Hides the currently selected column from view and logs any errors that occur during the process.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The event data.</param>
    ''' <remarks>
    ''' This method sets the visibility of the selected column to False in the report results grid,
    ''' and adds the column to the hidden columns of the current view.
    ''' </remarks>
    Private Sub HideColumnToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HideColumnToolStripMenuItem.ItemClick
        Try
            GlobalVars.DvgReportResultsColumnView = CType(dvgReportResults.MainView, DevExpress.XtraGrid.Views.Base.ColumnView)
            GlobalVars.DvgReportResultsColumnView.Columns(SelectedColumnName).Visible = False
            ' The name is added only after the column was found and hidden, since a failed lookup
            ' jumps straight to the Catch. Hiding the same column twice adds the name twice;
            ' HideViewColumns tolerates duplicates because it just sets Visible to False again.
            GlobalVars.RunInfo.View.HiddenColumns.Add(SelectedColumnName)
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error hiding column. " & ex.Message, False, "HideColumn", "Warning", 3072, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Hides columns in the report results grid that are marked as hidden in the specified <paramref name="Report"/> object.
    ''' </summary>
    ''' <param name="Report">An object containing the report information, including the list of columns to hide.</param>
    ''' <remarks>
    ''' This method iterates through all columns in the report results grid and sets their visibility to False
    ''' if their field name matches any entry in the HiddenColumns collection of the provided report.
    ''' If an error occurs during processing, the error is logged using AddViewError.
    ''' </remarks>
    Private Sub HideViewColumns(ByVal Report As ViewInfo)
        Try
            GlobalVars.DvgReportResultsColumnView = CType(dvgReportResults.MainView, DevExpress.XtraGrid.Views.Base.ColumnView)
            For Each vColumn As DevExpress.XtraGrid.Columns.GridColumn In GlobalVars.DvgReportResultsColumnView.Columns
                ' Each column is compared with every hidden name, so the work is columns times
                ' hidden entries; an empty HiddenColumns list hides nothing.
                For a As Integer = 0 To Report.HiddenColumns.Count - 1
                    ' Under Option Compare Text this = is case-insensitive. The loop only hides
                    ' columns; a name removed from HiddenColumns does not make its column visible
                    ' again here.
                    If vColumn.FieldName = CStr(Report.HiddenColumns(a)) Then
                        GlobalVars.DvgReportResultsColumnView.Columns(vColumn.FieldName).Visible = False
                    End If
                Next
            Next
        Catch ex As Exception
            GlobalVars.AddViewError(ex.Message, "HideViewColumns", "Error Hiding Column")
        End Try
    End Sub
    ''' <summary>
    ''' Hides columns in the summary view that are marked as hidden in the current report information.
    ''' </summary>
    ''' <remarks>
    ''' This method iterates through all columns in the summary view and sets the visibility of any column
    ''' whose field name matches an entry in the HiddenSummaryColumns collection of the current report to False.
    ''' This is typically used to ensure that columns designated as hidden are not displayed in the summary grid.
    ''' </remarks>
    Private Sub HideViewSummaryColumns()
        Try
            ' DvgSummaryView is not assigned here and must have been set beforehand, as
            ' SummaryChangeColumnName does. Any failure, including that field still being Nothing,
            ' is swallowed by the empty Catch.
            For Each vColumn As DevExpress.XtraGrid.Columns.GridColumn In GlobalVars.DvgSummaryView.Columns
                For a As Integer = 0 To GlobalVars.RunInfo.View.HiddenSummaryColumns.Count - 1
                    If vColumn.FieldName = CStr(GlobalVars.RunInfo.View.HiddenSummaryColumns(a)) Then
                        GlobalVars.DvgSummaryView.Columns(vColumn.FieldName).Visible = False
                    End If
                Next
            Next
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Determines whether the specified column name matches the unqualified field name at the end of the provided list item string.
    ''' Matching is case-insensitive and ignores underscores and spaces in the list item string.
    ''' </summary>
    ''' <param name="LstItem">The string representing the list item, typically in the form "SchemaOrTable.FieldName" or similar.</param>
    ''' <param name="Name">The column name to check for a match against the end of the list item string.</param>
    ''' <returns>True if the list item string ends with ".ColumnName" after removing underscores and spaces and converting to uppercase; otherwise, False.</returns>
    Private Function FieldMatch(ByVal LstItem As String, ByVal Name As String) As Boolean
        Dim BoolMatch As Boolean
        Dim Field As String = LstItem.Replace("_", "")
        Field = Field.Replace(" ", "")
        ' Only LstItem is stripped of underscores and spaces, so Name must arrive already
        ' stripped. Example: dbo.Order_Date with Name OrderDate becomes DBO.ORDERDATE, which ends
        ' with .ORDERDATE and matches; Name Order_Date would not. An item with no dot never
        ' matches.
        If Field.ToUpper.EndsWith("." & Name.ToUpper) = True Then
            BoolMatch = True
        Else
            BoolMatch = False
        End If
        FieldMatch = BoolMatch
    End Function
    ''' <summary>
    ''' Handles the Click event for the "Add Equal Speed Filter" context menu item.
    ''' Adds a filter condition for the selected grid value to the filter tree list, using the matching field from the report fields list.
    ''' Only one equality filter is added per click.
    ''' If an error occurs during processing, it is logged.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The event data.</param>
    Private Sub AddEqualSpeedFilterToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AddEqualSpeedFilterToolStripMenuItem.ItemClick
        Dim LstIndex As Integer
        Try
            ' In Visual Basic, comparing a string with Nothing by <> treats Nothing and an empty
            ' string as equal, so both cases land in the Else branch.
            If SelectedColumnName <> Nothing Then
                For LstIndex = 0 To lstReportFields.Items.Count - 1
                    If GlobalVars.IdentifierNeedsDelimiters(SelectedColumnName) = True Then
                        If GlobalVars.VDMSettings.SCSBrackets = True Then
                            ' String.EndsWith is not governed by Option Compare Text, so this
                            ' match is case-sensitive, unlike the = comparisons in
                            ' HideViewColumns. With SCSBrackets on, a grid column named Order Date
                            ' matches a list value ending in .[Order Date]; with it off, the value
                            ' must end in ."Order Date".
                            If lstReportFields.Items(LstIndex).Value.ToString.EndsWith(".[" & SelectedColumnName & "]") Then
                                ' From here SelectedColumnName holds the full list value, not the
                                ' grid column name, and keeps it for later menu clicks until
                                ' something sets it again.
                                SelectedColumnName = CStr(lstReportFields.Items(LstIndex).Value)
                                ' Passing Nothing as the parent appends the condition as a
                                ' top-level node of TLFilter. The array fills the node's cells in
                                ' order: field, operator, grid value, conjunction, then two
                                ' further cells.
                                TLFilter.AppendNode(New Object() {lstReportFields.Items(LstIndex).Value, "Equals", SelectedDvgValue, "And", Nothing, True}, Nothing)
                                SelectedColumnName = CStr(lstReportFields.Items(LstIndex).Value)
                                ' Exit For stops at the first list item whose value ends with the
                                ' column name, so when two tables share a column name only the
                                ' earlier item in lstReportFields gets the filter.
                                Exit For
                            End If
                        Else
                            If lstReportFields.Items(LstIndex).Value.ToString.EndsWith(".""" & SelectedColumnName & """") Then
                                SelectedColumnName = CStr(lstReportFields.Items(LstIndex).Value)
                                TLFilter.AppendNode(New Object() {lstReportFields.Items(LstIndex).Value, "Equals", SelectedDvgValue, "And", Nothing, True}, Nothing)
                                SelectedColumnName = CStr(lstReportFields.Items(LstIndex).Value)
                                Exit For
                            End If
                        End If
                    Else
                        If lstReportFields.Items(LstIndex).Value.ToString.EndsWith("." & SelectedColumnName) Then
                            SelectedColumnName = CStr(lstReportFields.Items(LstIndex).Value)
                            TLFilter.AppendNode(New Object() {lstReportFields.Items(LstIndex).Value, "Equals", SelectedDvgValue, "And", Nothing, True}, Nothing)
                            SelectedColumnName = CStr(lstReportFields.Items(LstIndex).Value)
                            Exit For
                        End If
                    End If
                Next
                ' This is called whether or not a list item matched; when none matched, no node is
                ' appended but the call still happens.
                SetAndCreateStatement()
            Else
                DevExpress.XtraEditors.XtraMessageBox.Show("Please reselect the item that you'd like to filter.", "Please try again")
            End If
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error adding equal to speed filter. " & ex.Message, False, "AddEqualSpeedFilter", "Warning", 3074, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Handles the Click event for the "Add Not Equal Speed Filter" context menu item.
    ''' Adds a filter condition for the selected grid value to the filter tree list, using the matching field from the report fields list.
    ''' Only one "does not equal" filter is added per click.
    ''' If an error occurs during processing, it is logged.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The event data.</param>
    Private Sub AddNotEqualSpeedFilterToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AddNotEqualSpeedFilterToolStripMenuItem.ItemClick
        Dim LstIndex As Integer
        Try
            If SelectedColumnName <> Nothing Then
                For LstIndex = 0 To lstReportFields.Items.Count - 1
                    If GlobalVars.IdentifierNeedsDelimiters(SelectedColumnName) = True Then
                        If GlobalVars.VDMSettings.SCSBrackets = True Then
                            If lstReportFields.Items(LstIndex).Value.ToString.EndsWith(".[" & SelectedColumnName & "]") Then
                                SelectedColumnName = CStr(lstReportFields.Items(LstIndex).Value)
                                TLFilter.AppendNode(New Object() {lstReportFields.Items(LstIndex).Value, "Does not equal", SelectedDvgValue, "And", Nothing, True}, Nothing)
                                SelectedColumnName = CStr(lstReportFields.Items(LstIndex).Value)
                                Exit For
                            End If
                        Else
                            If lstReportFields.Items(LstIndex).Value.ToString.EndsWith(".""" & SelectedColumnName & """") Then
                                SelectedColumnName = CStr(lstReportFields.Items(LstIndex).Value)
                                TLFilter.AppendNode(New Object() {lstReportFields.Items(LstIndex).Value, "Does not equal", SelectedDvgValue, "And", Nothing, True}, Nothing)
                                SelectedColumnName = CStr(lstReportFields.Items(LstIndex).Value)
                                Exit For
                            End If
                        End If
                    Else
                        If lstReportFields.Items(LstIndex).Value.ToString.EndsWith("." & SelectedColumnName) Then
                            SelectedColumnName = CStr(lstReportFields.Items(LstIndex).Value)
                            TLFilter.AppendNode(New Object() {lstReportFields.Items(LstIndex).Value, "Does not equal", SelectedDvgValue, "And", Nothing, True}, Nothing)
                            SelectedColumnName = CStr(lstReportFields.Items(LstIndex).Value)
                            Exit For
                        End If
                    End If
                Next
                SetAndCreateStatement()
            Else
                DevExpress.XtraEditors.XtraMessageBox.Show("Please reselect the item that you'd like to filter.", "Please try again")
            End If
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error adding not equal to speed filter. " & ex.Message, False, "AddNotEqualSpeedFilter", "Warning", 3075, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Handles the Tick event of the VDM timer. Updates the progress bar and finished reporting progress bar based on the current VDM error status and timer value.
    ''' </summary>
    ''' <param name="sender">The source of the event, typically the timer control.</param>
    ''' <param name="e">The event data.</param>
    ''' <remarks>
    ''' If a VDM error occurs, the progress bar is reset and hidden, the timers are stopped, and the UI is updated to allow further actions.
    ''' Otherwise, the progress bar and finished reporting progress bar are incremented. If the progress reaches 100, both progress bars are reset to zero.
    ''' </remarks>
    Private Sub TmrVDM_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrVDM.Tick
        ' VDMError is not set in this form; when it is 1, this tick stops both timers and turns
        ' the search, query, reset, open and recent controls back on.
        If GlobalVars.VDMError = 1 Then
            ProgressBar1.EditValue = 0
            ProgressBar1.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
            tmrVDM.Enabled = False
            tmrSearch.Stop()
            btnSearch.Enabled = True
            btnViewSqlQuery.Enabled = True
            ResetToolStripMenuItem.Enabled = True
            iOpen.Enabled = True
            RecentToolStripMenuItem.Enabled = True
            btnAbortSearch.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
            btnAbortSearch.Enabled = True
            ' Clearing the flag last makes the recovery run once per error; if the timer is
            ' started again, later ticks go back to advancing the bars.
            GlobalVars.VDMError = 0
        Else
            ProgressBar1.EditValue = ProgressBar1.EditValue + 1
            If FinishedReporting.Visible = True Then
                FinishedReporting.ProgressBarEditItem1.EditValue = FinishedReporting.ProgressBarEditItem1.EditValue + 1
            End If
            ' With EditValue starting at 0, the bar rises one step per tick and is set back to 0
            ' on the tick that reaches 100, so it cycles through 0 to 99. The FinishedReporting
            ' bar is zeroed at the same moment, so if it became visible mid-cycle it resets before
            ' counting 100 ticks.
            If ProgressBar1.EditValue >= 100 Then
                ProgressBar1.EditValue = 0
                If FinishedReporting.Visible = True Then
                    FinishedReporting.ProgressBarEditItem1.EditValue = 0
                End If
            End If
        End If
    End Sub


End Class
