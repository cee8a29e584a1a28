' Event handlers for the finished-report designer form, which all work on shared form state:
' _FileName, _PreviousFileName, BackupPerformed, _CancelOperation, FinishOpening and the
' designer's ReportState. Saving first drops subreport entries that no longer appear in the main
' report. It then either backs up and overwrites the known file or asks for a path, and writes the
' view as plain view JSON or finished-report JSON depending on the extension. Searching checks for
' unsaved changes first: it can save them, throw them away by rebuilding the report from the
' stored definition, or cancel, and then starts the search. Option Compare Text makes the = and
' Select Case string tests here case-insensitive.
Option Compare Text

Imports System.IO
Imports DevExpress.DataProcessing.InMemoryDataProcessor
Imports DevExpress.Data.Filtering
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraReports.UserDesigner
Imports DevExpress.Sparkline
Imports DevExpress.DataAccess.ObjectBinding
Imports System.Data.Common
Imports DevExpress.DataAccess.Sql
Imports DevExpress.XtraEditors
Imports DevExpress.DataAccess.Json
Imports DevExpress.Office.Drawing

Namespace VDM
Partial Public Class FinishedReporting
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region " FUNCTIONS "

#End Region

#Region " EVENTS "

#End Region

#Region " DECLARATIONS "

#End Region

#Region " TOOLBARS "

#End Region

#Region " TAB PAGES "

#End Region

#Region " TAB PAGES "

#End Region

#Region " FUNCTIONS "

#End Region

#Region " EVENTS "

#End Region

#Region " TAB PAGES "

#End Region

#Region " DECLARATIONS "
#End Region

#Region " TOOLBARS "

#End Region

#Region " TAB PAGES "

#End Region

#Region " SEARCH PROPERTIES "

#End Region

#Region " TAB PAGES "

#End Region

#Region " FUNCTIONS "

#End Region

#Region " EVENTS "

#End Region

#Region " FUNCTIONS "

#End Region

#Region " EVENTS "

#End Region

#Region " FUNCTIONS "

#End Region

