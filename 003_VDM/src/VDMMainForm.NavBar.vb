' Routes clicks on the main navigation bar to the matching page or window of the main form, using
' one If/ElseIf chain that compares the clicked item by reference, so at most one branch runs and
' an item with no branch only refreshes the search buttons. Most branches follow one sequence:
' HideButtons clears the per-page buttons, the navigation frame switches page, the header label is
' set, ResetNavBarItems runs, the clicked item is redrawn in bold, and the page's own buttons are
' shown again, usually only when GlobalVars.ViewOnly and GlobalVars.EncryptedView are both False.
' Other items open separate forms, and the Master Job item may save or discard the open view
' first. Option Compare Text makes every = and <> string comparison here case-insensitive,
' including dialog responses and extension checks.
Option Compare Text

Imports System.Drawing
Imports System.Windows.Forms
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraNavBar
Imports DevExpress.XtraPrinting

#Disable Warning IDE1006 ' Naming Styles
#Disable Warning IDE0079 ' Remove unnecessary suppression
#Disable Warning BC42016 ' Conversion from 'Double' to 'Integer' may cause rounding at runtime.
Partial Public Class VDMMain
    ''' <summary>
    ''' Handles every link click on NavBarControlMain. Items are matched with Is, so only the exact
    ''' item instances listed below are recognised. The steps before the chain run for every click,
    ''' whichever item was hit.
    ''' </summary>
    Private Sub NavBarControlMain_LinkClicked(sender As Object, e As NavBarLinkEventArgs) Handles NavBarControlMain.LinkClicked
        CloseAdvancedQueryAutocomplete()
        ' Captures the current view once, at the start of the click. The Master Job save, the
        ' Visualize viewer check, the Visualize designer's version stamp and the Finished Report
        ' check all read this snapshot, not a fresh call.
        Dim CurrentView2 As ViewInfo = GlobalVars.RunInfo.ReturnView()
        ' The search and SQL buttons are re-enabled only while the progress bar is hidden. While
        ' it is visible, they keep whatever state they already had.
        If ProgressBar1.Visibility = DevExpress.XtraBars.BarItemVisibility.Never Then
            btnSearch.Enabled = True
            btnViewSqlQuery.Enabled = True
        End If

        ' Tables and Fields page: the pivot-send button and the null-text controls are shown again
        ' after HideButtons, but only when DeepSee is engaged.
        If e.Link.Item Is nbiTablesAndFields Then
            HideButtons()
            If GlobalVars.AppConnections.DeepSeeEngaged = True Then
                BtnSendToPivotTab.Visible = True
                TxtNullValueText.Visible = True
                LblNullValueText.Visible = True
            End If
            ' Keeps the top-level NavBarMain on its View item. Most view-related branches repeat
            ' this, but the settings, profile and scheduler branches do not.
            NavBarMain.SelectedItem = NavBarItemView
            NavigationFrameMain.SelectedPage = NavPageTablesAndFields
            lblSelectedPage.Text = TablesFieldsPageHeaderText
            ' The bold styling comes after ResetNavBarItems, so whatever that call resets does not
            ' override the highlight on the clicked item.
            ResetNavBarItems()
            ' The size delta is zeroed before the bold font is built from the current font, and is
            ' set again afterwards. The scaling from GetFontSizeDelta(heightscale) is then applied
            ' on top of the bold font rather than being carried inside it. Every page branch below
            ' repeats this three-line pattern.
            e.Link.Item.Appearance.FontSizeDelta = 0
            e.Link.Item.Appearance.Font = New Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
            e.Link.Item.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)

        ElseIf e.Link.Item Is NbiBridgitViewSettings Then
            HideButtons()
            NavBarMain.SelectedItem = NavBarItemView

            ' Bridgit Settings page: SetBridgitSettingsSplitter runs only after the page has been
            ' selected.
            NavigationFrameMain.SelectedPage = NavPageBridgitDetails
            SetBridgitSettingsSplitter()
            lblSelectedPage.Text = "Bridgit Settings"

            ' The grid is cleared first so that it rebinds and rebuilds its rows, even when
            ' ReturnView hands back the same object it already showed. ExpandAllRows then opens
            ' every category.
            PropertyGridBridgit.SelectedObject = Nothing
            PropertyGridBridgit.SelectedObject = GlobalVars.RunInfo.ReturnView()
            PropertyGridBridgit.ExpandAllRows()

            ResetNavBarItems()
            e.Link.Item.Appearance.FontSizeDelta = 0
            e.Link.Item.Appearance.Font = New Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
            e.Link.Item.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)

        ElseIf e.Link.Item Is nbiFSGS Then
            HideButtons()

            NavBarMain.SelectedItem = NavBarItemView
            NavigationFrameMain.SelectedPage = NavPageFSGS
            lblSelectedPage.Text = "Filter, Sort, Group And Sum"
            ResetNavBarItems()
            e.Link.Item.Appearance.FontSizeDelta = 0
            e.Link.Item.Appearance.Font = New Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
            e.Link.Item.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)
            If GlobalVars.ViewOnly = False And GlobalVars.EncryptedView = False Then
                chkAdvFiltering.Visible = True
                btnApplyFilterGroup.Visible = True
            End If
            ' Each of the four tree lists that has nodes gets its first column and first node
            ' focused, wrapped in BeginSelection/EndSelection. Columns(0) assumes the list has at
            ' least one column whenever it has nodes.
            If TLFilter.Nodes.Count > 0 Then
                TLFilter.BeginSelection()
                TLFilter.FocusedColumn = TLFilter.Columns(0)
                TLFilter.SetFocusedNode(TLFilter.Nodes(0))
                TLFilter.EndSelection()
            End If
            ' When grouping, summary or sorting is empty, the branch calls its Reset routine with
            ' False instead of focusing a node. The filter list has no such fallback and is simply
            ' left alone when empty.
            If TLGrouping.Nodes.Count > 0 Then
                TLGrouping.BeginSelection()
                TLGrouping.FocusedColumn = TLGrouping.Columns(0)
                TLGrouping.SetFocusedNode(TLGrouping.Nodes(0))
                TLGrouping.EndSelection()
            Else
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
            HideButtons()

            NavBarMain.SelectedItem = NavBarItemView
            NavigationFrameMain.SelectedPage = NavPageLinking
            lblSelectedPage.Text = "Linking"
            ResetNavBarItems()
            e.Link.Item.Appearance.FontSizeDelta = 0
            e.Link.Item.Appearance.Font = New Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
            e.Link.Item.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)
            If GlobalVars.ViewOnly = False And GlobalVars.EncryptedView = False Then
                btnAddTable.Visible = True
                SetLinkingAutoArrangeVisible(True)
                btnResetTables.Visible = True
            End If
            SetLinkingSplitter()
        ElseIf e.Link.Item Is NbiViewErrors Then
            HideButtons()

            NavBarMain.SelectedItem = NavBarItemView
            NavigationFrameMain.SelectedPage = NavPageViewErrors
            lblSelectedPage.Text = "View Errors"
            ResetNavBarItems()
            e.Link.Item.Appearance.FontSizeDelta = 0
            e.Link.Item.Appearance.Font = New Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
            e.Link.Item.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)
        ElseIf e.Link.Item Is nbiDetails Then
            HideButtons()
            NavBarMain.SelectedItem = NavBarItemView
            NavigationFrameMain.SelectedPage = NavPageDetails
            NavBarMain.SelectedItem = NavBarItemView
            lblSelectedPage.Text = "Detail Data"
            ResetNavBarItems()
            e.Link.Item.Appearance.FontSizeDelta = 0
            e.Link.Item.Appearance.Font = New Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
            e.Link.Item.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)
            If RunInfo.View.TransposeDetail = True Then
                CmbTransposedDetails.Visible = True
            Else
                CmbTransposedDetails.Visible = False
            End If
            If RunInfo.MultiQuery Then
                CmbMultiQuery.Visible = True
            Else
                CmbMultiQuery.Visible = False
            End If
            ' The VoV view picker appears only for a view-of-views whose option is BuildDataSet
            ' (matched case-insensitively), that has no source tables and does not use UnionAll.
            ' AndAlso skips the VoV members entirely when IsVoV is False, while the inner And
            ' evaluates all three conditions. If these conditions fail, the picker's visibility is
            ' left unchanged.
            If RunInfo.IsVoV AndAlso (RunInfo.VoV.VoVOption = "BuildDataSet" And RunInfo.VoV.VDMSourceTables.Count = 0 And RunInfo.VoV.VoVSettings.UnionAll = False) Then
                ' Selects the first entry only when no entry is selected.
                If CmbVoVViews.SelectedIndex = -1 Then
                    CmbVoVViews.SelectedIndex = 0
                End If
                ' BringToFront puts the picker above any sibling control that overlaps it on the
                ' page.
                CmbVoVViews.BringToFront()
                CmbVoVViews.Visible = True
            End If

        ElseIf e.Link.Item Is nbiSummary Then
            HideButtons()
            NavBarMain.SelectedItem = NavBarItemView
            NavigationFrameMain.SelectedPage = NavPageSummary
            lblSelectedPage.Text = "Summary Data"
            ResetNavBarItems()
            e.Link.Item.Appearance.FontSizeDelta = 0
            e.Link.Item.Appearance.Font = New Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
            e.Link.Item.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)
            If RunInfo.View.TransposeSummary = True Then
                CmbTransposedSummary.Visible = True
            Else
                CmbTransposedSummary.Visible = False
            End If
        ElseIf e.Link.Item Is nbiPivot Then
            HideButtons()
            NavBarMain.SelectedItem = NavBarItemView
            NavigationFrameMain.SelectedPage = NavPagePivot
            lblSelectedPage.Text = "Pivot Grid"
            ResetNavBarItems()
            e.Link.Item.Appearance.FontSizeDelta = 0
            e.Link.Item.Appearance.Font = New Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
            e.Link.Item.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)

        ElseIf e.Link.Item Is nbiCharting Then
            HideButtons()
            NavBarMain.SelectedItem = NavBarItemView
            NavigationFrameMain.SelectedPage = NavPageAdvChart
            lblSelectedPage.Text = "Charting"
            ResetNavBarItems()
            e.Link.Item.Appearance.FontSizeDelta = 0
            e.Link.Item.Appearance.Font = New Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
            e.Link.Item.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)
            If GlobalVars.ViewOnly = False And GlobalVars.EncryptedView = False Then
                btnChartDesigner.Visible = True
                btnResetChart.Visible = True
            End If
        ElseIf e.Link.Item Is nbiNotes Then
            HideButtons()
            NavBarMain.SelectedItem = NavBarItemView
            NavigationFrameMain.SelectedPage = NavPageNotes
            lblSelectedPage.Text = "Notes"
            ResetNavBarItems()
            e.Link.Item.Appearance.FontSizeDelta = 0
            e.Link.Item.Appearance.Font = New Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
            e.Link.Item.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)
            ' Focus goes to the notes box so the user can type straight away after switching.
            TxtNotes.Focus()
        ElseIf e.Link.Item Is nbiTotals Then
            HideButtons()
            NavBarMain.SelectedItem = NavBarItemView
            NavigationFrameMain.SelectedPage = NavPageTotals
            lblSelectedPage.Text = "Totals"
            ResetNavBarItems()
            e.Link.Item.Appearance.FontSizeDelta = 0
            e.Link.Item.Appearance.Font = New Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
            e.Link.Item.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)
        ElseIf e.Link.Item Is nbiAdvQuery Then
            HideButtons()
            NavBarMain.SelectedItem = NavBarItemView
            NavigationFrameMain.SelectedPage = NavPageAdvQuery
            lblSelectedPage.Text = "Advanced Query - SQL Script Editor"
            ResetNavBarItems()
            e.Link.Item.Appearance.FontSizeDelta = 0
            e.Link.Item.Appearance.Font = New Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
            e.Link.Item.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)
            If GlobalVars.ViewOnly = False And GlobalVars.EncryptedView = False Then
                chkUseAdvancedQuery.Visible = True
            End If
            txtSQLAdvancedDetails.Focus()
        ElseIf e.Link.Item Is nbiViewOfViews Then
            NavBarMain.SelectedItem = NavBarItemView
            GlobalVars.CurrentVoVBuilder = New ViewInfo
            PropertyGridVoV.SelectedObject = GlobalVars.CurrentVoVBuilder.VoVSettings
            NavigationFrameMain.SelectedPage = NavPageViewOfViews
            iSaveAs.Enabled = False
        ElseIf e.Link.Item Is nbiAddOns Then
            HideButtons()
            NavBarMain.SelectedItem = NavBarItemView
            NavigationFrameMain.SelectedPage = NavPageAddOns
            lblSelectedPage.Text = "Add-Ons (Legacy)"
            ResetNavBarItems()
            e.Link.Item.Appearance.FontSizeDelta = 0
            e.Link.Item.Appearance.Font = New Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
            e.Link.Item.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)
        ElseIf e.Link.Item Is nbiFormulas Then
            HideButtons()
            NavBarMain.SelectedItem = NavBarItemView
            NavigationFrameMain.SelectedPage = NavPageFormulas
            lblSelectedPage.Text = "Formulas (Legacy)"
            ResetNavBarItems()
            e.Link.Item.Appearance.FontSizeDelta = 0
            e.Link.Item.Appearance.Font = New Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
            e.Link.Item.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)
        ElseIf e.Link.Item Is nbiAutoScheduler Then
            HideButtons()
            NavigationFrameMain.SelectedPage = NavPageAutoScheduler
            NavFrameAS.SelectedPage = NavPaneASSetup
            Ribbon.SelectedPage = RbnPageCalendarOptions
            lblSelectedPage.Text = "Scheduler"
            ResetNavBarItems()
            e.Link.Item.Appearance.FontSizeDelta = 0
            e.Link.Item.Appearance.Font = New Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
            e.Link.Item.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)

            ' Or evaluates ServiceRunning() even when SchedulerInUse is already True. The calendar
            ' is refreshed if either one holds.
            If SchedulerInUse = True Or GlobalVars.RunInfo.ServiceRunning() Then
                RefreshCalendar()
            End If
            ' When the scheduler is SQL-backed, its data is reloaded and the appointment storage
            ' is bound to the Appointments table of SchedulerData. Any exception is written to the
            ' log, with the current connection, and is not rethrown, so the page still opens even
            ' if the calendar data failed to load.
            Try
                If GlobalVars.VDMSettings.SchedulerUseSQL Then
                    SchedulerInfo.LoadData(False)
                    SchedulerDataStorage1.Appointments.DataSource = SchedulerInfo.SchedulerData
                    SchedulerDataStorage1.Appointments.DataMember = "Appointments"
                End If
            Catch ex As Exception
                WriteLog(GlobalVars.ProcessID, "", "Error Updating Calendar SQL. " & ex.Message, False, "", "Error", 15466, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            End Try
            ' View file commands (save, save as, encrypted save, open, reset, recent) are disabled
            ' on the scheduler pages. The Master Job and Profiles branches re-enable some of them.
            iSave.Enabled = False
            iSaveAs.Enabled = False
            BtnSaveEncrypted.Enabled = False
            iOpen.Enabled = False
            ResetToolStripMenuItem.Enabled = False
            RecentToolStripMenuItem.Enabled = False
        ElseIf e.Link.Item Is NbiScheduleJob Then
            HideButtons()

            NavigationFrameMain.SelectedPage = NavPageAutoScheduler
            NavFrameAS.SelectedPage = NavPaneParameters

            Ribbon.SelectedPage = RbnPageSchedulerJob
            lblSelectedPage.Text = "Job"
            ResetNavBarItems()
            e.Link.Item.Appearance.FontSizeDelta = 0
            e.Link.Item.Appearance.Font = New Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
            e.Link.Item.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)
            iSave.Enabled = False
            iSaveAs.Enabled = False
            BtnSaveEncrypted.Enabled = False
            iOpen.Enabled = False
            ResetToolStripMenuItem.Enabled = False
            RecentToolStripMenuItem.Enabled = False
            SetASJobSplitter()

        ElseIf e.Link.Item Is nbiMasterJob Then
            If GlobalVars.ViewChangesMade Then
                Dim y As New VDMYesNoMessageBox
                ' An empty CQVFileName means the view has never been saved, so the prompt names no
                ' file.
                If GlobalVars.CQVFileName = "" Then
                    y.LabelControl1.Text = "Want To save your changes To the New view? Running a MasterJob will reset the opened view."
                Else
                    y.LabelControl1.Text = "Want To save your changes To " & IO.Path.GetFileName(GlobalVars.CQVFileName) & "? Running a MasterJob will reset the opened view."
                End If
                y.YesNoType = "Save Changes"
                y.ShowDialog()
                Select Case y.Response
                    Case "Yes"
                        HideButtons()
                        ' The cancel flag is cleared before saving. The gt block below switches
                        ' pages only while it stays False, so only a cancelled Save dialog keeps
                        ' the user on the current page.
                        GlobalVars.SaveFileDialogCanceled = False
                        ' Encrypted views are recognised by a name ending in VDME or VDMVE after
                        ' upper-casing, for example Sales.vdme. Such a name goes straight to the
                        ' error message, and because the cancel flag is still False, the gt block
                        ' then resets the form and switches without saving anything.
                        If GlobalVars.CQVFileName.ToUpper.EndsWith("VDME") = False And GlobalVars.CQVFileName.ToUpper.EndsWith("VDMVE") = False Then
                            If GlobalVars.CQVFileName <> "" Then
                                Me.SaveFileDialog1.Filter = GlobalVars.ApplicationName & "Queries (*.vdm; *.vdmv)|*.vdm; *.vdmv"
                                Me.SaveFileDialog1.InitialDirectory = VDMSettings.DefaultViewDirectory
                                GlobalVars.LastCQVFileName = GlobalVars.CQVFileName
                                ' For a view that already has a name, a backup is made and the
                                ' save routine is chosen by extension. For example, Sales.vdm
                                ' gives .VDM and goes to SaveCustomQuery, while Sales.vdmv gives
                                ' .VDMV and goes to SaveVoVQuery with the view captured at the
                                ' start of the click.
                                CreateViewBackup(GlobalVars.CQVFileName)
                                If IO.Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDM" Then
                                    SaveCustomQuery(RunInfo.View, False)
                                ElseIf IO.Path.GetExtension(GlobalVars.LastCQVFileName).ToUpper = ".VDMV" Then
                                    SaveVoVQuery(CurrentView2, False, False)
                                End If
                                CurrentView2.Version = New Version(AppVersion.ToString)
                                SetConnectionStatusAndInfo(AppConnections.ReturnConnection(AppConnections.SelectedConnection), False)
                                GlobalVars.ViewChangesMade = False
                                Me.Text = GetFormText(GlobalVars.CQVFileName)
                                Usage.ViewsSaved += 1
                            Else
                                ' For an unnamed view, the Save dialog supplies the file name,
                                ' with .vdm as the default extension. CQVFileName is taken from
                                ' the dialog before checking for Cancel. Cancel sets the flag and
                                ' jumps to gt, which then does nothing.
                                Dim ans As DialogResult
                                Me.SaveFileDialog1.Filter = GlobalVars.ApplicationName & "Queries (*.vdm; *.vdmv)|*.vdm; *.vdmv"
                                Me.SaveFileDialog1.InitialDirectory = VDMSettings.DefaultViewDirectory
                                Me.SaveFileDialog1.DefaultExt = ".vdm"
                                GlobalVars.LastCQVFileName = GlobalVars.CQVFileName
                                Me.SaveFileDialog1.FileName = GlobalVars.CQVFileName
                                ans = Me.SaveFileDialog1.ShowDialog
                                GlobalVars.CQVFileName = Me.SaveFileDialog1.FileName
                                If ans = Windows.Forms.DialogResult.Cancel Then
                                    GlobalVars.SaveFileDialogCanceled = True
                                    GoTo gt
                                End If
                                If IO.Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDM" Then
                                    SaveCustomQuery(RunInfo.View, False)
                                ElseIf IO.Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDMV" Then
                                    SaveVoVQuery(CurrentView2, False, False)
                                End If
                                GlobalVars.ViewChangesMade = False
                                Me.Text = GetFormText(GlobalVars.CQVFileName)
                                Usage.ViewsSaved += 1
                                CurrentView2.Version = New Version(AppVersion.ToString)
                            End If
                        Else
                            XtraMessageBox.Show("Cannot save an encrypted view.")
                        End If
' Shared exit of the Yes path. After a save, or after the encrypted-view message, it resets the
' form and configures the window for master jobs. Only this path also moves NavBarMain to the
' Automation item.
gt:
                        If GlobalVars.SaveFileDialogCanceled = False Then
                            ResetForm()
                            HideButtons()
                            NavBarMain.SelectedItem = NavBarItemAutomation
                            NavigationFrameMain.SelectedPage = NavPageMasterJob
                            lblSelectedPage.Text = "Master Job"
                            ResetNavBarItems()
                            e.Link.Item.Appearance.FontSizeDelta = 0
                            e.Link.Item.Appearance.Font = New Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
                            e.Link.Item.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)
                            ' In the Yes path the add-items button is shown without checking
                            ' EncryptedView, unlike the No path and the no-changes path below.
                            btnAddItems.Visible = True
                            iSave.Enabled = True
                            iSaveAs.Enabled = True
                            iOpen.Hint = "Open Master Job"
                            iSave.Hint = "Save Master Job"
                            iSaveAs.Hint = "Save Master Job With a different name"
                            ResetToolStripMenuItem.Hint = "Reset Master Job"
                            ' The toolbar hints and the search caption are renamed so the shared
                            ' buttons act on the master job. The Profiles branch sets the caption
                            ' back to Run View.
                            btnSearch.Caption = "Run Master Job"
                        End If
                    ' No discards the unsaved changes: ResetForm runs without any save, then the
                    ' same master-job setup is applied. The add-items button is shown only for a
                    ' view that is not encrypted.
                    Case "No"
                        ResetForm()
                        HideButtons()
                        NavigationFrameMain.SelectedPage = NavPageMasterJob
                        lblSelectedPage.Text = "Master Job"
                        ResetNavBarItems()
                        e.Link.Item.Appearance.FontSizeDelta = 0
                        e.Link.Item.Appearance.Font = New Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
                        e.Link.Item.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)
                        If GlobalVars.EncryptedView = False Then
                            btnAddItems.Visible = True
                        End If
                        iSave.Enabled = True
                        iSaveAs.Enabled = True
                        iOpen.Hint = "Open Master Job"
                        iSave.Hint = "Save Master Job"
                        iSaveAs.Hint = "Save Master Job With a different name"
                        ResetToolStripMenuItem.Hint = "Reset Master Job"

                        btnSearch.Caption = "Run Master Job"
                    ' Cancel leaves the form, the page and the unsaved changes exactly as they
                    ' were.
                    Case "Cancel"

                End Select
            Else
                ' No unsaved changes: the form is reset and switched to the master job page
                ' without asking.
                ResetForm()
                HideButtons()
                NavigationFrameMain.SelectedPage = NavPageMasterJob
                lblSelectedPage.Text = "Master Job"
                ResetNavBarItems()
                e.Link.Item.Appearance.FontSizeDelta = 0
                e.Link.Item.Appearance.Font = New Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
                e.Link.Item.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)
                If GlobalVars.EncryptedView = False Then
                    btnAddItems.Visible = True
                End If
                iSave.Enabled = True
                iSaveAs.Enabled = True
                iOpen.Hint = "Open Master Job"
                iSave.Hint = "Save Master Job"
                iSaveAs.Hint = "Save Master Job With a different name"
                ResetToolStripMenuItem.Hint = "Reset Master Job"

                btnSearch.Caption = "Run Master Job"
            End If
        ElseIf e.Link.Item Is nbiOptions Then
            HideButtons()
            NavigationFrameMain.SelectedPage = NavPageSettings
            lblSelectedPage.Text = "User Settings"
            ResetNavBarItems()
            e.Link.Item.Appearance.FontSizeDelta = 0
            e.Link.Item.Appearance.Font = New Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
            e.Link.Item.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)
            NavFrameProfiles.SelectedPage = NavPageEmail
            NavBarProfiles.SelectedItem = NavBarItemEmail
            GlobalVars.VDMSettings.ServiceSetting = False
            PropertyGridSettings.SelectedObject = Nothing
            PropertyGridSettings.Rows.Clear()
            PropertyGridSettings.SelectedObject = GlobalVars.VDMSettings

        ElseIf e.Link.Item Is NbiGlobalOptions Then
            HideButtons()
            NavigationFrameMain.SelectedPage = NavPageGlobalSettings
            lblSelectedPage.Text = "Global Settings"
            ResetNavBarItems()
            e.Link.Item.Appearance.FontSizeDelta = 0
            e.Link.Item.Appearance.Font = New Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
            e.Link.Item.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)
            BtnCreateGlobalOptions.Visible = True

            NavFrameProfiles.SelectedPage = NavPageEmail
            NavBarProfiles.SelectedItem = NavBarItemEmail
            GlobalVars.GlobalVDMSettings.ServiceSetting = False
            PropertyGridGlobalSettings.SelectedObject = Nothing
            PropertyGridGlobalSettings.Rows.Clear()
            PropertyGridGlobalSettings.SelectedObject = GlobalVars.GlobalVDMSettings

        ElseIf e.Link.Item Is NbiServiceOptions Then
            HideButtons()
            NavigationFrameMain.SelectedPage = NavPageServiceSettings
            lblSelectedPage.Text = "Service Settings"
            ResetNavBarItems()
            e.Link.Item.Appearance.FontSizeDelta = 0
            e.Link.Item.Appearance.Font = New Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
            e.Link.Item.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)
            BtnCreateServiceOptions.Visible = True
            NavFrameProfiles.SelectedPage = NavPageEmail
            NavBarProfiles.SelectedItem = NavBarItemEmail
            PropertyGridServiceSettings.SelectedObject = Nothing
            PropertyGridServiceSettings.Rows.Clear()
            PropertyGridServiceSettings.SelectedObject = GlobalVars.ServiceVDMSettings
            GlobalVars.ServiceVDMSettings.ServiceSetting = True

        ElseIf e.Link.Item Is nbiProfiles Then
            HideButtons()
            NavigationFrameMain.SelectedPage = NavPageProfiles
            lblSelectedPage.Text = "Profiles"
            ResetNavBarItems()
            e.Link.Item.Appearance.FontSizeDelta = 0
            e.Link.Item.Appearance.Font = New Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
            e.Link.Item.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)
            iSave.Enabled = True
            iOpen.Enabled = True
            iSaveAs.Enabled = True
            RecentToolStripMenuItem.Enabled = True
            NavFrameProfiles.SelectedPage = NavPageEmail
            NavBarProfiles.SelectedItem = NavBarItemEmail
            iOpen.Hint = "Open Email Profile"
            iSave.Hint = "Save Email Profile"
            iSaveAs.Hint = "Save Email Profile With a different name"
            ResetToolStripMenuItem.Hint = "Reset Profiles"
            btnSearch.Caption = "Run View"
            If GlobalVars.ViewOnly = False And GlobalVars.EncryptedView = False Then
            End If
        ElseIf e.Link.Item Is nbiVisualizeViewer Then
            NavBarMain.SelectedItem = NavBarItemView
            If CurrentView2.Visualize.Count > 0 Then
                VisualizeViewer.Show()
            Else
                XtraMessageBox.Show("Please setup your Visualize In the designer before Using the viewer.")
            End If
        ElseIf e.Link.Item Is NbiBridgitAI Then
            BridgeIt_Form.ShowGeneralChatContext()

        ElseIf e.Link.Item Is nbiVisualizeDesigner Then
            NavBarMain.SelectedItem = NavBarItemView
            If GlobalVars.AppConnections.BindingTableFiltered.Rows.Count > 0 _
                    Or GlobalVars.dtSummaryFiltered.Rows.Count > 0 _
                    Or GlobalVars.dsVoV.Tables.Count > 0 Then

                ' A view that already has a file name opens the designer directly. An unnamed view
                ' must first be saved through the dialog; Cancel exits the handler with the view
                ' still unsaved.
                If GlobalVars.CQVFileName <> "" Then
                    Visualize.Show()
                Else
                    Dim ans As DialogResult
                    Me.SaveFileDialog1.Filter = GlobalVars.ApplicationName & "Queries (*.vdm; *.vdmv)|*.vdm; *.vdmv"
                    Me.SaveFileDialog1.InitialDirectory = VDMSettings.DefaultViewDirectory
                    Me.SaveFileDialog1.DefaultExt = ".vdm"
                    GlobalVars.LastCQVFileName = GlobalVars.CQVFileName
                    Me.SaveFileDialog1.FileName = GlobalVars.CQVFileName
                    ans = Me.SaveFileDialog1.ShowDialog
                    GlobalVars.CQVFileName = Me.SaveFileDialog1.FileName
                    If ans = Windows.Forms.DialogResult.Cancel Then
                        GlobalVars.SaveFileDialogCanceled = True
                        Exit Sub
                    End If
                    ' The save routine is chosen by the extension from the dialog. Unlike the
                    ' Master Job path, the VoV save here calls ReturnView again instead of using
                    ' the snapshot.
                    If IO.Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDM" Then
                        SaveCustomQuery(RunInfo.View, False)
                    ElseIf IO.Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDMV" Then
                        SaveVoVQuery(GlobalVars.RunInfo.ReturnView, False, False)
                    End If
                    GlobalVars.ViewChangesMade = False
                    Me.Text = GetFormText(GlobalVars.CQVFileName)
                    Usage.ViewsSaved += 1
                    CurrentView2.Version = New Version(AppVersion.ToString)
                    ' A view without a name takes the full saved path as its ViewName before the
                    ' designer opens.
                    If CurrentView2.ViewName = "" Then CurrentView2.ViewName = GlobalVars.CQVFileName
                    Visualize.Show()
                End If

            Else
                ' Without data, the user is offered a search. Yes starts VDMInitiateSearch, but
                ' the designer is not opened in this click either way, and NavBarMain goes back to
                ' the View item.
                Dim y As New VDMYesNoMessageBox
                y.LabelControl1.Text = "This View does Not have Visualized Data.  Visualize requires data To be present For the initial setup.  The View will search now.  Would you Like To Continue?"
                y.YesNoType = "Search View"
                y.ShowDialog()
                If y.Response = "Yes" Then
                    VDMInitiateSearch()
                End If
                NavBarMain.SelectedItem = NavBarItemView
                Exit Sub
            End If
        ElseIf e.Link.Item Is nbiFinishedReportingViewer Then
            NavBarMain.SelectedItem = NavBarItemView
            If CurrentView2.FinishedReport.Count > 0 Then
                FinishedReportingViewer.Show()
            Else
                XtraMessageBox.Show("Please setup your Finished Report In the designer before Using the viewer.")
            End If
        ElseIf e.Link.Item Is nbiFinishedReportingDesigner Then
            NavBarMain.SelectedItem = NavBarItemView
            ' An already visible designer form is brought to the front rather than opened a second
            ' time.
            If FinishedReporting.Visible Then
                FinishedReporting.BringToFront()
            Else
                OpenFinishedReport()
            End If
        ElseIf e.Link.Item Is nbiParameters Then

            ' Parameters page: its header comes from AdvancedQueryParametersRootText, and the add
            ' and remove buttons appear only for an editable view. SetParameterSplitter runs after
            ' the page is selected.
            HideButtons()
            NavBarMain.SelectedItem = NavBarItemView
            NavigationFrameMain.SelectedPage = NavPageViewParameters
            lblSelectedPage.Text = AdvancedQueryParametersRootText
            ResetNavBarItems()
            e.Link.Item.Appearance.FontSizeDelta = 0
            e.Link.Item.Appearance.Font = New Font(e.Link.Item.Appearance.Font, FontStyle.Bold)
            e.Link.Item.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)
            If GlobalVars.ViewOnly = False And GlobalVars.EncryptedView = False Then
                btnAddParameter.Visible = True
                btnRemoveParameter.Visible = True
            End If
            SetParameterSplitter()
        End If
    End Sub
End Class
#Enable Warning IDE1006 ' Naming Styles
#Enable Warning IDE0079 ' Remove unnecessary suppression
#Enable Warning BC42016 ' Conversion from 'Double' to 'Integer' may cause rounding at runtime.
