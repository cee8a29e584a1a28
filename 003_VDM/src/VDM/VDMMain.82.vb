' Handlers on the main ribbon form for several option panels: turning advanced filtering on and
' off, opening and resetting the chart designer, switching advanced query mode, merging Versions
' of View jobs before saving, queuing job files, capping the number of parameter pages, and
' keeping the default-view check boxes exclusive. They share their state through MainForm globals
' (VDMView, VDMFilter, VDMOptions, VDM) rather than passing data between themselves. Option
' Compare Text makes every string comparison here case-insensitive, including the Select Case
' labels, the "Yes" response and the parameter and expression name matches.
Option Compare Text

Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraTreeList.Nodes
Imports System.ComponentModel
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraCharts
Imports DevExpress.XtraPivotGrid.Data
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraScheduler.Extensions
Imports DevExpress.XtraNavBar
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraRichEdit
Imports DevExpress.Dashboard
Imports DevExpress.Spreadsheet
Imports DevExpress.Data
Imports VDM.VDMLicensingService
Imports DevExpress.XtraCharts.Designer

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    ''' <summary>
    ''' One-shot flag: when set, the next chkAdvFiltering change only clears it and forces the box
    ''' checked, skipping the normal toggle.
    ''' </summary>
    Dim manageFileGroup As Boolean

    ''' <summary>
    ''' Set by OverSaving once the merged VoV passes its checks and Save/Save As are enabled.
    ''' </summary>
    Private isVoVBeingCreated As Boolean

    ''' <summary>
    ''' Switches between implied-AND tree filtering and the expression filter panel; both directions
    ''' clear the current filter first.
    ''' </summary>
    Private Sub chkAdvFiltering_CheckedChanged(sender As Object, e As EventArgs) Handles chkAdvFiltering.CheckedChanged
        Try

            ' If the box was unchecked, setting Checked here can raise this event again with the
            ' flag already cleared, which then runs the normal branch.
            If manageFileGroup = True Then
                manageFileGroup = False
                chkAdvFiltering.Checked = True
            Else

                ' For VoV views the check box changes but no filter state is touched.
                If MainForm.VDMView.IsVoV = False Then
                    Select Case chkAdvFiltering.Checked
                        ' Unchecked: restore implied-AND mode, re-enable the tree, hide the
                        ' expression panel and collapse the dataset filter box to zero height.
                        Case False
                            MainForm.VDMFilter.Clear()
                            MainForm.VDMView.View.AdvancedFilteringOption = False
                            MainForm.VDMOptions.ImpliedandOption = True
                            ImpliedANDToolStripMenuItem.Checked = True
                            Me.txtFilterStatement.SendToBack()
                            Me.TLFilter.Enabled = True
                            Me.PanelExpressionFilter.Visible = False
                            Me.txtDataSetFilter.Height = 0
                        ' Checked: reload the tree, turn implied AND off, count the use, and split
                        ' PanelControl9's height into three equal panes; 300 gives 100 each, and
                        ' 301 gives 100.33, which rounds to 100 on assignment.
                        Case True
                            MainForm.VDMFilter.Clear()
                            LoadTree()
                            MainForm.VDMOptions.ImpliedandOption = False
                            ImpliedANDToolStripMenuItem.Checked = False
                            MainForm.VDMUsage.AdvFiltering = MainForm.VDMUsage.AdvFiltering + 1
                            Me.PanelExpressionFilter.Visible = True
                            Me.PanelControl4.Height = Me.PanelControl9.Height / 3
                            Me.PanelControl15.Height = Me.PanelControl9.Height / 3
                            Me.txtDataSetFilter.Height = Me.PanelControl9.Height / 3
                    End Select

                End If
            End If
        Catch ex As Exception
            ' Any failure is only reported; nothing is rethrown and the toggle may be half
            ' applied.
            Dim response As DialogResult = XtraMessageBox.Show("Filtering Error - " & ex.Message, "Filtering Error")
        End Try
    End Sub

    ''' <summary>
    ''' Opens the chart designer on ChartControl1, then refreshes the chart when the dialog closes.
    ''' </summary>
    Private Sub btnChartDesigner_Click(sender As Object, e As EventArgs) Handles btnChartDesigner.Click


        ' And evaluates both sides; the designer is blocked only when there is no data source and
        ' the view is not summary-only, so summary-only views open it even without results.
        If Me.dvgReportResults.DataSource Is Nothing And MainForm.VDMView.View.SummaryOnlyView = False Then



            Dim response As DialogResult = XtraMessageBox.Show("No Jobs Found for this Report, correct criteria and search again")

        Else

            Try
                ' The loading form is dealt with and the chart brought to front so the designer
                ' edits the visible control.
                FrmLoading(False)
                Dim cd As New ChartDesigner(ChartControl1)
                ChartControl1.BringToFront()
                Dim response = cd.ShowDialog()

                FrmLoadingBringToFront(False)
                ChartControl1.RefreshData()
                Me.HideNavBars()

            Catch ex As Exception

                ' Designer failures are written to the error log under code 3150 instead of being
                ' shown to the user.
                MainForm.InsertErrorLogEntry(MainForm.VDMLogConnection, MainForm.VDMView.View.ViewName, "Chart Designer Error - " & ex.Message, False, "", "Versions of View Error", 3150, MainForm.VDMConnection.ReturnConnection(MainForm.VDMConnection.SelectedConnection))

            End Try

        End If

        ' Runs on every path, including the no-results message.
        MainForm.ResizeForm()

    End Sub

    ''' <summary>
    ''' After a Yes confirmation, discards the saved chart layout and replaces the chart control
    ''' with a fresh one.
    ''' </summary>
    Private Sub btnResetChart_Click(sender As Object, e As EventArgs) Handles btnResetChart.Click
        Try


            Dim YesNoMessageBox As New VDMYesNoMessageBox
            YesNoMessageBox.LabelControl1.Text = "Are you sure you want to reset your chart?"
            YesNoMessageBox.YesNoType = "Chart"
            ' The dialog result is ignored; the decision is read from the box's Response string.
            Dim result = YesNoMessageBox.ShowDialog()
            Dim resp As String = YesNoMessageBox.Response

            ' Any response other than "Yes" (in any letter case) leaves the chart untouched.
            Select Case resp

                Case "Yes"

                    ' An empty stream replaces the stored chart layout, so the view no longer
                    ' carries the old chart definition.
                    MainForm.VDMView.View.ChartInfo = New System.IO.MemoryStream

                    ' The old control is disposed and the field reassigned, so later references to
                    ' ChartControl1 reach the new control.
                    ChartControl1.Dispose()


                    Me.ChartControl1 = New DevExpress.XtraCharts.ChartControl
                    ' The new control must be added to the page and docked, or it would not be
                    ' displayed.
                    Me.NavPageAdvChart.Controls.Add(Me.ChartControl1)

                    Me.ChartControl1.Dock = System.Windows.Forms.DockStyle.Fill
                    Me.NavPageAdvChart.Refresh()

            End Select


        Catch ex As Exception

            Dim response As DialogResult = XtraMessageBox.Show("No Reports Found, correct criteria and search again", "Reports Error")

        End Try
        MainForm.ResizeForm()
    End Sub

    ''' <summary>
    ''' Toggles advanced query mode; both directions drop the cached detail and summary grids and
    ''' reset SearchSetup so the next search rebuilds them.
    ''' </summary>
    Private Sub chkUseAdvancedQuery_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseAdvancedQuery.CheckedChanged

        Select Case chkUseAdvancedQuery.Checked

            Case True

                MainForm.VDMView.View.DVGDetails = Nothing
                MainForm.VDMView.View.DVGSummary = Nothing
                MainForm.SearchSetup = False
                SearchType = "Advanced"
                MainForm.VDMView.View.UseAdvancedQuery = True
                Me.txtAdvancedQueryEnabled.Visibility = DevExpress.XtraBars.BarItemVisibility.Always

                ' Turning advanced query on also unchecks the NLQ box, with appearance and layout
                ' updates batched around the change.
                Me.ChkUseNLQQuery.Appearance.BeginUpdate()
                Me.ChkUseNLQQuery.SuspendLayout()

                Me.ChkUseNLQQuery.Checked = False
                Me.ChkUseNLQQuery.PaintStyle = DevExpress.XtraEditors.Controls.PaintStyles.Default

                Me.ChkUseNLQQuery.ResumeLayout()
                Me.ChkUseNLQQuery.Appearance.EndUpdate()
                Me.ChkUseNLQQuery.Update()
                Me.ChkUseNLQQuery.Refresh()


            ' Turning it off returns the ribbon to the home page but leaves the NLQ box as it is.
            Case False

                SearchType = "Simple"
                Me.l.SelectedPage = Me.homeRibbonPage
                MainForm.VDMView.View.DVGDetails = Nothing
                MainForm.VDMView.View.DVGSummary = Nothing
                MainForm.SearchSetup = False
                MainForm.VDMView.View.UseAdvancedQuery = False
                Me.txtAdvancedQueryEnabled.Visibility = DevExpress.XtraBars.BarItemVisibility.Never


        End Select
    End Sub

    ''' <summary>
    ''' Copies every VoV job's parameters and embedded expressions into the VDM's own lists,
    ''' skipping names already present, then decides whether saving is allowed.
    ''' </summary>
    Private Sub OverSaving()
        Dim varSaved As New ArrayList
        Dim groupCount As Integer = 0
        Try
            ' Order numbers count only the parameters added in this call; jobs with A,B and then
            ' B,C give A=1, B=2, C=3, and the second B is skipped.
            Dim orderCount As Integer = 1
            For b = 0 To MainForm.VDM.VoVJobs.Count - 1
                For d = 0 To MainForm.VDM.VoVJobs(b).Parameters.Count - 1

                    Dim currentParameter = MainForm.VDM.VoVJobs(b).Parameters.Item(d)
                    Dim parmchk As Boolean = False
                    ' The scan does not stop at a match; any equal name among existing parameters
                    ' marks this one as present.
                    For e = 0 To MainForm.VDM.Parameters.Count - 1

                        Dim savedParameters = MainForm.VDM.Parameters.Item(e)

                        Select Case currentParameter.Name = savedParameters.Name

                            Case True
                                parmchk = True
                        End Select
                    Next

                    If parmchk = False Then

                        ' The order is written onto the job's parameter before it is added, so the
                        ' first job holding a name decides its entry.
                        currentParameter.Order = orderCount

                        MainForm.VDM.Parameters.Add(currentParameter)
                        orderCount += 1
                    End If

                Next
                ' Embedded expressions are deduplicated by name the same way, but get no order
                ' number.
                For c = 0 To MainForm.VDM.VoVJobs(b).EmbededExpressions.Count - 1

                    Dim curEEX As VDMExpression = MainForm.VDM.VoVJobs(b).EmbededExpressions.Item(c)

                    Dim EEXchk As Boolean = False

                    For a = 0 To MainForm.VDM.EmbededExpressions.Count - 1

                        Dim savedEEX As VDMExpression = MainForm.VDM.EmbededExpressions.Item(a)

                        Select Case curEEX.Name = savedEEX.Name

                            Case True
                                EEXchk = True

                        End Select
                    Next

                    If EEXchk = False Then

                        MainForm.VDM.EmbededExpressions.Add(curEEX)

                    End If
                Next
                ' Records each job's group-by count in job order, for the Union check below.
                varSaved.Add(MainForm.VDM.VoVJobs(b).GroupBy.Count)

            Next


            ' Under Union every job must have as many group-bys as the first; counts 2,2,3 fail at
            ' the third job, show the message and leave saving disabled.
            Select Case MainForm.VDM.VoVSettings.VoVOption

                Case "Union"
                    Dim Flg As Boolean
                    For Z = 0 To varSaved.Count - 1
                        Select Case Z
                            Case 0

                                MainForm.VDM.VoVGroupLevel = CInt(varSaved.Item(Z))

                            Case Else

                                ' The stored item is an Object, so this comparison is resolved at
                                ' run time against the Integer level.
                                If MainForm.VDM.VoVGroupLevel <> varSaved.Item(Z) Then

                                    Dim Response = XtraMessageBox.Show("If you are doing Bursting ........" & vbCrLf & vbCrLf &
                "You cannot Save this VoV as it stands because you have more or less group by's in your different jobs than the first job you added to this VDM" & vbCrLf &
                "This means you will not get equal numbers of reports base on your group by's" & vbCrLf & vbCrLf &
                "Clear your screen and create the VoV again making sure that each job you add has the same number of group by's in it as the first job added to the VDM", "Versions of View Error")
                                    Flg = True
                                    Exit For
                                End If
                        End Select

                    Next

                    ' With no jobs, or all counts equal, saving is enabled.
                    If Flg = False Then
                        Me.isVoVBeingCreated = True
                        Me.iSave.Enabled = True
                        Me.iSaveAs.Enabled = True
                    End If


                ' Any option other than Union enables saving without the group-by check.
                Case Else

                    Me.isVoVBeingCreated = True
                    Me.iSave.Enabled = True
                    Me.iSaveAs.Enabled = True

            End Select

        Catch ex As Exception

            ' Any exception during the merge ends here; lists may already hold part of the merged
            ' items.
            Dim response As DialogResult = XtraMessageBox.Show("This is a Version of View system for Deployment on masses. Versions of registered reports can be created in this section. Note that you may save and edit this VDM definition over time adding more and more Versions of View to it.", "Versions of View Error")
        End Try
    End Sub

    ''' <summary>
    ''' Appends each chosen job file path to lstJobNames and marks a VoV job as loaded.
    ''' </summary>
    Private Sub btnAddItems_Click(sender As Object, e As EventArgs) Handles btnAddItems.Click
        OpenFileDialogAS.Multiselect = True
        ' Filter shows the provider-specific VDMBO, DEFBO and XML job files, or all files.
        OpenFileDialogAS.Filter = MainForm.DatabaseProvider & "Files|*.VDMBO; *.DEFBO; *.XML|All files (*.*)|*.*"
        OpenFileDialogAS.InitialDirectory = MainForm.VDMOptions.AutoSchedulerDirectory
        OpenFileDialogAS.FileName = ""
        ' The dialog result is not checked; when the user cancels, FileNames is empty and nothing
        ' is added.
        OpenFileDialogAS.ShowDialog()

        ' Both branches append every non-empty name and enable Search; they differ only in the
        ' order of two assignments.
        If OpenFileDialogAS.FileNames.Count > 1 Then

            Dim strNames As String = ""

            For Each FileName In OpenFileDialogAS.FileNames

                Select Case FileName = ""

                    Case False


                        Dim index As Integer = Me.lstJobNames.Items.Add(FileName)
                        Me.btnSearch.Enabled = True
                        MainForm.VoVJobIsLoaded = True


                End Select
            Next

        Else
            For Each FileName In OpenFileDialogAS.FileNames


                Select Case FileName = ""

                    Case False

                        Dim index As Integer = Me.lstJobNames.Items.Add(FileName)
                        MainForm.VoVJobIsLoaded = True
                        Me.btnSearch.Enabled = True

                End Select
            Next

        End If

    End Sub

    ''' <summary>
    ''' Stores the typed number of parameter pages on the current view, capped at the number of
    ''' parameters available.
    ''' </summary>
    Private Sub txtNumberOfParameterPages_EditValueChanged(sender As Object, e As EventArgs) Handles txtNumberOfParameterPages.EditValueChanged
        Try
            ' For VoV views the cap comes from the VoV's parameters, but the value is still stored
            ' on this view.
            Dim vi As ViewInfo = MainForm.VDMView.ReturnView

            Dim intParamPages As Integer
            ' Non-numeric text is ignored and leaves the stored value unchanged.
            If Int32.TryParse(Me.txtNumberOfParameterPages.Text, intParamPages) Then

                Select Case MainForm.VDMView.IsVoV

                    Case True

                        ' With no parameters nothing is stored, whatever was typed.
                        If MainForm.VDMView.VoV.Parameters.Count > 0 Then
                            ' The text is converted to a number for this comparison; with 4
                            ' parameters, typing 7 resets the box to 4 and stores 4, while zero or
                            ' negative values pass uncapped.
                            If Me.txtNumberOfParameterPages.Text > MainForm.VDMView.VoV.Parameters.Count Then
                                Me.txtNumberOfParameterPages.Text = MainForm.VDMView.VoV.Parameters.Count
                                intParamPages = MainForm.VDMView.VoV.Parameters.Count
                            End If
                            vi.NumberOfParameterPages = CInt(intParamPages)
                        End If

                    Case False

                        If vi.Parameters.Count > 0 Then
                            If Me.txtNumberOfParameterPages.Text > vi.Parameters.Count Then
                                Me.txtNumberOfParameterPages.Text = vi.Parameters.Count
                                intParamPages = vi.Parameters.Count
                            End If
                            vi.NumberOfParameterPages = CInt(intParamPages)
                        End If

                End Select

            End If


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Keeps the default-view check boxes exclusive by clearing every box except the one named; an
    ''' unknown name changes nothing.
    ''' </summary>
    Private Sub ManageSummaryTotals(ByVal strElementName As String)

        Select Case strElementName
            Case "Details"
                chkDefaultSummary.Checked = False
                chkDefaultPivot.Checked = False
                chkDefaultTotals.Checked = False
                chkDefaultCharting.Checked = False
                chkDefaultGauges.Checked = False
                chkDefaultMaps.Checked = False
                chkDefaultVisualize.Checked = False
                chkDefaultFinishedReporting.Checked = False

            Case "Summary"
                chkDefaultDetails.Checked = False
                chkDefaultPivot.Checked = False
                chkDefaultTotals.Checked = False
                chkDefaultCharting.Checked = False
                chkDefaultGauges.Checked = False
                chkDefaultMaps.Checked = False
                chkDefaultVisualize.Checked = False
                chkDefaultFinishedReporting.Checked = False

            Case "Pivot"
                chkDefaultDetails.Checked = False
                chkDefaultSummary.Checked = False
                chkDefaultTotals.Checked = False
                chkDefaultCharting.Checked = False
                chkDefaultGauges.Checked = False
                chkDefaultMaps.Checked = False
                chkDefaultVisualize.Checked = False
                chkDefaultFinishedReporting.Checked = False

            ' This case and "Reporting" below both leave chkDefaultFinishedReporting as it is and
            ' clear all the others.
            Case "Finished Reporting"
                chkDefaultDetails.Checked = False
                chkDefaultSummary.Checked = False
                chkDefaultPivot.Checked = False
                chkDefaultCharting.Checked = False
                chkDefaultGauges.Checked = False
                chkDefaultMaps.Checked = False
                chkDefaultVisualize.Checked = False
                chkDefaultTotals.Checked = False

            Case "Totals"
                chkDefaultDetails.Checked = False
                chkDefaultSummary.Checked = False
                chkDefaultPivot.Checked = False
                chkDefaultCharting.Checked = False
                chkDefaultGauges.Checked = False
                chkDefaultMaps.Checked = False
                chkDefaultVisualize.Checked = False
                chkDefaultFinishedReporting.Checked = False

            Case "Charting"
                chkDefaultDetails.Checked = False
                chkDefaultSummary.Checked = False
                chkDefaultPivot.Checked = False
                chkDefaultTotals.Checked = False
                chkDefaultGauges.Checked = False
                chkDefaultMaps.Checked = False
                chkDefaultVisualize.Checked = False
                chkDefaultFinishedReporting.Checked = False

            Case "Gauges"
                chkDefaultDetails.Checked = False
                chkDefaultSummary.Checked = False
                chkDefaultPivot.Checked = False
                chkDefaultTotals.Checked = False
                chkDefaultCharting.Checked = False
                chkDefaultMaps.Checked = False
                chkDefaultVisualize.Checked = False
                chkDefaultFinishedReporting.Checked = False

            Case "Maps"
                chkDefaultDetails.Checked = False
                chkDefaultSummary.Checked = False
                chkDefaultPivot.Checked = False
                chkDefaultTotals.Checked = False
                chkDefaultCharting.Checked = False
                chkDefaultGauges.Checked = False
                chkDefaultVisualize.Checked = False
                chkDefaultFinishedReporting.Checked = False

            Case "Visualize"
                chkDefaultDetails.Checked = False
                chkDefaultSummary.Checked = False
                chkDefaultPivot.Checked = False
                chkDefaultTotals.Checked = False
                chkDefaultCharting.Checked = False
                chkDefaultGauges.Checked = False
                chkDefaultMaps.Checked = False
                chkDefaultFinishedReporting.Checked = False

            ' "Reporting" clears the same boxes as "Finished Reporting", so the finished-reporting
            ' box is never cleared by either name.
            Case "Reporting"
                chkDefaultDetails.Checked = False
                chkDefaultSummary.Checked = False
                chkDefaultPivot.Checked = False
                chkDefaultTotals.Checked = False
                chkDefaultCharting.Checked = False
                chkDefaultGauges.Checked = False
                chkDefaultMaps.Checked = False
                chkDefaultVisualize.Checked = False

        End Select


    End Sub
End Class
End Namespace
