' Saves and reloads a finished report in an end-user report designer form and responds to the
' designer's events. The Save button and the Yes answer of the search prompt follow the same
' order: PrepareFinishedReportSave prunes sub-report entries, the file is written as .vdm or .vdmv
' according to its extension, and CompleteFinishedReportSave runs only when one of those writes
' happened. File names, the RunInfo views and the change flags live in GlobalVars and are shared
' with the rest of the application. Designer events keep the field list, the data table selector
' and each panel's DataSet in step, and a nested menu service trims one context menu and adds
' show-grid and hide-grid commands. Option Compare Text makes every =, <> and Select Case string
' comparison in this file case-insensitive.
Option Compare Text

Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.IO
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Docking2010.Views
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraReports.Design
Imports DevExpress.XtraReports.UserDesigner

Partial Public Class FinishedReporting
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Implements IFinishedReportDesignerBridgitHost
    Implements IFinishedReportDesignerAsyncContextHost

#Region "Private types"

    ''' <summary>
    ''' Groups one designer result: the report, its snapshot, the apply result, the contract, the
    ''' serialized layout bytes and an operation count.
    ''' </summary>
    Private Class FinishedDesignerCandidate
        Public Property Report As XtraReport
        Public Property Snapshot As FinishedReportDesignerSnapshot
        Public Property Result As FinishedReportDesignerApplyResult
        Public Property Contract As FinishedReportDesignerAssistantContract
        Public Property DesignLayout As Byte()
        Public Property OperationCount As Integer
    End Class

    ''' <summary>
    ''' Holds what is needed to put the designer back to an earlier point (layout bytes, bindings,
    ''' view, prior report state, requirements and brief), along with the report and content
    ''' revision that point is expected to match.
    ''' </summary>
    Private Class FinishedDesignerUndoSnapshot
        Public Property Layout As Byte()
        Public Property Bindings As FinishedReportDesignerBoundData
        Public Property ExpectedReport As XtraReport
        Public Property View As ViewInfo
        Public Property PriorState As ReportState
        Public Property ExpectedContentRevision As String
        Public Property PriorRequirements As List(Of String)
        Public Property PriorBrief As String
    End Class

#End Region

    ''' <summary>
    ''' Read in FinishedReporting_Shown: when True, the form closes as soon as it is first shown.
    ''' </summary>
    Private HideForm As Boolean

    ''' <summary>
    ''' Indexed by DesignDockPanelType in ReportDesigner1_AnyDocumentActivated to reach the field
    ''' list panel.
    ''' </summary>
    Friend WithEvents XrDesignDockManager1 As DevExpress.XtraReports.UserDesigner.XRDesignDockManager

#Region "IFinishedReportDesignerBridgitHost implementation"

    Private Sub PrepareFinishedReportSave(ByVal CurrentReport As ViewInfo) Implements IFinishedReportDesignerBridgitHost.PrepareFinishedReportSave
        ' Documents(0) is treated as the main report, so activating it makes
        ' ActiveDesignPanel.Report the report that SRExists checks each sub-report name against.
        ReportDesigner1.XtraTabbedMdiManager.View.ActivateDocument(ReportDesigner1.XtraTabbedMdiManager.View.Documents(0).Control)
        If CurrentReport.SubReports.Count > 0 Then
            ' Walks backwards so that RemoveAt shifts only entries already visited. With three
            ' entries where index 1 is missing, i=2 is kept, i=1 is removed and i=0 is still
            ' checked at its original position.
            For i = CurrentReport.SubReports.Count - 1 To 0 Step -1
                If SRExists(ReportDesigner1.ActiveDesignPanel.Report, CurrentReport.SubReports.Item(i).Name, CurrentReport) Then
                Else
                    CurrentReport.SubReports.RemoveAt(i)
                End If
            Next
        End If
    End Sub

    Private Sub CompleteFinishedReportSave() Implements IFinishedReportDesignerBridgitHost.CompleteFinishedReportSave
        ' The first tab is made active again before UpdateSubReports. Clearing ReportState and
        ' ViewChangesMade afterwards marks the saved content as unchanged.
        ReportDesigner1.XtraTabbedMdiManager.View.ActivateDocument(ReportDesigner1.XtraTabbedMdiManager.View.Documents(0).Control)
        UpdateSubReports()
        ReportDesigner1.ActiveDesignPanel.ReportState = ReportState.None
        GlobalVars.ViewChangesMade = False
    End Sub

#End Region

    Private Sub BtnSave_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnSave.ItemClick

        ' Any exception from preparing or writing is shown in a message box that uses this form's
        ' title as its caption, and the save then stops where it failed.
        Try
            ReportDesigner1.XtraTabbedMdiManager.View.ActivateDocument(ReportDesigner1.XtraTabbedMdiManager.View.Documents(0).Control)
            Dim CurrentReport As ViewInfo = GlobalVars.RunInfo.ReturnView
            PrepareFinishedReportSave(CurrentReport)
            Dim SaveCompleted As Boolean = False

            ' With a current file name, the file is overwritten in place with no dialog, after a
            ' backup of the existing file has been made.
            If GlobalVars.CQVFileName <> "" Then

                GlobalVars.SaveFinishedReport = True

                GlobalVars.LastCQVFileName = GlobalVars.CQVFileName

                VDMMain.CreateViewBackup(GlobalVars.CQVFileName)

                ' Only .vdm and .vdmv are written. Any other extension saves nothing, and
                ' CompleteFinishedReportSave is then skipped below.
                If Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDM" Then
                    ' A .vdm file is written from RunInfo.View, and a .vdmv file is written from
                    ' RunInfo.ReturnView.
                    CustomView.SaveCustomQuery(GlobalVars.RunInfo.View, False)
                    GlobalVars.RunInfo.View.Version = New Version(GlobalVars.AppVersion.ToString)
                    SaveCompleted = True
                ElseIf Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDMV" Then
                    CustomView.SaveVoVQuery(GlobalVars.RunInfo.ReturnView, False, False)
                    GlobalVars.RunInfo.ReturnView.Version = New Version(GlobalVars.AppVersion.ToString)
                    SaveCompleted = True
                End If

                GlobalVars.SetConnectionStatusAndInfo(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), False)

                VDMMain.Text = VDMMain.GetFormText(GlobalVars.CQVFileName)

            Else

                SaveFileDialog1.Filter = GlobalVars.ApplicationName & "Queries (*.vdm; *.vdmv)|*.vdm; *.vdmv"
                SaveFileDialog1.InitialDirectory = GlobalVars.VDMSettings.DefaultViewDirectory

                ' The previous file name is kept in LastCQVFileName before the dialog can change
                ' the current one.
                GlobalVars.LastCQVFileName = GlobalVars.CQVFileName

                SaveFileDialog1.FileName = GlobalVars.CQVFileName

                GlobalVars.CQVFileName = SaveFileDialog1.FileName

                ' When the view already has a name, that name and its extension set the dialog's
                ' default file name and extension. For .vdmv, the VoV filter is placed first so it
                ' is the default filter choice.
                If CurrentReport.ViewName <> "" Then

                    Select Case Path.GetExtension(CurrentReport.ViewName).ToUpper()
                        Case ".VDM"
                            SaveFileDialog1.DefaultExt = ".vdm"
                        Case ".VDMV"
                            SaveFileDialog1.DefaultExt = ".vdmv"
                            SaveFileDialog1.Filter = GlobalVars.ApplicationName & " VoVs (*.vdmv)|*.vdmv|" & GlobalVars.ApplicationName & " Views (*.vdm)|*.vdm"
                    End Select

                    SaveFileDialog1.FileName = CurrentReport.ViewName
                    GlobalVars.LastCQVFileName = CurrentReport.ViewName
                End If

                ' A cancelled dialog sets only the flag. CompleteFinishedReportSave below is
                ' then skipped and the change state is kept.
                If SaveFileDialog1.ShowDialog() = DialogResult.Cancel Then
                    GlobalVars.SaveFileDialogCanceled = True
                Else

                    ' The chosen name becomes current only after the user confirms the dialog.
                    GlobalVars.CQVFileName = SaveFileDialog1.FileName

                    GlobalVars.SaveFinishedReport = True

                    If Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDM" Then
                        CustomView.SaveCustomQuery(GlobalVars.RunInfo.View, False)
                        GlobalVars.RunInfo.View.Version = New Version(GlobalVars.AppVersion.ToString)
                        SaveCompleted = True
                    ElseIf Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDMV" Then
                        CustomView.SaveVoVQuery(GlobalVars.RunInfo.ReturnView, False, False)
                        GlobalVars.RunInfo.ReturnView.Version = New Version(GlobalVars.AppVersion.ToString)
                        SaveCompleted = True
                    End If

                    ' The usage counter goes up on every confirmed dialog, whatever the extension.
                    ' It does not change on the in-place branch.
                    GlobalVars.Usage.ViewsSaved += 1

                    VDMMain.Text = VDMMain.GetFormText(GlobalVars.CQVFileName)

                End If

            End If

            ' CompleteFinishedReportSave, and with it the reset of the change state, runs only
            ' when a .vdm or .vdmv write actually happened.
            If SaveCompleted = True Then
                CompleteFinishedReportSave()
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    Private Sub FinishedReporting_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' HideForm is reset before Close, so the flag does not stay set for a later Shown event.
        If HideForm = True Then
            HideForm = False
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the designer preview with no prompt about unsaved changes.
    ''' </summary>
    Private Sub BtnRefreshWithTop100_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnRefreshWithTop100.ItemClick
        UpdateFRPreview()
    End Sub

    Private Sub BtnSearchData_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnSearchData.ItemClick

        ' Unsaved designer edits lead to a Yes/No/Cancel prompt before the search. With no edits,
        ' the search starts at once from the Else branch.
        If ReportDesigner1.ActiveDesignPanel.ReportState = ReportState.Changed Then

            Dim CurrentReport As ViewInfo = GlobalVars.RunInfo.ReturnView
            Dim SaveSelection As DialogResult = ShowSaveChangesPrompt()

            Select Case SaveSelection
                Case DialogResult.Cancel
                    Exit Sub
                Case DialogResult.Yes

                    ' The Yes branch repeats the save sequence from BtnSave_ItemClick but has no
                    ' Try/Catch, so a failure here reaches the caller.
                    PrepareFinishedReportSave(CurrentReport)

                    Dim SaveCompleted As Boolean = False

                    If GlobalVars.CQVFileName <> "" Then

                        GlobalVars.SaveFinishedReport = True

                        GlobalVars.LastCQVFileName = GlobalVars.CQVFileName

                        VDMMain.CreateViewBackup(GlobalVars.CQVFileName)

                        If Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDM" Then
                            CustomView.SaveCustomQuery(GlobalVars.RunInfo.View, False)
                            GlobalVars.RunInfo.View.Version = New Version(GlobalVars.AppVersion.ToString)
                            SaveCompleted = True
                        ElseIf Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDMV" Then
                            CustomView.SaveVoVQuery(GlobalVars.RunInfo.ReturnView, False, False)
                            GlobalVars.RunInfo.ReturnView.Version = New Version(GlobalVars.AppVersion.ToString)
                            SaveCompleted = True
                        End If

                        GlobalVars.SetConnectionStatusAndInfo(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), False)
                    Else

                        SaveFileDialog1.Filter = GlobalVars.ApplicationName & "Queries (*.vdm; *.vdmv)|*.vdm; *.vdmv"
                        SaveFileDialog1.InitialDirectory = GlobalVars.VDMSettings.DefaultViewDirectory

                        GlobalVars.LastCQVFileName = GlobalVars.CQVFileName

                        SaveFileDialog1.FileName = GlobalVars.CQVFileName

                        GlobalVars.CQVFileName = SaveFileDialog1.FileName

                        If CurrentReport.ViewName <> "" Then

                            Select Case Path.GetExtension(CurrentReport.ViewName).ToUpper()
                                Case ".VDM"
                                    SaveFileDialog1.DefaultExt = ".vdm"
                                Case ".VDMV"
                                    SaveFileDialog1.DefaultExt = ".vdmv"
                                    SaveFileDialog1.Filter = GlobalVars.ApplicationName & " VoVs (*.vdmv)|*.vdmv|" & GlobalVars.ApplicationName & " Views (*.vdm)|*.vdm"

                            End Select

                            SaveFileDialog1.FileName = CurrentReport.ViewName
                            GlobalVars.LastCQVFileName = CurrentReport.ViewName
                        End If

                        If SaveFileDialog1.ShowDialog() = DialogResult.Cancel Then
                            GlobalVars.SaveFileDialogCanceled = True
                        Else
                            GlobalVars.CQVFileName = SaveFileDialog1.FileName

                            GlobalVars.SaveFinishedReport = True

                            If Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDM" Then
                                CustomView.SaveCustomQuery(GlobalVars.RunInfo.View, False)
                                GlobalVars.RunInfo.View.Version = New Version(GlobalVars.AppVersion.ToString)
                                SaveCompleted = True
                            ElseIf Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDMV" Then
                                CustomView.SaveVoVQuery(GlobalVars.RunInfo.ReturnView, False, False)
                                GlobalVars.RunInfo.ReturnView.Version = New Version(GlobalVars.AppVersion.ToString)
                                SaveCompleted = True
                            End If

                            GlobalVars.Usage.ViewsSaved += 1

                            VDMMain.Text = VDMMain.GetFormText(GlobalVars.CQVFileName)

                        End If

                        GlobalVars.SetConnectionStatusAndInfo(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), False)

                    End If

                    If SaveCompleted = True Then
                        CompleteFinishedReportSave()
                        GlobalVars.ViewChangesMade = False
                    End If

                    ' The search below runs even when the save was cancelled or did not complete.
                    ' Updates the main window title for whatever file name is now current.
                    VDMMain.Text = VDMMain.GetFormText(GlobalVars.CQVFileName)
                    ' DisplayFR is set before VDMInitiateSearch so the search shows its results as
                    ' a finished report.
                    GlobalVars.RunInfo.ReturnView.DisplayFR = True
                    VDMMain.VDMInitiateSearch()

                Case DialogResult.No

                    ' Each tab is activated in turn so that ActiveDesignPanel refers to it. Its
                    ' ReportState is cleared before CloseReport, marking the edits as discarded to
                    ' match the user's No.
                    For i = 0 To ReportDesigner1.XtraTabbedMdiManager.View.Documents.Count - 1

                        ReportDesigner1.XtraTabbedMdiManager.View.ActivateDocument(ReportDesigner1.XtraTabbedMdiManager.View.Documents(i).Control)
                        ReportDesigner1.ActiveDesignPanel.ReportState = ReportState.None
                        ReportDesigner1.ActiveDesignPanel.CloseReport()

                    Next

                    ' Once every panel is closed, the document list is emptied so that OpenReport
                    ' below starts from a single fresh tab.
                    ReportDesigner1.XtraTabbedMdiManager.View.Documents.Clear()

                    ' The combo's current choice is stored on the view before the report is
                    ' rebuilt, so that RefreshData binds to that data table.
                    CurrentReport.FinishedReportDatatable = cmbDataTable.EditValue

                    ' The report is rebuilt from the view's stored FinishedReport definition,
                    ' which drops the designer edits that were just discarded.
                    Dim NewReport As XtraReport = GlobalVars.RunInfo.ReadFR(CurrentReport.FinishedReport)

                    RefreshData(CurrentReport, NewReport)

                    ReportDesigner1.OpenReport(NewReport)

                    SetDefaults()

                    GlobalVars.RunInfo.ReturnView.DisplayFR = True
                    VDMMain.VDMInitiateSearch()

            End Select

        Else

            GlobalVars.RunInfo.ReturnView.DisplayFR = True
            VDMMain.VDMInitiateSearch()

        End If

    End Sub

    ''' <summary>
    ''' Every change of the data table selection rebuilds the finished report through UpdateFR.
    ''' </summary>
    Private Sub CmbDataTable_EditValueChanged(sender As Object, e As EventArgs) Handles cmbDataTable.EditValueChanged
        UpdateFR()
    End Sub

    Private Sub ReportDesigner1_AnyDocumentActivated(sender As Object, e As DocumentEventArgs) Handles ReportDesigner1.AnyDocumentActivated

        ' ReportDesigner1 event "AnyDocumentActivated" will get raised during the form load as soon as the control loads.
        ' FinishedReportFormLoading is then set to False when all events are complete on Form Load in the startup routine.
        ' All code below this is not run at startup.
        If FinishedReportFormLoading = True Then
            Exit Sub
        End If

        Dim CurrentReport As ViewInfo = GlobalVars.RunInfo.ReturnView

        ' Refresh the field list.
        Dim FieldListDockPanel As FieldListDockPanel = CType(XrDesignDockManager1(DesignDockPanelType.FieldList), FieldListDockPanel)
        ' The designer host of the newly active panel is what the field list is refreshed from.
        ' CType throws if the sender is not an XRDesignMdiController.
        Dim host As IDesignerHost = TryCast(CType(sender, XRDesignMdiController).ActiveDesignPanel.GetService(GetType(IDesignerHost)), IDesignerHost)

        ' The indexer can return Nothing when no field list panel exists, and in that case the
        ' refresh is skipped.
        If Not FieldListDockPanel Is Nothing Then
            FieldListDockPanel.UpdateDataSource(host)
        End If


        ' Tabs whose display name contains "_SUBREPORT" are treated as sub-reports. For them the
        ' data table selector is disabled, and the tab is marked Changed just by being activated,
        ' so a later search will prompt to save.
        If ReportDesigner1.ActiveDesignPanel.Report.DisplayName.ToUpper().Contains("_SUBREPORT") Then
            cmbDataTable.Enabled = False
            ReportDesigner1.ActiveDesignPanel.ReportState = ReportState.Changed
        Else
            cmbDataTable.Enabled = True
        End If


    End Sub

    Private Sub ReportDesigner1_DesignPanelLoaded(sender As Object, e As DesignerLoadedEventArgs) Handles ReportDesigner1.DesignPanelLoaded

        Dim panel As XRDesignPanel = CType(sender, XRDesignPanel)
        'Fix exception within End User Designer
        '(---> DevExpress.XtraReports.UI.XtraReportException: Cannot deserialize Chart.)
        panel.AddCommandHandler(New FinishedReportChartClipboardCommandHandler(panel))

        ' A Boolean set to Nothing is False, so the loop below only ever turns it to True.
        Dim DataSetExists As Boolean = Nothing
        ' Stops at the first DataSet found in the designer container. Any DataSet, including one
        ' loaded with the layout, means no new DataSet is added and no parameters are updated.
        For i = 0 To e.DesignerHost.Container.Components.Count - 1

            If TypeOf (e.DesignerHost.Container.Components.Item(i)) Is DataSet Then
                DataSetExists = True
                Exit For
            End If
        Next

        If DataSetExists = False Then
            ' Copy gives this panel its own DataSet with both the structure and the rows of
            ' ReportDataSet, so later changes inside the designer do not touch the shared one.
            Dim NewDataSet As DataSet = ReportDataSet.Copy
            e.DesignerHost.Container.Add(NewDataSet)

            ' The newly added DataSet is now in the container as well, but only the first
            ' XtraReport component found gets its parameters and data sources set, because of the
            ' Exit For.
            For i = 0 To e.DesignerHost.Container.Components.Count - 1

                If TypeOf (e.DesignerHost.Container.Components.Item(i)) Is XtraReport Then

                    Dim CurrentView As ViewInfo = GlobalVars.RunInfo.ReturnView

                    GetViewParameters(CurrentView, CType(e.DesignerHost.Container.Components.Item(i), XtraReport))
                    UpdateParameterValues(CurrentView, CType(e.DesignerHost.Container.Components.Item(i), XtraReport))

                    ' Only Details, Summary and Multi (in any letter case) bind data sources. Any
                    ' other value leaves the report unbound.
                    Select Case CurrentView.FinishedReportDatatable
                        Case "Details"
                            UpdateReportDatasources(NewDataSet, "Details", CType(e.DesignerHost.Container.Components.Item(i), XtraReport), CurrentView)
                        Case "Summary"
                            UpdateReportDatasources(NewDataSet, "Summary", CType(e.DesignerHost.Container.Components.Item(i), XtraReport), CurrentView)
                        Case "Multi"
                            UpdateReportDatasources(NewDataSet, "Multi", CType(e.DesignerHost.Container.Components.Item(i), XtraReport), CurrentView)
                        Case Else

                    End Select

                    Exit For
                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' Menu service for the designer controller. It empties one context menu and supplies a pair of
    ''' commands that show or hide the design grid on the active report.
    ''' </summary>
    Friend Class CustomMenuCreationService
        Implements IMenuCreationService

        Private ReadOnly Property ActiveReport As XtraReport
            Get
                ' Returns Nothing when no design panel is active. The status handlers use this to
                ' disable both grid commands.
                Return controller.ActiveDesignPanel?.Report
            End Get
        End Property

        Private controller As XRDesignMdiController

        Public Sub New(ByVal controller As XRDesignMdiController)
            Me.controller = controller
            ' Each instance creates a fresh GUID, and the two commands differ only by the numbers
            ' 0 and 1 under it.
            Dim guid As Guid = Guid.NewGuid()
            showGridCommandID = New CommandID(guid, 0)
            hideGridCommandID = New CommandID(guid, 1)
        End Sub

        Public Sub ProcessMenuItems(ByVal menuKind As MenuKind, ByVal items As MenuItemDescriptionCollection) Implements IMenuCreationService.ProcessMenuItems

            Try
                ' When the report component menu starts with "Add Parameter...", every item is
                ' removed, working backwards so removal does not skip items. If the collection is
                ' empty, items(0) throws, the exception is swallowed, and the menu stays as it
                ' was.
                If (menuKind = MenuKind.ReportComponentMenu) AndAlso items(0).Text = "Add Parameter..." Then
                    For i As Integer = items.Count - 1 To 0 Step -1
                        items.RemoveAt(i)
                    Next
                End If
            Catch ex As Exception

            End Try
        End Sub

        Private showGridCommandID As CommandID
        Private hideGridCommandID As CommandID
        Public Function GetCustomMenuCommands() As MenuCommandDescription() Implements IMenuCreationService.GetCustomMenuCommands
            ' Each command pairs its ID with an execute handler and a status handler that the
            ' designer calls to decide whether the command is available.
            Return New MenuCommandDescription() {
                New MenuCommandDescription(showGridCommandID, AddressOf OnHandleShowGrid, AddressOf OnStatusShowGrid),
                New MenuCommandDescription(hideGridCommandID, AddressOf OnHandleHideGrid, AddressOf OnStatusHideGrid)
            }
        End Function
        Private Sub OnHandleShowGrid(ByVal sender As Object, ByVal e As DevExpress.XtraReports.Design.Commands.CommandExecuteEventArgs)
            SetDrawGrid(True)
        End Sub
        Private Sub OnHandleHideGrid(ByVal sender As Object, ByVal e As DevExpress.XtraReports.Design.Commands.CommandExecuteEventArgs)
            SetDrawGrid(False)
        End Sub
        Private Sub SetDrawGrid(ByVal value As Boolean)
            ' Setting DrawGrid through the property descriptor, rather than by direct assignment,
            ' lets the designer's component-change notifications fire. It is only reached while a
            ' command is enabled, which requires an active report.
            TypeDescriptor.GetProperties(GetType(XtraReport))("DrawGrid").SetValue(controller.ActiveDesignPanel.Report, value)
        End Sub
        Private Sub OnStatusShowGrid(ByVal sender As Object, ByVal e As EventArgs)
            Dim menuCommand As MenuCommand = TryCast(sender, MenuCommand)
            ' Show Grid is enabled only while the grid is hidden, and Hide Grid only while it is
            ' shown. With an active report, exactly one of the two is available at any time.
            TryCast(sender, MenuCommand).Enabled = (ActiveReport IsNot Nothing) AndAlso (Not ActiveReport.DrawGrid)
            ' Supported follows Enabled, so a command that does not apply is not offered at all,
            ' not just greyed out.
            menuCommand.Supported = menuCommand.Enabled
        End Sub
        Private Sub OnStatusHideGrid(ByVal sender As Object, ByVal e As EventArgs)
            Dim menuCommand As MenuCommand = TryCast(sender, MenuCommand)
            TryCast(sender, MenuCommand).Enabled = (ActiveReport IsNot Nothing) AndAlso ActiveReport.DrawGrid
            menuCommand.Supported = menuCommand.Enabled
        End Sub
    End Class

    ''' <summary>
    ''' Holds three string properties with no logic of its own.
    ''' </summary>
    Public Class ComponentInfo
#Region "Properties"

        Public Property Name As String

        Public Property Member As String

        Public Property Type As String
#End Region
    End Class

End Class
