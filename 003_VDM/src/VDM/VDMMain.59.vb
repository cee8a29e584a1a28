' Option Compare Text makes the = and <> string comparisons in this file case-insensitive. The
' code exports the report results grid to HTML or CSV and runs a Save As whose meaning depends on
' the page selected in NavigationFrameMain. It also applies a skin and reloads report templates,
' and rebuilds the chart's data set from the results and summary grids. The Save As paths share
' form state (cFileName, bSave, cCurrentViewFile, cOriginalViewFile, bViewChanged), which decides
' what the next dialog proposes and whether the view counts as changed. Export and connection
' failures are logged through WriteLog with distinct codes rather than thrown.
Option Compare Text

Imports DevExpress.DataAccess.Sql
Imports DevExpress.Utils
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraTreeList.Nodes
Imports Newtonsoft.Json
Imports Oracle.ManagedDataAccess.Client
Imports System.IO
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Window
Imports VDMRibbonForm = DevExpress.XtraBars.Ribbon.RibbonForm

Namespace VDM
Partial Public Class VDMMain
    Inherits VDMRibbonForm

#Region "Global Variables"

    'Save View Of Views
    Dim cFileName As String
    Dim bSave As Boolean

#End Region

#Region "Schedulers Page"


#End Region

#Region "Save / Export"

    ''' <summary>
    ''' Exports the results grid's main view as HTML to a path picked in SaveFileDialog1 and counts
    ''' it in UsageStats.ExportNoPreview; any exception is logged with code 3105.
    ''' </summary>
    Private Sub btnExportDetailsHTML_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportDetailsHTML.ItemClick
        Try
            ' The main view is cast to a ColumnView and stored in the shared
            ' DvgReportResultsColumnView field, which is overwritten on every export.
            DvgReportResultsColumnView = CType(dvgReportResults.MainView, DevExpress.XtraGrid.Views.Base.ColumnView)
            Dim cFile As String = ""
            SaveFileDialog1.Filter = ""
            SaveFileDialog1.FileName = cFile
            Dim dlg As DialogResult = SaveFileDialog1.ShowDialog()
            ' The returned DialogResult is not inspected; whether to export is decided only from
            ' the FileName read back here.
            cFile = SaveFileDialog1.FileName
            If cFile <> "" Then
                DvgReportResultsColumnView.ExportToHtml(cFile)
                UsageStats.ExportNoPreview += 1
            End If
        Catch ex As Exception
            WriteLog(cRegKey, CurrentView.View.ViewName, "" & ex.Message, False, "", "", 3105, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the HTML export, but it writes CSV and logs failures with code 3106.
    ''' </summary>
    Private Sub btnExportDetailsCSV_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportDetailsCSV.ItemClick
        Try
            DvgReportResultsColumnView = CType(dvgReportResults.MainView, DevExpress.XtraGrid.Views.Base.ColumnView)
            Dim cFile As String = ""
            SaveFileDialog1.Filter = ""
            SaveFileDialog1.FileName = cFile
            Dim dlg As DialogResult = SaveFileDialog1.ShowDialog()
            cFile = SaveFileDialog1.FileName
            If cFile <> "" Then
                DvgReportResultsColumnView.ExportToCsv(cFile)
                UsageStats.ExportNoPreview += 1
            End If
        Catch ex As Exception
            WriteLog(cRegKey, CurrentView.View.ViewName, "" & ex.Message, False, "", "", 3106, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Save As branches on the selected page: master job, profiles (email or scheduler connection
    ''' subpage), view of views, or otherwise the current view.
    ''' </summary>
    Private Sub iSaveAs_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles iSaveAs.ItemClick
        If NavigationFrameMain.SelectedPage Is NavPageMasterJob Then
            sfdMasterJob.Filter = cFilterPrefix & ""
            sfdMasterJob.InitialDirectory = UserSettings.AutoSchedulerDirectory
            sfdMasterJob.FileName = cMasterJobFileName
            Dim drMasterJob As DialogResult = sfdMasterJob.ShowDialog()
            ' cMasterJobFileName takes the dialog's name even when the dialog is cancelled, so the
            ' next Save As proposes that name.
            cMasterJobFileName = sfdMasterJob.FileName
            If drMasterJob <> DialogResult.Cancel Then
                If cMasterJobFileName <> "" Then
                    Dim cJobs As String = ""
                    ' Builds one string from every job name in list order; the final index takes
                    ' the branch that appends nothing after the name.
                    For i As Integer = 0 To lstJobNames.Items.Count - 1
                        If i = lstJobNames.Items.Count - 1 Then
                            cJobs = cJobs & "" & lstJobNames.Items(i).ToString()
                        Else
                            cJobs = cJobs & "" & lstJobNames.Items(i).ToString() & ""
                        End If
                    Next
                    Try
                        ' The joined list is written as a single line; searching is re-enabled and
                        ' bMasterJobChanged cleared only if the write succeeds.
                        Dim sw As New StreamWriter(sfdMasterJob.FileName)
                        sw.WriteLine(cJobs)
                        sw.Close()
                        btnSearch.Enabled = True
                        bMasterJobChanged = False
                    Catch ex As Exception
                        WriteLog(cRegKey, CurrentView.View.ViewName, "" & ex.Message, False, "", "", 3107, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
                        ' A write failure is logged with code 3107 and then reported in a message
                        ' box.
                        Dim dlb As DialogResult = XtraMessageBox.Show("", "")
                    End Try
                Else
                    Dim dlb As DialogResult = XtraMessageBox.Show("", "")
                End If
            End If
        ElseIf NavigationFrameMain.SelectedPage Is NavPageProfiles Then
            If NavFrameProfiles.SelectedPage Is NavPageEmail Then
                ' Each email profile field is saved by its own SaveProfileSetting call; the SSL
                ' checkbox goes in as its Boolean text through CStr, e.g. "True".
                SaveProfileSetting(txtProfileMailServerPassword.Text, "", "")
                SaveProfileSetting(txtProfileMailServerPort.Text, "", "")
                SaveProfileSetting(txtProfileMailServerUserName.Text, "", "")
                SaveProfileSetting(txtProfileMailServer.Text, "", "")
                SaveProfileSetting(txtProfileRecipient.Text, "", "")
                SaveProfileSetting(txtProfileFrom.Text, "", "")
                SaveProfileSetting(CStr(chkEmailProfileSSL.Checked), "", "")
                ShowStatus("")
            ElseIf NavFrameProfiles.SelectedPage Is NavPageSchedulerConnection Then
                ' A new SchedulerModel is filled from the scheduler connection controls through
                ' SetCon and then persisted with SaveCon.
                Dim oScheduler As New SchedulerModel
                oScheduler.SetCon(txtServerSQLScheduler.Text, txtDatabaseSQLScheduler.Text, chkTrustedScheduler.Checked, txtUsernameSQLScheduler.Text, txtPasswordSQLScheduler.Text, txtPortSQLScheduler.Text, ChkSSLTLSScheduler.Checked, ChkSQLEncryptConnectionScheduler.Checked, ChkTrustServerCertificateScheduler.Checked)
                oScheduler.SaveCon("")
            End If
        ElseIf NavigationFrameMain.SelectedPage Is NavPageViewOfViews Then
            ' Runs only when bSave is set; the dialog is seeded with cFileName, which is updated
            ' only after a save that was not cancelled.
            If bSave Then
                sfdVoV.Filter = ""
                sfdVoV.InitialDirectory = UserSettings.DefaultViewDirectory
                sfdVoV.FileName = cFileName
                Dim drVoV As DialogResult = sfdVoV.ShowDialog()
                If drVoV <> DialogResult.Cancel Then
                    ' The full chosen path becomes VoVInfo.ViewName before PrepareViewOfViews and
                    ' SaveViewOfViews run; the title and current view name then use the name
                    ' without folder or extension, so a path ending in Sales plus an extension
                    ' gives Sales.
                    VoVInfo.ViewName = sfdVoV.FileName
                    PrepareViewOfViews()
                    SaveViewOfViews(VoVInfo, True)
                    cViewOfViewsName = Path.GetFileNameWithoutExtension(sfdVoV.FileName)
                    cCurrentViewFile = cViewOfViewsName
                    Text = GetFormText(cCurrentViewFile)
                    bViewChanged = False
                    cFileName = sfdVoV.FileName
                End If
            End If
        Else
            ' The dialog is seeded with cCurrentViewFile, then overridden by the view's own
            ' ViewName when that is set; cOriginalViewFile records the name held before the dialog
            ' opens.
            Dim oView As ViewInfo = CurrentView.ReturnView()
            If Not cCurrentViewFile.ToUpper().EndsWith("") And Not cCurrentViewFile.ToUpper().EndsWith("") Then
                SaveFileDialog1.Filter = cFilterPrefix & ""
                SaveFileDialog1.InitialDirectory = UserSettings.DefaultViewDirectory
                cOriginalViewFile = cCurrentViewFile
                SaveFileDialog1.FileName = cCurrentViewFile
                Dim drView As DialogResult
                If oView.ViewName <> "" Then
                    ' The extension of the existing view name selects the dialog's default
                    ' extension and, in one case, a filter with two entries.
                    Dim cExt As String = Path.GetExtension(oView.ViewName).ToUpper()
                    Select Case cExt
                        Case ""
                            SaveFileDialog1.DefaultExt = ""
                        Case ""
                            SaveFileDialog1.DefaultExt = ""
                            SaveFileDialog1.Filter = cFilterPrefix & "" & cFilterPrefix & ""
                    End Select
                    SaveFileDialog1.FileName = oView.ViewName
                    cOriginalViewFile = oView.ViewName
                End If
                drView = SaveFileDialog1.ShowDialog()
                ' cCurrentViewFile takes the dialog's name even when the user cancels.
                cCurrentViewFile = SaveFileDialog1.FileName
                If drView <> DialogResult.Cancel Then
                    ' The new file's extension decides a plain SaveView; otherwise the original
                    ' name's extension decides a view-of-views save through CurrentView.VoV. When
                    ' neither matches, no save call runs, yet the version, stats and title below
                    ' still update.
                    If Path.GetExtension(cCurrentViewFile).ToUpper() = "" Then
                        CurrentView.View.ViewName = cCurrentViewFile
                        SaveView(CurrentView.View)
                    ElseIf Path.GetExtension(cOriginalViewFile).ToUpper() = "" Then
                        CurrentView.VoV.ViewName = cCurrentViewFile
                        SaveViewOfViews(CurrentView.ReturnView(), False)
                    End If
                    ' The version is set on oView, the object fetched before the dialog, not on
                    ' the object passed to the save calls.
                    oView.Version = New Version(Application.ProductVersion)
                    UsageStats.ViewsSavedAs += 1
                    bViewChanged = False
                    Text = GetFormText(cCurrentViewFile)
                End If
            Else
                Dim dlb As DialogResult = XtraMessageBox.Show("")
            End If
        End If
    End Sub

#End Region

#Region "View Of Views"

    ''' <summary>
    ''' Sets the clicked gallery item's caption as the default skin name, then reloads the report
    ''' templates.
    ''' </summary>
    Private Sub galSkins_Gallery_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.Ribbon.GalleryItemClickEventArgs)
        DevExpress.LookAndFeel.UserLookAndFeel.Default.SkinName = e.Item.Caption
        LoadReportTemplates()
    End Sub

#End Region

#Region "Replace Connection"

    ''' <summary>
    ''' Rebuilds the chart's source as a new DataSet holding a Results copy of the report grid and a
    ''' Summary copy of the summary grid; nothing happens while the chart is bound to a
    ''' PivotGridControl. UseView is only passed on to ReplaceChartDataWithEmptyValues.
    ''' </summary>
    Private Sub ReplaceConnection(Optional UseView As Boolean = False)
        Try

            'load retrieved data into chart
            If TypeOf ChartControl1.DataSource Is DevExpress.XtraPivotGrid.PivotGridControl Then
            Else
                Dim ds As DataSet = CType(ChartControl1.DataSource, DataSet)
                If Not ds Is Nothing Then
                    ' Index 0 is removed once per table counted before the loop, so every table
                    ' goes even as the collection shrinks; with 3 tables, i runs 0 to 2 and each
                    ' pass removes the current first table.
                    For i As Integer = 0 To ds.Tables.Count - 1
                        ds.Tables.RemoveAt(0)
                    Next
                End If
                ChartControl1.DataSource = Nothing

                'setup new datasource for chart
                Dim MsDs As New DataSet
                Dim dtGridData As New DataTable
                Dim dtGridSummary As New DataTable

                ' A failure while reading the results grid is logged and otherwise ignored, which
                ' leaves MsDs without a Results table; the summary is still added and handed to the chart.
                Try
                    If TypeOf dvgReportResults.DataSource Is DataView Then
                        Dim dt As DataTable = dvgReportResults.DataSource.Table
                        ' A DataView source is copied from its table; a DataTable source is used
                        ' directly, so the rename below also renames the grid's own table.
                        dtGridData = dt.Copy
                    Else
                        dtGridData = DirectCast(dvgReportResults.DataSource, DataTable)
                    End If

                    dtGridData.TableName = "Results"
                    MsDs.Tables.Add(dtGridData.Copy)
                Catch ex As Exception
                    WriteLog(cRegKey, CurrentView.View.ViewName, "ReplaceConnections: " & ex.Message, False, "", "", 3109, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))

                End Try

                'add the summary
                If Not dvgSummary.DataSource Is Nothing Then
                    If TypeOf dvgSummary.DataSource Is DataView Then
                        ' The summary DataView's table is taken without copying, so its TableName
                        ' change applies to the grid's table too.
                        dtGridSummary = dvgSummary.DataSource.Table
                    Else
                        dtGridSummary = CType(dvgSummary.DataSource, DataTable)
                    End If

                    dtGridSummary.TableName = "Summary"
                    ' Only a copy is added because a DataTable can belong to one DataSet at a
                    ' time.
                    MsDs.Tables.Add(dtGridSummary.Copy)
                End If

                Try
                    ChartControl1.DataSource = MsDs
                Catch ex As Exception
                    ' When binding fails, the table name is read from the text after Table=" in
                    ' the exception message; if that marker is missing, tbl(1) throws and the
                    ' outer handler runs.
                    Dim tbl() As String = Split(ex.Message, "Table=""")
                    ReplaceChartDataWithEmptyValues(MsDs, tbl(1), UseView, False)
                End Try

            End If
        Catch ex As Exception
            WriteLog(cRegKey, CurrentView.View.ViewName, "ReplaceConnections: " & ex.Message, False, "", "", 3109, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))

            ' Any failure in the rebuild is logged with code 3109 and reported as an invalid
            ' connection.
            Dim dlb As DialogResult = XtraMessageBox.Show("Invalid Connection. Replace Connection Failed because the new connection points to the wrong table or table is missing.", "")

        End Try

    End Sub

#End Region

#Region "Display Ads"


#End Region

End Class
End Namespace
