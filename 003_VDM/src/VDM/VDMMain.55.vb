' Handles several form events and helpers: clearing table links and their field highlights,
' loading a chosen report's result tables into the detail and summary grids, resetting the shared
' datasets, toggling the sort mode, and opening support. A selected report name is cut down to a
' table name, which then picks both the DSReports table and the matching VoV job to load. Most of
' the state lives in VDMFactory and is shared with the rest of the form. Goal is a standalone
' calculation with no form state. With Option Compare Text, every string comparison here ignores
' case.
Option Compare Text

Imports System.IO

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private Sub btnResetTables_Click(sender As System.Object, e As System.EventArgs) Handles btnResetTables.Click
        ' Does nothing while ProgressBar1 is visible. Any failure during the reset is swallowed by
        ' the outer Try.
        If ProgressBar1.Visibility = DevExpress.XtraBars.BarItemVisibility.Never Then
            Try
                For tableIndex As Integer = 0 To VDMFactory.Now.View.VDMSourceTables.Count - 1
                    For linkIndex As Integer = 0 To VDMFactory.Now.View.VDMSourceTables(tableIndex).Links.Count - 1
                        Try
                            ' Each link's source and destination field controls sit at child index
                            ' 3 of their table panel. The inner Try skips a link whose panel or
                            ' field is missing, so the rest of the links still get cleared.
                            PanelLinking.Controls(VDMFactory.Now.View.VDMSourceTables(tableIndex).Links(linkIndex).SourceTable).Controls(3).Controls(VDMFactory.Now.View.VDMSourceTables(tableIndex).Links(linkIndex).SourceField).BackColor = Color.Transparent
                            PanelLinking.Controls(VDMFactory.Now.View.VDMSourceTables(tableIndex).Links(linkIndex).DestinationTable).Controls(3).Controls(VDMFactory.Now.View.VDMSourceTables(tableIndex).Links(linkIndex).DestinationField).BackColor = Color.Transparent
                        Catch ex As Exception
                        End Try
                    Next
                    ' Links are cleared per table before the table list itself is cleared.
                    VDMFactory.Now.View.VDMSourceTables(tableIndex).Links.Clear()
                Next
                VDMFactory.Now.View.VDMSourceTables.Clear()
                ' Repaints the linking panel so it reflects the cleared links.
                PanelLinking.Invalidate()
                VDMFactory.ResetLinking()
                VDMFactory.Now.View.MDSLinkedFields.Clear()
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub LoadSelectedReport()
        Dim viewName As String = ""
        ' Unbinds both grids and drops their columns first, so nothing from the previous report
        ' stays on screen if no branch matches.
        dvgSummary.DataSource = Nothing
        dvgReportResults.DataSource = Nothing
        GridView1.Columns.Clear()
        GridView2.Columns.Clear()
        If lstReportFields.SelectedItem IsNot Nothing Then
            If lstReportFields.SelectedItem.ToString().EndsWith("") Then
                ' Drops the last 8 characters of the list entry, then takes the file name without
                ' its extension to get the view name used as the table key.
                viewName = lstReportFields.SelectedItem.ToString().Substring(0, lstReportFields.SelectedItem.ToString().Length - 8)
                viewName = Path.GetFileNameWithoutExtension(viewName)
                dvgReportResults.DataSource = VDMFactory.DSReports.Tables(viewName & "")
                dvgReportResults.MainView.RefreshData()
                NavigationFrameMain.SelectedPage = NavPageDetails
                NavBarMain.SelectedItem = NavBarItemView
                RefreshViewLayout()
                lblSelectedPage.Text = ""
                ResetNavBarFonts()
                nbiDetails.Appearance.Font = New Font(nbiDetails.Appearance.Font, FontStyle.Bold)
                tssRowCount.Caption = "" & dvgReportResults.MainView.DataRowCount
            ElseIf lstReportFields.SelectedItem.ToString().EndsWith("") Then
                ' Same trimming as above, but drops 18 characters. This branch binds both grids
                ' and does not change the page.
                viewName = lstReportFields.SelectedItem.ToString().Substring(0, lstReportFields.SelectedItem.ToString().Length - 18)
                viewName = Path.GetFileNameWithoutExtension(viewName)
                dvgReportResults.DataSource = VDMFactory.DSReports.Tables(viewName & "")
                dvgSummary.DataSource = VDMFactory.DSReports.Tables(viewName & "")
                tssRowCount.Caption = "" & dvgReportResults.MainView.DataRowCount
            ElseIf lstReportFields.SelectedItem.ToString().EndsWith("") Then
                viewName = lstReportFields.SelectedItem.ToString().Substring(0, lstReportFields.SelectedItem.ToString().Length - 8)
                viewName = Path.GetFileNameWithoutExtension(viewName)
                dvgSummary.DataSource = VDMFactory.DSReports.Tables(viewName & "")
                dvgSummary.MainView.RefreshData()
                NavigationFrameMain.SelectedPage = NavPageSummary
                RefreshViewLayout()
                lblSelectedPage.Text = ""
                ResetNavBarFonts()
                nbiSummary.Appearance.Font = New Font(nbiDetails.Appearance.Font, FontStyle.Bold)
                tssRowCount.Caption = "" & dvgSummary.MainView.DataRowCount
            End If
            ' These steps run whenever an item is selected, even if no branch matched and viewName
            ' stayed empty.
            CmbVoVViews.BringToFront()
            CmbVoVViews.Visible = True
            dvgReportResults.MainView.PopulateColumns()
            dvgSummary.MainView.PopulateColumns()
            dvgSumDetail.MainView.PopulateColumns()
            ' With no view name, the first VoV job is loaded if there is one. Otherwise every job
            ' whose ViewName matches is loaded, compared without case because of Option Compare
            ' Text.
            If viewName = "" Then
                If VDMFactory.Now.VoV.VoVJobs.Count > 0 Then VoVProcessor.LoadJob(VDMFactory.Now.VoV.VoVJobs(0), True)
            Else
                For jobIndex As Integer = 0 To VDMFactory.Now.VoV.VoVJobs.Count - 1
                    If viewName = VDMFactory.Now.VoV.VoVJobs(jobIndex).ViewName Then VoVProcessor.LoadJob(VDMFactory.Now.VoV.VoVJobs(jobIndex), True)
                Next
            End If
            ViewManager.LoadViewSettings(VDMFactory.Now.View)
            txtSQLAdvancedDetails.Text = ""
            chkUseAdvancedQuery.Checked = False
        End If
    End Sub

    Private Sub lstReportFields_SelectedValueChanged(sender As System.Object, e As System.EventArgs) Handles lstReportFields.SelectedValueChanged
        Try
            ' And is not short-circuit, so every condition is evaluated. An exception from any of
            ' them is caught below, and then no report is loaded.
            If VDMFactory.Now.VoV.ViewName <> "" And VDMFactory.Now.VoV.VoVOption = "" And Not VoVProcessor.Processing And VDMFactory.DSReports.Tables.Count > 0 And Not VDMFactory.Now.VoV.VoVSettings.UnionAll And VDMFactory.Now.VoV.ReportTables.Count = 0 Then
                If Not VDMFactory.Now.VoV.VoVSettings.UnionAll AndAlso Not VDMFactory.Now.Schedule AndAlso Not VDMFactory.Now.MasterJob Then
                    LoadSelectedReport()
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

	''' <summary>
	''' Reset dataset for next use
	''' </summary>
	''' <remarks></remarks>
    Public Sub ResetDS()
        ' Replaces the working tables with empty DataTables rather than clearing them.
        VDMFactory.DBUpdate.UpdateResults(New DataTable) ' reset updating data table used to hold only updated records for VoV
        VDMFactory.NExpr = New DataTable
        VDMFactory.DBUpdate.BindingTableFiltered = New DataTable 'Reset bound filtered table which could contain deleted or filtered records
        VDMFactory.Results = New DataTable

        ' Reset each table in the dataset.
        While VDMFactory.DS.Tables.Count > 0
            Dim table As DataTable = VDMFactory.DS.Tables(0)
            ' Tables are removed one at a time from index 0. The loop exits at the first table
            ' that cannot be removed, so it cannot spin forever, and Reset then clears whatever is
            ' left.
            If VDMFactory.DS.Tables.CanRemove(table) Then
                ' The table can be removed, so remove it.
                VDMFactory.DS.Tables.Remove(table)
            Else
                Exit While
            End If
        End While
        VDMFactory.DS.Reset()
        While VDMFactory.DSProcessed.Tables.Count > 0
            Dim table As DataTable = VDMFactory.DSProcessed.Tables(0)
            If VDMFactory.DSProcessed.Tables.CanRemove(table) Then
                ' The table can be removed, so remove it.
                VDMFactory.DSProcessed.Tables.Remove(table)
            Else
                Exit While
            End If
        End While
        VDMFactory.DSProcessed.Reset()

    End Sub

    Private Sub OpenLink_Click(sender As System.Object, e As System.EventArgs)
        Dim url As String = ""
        Process.Start(url)
    End Sub

    Private Sub chkClientSideSorting_ItemClick(sender As System.Object, e As System.EventArgs) Handles chkClientSideSorting.ItemClick
        If chkClientSideSorting.Checked Then
            ' Turning client-side sorting on also turns the summary-only view off. Turning it off
            ' does not change that view.
            VDMFactory.Now.View.CSSorting = True
            tssClientSideSorting.Caption = "CS Sort"
            VDMFactory.Now.View.SummaryOnlyView = False
            SummaryOnlyViewToolStripMenuItem.Checked = False
        Else
            VDMFactory.Now.View.CSSorting = False
            tssClientSideSorting.Caption = "SS Sort"
        End If
    End Sub
    Private Sub SupportToolStripMenuItem_ItemClick(sender As System.Object, e As System.EventArgs) Handles SupportToolStripMenuItem.ItemClick
        ' Counts the support request before opening VDMFactory.Support.
        VDMFactory.VDMUsage.Support += 1
        Process.Start(VDMFactory.Support)
    End Sub
	''' <summary>
	''' Type "C" (any case) adds Goal1 and Goal2, using whichever is present. Any other type takes
	''' Goal2 after the 15th of the month and Goal1 otherwise. If the result is not positive, it
	''' falls back to Amt scaled by WorkDays/UsedDays. For example, WorkDays 20, UsedDays 10 and Amt
	''' 500 give 1000.
	''' </summary>
	Public Shared Function Goal(ByVal Type As String, ByVal CashDate As Date, ByVal UsedDays As Integer, ByVal WorkDays As Integer, ByVal Goal1 As Object, ByVal Goal2 As Object, ByVal Amt As Decimal) As Decimal
		Dim mygoal As Decimal = 0
		If Type = "C" Then
			If Goal1 Is Nothing And Goal2 Is Nothing Then
			Else
				If Goal2 Is Nothing Then
					If Goal1 IsNot Nothing Then mygoal = (Goal1)
				Else
					' Goal1 + Goal2 is late-bound Object addition, converted to Decimal
					' afterwards.
					If Goal1 IsNot Nothing Then mygoal = CDec((Goal1) + (Goal2)) Else mygoal = CDec((Goal2))
				End If
			End If
		Else
			If DatePart(DateInterval.Day, CashDate) > 15 Then
				If Goal2 IsNot Nothing Then mygoal = (Goal2)
			Else
				If Goal1 IsNot Nothing Then mygoal = (Goal1)
			End If
		End If
		' Applies only when UsedDays is zero or less, which also avoids dividing by zero below.
		If mygoal <= 0 _
		   And UsedDays <= 0 Then
			mygoal = Amt
		End If
		If mygoal <= 0 _
		   And UsedDays > 0 Then
			' Computed in Double and then converted back to Decimal, so the result can carry
			' floating-point rounding.
			mygoal = CDec(WorkDays / CDbl(UsedDays) * Convert.ToDouble(Amt))
		End If
		Return mygoal
	End Function
End Class
End Namespace
