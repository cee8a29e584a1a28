' Refreshes the report designer by closing every open report tab and reopening the current view's
' finished report with its data re-bound, first offering to save unsaved designer changes. The
' refresh button calls UpdateFR, which may save the view as a .vdm or .vdmv file through
' CustomView and then always follows the same order: close the tabs, record the chosen data table,
' rebuild the report with RunInfo.ReadFR, then RefreshData, OpenReport and SetDefaults. SRLinkName
' maps a report name to its linked sub-report name. Option Compare Text makes every string = and
' <> comparison here case-insensitive.
Option Compare Text

Imports System.IO
Imports DevExpress.XtraBars
Imports DevExpress.XtraReports.UserDesigner
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraCharts
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraTreeList

Partial Public Class FinishedReporting
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IFinishedReportDesignerBridgitHost
    Implements IFinishedReportDesignerAsyncContextHost

    ''' <summary>
    ''' Does nothing while FinishedReportFormLoading is True. Cancel on the prompt returns with the
    ''' designer untouched. Yes saves and then reloads, No reloads without saving, and an unchanged
    ''' report reloads without any prompt.
    ''' </summary>
    Private Sub UpdateFR()
        ' The report to reload comes from RunInfo.ReturnView. The .vdm save branches, however,
        ' save RunInfo.View, so the saved object and the reloaded one can differ.
        Dim CurrentReportView As ViewInfo = RunInfo.ReturnView
        If FinishedReportFormLoading = False Then
            If ReportDesigner1.ActiveDesignPanel.ReportState = ReportState.Changed Then
                Dim Choice As DialogResult = ShowSaveChangesPrompt()
                Select Case Choice
                    Case System.Windows.Forms.DialogResult.Cancel
                        Exit Sub
                    Case System.Windows.Forms.DialogResult.Yes
                        ' An existing file name is saved in place after CreateViewBackup runs. The
                        ' extension picks the saver and the object it saves. Any extension other
                        ' than .vdm or .vdmv saves nothing, but the reload still runs.
                        If CQVFileName <> "" Then
                            SaveFinishedReport = True
                            LastCQVFileName = CQVFileName
                            VDMMain.CreateViewBackup(CQVFileName)
                            If Path.GetExtension(CQVFileName).ToUpper = ".VDM" Then
                                CustomView.SaveCustomQuery(RunInfo.View, False)
                                RunInfo.View.Version = New Version(AppVersion.ToString)
                            ElseIf Path.GetExtension(CQVFileName).ToUpper = ".VDMV" Then
                                CustomView.SaveVoVQuery(RunInfo.ReturnView, False, False)
                                RunInfo.ReturnView.Version = New Version(AppVersion.ToString)
                            End If
                            SetConnectionStatusAndInfo(AppConnections.ReturnConnection(AppConnections.SelectedConnection), False)
                        Else
                            ' With no file name, the dialog offers both extensions by default. If
                            ' the view name ends in .vdmv, the filter splits into separate VoV and
                            ' View entries with VoVs listed first. For example, ViewName
                            ' "Sales.vdmv" sets DefaultExt to ".vdmv" and FileName to
                            ' "Sales.vdmv".
                            SaveFileDialog1.Filter = ApplicationName & "Queries (*.vdm; *.vdmv)|*.vdm; *.vdmv"
                            SaveFileDialog1.InitialDirectory = VDMSettings.DefaultViewDirectory
                            LastCQVFileName = CQVFileName
                            SaveFileDialog1.FileName = CQVFileName
                            If CurrentReportView.ViewName <> "" Then
                                Select Case Path.GetExtension(CurrentReportView.ViewName).ToUpper
                                    Case ".VDM"
                                        SaveFileDialog1.DefaultExt = ".vdm"
                                    Case ".VDMV"
                                        SaveFileDialog1.DefaultExt = ".vdmv"
                                        SaveFileDialog1.Filter = ApplicationName & " VoVs (*.vdmv)|*.vdmv|" & ApplicationName & " Views (*.vdm)|*.vdm"
                                End Select
                                SaveFileDialog1.FileName = CurrentReportView.ViewName
                                LastCQVFileName = CurrentReportView.ViewName
                            End If
                            ' Cancelling this dialog sets SaveFileDialogCanceled and leaves every
                            ' tab open and untouched.
                            If SaveFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.Cancel Then
                                SaveFileDialogCanceled = True
                                Exit Sub
                            Else
                                ' The chosen path becomes CQVFileName, so later saves skip the
                                ' dialog. Usage.ViewsSaved is counted only on this path, not for
                                ' in-place saves.
                                CQVFileName = SaveFileDialog1.FileName
                                SaveFinishedReport = True
                                If Path.GetExtension(CQVFileName).ToUpper = ".VDM" Then
                                    CustomView.SaveCustomQuery(RunInfo.View, False)
                                    RunInfo.View.Version = New Version(AppVersion.ToString)
                                ElseIf Path.GetExtension(CQVFileName).ToUpper = ".VDMV" Then
                                    CustomView.SaveVoVQuery(RunInfo.ReturnView, False, False)
                                    RunInfo.ReturnView.Version = New Version(AppVersion.ToString)
                                End If
                                Usage.ViewsSaved += 1
                                VDMMain.Text = VDMMain.GetFormText(CQVFileName)
                            End If
                            SetConnectionStatusAndInfo(AppConnections.ReturnConnection(AppConnections.SelectedConnection), False)
                        End If
                        ' Clears the change flag and retitles the main form with the file name,
                        ' which may be the newly chosen one.
                        ViewChangesMade = False
                        VDMMain.Text = VDMMain.GetFormText(CQVFileName)
                        ' ReportState and CloseReport act only on the active panel, so each tab is
                        ' activated first. Setting ReportState to None before closing stops the
                        ' designer treating the report as changed while it closes.
                        For i = 0 To ReportDesigner1.XtraTabbedMdiManager.View.Documents.Count - 1
                            ReportDesigner1.XtraTabbedMdiManager.View.ActivateDocument(ReportDesigner1.XtraTabbedMdiManager.View.Documents(i).Control)
                            ReportDesigner1.ActiveDesignPanel.ReportState = ReportState.None
                            ReportDesigner1.ActiveDesignPanel.CloseReport()
                        Next
                        ' Clearing the documents leaves the designer empty, so OpenReport below
                        ' starts with a single tab.
                        ReportDesigner1.XtraTabbedMdiManager.View.Documents.Clear()
                        ' The data table selected in cmbDataTable is stored on the view before the
                        ' view is passed to RefreshData.
                        CurrentReportView.FinishedReportDatatable = CStr(cmbDataTable.EditValue)
                        ' RunInfo.ReadFR builds an XtraReport from the view's FinishedReport
                        ' value. RefreshData then binds data to that report before OpenReport
                        ' shows it.
                        Dim CurrentReport As XtraReport = RunInfo.ReadFR(CurrentReportView.FinishedReport)
                        RefreshData(CurrentReportView, CurrentReport)
                        ReportDesigner1.OpenReport(CurrentReport)
                        SetDefaults()
                    Case System.Windows.Forms.DialogResult.No
                        ' Choosing No discards the pending changes. The same close-and-reload
                        ' sequence runs without saving, and the change flag and form title are
                        ' left as they were.
                        For i = 0 To ReportDesigner1.XtraTabbedMdiManager.View.Documents.Count - 1
                            ReportDesigner1.XtraTabbedMdiManager.View.ActivateDocument(ReportDesigner1.XtraTabbedMdiManager.View.Documents(i).Control)
                            ReportDesigner1.ActiveDesignPanel.ReportState = ReportState.None
                            ReportDesigner1.ActiveDesignPanel.CloseReport()
                        Next
                        ReportDesigner1.XtraTabbedMdiManager.View.Documents.Clear()
                        CurrentReportView.FinishedReportDatatable = CStr(cmbDataTable.EditValue)
                        Dim CurrentReport As XtraReport = RunInfo.ReadFR(CurrentReportView.FinishedReport)
                        RefreshData(CurrentReportView, CurrentReport)
                        ReportDesigner1.OpenReport(CurrentReport)
                        SetDefaults()
                End Select
            Else
                ' The report is unchanged, so nothing can be lost and the reload runs without a
                ' prompt.
                For i = 0 To ReportDesigner1.XtraTabbedMdiManager.View.Documents.Count - 1
                    ReportDesigner1.XtraTabbedMdiManager.View.ActivateDocument(ReportDesigner1.XtraTabbedMdiManager.View.Documents(i).Control)
                    ReportDesigner1.ActiveDesignPanel.ReportState = ReportState.None
                    ReportDesigner1.ActiveDesignPanel.CloseReport()
                Next
                ReportDesigner1.XtraTabbedMdiManager.View.Documents.Clear()
                CurrentReportView.FinishedReportDatatable = CStr(cmbDataTable.EditValue)
                Dim CurrentReport As XtraReport = RunInfo.ReadFR(CurrentReportView.FinishedReport)
                RefreshData(CurrentReportView, CurrentReport)
                ReportDesigner1.OpenReport(CurrentReport)
                SetDefaults()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles the refresh button. UpdateFR itself decides whether to prompt, save or skip the
    ''' refresh while the form is loading.
    ''' </summary>
    Private Sub BtnRefreshData_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnRefreshData.ItemClick
        UpdateFR()
    End Sub

    ''' <summary>
    ''' Scans SubReportLinks in order and returns the SubReport of the first link whose Report
    ''' matches SRName. The match ignores case because of Option Compare Text. It returns "" when
    ''' the list is empty or nothing matches. For example, links [("Main","Detail")] with SRName
    ''' "main" return "Detail".
    ''' </summary>
    Private Function SRLinkName(ByVal CurrentReport As ViewInfo, ByVal SRName As String) As String
        For i = 0 To CurrentReport.SubReportLinks.Count - 1
            If CurrentReport.SubReportLinks(i).Report = SRName Then
                Return CurrentReport.SubReportLinks(i).SubReport
            End If
        Next
        Return ""
    End Function

End Class
