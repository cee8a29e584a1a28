' Handles the main form's reset, table-selection and save actions, all working on the shared
' GlobalVars.RunInfo state and the form's grids and data sets. Selecting an entry in
' lstReportFields binds matching tables from dsVoV to the detail and summary grids, then refills
' the form from the matching job. ISave_ItemClick sends the save to formulas, VoV queries, master
' jobs, profiles or plain views, depending on which navigation page is showing. After a save it
' clears ViewChangesMade and sets the form caption. Option Compare Text makes every = and <>
' string test in this file case-insensitive, but EndsWith and StartsWith are not affected.
Option Compare Text
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Net.Mail
Imports DevExpress.Accessibility
Imports DevExpress.Utils
Imports DevExpress.Utils.Serializing
Imports DevExpress.Utils.VisualEffects
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.BandedGrid.ViewInfo
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraPivotGrid.Data
Imports DevExpress.XtraPrinting.Drawing
Imports DevExpress.XtraReports.Native
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Columns
Imports DevExpress.XtraTreeList.Nodes

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Runs only while ProgressBar1 is hidden. For each source table it clears the highlight on
    ''' both ends of every link, then empties that table's links. After that it clears the table
    ''' list, redraws the linking panel, marks the view as changed and empties MDSLinkedFields. Any
    ''' error in the outer block is swallowed.
    ''' </summary>
    Private Sub BtnResetTables_Click(sender As Object, e As EventArgs) Handles btnResetTables.Click

        If ProgressBar1.Visibility = BarItemVisibility.Never Then
            Try
                For i As Integer = 0 To GlobalVars.RunInfo.View.VDMSourceTables.Count - 1
                    For d As Integer = 0 To GlobalVars.RunInfo.View.VDMSourceTables(i).Links.Count - 1
                        Try
                            ' The field control is looked up by name inside child 3 of the table's
                            ' panel. If a table or field control is missing, this throws, and the
                            ' inner Catch skips only that link so the rest still reset.
                            PanelLinking.Controls(GlobalVars.RunInfo.View.VDMSourceTables(i).Links(d).SourceTable).Controls(3).Controls(GlobalVars.RunInfo.View.VDMSourceTables(i).Links(d).SourceField).BackColor = Color.Transparent
                            PanelLinking.Controls(GlobalVars.RunInfo.View.VDMSourceTables(i).Links(d).DestinationTable).Controls(3).Controls(GlobalVars.RunInfo.View.VDMSourceTables(i).Links(d).DestinationField).BackColor = Color.Transparent
                        Catch ex As Exception
                        End Try
                    Next
                    ' Links are cleared only after their highlights are reset, because the lookup
                    ' above needs each link's table and field names.
                    GlobalVars.RunInfo.View.VDMSourceTables(i).Links.Clear()

                Next
                GlobalVars.RunInfo.View.VDMSourceTables.Clear()
                ResetLinkingFieldColors()
                PanelLinking.Invalidate()
                ChangesMade()

                GlobalVars.RunInfo.View.MDSLinkedFields.Clear()
            Catch ex As Exception
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Chooses the dsVoV tables from the suffix of the selected list entry, binds them to the grids
    ''' and rebuilds the columns. It then reloads the form from the VoV job whose view file name
    ''' matches. An entry with none of the three suffixes leaves both grids empty.
    ''' </summary>
    Private Sub SelectVoVDataSet()
        Dim ReportTableName As String = ""
        Dim ShowDetails As Boolean = False
        Dim ShowSummary As Boolean = False

        ' Both grids are unbound and their columns cleared first, so PopulateColumns below builds
        ' the columns only from the newly bound tables.
        dvgSummary.DataSource = Nothing
        dvgReportResults.DataSource = Nothing
        GridView1.Columns.Clear()
        GridView2.Columns.Clear()
        If lstReportFields.SelectedItem IsNot Nothing Then
            If lstReportFields.SelectedItem.ToString.EndsWith("Details") Then
                ' The suffix and one character before it are cut off, then any path and extension.
                ' Example: "Sales.vdm_Details" loses 8 characters to give "Sales.vdm", then
                ' "Sales", so the table bound is "Sales_Details".
                ReportTableName = lstReportFields.SelectedItem.ToString.Substring(0, lstReportFields.SelectedItem.ToString.Length - 8)
                ReportTableName = Path.GetFileNameWithoutExtension(ReportTableName)
                dvgReportResults.DataSource = dsVoV.Tables(ReportTableName & "_Details")
                dvgReportResults.MainView.RefreshData()
                NavigationFrameMain.SelectedPage = NavPageDetails
                NavBarMain.SelectedItem = NavBarItemView
                HideButtons()
                lblSelectedPage.Text = "Detail Data"
                ResetNavBarItems()
                nbiDetails.Appearance.FontSizeDelta = 0
                nbiDetails.Appearance.Font = New Font(nbiDetails.Appearance.Font, FontStyle.Bold)
                nbiDetails.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)
                tssRowCount.Caption = "Total Hits: " & dvgReportResults.MainView.DataRowCount
                ShowDetails = True
            ElseIf lstReportFields.SelectedItem.ToString.EndsWith("DetailsAndSummary") Then
                ReportTableName = lstReportFields.SelectedItem.ToString.Substring(0, lstReportFields.SelectedItem.ToString.Length - 18)
                ReportTableName = Path.GetFileNameWithoutExtension(ReportTableName)
                dvgReportResults.DataSource = dsVoV.Tables(ReportTableName & "_Details")
                dvgSummary.DataSource = dsVoV.Tables(ReportTableName & "_Summary")
                tssRowCount.Caption = "Total Hits: " & dvgReportResults.MainView.DataRowCount
                ShowDetails = True
                ShowSummary = True
            ElseIf lstReportFields.SelectedItem.ToString.EndsWith("Summary") Then
                ' Example: "Sales.vdm_Summary" minus 8 characters gives "Sales.vdm", then "Sales",
                ' so the table bound is "Sales_Summary".
                ReportTableName = lstReportFields.SelectedItem.ToString.Substring(0, lstReportFields.SelectedItem.ToString.Length - 8)
                ReportTableName = Path.GetFileNameWithoutExtension(ReportTableName)
                Me.dvgSummary.DataSource = dsVoV.Tables(ReportTableName & "_Summary")
                dvgSummary.MainView.RefreshData()
                NavigationFrameMain.SelectedPage = NavPageSummary
                HideButtons()
                lblSelectedPage.Text = "Summary Data"
                ResetNavBarItems()
                nbiSummary.Appearance.FontSizeDelta = 0
                nbiSummary.Appearance.Font = New Font(nbiSummary.Appearance.Font, FontStyle.Bold)
                nbiSummary.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)
                tssRowCount.Caption = "Total Hits: " & dvgSummary.MainView.DataRowCount
                ShowSummary = True
            End If

            CmbVoVViews.BringToFront()
            CmbVoVViews.Visible = True

            ' Columns are rebuilt on all three grids, including dvgSumDetail, which is not rebound
            ' in this method.
            dvgReportResults.MainView.PopulateColumns()
            dvgSummary.MainView.PopulateColumns()
            dvgSumDetail.MainView.PopulateColumns()

            ApplyBestFitAllOnTableSelection(ShowDetails, ShowSummary)
            ' The name is empty only when no suffix matched; in that case the first job, if there
            ' is one, fills the form. Otherwise every job whose view file name equals the table
            ' name, compared case-insensitively, is applied in order, so the last match wins.
            If ReportTableName = "" Then
                If GlobalVars.RunInfo.VoV.VoVJobs.Count > 0 Then
                    CustomView.PopulateFormFromView(GlobalVars.RunInfo.VoV.VoVJobs(0), True)
                End If
            Else
                For i As Integer = 0 To GlobalVars.RunInfo.VoV.VoVJobs.Count - 1

                    If ReportTableName = Path.GetFileNameWithoutExtension(GlobalVars.RunInfo.VoV.VoVJobs(i).ViewName) Then
                        CustomView.PopulateFormFromView(GlobalVars.RunInfo.VoV.VoVJobs(i), True)
                    End If
                Next
            End If

            ' Field formatting runs after the form is refilled, so it uses the view settings just
            ' loaded.
            FormatDataGridViews.FormatDVGFields(GlobalVars.RunInfo.View)

            ' Any advanced query text is cleared and turned off whenever a new table is selected.
            txtSQLAdvancedDetails.Text = ""
            chkUseAdvancedQuery.Checked = False

        End If

    End Sub

    ''' <summary>
    ''' Wired to SelectedValueChanged, so it also fires when the selection is changed by code.
    ''' </summary>
    Private Sub LstReportFields_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstReportFields.SelectedValueChanged
        Try
            ' And, not AndAlso, is used here, so every operand is evaluated. Any exception is
            ' reported by the Catch below. The table is loaded only for a built VoV data set
            ' outside single-view processing, Union All, report tables, scheduled runs and master
            ' jobs.
            If GlobalVars.RunInfo.VoV.ViewName <> "" And GlobalVars.RunInfo.VoV.VoVOption = "BuildDataSet" And CustomView.ProcessingVoVSingleView = False And dsVoV.Tables.Count > 0 And GlobalVars.RunInfo.VoV.VoVSettings.UnionAll = False And GlobalVars.RunInfo.VoV.ReportTables.Count = 0 Then
                If GlobalVars.RunInfo.VoV.VoVSettings.UnionAll = False AndAlso GlobalVars.RunInfo.Schedule = False AndAlso GlobalVars.RunInfo.MasterJob = False Then
                    SelectVoVDataSet()
                End If

            End If

        Catch ex As Exception
            ' Any failure while binding the tables or refilling the form ends up here as a message
            ' box.
            XtraMessageBox.Show("Error loading the selected table. " & ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Empties the results by passing a new blank table to AppConnections.UpdateResults, and
    ''' replaces the summary and filtered tables with new empty ones. It then strips every removable
    ''' table from dsDrillDown and dsMTMDVG before resetting both.
    ''' </summary>
    Public Sub ResetDS()

        Dim DT As New DataTable()
        AppConnections.UpdateResults(DT)

        dtSummary = New DataTable()
        AppConnections.BindingTableFiltered = New DataTable()
        dtSummaryFiltered = New DataTable()
        ' Tables are removed one at a time from index 0 until the set is empty or one cannot be
        ' removed. Reset then clears what is left of the set.
        Do While dsDrillDown.Tables.Count > 0
            Dim Table As DataTable = dsDrillDown.Tables(0)
            If dsDrillDown.Tables.CanRemove(Table) Then
                dsDrillDown.Tables.Remove(Table)
            Else
                Exit Do
            End If
        Loop
        dsDrillDown.Reset()

        ' Same removal loop as above, applied to dsMTMDVG.
        Do While dsMTMDVG.Tables.Count > 0
            Dim Table As DataTable = dsMTMDVG.Tables(0)
            If dsMTMDVG.Tables.CanRemove(Table) Then
                dsMTMDVG.Tables.Remove(Table)
            Else
                Exit Do
            End If
        Loop
        dsMTMDVG.Reset()

    End Sub


    ''' <summary>
    ''' UseShellExecute lets the shell open the address with the default handler. Without it, .NET
    ''' Core's Process.Start would try to run the string as an executable.
    ''' </summary>
    Private Sub YouTubeToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Process.Start(New ProcessStartInfo() With {
                            .FileName = "http://www.youtube.com/VDMQuickView",
                            .UseShellExecute = True
                     })
    End Sub

    ''' <summary>
    ''' Turning client-side sorting on also turns off the summary-only view and unchecks its menu
    ''' item. Turning it off leaves the summary-only setting as it is.
    ''' </summary>
    Private Sub ChkClientSideSorting_Click(sender As Object, e As EventArgs) Handles chkClientSideSorting.ItemClick
        If chkClientSideSorting.Checked = True Then
            GlobalVars.RunInfo.View.CSSorting = True
            tssClientSideSorting.Caption = "CSS Enabled"
            GlobalVars.RunInfo.View.SummaryOnlyView = False
            SummaryOnlyViewToolStripMenuItem.Checked = False
        Else
            GlobalVars.RunInfo.View.CSSorting = False
            tssClientSideSorting.Caption = "CSS Disabled"
        End If
    End Sub

    Private Sub SupportToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SupportToolStripMenuItem.ItemClick
        Try
            ' A failure to open SupportURL is ignored without any message.
            Process.Start(New ProcessStartInfo() With {
                                .FileName = SupportURL,
                                .UseShellExecute = True
                         })
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the goal for one cash date. "Monthly" adds Goal1 and Goal2; any other type takes
    ''' Goal2 on Saturday or Sunday and Goal1 on other days. If that leaves the goal at zero or
    ''' below, Amt is used, scaled by WorkDays divided by UsedDays when UsedDays is positive.
    ''' Example: with monthly goals of 100 and 50 the result is 150.
    ''' </summary>
    Public Shared Function Goal(Type As String, CashDate As Date, UsedDays As Integer, WorkDays As Integer, Goal1 As Object, Goal2 As Object, Amt As Decimal) As Decimal
        Goal = 0
        ' Because of Option Compare Text, "monthly" in any letter case also takes this branch.
        If Type = "Monthly" Then
            ' For month end goals, we take 100% of total Goal amount for each day in the current period
            If Goal1 IsNot Nothing OrElse Goal2 IsNot Nothing Then
                If Goal2 Is Nothing Then
                    If Goal1 IsNot Nothing Then Goal = Goal1
                Else
                    If Goal1 IsNot Nothing Then
                        Goal = Goal1 + Goal2
                    Else
                        Goal = Goal2
                    End If
                End If
            End If
        Else            ' Otherwise take two goals divided in half on for the weekdays and the other for weekends
            ' Saturday and Sunday take Goal2, the other days Goal1. A missing goal leaves 0, and
            ' the fallbacks below then apply.
            If CashDate.DayOfWeek = DayOfWeek.Saturday OrElse CashDate.DayOfWeek = DayOfWeek.Sunday Then
                If Goal2 IsNot Nothing Then
                    Goal = Goal2
                End If
            Else
                If Goal1 IsNot Nothing Then
                    Goal = Goal1
                End If
            End If
        End If

        ' This will get hit on weekends only if we don't have a weekend goal.
        If Goal <= 0 AndAlso UsedDays <= 0 Then
            ' A negative goal also counts as missing here, because the test is <= 0, not = 0.
            Goal = Amt
        End If

        If Goal <= 0 AndAlso UsedDays > 0 Then
            ' The VB / operator divides in floating point, so nothing is truncated. Example:
            ' WorkDays 20, UsedDays 3 and Amt 10 give about 66.67. WorkDays 20, UsedDays 4 and Amt
            ' 10 give 50.
            Goal = (WorkDays / UsedDays) * Amt
        End If

        Return Goal
    End Function

    ''' <summary>
    ''' Saves whatever the current navigation page is editing. Formulas are written to a file, VoV
    ''' queries are saved through CustomView, master jobs are written as a job list, and profiles
    ''' are stored per field. Any other page saves the current view, asking for a file name when the
    ''' view has none.
    ''' </summary>
    Private Sub ISave_ItemClick(sender As Object, e As ItemClickEventArgs) Handles iSave.ItemClick
        If NavigationFrameMain.SelectedPage Is NavPageFormulas Then
            Try
                ' An empty function box defaults to COMPUTE before the line is written.
                If cmbFormulaFunction.EditValue = "" Then
                    cmbFormulaFunction.EditValue = "COMPUTE"
                End If
                Dim SaveFrequency As String = ""
                Dim SaveType As String = ""

                If chkDetailFormula.Checked = True Then
                    SaveFrequency = "Detail"
                End If
                ' If both boxes are checked, Summary wins because it is assigned second. If
                ' neither is checked, the field is saved empty.
                If chkSummaryFormula.Checked = True Then
                    SaveFrequency = "Summary"
                End If
                SaveType = "None"
                If SaveType.StartsWith(",") Then
                    SaveType = Mid(SaveType, 2, SaveType.Length)
                End If
                ' The path is the formulas directory, then the selected connection's database
                ' name, a backslash and the formula name. This StreamWriter constructor overwrites
                ' any existing file of that name.
                Dim sw2 As New StreamWriter(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(AppConnections.SelectedConnection) & "\" & txtFormulaName.Text)
                ' Writes one line of six fields separated by "!!": the @VDM.-prefixed name,
                ' function, formula text, data type, save type and frequency.
                sw2.WriteLine("@VDM." & txtFormulaName.Text & "!!" & cmbFormulaFunction.EditValue & "!!" & txtFormula.Text & "!!" & cmbDataType.EditValue & "!!" & SaveType & "!!" & SaveFrequency)
                sw2.Close()
                XtraMessageBox.Show("Your Formula as been saved successfully.", "Formula Saved")
                ResetFormFormulas()
            Catch ex As Exception
                XtraMessageBox.Show("Error saving Formula. " & ex.Message, "Error Saving Formula")
            End Try


        ElseIf NavigationFrameMain.SelectedPage Is NavPageViewOfViews Then
            CheckVoVConditions()
            ' The save goes ahead only when VoVChecked is True after CheckVoVConditions has run.
            If VoVChecked = True Then
                GlobalVars.CurrentVoVBuilder.VoVSummaryType = GlobalVars.CurrentVoVBuilder.VoVSettings.VoVOption
                ' The connection list is rebuilt on every save. Each job with a connection adds
                ' one "viewfile||connection" entry, using the view's file name without its folder.
                GlobalVars.CurrentVoVBuilder.ViewConnectionList.Clear()

                For i As Integer = 0 To GlobalVars.CurrentVoVBuilder.VoVJobs.Count - 1
                    GlobalVars.CurrentVoVBuilder.VoVJobs(i).VoVSummaryType = GlobalVars.CurrentVoVBuilder.VoVJobs(i).VoVViewSettings.Type
                    If GlobalVars.CurrentVoVBuilder.VoVJobs(i).VoVViewSettings.Connection <> "" Then
                        GlobalVars.CurrentVoVBuilder.ViewConnectionList.Add(Path.GetFileName(GlobalVars.CurrentVoVBuilder.VoVJobs(i).ViewName) & "||" & GlobalVars.CurrentVoVBuilder.VoVJobs(i).VoVViewSettings.Connection)
                    End If
                Next

                ' A VoV that already has a file is saved in place, passing the current VoVRebuilt
                ' flag. Otherwise a dialog asks for a path, the grids are cleared, and the save
                ' always passes True.
                If SelectedVoV <> "" Then
                    CustomView.SaveVoVQuery(GlobalVars.CurrentVoVBuilder, VoVRebuilt, False)
                    Me.Text = GetFormText(GlobalVars.CQVFileName)
                    ViewChangesMade = False
                    iSaveAs.Enabled = True
                Else
                    sfdVoV.Filter = "VoV Queries (*.vdmv)|*.vdmv"
                    sfdVoV.InitialDirectory = VDMSettings.DefaultViewDirectory
                    sfdVoV.FileName = SelectedVoV
                    If sfdVoV.ShowDialog() <> Windows.Forms.DialogResult.Cancel Then
                        GlobalVars.CurrentVoVBuilder.ViewName = sfdVoV.FileName
                        ClearDvgs()
                        CustomView.SaveVoVQuery(GlobalVars.CurrentVoVBuilder, True, False)
                        GlobalVars.CQVFileName = Path.GetFileNameWithoutExtension(sfdVoV.FileName)
                        Me.Text = GetFormText(GlobalVars.CQVFileName)
                        ViewChangesMade = False
                        SelectedVoV = sfdVoV.FileName
                        iSaveAs.Enabled = True
                    End If
                End If
            End If
        ElseIf NavigationFrameMain.SelectedPage Is NavPageMasterJob Then

            If SelectedMasterJob <> "" Then
                Dim s As String = ""
                ' Each job name gets a "!!MasterJobs!!" prefix, with CRLF between entries but not
                ' after the last. WriteLine then adds the final newline. Example: jobs A and B
                ' give "!!MasterJobs!!A", CRLF, "!!MasterJobs!!B".
                For i As Integer = 0 To lstJobNames.Items.Count - 1
                    If i = lstJobNames.Items.Count - 1 Then
                        s = s & "!!MasterJobs!!" & lstJobNames.Items(i).ToString
                    Else
                        s = s & "!!MasterJobs!!" & lstJobNames.Items(i).ToString & vbCrLf
                    End If
                Next
                Try
                    ' Passing False for append overwrites the existing master job file.
                    Dim sw As New StreamWriter(SelectedMasterJob, False)
                    sw.WriteLine(s)
                    sw.Close()
                    btnSearch.Enabled = True
                    MasterJobEdited = False
                Catch ex As Exception
                    WriteLog(ProcessID, GlobalVars.RunInfo.View.ViewName, "Error creating Master Job. " & ex.Message, False, "ISave", "Error", 3101, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                    XtraMessageBox.Show("Error creating Master Job", "Error")
                End Try
            Else
                sfdMasterJob.Filter = "" & ApplicationName & "Master Jobs (*.vdmmj)|*.vdmmj"
                sfdMasterJob.InitialDirectory = VDMSettings.AutoSchedulerDirectory
                sfdMasterJob.FileName = SelectedMasterJob
                Dim r As DialogResult = sfdMasterJob.ShowDialog
                ' SelectedMasterJob takes the dialog's file name before the result is checked.
                SelectedMasterJob = sfdMasterJob.FileName
                If r <> Windows.Forms.DialogResult.Cancel Then
                    If SelectedMasterJob <> "" Then
                        Dim s As String = ""
                        For i As Integer = 0 To lstJobNames.Items.Count - 1
                            If i = lstJobNames.Items.Count - 1 Then
                                s = s & "!!MasterJobs!!" & lstJobNames.Items(i).ToString
                            Else
                                s = s & "!!MasterJobs!!" & lstJobNames.Items(i).ToString & vbCrLf
                            End If
                        Next
                        Try
                            Dim sw As New StreamWriter(sfdMasterJob.FileName)
                            sw.WriteLine(s)
                            sw.Close()
                            btnSearch.Enabled = True
                            MasterJobEdited = False
                        Catch ex As Exception
                            WriteLog(ProcessID, GlobalVars.RunInfo.View.ViewName, "Error creating Master Job. " & ex.Message, False, "ISave", "Error", 3102, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                            XtraMessageBox.Show("Error creating Master Job", "Error")
                        End Try

                    Else
                        ' An OK result with an empty file name saves nothing and shows this prompt
                        ' instead.
                        XtraMessageBox.Show("Please complete all required fields.", "Missing Information")
                        Exit Sub
                    End If
                End If
            End If
        ElseIf NavigationFrameMain.SelectedPage Is NavPageProfiles Then
            If NavFrameProfiles.SelectedPage Is NavPageEmail Then
                ' Each email setting is stored under its own key through PasswordEncodingProfiles.
                ' Only after all of them are stored is the "Email" profile written. Nothing is
                ' stored unless validation passes.
                If ValidateEmailProfileEditor() Then
                    PasswordEncodingProfiles(txtProfileMailServerPassword.Text, "NorvaVel", "MailServerPassword")
                    PasswordEncodingProfiles(txtProfileMailServerPort.Text, "NorvaVel", "MailServerPort")
                    PasswordEncodingProfiles(txtProfileMailServerUserName.Text, "NorvaVel", "MailServerUsername")
                    PasswordEncodingProfiles(txtProfileMailServer.Text, "NorvaVel", "MailServer")
                    PasswordEncodingProfiles(GetEmailProfileRecipientsValue(), "NorvaVel", "MailRecipient")
                    PasswordEncodingProfiles(txtProfileFrom.Text, "NorvaVel", "MailFrom")
                    PasswordEncodingProfiles(chkEmailProfileSSL.Checked, "NorvaVel", "MailSSL")
                    PasswordEncodingProfiles(SelectedEmailTransport().ToString(), "NorvaVel", "EmailTransport")
                    PasswordEncodingProfiles(txtGraphTenantId.Text, "NorvaVel", "GraphTenantId")
                    PasswordEncodingProfiles(txtGraphClientId.Text, "NorvaVel", "GraphClientId")
                    PasswordEncodingProfiles(txtGraphClientSecret.Text, "NorvaVel", "GraphClientSecret")
                    WriteProfile("Email")
                End If
            ElseIf NavFrameProfiles.SelectedPage Is NavPageSchedulerConnection Then
                Dim sModel As New SchedulerModel
                ' The scheduler connection is built from the form's fields and then saved with an
                ' empty string argument.
                sModel.SetCon(txtServerSQLScheduler.Text, txtDatabaseSQLScheduler.Text, chkTrustedScheduler.Checked, txtUsernameSQLScheduler.Text, txtPasswordSQLScheduler.Text, txtPortSQLScheduler.Text, ChkSSLTLSScheduler.Checked, ChkSQLEncryptConnectionScheduler.Checked, ChkTrustServerCertificateScheduler.Checked)
                sModel.SaveCon("")
            End If

        Else

            ' The flag is reset on every view save, so callers can tell if this save was cancelled
            ' at the dialog.
            SaveFileDialogCanceled = False
            Dim tmpView As ViewInfo = RunInfo.ReturnView()
            ' Views whose file name ends in VDME or VDMVE are refused with a message and never
            ' written.
            If GlobalVars.CQVFileName.ToUpper.EndsWith("VDME") = False And GlobalVars.CQVFileName.ToUpper.EndsWith("VDMVE") = False Then
                If CQVFileName <> "" Then
                    SaveFileDialog1.Filter = "" & ApplicationName & "Queries (*.vdm; *.vdmv)|*.vdm; *.vdmv"
                    SaveFileDialog1.InitialDirectory = VDMSettings.DefaultViewDirectory
                    LastCQVFileName = CQVFileName
                    ' A backup of the existing file is made before it is overwritten. The
                    ' extension then decides between the plain-view save and the VoV save; any
                    ' other extension saves nothing here.
                    CreateViewBackup(CQVFileName)
                    If Path.GetExtension(CQVFileName).ToUpper = ".VDM" Then
                        CustomView.SaveCustomQuery(RunInfo.View, False)
                    ElseIf Path.GetExtension(LastCQVFileName).ToUpper = ".VDMV" Then
                        CustomView.SaveVoVQuery(RunInfo.ReturnView(), False, False)
                    End If
                    ' The view's version is stamped with the running AppVersion after the save
                    ' call.
                    tmpView.Version = New Version(AppVersion.ToString())
                    SetConnectionStatusAndInfo(AppConnections.ReturnConnection(AppConnections.SelectedConnection), False)
                    ViewChangesMade = False
                    Me.Text = GetFormText(CQVFileName)
                    Usage.ViewsSaved += 1
                Else

                    ' With no file name yet, a dialog is shown that defaults to .vdm. If the
                    ' current view name ends in .vdmv, the VoV filter is listed first and
                    ' StartOnVoV is set.
                    SaveFileDialog1.Filter = "" & ApplicationName & " Views (*.vdm)|*.vdm|" & ApplicationName & " VoVs (*.vdmv)|*.vdmv"
                    SaveFileDialog1.InitialDirectory = VDMSettings.DefaultViewDirectory
                    SaveFileDialog1.DefaultExt = ".vdm"
                    LastCQVFileName = CQVFileName
                    SaveFileDialog1.FileName = CQVFileName
                    Dim StartOnVoV As Boolean = False
                    If tmpView.ViewName <> "" Then
                        Dim ext As String = Path.GetExtension(tmpView.ViewName)
                        Select Case ext.ToUpper
                            Case ".VDM"
                                SaveFileDialog1.DefaultExt = ".vdm"
                            Case ".VDMV"
                                SaveFileDialog1.DefaultExt = ".vdmv"
                                SaveFileDialog1.Filter = "" & ApplicationName & " VoVs (*.vdmv)|*.vdmv|" & ApplicationName & " Views (*.vdm)|*.vdm"
                                StartOnVoV = True
                        End Select
                        SaveFileDialog1.FileName = tmpView.ViewName
                        LastCQVFileName = tmpView.ViewName
                    End If

                    ' Cancelling sets SaveFileDialogCanceled and leaves without saving or changing
                    ' any state.
                    If SaveFileDialog1.ShowDialog = Windows.Forms.DialogResult.Cancel Then
                        SaveFileDialogCanceled = True
                        Exit Sub
                    Else
                        CQVFileName = SaveFileDialog1.FileName
                        If Path.GetExtension(CQVFileName).ToUpper = ".VDM" Then
                            CustomView.SaveCustomQuery(RunInfo.View, False)
                        ElseIf Path.GetExtension(CQVFileName).ToUpper = ".VDMV" Then
                            If StartOnVoV Then
                                ' When the view began as a VoV, its name is set to the chosen path
                                ' before SaveVoVQuery runs.
                                GlobalVars.RunInfo.View.ViewName = CQVFileName
                            End If
                            CustomView.SaveVoVQuery(RunInfo.ReturnView(), False, False)
                        End If
                        ViewChangesMade = False
                        Me.Text = GetFormText(CQVFileName)
                        Usage.ViewsSaved += 1
                        tmpView.Version = New Version(AppVersion.ToString())
                        ' After saving, the view name is brought in line with the file name chosen
                        ' in the dialog.
                        If tmpView.ViewName = "" Or tmpView.ViewName <> CQVFileName Then
                            tmpView.ViewName = CQVFileName
                        End If
                    End If
                End If
            Else
                XtraMessageBox.Show("Cannot save an encrypted view.")
            End If

        End If

    End Sub

    Public Function CheckVersion() As Boolean
        Dim CV As ViewInfo = RunInfo.ReturnView
        Dim ViewVersion As New Version(CV.Version.ToString)
        Dim CurrentVersion As New Version(7, 1, 0, 0)
        If ViewVersion < CurrentVersion Then
            Return True
        Else
            Return False
        End If
    End Function


End Class
