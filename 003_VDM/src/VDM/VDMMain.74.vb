' Decides how the finished-report designer opens for the current view, and sets up the ribbon and
' navigation for the auto-scheduler screen. The ribbon button brings an already visible designer
' to the front, and otherwise calls OpenFinishedReporting. That routine first checks whether the
' query returned rows. It then loads a stored report layout into the designer, asks for a save
' file name for a view that has none, or offers to run the search when nothing can be shown.
' Option Compare Text makes every string equality below case-insensitive, including the
' dialog-response and file-extension checks.
Option Compare Text

Imports System.ComponentModel
Imports System.IO
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraNavBar
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraReports.UI
Imports InterSystems.Data.CacheClient
Imports Newtonsoft.Json
Imports Oracle.ManagedDataAccess.Client

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private Sub OpenFinishedReporting()
        ' gMain's FinishedReport collection picks the path: when it is non-empty a stored layout
        ' is loaded, and when it is empty the view has to be saved under a file name first.
        Dim gMain As ViewInfo = CurrentSelection.ReturnView

        Dim DataExists As Boolean = False
        ' In multi-query mode a single row in any table is enough; for tables with 0, 0 and 5 rows
        ' the loop stops at the third. An empty Tables collection leaves DataExists False.
        If CurrentSelection.MultiQuery Then
            For Each t As DataTable In CurrentSelection.MultiQueryDS.Tables
                If t.Rows.Count > 0 Then
                    DataExists = True
                    Exit For
                End If
            Next
        Else
            ' Only the filtered table counts here, while the no-data branches below also accept
            ' rows in the unfiltered BindingTable.
            If CurrentAdapter.BindingTableFiltered.Rows.Count > 0 Then DataExists = True
        End If

        If DataExists Then
            If gMain.FinishedReport.Count > 0 Then
                ' The layout is rebuilt from the stored FinishedReport and refreshed against gMain
                ' before it reaches the designer, so the report shows the current data.
                Dim t As XtraReport = CurrentSelection.ReadFR(gMain.FinishedReport)
                FinishedReporting.RefreshData(gMain, t)
                FinishedReporting.ReportDesigner1.OpenReport(t)
                ShowFR()
            Else
                ' A view that already has a file name opens at once; without one, the user is
                ' asked where to save it before the designer appears.
                If SaveFileName <> "" Then
                    ShowFR()
                Else
                    SaveFileDialog1.Filter = TypeDialogFilter + StringsF.GetStringGC(84184)
                    SaveFileDialog1.InitialDirectory = CurrentSession.DefaultViewDirectory
                    SaveFileDialog1.DefaultExt = StringsF.GetStringGC(84259)

                    ' gSaveFileName keeps the name from before the dialog, because SaveFileName is
                    ' overwritten with the dialog's result before the Cancel check.
                    gSaveFileName = SaveFileName 'File Name to return from SaveFileDialog
                    SaveFileDialog1.FileName = SaveFileName
                    Dim Result As DialogResult
                    Result = SaveFileDialog1.ShowDialog()
                    SaveFileName = SaveFileDialog1.FileName
                    If Result = Windows.Forms.DialogResult.Cancel Then
                        ' On Cancel this branch returns without calling ShowFR, so the designer
                        ' stays closed.
                        gCancel = True
                        Exit Sub
                    End If
                    ' Path.GetExtension includes the leading dot, and the value is uppercased
                    ' before comparison. Neither writer runs for any other extension, and the
                    ' bookkeeping below still follows.
                    If Path.GetExtension(SaveFileName).ToUpper = StringsF.GetStringGC(34148) Then 'Then select the report onto the designer
                        CurrentApplication.ReportWriter_XML(CurrentSelection.View)
                    ElseIf Path.GetExtension(SaveFileName).ToUpper = StringsF.GetStringGC(83557) Then
                        CurrentApplication.ReportWriter_JSON(CurrentSelection.ReturnView, False)
                    End If

                    ' After a save the form is marked clean, the title shows the new file name,
                    ' the usage counter goes up and the view is stamped with the running product
                    ' version.
                    Dirty = False
                    Me.Text = GetFormText(SaveFileName)
                    CurrentUsage.ViewsSaved += 1

                    gMain.Version = New Version(Application.ProductVersion)
                    ' An existing ViewName is kept, and only a blank one takes the file path.
                    If gMain.ViewName = "" Then gMain.ViewName = SaveFileName
                    ShowFR()
                End If
            End If
        Else
            If gMain.FinishedReport.Count > 0 Then
                ' VB's Or does not short-circuit, so both row counts are evaluated every time.
                If CurrentAdapter.BindingTableFiltered.Rows.Count > 0 Or BindingTable.Rows.Count > 0 Then
                    Dim t As XtraReport = CurrentSelection.ReadFR(gMain.FinishedReport)
                    FinishedReporting.RefreshData(gMain, t)
                    FinishedReporting.ReportDesigner1.OpenReport(t)
                    ShowFR()
                ElseIf FinishedReportDS.Tables.Count > 0 Then
                    Dim t As XtraReport = CurrentSelection.ReadFR(gMain.FinishedReport)
                    FinishedReporting.RefreshData(gMain, t)
                    FinishedReporting.ReportDesigner1.OpenReport(t)
                    ShowFR()
                Else
                    Dim MyYesNoMessageBox As New VDMYesNoMessageBox
                    MyYesNoMessageBox.LabelControl1.Text = StringsF.GetStringGC(385692)
                    MyYesNoMessageBox.YesNoType = StringsF.GetStringGC(77431)

                    Dim Result As DialogResult = MyYesNoMessageBox.ShowDialog()
                    ' A Yes answer sets UpdateData and starts a new search instead of opening the
                    ' designer now.
                    If MyYesNoMessageBox.Response = StringsF.GetStringGC(9300) Then
                        FinishedReporting.UpdateData = True
                        VDMInitiateSearch()
                    Else
                        ''allow finished reports with no data to be run
                        If CurrentSession.AllowFinishedReportingNoData Then
                            Dim t As XtraReport = CurrentSelection.ReadFR(gMain.FinishedReport)
                            FinishedReporting.RefreshData(gMain, t)
                            FinishedReporting.ReportDesigner1.OpenReport(t)
                            ShowFR()
                        End If
                    End If
                    ' DisplayFR is set whichever answer was given.
                    gMain.DisplayFR = True
                End If
            Else
                ' This follows the same save flow as above, except that Cancel does not leave the
                ' routine: gCancel is set and ShowFR at the end still runs.
                If CurrentAdapter.BindingTableFiltered.Rows.Count > 0 Or BindingTable.Rows.Count > 0 Then
                    If SaveFileName <> "" Then
                        ShowFR()
                    Else
                        SaveFileDialog1.Filter = TypeDialogFilter + StringsF.GetStringGC(84184)
                        SaveFileDialog1.InitialDirectory = CurrentSession.DefaultViewDirectory
                        SaveFileDialog1.DefaultExt = StringsF.GetStringGC(84259)

                        gSaveFileName = SaveFileName 'File Name to return from SaveFileDialog
                        SaveFileDialog1.FileName = SaveFileName
                        Dim Result As DialogResult
                        Result = SaveFileDialog1.ShowDialog()
                        SaveFileName = SaveFileDialog1.FileName
                        If Result = Windows.Forms.DialogResult.Cancel Then
                            gCancel = True
                        Else
                            If Path.GetExtension(SaveFileName).ToUpper = StringsF.GetStringGC(34148) Then 'Then select the report onto the designer
                                CurrentApplication.ReportWriter_XML(CurrentSelection.View)
                            ElseIf Path.GetExtension(SaveFileName).ToUpper = StringsF.GetStringGC(83557) Then
                                CurrentApplication.ReportWriter_JSON(CurrentSelection.ReturnView, False)
                            End If

                            Dirty = False
                            Me.Text = GetFormText(SaveFileName)
                            CurrentUsage.ViewsSaved += 1

                            gMain.Version = New Version(Application.ProductVersion)
                            If gMain.ViewName = "" Then gMain.ViewName = SaveFileName
                        End If
                        ShowFR()
                    End If
                ElseIf FinishedReportDS.Tables.Count > 0 Then
                    If SaveFileName <> "" Then
                        ShowFR()
                    Else
                        SaveFileDialog1.Filter = TypeDialogFilter + StringsF.GetStringGC(84184)
                        SaveFileDialog1.InitialDirectory = CurrentSession.DefaultViewDirectory
                        SaveFileDialog1.DefaultExt = StringsF.GetStringGC(84259)

                        gSaveFileName = SaveFileName 'File Name to return from SaveFileDialog
                        SaveFileDialog1.FileName = SaveFileName
                        Dim Result As DialogResult
                        Result = SaveFileDialog1.ShowDialog()
                        SaveFileName = SaveFileDialog1.FileName
                        If Result = Windows.Forms.DialogResult.Cancel Then
                            gCancel = True
                        Else
                            If Path.GetExtension(SaveFileName).ToUpper = StringsF.GetStringGC(34148) Then 'Then select the report onto the designer
                                CurrentApplication.ReportWriter_XML(CurrentSelection.View)
                            ElseIf Path.GetExtension(SaveFileName).ToUpper = StringsF.GetStringGC(83557) Then
                                CurrentApplication.ReportWriter_JSON(CurrentSelection.ReturnView, False)
                            End If

                            Dirty = False
                            Me.Text = GetFormText(SaveFileName)
                            CurrentUsage.ViewsSaved += 1

                            gMain.Version = New Version(Application.ProductVersion)
                            If gMain.ViewName = "" Then gMain.ViewName = SaveFileName
                        End If
                        ShowFR()
                    End If
                Else
                    ' With no rows, no tables and no stored layout, the only choice offered is to
                    ' run the search.
                    Dim MyYesNoMessageBox As New VDMYesNoMessageBox
                    MyYesNoMessageBox.LabelControl1.Text = StringsF.GetStringGC(386344)
                    MyYesNoMessageBox.YesNoType = StringsF.GetStringGC(380667)
                    Dim Result As DialogResult = MyYesNoMessageBox.ShowDialog()
                    If MyYesNoMessageBox.Response = StringsF.GetStringGC(9300) Then
                        FinishedReporting.UpdateData = True
                        VDMInitiateSearch()
                    End If
                    ' The navigation returns to the view item after either answer.
                    NavBarMain.SelectedItem = NavBarItemView
                End If
            End If
        End If
    End Sub

    Private Sub btnFinishedReporting_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFinishedReporting.ItemClick
        ' An open designer is only raised to the front, so its current report is not reloaded or
        ' refreshed.
        If FinishedReporting.Visible Then
            FinishedReporting.BringToFront()
        Else
            OpenFinishedReporting()
        End If
    End Sub

    Private Sub btnAutoScheduler_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAutoScheduler.ItemClick
        ' The file menu is fully enabled for the scheduler screen, except saving with data.
        iSaveAs.Visibility = BarItemVisibility.Always
        iSave.Visibility = BarItemVisibility.Always
        iSave.Enabled = True
        iOpen.Enabled = True
        iSaveAs.Enabled = True
        iSaveWithData.Enabled = False
        RecentToolStripMenuItem.Enabled = True

        DisableSaveMenu(StringsF.GetStringGC(326668))

        EnableDisableClick()

        ' The ribbon switches from data work to the calendar: the data bar is disabled, the
        ' calendar category is shown and the setup page is selected.
        DisableDataBar()
        lblSelectedPage.Text = StringsF.GetStringGC(36037)
        RbnPageCategoryCalendar.Visible = True
        NavFrameAS.SelectedPage = NavPaneASSetup
        l.SelectedPage = RbnPageCalendarOptions
        NavBarMain.SelectedItem = NavBarItemAutomation
        ' The Font(Font, FontStyle) constructor keeps the family and size but replaces the whole
        ' style with Bold, so other styles such as italic are dropped.
        nbiAutoScheduler.Appearance.Font = New Font(nbiAutoScheduler.Appearance.Font, FontStyle.Bold)
    End Sub
End Class
End Namespace