#Region " EVENTS "

    Private Sub btnSave_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnSave.ItemClick
        Try
            ' Activates the first tab so that ActiveDesignPanel.Report below is the main report,
            ' not a subreport tab. If there are no documents, Documents(0) throws, and the Catch
            ' shows the message.
            CType(ReportDesigner1.XtraTabbedMdiManager, DevExpress.XtraBars.Docking2010.DocumentManager).View.ActivateDocument(
                CType(ReportDesigner1.XtraTabbedMdiManager, DevExpress.XtraBars.Docking2010.DocumentManager).View.Documents(0).Control)

            Dim CurrentView As ViewInfo = _MainView.ReturnView

            'Step 1: Examine main report for redundant subreports
            If CurrentView.SubReports.Count > 0 Then
                ' Walks backwards so RemoveAt never shifts an index not yet visited. With three
                ' entries, removing index 2 and then 1 still leaves index 0 to be checked.
                For i As Integer = CurrentView.SubReports.Count - 1 To 0 Step -1
                    ' Any entry for which SearchForSubreport, given the main report and that
                    ' entry's name, does not return True is dropped from the view's list.
                    If Not SearchForSubreport(ReportDesigner1.ActiveDesignPanel.Report, CurrentView.SubReports(i).Name, CurrentView) = True Then
                        CurrentView.SubReports.RemoveAt(i)
                    End If
                Next
            End If

            ' If a file name is already known, the file is backed up and overwritten without a
            ' dialog, and ViewsSaved is not incremented on this path.
            If _FileName <> "" Then
                BackupPerformed = True
                _PreviousFileName = _FileName
                VDMMain.CreateViewBackup(_FileName)
                ' Both sides are upper-cased. If the extension matches neither view type, no
                ' contents are written, but the connection update and title change below still
                ' run.
                If Path.GetExtension(_FileName).ToUpper = _MainView.GetViewExtention Then
                    VDMView.WriteViewContentsToJson(_MainView.View)
                    ' Only the in-memory view's Version is stamped with the running
                    ' ProductVersion, and this happens after the write call.
                    _MainView.View.Version = New Version(Application.ProductVersion)
                ElseIf Path.GetExtension(_FileName).ToUpper = _MainView.GetFRViewExtention Then
                    VDMView.WriteFinishedReportViewContentsToJson(_MainView.ReturnView, False)
                    _MainView.ReturnView.Version = New Version(Application.ProductVersion)
                End If
                UpdateConnections(_MainConnectionManager.ReturnConnection(_MainConnectionManager.SelectedConnection), False)
                VDMMain.Text = VDMMain.GetFormText(_FileName)
            Else
                ' With no file name, _FileName stays empty here and takes the dialog's path only
                ' when the user confirms.
                SaveFileDialog1.Filter = ViewSaveFilterString & _MainView.FRSaveFilterString
                SaveFileDialog1.InitialDirectory = _VDMOptions.DefaultViewDirectory
                _PreviousFileName = _FileName
                SaveFileDialog1.FileName = _FileName
                _FileName = SaveFileDialog1.FileName
                Dim SaveResult As Windows.Forms.DialogResult
                Dim NewFile As Boolean = False
                ' A view that already has a name decides the default extension and pre-fills the
                ' dialog. Finished-report views also get the alternate filter list.
                If CurrentView.ViewName <> "" Then
                    Select Case System.IO.Path.GetExtension(CurrentView.ViewName).ToUpper
                        Case _MainView.GetViewExtention
                            SaveFileDialog1.DefaultExt = _MainView.VDMExtension
                        Case _MainView.GetFRViewExtention
                            SaveFileDialog1.DefaultExt = _MainView.FRVDMSaveDefaultExt
                            SaveFileDialog1.Filter = ViewSaveFilterString & _MainView.FRSaveFilterStringNew & ViewSaveFilterString & _MainView.FRSaveFilterStringAlt

                    End Select
                    SaveFileDialog1.FileName = CurrentView.ViewName
                    _PreviousFileName = CurrentView.ViewName
                End If

                SaveResult = SaveFileDialog1.ShowDialog
                ' Cancel leaves _FileName empty, writes nothing and keeps the report's changed
                ' state.
                If SaveResult = Windows.Forms.DialogResult.Cancel Then
                    _CancelOperation = True
                    Exit Sub
                Else
                    _FileName = SaveFileDialog1.FileName
                    BackupPerformed = True
                    If Path.GetExtension(_FileName).ToUpper = _MainView.GetViewExtention Then
                        VDMView.WriteViewContentsToJson(_MainView.View)
                        _MainView.View.Version = New Version(Application.ProductVersion)
                    ElseIf Path.GetExtension(_FileName).ToUpper = _MainView.GetFRViewExtention Then
                        VDMView.WriteFinishedReportViewContentsToJson(_MainView.ReturnView, False)
                        _MainView.ReturnView.Version = New Version(Application.ProductVersion)
                    End If

                    ' The usage counter counts only saves made to a new file through the dialog.
                    _VDMUsed.ViewsSaved += 1
                    VDMMain.Text = VDMMain.GetFormText(_FileName)
                End If
            End If

            ' Re-activates the first tab because the lines that follow act on ActiveDesignPanel,
            ' and a subreport tab may have become active meanwhile.
            CType(ReportDesigner1.XtraTabbedMdiManager, DevExpress.XtraBars.Docking2010.DocumentManager).View.ActivateDocument(
                CType(ReportDesigner1.XtraTabbedMdiManager, DevExpress.XtraBars.Docking2010.DocumentManager).View.Documents(0).Control)

            'REFRESH REPORT PREVIEW
            UpdateReportPreviewTab()

            ' Reached only if every step above succeeded, because an exception skips to the
            ' Catch, which shows the error. Setting None clears the Changed state that
            ' btnSearchData checks before prompting.
            ReportDesigner1.ActiveDesignPanel.ReportState = DevExpress.XtraReports.UserDesigner.ReportState.None
            FinishOpening = False
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Set before the form is shown to make it close as soon as it appears; Shown resets the flag
    ''' first, so the close happens once.
    ''' </summary>
    Dim AbleToClose As Boolean


    Private Sub FinishedReporting_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If AbleToClose = True Then
            AbleToClose = False
            Me.Close()
        End If
    End Sub

    Private Sub btnRefreshWithTop100_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnRefreshWithTop100.ItemClick
        RefreshChart()

    End Sub

    Private Sub btnSearchData_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnSearchData.ItemClick
        ' The prompt appears only for the Changed state; unchanged reports go straight to the
        ' search in the Else branch.
        If ReportDesigner1.ActiveDesignPanel.ReportState = DevExpress.XtraReports.UserDesigner.ReportState.Changed Then
            Dim yn As New VDMYesNoCancel


            If _FileName = "" Then
                yn.LabelControl1.Text = "The changes to the report you are working on will be saved before searching. Do you want to continue?"
            Else
                yn.LabelControl1.Text = "The changes to the report: " & Path.GetFileName(_FileName) & " will be saved before searching. Do you want to continue?"
            End If


            yn.YesNoType = "REPORT"
            Dim MyCorrentView As ViewInfo
            MyCorrentView = _MainView.ReturnView
            Dim msg = yn.ShowDialog()
            ' Branches on the dialog's Response string rather than on its DialogResult; Option
            ' Compare Text makes the match case-insensitive.
            Select Case yn.Response
                Case "Yes"

                    ' The Yes path repeats btnSave's logic, but cancelling the save dialog does
                    ' not exit: it sets _CancelOperation and still updates connections and starts
                    ' the search, possibly with _FileName empty.
                    If _FileName <> "" Then
                        BackupPerformed = True
                        _PreviousFileName = _FileName
                        VDMMain.CreateViewBackup(_FileName)
                        If Path.GetExtension(_FileName).ToUpper = _MainView.GetViewExtention Then
                            VDMView.WriteViewContentsToJson(_MainView.View)
                            _MainView.View.Version = New Version(Application.ProductVersion)
                        ElseIf Path.GetExtension(_FileName).ToUpper = _MainView.GetFRViewExtention Then
                            VDMView.WriteFinishedReportViewContentsToJson(_MainView.ReturnView, False)
                            _MainView.ReturnView.Version = New Version(Application.ProductVersion)
                        End If
                        UpdateConnections(_MainConnectionManager.ReturnConnection(_MainConnectionManager.SelectedConnection), False)
                    Else
                        SaveFileDialog1.Filter = ViewSaveFilterString & _MainView.FRSaveFilterString
                        SaveFileDialog1.InitialDirectory = _VDMOptions.DefaultViewDirectory
                        _PreviousFileName = _FileName
                        SaveFileDialog1.FileName = _FileName
                        Dim SaveResult As Windows.Forms.DialogResult

                        _FileName = SaveFileDialog1.FileName
                        Dim NewFile As Boolean = False
                        If MyCorrentView.ViewName <> "" Then
                            Select Case System.IO.Path.GetExtension(MyCorrentView.ViewName).ToUpper
                                Case _MainView.GetViewExtention
                                    SaveFileDialog1.DefaultExt = _MainView.VDMExtension
                                Case _MainView.GetFRViewExtention
                                    SaveFileDialog1.DefaultExt = _MainView.FRVDMSaveDefaultExt
                                    SaveFileDialog1.Filter = ViewSaveFilterString & _MainView.FRSaveFilterStringNew & ViewSaveFilterString & _MainView.FRSaveFilterStringAlt

                            End Select
                            SaveFileDialog1.FileName = MyCorrentView.ViewName
                            _PreviousFileName = MyCorrentView.ViewName
                        End If

                        SaveResult = SaveFileDialog1.ShowDialog
                        If SaveResult = Windows.Forms.DialogResult.Cancel Then
                            _CancelOperation = True
                        Else
                            _FileName = SaveFileDialog1.FileName
                            BackupPerformed = True
                            If Path.GetExtension(_FileName).ToUpper = _MainView.GetViewExtention Then
                                VDMView.WriteViewContentsToJson(_MainView.View)
                                _MainView.View.Version = New Version(Application.ProductVersion)
                            ElseIf Path.GetExtension(_FileName).ToUpper = _MainView.GetFRViewExtention Then
                                VDMView.WriteFinishedReportViewContentsToJson(_MainView.ReturnView, False)
                                _MainView.ReturnView.Version = New Version(Application.ProductVersion)
                            End If

                            _VDMUsed.ViewsSaved += 1
                            VDMMain.Text = VDMMain.GetFormText(_FileName)


                        End If
                        UpdateConnections(_MainConnectionManager.ReturnConnection(_MainConnectionManager.SelectedConnection), False)
                    End If
                    FinishOpening = False
                    VDMMain.Text = VDMMain.GetFormText(_FileName)
                    ' DisplayFR is set before VDMInitiateSearch on every path that reaches the
                    ' search.
                    _MainView.ReturnView.DisplayFR = True
                    VDMMain.VDMInitiateSearch()

                Case "No"
                    ' The document count is read once before the loop. Each tab is activated so
                    ' that ActiveDesignPanel refers to it, and its state is reset to None so the
                    ' close treats it as unmodified.
                    Dim _NumDocuments As Integer = (CType(ReportDesigner1.XtraTabbedMdiManager, DevExpress.XtraBars.Docking2010.DocumentManager).View.Documents.Count)
                    For s As Integer = 0 To _NumDocuments - 1
                        CType(ReportDesigner1.XtraTabbedMdiManager, DevExpress.XtraBars.Docking2010.DocumentManager).View.ActivateDocument(
                            CType(ReportDesigner1.XtraTabbedMdiManager, DevExpress.XtraBars.Docking2010.DocumentManager).View.Documents(s).Control)

                        ReportDesigner1.ActiveDesignPanel.ReportState = DevExpress.XtraReports.UserDesigner.ReportState.None
                        ReportDesigner1.ActiveDesignPanel.CloseReport()


                    Next

                    ' After every report is closed, the tab collection is emptied so the rebuilt
                    ' report opens as the only document.
                    CType(ReportDesigner1.XtraTabbedMdiManager, DevExpress.XtraBars.Docking2010.DocumentManager).View.Documents.Clear()

                    ' Stores the currently chosen data table on the view before the report is
                    ' rebuilt from the saved FinishedReport definition.
                    MyCorrentView.FinishedReportDatatable = CStr(cmbDataTable.EditValue)

                    ' Discarding changes means re-reading the stored definition, refreshing its
                    ' data for this view, opening it and re-running the designer preparation, in
                    ' that order, before the search.
                    Dim NewReport As DevExpress.XtraReports.UI.XtraReport = _MainView.ReadFR(MyCorrentView.FinishedReport)
                    RefreshData(MyCorrentView, NewReport)


                    ReportDesigner1.OpenReport(NewReport)

                    PrepareDesignerForLoad()

                    _MainView.ReturnView.DisplayFR = True
                    VDMMain.VDMInitiateSearch()

                    Return
                ' Cancel leaves the report, its changed state and the file untouched and starts no
                ' search.
                Case "Cancel"

                    Return
            End Select


        Else
            _MainView.ReturnView.DisplayFR = True
            VDMMain.VDMInitiateSearch()
        End If
    End Sub

    Private Sub cmbDataTable_EditValueChanged(sender As Object, e As EventArgs) Handles cmbDataTable.EditValueChanged

        ' Any change of table selection re-runs the data refresh.
        RefreshData_Click()

    End Sub

    ''' <summary>
    ''' While True, document activation skips the field-list refresh and the TEMP check.
    ''' </summary>
    Dim InitialLoad As Boolean


    Private Sub ReportDesigner1_AnyDocumentActivated(sender As Object, e As DevExpress.XtraBars.Docking2010.Views.DocumentEventArgs) Handles ReportDesigner1.AnyDocumentActivated

        If InitialLoad = False Then
            Dim CurrentView As ViewInfo = _MainView.ReturnView

            Dim FieldList As FieldListDockPanel = CType(XrDesignDockManager1(DesignDockPanelType.FieldList), FieldListDockPanel)


            ' The sender is the MDI controller, so its ActiveDesignPanel is the tab just
            ' activated, and its designer host is what the field list binds to.
            Dim designPanel As XRDesignPanel = CType(sender, XRDesignMdiController).ActiveDesignPanel
            Dim designerHost As System.ComponentModel.Design.IDesignerHost = TryCast(designPanel.GetService(GetType(System.ComponentModel.Design.IDesignerHost)), System.ComponentModel.Design.IDesignerHost)
            If FieldList IsNot Nothing Then
                ' Without this the field list would keep showing the data sources of the
                ' previously active tab.
                FieldList.UpdateDataSource(designerHost)

            End If

            ' String.Contains is not affected by Option Compare Text, hence ToUpper; a report
            ' named "SalesTemp" becomes "SALESTEMP" and matches. Such reports lock the table combo
            ' and are marked Changed, so btnSearchData will ask before searching.
            If ReportDesigner1.ActiveDesignPanel.Report.DisplayName.ToUpper.Contains("TEMP") Then
                cmbDataTable.Enabled = False
                ReportDesigner1.ActiveDesignPanel.ReportState = DevExpress.XtraReports.UserDesigner.ReportState.Changed

            Else
                cmbDataTable.Enabled = True


            End If


        End If

    End Sub

#End Region

End Class
End Namespace
