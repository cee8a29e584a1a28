' Builds and refreshes the data sources of the dashboard designer's dashboard, saves the current
' view, and guards closing the form against losing unsaved changes. RefreshData takes the current
' query results (a multi-query dataset, a VoV result, or the standard detail and summary tables
' with their transposed forms) and merges them into the dashboard by source name, mutating and
' returning the same Dashboard instance. Save and close share CQVFileName, LastCQVFileName,
' SaveVisualizeData and ViewChangesMade, and pick the writer by file extension. Designer events
' mark the view as changed only once DashboardLoaded has set Opened. Option Compare Text makes
' every "=" string comparison here case-insensitive, including data source name matches.
Option Compare Text
Imports DevExpress.XtraGrid
Imports DevExpress.Utils
Imports DevExpress.XtraCharts
Imports DevExpress.XtraGrid.Views.Grid
Imports System.IO
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.Utils.Extensions
Imports DevExpress.Charts.Native
Imports DevExpress.XtraEditors
Imports System.Net.Mime.MediaTypeNames
Imports Microsoft.ClearScript
Imports DevExpress.Drawing.Internal.Skia
Imports NAudio.Gui
Imports DevExpress.Utils.Design
Imports Microsoft.Office.Core
Imports DevExpress.XtraPivotGrid
Imports Accessibility
Imports Microsoft.VisualBasic
Imports Markdig
Imports DevExpress.AIIntegration
Imports System.Web
Imports DevExpress.Utilities
Imports DevExpress.XtraRichEdit
Imports Microsoft.Identity.Client
Imports System.Data.SqlTypes
Imports DevExpress.XtraExport.Implementation
Imports DevExpress.Utils.Base
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports System.Data.Common
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraVerticalGrid.Rows
Imports DevExpress.XtraVerticalGrid.Events
Imports DevExpress.XtraPdfViewer.Parser
Imports DevExpress.XtraReports.UI.PivotGrid
Imports DevExpress.Utils.HelpInvoker
Imports DevExpress.XtraGrid.Views.BandedGrid
Imports DevExpress.DashboardCommon
Imports DevExpress.DashboardWin
Imports DevExpress.DataAccess.ObjectBinding
Imports DevExpress.XtraBars.Ribbon
Imports System.Linq

