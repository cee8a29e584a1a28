' Handles leaving or refreshing the report open in the finished-report designer. When the active
' design panel holds changed work, the user is asked Yes/No/Cancel. Yes saves to the known file or
' through a save dialog, No discards the edits, and Cancel leaves everything as it is. After Yes
' or No, or when nothing changed, every designer tab is closed and the report is rebuilt from
' ReportInfo.ReturnView's FinishedReport, bound to the data table chosen in cmbDataTable, and
' reopened. Both routines share form state such as CurrentView, CurrentViewOverwrite,
' SaveFileAsOpen, SaveFileCancel and UnsavedChanges, and Option Compare Text makes every string
' comparison here case-insensitive.
Option Compare Text
#Region "Imports"
Imports VDM.VDMLogging

Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraReports.Parameters
Imports DevExpress.Data.Filtering
Imports DevExpress.XtraReports.UserDesigner
Imports DevExpress.XtraReports.Design
Imports DevExpress.Utils.Menu
Imports DevExpress.DXperience.Demos
Imports System.CodeDom.Compiler
#End Region
Namespace VDM
Partial Public Class FinishedReporting
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' When True, SaveFRView and Save return at once without prompting, closing tabs or reloading;
    ''' the code shown only reads it.
    ''' </summary>
    Private UnloadForm As Boolean

    ''' <summary>
    ''' Same save-then-reload flow as Save, except that the reloaded report goes through
    ''' RefreshDataPreview, the save-as dialog offers only the Finished Report filter, and no
    ''' sub-report refresh follows.
    ''' </summary>
    Private Sub SaveFRView()
        If Not UnloadForm Then
            ' Only a changed report triggers the prompt; an unchanged one falls to the Else branch
            ' and is reloaded directly.
            If ReportDesigner1.ActiveDesignPanel.ReportState = ReportState.Changed Then
                Dim Verify As New VDMYesNoCancel
                Dim Results As DialogResult
                ' With no file yet the prompt names no view; otherwise only the file name is
                ' shown, so a CurrentView ending in Sales.fr asks "Save changes to view
                ' 'Sales.fr'?".
                If CurrentView = "" Then
                    Verify.LabelControl1.Text = "Unsaved Changes... Save changes to view? "
                Else
                    Verify.LabelControl1.Text = "Unsaved Changes... Save changes to view '" & System.IO.Path.GetFileName(CurrentView) & "'? "
                End If

                Verify.YesNoType = "SaveChanges"
                Results = Verify.ShowDialog
                ' Response, not the DialogResult from ShowDialog, decides the branch, and under
                ' Option Compare Text a lowercase "yes" would match as well.
                Select Case Verify.Response
                    Case "YES"

                        ' A known file path is overwritten in place after a backup is taken, so no
                        ' dialog is shown.
                        If CurrentView <> "" Then
                            SaveFileAsOpen = True
                            CurrentViewOverwrite = CurrentView
                            VDMMain.CreateViewBackup(CurrentView)
                            ' The extension decides which object is protected and version-stamped:
                            ' Sales.fr becomes .FR and protects ReportInfo.View, while a .view
                            ' file protects ReportInfo.ReturnView; any other extension skips both
                            ' but still writes the connection.
                            Select Case System.IO.Path.GetExtension(CurrentView).ToUpper
                                Case ".FR"
                                    UserDefinedReports.ProtectFRREPORT(ReportInfo.View)
                                    ReportInfo.View.Version = New System.Version(Application.ProductVersion)
                                Case ".VIEW"
                                    UserDefinedReports.ProtectREPORT(ReportInfo.ReturnView, False)
                                    ReportInfo.ReturnView.Version = New System.Version(Application.ProductVersion)
                            End Select

                            ' The selected SQL connection is written after the protect step, as in
                            ' the save-as branch below.
                            WriteConnection(SqlConnections.ReturnConnection(SqlConnections.SelectedConnection), False)
                        Else
                            SaveFileDialog1.Filter = VdmFilterString & "Finished Report Files(*.FR)|*.FR"
                            SaveFileDialog1.InitialDirectory = Toolbox.DefaultViewDirectory
                            CurrentViewOverwrite = CurrentView
                            SaveFileDialog1.FileName = CurrentView
                            ' Cancelling here exits before UnsavedChanges is cleared or any tab is
                            ' closed, leaving the designer as it was with SaveFileCancel set.
                            If SaveFileDialog1.ShowDialog() = DialogResult.Cancel Then
                                SaveFileCancel = True
                                Exit Sub
                            End If
                            CurrentView = SaveFileDialog1.FileName
                            SaveFileAsOpen = True
                            Select Case System.IO.Path.GetExtension(CurrentView).ToUpper
                                Case ".FR"
                                    UserDefinedReports.ProtectFRREPORT(ReportInfo.View)
                                    ReportInfo.View.Version = New System.Version(Application.ProductVersion)
                                Case ".VIEW"
                                    UserDefinedReports.ProtectREPORT(ReportInfo.ReturnView, False)
                                    ReportInfo.ReturnView.Version = New System.Version(Application.ProductVersion)
                            End Select
                            ' Only a save through the dialog counts toward ViewsSaved; overwriting
                            ' the known file does not.
                            VDMUsage.ViewsSaved += 1
                            WriteConnection(SqlConnections.ReturnConnection(SqlConnections.SelectedConnection), False)
                        End If

                        UnsavedChanges = False
                        VDMMain.Text = VDMMain.GetFormText(CurrentView)
                        ' Each document is activated in turn because ActiveDesignPanel refers to
                        ' the active tab. Its state is set to None before CloseReport, marking the
                        ' report unchanged, since the choice above has already saved or discarded
                        ' it.
                        For x = 0 To ReportDesigner1.XtraTabbedMdiManager.View.Documents.Count - 1
                            ReportDesigner1.XtraTabbedMdiManager.View.ActivateDocument(Me.ReportDesigner1.XtraTabbedMdiManager.View.Documents(x).Control)
                            ReportDesigner1.ActiveDesignPanel.ReportState = ReportState.None
                            ReportDesigner1.ActiveDesignPanel.CloseReport()
                        Next
                        ' Empties the tab list once every report is closed, so no closed documents
                        ' remain when the rebuilt report is opened.
                        ReportDesigner1.XtraTabbedMdiManager.View.Documents.Clear()
                        Dim View As ViewInfo
                        View = ReportInfo.ReturnView
                        ' The data table selected in cmbDataTable is copied onto the view before
                        ' the view is handed to RefreshDataPreview with the rebuilt report.
                        View.FinishedReportDatatable = CStr(cmbDataTable.EditValue)
                        Dim RPT As XtraReport = ReportInfo.ReadFR(View.FinishedReport)
                        RefreshDataPreview(View, RPT)
                        ReportDesigner1.OpenReport(RPT)
                    ' No skips saving and any file dialog but still rebuilds the report from
                    ' ReportInfo.ReturnView, which drops the designer's edits.
                    Case "NO"

                        For x = 0 To ReportDesigner1.XtraTabbedMdiManager.View.Documents.Count - 1
                            ReportDesigner1.XtraTabbedMdiManager.View.ActivateDocument(Me.ReportDesigner1.XtraTabbedMdiManager.View.Documents(x).Control)
                            ReportDesigner1.ActiveDesignPanel.ReportState = ReportState.None
                            ReportDesigner1.ActiveDesignPanel.CloseReport()
                        Next
                        ReportDesigner1.XtraTabbedMdiManager.View.Documents.Clear()
                        Dim View As ViewInfo
                        View = ReportInfo.ReturnView
                        View.FinishedReportDatatable = CStr(cmbDataTable.EditValue)
                        Dim RPT As XtraReport = ReportInfo.ReadFR(View.FinishedReport)
                        RefreshDataPreview(View, RPT)
                        ReportDesigner1.OpenReport(RPT)

                    ' Cancel does nothing: the changed report stays open with its edits intact.
                    Case "CANCEL"

                End Select
            Else

                ' Nothing changed, so the report is rebuilt and reopened without any prompt.
                For x = 0 To ReportDesigner1.XtraTabbedMdiManager.View.Documents.Count - 1
                    ReportDesigner1.XtraTabbedMdiManager.View.ActivateDocument(Me.ReportDesigner1.XtraTabbedMdiManager.View.Documents(x).Control)
                    ReportDesigner1.ActiveDesignPanel.ReportState = ReportState.None
                    ReportDesigner1.ActiveDesignPanel.CloseReport()
                Next
                ReportDesigner1.XtraTabbedMdiManager.View.Documents.Clear()
                Dim View As ViewInfo
                View = ReportInfo.ReturnView
                View.FinishedReportDatatable = CStr(cmbDataTable.EditValue)
                Dim RPT As XtraReport = ReportInfo.ReadFR(View.FinishedReport)
                RefreshDataPreview(View, RPT)
                ReportDesigner1.OpenReport(RPT)
            End If

        End If
    End Sub
    ''' <summary>
    ''' Variant used by the refresh button. It captures ReportInfo.ReturnView once as NodeView, uses
    ''' it to prefill the save-as dialog, reloads through RefreshData and ends by running
    ''' CMBSubReport_SelectedIndexChanged.
    ''' </summary>
    Private Sub Save()
        Dim NodeView As ViewInfo = ReportInfo.ReturnView
        If Not UnloadForm Then
            If ReportDesigner1.ActiveDesignPanel.ReportState = ReportState.Changed Then
                Dim Verify As New VDMYesNoCancel
                Dim Results As DialogResult

                If CurrentView = "" Then
                    Verify.LabelControl1.Text = "Unsaved Changes... Save changes to view? "
                Else
                    Verify.LabelControl1.Text = "Unsaved Changes... Save changes to view '" & System.IO.Path.GetFileName(CurrentView) & "'? "
                End If

                Verify.YesNoType = "SaveChanges"
                Results = Verify.ShowDialog
                Select Case Verify.Response
                    Case "YES"
                        Dim SaveResults As DialogResult
                        If CurrentView <> "" Then
                            SaveFileAsOpen = True
                            CurrentViewOverwrite = CurrentView
                            VDMMain.CreateViewBackup(CurrentView)
                            Select Case System.IO.Path.GetExtension(CurrentView).ToUpper
                                Case ".FR"
                                    UserDefinedReports.ProtectFRREPORT(ReportInfo.View)
                                    ReportInfo.View.Version = New System.Version(Application.ProductVersion)
                                Case ".VIEW"
                                    UserDefinedReports.ProtectREPORT(ReportInfo.ReturnView, False)
                                    ReportInfo.ReturnView.Version = New System.Version(Application.ProductVersion)
                            End Select

                            WriteConnection(SqlConnections.ReturnConnection(SqlConnections.SelectedConnection), False)
                        Else
                            SaveFileDialog1.Filter = VdmFilterString & "Finished Report Files(*.FR)|*.FR"
                            SaveFileDialog1.InitialDirectory = Toolbox.DefaultViewDirectory
                            CurrentViewOverwrite = CurrentView
                            SaveFileDialog1.FileName = CurrentView

                            Dim SaveFileAs As Boolean = False
                            ' A view that already has a name sets the dialog's file name and
                            ' CurrentViewOverwrite from it, and for .FR or .VIEW names also the
                            ' default extension, replacing the CurrentView values set just above;
                            ' an empty name leaves those values in place.
                            If NodeView.ViewName <> "" Then

                                Select Case System.IO.Path.GetExtension(NodeView.ViewName).ToUpper
                                    Case ".FR"
                                        SaveFileDialog1.DefaultExt = ".FR"
                                    Case ".VIEW"
                                        SaveFileDialog1.DefaultExt = ".VIEW"
                                        ' A .VIEW name gets a two-entry filter, View Files then
                                        ' Finished Report Files, with .VIEW as the default
                                        ' extension; a .FR name keeps the single Finished Report
                                        ' filter.
                                        SaveFileDialog1.Filter = VdmFilterString & "View Files(*.VIEW)|*.VIEW" & VdmFilterString & "Finished Report Files(*.FR)|*.FR"

                                End Select

                                SaveFileDialog1.FileName = NodeView.ViewName
                                CurrentViewOverwrite = NodeView.ViewName
                            End If
                            SaveResults = SaveFileDialog1.ShowDialog()
                            ' On Cancel, CurrentView keeps its old value, SaveFileCancel records
                            ' the choice and every tab is left open and untouched.
                            If SaveResults = DialogResult.Cancel Then
                                SaveFileCancel = True
                                Exit Sub
                            Else
                                CurrentView = SaveFileDialog1.FileName
                                SaveFileAsOpen = True
                                Select Case System.IO.Path.GetExtension(CurrentView).ToUpper
                                    Case ".FR"
                                        UserDefinedReports.ProtectFRREPORT(ReportInfo.View)
                                        ReportInfo.View.Version = New System.Version(Application.ProductVersion)
                                    Case ".VIEW"
                                        UserDefinedReports.ProtectREPORT(ReportInfo.ReturnView, False)
                                        ReportInfo.ReturnView.Version = New System.Version(Application.ProductVersion)
                                End Select
                                VDMUsage.ViewsSaved += 1
                                VDMMain.Text = VDMMain.GetFormText(CurrentView)

                            End If
                            ' Reached only after the dialog is confirmed, because Cancel exits
                            ' above.
                            WriteConnection(SqlConnections.ReturnConnection(SqlConnections.SelectedConnection), False)
                        End If

                        UnsavedChanges = False
                        VDMMain.Text = VDMMain.GetFormText(CurrentView)

                        For x = 0 To ReportDesigner1.XtraTabbedMdiManager.View.Documents.Count - 1
                            ReportDesigner1.XtraTabbedMdiManager.View.ActivateDocument(Me.ReportDesigner1.XtraTabbedMdiManager.View.Documents(x).Control)
                            ReportDesigner1.ActiveDesignPanel.ReportState = ReportState.None
                            ReportDesigner1.ActiveDesignPanel.CloseReport()
                        Next
                        ReportDesigner1.XtraTabbedMdiManager.View.Documents.Clear()
                        NodeView.FinishedReportDatatable = CStr(cmbDataTable.EditValue)
                        Dim RPT As XtraReport = ReportInfo.ReadFR(NodeView.FinishedReport)
                        ' The view is refreshed against the rebuilt report before it is opened,
                        ' then CMBSubReport_SelectedIndexChanged is rerun against the newly opened
                        ' report.
                        RefreshData(NodeView, RPT)
                        ReportDesigner1.OpenReport(RPT)
                        CMBSubReport_SelectedIndexChanged()

                    Case "NO"

                        For x = 0 To ReportDesigner1.XtraTabbedMdiManager.View.Documents.Count - 1
                            ReportDesigner1.XtraTabbedMdiManager.View.ActivateDocument(Me.ReportDesigner1.XtraTabbedMdiManager.View.Documents(x).Control)
                            ReportDesigner1.ActiveDesignPanel.ReportState = ReportState.None
                            ReportDesigner1.ActiveDesignPanel.CloseReport()
                        Next
                        ReportDesigner1.XtraTabbedMdiManager.View.Documents.Clear()
                        NodeView.FinishedReportDatatable = CStr(cmbDataTable.EditValue)
                        Dim RPT As XtraReport = ReportInfo.ReadFR(NodeView.FinishedReport)
                        RefreshData(NodeView, RPT)
                        ReportDesigner1.OpenReport(RPT)
                        CMBSubReport_SelectedIndexChanged()
                    Case "CANCEL"

                End Select
            Else


                For x = 0 To ReportDesigner1.XtraTabbedMdiManager.View.Documents.Count - 1
                    ReportDesigner1.XtraTabbedMdiManager.View.ActivateDocument(Me.ReportDesigner1.XtraTabbedMdiManager.View.Documents(x).Control)
                    ReportDesigner1.ActiveDesignPanel.ReportState = ReportState.None
                    ReportDesigner1.ActiveDesignPanel.CloseReport()
                Next
                ReportDesigner1.XtraTabbedMdiManager.View.Documents.Clear()
                NodeView.FinishedReportDatatable = CStr(cmbDataTable.EditValue)
                Dim RPT As XtraReport = ReportInfo.ReadFR(NodeView.FinishedReport)
                RefreshData(NodeView, RPT)
                ReportDesigner1.OpenReport(RPT)
                CMBSubReport_SelectedIndexChanged()
            End If

        End If
    End Sub
    ''' <summary>
    ''' The refresh button goes through Save, so pending designer edits are offered for saving
    ''' before the report is rebuilt with the current data table.
    ''' </summary>
    Private Sub btnRefreshData_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnRefreshData.ItemClick
      Save()
    End Sub
    ''' <summary>
    ''' Linear search of SubReportLinks for the first link whose Report equals cREPORTNAME, compared
    ''' case-insensitively under Option Compare Text. It returns that link's SubReport, or an empty
    ''' string when the list is empty or nothing matches. For links (A, SubA) and (B, SubB), passing
    ''' "b" returns SubB.
    ''' </summary>
    Private Function IsSubReport(cSource As ViewInfo, cREPORTNAME As String) As String

        For x = 0 To cSource.SubReportLinks.Count - 1
            If cSource.SubReportLinks(x).Report = cREPORTNAME Then
                Return cSource.SubReportLinks(x).SubReport
            End If
        Next
        Return ""


    End Function

End Class
End Namespace
