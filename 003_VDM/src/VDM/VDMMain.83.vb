' Opens a report in its stored default view and keeps the ribbon's "default view" check items in
' step with that stored value. DefaultControl reads Report.DefaultControl, which a command-line
' view may override in debug mode. Outside debug mode it switches the navigation frame to the
' matching page, saves master settings and bolds that page's nav item. In debug mode it instead
' prints the view's control to a preview dialog and closes the form. SetDefaultControl checks the
' ribbon item matching the stored value, and the CheckedChanged handlers write a newly checked
' item back to SelectedReportInfo.View.DefaultControl. Option Compare Text makes every string
' comparison here case-insensitive, so "detailsview" matches "DetailsView".
Option Compare Text

Imports DevExpress.LookAndFeel
Imports DevExpress.XtraEditors
Imports DevExpress.XtraPrinting

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region " Windows Form Designer generated code "

#End Region

    ''' <summary>
    ''' Shows the view named by Report.DefaultControl. In debug mode a command-line view may replace
    ''' that value on the passed object before the Select Case reads it.
    ''' </summary>
    Private Sub DefaultControl(ByVal Report As ViewInfo)
        If bDebugMode Then
            ' The command-line override applies only in debug mode, with no command-line action,
            ' and when the report is neither a service process nor a task process.
            If sCommandLineAction = "" AndAlso Not SelectedReportInfo.ServiceProcess AndAlso Not SelectedReportInfo.TaskProcess Then
                Try
                    ' Any exception from closing the wait form is swallowed so that the view
                    ' selection below still runs.
                    Me.SplashScreenManager1.CloseWaitForm()
                Catch ex As Exception
                End Try

                ' An empty value or gc_None keeps the report's own default. Any other value, for
                ' example "PivotGridView", overwrites Report.DefaultControl and picks the pivot
                ' branch below.
                If sCommandLineView = gc_None Or sCommandLineView = "" Then
                Else
                    Report.DefaultControl = sCommandLineView
                End If
            End If
        End If

        ' Scheduled, master-job, Web API and web-export reports skip view selection entirely; none
        ' of the branches below runs for them.
        If Not SelectedReportInfo.Schedule AndAlso Not SelectedReportInfo.MasterJob AndAlso Not SelectedReportInfo.WebAPI AndAlso Not SelectedReportInfo.WebExport Then
            ' A value with no case here, such as "Gauges" or "Maps", falls through and changes
            ' nothing, even though those values can be stored as the default.
            Select Case Report.DefaultControl
                Case "DetailsView"
                    If bDebugMode Then
                        ' Debug mode renders the details grid as a landscape print preview. It
                        ' then sets bAutoClose and closes the form, so no navigation page is
                        ' selected.
                        Dim psDetails As New PrintingSystem()
                        Dim lnkDetails As New PrintableComponentLink(psDetails) With {.Component = dvgReportResults}
                        lnkDetails.Landscape = True
                        lnkDetails.CreateDocument()
                        lnkDetails.ShowRibbonPreviewDialog(UserLookAndFeel.Default)
                        bAutoClose = True
                        Me.Close()
                    Else
                        lblSelectedPage.Text = gc_DetailsView
                        ' Details is the only branch that calls a prepare step before saving
                        ' master settings and switching pages.
                        Call PrepareDetailsView()
                        Call SaveMasterSettingsToDatabase()
                        nbiDetails.Appearance.Font = New Font(nbiDetails.Appearance.Font, FontStyle.Bold)
                        NavigationFrameMain.SelectedPage = NavPageDetails
                        NavBarMain.SelectedItem = NavBarItemView
                        If SelectedReportInfo.IsVoV Then
                            ' The VoV view picker appears only when all three conditions hold: the
                            ' VoV option is views, there are no source tables, and UnionAll is
                            ' off. Because And does not short-circuit, VoV, VDMSourceTables and
                            ' VoVSettings are all evaluated.
                            If SelectedReportInfo.VoV.VoVOption = gc_VoVViews And SelectedReportInfo.VoV.VDMSourceTables.Count = 0 And SelectedReportInfo.VoV.VoVSettings.UnionAll = False Then
                                ' An index of -1 means nothing is selected, so the first entry is
                                ' chosen before the picker is shown.
                                If CmbVoVViews.SelectedIndex = -1 Then
                                    CmbVoVViews.SelectedIndex = 0
                                End If
                                CmbVoVViews.BringToFront()
                                CmbVoVViews.Visible = True
                            End If
                        End If
                    End If

                Case "SummaryView"
                    ' Same debug behaviour as the details branch, but for the summary grid and
                    ' without forcing landscape.
                    If bDebugMode Then
                        Dim psSummary As New PrintingSystem()
                        Dim lnkSummary As New PrintableComponentLink(psSummary) With {.Component = dvgSummary}
                        lnkSummary.CreateDocument()
                        lnkSummary.ShowRibbonPreviewDialog(UserLookAndFeel.Default)
                        bAutoClose = True
                        Me.Close()
                    Else
                        NavigationFrameMain.SelectedPage = NavPageSummary
                        lblSelectedPage.Text = gc_SummaryView
                        Call SaveMasterSettingsToDatabase()
                        nbiSummary.Appearance.Font = New Font(nbiSummary.Appearance.Font, FontStyle.Bold)
                        If SelectedReportInfo.IsVoV Then
                            ' Same VoV picker rule as the details branch, applied to the summary
                            ' page.
                            If SelectedReportInfo.VoV.VoVOption = gc_VoVViews And SelectedReportInfo.VoV.VDMSourceTables.Count = 0 And SelectedReportInfo.VoV.VoVSettings.UnionAll = False Then
                                If CmbVoVViews.SelectedIndex = -1 Then
                                    CmbVoVViews.SelectedIndex = 0
                                End If
                                CmbVoVViews.BringToFront()
                                CmbVoVViews.Visible = True
                            End If
                        End If
                    End If

                Case "PivotGridView"
                    If bDebugMode Then
                        Dim psPivot As New PrintingSystem()
                        Dim lnkPivot As New PrintableComponentLink(psPivot) With {.Component = pvtDetails}
                        lnkPivot.CreateDocument()
                        lnkPivot.ShowRibbonPreviewDialog(UserLookAndFeel.Default)
                        bAutoClose = True
                        Me.Close()
                    Else
                        NavigationFrameMain.SelectedPage = NavPagePivot
                        lblSelectedPage.Text = gc_PivotGridView
                        Call SaveMasterSettingsToDatabase()
                        nbiPivot.Appearance.Font = New Font(nbiPivot.Appearance.Font, FontStyle.Bold)
                    End If

                Case "Totals"
                    ' Totals has no printable preview in debug mode; the form just closes.
                    If bDebugMode Then
                        bAutoClose = True
                        Me.Close()
                    Else
                        NavigationFrameMain.SelectedPage = NavPageTotals
                        lblSelectedPage.Text = "Totals"
                        Call SaveMasterSettingsToDatabase()
                        nbiTotals.Appearance.Font = New Font(nbiTotals.Appearance.Font, FontStyle.Bold)
                    End If

                Case "Charting"
                    If bDebugMode Then
                        Dim psChart As New PrintingSystem()
                        Dim lnkChart As New PrintableComponentLink(psChart) With {.Component = ChartControl1}
                        lnkChart.CreateDocument()
                        lnkChart.ShowRibbonPreviewDialog(UserLookAndFeel.Default)
                        bAutoClose = True
                        Me.Close()
                    Else
                        NavigationFrameMain.SelectedPage = NavPageAdvChart
                        lblSelectedPage.Text = "Charting"
                        Call SaveMasterSettingsToDatabase()
                        nbiCharting.Appearance.Font = New Font(nbiCharting.Appearance.Font, FontStyle.Bold)
                        ' The chart designer and reset buttons are shown only when charting is not
                        ' initialising and the grid has not changed. Otherwise they keep their
                        ' current visibility.
                        If Not ChartingInitializing And Not bGridChanged Then
                            btnChartDesigner.Visible = True
                            btnResetChart.Visible = True
                        End If
                    End If

                Case "Visualize"
                    ' Visualize opens its viewer only when the report has at least one Visualize
                    ' entry. The main form is minimised only outside debug mode.
                    If Report.Visualize.Count > 0 Then
                        VisualizeViewer.Show()
                        If Not bDebugMode Then Me.WindowState = FormWindowState.Minimized
                    Else
                        Dim DSMessage As DialogResult = XtraMessageBox.Show("Visualize View is not currently available for this report.")
                    End If

                Case "Finished Report"
                    ' The viewer needs at least one FinishedReport entry. Otherwise a message is
                    ' shown, and in debug mode the form also closes.
                    If Report.FinishedReport.Count > 0 Then
                        FinishedReportingViewer.Show()
                    Else
                        Dim dsMessage As DialogResult = XtraMessageBox.Show("Finished Report is not currently available for this report.")
                        If bDebugMode Then
                            bAutoClose = True
                            Me.Close()
                        End If
                    End If

                ' "Output" is handled exactly like "Finished Report".
                Case "Output"
                    If Report.FinishedReport.Count > 0 Then
                        FinishedReportingViewer.Show()
                    Else
                        Dim dsMessage As DialogResult = XtraMessageBox.Show("Finished Report is not currently available for this report.")
                        If bDebugMode Then
                            bAutoClose = True
                            Me.Close()
                        End If
                    End If
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Reflects the stored default view in the ribbon by checking the matching item. It only ever
    ''' sets an item to checked and never clears the others.
    ''' </summary>
    Public Sub SetDefaultControl(ByVal Report As ViewInfo)
        Dim bDisplay As Boolean = True
        ' For the listed master types, and for gc_Cloud, bDisplay is false and no item is checked.
        ' The type is read from index 1 of bMasterTypes.
        If bMasterTypes.Count() > 0 Then
            If bMasterTypes(1) = "U2" Then
                bDisplay = False
            ElseIf bMasterTypes(1) = "Cache" Then
                bDisplay = False
            ElseIf bMasterTypes(1) = "IRIS" Then
                bDisplay = False
            ElseIf bMasterTypes(1) = "Data Tap" Then
                bDisplay = False
            ElseIf bMasterTypes(1) = "Oracle" Then
                bDisplay = False
            ElseIf bMasterTypes(1) = gc_Cloud Then
                bDisplay = False
            End If
        End If
        ' Both "Finished Report" and "Output" map to the single finished-reporting item. A value
        ' matching none of the ten strings checks nothing.
        If bDisplay Then
            If Report.DefaultControl = "DetailsView" Then
                chkDefaultDetails.Checked = True
            ElseIf Report.DefaultControl = "SummaryView" Then
                chkDefaultSummary.Checked = True
            ElseIf Report.DefaultControl = "PivotGridView" Then
                chkDefaultPivot.Checked = True
            ElseIf Report.DefaultControl = "Totals" Then
                chkDefaultTotals.Checked = True
            ElseIf Report.DefaultControl = "Charting" Then
                chkDefaultCharting.Checked = True
            ElseIf Report.DefaultControl = "Gauges" Then
                chkDefaultGauges.Checked = True
            ElseIf Report.DefaultControl = "Maps" Then
                chkDefaultMaps.Checked = True
            ElseIf Report.DefaultControl = "Visualize" Then
                chkDefaultVisualize.Checked = True
            ElseIf Report.DefaultControl = "Finished Report" Then
                chkDefaultFinishedReporting.Checked = True
            ElseIf Report.DefaultControl = "Output" Then
                chkDefaultFinishedReporting.Checked = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Keeps at least one default item checked. When all nine items are unchecked, it checks
    ''' Details, and that item's handler then stores "DetailsView" as the default.
    ''' </summary>
    Private Sub MarkSelectedViewAsDefault()
        If chkDefaultDetails.Checked = False And chkDefaultSummary.Checked = False And chkDefaultPivot.Checked = False And chkDefaultTotals.Checked = False And chkDefaultCharting.Checked = False And chkDefaultGauges.Checked = False And chkDefaultMaps.Checked = False And chkDefaultVisualize.Checked = False And chkDefaultFinishedReporting.Checked = False Then
            chkDefaultDetails.Checked = True
        End If
    End Sub
    ''' <summary>
    ''' Each default-view handler follows one pattern. Checking an item updates the nav bar font and
    ''' stores the view name on SelectedReportInfo.View. Unchecking stores nothing and only falls
    ''' back to Details if that leaves every item unchecked.
    ''' </summary>
    Private Sub chkDefaultDetails_CheckedChanged(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles chkDefaultDetails.CheckedChanged
        If chkDefaultDetails.Checked Then
            ChangeNavBarDefaultFont("DetailsView")
            SelectedReportInfo.View.DefaultControl = "DetailsView"
        Else
            Call MarkSelectedViewAsDefault()
        End If
    End Sub

    Private Sub chkDefaultSummary_CheckedChanged(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles chkDefaultSummary.CheckedChanged
        If chkDefaultSummary.Checked Then
            ChangeNavBarDefaultFont("SummaryView")
            SelectedReportInfo.View.DefaultControl = "SummaryView"
        Else
            Call MarkSelectedViewAsDefault()
        End If
    End Sub

    Private Sub chkDefaultPivot_CheckedChanged(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles chkDefaultPivot.CheckedChanged
        If chkDefaultPivot.Checked Then
            ChangeNavBarDefaultFont("PivotGridView")
            SelectedReportInfo.View.DefaultControl = "PivotGridView"
        Else
            Call MarkSelectedViewAsDefault()
        End If
    End Sub

    Private Sub chkDefaultTotals_CheckedChanged(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles chkDefaultTotals.CheckedChanged
        If chkDefaultTotals.Checked Then
            ChangeNavBarDefaultFont("Totals")
            SelectedReportInfo.View.DefaultControl = "Totals"
        Else
            Call MarkSelectedViewAsDefault()
        End If
    End Sub

    Private Sub chkDefaultCharting_CheckedChanged(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles chkDefaultCharting.CheckedChanged
        If chkDefaultCharting.Checked Then
            ChangeNavBarDefaultFont("Charting")
            SelectedReportInfo.View.DefaultControl = "Charting"
        Else
            Call MarkSelectedViewAsDefault()
        End If
    End Sub

    ''' <summary>
    ''' "Gauges" can be saved as the default here, but DefaultControl has no branch for it, so
    ''' opening such a report selects no page.
    ''' </summary>
    Private Sub chkDefaultGauges_CheckedChanged(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles chkDefaultGauges.CheckedChanged
        If chkDefaultGauges.Checked Then
            ChangeNavBarDefaultFont("Gauges")
            SelectedReportInfo.View.DefaultControl = "Gauges"
        Else
            Call MarkSelectedViewAsDefault()
        End If
    End Sub

    ''' <summary>
    ''' As with Gauges, a stored "Maps" default is accepted here but has no branch in
    ''' DefaultControl.
    ''' </summary>
    Private Sub chkDefaultMaps_CheckedChanged(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles chkDefaultMaps.CheckedChanged
        If chkDefaultMaps.Checked Then
            ChangeNavBarDefaultFont("Maps")
            SelectedReportInfo.View.DefaultControl = "Maps"
        Else
            Call MarkSelectedViewAsDefault()
        End If
    End Sub

    ''' <summary>
    ''' The string stored here, "Visualize", is the one the Visualize branch of DefaultControl
    ''' matches.
    ''' </summary>
    Private Sub chkDefaultVisualize_CheckedChanged(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles chkDefaultVisualize.CheckedChanged
        If chkDefaultVisualize.Checked Then
            ChangeNavBarDefaultFont("Visualize")
            SelectedReportInfo.View.DefaultControl = "Visualize"
        Else
            Call MarkSelectedViewAsDefault()
        End If
    End Sub

    Private Sub RibbonVisualize_Click(sender As Object, e As EventArgs)
    End Sub

    Private Sub chkDefaultFinishedReporting_CheckedChanged(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles chkDefaultFinishedReporting.CheckedChanged
        If chkDefaultFinishedReporting.Checked Then
            ChangeNavBarDefaultFont("Finished Report")
            ' The user's choice is always saved as "Finished Report", never "Output", even though
            ' both strings are accepted when the view is opened.
            SelectedReportInfo.View.DefaultControl = "Finished Report"
        Else
            Call MarkSelectedViewAsDefault()
        End If
    End Sub

    Private Sub tvAdvQueryFields_KeyUp(sender As Object, e As KeyEventArgs) Handles tvAdvQueryFields.KeyUp
    End Sub
End Class
End Namespace
