' Switches the main ribbon form between a full-access layout and restricted layouts by showing,
' hiding, enabling or disabling its navigation items, ribbon buttons and editing panels.
' EnableContents first turns on the full set and then calls runcheckforbadlicense. That check may
' hide much of what was just shown, depending on the license state and the connection-mode flags.
' DisableContentsEncrypted and EnableContentsEncrypted are a pair for encrypted connections: the
' first locks down editing, charting, saving and designer access, and the second restores it.
' Errors raised during the check are logged rather than rethrown.
Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Rich text notes editor. DisableContentsEncrypted hides and disables it, and
    ''' EnableContentsEncrypted restores it; EnableContents does not touch it.
    ''' </summary>
    Friend WithEvents TxtNotes As DevExpress.XtraRichEdit.RichEditControl


    ''' <summary>
    ''' Locks the form down for encrypted connections. It disables the field list, the filter,
    ''' summary, grouping and sorting lists and both chart option groups. It also hides saving, the
    ''' advanced query, linking and the designer entries. It leaves rbnAutoScheduler and
    ''' btnQuickAutoScheduleSetup as they were. runcheckforbadlicense calls it in its
    ''' ConnectionsEncrypted branch, after adjusting the connection buttons.
    ''' </summary>
    Public Sub DisableContentsEncrypted()

        Me.nbiTablesAndFields.Visible = False
        Me.tvFiles.Enabled = False
        Me.nbiFSGS.Visible = False
        Me.nbiParameters.Visible = False
        Me.lstReportFields.Enabled = False
        Me.TLFilter.Enabled = False
        Me.TLSummary.Enabled = False
        Me.TLGrouping.Enabled = False
        Me.TLSorting.Enabled = False
        Me.grpChart1Main.Enabled = False
        Me.grpChart1MarkerLines.Enabled = False
        Me.grpChart1Options.Enabled = False
        Me.grpChart2Main.Enabled = False
        Me.grpChart2MarkerLines.Enabled = False
        Me.grpChart2Options.Enabled = False

        ' Gauge type selection is locked together with the chart groups, so no visual settings can
        ' change while the form is restricted.
        Me.ribbonGaugeType.Enabled = False

        'disable SAVE and Settings
        FinishedReporting.btnSave.Enabled = False
        Me.iSaveAs.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
        Me.iSave.Visibility = DevExpress.XtraBars.BarItemVisibility.Never

        Me.TxtNotes.Enabled = False
        Me.TxtNotes.Visible = False

        Me.grpExportOptions.Enabled = False

        Me.txtSQLAdvancedDetails.Enabled = False
        Me.nbiAdvQuery.Visible = False
        Me.nbiLinking.Visible = False

        ' iSaveWithData is assigned again near the end of this method, and that later assignment
        ' is the one that decides its final visibility.
        Me.iSaveWithData.Visibility = DevExpress.XtraBars.BarItemVisibility.Always

        Me.btnVisualizeDesigner.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
        Me.nbiVisualizeDesigner.Visible = False
        Me.nbiVisualizeDesigner.Enabled = False
        Me.btnVisualizeDesigner.Enabled = False


        ' All three navigation groups are hidden here. nbiGroupLegacy is also kept hidden by
        ' EnableContentsEncrypted and EnableContents, so it stays hidden in every state shown.
        Me.nbiGroupTools.Visible = False
        Me.nbiGroupLegacy.Visible = False
        Me.nbiGroupStandard.Visible = False

        Me.nbiFinishedReportingDesigner.Visible = False
        Me.nbiFinishedReportingDesigner.Enabled = False
        Me.btnFinishedReporting.Enabled = False
        Me.btnFinishedReporting.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
        Me.btnViewSqlQuery.Visibility = DevExpress.XtraBars.BarItemVisibility.Never

        ' The encrypted-save button is both hidden and disabled, so it cannot be reached through a
        ' shortcut or through customization either.
        Me.BtnSaveEncrypted.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
        Me.BtnSaveEncrypted.Enabled = False

        Me.iSaveWithData.Visibility = DevExpress.XtraBars.BarItemVisibility.Never

    End Sub

    ''' <summary>
    ''' Reverses DisableContentsEncrypted item by item. It also enables and shows the auto-scheduler
    ''' entries, which the disable method never touches. The result is a state that is more open
    ''' than the one before the lock.
    ''' </summary>
    Public Sub EnableContentsEncrypted()
        ' Clears the fingerprintheader flag before any control is re-enabled.
        ' DisableContentsEncrypted does not change this flag.
        fingerprintheader = False
        Me.nbiTablesAndFields.Visible = True
        Me.tvFiles.Enabled = True
        Me.nbiFSGS.Visible = True
        Me.nbiParameters.Visible = True
        Me.lstReportFields.Enabled = True
        Me.TLFilter.Enabled = True
        Me.TLSummary.Enabled = True
        Me.TLGrouping.Enabled = True
        Me.TLSorting.Enabled = True

        Me.rbnAutoScheduler.Enabled = True

        Me.grpChart1Main.Enabled = True
        Me.grpChart1MarkerLines.Enabled = True
        Me.grpChart1Options.Enabled = True

        Me.grpChart2Main.Enabled = True
        Me.grpChart2MarkerLines.Enabled = True
        Me.grpChart2Options.Enabled = True


        Me.ribbonGaugeType.Enabled = True
        ' This save button belongs to FinishedReporting, not to this form, so these methods change
        ' state outside this form as well.
        FinishedReporting.btnSave.Enabled = True
        Me.iSaveAs.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
        Me.iSave.Visibility = DevExpress.XtraBars.BarItemVisibility.Always

        Me.btnQuickAutoScheduleSetup.Enabled = True


        Me.TxtNotes.Enabled = True
        Me.TxtNotes.Visible = True
        Me.grpExportOptions.Enabled = True

        'Special
        Me.txtSQLAdvancedDetails.Enabled = True
        Me.nbiAdvQuery.Visible = True
        Me.nbiLinking.Visible = True

        Me.iSaveWithData.Visibility = CType(-1, DevExpress.XtraBars.BarItemVisibility)


        Me.btnVisualizeDesigner.Visibility = DevExpress.XtraBars.BarItemVisibility.Always

        Me.nbiVisualizeDesigner.Visible = True

        Me.nbiVisualizeDesigner.Enabled = True
        Me.btnVisualizeDesigner.Enabled = True
        Me.rbnAutoScheduler.Visible = True

        Me.nbiGroupTools.Visible = True
        ' The legacy group stays hidden even when other content is unlocked, which matches the
        ' other two methods.
        Me.nbiGroupLegacy.Visible = False
        Me.nbiGroupStandard.Visible = True


        Me.nbiFinishedReportingDesigner.Visible = True
        Me.nbiFinishedReportingDesigner.Enabled = True
        Me.btnFinishedReporting.Enabled = True
        Me.btnFinishedReporting.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
        Me.btnViewSqlQuery.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
        Me.btnQuickAutoScheduleSetup.Visibility = DevExpress.XtraBars.BarItemVisibility.Always

        Me.BtnSaveEncrypted.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
        Me.BtnSaveEncrypted.Enabled = True

        'IF we import a report with data, we need to be able to export it if needed.
        Me.iSaveWithData.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
    End Sub

    ''' <summary>
    ''' Shows the complete feature set and then hands off to runcheckforbadlicense to narrow it. The
    ''' order matters: if the check ran first, the assignments below would overwrite whatever it had
    ''' hidden.
    ''' </summary>
    Public Sub EnableContents()

        Me.BtnLoadAllConnections.Visibility = DevExpress.XtraBars.BarItemVisibility.Always

        Me.NavBarItemFinishedReporting.Visible = True
        Me.rbnAutoScheduler.Visible = True
        Me.NavBarItemAutomation.Visible = True
        Me.chkAutoSchedulerEnable.Enabled = True

        Me.nbiGroupLegacy.Visible = False
        Me.nbiGroupTools.Visible = True
        Me.nbiAdvQuery.Visible = True
        Me.TLGrouping.Enabled = True

        Me.nbiSummary.Visible = True
        Me.nbiPivot.Visible = True
        Me.nbiCharting.Visible = True
        Me.nbiNotes.Visible = True
        Me.nbiTotals.Visible = True

        Me.nbiAddOns.Visible = True
        Me.nbiFormulas.Visible = True

        Me.nbiFinishedReportingDesigner.Visible = True
        Me.nbiFinishedReportingViewer.Visible = True
        Me.NavBarItemFinishedReporting.Visible = True

        Me.NavBarItemVisualize.Visible = True
        Me.nbiVisualizeDesigner.Visible = True
        Me.nbiVisualizeViewer.Visible = True

        Me.btnFinishedReporting.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
        Me.btnAutoScheduler.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
        Me.btnMasterJob.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
        ' Advanced Query and View of Views are navigation pages, so they use PageVisible rather
        ' than Visible.
        Me.NavPageAdvQuery.PageVisible = True
        Me.NavPageViewOfViews.PageVisible = True

        Me.rbnCreate.Visible = True
        Me.NavBarItemDashBoards.Visible = True

        Me.btnQuickAutoScheduleSetup.Visibility = DevExpress.XtraBars.BarItemVisibility.Always

        Me.btnSearch.Enabled = True
        Me.ResetToolStripMenuItem.Enabled = True

        Me.iOpen.Enabled = True
        Me.iSave.Enabled = True
        Me.iSaveAs.Enabled = True

        Me.BtnSaveEncrypted.Enabled = True

        Me.RecentToolStripMenuItem.Enabled = True

        Me.rbnGroupingOptions.Visible = True
        Me.rbnExport.Visible = True
        Me.rbnOptions.Visible = True
        Me.rbnExport.Visible = True


        Me.DatabaseRibbonPage.Visible = True

        Me.nbiGroupStandard.Visible = True
        Me.nbiGroupData.Visible = True
        Me.btnAbortSearch.Enabled = True

        Me.NavBarItemView.Visible = True
        Me.NavBarItemLogs.Visible = True


        Me.homeRibbonPage.Visible = True

        ' Selecting the options item gives navigation a starting point that stays visible. The
        ' bad-license branch selects the same item, because most of the other items are hidden
        ' there.
        Me.NavBarMain.SelectedItem = Me.NavBarItemVDMOptions

        'Secondary Level Stuff
        runcheckforbadlicense()


    End Sub

    ''' <summary>
    ''' Applies one restriction profile using a fixed order of priority. BadLicense comes first,
    ''' then UseRemoteDatabase, then ConnectionsEncrypted, then ConnectionsCanLoadMultiple. Only the
    ''' first true condition takes effect. If none is true, the full layout set by EnableContents
    ''' remains.
    ''' </summary>
    Private Sub runcheckforbadlicense()

        Try
            If App.VDMLicense.BadLicense Then

                ' The AskForOPTIONS flag is set only when the file named by the First resource is
                ' missing from the app data folder. An existing flag value is never cleared here.
                If Not IO.File.Exists((App.AppData + My.Resources.First)) Then AppOptions.AskForOPTIONS = True

                ' This branch undoes EnableContents almost entirely. Unlike the
                ' ConnectionsCanLoadMultiple branch, it also disables the open, save, recent and
                ' search commands and hides the ribbon pages.
                Me.BtnLoadAllConnections.Visibility = DevExpress.XtraBars.BarItemVisibility.Never

                Me.NavBarItemFinishedReporting.Visible = False
                Me.rbnAutoScheduler.Visible = False
                Me.NavBarItemAutomation.Visible = False
                Me.chkAutoSchedulerEnable.Enabled = False

                Me.nbiGroupLegacy.Visible = False
                Me.nbiGroupTools.Visible = False
                Me.nbiAdvQuery.Visible = False
                Me.TLGrouping.Enabled = False

                Me.nbiSummary.Visible = False
                Me.nbiPivot.Visible = False
                Me.nbiCharting.Visible = False
                Me.nbiNotes.Visible = False
                Me.nbiTotals.Visible = False

                Me.nbiAddOns.Visible = False
                Me.nbiFormulas.Visible = False

                Me.nbiFinishedReportingDesigner.Visible = False
                Me.nbiFinishedReportingViewer.Visible = False
                Me.NavBarItemFinishedReporting.Visible = False

                Me.NavBarItemVisualize.Visible = False
                Me.nbiVisualizeDesigner.Visible = False
                Me.nbiVisualizeViewer.Visible = False

                Me.btnFinishedReporting.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                Me.btnAutoScheduler.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                Me.btnMasterJob.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                Me.NavPageAdvQuery.PageVisible = False
                Me.NavPageViewOfViews.PageVisible = False

                Me.rbnCreate.Visible = False
                Me.NavBarItemDashBoards.Visible = False

                Me.btnQuickAutoScheduleSetup.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                Me.btnSearch.Enabled = False
                Me.ResetToolStripMenuItem.Enabled = False

                Me.iOpen.Enabled = False
                Me.iSave.Enabled = False
                Me.iSaveAs.Enabled = False
                Me.BtnSaveEncrypted.Enabled = False
                Me.RecentToolStripMenuItem.Enabled = False

                Me.rbnGroupingOptions.Visible = False
                Me.rbnExport.Visible = False
                Me.rbnOptions.Visible = False
                Me.rbnExport.Visible = False

                Me.DatabaseRibbonPage.Visible = False


                Me.nbiGroupStandard.Visible = False
                Me.nbiGroupData.Visible = False
                Me.btnAbortSearch.Enabled = False

                Me.NavBarItemView.Visible = False
                Me.NavBarItemLogs.Visible = False


                ' With the home and database ribbon pages hidden, the options navigation item
                ' selected below is the main remaining entry point.
                Me.homeRibbonPage.Visible = False

                Me.NavBarMain.SelectedItem = Me.NavBarItemVDMOptions

            Else

                ' A remote database applies no restrictions, so the full layout from
                ' EnableContents stays in effect.
                If UseRemoteDatabase Then

                ElseIf ConnectionsEncrypted Then

                    ' For encrypted connections, the load-selection and load-all buttons are
                    ' replaced by the single open-connection button. The rest of the lockdown is
                    ' then delegated to DisableContentsEncrypted.
                    Me.BtnLoadSelection.Enabled = False
                    Me.BtnLoadAllConnections.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                    Me.BtnOpenConnection.Visibility = DevExpress.XtraBars.BarItemVisibility.Always

                    Me.NavBarItemFinishedReporting.Visible = False
                    Me.NavBarItemVisualize.Visible = False

                    Me.DisableContentsEncrypted()

                ElseIf ConnectionsCanLoadMultiple Then

                    ' This profile hides the automation, analysis, reporting, dashboard and
                    ' visualize features. It leaves BtnLoadAllConnections, the file commands,
                    ' search and the ribbon pages as EnableContents set them.
                    Me.NavBarItemFinishedReporting.Visible = False
                    Me.rbnAutoScheduler.Visible = False
                    Me.NavBarItemAutomation.Visible = False
                    Me.chkAutoSchedulerEnable.Enabled = False

                    Me.nbiGroupLegacy.Visible = False
                    Me.nbiGroupTools.Visible = False
                    Me.nbiAdvQuery.Visible = False
                    Me.TLGrouping.Enabled = False

                    Me.nbiSummary.Visible = False
                    Me.nbiPivot.Visible = False
                    Me.nbiCharting.Visible = False
                    Me.nbiNotes.Visible = False
                    Me.nbiTotals.Visible = False

                    Me.nbiAddOns.Visible = False
                    Me.nbiFormulas.Visible = False

                    Me.nbiFinishedReportingDesigner.Visible = False
                    Me.nbiFinishedReportingViewer.Visible = False
                    Me.NavBarItemFinishedReporting.Visible = False

                    Me.NavBarItemVisualize.Visible = False
                    Me.nbiVisualizeDesigner.Visible = False
                    Me.nbiVisualizeViewer.Visible = False

                    Me.btnFinishedReporting.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                    Me.btnAutoScheduler.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                    Me.btnMasterJob.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                    Me.NavPageAdvQuery.PageVisible = False
                    Me.NavPageViewOfViews.PageVisible = False

                    Me.rbnCreate.Visible = False
                    Me.NavBarItemDashBoards.Visible = False

                    Me.btnQuickAutoScheduleSetup.Visibility = DevExpress.XtraBars.BarItemVisibility.Never

                End If

            End If

        Catch ex As Exception
            ' Any exception is logged with the current connection's details. Controls assigned
            ' before the failure keep their new values, and nothing is rolled back.
            WriteErrorLogMessage(AppProductName, "", My.Resources.ReportErrorCat40 + ex.Message, False, My.Resources.modVDMMain + ".vb", "", 103, conCurrentConnection.ReturnConnection(conCurrentConnection.SelectedConnection))

        End Try

    End Sub

End Class

End Namespace
