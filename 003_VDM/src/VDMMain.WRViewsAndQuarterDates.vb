' Switches the form between ribbon pages and handles opening, publishing and batch-upgrading views
' through WRServices and WR dialogs. It also binds the stored datasets of completed runs into the
' detail and summary grids, and inserts date macro tokens into the filter tree. An open runs in
' this order: the connection and open-window checks, the save prompt, ResetFormAll, loading the
' view into RunInfo.View, and then SetAndCreateStatement. Binding writes to the same shared state
' each time: RunInfo, AppConnections.BindingTable and BindingTableFiltered, dsVoV,
' dtSummaryFiltered, SummaryBindingTable and the grid DataSources. Option Compare Text makes every
' = and <> between strings in this file ignore letter case, so "success" matches "Success".
Option Compare Text

Imports Newtonsoft.Json
Imports System.IO
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls

Partial Public Class VDMMain
    Inherits RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Only the job page and the calendar options page react here; any other selected page leaves
    ''' the frames and labels unchanged. For each of these pages the matching nav bar item is made
    ''' bold after ResetNavBarItems clears the others. Its FontSizeDelta is set to zero while the
    ''' bold font is built from the current font, then set back to the delta from heightscale.
    ''' </summary>
    Private Sub RibbonControl_SelectedPageChanged(sender As Object, e As EventArgs) Handles RibbonControl.SelectedPageChanged
        If RibbonControl.SelectedPage Is RbnPageSchedulerJob Then
            HideButtons()
            NavigationFrameMain.SelectedPage = NavPageAutoScheduler
            NavFrameAS.SelectedPage = NavPaneParameters
            lblSelectedPage.Text = "Job"
            ResetNavBarItems()
            NbiScheduleJob.Appearance.FontSizeDelta = 0
            NbiScheduleJob.Appearance.Font = New Font(NbiScheduleJob.Appearance.Font, FontStyle.Bold)
            NbiScheduleJob.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)
            SetASJobSplitter()
        ElseIf RibbonControl.SelectedPage Is RbnPageCalendarOptions Then
            HideButtons()
            NavigationFrameMain.SelectedPage = NavPageAutoScheduler
            NavFrameAS.SelectedPage = NavPaneASSetup
            lblSelectedPage.Text = "Scheduler"
            ResetNavBarItems()
            nbiAutoScheduler.Appearance.FontSizeDelta = 0
            nbiAutoScheduler.Appearance.Font = New Font(nbiAutoScheduler.Appearance.Font, FontStyle.Bold)
            nbiAutoScheduler.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)
            ' The calendar is refreshed only while the scheduler is in use or the service is
            ' running. Otherwise the setup pane shows whatever the calendar already holds.
            If SchedulerInUse Or RunInfo.ServiceRunning Then
                RefreshCalendar()
            End If
        End If
    End Sub

    Private Sub PropertyGridAll_CellValueChanging(sender As Object, e As DevExpress.XtraVerticalGrid.Events.CellValueChangedEventArgs) Handles PropertyGridAll.CellValueChanging
    End Sub

    ''' <summary>
    ''' The publish dialog is shown modally, and any exception it raises is reported in a message
    ''' box and not thrown further.
    ''' </summary>
    Private Sub BtnPublishWR_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPublishWR.ItemClick
        Try
            Dim f As New WRPublish()
            f.ShowDialog()
        Catch ex As Exception
            XtraMessageBox.Show("Error publishing report: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Each guard failure shows a message and leaves with Exit Sub, which also skips the
    ''' ResetTVFilesImages and PrepBadges calls at the end. With unsaved changes, Cancel opens
    ''' nothing but still falls through to those calls. Yes saves first and goes on only if the save
    ''' dialog was not cancelled. No discards the changes and opens at once.
    ''' </summary>
    Private Sub OpenWRCompletedViewProcess()
        Dim saveChoice As DialogResult
        If AppConnections.Connections.Count = 0 Then
            XtraMessageBox.Show("Please select a connection before opening a view.")
            Exit Sub
        ElseIf FinishedReporting.Visible Then
            XtraMessageBox.Show("Please close Finished Reports before opening another view.")
            Exit Sub
        ElseIf Visualize.Visible Then
            XtraMessageBox.Show("Please close Visualize before opening another view.")
            Exit Sub
        Else
            If ViewChangesMade Then
                saveChoice = ShowSaveChangesPrompt(False)
                Select Case saveChoice
                    Case Windows.Forms.DialogResult.Cancel
                        Exit Select
                    Case Windows.Forms.DialogResult.Yes
                        ' PerformClick runs the save handler before the next line runs, so
                        ' SaveFileDialogCanceled is read after that save has finished.
                        iSave.PerformClick()
                        If SaveFileDialogCanceled Then
                            Exit Select
                        Else
                            ResetFormAll("report_form_reset")
                            WROpenCompleted()
                        End If
                    Case Windows.Forms.DialogResult.No
                        ResetFormAll("report_form_reset")
                        WROpenCompleted()
                End Select
            Else
                ResetFormAll("report_form_reset")
                WROpenCompleted()
            End If
        End If

        If VDMSettings.MultipleDatabase Then
            ResetTVFilesImages()
        End If
        PrepBadges()
    End Sub

    ''' <summary>
    ''' Follows the same guard and save-prompt rules as OpenWRCompletedViewProcess but shows the
    ''' WROpen picker. The form is reset before the picker opens, so closing the picker without a
    ''' choice still leaves a reset, empty form. An empty SelectedReport means no view was chosen
    ''' and nothing is loaded.
    ''' </summary>
    Private Sub OpenWRViewProcess()
        Dim saveChoice As DialogResult

        If AppConnections.Connections.Count = 0 Then
            XtraMessageBox.Show("Please select a connection before opening a view.")
            Exit Sub
        ElseIf FinishedReporting.Visible Then
            XtraMessageBox.Show("Please close Finished Reports before opening another view.")
            Exit Sub
        ElseIf Visualize.Visible Then
            XtraMessageBox.Show("Please close Visualize before opening another view.")
            Exit Sub
        Else
            If ViewChangesMade Then
                saveChoice = ShowSaveChangesPrompt(False)
                Select Case saveChoice
                    Case Windows.Forms.DialogResult.Cancel
                        Exit Select
                    Case Windows.Forms.DialogResult.Yes
                        iSave.PerformClick()
                        If SaveFileDialogCanceled Then
                            Exit Select
                        Else
                            ResetFormAll("report_form_reset")
                            Dim viewsForm As New WROpen()
                            viewsForm.ShowDialog()
                            If viewsForm.SelectedReport = "" Then
                                Exit Select
                            End If
                            OpenSelectedQuaneVoView(viewsForm.SelectedReport)
                        End If
                    Case Windows.Forms.DialogResult.No
                        ResetFormAll("report_form_reset")
                        Dim viewsForm As New WROpen()
                        viewsForm.ShowDialog()
                        If viewsForm.SelectedReport = "" Then
                            Exit Select
                        End If
                        OpenSelectedQuaneVoView(viewsForm.SelectedReport)
                End Select
            Else
                ResetFormAll("report_form_reset")
                Dim viewsForm As New WROpen()
                viewsForm.ShowDialog()
                If viewsForm.SelectedReport <> "" Then
                    OpenSelectedQuaneVoView(viewsForm.SelectedReport)
                End If
            End If
        End If

        If VDMSettings.MultipleDatabase Then
            ResetTVFilesImages()
        End If
        PrepBadges()
    End Sub

    ''' <summary>
    ''' Fetches the view text from the selected connection and splits it into lines. vbCrLf is tried
    ''' before vbLf, so a CRLF pair is removed as one delimiter and no line keeps a trailing
    ''' carriage return. RemoveEmptyEntries drops blank lines, so "a" CRLF CRLF "b" becomes the two
    ''' lines "a" and "b". If LoadView returns Nothing, the form is left as the reset left it.
    ''' </summary>
    Private Sub OpenSelectedQuaneVoView(selectedReport As String)
        Dim strDelimiters() = {vbCrLf, vbLf}
        Dim strSplitResult() = WRServices.WROpenReport(AppConnections.ReturnConnection(AppConnections.SelectedConnection), selectedReport).Result.Split(strDelimiters, StringSplitOptions.RemoveEmptyEntries)
        Dim openedView As ViewInfo = CustomView.LoadView(selectedReport, False, False, strSplitResult)
        If Not (openedView Is Nothing) Then
            ' The extension test is upper-cased, so ".vdmv" and ".VDMV" both take the
            ' view-of-views path, as does any view flagged IsVoV. A plain view clears VoVJobName
            ' so later code does not treat it as part of a view-of-views job.
            If Path.GetExtension(openedView.ViewName).ToUpper = ".VDMV" OrElse openedView.IsVoV Then
                OpenSelectedQuaneVoVoV(openedView)
            Else
                VoVJobName = ""
                RunInfo.View = openedView
                SetAndCreateStatement()
                SetConnectionStatusAndInfo(AppConnections.ReturnConnection(AppConnections.SelectedConnection), False)
                ribbonPageExportNoPreview.Enabled = True
            End If
            ' The opened view is marked as changed and the title gets a trailing asterisk, because
            ' it came from the server and has not been saved locally.
            OpenedVDMFile = True
            ChangesMade()
            Me.Text = GetFormText(openedView.ViewName) & "*"
        End If
    End Sub

    ''' <summary>
    ''' A non-empty view name becomes both CQVFileName and VoVJobName. An empty name clears only
    ''' VoVJobName and leaves CQVFileName as it was. The datasets and binding tables are replaced
    ''' with new empty ones, and the filter, group, summary and sort trees are reset, so no result
    ''' or layout from the previous view survives.
    ''' </summary>
    Private Sub OpenSelectedQuaneVoVoV(openedView As ViewInfo)
        Dim strName As String = If(openedView.ViewName, "")
        If strName <> "" Then
            CQVFileName = strName
            VoVJobName = strName
        Else
            VoVJobName = ""
        End If
        HasSavedData = False
        dsVoV = New DataSet
        AppConnections.BindingTable = New DataTable
        AppConnections.BindingTableFiltered = New DataTable
        dtSummaryFiltered = New DataTable
        SummaryBindingTable = New DataTable
        openedView.IsVoV = True
        RunInfo.View = openedView
        RunInfo.VoV = openedView
        RunInfo.IsVoV = True
        RunInfo.MultiQuery = False
        CmbMultiQuery.Visible = False

        SetConnectionStatusAndInfo(AppConnections.ReturnConnection(AppConnections.SelectedConnection), False)
        ribbonPageExportNoPreview.Enabled = True
        ResetTLFilter(True)
        ResetTLGroup(True)
        ResetTLSummary(True)
        ResetTLSort(True)
        txtFilterStatement.Text = ""

        ' Saved data is loaded through BeginInvoke, so it runs after the current handler chain
        ' returns, including the caller's title and ChangesMade updates. CQVFileName is copied
        ' into loadedFileName first, so the deferred call uses the name as it was here.
        ' BindVoVDataSet runs only when GetLoadedDataSet returns True.
        If ReportHasLoadedDataSet(RunInfo.VoV) Then
            Dim loadedFileName As String = CQVFileName
            BeginInvoke(New MethodInvoker(Sub()
                                              If GetLoadedDataSet(RunInfo.VoV, AppConnections.ReturnConnection(AppConnections.SelectedConnection), dsVoV, loadedFileName) Then
                                                  BindVoVDataSet()
                                              End If
                                          End Sub))
        End If
    End Sub

    Private Sub BtnOpenWR_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnOpenWR.ItemClick
        Try
            OpenWRViewProcess()
        Catch ex As Exception
            ' Any exception is shown in a message, as Publish does.
            XtraMessageBox.Show("Error - " + ex.Message)
        End Try
    End Sub

    Private Sub BtnSaveWR_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSaveWR.ItemClick
        Try
            Dim strWRSplit = QuaneVoVersion.ToString.Split(".")
            Dim strVerSplit = AppVersion.ToString.Split(".")
            Dim wrVersion As New Version(strWRSplit(0) & "." & strWRSplit(1) & "." & strWRSplit(2))
            Dim vdmVersion As New Version(strVerSplit(0) & "." & strVerSplit(1) & "." & strVerSplit(2))
            WriteLog(ProcessID, CQVFileName, "Uploading view to WR", False, "UploadWR", "Info", 11775, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)

            Dim blnProceed As Boolean = True

            ' A remote version of 0.0.0 only shows an explanation. blnProceed stays True, so the
            ' save and upload still run afterwards.
            If wrVersion <> vdmVersion Then
                If wrVersion.ToString = "0.0.0" Then
                    XtraMessageBox.Show("QuaneVo version is reading 0.0.0.  Please make sure your QuaneVo connection has an associated profile.  To add publisher connection profiles, manage the user account inside of QuaneVo.")
                ElseIf wrVersion > vdmVersion Then
                    ' Whichever version is higher, the user must answer Yes to go on. Any other
                    ' response, or closing the box, sets blnProceed to False and nothing is saved
                    ' or uploaded.
                    Dim viewFound As New VDMYesNoMessageBox
                    viewFound.LabelControl1.Text = $"Your version of QuaneVo({wrVersion.ToString}) is higher than your local version of {Application.ProductName}({vdmVersion.ToString}).{vbCrLf}{vbCrLf}Please update {Application.ProductName} to match QuaneVo. If you do not, there may be challenges read/executing views.{vbCrLf}{vbCrLf}Would you like to continue?"
                    viewFound.YesNoType = "Search View"
                    viewFound.ShowDialog()
                    If Not viewFound.Response = "Yes" Then
                        blnProceed = False
                    End If
                ElseIf vdmVersion > wrVersion Then
                    Dim viewFound As New VDMYesNoMessageBox
                    viewFound.LabelControl1.Text = $"Your version of {Application.ProductName}({vdmVersion.ToString}) is higher than your QuaneVo installation({wrVersion.ToString}).{vbCrLf}{vbCrLf} Please update QuaneVo to match {Application.ProductName}. If you do not, there may be challenges read/executing views.{vbCrLf}{vbCrLf}Would you like to continue?"
                    viewFound.YesNoType = "Search View"
                    viewFound.ShowDialog()
                    If Not viewFound.Response = "Yes" Then
                        blnProceed = False
                    End If
                End If
            End If
            ' The view is saved before it is read, because the upload text comes from the file at
            ' RunInfo.ReturnView.ViewName. Edits not yet written to that file would be missing
            ' from the upload. A cancelled save dialog ends the whole upload.
            If blnProceed Then
                WriteLog(ProcessID, CQVFileName, "Saving View prior to upload.", False, "UploadWR", "Info", 11776, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                iSave.PerformClick()
                If SaveFileDialogCanceled Then Exit Sub
                Dim strConvertedView As String = WRPublish.SanitizeUploadedViewText(File.ReadAllLines(RunInfo.ReturnView.ViewName))
                ' A connection test result other than "Success" causes one reopen of the selected
                ' connection. The publish call is made afterwards whatever the reopen did.
                If WRServices.WRTestConnection(AppConnections.ReturnConnection(AppConnections.SelectedConnection)) <> "Success" Then
                    AppConnections.ReOpenConnection(AppConnections.SelectedConnection)
                End If
                Dim strResult = WRServices.WRPublishReport(AppConnections.ReturnConnection(AppConnections.SelectedConnection), strConvertedView)
                ' On "Success" the message names the view without its folder or extension,
                ' together with the connection name. Any other result text is shown to the user as
                ' returned.
                If strResult = "Success" Then
                    XtraMessageBox.Show("The view: " & Path.GetFileNameWithoutExtension(RunInfo.ReturnView.ViewName) & " was successfully uploaded to: " & AppConnections.ReturnConnection(AppConnections.SelectedConnection).ConnectionName)
                Else
                    XtraMessageBox.Show(strResult)
                End If
            End If
        Catch ex As Exception
            ' Any failure while reading versions, saving, reading the file or publishing is logged
            ' under UploadWR and then shown in a message box.
            WriteLog(ProcessID, CQVFileName, "Error publishing view.", False, "UploadWR", "Info", 11777, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            XtraMessageBox.Show("Error publishing report: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Calls the nav bar handler and then the ribbon page handler, so on the job or calendar
    ''' options page the ribbon handler's frame and label choice is applied last.
    ''' </summary>
    Public Sub RefreshCurrentNavigationState()
        NavBarMain_SelectedItemChanged(NavBarMain, Nothing)
        RibbonControl_SelectedPageChanged(RibbonControl, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The explanation box appears before the converter form opens. Using disposes the form after
    ''' its modal session ends.
    ''' </summary>
    Private Sub BtnBatchConvertFR_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnBatchConvertFR.ItemClick
        Try
            XtraMessageBox.Show(Me, "Batch Upgrade FR upgrades Finished Report serialization in the selected views to the latest format and saves the updated views to the output folder you choose.", "Batch Upgrade FR", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Using frmBatchConvert As New FinishedReportBatchConvertForm()
                frmBatchConvert.ShowDialog()
            End Using
        Catch ex As Exception
            XtraMessageBox.Show("Error opening batch Finished Report upgrade: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' An empty SelectedReport skips all loading, but the picker is still disposed at the end. The
    ''' completed report is fetched by name and storage ID, and its message is logged. Its stored
    ''' data and parameters are then deserialized with a DataSetConverter built on
    ''' TypeInferringDataTableConverter. The view itself is loaded from the returned view text, not
    ''' from a local file.
    ''' </summary>
    Private Sub WROpenCompleted()
        Dim completedResults As New WROpenCompleted()
        completedResults.ShowDialog()
        If completedResults.SelectedReport <> "" Then
            Dim completedReport As OpenCompletedResult = WRServices.WROpenCompletedReport(AppConnections.ReturnConnection(AppConnections.SelectedConnection), completedResults.SelectedReport, completedResults.SelectedStorageID)
            WriteLog(ProcessID, CQVFileName, completedReport.Message, False, "WROpenCompleted", "Info", 11475, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            Dim strDelimiters() = {vbLf, vbCrLf}
            Dim strSplitResult() = completedReport.View.Split(strDelimiters, StringSplitOptions.RemoveEmptyEntries)
            Dim serializerSettings = New JsonSerializerSettings With {.Converters = {New DataSetConverter(Of TypeInferringDataTableConverter)()}}
            Dim completedData As DataSet = DeserializeCompletedDataSet(completedReport, serializerSettings)
            Dim completedParameters As List(Of WRCompletedParameters) = JsonConvert.DeserializeObject(Of List(Of WRCompletedParameters))(completedReport.Parameters, serializerSettings)
            VoVJobName = ""
            RunInfo.View = CustomView.LoadView(completedResults.SelectedReport, False, False, strSplitResult)
            SetAndCreateStatement()
            SetConnectionStatusAndInfo(AppConnections.ReturnConnection(AppConnections.SelectedConnection), False)
            ribbonPageExportNoPreview.Enabled = True
            ' Copies each stored parameter value onto the view parameter with the same name,
            ' compared without case under Option Compare Text. Only the first matching name is
            ' used. For example, if the view has A and B and the stored list holds only B, then
            ' only B changes and A keeps the value the view loaded with.
            For paras = 0 To RunInfo.View.Parameters.Count - 1
                For viewParas = 0 To completedParameters.Count - 1
                    If RunInfo.View.Parameters(paras).Name = completedParameters(viewParas).Name Then
                        RunInfo.View.Parameters(paras).Value = completedParameters(viewParas).QueryValue
                        Exit For
                    End If
                Next
            Next
            OpenedVDMFile = True
            ChangesMade()
            Me.Text = GetFormText(RunInfo.View.ViewName) & "*"
            ' Chooses one binding path, checked in this order: view-of-views, then a multi-query
            ' result, then a plain result. In the plain case table 0 fills the detail grid and
            ' table 1, if present, fills the summary grid. Data that is Nothing or has no tables
            ' binds nothing, and the grids keep what the reset left.
            If RunInfo.View.IsVoV Then
                BindCompletedVoVDataSet(completedData)
            ElseIf IsCompletedMultiQueryDataSet(RunInfo.View, completedData) Then
                BindCompletedMultiQueryDataSet(completedData)
            ElseIf Not completedData Is Nothing AndAlso completedData.Tables.Count > 0 Then
                dvgReportResults.DataSource = completedData.Tables(0)
                AppConnections.BindingTable = completedData.Tables(0)
                AppConnections.BindingTableFiltered = completedData.Tables(0)
                ApplyDetailDataTypeImages(completedData.Tables(0))
                If completedData.Tables.Count > 1 Then
                    dvgSummary.DataSource = completedData.Tables(1)
                    dtSummaryFiltered = completedData.Tables(1)
                    ApplySummaryDataTypeImages(completedData.Tables(1))
                End If
                ApplyBestFitAllOnTableSelection(True, completedData.Tables.Count > 1)
            End If
            SetAsterisks()
            ShowDetailsTabForLoadedData()
        End If
        completedResults.Dispose()
    End Sub

    ''' <summary>
    ''' Prefers OutputXml, which is read with XmlReadMode.ReadSchema, so an inline schema in the XML
    ''' sets the column types. It falls back to the JSON in Output, and to an empty DataSet when
    ''' both are blank or the result itself is Nothing. The JSON step can still return Nothing for a
    ''' literal null, which is why callers test for Nothing.
    ''' </summary>
    Private Function DeserializeCompletedDataSet(completedResult As OpenCompletedResult, settings As JsonSerializerSettings) As DataSet
        If completedResult Is Nothing Then
            Return New DataSet
        End If
        If Not String.IsNullOrWhiteSpace(completedResult.OutputXml) Then
            Dim dsCompleted As New DataSet
            Using reader As New StringReader(completedResult.OutputXml)
                dsCompleted.ReadXml(reader, XmlReadMode.ReadSchema)
            End Using
            Return dsCompleted
        End If
        If String.IsNullOrWhiteSpace(completedResult.Output) Then
            Return New DataSet
        End If
        Return JsonConvert.DeserializeObject(Of DataSet)(completedResult.Output, settings)
    End Function

    ''' <summary>
    ''' Always marks RunInfo as a view-of-views run with multi-query off. Empty or missing data
    ''' replaces the shared tables with new empty ones and returns without binding anything.
    ''' </summary>
    Private Sub BindCompletedVoVDataSet(CompletedData As DataSet)
        RunInfo.VoV = RunInfo.View
        RunInfo.IsVoV = True
        RunInfo.MultiQuery = False
        CmbMultiQuery.Visible = False

        If CompletedData Is Nothing OrElse CompletedData.Tables.Count = 0 Then
            dsVoV = New DataSet
            AppConnections.BindingTable = New DataTable
            AppConnections.BindingTableFiltered = New DataTable
            dtSummaryFiltered = New DataTable
            SummaryBindingTable = New DataTable
            Return
        End If

        ' A BuildDataSet view without UnionAll and without report tables fills CmbVoVViews with
        ' one entry per job. An entry is the job's ViewName, an underscore and its VoVSummaryType,
        ' so view "A" with type "B" becomes "A_B". When entries exist, the method selects the
        ' first and returns without binding the primary tables itself. With no jobs it falls back
        ' to the primary-table binding.
        If RunInfo.VoV.VoVOption = "BuildDataSet" AndAlso Not RunInfo.VoV.VoVSettings.UnionAll AndAlso RunInfo.VoV.ReportTables.Count = 0 Then
            dsVoV = CopyDataSet(CompletedData, "VDMCompletedVoV")

            CmbVoVViews.Properties.Items.Clear()
            For i = 0 To RunInfo.VoV.VoVJobs.Count - 1
                Dim newItem As New ImageListBoxItem
                newItem.ImageOptions.ImageIndex = ParameterLibraryRenameMenuImageIndex
                If RunInfo.VoV.VoVOption = "SingleSummary" Then
                    newItem.Value = Path.GetFileName(RunInfo.VoV.VoVJobs(i).ViewName)
                Else
                    newItem.Value = RunInfo.VoV.VoVJobs(i).ViewName & "_" & RunInfo.VoV.VoVJobs(i).VoVSummaryType
                End If
                CmbVoVViews.Properties.Items.Add(newItem.Value)
            Next
            CmbVoVViews.Visible = CmbVoVViews.Properties.Items.Count > 0
            If CmbVoVViews.Properties.Items.Count > 0 Then
                CmbVoVViews.SelectedIndex = 0
                Return
            End If

            BindCompletedVoVPrimaryTables(CompletedData)
            Return
        End If

        dsVoV = CopyDataSet(CompletedData, "VDMCompletedVoV")
        BindCompletedVoVPrimaryTables(CompletedData)
    End Sub

    ''' <summary>
    ''' Picks the detail table by the name "Details", or else table 0, and the summary table by the
    ''' name "Summary", or else table 1. For example, tables named T1 and T2 bind T1 as detail and
    ''' T2 as summary, and a single table binds only the detail grid. The grids are bound to the
    ''' tables of CompletedData itself, not to the dsVoV copy. The saved grid, pivot and chart
    ''' layouts are applied after the data is in place.
    ''' </summary>
    Private Sub BindCompletedVoVPrimaryTables(CompletedData As DataSet)
        Dim primaryDetail As DataTable = Nothing
        Dim primarySummary As DataTable = Nothing
        If CompletedData.Tables.Contains("Details") Then
            primaryDetail = CompletedData.Tables("Details")
        ElseIf CompletedData.Tables.Count > 0 Then
            primaryDetail = CompletedData.Tables(0)
        End If
        If CompletedData.Tables.Contains("Summary") Then
            primarySummary = CompletedData.Tables("Summary")
        ElseIf CompletedData.Tables.Count > 1 Then
            primarySummary = CompletedData.Tables(1)
        End If

        If Not primaryDetail Is Nothing Then
            dvgReportResults.DataSource = primaryDetail
            AppConnections.BindingTable = primaryDetail
            AppConnections.BindingTableFiltered = primaryDetail
            RunInfo.DetailCount = primaryDetail.Rows.Count
            ApplyDetailDataTypeImages(primaryDetail)
        End If

        If Not primarySummary Is Nothing Then
            dvgSummary.DataSource = primarySummary
            dtSummaryFiltered = primarySummary
            SummaryBindingTable = primarySummary
            RunInfo.SummaryCount = primarySummary.Rows.Count
            ApplySummaryDataTypeImages(primarySummary)
        End If

        ApplyVoVMemStream()
        ApplyPivotMemStream(RunInfo.VoV)
        ApplyChartMemStream(RunInfo.VoV)
        ApplyBestFitAllOnTableSelection(Not primaryDetail Is Nothing, Not primarySummary Is Nothing)
    End Sub

    ''' <summary>
    ''' Returns True only when all of these hold: there is more than one table, the view uses the
    ''' advanced query, it has a non-empty MultiQuerySplitter, and that splitter appears anywhere in
    ''' the advanced SQL, in any letter case. If the view holds no advanced SQL, the text is read
    ''' from the editor instead, and a failed read counts as no text, which gives False.
    ''' </summary>
    Private Function IsCompletedMultiQueryDataSet(Report As ViewInfo, CompletedData As DataSet) As Boolean
        If Report Is Nothing OrElse CompletedData Is Nothing OrElse CompletedData.Tables.Count <= 1 Then
            Return False
        End If
        If Not Report.UseAdvancedQuery Then
            Return False
        End If

        Dim splitter As String = If(Report.MultiQuerySplitter, "")
        If splitter = "" Then
            Return False
        End If

        Dim advancedDetails As String = If(Report.AdvancedDetails, "")
        If advancedDetails = "" Then
            Try
                advancedDetails = ReadAdvancedQueryEditorSqlText()
            Catch ex As Exception
                advancedDetails = ""
            End Try
        End If

        Return advancedDetails.IndexOf(splitter, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' The copied dataset lists every table name in CmbMultiQuery in table order, and only the
    ''' first table is bound to the detail grid. No summary table is bound, so the best-fit call
    ''' passes False for the summary. The caller only comes here with more than one table, so in
    ''' practice the combo is shown.
    ''' </summary>
    Private Sub BindCompletedMultiQueryDataSet(CompletedData As DataSet)
        RunInfo.MultiQueryDS = CopyDataSet(CompletedData, "AllResults")
        RunInfo.MultiQuery = RunInfo.MultiQueryDS.Tables.Count > 0

        CmbMultiQuery.Properties.Items.Clear()
        For Each dt As DataTable In RunInfo.MultiQueryDS.Tables
            CmbMultiQuery.Properties.Items.Add(dt.TableName)
        Next

        If RunInfo.MultiQuery Then
            Dim firstTable As DataTable = RunInfo.MultiQueryDS.Tables(0)
            CmbMultiQuery.Text = firstTable.TableName
            CmbMultiQuery.Visible = True
            dvgReportResults.DataSource = firstTable
            AppConnections.BindingTable = firstTable
            AppConnections.BindingTableFiltered = firstTable
            RunInfo.DetailCount = firstTable.Rows.Count
            ApplyDetailDataTypeImages(firstTable)
            ApplyBestFitAllOnTableSelection(True, False)
        Else
            CmbMultiQuery.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Errors from the completed-report open are written to the log only. The user sees no message
    ''' box for them.
    ''' </summary>
    Private Sub BtnWROpenCompleted_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnWROpenCompleted.ItemClick
        Try
            OpenWRCompletedViewProcess()
        Catch ex As Exception
            WriteLog(ProcessID, CQVFileName, "Error opening completed report: " & ex.Message, False, "OpenConnection", "Error", 11471, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Opens the connection settings form modally.
    ''' </summary>
    Private Sub BtnWRAppSettings_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnWRAppSettings.ItemClick
        Dim f As New WRConnectionForm()
        f.ShowDialog()
    End Sub

    ''' <summary>
    ''' Adds a JSON text file as a data source through the shared AddTextDBFile routine, with an
    ''' empty second argument.
    ''' </summary>
    Private Sub BtnAddJSONFile_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAddJSONFile.ItemClick
        AddTextDBFile("JSON", "")
    End Sub

#Region "WR date macro filter trees"

    ''' <summary>
    ''' Writes the macro token into the third column (index 2) of the focused filter node and then
    ''' gives focus back to the tree. If no node is focused, the exception is swallowed and the
    ''' filter stays unchanged.
    ''' </summary>
    Private Sub BtnAtXQuarterYYearsAgo_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAtXQuarterYYearsAgo.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@XQuarterYYearsAgo")
            TLFilter.Focus()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same pattern as the button above, writing a different macro token into the same
    ''' column of the focused node.
    ''' </summary>
    Private Sub BtnAtXQuarterYYearsOut_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAtXQuarterYYearsOut.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@XQuarterYYearsOut")
            TLFilter.Focus()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern again. Only the token text differs, and a missing focused node is silently
    ''' ignored.
    ''' </summary>
    Private Sub BtnAtXQuarterYYearsAgoEndDate_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAtXQuarterYYearsAgoEndDate.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@XQuarterYYearsAgoEndDate")
            TLFilter.Focus()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as the three buttons above, inserting the start-date form of the token.
    ''' </summary>
    Private Sub BtnAtXQuarterYYearsAgoStartDate_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAtXQuarterYYearsAgoStartDate.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@XQuarterYYearsAgoStartDate")
            TLFilter.Focus()
        Catch ex As Exception
        End Try
    End Sub

#End Region

End Class
