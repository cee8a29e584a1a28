' Routes clicks on the main navigation bar to the matching page of the main navigation frame. Each
' branch also updates the breadcrumb label, bolds the clicked item and decides which command
' buttons are visible or enabled on that page. The handler compares the clicked item by reference
' against each navigation item in turn, so only the first match runs, and an unmatched item
' changes nothing past the opening button check. Most branches follow the same order: clear filter
' and sort state, keep the View group selected, switch page, set the label, reset fonts, then bold
' the clicked item. State is shared through global objects for the current view, options and
' results, and some branches save the current view to disk or open separate forms instead of
' switching pages. Option Compare Text makes every =, <> and Select Case string comparison in this
' file case-insensitive, including the dialog responses and the checks for an empty file name.
Option Compare Text
Imports System.ComponentModel
Imports System.Data.Odbc
Imports System.IO
Imports System.Security.Permissions
Imports DevExpress.DataAccess.Native.Excel
Imports DevExpress.DataProcessing.InMemoryDataProcessor
Imports DevExpress.DataProcessing.InMemoryDataProcessor.MovingAverage
Imports DevExpress.Dashboard
Imports DevExpress.Spreadsheet
Imports DevExpress.Utils.Extensions
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraNavBar
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraSpellChecker
Imports Newtonsoft.Json
Imports U2.Data.Client
Imports VDM.VDMLicensingService
Imports Visualize.BridgeIt
Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm


    Private Sub NavBarControlMain_LinkClicked(sender As Object, e As NavBarLinkEventArgs) Handles NavBarControlMain.LinkClicked

        ' The current view is captured once here and reused by the master job save, the Visualize
        ' viewer and designer, and the finished report viewer branches. Those branches therefore
        ' read the view as it stood when the click began.
        Dim View As ViewInfo = ViewGlobal.ReturnView
        ' Search and SQL preview are re-enabled on every click, but only while the progress bar is
        ' hidden. This keeps them disabled during a running operation that shows progress. Nothing
        ' in this handler disables them again.
        If ProgressBar1.Visibility = BarItemVisibility.Never Then
            btnSearch.Enabled = True
            btnViewSqlQuery.Enabled = True
        End If
        ' Items are matched with Is, which compares object references, so each navigation item
        ' must be the same instance as the designer field named here.
        If e.Link.Item Is nbiTablesAndFields Then

            ResetFilterAndSortInfo()
            ' The pivot-send button and the null-text controls are only ever shown here, never
            ' hidden, so once the flag has shown them they stay visible after it is cleared.
            If goGlobalViews.DeepSeeEngaged Then
                BtnSendToPivotTab.Visible = True
                TxtNullValueText.Visible = True
                LblNullValueText.Visible = True
            End If
            ' NavBarMain keeps its View group item selected while the inner frame changes page, so
            ' the outer bar does not jump to another group.
            NavBarMain.SelectedItem = NavBarItemView
            NavigationFrameMain.SelectedPage = NavPageTablesAndFields
            lblSelectedPage.Text = "  Main / View / Tables & Fields"
            ResetFonts()
            ' The bold font is built from the item's existing font with only the style changed,
            ' and it is applied after ResetFonts so the clicked item is the one left bold.
            e.Link.Item.Appearance.Font = New Drawing.Font(e.Link.Item.Appearance.Font, FontStyle.Bold)

        ElseIf e.Link.Item Is NbiNQL Then
            ' While the OpenAIPrompt option is set, the user is asked before the prompt-based
            ' query page opens. Answering Yes clears the option, so later clicks take the Else
            ' branch and open the page without asking.
            If goGlobalOptions.OpenAIPrompt = True Then
                Dim nlqlPrompt As New VDMYesNoMessageBox
                nlqlPrompt.LabelControl1.Text = "Do you want to query a table with a Prompt?"
                nlqlPrompt.YesNoType = "View"
                Dim result = nlqlPrompt.ShowDialog()
                ' Any response other than Yes or No leaves the page, the fonts and the option
                ' untouched. Because of Option Compare Text, a response such as "yes" also
                ' matches.
                Select Case nlqlPrompt.Response
                    Case "Yes"
                        ResetFilterAndSortInfo()

                        NavBarMain.SelectedItem = NavBarItemView
                        NavigationFrameMain.SelectedPage = NavPageNQL
                        lblSelectedPage.Text = "  Main / View / NLQ"
                        ResetFonts()
                        e.Link.Item.Appearance.Font = New Drawing.Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
                        BtnSendNQL.Visible = True
                        BtnListen.Visible = True
                        ChkUseNLQQuery.Visible = True
                        ' Clearing the option here is an in-memory change to the global options
                        ' object; it decides the path of every later click on this item.
                        goGlobalOptions.OpenAIPrompt = False
                    Case "No"
                        ' A No answer sends the user to the Tables & Fields page instead. It
                        ' repeats that branch's steps, including the pivot controls that depend on
                        ' the engaged flag.
                        ResetFilterAndSortInfo()
                        If goGlobalViews.DeepSeeEngaged Then
                            BtnSendToPivotTab.Visible = True
                            TxtNullValueText.Visible = True
                            LblNullValueText.Visible = True
                        End If
                        NavBarMain.SelectedItem = NavBarItemView
                        NavigationFrameMain.SelectedPage = NavPageTablesAndFields
                        lblSelectedPage.Text = "  Main / View / Tables & Fields"
                        ResetFonts()
                        ' The Tables & Fields item is bolded instead of the clicked prompt item,
                        ' so the highlight matches the page actually shown.
                        nbiTablesAndFields.Appearance.Font = New Drawing.Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
                End Select
            Else
                ResetFilterAndSortInfo()

                NavBarMain.SelectedItem = NavBarItemView
                NavigationFrameMain.SelectedPage = NavPageNQL
                lblSelectedPage.Text = "  Main / View / NLQ"
                ResetFonts()
                e.Link.Item.Appearance.Font = New Drawing.Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
                BtnSendNQL.Visible = True
                BtnListen.Visible = True
                ChkUseNLQQuery.Visible = True
            End If

        ElseIf e.Link.Item Is nbiFSGS Then

            ' Filter, grouping, summary and sorting each keep their own tree list on this page.
            ' Each is refreshed in the steps below.
            ResetFilterAndSortInfo()

            NavBarMain.SelectedItem = NavBarItemView
            NavigationFrameMain.SelectedPage = NavPageFSGS
            lblSelectedPage.Text = "  Main / View / FSGS"
            ResetFonts()
            e.Link.Item.Appearance.Font = New Drawing.Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
            ' Advanced filtering controls appear only for a view that is not a view of views and
            ' has security applied. VB's And evaluates both flags, with no short-circuit.
            If goViewGlobal.IsVoV = False And goViewGlobal.DontApplySecurity = False Then
                chkAdvFiltering.Visible = True
                btnApplyFilterGroup.Visible = True
            End If
            ' A tree list with nodes gets its first node and first column focused inside a
            ' Begin/EndSelection pair. Focusing first makes the editors on the page reflect that
            ' row.
            If TLFilter.Nodes.Count > 0 Then
                TLFilter.BeginSelection()
                TLFilter.FocusedColumn = TLFilter.Columns(0)
                TLFilter.SetFocusedNode(TLFilter.Nodes(0))
                TLFilter.EndSelection()
            End If
            If TLGrouping.Nodes.Count > 0 Then
                TLGrouping.BeginSelection()
                TLGrouping.FocusedColumn = TLGrouping.Columns(0)
                TLGrouping.SetFocusedNode(TLGrouping.Nodes(0))
                TLGrouping.EndSelection()
            Else
                ' An empty grouping list is reset with False. The same holds for summary and
                ' sorting below, while an empty filter list is left as it is.
                ResetTLGroup(False)
            End If
            If TLSummary.Nodes.Count > 0 Then
                TLSummary.BeginSelection()
                TLSummary.FocusedColumn = TLSummary.Columns(0)
                TLSummary.SetFocusedNode(TLSummary.Nodes(0))
                TLSummary.EndSelection()
            Else
                ResetTLSummary(False)
            End If
            If TLSorting.Nodes.Count > 0 Then
                TLSorting.BeginSelection()
                TLSorting.FocusedColumn = TLSorting.Columns(0)
                TLSorting.SetFocusedNode(TLSorting.Nodes(0))
                TLSorting.EndSelection()
            Else
                ResetTLSort(False)
            End If

        ElseIf e.Link.Item Is nbiLinking Then

            ResetFilterAndSortInfo()

            NavBarMain.SelectedItem = NavBarItemView
            NavigationFrameMain.SelectedPage = NavPageLinking
            lblSelectedPage.Text = "  Main / View / Joins"
            ResetFonts()
            e.Link.Item.Appearance.Font = New Drawing.Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
            ' Adding or resetting join tables is offered under the same condition as advanced
            ' filtering: not a view of views and security applied.
            If goViewGlobal.IsVoV = False And goViewGlobal.DontApplySecurity = False Then
                btnAddTable.Visible = True
                btnResetTables.Visible = True
            End If

        ElseIf e.Link.Item Is NbiViewErrors Then

            ResetFilterAndSortInfo()

            NavBarMain.SelectedItem = NavBarItemView
            NavigationFrameMain.SelectedPage = NavPageViewErrors
            lblSelectedPage.Text = "  Main / View / Errors"
            ResetFonts()
            e.Link.Item.Appearance.Font = New Drawing.Font(e.Link.Item.Appearance.Font, FontStyle.Bold)

        ElseIf e.Link.Item Is nbiDetails Then

            ResetFilterAndSortInfo()

            NavBarMain.SelectedItem = NavBarItemView
            NavigationFrameMain.SelectedPage = NavPageDetails
            NavBarMain.SelectedItem = NavBarItemView
            lblSelectedPage.Text = "  Main / View / Details"
            ResetFonts()
            e.Link.Item.Appearance.Font = New Drawing.Font(e.Link.Item.Appearance.Font, FontStyle.Bold)

            ' Unlike most branches, the Details branch sets visibility both ways. The transposed
            ' and multi-query selectors are hidden again when the current view no longer uses
            ' them.
            If ViewGlobal.View.TransposeDetail = True Then
                CmbTransposedDetails.Visible = True
            Else
                CmbTransposedDetails.Visible = False
            End If

            If ViewGlobal.MultiQuery = True Then
                CmbMultiQuery.Visible = True
            Else
                CmbMultiQuery.Visible = False
            End If

            If ViewGlobal.IsVoV Then
                ' The union selector is shown only for a union view of views with no source tables
                ' and UnionAll off. Because And does not short-circuit, VDMSourceTables and
                ' VoVSettings are read even when the option is not Union.
                If ViewGlobal.VoV.VoVOption = "Union" And ViewGlobal.VoV.VDMSourceTables.Count = 0 And ViewGlobal.VoV.VoVSettings.UnionAll = False Then
                    ' With nothing chosen, the first view in the list is selected so the details
                    ' page opens on a concrete view. This assumes the list has at least one entry.
                    If CmbVoVViews.SelectedIndex = -1 Then
                        CmbVoVViews.SelectedIndex = 0
                    End If
                    CmbVoVViews.BringToFront()
                    CmbVoVViews.Visible = True
                End If
            End If
        ElseIf e.Link.Item Is nbiSummary Then

            ResetFilterAndSortInfo()
            NavBarMain.SelectedItem = NavBarItemView
            NavigationFrameMain.SelectedPage = NavPageSummary
            lblSelectedPage.Text = "  Main / View / Summary"
            ResetFonts()
            e.Link.Item.Appearance.Font = New Drawing.Font(e.Link.Item.Appearance.Font, FontStyle.Bold)

            ' Transposed summaries get their own selector, shown or hidden to match the current
            ' view's TransposeSummary flag.
            If ViewGlobal.View.TransposeSummary Then
                CmbTransposedSummary.Visible = True
            Else
                CmbTransposedSummary.Visible = False
            End If

        ElseIf e.Link.Item Is nbiPivot Then

            ResetFilterAndSortInfo()

            NavBarMain.SelectedItem = NavBarItemView
            NavigationFrameMain.SelectedPage = NavPagePivot
            lblSelectedPage.Text = "  Main / View / Pivot"
            ResetFonts()
            e.Link.Item.Appearance.Font = New Drawing.Font(e.Link.Item.Appearance.Font, FontStyle.Bold)

        ElseIf e.Link.Item Is nbiCharting Then

            ResetFilterAndSortInfo()

            NavBarMain.SelectedItem = NavBarItemView
            NavigationFrameMain.SelectedPage = NavPageAdvChart
            lblSelectedPage.Text = "  Main / View / Charting"
            ResetFonts()
            e.Link.Item.Appearance.Font = New Drawing.Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
            ' The chart designer and reset buttons follow the same non-view-of-views,
            ' security-applied rule as the other editing buttons.
            If goViewGlobal.IsVoV = False And goViewGlobal.DontApplySecurity = False Then
                btnChartDesigner.Visible = True
                btnResetChart.Visible = True
            End If

        ElseIf e.Link.Item Is nbiNotes Then

            ResetFilterAndSortInfo()

            NavBarMain.SelectedItem = NavBarItemView
            NavigationFrameMain.SelectedPage = NavPageNotes
            lblSelectedPage.Text = "  Main / View / Notes"
            ResetFonts()
            e.Link.Item.Appearance.Font = New Drawing.Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
            ' Focus moves the caret into the notes editor so the user can type at once. Result
            ' only holds whether focus was taken.
            Dim Result As Boolean = TxtNotes.Focus

        ElseIf e.Link.Item Is nbiTotals Then

            ResetFilterAndSortInfo()

            NavBarMain.SelectedItem = NavBarItemView

            NavigationFrameMain.SelectedPage = NavPageTotals
            lblSelectedPage.Text = "  Main / View / Totals"
            ResetFonts()
            e.Link.Item.Appearance.Font = New Drawing.Font(e.Link.Item.Appearance.Font, FontStyle.Bold)

        ElseIf e.Link.Item Is nbiAdvQuery Then

            ResetFilterAndSortInfo()

            NavBarMain.SelectedItem = NavBarItemView
            NavigationFrameMain.SelectedPage = NavPageAdvQuery
            lblSelectedPage.Text = "  Main / View / Advanced Query"
            ResetFonts()
            e.Link.Item.Appearance.Font = New Drawing.Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
            ' The switch to use the hand-written SQL is offered only for editable views, and the
            ' SQL editor then receives focus.
            If goViewGlobal.IsVoV = False And goViewGlobal.DontApplySecurity = False Then
                chkUseAdvancedQuery.Visible = True
            End If
            Dim result As Boolean = txtSQLAdvancedDetails.Focus
        ElseIf e.Link.Item Is nbiViewOfViews Then

            ' This branch skips ResetFilterAndSortInfo, the breadcrumb and the font change. It
            ' does not bold the item or update the label.
            NavBarMain.SelectedItem = NavBarItemView

            ' Each click replaces the view-of-views object with a fresh ViewInfo, so settings
            ' entered earlier on this page are dropped. The property grid is then bound to the new
            ' object's settings.
            goViewGlobal.VoV = New ViewInfo
            PropertyGridVoV.SelectedObject = goViewGlobal.VoV.VoVSettings
            NavigationFrameMain.SelectedPage = NavPageViewOfViews
            ' Save As is disabled while building a view of views. The branches for the scheduler
            ' and job pages disable it too, while master job and profiles enable it again.
            iSaveAs.Enabled = False

        ElseIf e.Link.Item Is nbiAddOns Then

            ResetFilterAndSortInfo()

            NavBarMain.SelectedItem = NavBarItemView
            NavigationFrameMain.SelectedPage = NavPageAddOns
            lblSelectedPage.Text = "  Main / View / Add Ons"
            ResetFonts()
            e.Link.Item.Appearance.Font = New Drawing.Font(e.Link.Item.Appearance.Font, FontStyle.Bold)

        ElseIf e.Link.Item Is nbiFormulas Then

            ResetFilterAndSortInfo()

            NavBarMain.SelectedItem = NavBarItemView
            NavigationFrameMain.SelectedPage = NavPageFormulas
            lblSelectedPage.Text = "  Main / View / Formulas"
            ResetFonts()
            e.Link.Item.Appearance.Font = New Drawing.Font(e.Link.Item.Appearance.Font, FontStyle.Bold)

        ElseIf e.Link.Item Is nbiAutoScheduler Then

            ResetFilterAndSortInfo()

            ' Scheduler pages do not set NavBarMain.SelectedItem. They choose the setup pane of
            ' the inner frame and the matching ribbon page alongside the main page.
            NavigationFrameMain.SelectedPage = NavPageAutoScheduler
            NavFrameAS.SelectedPage = NavPaneASSetup
            RibbonASMain.SelectedPage = RbnPageCalendarOptions

            lblSelectedPage.Text = "  Automation / Scheduler"
            ResetFonts()
            e.Link.Item.Appearance.Font = New Drawing.Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
            ' Scheduler details are fetched only when a scheduler exists or the service reports it
            ' is running. Because Or does not short-circuit, ServiceRunning is called even when
            ' the first flag is true.
            If goSchedule.SchedulerCreated Or ViewGlobal.ServiceRunning() Then
                Call GetSchedulerInfo()
            End If
            Try
                ' With SQL storage on, appointments are reloaded and bound to the SchedulerView
                ' table of the loaded data set.
                If goGlobalOptions.SchedulerUseSQL Then
                    SchedulerInfo.LoadData(False)
                    SchedulerDataStorage1.Appointments.DataSource = SchedulerInfo.SchedulerData
                    SchedulerDataStorage1.Appointments.DataMember = "SchedulerView"
                End If
            Catch ev As Exception
                ' A failed load is traced with the selected connection and not rethrown, so the
                ' scheduler page still opens, possibly without appointments.
                TraceVDM(goCurrentView, "", "Error loading scheduler information. " & ev.Message, False, "", "NavBarControlMain_LinkClicked", 15466, goGlobalViews.ReturnConnection(goGlobalViews.SelectedConnection))
            End Try

            ' File commands and the reset and recent menu items are disabled on scheduler pages.
            ' Master job re-enables Save and Save As, and profiles re-enables those plus Open and
            ' Recent. No branch here re-enables Reset or the encrypted save.
            iSave.Enabled = False
            iSaveAs.Enabled = False
            BtnSaveEncrypted.Enabled = False
            iOpen.Enabled = False
            ResetToolStripMenuItem.Enabled = False
            RecentToolStripMenuItem.Enabled = False


        ElseIf e.Link.Item Is NbiScheduleJob Then

            ResetFilterAndSortInfo()

            NavigationFrameMain.SelectedPage = NavPageAutoScheduler
            ' Job running uses the same scheduler page but shows the parameters pane and the job
            ' ribbon page, then rebuilds the job list.
            NavFrameAS.SelectedPage = NavPaneParameters
            RibbonASMain.SelectedPage = RbnPageSchedulerJob
            lblSelectedPage.Text = "  Scheduler / Run Jobs"
            ResetFonts()
            e.Link.Item.Appearance.Font = New Drawing.Font(e.Link.Item.Appearance.Font, FontStyle.Bold)

            iSave.Enabled = False
            iSaveAs.Enabled = False
            BtnSaveEncrypted.Enabled = False
            iOpen.Enabled = False
            ResetToolStripMenuItem.Enabled = False
            RecentToolStripMenuItem.Enabled = False
            ResetJobList()

        ElseIf e.Link.Item Is nbiMasterJob Then

            ' Unsaved changes trigger a save prompt before the master job page opens. Without
            ' changes, the Else branch switches straight away.
            If goViewGlobal.DetectChanges = True Then
                Dim MasterFilePrompt As New VDMYesNoMessageBox
                ' An empty file name means the view was never saved, so the prompt asks generally
                ' instead of naming a file.
                If goViewGlobal.ViewFilename = "" Then
                    MasterFilePrompt.LabelControl1.Text = "Do you want to save this MFD as a MFD file?"
                Else
                    MasterFilePrompt.LabelControl1.Text = "Do you want to save the MFD file:" & vbCrLf & Path.GetFileName(goViewGlobal.ViewFilename) & vbCrLf & "as an MFD file?"
                End If

                MasterFilePrompt.YesNoType = "MasterFile"
                Dim result = MasterFilePrompt.ShowDialog()
                Select Case MasterFilePrompt.Response
                    Case "Yes"
                        ResetFilterAndSortInfo()
                        ' ResetViewSearch is cleared first so that only a cancelled save dialog
                        ' or the refusal message below can stop the switch to the master job
                        ' page; every other outcome of this branch still reaches the page switch.
                        goViewGlobal.ResetViewSearch = False

                        ' The suffix test is done on the upper-cased file name, so it matches
                        ' whatever casing the file has on disk. An empty name ends with neither
                        ' extension and so enters the save path below.
                        If goViewGlobal.ViewFilename.ToUpper.EndsWith(vdmExtension) = False And goViewGlobal.ViewFilename.ToUpper.EndsWith(vdmWatcherExtension) = False Then
                            If goViewGlobal.ViewFilename <> "" Then
                                SaveFileDialog1.Filter = VDMFilter & "BRATAREX Master Query Files (*.VDMX)|*.VDMX|All files (*.*)|*.*"
                                SaveFileDialog1.InitialDirectory = goGlobalOptions.DefaultViewDirectory
                                goViewGlobal.ViewNameAs = goViewGlobal.ViewFilename
                                ' An already-named view is backed up before being overwritten in
                                ' place, with no dialog.
                                CreateViewBackup(goViewGlobal.ViewFilename)
                                ' The format is chosen from the extension. For example,
                                ' C:\Q\Sales.vdm gives ".vdm", which upper-cased is ".VDM", so
                                ' SaveView writes it. Any other extension writes no view file at
                                ' this step.
                                If Path.GetExtension(goViewGlobal.ViewFilename).ToUpper = ".VDM" Then
                                    SaveView(ViewGlobal.View)
                                ElseIf Path.GetExtension(goViewGlobal.ViewNameAs).ToUpper = ".VDMV" Then
                                    GVDMViewXmlFile(View, False)
                                End If

                                View.Version = New System.Version(Application.ProductVersion)

                                ' After the view file is written, the per-user copy is saved
                                ' against the selected connection.
                                SaveVDMFileForUser(goGlobalViews.ReturnConnection(goGlobalViews.SelectedConnection), False)

                                ' Clearing DetectChanges and refreshing the title mark the view as
                                ' saved. ViewsSaved counts every save made through this path.
                                goViewGlobal.DetectChanges = False
                                Text = GetFormText(goViewGlobal.ViewFilename)
                                goUserOptions.StatsVDM.ViewsSaved += 1
                            Else
                                SaveFileDialog1.Filter = VDMFilter & "BRATAREX Master Query Files (*.VDMX)|*.VDMX|All files (*.*)|*.*"
                                SaveFileDialog1.InitialDirectory = goGlobalOptions.DefaultViewDirectory
                                ' A never-saved view gets a save dialog that defaults to the
                                ' master query extension.
                                SaveFileDialog1.DefaultExt = vdmMFD
                                goViewGlobal.ViewNameAs = goViewGlobal.ViewFilename
                                SaveFileDialog1.FileName = goViewGlobal.ViewFilename
                                Dim result2 As DialogResult = SaveFileDialog1.ShowDialog()
                                ' The chosen name is stored before the result is checked, so
                                ' ViewFilename takes whatever the dialog returns even when it is
                                ' cancelled.
                                goViewGlobal.ViewFilename = SaveFileDialog1.FileName
                                If result2 = Windows.Forms.DialogResult.Cancel Then
                                    goViewGlobal.ResetViewSearch = True
                                Else

                                    ' The extension of the name just chosen selects the writer,
                                    ' the same way as for an already-named view.
                                    If Path.GetExtension(goViewGlobal.ViewFilename).ToUpper = ".VDM" Then
                                        SaveView(ViewGlobal.View)
                                    ElseIf Path.GetExtension(goViewGlobal.ViewFilename).ToUpper = ".VDMV" Then
                                        GVDMViewXmlFile(View, False)
                                    End If
                                    goViewGlobal.DetectChanges = False
                                    Text = GetFormText(goViewGlobal.ViewFilename)
                                    goUserOptions.StatsVDM.ViewsSaved += 1
                                    View.Version = New System.Version(Application.ProductVersion)
                                End If
                            End If
                        Else
                            ' Nothing was saved, so ResetViewSearch keeps the form and page
                            ' unchanged, as a cancelled dialog does.
                            DevExpress.XtraEditors.XtraMessageBox.Show("You cannot save a standard View as an MFD file. The MFD Designer is currently disabled. Please select 'No' to re-enable")
                            goViewGlobal.ResetViewSearch = True
                        End If
                        ' The page switch runs only if no cancel or refusal set ResetViewSearch
                        ' above. ResetForm clears the view before the master job editor is shown.
                        If goViewGlobal.ResetViewSearch = False Then
                            ResetForm()
                            ResetFilterAndSortInfo()

                            ' This path selects the Automation group and bolds nbiMasterJob by
                            ' name, which is the clicked item in this branch.
                            NavBarMain.SelectedItem = NavBarItemAutomation
                            NavigationFrameMain.SelectedPage = NavPageMasterJob
                            lblSelectedPage.Text = "  Main / Automator"
                            ResetFonts()
                            nbiMasterJob.Appearance.Font = New Drawing.Font(nbiMasterJob.Appearance.Font, FontStyle.Bold)

                            ' File commands are enabled and their hints and the search caption are
                            ' relabelled, so Open, Save and Save As act on master query files
                            ' while this page is shown.
                            btnAddItems.Visible = True
                            iSave.Enabled = True
                            iSaveAs.Enabled = True
                            iOpen.Hint = "Open a VDM Master Query file (VDMX)"
                            iSave.Hint = "Save a VDM Master Query file (VDMX)"
                            iSaveAs.Hint = "Save As a VDM Master Query file (VDMX)"
                            ResetToolStripMenuItem.Hint = "Reset the currently opened View to a new Standard View"
                            btnSearch.Caption = "Open Master Job"
                        End If
                    ' No discards the unsaved changes through ResetForm and opens the page without
                    ' saving. Here the add-items button depends on security being applied.
                    Case "No"
                        ResetForm()
                        ResetFilterAndSortInfo()

                        NavigationFrameMain.SelectedPage = NavPageMasterJob
                        lblSelectedPage.Text = "  Main / Automator"
                        ResetFonts()
                        e.Link.Item.Appearance.Font = New Drawing.Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
                        If goViewGlobal.DontApplySecurity = False Then
                            btnAddItems.Visible = True
                        End If
                        iSave.Enabled = True
                        iSaveAs.Enabled = True
                        iOpen.Hint = "Open a VDM Master Query file (VDMX)"
                        iSave.Hint = "Save a VDM Master Query file (VDMX)"
                        iSaveAs.Hint = "Save As a VDM Master Query file (VDMX)"
                        ResetToolStripMenuItem.Hint = "Reset the currently opened View to a new Standard View"
                        btnSearch.Caption = "Open Master Job"
                    ' Cancel leaves the view, the page and all buttons as they were.
                    Case "Cancel"
                End Select
            Else
                ' With no unsaved changes there is nothing to lose, so the form is reset and the
                ' master job page opens directly, matching the No branch.
                ResetForm()
                ResetFilterAndSortInfo()

                NavigationFrameMain.SelectedPage = NavPageMasterJob
                lblSelectedPage.Text = "  Main / Automator"
                ResetFonts()
                e.Link.Item.Appearance.Font = New Drawing.Font(e.Link.Item.Appearance.Font, FontStyle.Bold)

                If goViewGlobal.DontApplySecurity = False Then
                    btnAddItems.Visible = True
                End If

                iSave.Enabled = True
                iSaveAs.Enabled = True
                iOpen.Hint = "Open a VDM Master Query file (VDMX)"
                iSave.Hint = "Save a VDM Master Query file (VDMX)"
                iSaveAs.Hint = "Save As a VDM Master Query file (VDMX)"
                ResetToolStripMenuItem.Hint = "Reset the currently opened View to a new Standard View"
                btnSearch.Caption = "Open Master Job"
            End If

        ElseIf e.Link.Item Is nbiOptions Then

            ResetFilterAndSortInfo()
            NavigationFrameMain.SelectedPage = NavPageSettings
            lblSelectedPage.Text = "  Main / Options"
            ResetFonts()
            e.Link.Item.Appearance.Font = New Drawing.Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
            NavFrameProfiles.SelectedPage = NavPageEmail
            NavBarProfiles.SelectedItem = NavBarItemEmail
            ' The options grid is cleared, with SelectedObject set to Nothing and Rows.Clear
            ' called, before being rebound. This makes it rebuild its rows from the current
            ' object. ServiceSetting is False here, so the object is handled as the user's own
            ' options.
            goGlobalOptions.ServiceSetting = False
            PropertyGridSettings.SelectedObject = Nothing
            PropertyGridSettings.Rows.Clear()
            PropertyGridSettings.SelectedObject = goGlobalOptions

        ElseIf e.Link.Item Is NbiGlobalOptions Then

            ResetFilterAndSortInfo()
            NavigationFrameMain.SelectedPage = NavPageGlobalSettings
            lblSelectedPage.Text = "  Main / Global Options"
            ResetFonts()
            e.Link.Item.Appearance.Font = New Drawing.Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
            BtnCreateGlobalOptions.Visible = True
            NavFrameProfiles.SelectedPage = NavPageEmail
            NavBarProfiles.SelectedItem = NavBarItemEmail
            ' Global options use a separate object bound to their own grid, also with
            ' ServiceSetting False.
            goGlobalOptionsImp.ServiceSetting = False
            PropertyGridGlobalSettings.SelectedObject = Nothing
            PropertyGridGlobalSettings.Rows.Clear()
            PropertyGridGlobalSettings.SelectedObject = goGlobalOptionsImp

        ElseIf e.Link.Item Is NbiServiceOptions Then

            ResetFilterAndSortInfo()
            NavigationFrameMain.SelectedPage = NavPageServiceSettings
            lblSelectedPage.Text = "  Main / Service Options"
            ResetFonts()
            e.Link.Item.Appearance.Font = New Drawing.Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
            BtnCreateServiceOptions.Visible = True
            NavFrameProfiles.SelectedPage = NavPageEmail
            NavBarProfiles.SelectedItem = NavBarItemEmail
            ' Service options are the only settings object bound here with ServiceSetting True.
            GoServiceOptions.ServiceSetting = True
            PropertyGridServiceSettings.SelectedObject = Nothing
            PropertyGridServiceSettings.Rows.Clear()
            PropertyGridServiceSettings.SelectedObject = GoServiceOptions

        ElseIf e.Link.Item Is nbiProfiles Then

            ResetFilterAndSortInfo()
            NavigationFrameMain.SelectedPage = NavPageProfiles
            lblSelectedPage.Text = "  Profiles"
            ResetFonts()
            e.Link.Item.Appearance.Font = New Drawing.Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
            ' Profiles re-enables Open, Save As and Recent, which the scheduler pages disable. The
            ' hints and the caption make these commands act on profiles.
            iSave.Enabled = True
            iOpen.Enabled = True
            iSaveAs.Enabled = True
            RecentToolStripMenuItem.Enabled = True
            NavFrameProfiles.SelectedPage = NavPageEmail
            NavBarProfiles.SelectedItem = NavBarItemEmail
            iOpen.Hint = "Open a profile"
            iSave.Hint = "Save a profile"
            iSaveAs.Hint = "Save as a profile"
            ResetToolStripMenuItem.Hint = "Un-reach a profile"
            btnSearch.Caption = "Open Folder"
            If goViewGlobal.IsVoV = False And goViewGlobal.DontApplySecurity = False Then
            End If

        ElseIf e.Link.Item Is nbiVisualizeViewer Then
            NavBarMain.SelectedItem = NavBarItemView
            ' The viewer opens only when at least one Visualize entry exists on the captured view;
            ' otherwise a message explains why nothing opened.
            If View.Visualize.Count > 0 Then
                VisualizeViewer.Show()
            Else
                DevExpress.XtraEditors.XtraMessageBox.Show("There are no queries run for Visualize")
            End If

        ElseIf e.Link.Item Is NbiBridgitAI Then
            ' The BridgeIt form is shown with no change to the navigation, page or fonts.
            BridgeIt_Form.Show()
        ElseIf e.Link.Item Is nbiVisualizeDesigner Then
            NavBarMain.SelectedItem = NavBarItemView
            ' The designer needs data from any source: filtered binding rows, result rows, or any
            ' table in the results data set. With none, the user is offered a search.
            If goGlobalViews.BindingTableFiltered.Rows.Count > 0 Or goResults.Rows.Count > 0 Or goResultsDataSet.Tables.Count > 0 Then
                If goViewGlobal.ViewFilename <> "" Then
                    Visualize.Show()
                Else
                    ' A view with no file name is saved first through a dialog. Cancelling sets
                    ' ResetViewSearch and keeps the designer closed.
                    SaveFileDialog1.Filter = VDMFilter & "BRATAREX Master Query Files (*.VDMX)|*.VDMX|All files (*.*)|*.*"
                    SaveFileDialog1.InitialDirectory = goGlobalOptions.DefaultViewDirectory
                    SaveFileDialog1.DefaultExt = vdmMFD
                    goViewGlobal.ViewNameAs = goViewGlobal.ViewFilename
                    SaveFileDialog1.FileName = goViewGlobal.ViewFilename
                    Dim result2 As DialogResult = SaveFileDialog1.ShowDialog()
                    goViewGlobal.ViewFilename = SaveFileDialog1.FileName
                    If result2 = Windows.Forms.DialogResult.Cancel Then
                        goViewGlobal.ResetViewSearch = True
                    Else

                        If Path.GetExtension(goViewGlobal.ViewFilename).ToUpper = ".VDM" Then
                            SaveView(ViewGlobal.View)
                        ElseIf Path.GetExtension(goViewGlobal.ViewFilename).ToUpper = ".VDMV" Then
                            ' The XML writer here takes a fresh ReturnView, not the view captured
                            ' at the start of the handler.
                            GVDMViewXmlFile(ViewGlobal.ReturnView, False)
                        End If


                        goViewGlobal.DetectChanges = False
                        Text = GetFormText(goViewGlobal.ViewFilename)
                        goUserOptions.StatsVDM.ViewsSaved += 1
                        View.Version = New System.Version(Application.ProductVersion)
                        ' An unnamed view takes its full saved path as its name before the
                        ' designer opens.
                        If View.ViewName = "" Then
                            View.ViewName = goViewGlobal.ViewFilename
                        End If
                        Visualize.Show()
                    End If
                End If
            Else
                Dim searchPrompt As New VDMYesNoMessageBox
                searchPrompt.LabelControl1.Text = "There is no data selected. Do you want to open a Query?"
                searchPrompt.YesNoType = "MasterFile"
                searchPrompt.ShowDialog()
                If searchPrompt.Response = "Yes" Then
                    ' The search starts only on Yes. The View group is selected again either way.
                    Call VDMInitiateSearch()
                End If
                NavBarMain.SelectedItem = NavBarItemView
            End If
        ElseIf e.Link.Item Is nbiFinishedReportingViewer Then
            NavBarMain.SelectedItem = NavBarItemView
            ' The viewer opens only when the captured view has at least one finished report.
            If View.FinishedReport.Count > 0 Then
                FinishedReportingViewer.Show()
            Else
                DevExpress.XtraEditors.XtraMessageBox.Show("There are no finished reports ran.")
            End If
        ElseIf e.Link.Item Is nbiFinishedReportingDesigner Then
            NavBarMain.SelectedItem = NavBarItemView
            ' An open designer window is brought to the front instead of creating a second one.
            If FinishedReporting.Visible Then
                FinishedReporting.BringToFront()
            Else
                FinishedReportingDesigner()
            End If
        ElseIf e.Link.Item Is nbiParameters Then

            ResetFilterAndSortInfo()

            NavBarMain.SelectedItem = NavBarItemView
            NavigationFrameMain.SelectedPage = NavPageViewParameters
            lblSelectedPage.Text = "  Main / View / Parameters & Prompts"
            ResetFonts()
            e.Link.Item.Appearance.Font = New Drawing.Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
            ' Parameter editing buttons follow the same editable-view rule, and
            ' ParameterVisibility runs last so it can adjust the page after the page switch.
            If goViewGlobal.IsVoV = False And goViewGlobal.DontApplySecurity = False Then
                btnAddParameter.Visible = True
                btnRemoveParameter.Visible = True
            End If
            ParameterVisibility()
        End If

    End Sub


End Class
End Namespace