Partial Public Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IVisualizeDesignerPreviewHost, IVisualizeDesignerRequestPublicationHost, IVisualizeDesignerProgressHost, IVisualizeDesignerBridgitHost, IVisualizeDesignerCancellableHost

    ''' <summary>
    ''' Returns the dashboard it was given after refreshing its data sources in place. Three paths:
    ''' MultiQuery mirrors the dataset's tables (pruning, refreshing and adding), VoV handles either
    ''' the two filtered tables or the VoV dataset, and the default path manages four fixed sources.
    ''' Existing sources keep their object identity and only get a new DataSource, so items already
    ''' bound to them stay bound.
    ''' </summary>
    Private Function RefreshData(ByVal IsVoV As Boolean, ByVal IsVoVDataset As Boolean, ByVal VDashboard As DevExpress.DashboardCommon.Dashboard) As DevExpress.DashboardCommon.Dashboard
        Dim rView As ViewInfo
        ' The view is read here but used only by the VoV dataset branch, for UnionAll and
        ' ReportTables.
        rView = RunInfo.ReturnView()
        If RunInfo.MultiQuery Then
            Dim lstDS As New List(Of DevExpress.DashboardCommon.DashboardObjectDataSource)
            ' DataTable.Copy gives each source its own structure and rows, so later changes to the
            ' dataset's tables do not reach the dashboard.
            For i = 0 To RunInfo.MultiQueryDS.Tables.Count - 1
                Dim NewDS As New DevExpress.DashboardCommon.DashboardObjectDataSource()
                CType(NewDS, DevExpress.DataAccess.ObjectBinding.ObjectDataSource).DataSource = RunInfo.MultiQueryDS.Tables(i).Copy()
                NewDS.Name = RunInfo.MultiQueryDS.Tables(i).TableName
                lstDS.Add(NewDS)
            Next
            '1. Add dataTables ObjectDataSources to VDashboard

            For index As Integer = VDashboard.DataSources.Count - 1 To 0 Step -1

                ' Walking the index down from Count - 1 lets RemoveAt drop a source without
                ' shifting the indexes still to be visited. Any source whose name matches no
                ' dataset table is removed.
                Dim objdatasourceExists As Boolean = False
                For j = 0 To lstDS.Count - 1
                    ' Names compare case-insensitively under Option Compare Text, so a source
                    ' "ORDERS" counts as the table "Orders".
                    If VDashboard.DataSources(index).Name = lstDS(j).Name Then
                        objdatasourceExists = True
                        Exit For
                    End If
                Next
                If objdatasourceExists = False Then
                    VDashboard.DataSources.RemoveAt(index)
                End If

            Next
            ' After pruning, a surviving source gets its data swapped and any unmatched table is
            ' appended. Example: dashboard sources A, B, C and tables B, D give C removed, B
            ' refreshed and D added.
            If VDashboard.DataSources.Count > 0 Then
                For i = 0 To lstDS.Count - 1
                    Dim objdatasourceExists As Boolean = False
                    For X = 0 To VDashboard.DataSources.Count - 1
                        ' The cast assumes every remaining source is a DashboardObjectDataSource.
                        Dim dsTemp As DevExpress.DashboardCommon.DashboardObjectDataSource = CType(VDashboard.DataSources(X), DevExpress.DashboardCommon.DashboardObjectDataSource)

                        If dsTemp.Name = lstDS(i).Name Then
                            CType(dsTemp, DevExpress.DataAccess.ObjectBinding.ObjectDataSource).DataSource = CType(lstDS(i), DevExpress.DataAccess.ObjectBinding.ObjectDataSource).DataSource
                            objdatasourceExists = True
                            Exit For
                        End If
                    Next
                    If objdatasourceExists = False Then
                        VDashboard.DataSources.Add(lstDS(i))
                    End If

                Next
            Else

                ' An empty dashboard just receives every table as a new source.
                For i = 0 To lstDS.Count - 1

                    VDashboard.DataSources.Add(lstDS(i))
                Next

            End If

        Else
            ' VoV results take a different path depending on whether the VoV was built as a
            ' dataset.
            If IsVoV Then
                If IsVoVDataset = False Then

                    ' Although the variable names suggest the reverse, the table from
                    ' BindingTableFiltered feeds the source named "Detail" and the table from
                    ' dtSummaryFiltered feeds "Summary". Sources are matched by source Name, not
                    ' by table name ("Details" versus "Detail").
                    Dim dtSummary As DataTable = AppConnections.BindingTableFiltered.Copy
                    dtSummary.TableName = "Details"

                    Dim dtDetail As DataTable = GlobalVars.dtSummaryFiltered.Copy
                    dtDetail.TableName = "Summary"

                    Dim detailDS As New DevExpress.DashboardCommon.DashboardObjectDataSource()
                    CType(detailDS, DevExpress.DataAccess.ObjectBinding.ObjectDataSource).DataSource = dtSummary
                    detailDS.Name = "Detail"
                    Dim summaryDS As New DevExpress.DashboardCommon.DashboardObjectDataSource()
                    CType(summaryDS, DevExpress.DataAccess.ObjectBinding.ObjectDataSource).DataSource = dtDetail
                    summaryDS.Name = "Summary"


                    ' On a form that was already open, only existing sources named Detail or
                    ' Summary are refreshed. None are added or removed, so a missing one stays
                    ' missing.
                    If VisualizeOpened Then
                        For X = 0 To VDashboard.DataSources.Count - 1
                            Dim dsTemp As DevExpress.DashboardCommon.DashboardObjectDataSource = CType(VDashboard.DataSources(X), DevExpress.DashboardCommon.DashboardObjectDataSource)
                            If VDashboard.DataSources(X).Name = detailDS.Name Then
                                CType(dsTemp, DevExpress.DataAccess.ObjectBinding.ObjectDataSource).DataSource = CType(detailDS, DevExpress.DataAccess.ObjectBinding.ObjectDataSource).DataSource
                            End If
                            If VDashboard.DataSources(X).Name = summaryDS.Name Then
                                CType(dsTemp, DevExpress.DataAccess.ObjectBinding.ObjectDataSource).DataSource = CType(summaryDS, DevExpress.DataAccess.ObjectBinding.ObjectDataSource).DataSource
                            End If
                        Next
                    Else
                        ' On first open, both sources are appended without checking for existing
                        ' names.
                        VDashboard.DataSources.Add(detailDS)
                        VDashboard.DataSources.Add(summaryDS)
                    End If
                Else
                    ' This branch refreshes sources already named "Detail" or "Summary" and adds missing ones.
                    If rView.VoVSettings.UnionAll Then

                        ' UnionAll uses the same two filtered tables as the non-dataset VoV case.
                        Dim dtSummary As DataTable = AppConnections.BindingTableFiltered.Copy
                        dtSummary.TableName = "Details"

                        Dim dtDetail As DataTable = GlobalVars.dtSummaryFiltered.Copy
                        dtDetail.TableName = "Summary"

                        Dim detailDS As New DevExpress.DashboardCommon.DashboardObjectDataSource()
                        CType(detailDS, DevExpress.DataAccess.ObjectBinding.ObjectDataSource).DataSource = dtSummary
                        detailDS.Name = "Detail"
                        Dim summaryDS As New DevExpress.DashboardCommon.DashboardObjectDataSource()
                        CType(summaryDS, DevExpress.DataAccess.ObjectBinding.ObjectDataSource).DataSource = dtDetail
                        summaryDS.Name = "Summary"


                        For Each newDS As DevExpress.DashboardCommon.DashboardObjectDataSource In {detailDS, summaryDS}
                            ' FirstOrDefault yields Nothing when no source has the name, and that
                            ' selects adding instead of refreshing.
                            Dim existingDS = VDashboard.DataSources.FirstOrDefault(Function(d) d.Name = newDS.Name)
                            If existingDS Is Nothing Then
                                VDashboard.DataSources.Add(newDS)
                            Else
                                CType(existingDS, DevExpress.DataAccess.ObjectBinding.ObjectDataSource).DataSource = CType(newDS, DevExpress.DataAccess.ObjectBinding.ObjectDataSource).DataSource
                            End If
                        Next
                    Else
                        Dim lstDS As New List(Of DevExpress.DashboardCommon.DashboardObjectDataSource)
                        ' When the view has report tables, only the Detail source is added, and it
                        ' is added directly. lstDS stays empty, so the merge below does nothing in
                        ' that case.
                        If rView.ReportTables.Count > 0 Then

                            Dim dtSummary As DataTable = AppConnections.BindingTableFiltered.Copy
                            dtSummary.TableName = "Details"

                            Dim detailDS As New DevExpress.DashboardCommon.DashboardObjectDataSource()

                            CType(detailDS, DevExpress.DataAccess.ObjectBinding.ObjectDataSource).DataSource = dtSummary
                            detailDS.Name = "Detail"

                            '2. Add created data table ObjectDataSource to add to IDashboardDataSource

                            VDashboard.DataSources.Add(detailDS)


                        Else
                            ' Otherwise every table of dsVoV becomes a source named after its
                            ' table, using a copy of its data.
                            For i = 0 To dsVoV.Tables.Count - 1
                                Dim NewDS As New DevExpress.DashboardCommon.DashboardObjectDataSource()
                                CType(NewDS, DevExpress.DataAccess.ObjectBinding.ObjectDataSource).DataSource = dsVoV.Tables(i).Copy()
                                NewDS.Name = dsVoV.Tables(i).TableName
                                lstDS.Add(NewDS)
                            Next

                        End If
                        ' Same merge as the multi-query path, but without pruning, so sources that
                        ' no longer match any table stay in the dashboard.
                        If VDashboard.DataSources.Count > 0 Then
                            For i = 0 To lstDS.Count - 1
                                Dim objdatasourceExists As Boolean = False
                                For X = 0 To VDashboard.DataSources.Count - 1
                                    Dim dsTemp As DevExpress.DashboardCommon.DashboardObjectDataSource = CType(VDashboard.DataSources(X), DevExpress.DashboardCommon.DashboardObjectDataSource)

                                    If dsTemp.Name = lstDS(i).Name Then
                                        CType(dsTemp, DevExpress.DataAccess.ObjectBinding.ObjectDataSource).DataSource = CType(lstDS(i), DevExpress.DataAccess.ObjectBinding.ObjectDataSource).DataSource
                                        objdatasourceExists = True
                                        Exit For
                                    End If
                                Next
                                If objdatasourceExists = False Then
                                    VDashboard.DataSources.Add(lstDS(i))
                                End If

                            Next
                        Else

                            For i = 0 To lstDS.Count - 1

                                VDashboard.DataSources.Add(lstDS(i))
                            Next

                        End If

                    End If
                End If

            Else

                ' The default path always prepares four sources: Detail, Summary,
                ' Details_Transposed and Summary_Transposed.
                Dim dtSummary As DataTable = AppConnections.BindingTableFiltered.Copy
                dtSummary.TableName = "Details"

                Dim dtDetail As DataTable = GlobalVars.dtSummaryFiltered.Copy
                dtDetail.TableName = "Summary"
                ' A missing transposed table is replaced by an empty DataTable stored back into
                ' AppConnections, so Copy below has an object to work on. The transposed source
                ' then exists with no columns.
                If AppConnections.BindingTableFilteredTransposed Is Nothing Then
                    AppConnections.BindingTableFilteredTransposed = New DataTable
                End If
                If AppConnections.BindingTableSummaryTransposed Is Nothing Then
                    AppConnections.BindingTableSummaryTransposed = New DataTable
                End If
                Dim dtDetailTransposed As DataTable = AppConnections.BindingTableFilteredTransposed.Copy
                dtDetailTransposed.TableName = "Details_Transposed"
                Dim dtSummaryTransposed As DataTable = AppConnections.BindingTableSummaryTransposed.Copy
                dtSummaryTransposed.TableName = "Summary_Transposed"

                Dim detailDS As New DevExpress.DashboardCommon.DashboardObjectDataSource()
                CType(detailDS, DevExpress.DataAccess.ObjectBinding.ObjectDataSource).DataSource = dtSummary
                detailDS.Name = "Detail"
                Dim summaryDS As New DevExpress.DashboardCommon.DashboardObjectDataSource()
                CType(summaryDS, DevExpress.DataAccess.ObjectBinding.ObjectDataSource).DataSource = dtDetail
                summaryDS.Name = "Summary"
                Dim detailDSTransposed As New DevExpress.DashboardCommon.DashboardObjectDataSource()
                CType(detailDSTransposed, DevExpress.DataAccess.ObjectBinding.ObjectDataSource).DataSource = dtDetailTransposed
                detailDSTransposed.Name = "Details_Transposed"
                Dim summaryDSTransposed As New DevExpress.DashboardCommon.DashboardObjectDataSource()
                CType(summaryDSTransposed, DevExpress.DataAccess.ObjectBinding.ObjectDataSource).DataSource = dtSummaryTransposed
                summaryDSTransposed.Name = "Summary_Transposed"

                ' Sources to drop are collected during the loop and removed afterwards, because
                ' removing inside the indexed For would shift later items.
                Dim removeDS As New List(Of DevExpress.DashboardCommon.DashboardObjectDataSource)
                If VisualizeOpened Then
                    For X = 0 To VDashboard.DataSources.Count - 1
                        Dim dsTemp As DevExpress.DashboardCommon.DashboardObjectDataSource = CType(VDashboard.DataSources(X), DevExpress.DashboardCommon.DashboardObjectDataSource)
                        Dim NoRemove As Boolean = False
                        ' Each source is checked against all four names. Any match gets its data
                        ' replaced and is kept; anything else is queued for removal.
                        If VDashboard.DataSources(X).Name = detailDS.Name Then
                            CType(dsTemp, DevExpress.DataAccess.ObjectBinding.ObjectDataSource).DataSource = CType(detailDS, DevExpress.DataAccess.ObjectBinding.ObjectDataSource).DataSource
                            NoRemove = True
                        End If
                        If VDashboard.DataSources(X).Name = summaryDS.Name Then
                            CType(dsTemp, DevExpress.DataAccess.ObjectBinding.ObjectDataSource).DataSource = CType(summaryDS, DevExpress.DataAccess.ObjectBinding.ObjectDataSource).DataSource
                            NoRemove = True
                        End If
                        If VDashboard.DataSources(X).Name = detailDSTransposed.Name Then
                            CType(dsTemp, DevExpress.DataAccess.ObjectBinding.ObjectDataSource).DataSource = CType(detailDSTransposed, DevExpress.DataAccess.ObjectBinding.ObjectDataSource).DataSource
                            NoRemove = True
                        End If
                        If VDashboard.DataSources(X).Name = summaryDSTransposed.Name Then
                            CType(dsTemp, DevExpress.DataAccess.ObjectBinding.ObjectDataSource).DataSource = CType(summaryDSTransposed, DevExpress.DataAccess.ObjectBinding.ObjectDataSource).DataSource
                            NoRemove = True
                        End If
                        If NoRemove = False Then
                            removeDS.Add(dsTemp)
                        End If
                    Next
                    For Each items As DevExpress.DashboardCommon.DashboardObjectDataSource In removeDS
                        VDashboard.DataSources.Remove(items)
                    Next
                    ' The four sources are re-added only if nothing survived. Example: sources
                    ' Detail and X give X removed and Detail refreshed, and Summary and both
                    ' transposed sources are not added because Count is 1.
                    If VDashboard.DataSources.Count <= 0 Then
                        VDashboard.DataSources.Add(detailDS)
                        VDashboard.DataSources.Add(summaryDS)
                        VDashboard.DataSources.Add(detailDSTransposed)
                        VDashboard.DataSources.Add(summaryDSTransposed)
                    End If
                Else
                    ' First open appends all four and returns at once, with the same result as the
                    ' final Return.
                    VDashboard.DataSources.Add(detailDS)
                    VDashboard.DataSources.Add(summaryDS)
                    VDashboard.DataSources.Add(detailDSTransposed)
                    VDashboard.DataSources.Add(summaryDSTransposed)

                    Return VDashboard
                End If
            End If
        End If
        Return VDashboard
    End Function

    ''' <summary>
    ''' Saves the view: an already named file is overwritten after a backup, while a new view goes
    ''' through the Save dialog. Any exception is shown to the user and not rethrown.
    ''' </summary>
    Private Sub btnSave_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnSave.ItemClick
        Try
            Dim rView As ViewInfo = RunInfo.ReturnView()


            ' The backup is made before the save overwrites the file. The extension picks the
            ' writer: .vdm uses SaveCustomQuery and .vdmv uses SaveVoVQuery.
            If CQVFileName <> "" Then 'Existing file
                SaveVisualizeData = True
                LastCQVFileName = CQVFileName
                VDMMain.CreateViewBackup(CQVFileName)
                ' ToUpper is on top of Option Compare Text, which already makes this comparison
                ' case-insensitive.
                If System.IO.Path.GetExtension(CQVFileName).ToUpper = ".VDM" Then
                    CustomView.SaveCustomQuery(rView, False)
                ElseIf System.IO.Path.GetExtension(CQVFileName).ToUpper = ".VDMV" Then
                    CustomView.SaveVoVQuery(rView, False, False)
                End If
                ViewChangesMade = False
                Text = "Visualize"
                VDMMain.Text = VDMMain.GetFormText(CQVFileName)
            Else  'New File should always be Save As
                ' The dialog starts with the combined filter in the default view directory. If the
                ' view already has a name, that name's extension refines the defaults below.
                SaveFileDialog1.Filter = (ApplicationName & "Queries (*.vdm; *.vdmv)|*.vdm; *.vdmv")
                SaveFileDialog1.InitialDirectory = VDMSettings.DefaultViewDirectory
                LastCQVFileName = CQVFileName
                SaveFileDialog1.FileName = CQVFileName
                CQVFileName = SaveFileDialog1.FileName
                Dim Voving As Boolean = False
                If rView.ViewName <> "" Then


                    ' Example: ViewName "Sales.vdmv" sets DefaultExt ".vdmv", a filter listing
                    ' VoVs first, and prefills "Sales.vdmv" as the file name.
                    Select Case System.IO.Path.GetExtension(rView.ViewName).ToUpper

                        Case ".VDM"
                            SaveFileDialog1.DefaultExt = ".vdm"
                        Case ".VDMV"
                            SaveFileDialog1.DefaultExt = ".vdmv"
                            SaveFileDialog1.Filter = ApplicationName & " VoVs (*.vdmv)|*.vdmv|" & ApplicationName & " Views (*.vdm)|*.vdm"
                    End Select
                    SaveFileDialog1.FileName = rView.ViewName
                    LastCQVFileName = rView.ViewName


                End If

                ' On cancel only the SaveFileDialogCanceled flag is set. Nothing is written and
                ' ViewChangesMade keeps its value.
                If SaveFileDialog1.ShowDialog = DialogResult.Cancel Then

                    SaveFileDialogCanceled = True

                Else
                    ' The chosen path becomes CQVFileName before the save, and later Save clicks
                    ' then take the overwrite branch.
                    CQVFileName = SaveFileDialog1.FileName
                    SaveVisualizeData = True


                    If System.IO.Path.GetExtension(CQVFileName).ToUpper = ".VDM" Then
                        CustomView.SaveCustomQuery(rView, False)
                    ElseIf System.IO.Path.GetExtension(CQVFileName).ToUpper = ".VDMV" Then
                        If Voving Then
                            RunInfo.View.ViewName = CQVFileName
                        End If
                        CustomView.SaveVoVQuery(rView, False, False)
                    End If
                    ViewChangesMade = False
                    ' Only saves through the dialog are counted in Usage.ViewsSaved; overwrites of
                    ' an existing file are not.
                    Usage.ViewsSaved += 1
                    ViewChangesMade = False
                    Text = "Visualize"
                    VDMMain.Text = VDMMain.GetFormText(CQVFileName)

                End If
            End If
        Catch ex As Exception
            ' Flags set before a failure, such as SaveVisualizeData and CQVFileName, keep their
            ' new values.
            XtraMessageBox.Show(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Asks to save unsaved changes before closing. For a Bridgit preview it returns at once,
    ''' skipping both the prompt and the dock release at the end.
    ''' </summary>
    Private Sub Visualize_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If isBridgitPreview Then Return
        If ViewChangesMade = True Then
            Dim rView As ViewInfo = RunInfo.ReturnView()

            ' No closes without saving, Cancel keeps the form open, and Yes repeats the save logic
            ' without the backup that btnSave makes.
            Select Case ShowSaveChangesPrompt()
                Case DialogResult.No
                    'we want to close, so don't do anything
                Case DialogResult.Yes 'Save

                    If CQVFileName <> "" Then
                        SaveVisualizeData = True
                        LastCQVFileName = CQVFileName


                        If System.IO.Path.GetExtension(CQVFileName).ToUpper = ".VDM" Then
                            CustomView.SaveCustomQuery(rView, False)
                        ElseIf System.IO.Path.GetExtension(CQVFileName).ToUpper = ".VDMV" Then
                            CustomView.SaveVoVQuery(rView, False, False)
                        End If
                        ViewChangesMade = False
                        Text = "Visualize"
                        VDMMain.Text = VDMMain.GetFormText(CQVFileName)

                    Else
                        ' With no file name yet, the dialog setup matches btnSave, with the same
                        ' filter, directory and extension rules.
                        SaveFileDialog1.Filter = (ApplicationName & "Queries (*.vdm; *.vdmv)|*.vdm; *.vdmv")
                        SaveFileDialog1.InitialDirectory = VDMSettings.DefaultViewDirectory
                        LastCQVFileName = CQVFileName
                        SaveFileDialog1.FileName = CQVFileName
                        SaveFileDialog1.FileName = CQVFileName
                        If rView.ViewName <> "" Then


                            Select Case System.IO.Path.GetExtension(rView.ViewName).ToUpper

                                Case ".VDM"
                                    SaveFileDialog1.DefaultExt = ".vdm"
                                Case ".VDMV"
                                    SaveFileDialog1.DefaultExt = ".vdmv"
                                    SaveFileDialog1.Filter = ApplicationName & " VoVs (*.vdmv)|*.vdmv|" & ApplicationName & " Views (*.vdm)|*.vdm"
                            End Select
                            SaveFileDialog1.FileName = rView.ViewName
                            LastCQVFileName = rView.ViewName

                        End If
                        ' Cancelling the dialog here also cancels the close.
                        If SaveFileDialog1.ShowDialog = DialogResult.Cancel Then
                            SaveFileDialogCanceled = True
                            e.Cancel = True
                        Else
                            CQVFileName = SaveFileDialog1.FileName
                            SaveVisualizeData = True

                            If System.IO.Path.GetExtension(CQVFileName).ToUpper = ".VDM" Then
                                CustomView.SaveCustomQuery(rView, False)
                            ElseIf System.IO.Path.GetExtension(CQVFileName).ToUpper = ".VDMV" Then
                                CustomView.SaveVoVQuery(rView, False, False)
                            End If
                            ViewChangesMade = False
                            Usage.ViewsSaved += 1
                            ViewChangesMade = False
                            Text = "Visualize"
                            VDMMain.Text = VDMMain.GetFormText(CQVFileName)
                        End If
                    End If
                Case DialogResult.Cancel
                    e.Cancel = True
            End Select

        End If
        ' e.Cancel may come from the prompt's Cancel or from a cancelled dialog. The dock is
        ' released only when the close actually goes ahead.
        If e.Cancel Then
            Exit Sub
        End If
        ReleaseStandaloneBridgitDockIfOpen()


    End Sub

    Private Sub DashboardDesigner1_DashboardClosing(sender As Object, e As DashboardClosingEventArgs) Handles DashboardDesigner1.DashboardClosing
        ' Reporting the dashboard as unmodified keeps the designer from treating it as having
        ' unsaved changes on close; unsaved work is tracked by ViewChangesMade and handled in
        ' FormClosing.
        e.IsDashboardModified = False
    End Sub

    ''' <summary>
    ''' Pivot auto-width is applied on every update. The view is marked changed only after
    ''' DashboardLoaded has set Opened, so updates during the initial load are not counted, and a
    ''' Bridgit preview never is.
    ''' </summary>
    Private Sub DashboardDesigner1_DashboardItemControlUpdated(sender As Object, e As DashboardItemControlEventArgs) Handles DashboardDesigner1.DashboardItemControlUpdated
        ApplyPivotAutoWidthToDashboardItemControl(e)
        If Opened Then
            If isBridgitPreview Then Return
            Text = "Visualize*"
            ChangesMade()
        End If
    End Sub

    ''' <summary>
    ''' Same rules as the update handler: auto-width is always applied, and change marking waits for
    ''' Opened and is skipped in a Bridgit preview.
    ''' </summary>
    Private Sub DashboardDesigner1_DashboardItemControlCreated(sender As Object, e As DashboardItemControlEventArgs) Handles DashboardDesigner1.DashboardItemControlCreated
        ApplyPivotAutoWidthToDashboardItemControl(e)
        If Opened Then
            If isBridgitPreview Then Return
            Text = "Visualize*"
            ChangesMade()
        End If
    End Sub

    ''' <summary>
    ''' Keeps the ribbon's pivot auto-width item in step with the newly selected item.
    ''' </summary>
    Private Sub DashboardDesigner1_DashboardItemSelected(sender As Object, e As DashboardItemSelectedEventArgs) Handles DashboardDesigner1.DashboardItemSelected
        SyncPivotAutoWidthRibbonItem()
    End Sub

    Private Sub DashboardDesigner1_DashboardLoaded(sender As Object, e As DashboardLoadedEventArgs) Handles DashboardDesigner1.DashboardLoaded
        ' Setting Opened here enables change tracking in the item created and updated handlers for
        ' everything after the load.
        Opened = True
        SyncPivotAutoWidthRibbonItem()
    End Sub

End Class
